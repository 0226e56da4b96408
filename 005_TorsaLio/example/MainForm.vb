''' <summary>
''' Example host: a GdViewer with its ThumbnailEx on the left, and the BookmarksTree and
''' AnnotationEditor bound to the viewer on the right. Opens the image or PDF named on the
''' command line.
''' </summary>
Public Class MainForm
    Inherits Form

    Private WithEvents Viewer As New GdViewer()
    Private ReadOnly Thumbnails As New ThumbnailEx()
    Private ReadOnly Bookmarks As New BookmarksTree()
    Private ReadOnly Editor As New AnnotationEditor()

    Public Sub New()
        Me.Text = "TorsaLio example"
        Me.ClientSize = New Size(1000, 700)

        Dim side As New Panel() With {.Dock = DockStyle.Right, .Width = 260}
        Bookmarks.Dock = DockStyle.Top
        Bookmarks.Height = 250
        Editor.Dock = DockStyle.Fill
        side.Controls.Add(Editor)
        side.Controls.Add(Bookmarks)
        Thumbnails.Dock = DockStyle.Left
        Thumbnails.Width = 170
        Viewer.Dock = DockStyle.Fill
        Viewer.ZoomMode = ViewerZoomMode.ZoomModeFitToViewer

        ' Docked controls added last are laid out first, so the viewer fills what is left.
        Me.Controls.Add(Viewer)
        Me.Controls.Add(Thumbnails)
        Me.Controls.Add(side)
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        If My.Application.CommandLineArgs.Count > 0 Then OpenDocument(My.Application.CommandLineArgs(0))
    End Sub

    Private Sub OpenDocument(ByVal path As String)
        Dim status As GdPictureStatus = Viewer.DisplayFromFile(IO.Path.GetFullPath(path))
        If status <> GdPictureStatus.OK Then
            MessageBox.Show(Me, "Cannot open " & path & ": " & status.ToString(), Me.Text)
            Return
        End If
        Thumbnails.LoadFromGdViewer(Viewer)
        Bookmarks.GdViewer = Viewer
        Editor.GdViewer = Viewer
        ShowPage()
    End Sub

    Private Sub ShowPage() Handles Viewer.PageChanged
        Me.Text = "TorsaLio example - page " & Viewer.CurrentPage & " / " & Viewer.PageCount
    End Sub
End Class
