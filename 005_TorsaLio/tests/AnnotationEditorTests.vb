Option Strict Off
Option Explicit On

Imports System.Linq
Imports System.Windows.Forms

''' <summary>
''' AnnotationEditor bound to a viewer. Its selection handler reads the annotation through the
''' viewer's public GetAnnotationFromIdx, which passes the annotation licence check (a message box
''' with no key), so one test puts the annotation in the editor's grid as that handler does and runs
''' the editor's own handling from there; the other answers the message and lets the viewer select.
''' </summary>
<Collection("Viewer")>
Public Class AnnotationEditorTests
    Implements IDisposable

    Private ReadOnly m_Host As New ViewerHost()
    Private ReadOnly m_Editor As New AnnotationEditor()
    Private ReadOnly m_Grid As PropertyGrid

    Public Sub New()
        m_Host.AddLeft(m_Editor, 200)
        m_Host.Open(m_Host.MakePdf("page.pdf", 1))
        m_Editor.GdViewer = m_Host.Viewer
        m_Grid = m_Editor.Controls.OfType(Of PropertyGrid)().First()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Host.Dispose()
    End Sub

    <Fact>
    Public Sub EditorEditsTheAnnotationItShowsUntilTheDocumentCloses()
        Dim a = m_Host.Viewer.AnnotationManager.AddEllipseAnnot(Color.Blue, 2, 2, 0.5, 0.5)
        m_Grid.SelectedObject = a
        ' The grid edits the annotation through its properties.
        System.ComponentModel.TypeDescriptor.GetProperties(m_Grid.SelectedObject)("Left").SetValue(m_Grid.SelectedObject, 3.0F)
        Assert.Equal(3.0F, a.Left)
        Assert.True(m_Host.Viewer.AnnotationManager.AnnotationUnderLayer.HasEdited)
        ' Closing the document leaves the annotation behind, and the editor lets it go.
        m_Host.Viewer.CloseDocument()
        Application.DoEvents()
        Assert.Null(m_Grid.SelectedObject)
    End Sub

    <Fact>
    Public Sub EditorFollowsTheAnnotationTheViewerSelects()
        ' The editor's selection handler passes the annotation check; its message is answered.
        LicenceMessage.AnswerWhenShown()
        Dim v = m_Host.Viewer
        ' An ellipse at the middle of the page, which the viewer shows at 100 %.
        Dim a = v.AnnotationManager.AddEllipseAnnot(Color.Blue, 3.75, 5, 1, 1)
        ' A click on its centre selects it, and the editor shows it.
        Dim vx, vy As Integer
        v.CoordDocumentToViewer(CInt(a.Left * v.HorizontalResolution), CInt(a.Top * v.VerticalResolution), vx, vy)
        v.Mouse(True, MouseButtons.Left, vx, vy)
        v.Mouse(False, MouseButtons.Left, vx, vy)
        Assert.Same(a, m_Grid.SelectedObject)
        ' A click away from it lets it go.
        v.Mouse(True, MouseButtons.Left, vx - 80, vy - 80)
        v.Mouse(False, MouseButtons.Left, vx - 80, vy - 80)
        Assert.Null(m_Grid.SelectedObject)
    End Sub
End Class
