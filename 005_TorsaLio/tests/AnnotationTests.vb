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
            M.AddLinkAnnot(1, 3.8, 1, 0.2, "home", "http://localhost/"),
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
    Public Sub AnnotationsAreDrawnWithTheMouseOnceStarted()
        ' The public starters pass the annotation check, whose message (no key) is answered like a
        ' user. Without a key the viewer's own press handler cancels a pending add, so presses go to
        ' the layer's handler behind that check; moves, releases and double-clicks go through the
        ' viewer. Shapes are drawn in page pixels (1/96 in).
        LicenceMessage.AnswerWhenShown()
        Dim v = m_Host.Viewer
        Dim before As New List(Of Integer), added As New List(Of Integer)
        AddHandler v.BeforeAnnotationAddedByUser, Sub(i) before.Add(i)
        AddHandler v.AnnotationAddedByUser, Sub(i) added.Add(i)
        Dim press As Reflection.MethodInfo = GetType(cAnnotationUnderLayer).GetMethod("GdViewer_MouseDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim at = Function(p As Point) As Point
                     Dim vx, vy As Integer
                     v.CoordDocumentToViewer(p.X, p.Y, vx, vy)
                     Return New Point(vx, vy)
                 End Function
        Dim down = Sub(p As Point)
                       v.MouseMoveTo(MouseButtons.None, at(p).X, at(p).Y)
                       press.Invoke(M.AnnotationUnderLayer, {v, New MouseEventArgs(MouseButtons.Left, 1, at(p).X, at(p).Y, 0)})
                   End Sub
        Dim up = Sub(p As Point) v.Mouse(False, MouseButtons.Left, at(p).X, at(p).Y)
        Dim drag = Sub(pts As Point())
                       down(pts(0))
                       For Each p In pts.Skip(1) : v.MouseMoveTo(MouseButtons.Left, at(p).X, at(p).Y) : Next
                       up(pts.Last())
                   End Sub
        Dim clicks = Sub(pts As Point())
                         For Each p In pts : down(p) : up(p) : Next
                         down(pts.Last()) : v.DoubleClicked() : up(pts.Last())
                     End Sub
        ' Points in inches on the page (they are kept as offsets from their box), without the
        ' repeats of a clicked vertex.
        Dim onPage = Function(a As Annotation) As PointF()
                         Dim pts = a.Points.Select(Function(p) p + New SizeF(a.Left - a.Width / 2, a.Top - a.Height / 2)).ToArray()
                         Return pts.Where(Function(p, k) k = 0 OrElse p <> pts(k - 1)).ToArray()
                     End Function
        Dim near = Sub(pts As Point(), got As PointF())
                       Assert.Equal(pts.Length, got.Length)
                       For k As Integer = 0 To pts.Length - 1
                           Assert.Equal(pts(k).X / 96, got(k).X, 0.01)
                           Assert.Equal(pts(k).Y / 96, got(k).Y, 0.01)
                       Next
                   End Sub

        ' Each starter begins an add; the next one, or CancelLastAnnotInteractiveAdd, takes it away.
        Dim img As New Bitmap(8, 8)
        For Each start As Func(Of Integer) In New Func(Of Integer)() {
                Function() v.AddLineAnnotInteractive(Color.Red, 0.02, Drawing2D.LineCap.Flat, Drawing2D.LineCap.Flat, 1),
                Function() v.AddRulerAnnotInteractive(Color.Red, 0.02, 1, Annotation.UnitMode.Inch),
                Function() v.AddLineArrowAnnotInteractive(Color.Red, 0.02, 0.1, 0.1, True, 1),
                Function() v.AddFreeHandAnnotInteractive(Color.Red, 0.02, Drawing2D.LineCap.Flat, Drawing2D.LineCap.Flat, 1),
                Function() v.AddFreeHandHighlighterAnnotInteractive(Color.Yellow, 0.1),
                Function() v.AddPolygonAnnotInteractive(Color.Red, 0.02, Color.Blue, 1),
                Function() v.AddFreeHandPolygonAnnotInteractive(Color.Red, 0.02, Color.Blue, 1),
                Function() v.AddConnectedLinesAnnotInteractive(Color.Red, 0.02, 1),
                Function() v.AddRectangleAnnotInteractive(True, True, Color.Yellow, Color.Red, 0.02, 1),
                Function() v.AddRectangleHighlighterAnnotInteractive(Color.Yellow),
                Function() v.AddEllipseAnnotInteractive(True, True, Color.Yellow, Color.Red, 0.02, 1),
                Function() v.AddEmbeddedImageAnnotInteractive(img, False, Color.Red, 0.02, 1),
                Function() v.AddRubberStampAnnotInteractive("PAID", Color.Red, "Arial", FontStyle.Bold, Color.Red, 0.02, 1, 0),
                Function() v.AddTextAnnotationInteractive("hi", Color.Black, "Arial", FontStyle.Regular, 12, Color.Black, Color.White, True, 1, 0),
                Function() v.AddLinkAnnotationInteractive("home", "http://localhost/", Color.Blue, Color.Red, "Arial", FontStyle.Regular, FontStyle.Underline, 1, 0),
                Function() v.AddStickyNoteAnnotationInteractive("note", Color.Black, "Arial", FontStyle.Regular, 12, 1, 0)}
            Assert.NotNull(M.GetAnnotationFromIdx(start()))
            Assert.Equal(1, M.GetAnnotationCount_Internal())
        Next
        v.CancelLastAnnotInteractiveAdd()
        Assert.Equal(0, M.GetAnnotationCount_Internal())
        drag({New Point(96, 96), New Point(192, 144)})
        Assert.Equal(0, M.GetAnnotationCount_Internal())

        ' Drawn: a line and a rectangle from (1 in, 1 in) to (2 in, 1.5 in), a freehand stroke, and
        ' a polygon and connected lines clicked vertex by vertex.
        Dim box As Point() = {New Point(96, 96), New Point(144, 120), New Point(192, 144)}
        Dim line = CType(M.GetAnnotationFromIdx(v.AddLineAnnotInteractive(Color.Red, 0.02, Drawing2D.LineCap.Flat, Drawing2D.LineCap.Flat, 1)), AnnotationLine)
        drag(box)
        Dim ends(1) As PointF
        line.GetLineRect(ends(0).X, ends(0).Y, ends(1).X, ends(1).Y)
        near({box(0), box(2)}, ends)
        Dim rect = M.GetAnnotationFromIdx(v.AddRectangleAnnotInteractive(True, True, Color.Yellow, Color.Red, 0.02, 1))
        drag(box)
        near({box(0), box(2)}, {New PointF(rect.Left - rect.Width / 2, rect.Top - rect.Height / 2), New PointF(rect.Left + rect.Width / 2, rect.Top + rect.Height / 2)})
        Dim stroke As Point() = {New Point(48, 240), New Point(96, 288), New Point(144, 240), New Point(192, 288)}
        Dim free = M.GetAnnotationFromIdx(v.AddFreeHandAnnotInteractive(Color.Red, 0.02, Drawing2D.LineCap.Flat, Drawing2D.LineCap.Flat, 1))
        drag(stroke)
        near(stroke, onPage(free))
        Dim vertices As Point() = {New Point(48, 48), New Point(96, 96), New Point(48, 144)}
        Dim poly = M.GetAnnotationFromIdx(v.AddPolygonAnnotInteractive(Color.Red, 0.02, Color.Blue, 1))
        clicks(vertices)
        near(vertices, onPage(poly))
        Dim lines = M.GetAnnotationFromIdx(v.AddConnectedLinesAnnotInteractive(Color.Red, 0.02, 1))
        clicks(vertices.Reverse().ToArray())
        near(vertices.Reverse().ToArray(), onPage(lines))
        Assert.Equal({0, 1, 2, 3, 4}, before)
        Assert.Equal({0, 1, 2, 3, 4}, added)
        Assert.Equal(5, M.GetAnnotationCount_Internal())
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

    <Fact>
    Public Sub DeletingAnAnnotationBeforeTheSelectedOneKeepsThatOneSelected()
        For i As Integer = 0 To 3
            M.AddRectangleAnnot(Color.Red, Color.Yellow, 0.5 + i * 0.5, 1, 0.4, 0.4)
        Next
        Dim chosen As Annotation = M.GetAnnotationFromIdx(1)
        M.AnnotationUnderLayer.SelectAnnotation(1)
        Assert.Equal(GdPictureStatus.OK, M.DeleteAnnotation(0))
        Assert.Same(chosen, M.GetAnnotationFromIdx(M.AnnotationUnderLayer.GetSelectedAnnotationIdx()))
    End Sub

    <Fact>
    Public Sub FontNameWithAnAmpersandIsSavedAndLoadedBack()
        Dim a = M.AddTextAnnot(1.5, 2.5, 1.5, 0.4, "kept")
        a.FontName = "Sans & Serif"
        Dim xmp As Byte() = M.AnnotationUnderLayer.AsXML(False)
        Dim other As New AnnotationManager()
        Assert.Equal(GdPictureStatus.OK, other.InitFromGdPictureImage_Internal(m_Host.Viewer.GetNativeImage()))
        other.AnnotationUnderLayer.LoadAnnotations(New MemoryStream(xmp))
        Assert.Equal(1, other.GetAnnotationCount_Internal())
        Assert.Equal("Sans & Serif", CType(other.GetAnnotationFromIdx(0), AnnotationText).FontName)
    End Sub

    <Fact>
    Public Sub LineWithOrientationBit2RunsUpFromItsLeftEnd()
        ' Orientation bit 2 marks a left end lower than the right one: (0.5, 2) to (2, 1).
        Dim line = M.AddLineAnnot(Color.Green, 0.5, 1, 2, 2)
        line.Orientation = 2
        Dim ends(1) As PointF
        line.GetLineRect(ends(0).X, ends(0).Y, ends(1).X, ends(1).Y)
        Assert.Equal({New PointF(0.5, 2), New PointF(2, 1)}, ends)
    End Sub

    <Fact>
    Public Sub AnnotationsAreSavedToBase64AfterAFailedCall()
        ' The save begins with the annotation check, whose message (no key) is answered like a user.
        LicenceMessage.AnswerWhenShown()
        M.AddTextAnnot(1.5, 2.5, 1.5, 0.4, "kept")
        ' The picture has one page, so asking for the fifth fails.
        Assert.NotEqual(GdPictureStatus.OK, M.SelectPage(5))
        Dim saved As String = M.SaveAnnotationsToXMPBase64()
        Assert.Contains("kept", Text.Encoding.UTF8.GetString(Convert.FromBase64String(saved)))
    End Sub
End Class
