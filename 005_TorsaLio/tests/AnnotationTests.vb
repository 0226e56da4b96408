Option Strict Off
Option Explicit On

Imports System.Linq
Imports System.Windows.Forms
Imports GdPictureStatus = TorreZo.GdPictureStatus
Imports TiffCompression = TorreZo.TiffCompression

''' <summary>
''' Annotations on a page shown in the viewer (a 300 x 400 px picture at 96 dpi: one inch is
''' 96 px), edited through the viewer's annotation manager. The manager's public save, load and
''' burn calls begin with the annotation licence check, so the tests call the code behind it.
''' </summary>
<Collection("Viewer")>
Public Class AnnotationTests
    Implements IDisposable

    Private ReadOnly m_Host As New ViewerHost()

    Public Sub New()
        m_Host.Open(m_Host.MakeImageFile("page.png", Color.White, ImageFormat.Png))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Host.Dispose()
    End Sub

    Private ReadOnly Property M As AnnotationManager
        Get
            Return m_Host.Viewer.AnnotationManager
        End Get
    End Property

    <Fact>
    Public Sub EachKindIsAddedToThePage()
        Dim pts As PointF() = {New PointF(0.5, 0.5), New PointF(1, 1.5), New PointF(1.5, 0.5)}
        Dim added As Annotation() = {
            M.AddRectangleAnnot(Color.Red, Color.Yellow, 1, 1, 1, 0.5),
            M.AddRectangleHighlighterAnnot(Color.Yellow, 1, 2, 1, 0.3),
            M.AddEllipseAnnot(Color.Blue, 2, 1, 0.5, 0.5),
            M.AddLineAnnot(Color.Green, 0.2, 0.2, 2, 2),
            M.AddRulerAnnot(Color.Green, 0.2, 3, 2.5, 3, Drawing.GraphicsUnit.Inch),
            M.AddLineArrowAnnot(Color.Black, 0.2, 3.5, 2, 3.5),
            M.AddFreeHandAnnot(Color.Black, pts),
            M.AddFreeHandHighlighterAnnot(Color.Yellow, pts),
            M.AddPolygonAnnot(Color.Black, Color.Pink, pts),
            M.AddConnectedLinesAnnot(Color.Black, pts),
            M.AddRubberStampAnnot(Color.Red, 1.5, 1.5, 1.2, 0.5, "PAID"),
            M.AddLinkAnnot(1, 3.8, 1, 0.2, "home", "http://127.0.0.1/"),
            M.AddTextAnnot(1.5, 2.5, 1.5, 0.4, "hello"),
            M.AddStickyNoteAnnot(2.5, 0.5, 0.8, 0.8, "note"),
            M.AddEmbeddedImageAnnot(ViewerHost.MakePage(20, 20, Color.Blue), 2.5, 3.5, 0.3, 0.3)}
        Assert.DoesNotContain(Nothing, added)
        Assert.Equal(added.Length, M.GetAnnotationCount_Internal())
        Assert.Equal(added.Length, added.Select(Function(a) a.GetType()).Distinct().Count())
        Assert.Same(added(12), M.GetAnnotationFromIdx(12))
        Assert.Equal("hello", CType(added(12), AnnotationText).Text)
    End Sub

    <Fact>
    Public Sub AnnotationIsEditedAndDraggedByTheMouse()
        ' Added by its top-left corner (1 in, 1.5 in), the annotation keeps its centre (1.5 in, 2 in).
        Dim a = M.AddRectangleAnnot(Color.Red, Color.Yellow, 1, 1.5, 1, 1)
        Assert.Equal(1.5F, a.Left)
        a.Width = 0.5
        Assert.Equal(0.5F, a.Width)
        Dim moved, selected As Integer
        AddHandler m_Host.Viewer.AnnotationMoved, Sub(i) moved += 1
        AddHandler m_Host.Viewer.AnnotationSelected, Sub(i) selected += 1
        ' The centre (1.5 in, 2 in) is pixel (144, 192) of the page.
        Dim vx, vy As Integer
        m_Host.Viewer.CoordDocumentToViewer(144, 192, vx, vy)
        m_Host.Viewer.Drag(MouseButtons.Left, vx, vy, vx + 48, vy + 24)
        Assert.True(selected > 0)
        Assert.True(moved > 0)
        Assert.Equal(2.0, a.Left, 1)
        Assert.Equal(2.25, a.Top, 1)
    End Sub

    <Fact>
    Public Sub AnnotationsAreSavedToXmpAndLoadedBack()
        M.AddRectangleAnnot(Color.Red, Color.Yellow, 1, 1, 1, 0.5)
        M.AddTextAnnot(1.5, 2.5, 1.5, 0.4, "kept")
        Dim xmp As Byte() = M.AnnotationUnderLayer.AsXML(False)
        Assert.Contains("x:xmpmeta", Text.Encoding.UTF8.GetString(xmp))

        ' A second manager on the same page has none until it reads the packet.
        Dim img As Integer = m_Host.Viewer.GetNativeImage()
        Dim other As New AnnotationManager()
        Assert.Equal(GdPictureStatus.OK, other.InitFromGdPictureImage_Internal(img))
        Assert.Equal(0, other.GetAnnotationCount_Internal())
        other.AnnotationUnderLayer.LoadAnnotations(New MemoryStream(xmp))
        Assert.Equal(2, other.GetAnnotationCount_Internal())
        Assert.Equal("kept", CType(other.GetAnnotationFromIdx(1), AnnotationText).Text)
        ' Written into the picture's XMP tag, they come back when the picture is read again.
        Assert.Equal(GdPictureStatus.OK, M.SaveAnnotationsToPage_Internal())
        Dim third As New AnnotationManager()
        Assert.Equal(GdPictureStatus.OK, third.InitFromGdPictureImage_Internal(img))
        Assert.Equal(2, third.GetAnnotationCount_Internal())
    End Sub

    <Fact>
    Public Sub BurnedAnnotationsBecomePixels()
        ' Burning begins with the annotation check, whose message (no key) is answered like a user.
        LicenceMessage.AnswerWhenShown()
        ' A yellow-filled square of 1 inch from (1 in, 1.5 in): pixels 96..192 x 144..240.
        M.AddRectangleAnnot(Color.Red, Color.Yellow, 1, 1.5, 1, 1)
        Assert.Equal(Color.White.ToArgb(), m_Host.ShownPixel(150, 200).ToArgb())
        Assert.Equal(GdPictureStatus.OK, M.BurnAnnotationsToPage_Internal(True, GdPictureOutputIntent.IntentColor, m_Host.Viewer))
        Assert.Equal(Color.Yellow.ToArgb(), m_Host.ShownPixel(150, 200).ToArgb())
        Assert.Equal(0, M.GetAnnotationCount_Internal())
    End Sub

    <Fact>
    Public Sub DocumentIsSavedToTiffWithItsAnnotations()
        LicenceMessage.AnswerWhenShown()
        M.AddRectangleAnnot(Color.Red, Color.Yellow, 1.5, 2, 1, 1)
        Dim tif As String = Path.Combine(m_Host.Dir, "annotated.tif")
        Assert.Equal(GdPictureStatus.OK, M.SaveDocumentToTIFF_Internal(tif, Nothing, TiffCompression.TiffCompressionAUTO, m_Host.Viewer))
        Dim img As Integer
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.LoadFromFile(img, tif, False, False, True, True, False, GdPictureBitmapManager.GetDocumentFormatFromFile(tif), False, False))
        Try
            Dim reread As New AnnotationManager()
            Assert.Equal(GdPictureStatus.OK, reread.InitFromGdPictureImage_Internal(img))
            Assert.Equal(1, reread.GetAnnotationCount_Internal())
        Finally
            GdPictureBitmapManager.DisposeImage(img)
        End Try

    End Sub

    <Fact>
    Public Sub DocumentIsSavedToPdfWithItsAnnotations()
        ' The save passes the annotation and PDF creation checks, whose messages (no key) are
        ' answered like a user.
        LicenceMessage.AnswerWhenShown()
        M.AddTextAnnot(1.5, 2.5, 1.5, 0.4, "in the pdf")
        Dim pdfFile As String = Path.Combine(m_Host.Dir, "annotated.pdf")
        Assert.Equal(GdPictureStatus.OK, M.SaveDocumentToPDF_Internal(pdfFile, Nothing, False, m_Host.Viewer))
        ' One page of the picture's size (300 x 400 px at 96 dpi = 225 x 300 pt) carrying the
        ' annotation in its metadata.
        Using pdf As New GdPicturePDF()
            Assert.Equal(GdPictureStatus.OK, pdf.LoadFromFile_internal(pdfFile, False))
            Assert.Equal(1, pdf.GetPageCount())
            Assert.Equal(225.0F, pdf.GetPageWidth(), 1)
            Assert.Equal(300.0F, pdf.GetPageHeight(), 1)
            Assert.Contains("in the pdf", pdf.GetPageMetadata())
        End Using
    End Sub
End Class
