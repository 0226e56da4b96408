Option Strict Off
Option Explicit On

Imports System.Linq
Imports System.Windows.Forms

''' <summary>
''' AnnotationEditor bound to a viewer: it shows the annotation selected in the viewer and edits it.
''' </summary>
<Collection("Viewer")>
Public Class AnnotationEditorTests
    Implements IDisposable

    Private ReadOnly m_Host As New ViewerHost()
    Private ReadOnly m_Editor As New AnnotationEditor()

    Public Sub New()
        m_Host.AddLeft(m_Editor, 200)
        m_Host.Open(m_Host.MakeImageFile("page.png", Color.White, ImageFormat.Png))
        m_Editor.GdViewer = m_Host.Viewer
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Host.Dispose()
    End Sub

    <Fact>
    Public Sub EditorShowsAndEditsTheSelectedAnnotation()
        Dim m As AnnotationManager = m_Host.Viewer.AnnotationManager
        m.AddRectangleAnnot(Color.Red, Color.Yellow, 1, 1, 1, 0.5)
        Dim a = m.AddEllipseAnnot(Color.Blue, 2, 2, 0.5, 0.5)
        Dim grid As PropertyGrid = m_Editor.Controls.OfType(Of PropertyGrid)().First()
        Assert.Null(grid.SelectedObject)
        Assert.Equal(TorreZo.GdPictureStatus.OK, m.AnnotationUnderLayer.SelectAnnotation(1))
        Application.DoEvents()
        Assert.Same(a, grid.SelectedObject)
        ' A value set through the grid's property lands in the annotation.
        Dim left = System.ComponentModel.TypeDescriptor.GetProperties(grid.SelectedObject)("Left")
        left.SetValue(grid.SelectedObject, 2.5F)
        Assert.Equal(2.5F, a.Left)
        ' Leaving the page clears the editor.
        m_Host.Viewer.CloseDocument()
        Application.DoEvents()
        Assert.Null(grid.SelectedObject)
    End Sub
End Class
