Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports GdPictureStatus = TorreZo.GdPictureStatus

''' <summary>
''' The kinds that draw text or a picture (text, sticky note, rubber stamp, link, embedded image)
''' draw it inside their own box, not into the box joined with the rotation handle above it:
''' burnt into a letter page (850 x 1100 px at 96 dpi: one inch is 96 px) and saved as PNG, and
''' shown in the viewer. The public init and burn calls begin with the annotation licence check,
''' whose message (no key) is answered like a user.
''' </summary>
<Collection("Viewer")>
Public Class AnnotationBoxTests
    Inherits ImageStoreTest

    ''' <summary>The pixels of a picture, row after row, as ARGB values.</summary>
    Private Shared Function PixelsOf(ByVal bmp As Bitmap) As Integer()
        Dim data As Drawing.Imaging.BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), Drawing.Imaging.ImageLockMode.ReadOnly, Drawing.Imaging.PixelFormat.Format32bppArgb)
        Try
            Dim px(bmp.Width * bmp.Height - 1) As Integer
            For y As Integer = 0 To bmp.Height - 1
                Marshal.Copy(data.Scan0 + y * data.Stride, px, y * bmp.Width, bmp.Width)
            Next
            Return px
        Finally
            bmp.UnlockBits(data)
        End Try
    End Function

    ''' <summary>
    ''' How many pixels of the area differ from white (inside: within r; outside: not within r).
    ''' </summary>
    Private Shared Function Ink(ByVal px As Integer(), ByVal width As Integer, ByVal r As Rectangle, ByVal inside As Boolean) As Integer
        Dim n As Integer
        For i As Integer = 0 To px.Length - 1
            If r.Contains(i Mod width, i \ width) = inside AndAlso (px(i) And &HFFFFFF) <> &HFFFFFF Then n += 1
        Next
        Return n
    End Function

    ''' <summary>
    ''' Burns one annotation into a white 850 x 1100 page, saves the page as PNG and gives back the
    ''' file's pixels.
    ''' </summary>
    Private Function Burnt(ByVal add As Func(Of AnnotationManager, Annotation)) As Integer()
        LicenceMessage.AnswerWhenShown()
        Dim id As Integer = m_Img.CreateNewGdPictureImage(850, 1100, Drawing.Imaging.PixelFormat.Format24bppRgb, Color.White)
        Assert.NotEqual(0, id)
        Try
            Dim m As New AnnotationManager()
            Assert.Equal(GdPictureStatus.OK, m.InitFromGdPictureImage(id))
            Assert.NotNull(add(m))
            Assert.Equal(GdPictureStatus.OK, m.BurnAnnotationsToPage(True))
            Dim p As String = Path.Combine(m_Dir, "burnt.png")
            Assert.Equal(GdPictureStatus.OK, m_Img.SaveAsPNG(id, p))
            Using bmp As New Bitmap(p)
                Assert.Equal(New Drawing.Size(850, 1100), bmp.Size)
                Return PixelsOf(bmp)
            End Using
        Finally
            GdPictureBitmapManager.DisposeImage(id)
        End Try
    End Function

    ''' <summary>
    ''' Each kind put mid-page in a 3 x 1.5 inch box from (3 in, 5 in), pixels 288..576 x 480..624,
    ''' inks no row above or below that box beyond its edge strokes (the sticky note's 6 px
    ''' shadow below, the stamp's 10 pt border on its edge), and its text is there: dark pixels
    ''' inside the box (the stamp's text blue within its red border).
    ''' </summary>
    <Theory>
    <InlineData("text")>
    <InlineData("sticky note")>
    <InlineData("rubber stamp")>
    <InlineData("link")>
    Public Sub BurntTextLandsInsideItsBox(ByVal kind As String)
        Dim px As Integer() = Burnt(Function(m)
                                        Select Case kind
                                            Case "text" : Return m.AddTextAnnot(3, 5, 3, 1.5, "Burnt text")
                                            Case "sticky note" : Return m.AddStickyNoteAnnot(3, 5, 3, 1.5, "Burnt note")
                                            Case "rubber stamp"
                                                Dim a = m.AddRubberStampAnnot(Color.Red, 3, 5, 3, 1.5, "PAID")
                                                a.ForeColor = Color.Blue
                                                Return a
                                            Case Else : Return m.AddLinkAnnot(3, 5, 3, 1.5, "HOME", "http://127.0.0.1/")
                                        End Select
                                    End Function)
        Dim box As New Rectangle(288, 480, 288, 144)
        Assert.Equal(0, Ink(px, 850, New Rectangle(0, box.Top - 8, 850, box.Height + 16), False))
        ' Within 3 px of the edge lie the sticky note's black outline and the stamp's border.
        Dim dark As Integer = 0
        For y As Integer = box.Top + 3 To box.Bottom - 4
            For x As Integer = box.Left + 3 To box.Right - 4
                Dim c As Color = Color.FromArgb(px(y * 850 + x))
                If c.R < 160 AndAlso c.G < 160 Then dark += 1
            Next
        Next
        Assert.True(dark > 100, kind & ": " & dark & " dark pixels in the box")
    End Sub

    ''' <summary>
    ''' A picture red above and blue below, embedded in the 3 x 1.5 inch box, is stretched over
    ''' that box only: red in its upper half, blue in its lower half, nothing outside.
    ''' </summary>
    <Fact>
    Public Sub BurntEmbeddedImageFillsItsBox()
        Using pic As New Bitmap(60, 20, Drawing.Imaging.PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(pic)
                g.Clear(Color.Red)
                g.FillRectangle(Brushes.Blue, 0, 10, 60, 10)
            End Using
            Dim px As Integer() = Burnt(Function(m) m.AddEmbeddedImageAnnot(pic, 3, 5, 3, 1.5))
            Dim box As New Rectangle(288, 480, 288, 144)
            Assert.Equal(0, Ink(px, 850, Rectangle.Inflate(box, 2, 2), False))
            For Each x As Integer In {box.Left + 4, box.Left + 144, box.Right - 5}
                Assert.Equal(Color.Red.ToArgb(), px((box.Top + 4) * 850 + x))
                Assert.Equal(Color.Red.ToArgb(), px((box.Top + 64) * 850 + x))
                Assert.Equal(Color.Blue.ToArgb(), px((box.Top + 80) * 850 + x))
                Assert.Equal(Color.Blue.ToArgb(), px((box.Bottom - 5) * 850 + x))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Turned by 90 degrees about its centre (4.5 in, 5.75 in), the 4 x 1.5 inch text box stands
    ''' 1.5 x 4 inches, pixels 360..504 x 360..744, and the text stays in it (drawn into the
    ''' upright box around the turned one and turned again, it would lie across the page).
    ''' </summary>
    <Fact>
    Public Sub BurntTurnedTextLandsInsideItsTurnedBox()
        Dim px As Integer() = Burnt(Function(m)
                                        Dim a = m.AddTextAnnot(2.5, 5, 4, 1.5, "Burnt text")
                                        a.Rotation = 90
                                        Return a
                                    End Function)
        Dim box As New Rectangle(360, 360, 144, 384)
        Assert.Equal(0, Ink(px, 850, Rectangle.Inflate(box, 2, 2), False))
        Assert.True(Ink(px, 850, box, True) > 100)
    End Sub

    ''' <summary>
    ''' An ellipse asked 3 x 1.5 inch from (4.4 in, 3.8 in) fills that box, pixels 422..710 x
    ''' 365..509: ink at the middle of each edge, none outside (centred on (4.4 in, 3.8 in), it
    ''' reached up to pixel row 293).
    ''' </summary>
    <Fact>
    Public Sub BurntEllipseFillsItsBox()
        Dim px As Integer() = Burnt(Function(m) m.AddEllipseAnnot(Color.Blue, 4.4, 3.8, 3, 1.5))
        Dim box As New Rectangle(422, 365, 288, 144)
        Assert.Equal(0, Ink(px, 850, Rectangle.Inflate(box, 3, 3), False))
        For Each p As Point In {New Point(box.Left, 437), New Point(box.Right, 437), New Point(566, box.Top), New Point(566, box.Bottom)}
            Assert.True(Ink(px, 850, New Rectangle(p.X - 3, p.Y - 3, 7, 7), True) > 0, p.ToString())
        Next
    End Sub

    ''' <summary>
    ''' A line from (1 in, 6.5 in) down to (7 in, 8 in) and one from (1 in, 9.5 in) up to it,
    ''' pixels (96, 624), (96, 912) and (672, 768), each run between their points: ink at both
    ''' ends and midway, none on the first one's run before its start (drawn from its centre, it
    ''' ran from (-2 in, 5.75 in)) nor along y = 9.5 in (flat). The arrow heads stay at the
    ''' right-hand end, where the path ends: around (7 in, 8 in) the heads ink far more than the
    ''' starts.
    ''' </summary>
    <Theory>
    <InlineData("line")>
    <InlineData("arrow")>
    <InlineData("ruler")>
    Public Sub BurntLineRunsBetweenItsPoints(ByVal kind As String)
        Dim add = Function(m As AnnotationManager, y As Single) As Annotation
                      Select Case kind
                          Case "line" : Return m.AddLineAnnot(Color.Black, 1, y, 7, 8)
                          Case "arrow"
                              ' libgdiplus draws heads far larger than GDI+ (the default one covers most
                              ' of the page); these come out about 0.4 inch long.
                              Dim a = m.AddLineArrowAnnot(Color.Black, 1, y, 7, 8)
                              a.ArrowWidth = 0.1
                              a.ArrowHeight = 0.2
                              Return a
                          Case Else : Return m.AddRulerAnnot(Color.Black, 1, y, 7, 8, Annotation.UnitMode.Inch)
                      End Select
                  End Function
        Dim px As Integer() = Burnt(Function(m) If(add(m, 6.5F) Is Nothing, Nothing, add(m, 9.5F)))
        Dim near = Function(x As Integer, y As Integer) Ink(px, 850, New Rectangle(x - 4, y - 4, 9, 9), True)
        For Each p As Point In {New Point(96, 624), New Point(384, 696), New Point(672, 768), New Point(96, 912), New Point(384, 840)}
            Assert.True(near(p.X, p.Y) > 0, kind & " " & p.ToString())
        Next
        Assert.Equal(0, near(48, 612))
        Assert.Equal(0, near(300, 912))
        If kind = "arrow" Then
            Dim around = Function(x As Integer, y As Integer) Ink(px, 850, New Rectangle(x - 20, y - 20, 41, 41), True)
            Assert.True(around(672, 768) > 4 * Math.Max(around(96, 624), around(96, 912)))
        End If
    End Sub

    ''' <summary>
    ''' A free hand, connected lines and a polygon added through (1 in, 1 in), (2 in, 2 in) and
    ''' (3 in, 1 in), pixels (96, 96), (192, 192) and (288, 96), are burnt on those points: ink at
    ''' each and midway between the first two, none beyond 4 px of the box they span. Burning
    ''' saves and reloads the layer, which read the points as offsets from that box and drew them
    ''' an inch to the right and below. (The free-hand highlighter draws nothing under Mono.)
    ''' </summary>
    <Theory>
    <InlineData("free hand")>
    <InlineData("connected lines")>
    <InlineData("polygon")>
    Public Sub BurntPointAnnotationLiesOnItsPoints(ByVal kind As String)
        Dim pts As PointF() = {New PointF(1, 1), New PointF(2, 2), New PointF(3, 1)}
        Dim px As Integer() = Burnt(Function(m)
                                        Select Case kind
                                            Case "free hand" : Return m.AddFreeHandAnnot(Color.Black, pts)
                                            Case "connected lines" : Return m.AddConnectedLinesAnnot(Color.Black, pts)
                                            Case Else : Return m.AddPolygonAnnot(Color.Black, Color.Blue, pts)
                                        End Select
                                    End Function)
        Assert.Equal(0, Ink(px, 850, New Rectangle(92, 92, 201, 105), False))
        For Each p As Point In {New Point(96, 96), New Point(144, 144), New Point(192, 192), New Point(288, 96)}
            Assert.True(Ink(px, 850, New Rectangle(p.X - 2, p.Y - 2, 5, 5), True) > 0, kind & " " & p.ToString())
        Next
    End Sub

    ''' <summary>The viewer's window as its pixels, row after row.</summary>
    Private Shared Function Shown(ByVal v As TestViewer) As Integer()
        v.Refresh()
        Application.DoEvents()
        Using shot As New Bitmap(v.Width, v.Height)
            Using g As Graphics = Graphics.FromImage(shot)
                g.CopyFromScreen(v.PointToScreen(Point.Empty), Point.Empty, v.Size)
            End Using
            Return PixelsOf(shot)
        End Using
    End Function

    ''' <summary>
    ''' In the viewer (the 300 x 400 px page at zoom 1: a page pixel is a screen pixel) a text
    ''' annotation 2 x 1.5 inch from (0.5 in, 1.5 in), page pixels 48..240 x 144..288, shows its
    ''' text inside that box, nothing in the 40 px above or below it, and where burning the
    ''' annotation into the page then puts it.
    ''' </summary>
    <Fact>
    Public Sub ShownTextLiesInsideItsBoxWhereItIsBurnt()
        Using host As New ViewerHost()
            host.Open(host.MakeImageFile("page.png", Color.White, ImageFormat.Png))
            Dim v As TestViewer = host.Viewer
            v.AnnotationManager.AddTextAnnot(0.5, 1.5, 2, 1.5, "Shown text")
            Dim x1, y1, x2, y2 As Integer
            v.CoordDocumentToViewer(48, 144, x1, y1)
            v.CoordDocumentToViewer(240, 288, x2, y2)
            Assert.Equal(New Drawing.Size(192, 144), New Drawing.Size(x2 - x1, y2 - y1))
            Dim box As New Rectangle(x1, y1, x2 - x1, y2 - y1)
            Dim px As Integer() = Shown(v)
            Assert.Equal(0, Ink(px, v.Width, New Rectangle(x1, y1 - 40, box.Width, 40), True))
            Assert.Equal(0, Ink(px, v.Width, New Rectangle(x1, y2, box.Width, 40), True))
            Dim inkRows = Function(p As Integer()) Enumerable.Range(y1 - 40, box.Height + 80).Where(Function(y) Ink(p, v.Width, New Rectangle(x1, y, box.Width, 1), True) > 0).ToArray()
            Dim rows As Integer() = inkRows(px)
            Assert.True(rows.Length > 5)
            LicenceMessage.AnswerWhenShown()
            Assert.Equal(GdPictureStatus.OK, v.AnnotationManager.BurnAnnotationsToPage_Internal(True, GdPictureOutputIntent.IntentColor, v))
            Assert.Equal(0, v.AnnotationManager.GetAnnotationCount_Internal())
            Assert.Equal(rows, inkRows(Shown(v)))
        End Using
    End Sub
End Class
