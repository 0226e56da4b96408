Option Strict Off
Option Explicit On

Imports System.IO
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

Namespace Internal.PDF

    ''' <summary>Drawing on the current page through PDFsharp's XGraphics.</summary>
    Partial Friend Class CTorreZoPDF

        ''' <summary>
        ''' Describes what a font resource name stands for. Embedded starts as True, and only
        ''' AddTrueTypeFontA sets it from a caller's value. MakeFont turns True into Unicode
        ''' encoding and False into WinAnsi encoding, so every standard font and every file font
        ''' registered here is drawn with Unicode encoding.
        ''' </summary>
        Private Class FontSpec
            Friend Family As String
            Friend Bold As Boolean
            Friend Italic As Boolean
            Friend Embedded As Boolean = True
        End Class

        ''' <summary>
        ''' Snapshot pushed by SaveState and popped by RestoreState. Gfx is the token from
        ''' XGraphics.Save, and it can only be restored on the XGraphics that issued it. Blend mode
        ''' and the underline settings are not part of the snapshot, so RestoreState leaves them as
        ''' they currently are.
        ''' </summary>
        Private Class DrawState
            Friend Fill As XColor
            Friend Line As XColor
            Friend FillAlpha As Double
            Friend StrokeAlpha As Double
            Friend LineWidth As Double
            Friend DashOn As Double
            Friend DashOff As Double
            Friend TextSize As Double
            Friend TextMode As Integer
            Friend FontRes As String
            Friend Gfx As XGraphicsState
        End Class

        ''' <summary>
        ''' The one open XGraphics. m_GfxPage holds the m_CurPage value it was opened for, so Gfx
        ''' can tell when the current page has changed and a new XGraphics is needed.
        ''' </summary>
        Private m_Gfx As XGraphics
        Private m_GfxPage As Integer
        Private m_Fill As XColor
        Private m_Line As XColor
        Private m_FillAlpha As Double
        Private m_StrokeAlpha As Double
        Private m_LineWidth As Double
        Private m_DashOn As Double
        Private m_DashOff As Double
        Private m_TextSize As Double
        Private m_TextMode As Integer
        Private m_FontRes As String
        Private m_BlendMode As Integer
        Private m_Underline As PDFTextUnderlineStyle
        Private m_UnderlineWidth As Double
        Private m_UnderlineColor As XColor
        ''' <summary>
        ''' Saved states in last-in-first-out order. EndDraw empties it, because its XGraphicsState
        ''' tokens cannot be restored once their XGraphics is disposed.
        ''' </summary>
        Private m_States As New Stack(Of DrawState)
        ''' <summary>
        ''' Path being built by BeginPath, LineTo, the curve methods or AddGraphicsPath. It is
        ''' consumed by PaintPath or dropped by EndPath. m_PathPoint is the current point, already
        ''' in XGraphics space, which is where the next segment starts.
        ''' </summary>
        Private m_Path As XGraphicsPath
        Private m_PathPoint As XPoint
        ''' <summary>
        ''' Font resource names of the form "F&lt;n&gt;" mapped to their FontSpec. SelectFont only
        ''' accepts keys that are in this map.
        ''' </summary>
        Private m_Fonts As New Dictionary(Of String, FontSpec)
        ''' <summary>
        ''' Image names of the form "Im&lt;n&gt;" created by AddBitmap, mapped to their XImage.
        ''' m_ImageKeys maps such a name to the key, without its slash, under which DrawImage found
        ''' the image in the page's /XObject dictionary.
        ''' </summary>
        Private m_Images As New Dictionary(Of String, XImage)
        Private m_ImageKeys As New Dictionary(Of String, String)
        ' The CCITT G4 or JBIG2 code of bitonal images (BitonalCode).
        Private m_BitonalCodes As New Dictionary(Of XImage, KeyValuePair(Of String, Byte()))
        ''' <summary>
        ''' One counter serves both fonts and images, so names never repeat across the two kinds.
        ''' For example, adding a font and then an image gives "F1" and then "Im2".
        ''' </summary>
        Private m_ResCounter As Integer

        ''' <summary>
        ''' Defaults for the drawing state: black and opaque for fill and line, width 1, no dash,
        ''' text size 12, text mode 0, no font, normal blend, and no underline. The state stack and
        ''' any unfinished path are discarded. m_Gfx is left alone, so callers that also need the
        ''' XGraphics closed call EndDraw themselves.
        ''' </summary>
        Private Sub ResetDrawState()
            m_Fill = XColors.Black
            m_Line = XColors.Black
            m_FillAlpha = 1
            m_StrokeAlpha = 1
            m_LineWidth = 1
            m_DashOn = 0
            m_DashOff = 0
            m_TextSize = 12
            m_TextMode = 0
            m_FontRes = Nothing
            m_BlendMode = 0
            m_Underline = PDFTextUnderlineStyle.TextUnderlineNone
            m_UnderlineWidth = 1
            m_UnderlineColor = XColors.Black
            m_States.Clear()
            m_Path = Nothing
        End Sub

        ''' <summary>The XGraphics of the current page, opened on first use (Nothing without a page).</summary>
        Private Function Gfx() As XGraphics
            ' Without a current page, nothing can be drawn and callers receive Nothing. They test
            ' for that and return early or return GenericError.
            Dim page = CurrentPage()
            If page Is Nothing Then Return Nothing
            ' Reuse applies only while the open XGraphics belongs to the same page number. Touch
            ' runs on both the reuse path and the new path.
            If m_Gfx IsNot Nothing AndAlso m_GfxPage = m_CurPage Then
                Touch()
                Return m_Gfx
            End If
            ' Only one XGraphics is kept open at a time. Closing the previous page's XGraphics
            ' also empties m_States, because its tokens would be useless on the new one.
            EndDraw()
            ' The font resolver is installed before any XGraphics is created here. MakeFont does
            ' the same before it builds an XFont.
            PdfFontResolver.Install()
            ' Append makes new drawing come after the page's existing content.
            m_Gfx = XGraphics.FromPdfPage(page, XGraphicsPdfPageOptions.Append)
            m_GfxPage = m_CurPage
            Touch()
            Return m_Gfx
        End Function

        ''' <summary>Closes the page's XGraphics; transformations set on it end with it.</summary>
        Private Sub EndDraw()
            ' Calls to XGraphics.Save made through SaveState are tied to the disposed object, so
            ' the stack goes with it. The colour, width and font fields stay as they are and apply
            ' to the next XGraphics. Methods that edit page dictionaries directly call this first,
            ' so they do not work on the page while an XGraphics is still open on it.
            If m_Gfx IsNot Nothing Then
                m_Gfx.Dispose()
                m_Gfx = Nothing
                m_States.Clear()
            End If
        End Sub

        Private Function FillBrush() As XBrush
            ' A new brush is made on each call, so the current fill colour and alpha are read at
            ' draw time. An alpha of 0.5 gives Math.Round(127.5), which is 128.
            Return New XSolidBrush(XColor.FromArgb(CInt(Math.Round(m_FillAlpha * 255)), m_Fill))
        End Function

        Private Function LinePen() As XPen
            ' Line colour and alpha are combined the same way as in FillBrush.
            Dim pen As New XPen(XColor.FromArgb(CInt(Math.Round(m_StrokeAlpha * 255)), m_Line), m_LineWidth)
            ' A dash is applied only when DashOn is positive and the width is positive. A zero
            ' width therefore also avoids dividing by zero.
            If m_DashOn > 0 AndAlso m_LineWidth > 0 Then
                pen.DashStyle = XDashStyle.Custom
                ' An XPen dash pattern is given in multiples of the pen width, so both lengths are
                ' divided by it. For width 2 with on 6 and off 3, the pattern is {3, 1.5}. An off
                ' length of 0 becomes 0.001, which keeps the gap value above zero.
                pen.DashPattern = New Double() {m_DashOn / m_LineWidth, Math.Max(m_DashOff, 0.001) / m_LineWidth}
            End If
            Return pen
        End Function

        Private Shared Function Clamp01(ByVal v As Single) As Double
            ' Keeps colour and alpha components within 0 to 1. For example, 1.3 becomes 1 and -0.2
            ' becomes 0.
            Return Math.Max(0.0, Math.Min(1.0, CDbl(v)))
        End Function

#Region "Graphics state"

        Friend Function ResetGraphicsState() As GdPictureStatus
            ' Needs a page even though nothing is drawn, so it matches the other page-bound calls.
            If CurrentPage() Is Nothing Then Return GdPictureStatus.GenericError
            ' The XGraphics is closed first, which ends any transformations made on it. The
            ' selected font is the only setting carried across the reset.
            EndDraw()
            Dim font As String = m_FontRes
            ResetDrawState()
            m_FontRes = font
            Return GdPictureStatus.OK
        End Function

        Friend Sub SaveState()
            ' Saving opens the page's XGraphics if it is not open yet, so SaveState on a document
            ' without a current page does nothing.
            Dim g = Gfx()
            If g Is Nothing Then Exit Sub
            m_States.Push(New DrawState With {.Fill = m_Fill, .Line = m_Line, .FillAlpha = m_FillAlpha, .StrokeAlpha = m_StrokeAlpha,
                .LineWidth = m_LineWidth, .DashOn = m_DashOn, .DashOff = m_DashOff, .TextSize = m_TextSize, .TextMode = m_TextMode,
                .FontRes = m_FontRes, .Gfx = g.Save()})
        End Sub

        Friend Sub RestoreState()
            ' This does nothing when nothing was saved, or when EndDraw has already closed the
            ' XGraphics and emptied the stack. An unmatched RestoreState after a page change is
            ' therefore ignored.
            If m_States.Count = 0 OrElse m_Gfx Is Nothing Then Exit Sub
            Dim s = m_States.Pop()
            m_Gfx.Restore(s.Gfx)
            m_Fill = s.Fill : m_Line = s.Line : m_FillAlpha = s.FillAlpha : m_StrokeAlpha = s.StrokeAlpha
            m_LineWidth = s.LineWidth : m_DashOn = s.DashOn : m_DashOff = s.DashOff
            m_TextSize = s.TextSize : m_TextMode = s.TextMode : m_FontRes = s.FontRes
        End Sub

        Friend Sub SetLineWidth(ByVal Width As Single)
            ' Negative results are raised to 0. A width of 0 also switches off dashing in LinePen.
            m_LineWidth = Math.Max(0, GL(Width))
        End Sub

        Friend Sub SetLineDash(ByVal DashOn As Single, ByVal DashOff As Single)
            ' Only a positive DashOn gives a dashed pen, so SetLineDash(0, x) draws solid lines.
            m_DashOn = GL(DashOn)
            m_DashOff = GL(DashOff)
        End Sub

        Friend Sub SetLineNoDash()
            m_DashOn = 0
            m_DashOff = 0
        End Sub

        ''' <summary>Kept for the graphics state; XGraphics paints every blend mode as Normal.</summary>
        Friend Sub SetBlendMode(ByVal Mode As Integer)
            m_BlendMode = Mode
        End Sub

        Friend Sub SetFillRGBColor(ByVal Red As Single, ByVal Green As Single, ByVal Blue As Single)
            ' Each component is scaled from 0–1 to 0–255 with CInt, which rounds half to even. For
            ' example, 0.5 gives 127.5 and then 128. Alpha is kept separately and added by
            ' FillBrush.
            m_Fill = XColor.FromArgb(CInt(Clamp01(Red) * 255), CInt(Clamp01(Green) * 255), CInt(Clamp01(Blue) * 255))
        End Sub

        Friend Sub SetFillCYMKColor(ByVal Cyan As Single, ByVal Magenta As Single, ByVal Yellow As Single, ByVal Black As Single)
            ' CMYK components are clamped the same way and stored as a CMYK XColor.
            m_Fill = XColor.FromCmyk(Clamp01(Cyan), Clamp01(Magenta), Clamp01(Yellow), Clamp01(Black))
        End Sub

        Friend Sub SetFillAlpha(ByVal Alpha As Single)
            ' This opacity multiplies into the fill brush, image-mask ink and fill-coloured text.
            m_FillAlpha = Clamp01(Alpha)
        End Sub

        Friend Sub SetLineRGBColor(ByVal Red As Single, ByVal Green As Single, ByVal Blue As Single)
            ' Same scaling as SetFillRGBColor, for the stroke colour.
            m_Line = XColor.FromArgb(CInt(Clamp01(Red) * 255), CInt(Clamp01(Green) * 255), CInt(Clamp01(Blue) * 255))
        End Sub

        Friend Sub SetLineCYMKColor(ByVal Cyan As Single, ByVal Magenta As Single, ByVal Yellow As Single, ByVal Black As Single)
            m_Line = XColor.FromCmyk(Clamp01(Cyan), Clamp01(Magenta), Clamp01(Yellow), Clamp01(Black))
        End Sub

        Friend Sub SetStrokeAlpha(ByVal Alpha As Single)
            ' Used by LinePen and by text in modes 1 and 5.
            m_StrokeAlpha = Clamp01(Alpha)
        End Sub

        ''' <summary>
        ''' Concatenates a PDF matrix (user space: points, y up, from the media box's lower-left)
        ''' to the current transformation. XGraphics works with y down, so the matrix is taken
        ''' through the flip F = [1 0 0 -1 0 H]: F * M * F.
        ''' </summary>
        Friend Sub SetMatrix(ByVal A As Single, ByVal B As Single, ByVal C As Single, ByVal D As Single, ByVal E As Single, ByVal F As Single)
            Dim g = Gfx()
            If g Is Nothing Then Exit Sub
            ' The media box height H is the only page value the flip needs.
            Dim h As Double = CurrentPage().MediaBox.Height
            ' F·M·F written out. For the translation A=1, B=0, C=0, D=1, E=10, F=20 on a page of
            ' H=792, the matrix becomes (1, 0, 0, 1, 10, 792-20-792 = -20). That moves content 10
            ' points right and 20 points up in the y-down space.
            Dim m As New XMatrix(A, -B, -C, D, E + C * h, h - F - D * h)
            ' Prepend puts the new matrix before the existing transform, which is how a PDF cm
            ' operator concatenates.
            g.MultiplyTransform(m, XMatrixOrder.Prepend)
        End Sub

        ''' <summary>Rotates the coordinate system by Angle degrees (counter-clockwise, as in PDF)
        ''' around the page centre.</summary>
        Friend Function AddPageRotation(ByVal Angle As Integer) As GdPictureStatus
            Dim g = Gfx()
            If g Is Nothing Then Return GdPictureStatus.GenericError
            Dim page = CurrentPage()
            ' With y pointing down, a positive XGraphics angle turns clockwise, so the angle is
            ' negated. For example, 90 becomes -90 around the centre of the media box.
            g.RotateAtTransform(-Angle, New XPoint(page.MediaBox.Width / 2, page.MediaBox.Height / 2))
            Return GdPictureStatus.OK
        End Function

        Friend Sub Rotate(ByVal AtX As Single, ByVal AtY As Single, ByVal Angle As Single)
            Dim g = Gfx()
            If g Is Nothing Then Exit Sub
            ' Same negation as AddPageRotation, around the given point mapped through GX and GY.
            g.RotateAtTransform(-Angle, New XPoint(GX(AtX), GY(AtY)))
        End Sub

#End Region

#Region "Shapes"

        Private Sub Paint(ByVal path As XGraphicsPath, ByVal Fill As Boolean, ByVal Stroke As Boolean)
            Dim g = Gfx()
            ' When neither fill nor stroke is asked for, no drawing call is made.
            If g Is Nothing OrElse (Not Fill AndAlso Not Stroke) Then Exit Sub
            ' The part not asked for is passed as Nothing, so DrawPath fills only, strokes only,
            ' or does both. Pen and brush are built from the current state at this moment.
            g.DrawPath(If(Stroke, LinePen(), Nothing), If(Fill, FillBrush(), Nothing), path)
        End Sub

        ''' <summary>A rectangle between two user-space corners, in XGraphics space.</summary>
        Private Function GRect(ByVal X1 As Single, ByVal Y1 As Single, ByVal X2 As Single, ByVal Y2 As Single) As XRect
            ' The corners can come in either order.
            Dim ax As Double = GX(X1), bx As Double = GX(X2), ay As Double = GY(Y1), by As Double = GY(Y2)
            ' Min and Abs normalise the box. For example, ax=100 and bx=40 give X=40 and Width=60,
            ' so reversed corners never produce a negative size.
            Return New XRect(Math.Min(ax, bx), Math.Min(ay, by), Math.Abs(bx - ax), Math.Abs(by - ay))
        End Function

        Friend Sub DrawLine(ByVal X1 As Single, ByVal Y1 As Single, ByVal X2 As Single, ByVal Y2 As Single)
            Dim g = Gfx()
            If g Is Nothing Then Exit Sub
            ' A plain stroke with the current pen, including its dash and alpha.
            g.DrawLine(LinePen(), GX(X1), GY(Y1), GX(X2), GY(Y2))
        End Sub

        ''' <summary>An ellipse in the box whose corner is (Left, Top) - the corner nearest the origin
        ''' - with the given width and height.</summary>
        Friend Sub DrawEllipse(ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single, ByVal Fill As Boolean, ByVal Stroke As Boolean)
            If CurrentPage() Is Nothing Then Exit Sub
            Dim p As New XGraphicsPath()
            ' The opposite corner is (Left+Width, Top+Height). GRect normalises the pair, so
            ' either y direction gives the same box.
            p.AddEllipse(GRect(Left, Top, Left + Width, Top + Height))
            Paint(p, Fill, Stroke)
        End Sub

        Friend Sub DrawCircle(ByVal X As Single, ByVal Y As Single, ByVal Radius As Single, ByVal Fill As Boolean, ByVal Stroke As Boolean)
            If CurrentPage() Is Nothing Then Exit Sub
            Dim p As New XGraphicsPath()
            ' The bounding square has side 2·Radius around the centre.
            p.AddEllipse(GRect(X - Radius, Y - Radius, X + Radius, Y + Radius))
            Paint(p, Fill, Stroke)
        End Sub

        Friend Sub DrawRectangle(ByVal Left As Single, ByVal Top As Single, ByVal Right As Single, ByVal Bottom As Single, ByVal Fill As Boolean, ByVal Stroke As Boolean)
            If CurrentPage() Is Nothing Then Exit Sub
            Dim p As New XGraphicsPath()
            p.AddRectangle(GRect(Left, Top, Right, Bottom))
            Paint(p, Fill, Stroke)
        End Sub

        Friend Sub DrawRoundedRectangle(ByVal Left As Single, ByVal Top As Single, ByVal Right As Single, ByVal Bottom As Single, ByVal Radius As Single, ByVal Fill As Boolean, ByVal Stroke As Boolean)
            If CurrentPage() Is Nothing Then Exit Sub
            Dim r = GRect(Left, Top, Right, Bottom)
            ' AddRoundedRectangle takes the width and height of the corner ellipse, so the radius
            ' is doubled. A radius of 5 gives d=10.
            Dim d As Double = GL(Radius) * 2
            Dim p As New XGraphicsPath()
            p.AddRoundedRectangle(r.X, r.Y, r.Width, r.Height, d, d)
            Paint(p, Fill, Stroke)
        End Sub

        ''' <summary>An arc (or pie) of the circle centred on (CenterX, CenterY); angles in degrees,
        ''' counter-clockwise from the x axis as in PDF.</summary>
        Friend Sub DrawArc(ByVal CenterX As Single, ByVal CenterY As Single, ByVal Radius As Single, ByVal StartAngle As Single, ByVal EndAngle As Single, ByVal Pie As Boolean, ByVal Fill As Boolean, ByVal Stroke As Boolean, ByVal Close As Boolean)
            If CurrentPage() Is Nothing Then Exit Sub
            Dim r = GRect(CenterX - Radius, CenterY - Radius, CenterX + Radius, CenterY + Radius)
            ' For Start 0 and End 90, sweep is 90. AddArc(r, -0, -90) then runs counter-clockwise
            ' on the page, because XGraphics angles run clockwise in y-down space.
            Dim sweep As Double = EndAngle - StartAngle
            Dim p As New XGraphicsPath()
            If Pie Then
                ' AddPie adds nothing in PDFsharp: the pie is the centre, the arc, and back.
                p.AddLine(r.X + r.Width / 2, r.Y + r.Height / 2, r.X + r.Width / 2, r.Y + r.Height / 2)
                p.AddArc(r, -StartAngle, -sweep)
                p.CloseFigure()
            Else
                p.AddArc(r, -StartAngle, -sweep)
                ' Without Pie, Close joins the arc's two ends with a straight chord.
                If Close Then p.CloseFigure()
            End If
            Paint(p, Fill, Stroke)
        End Sub

#End Region

#Region "Paths"

        Friend Sub BeginPath(ByVal X As Single, ByVal Y As Single)
            ' Any path not yet painted is replaced. The start point becomes the current point and
            ' no segment is added.
            If CurrentPage() Is Nothing Then Exit Sub
            m_Path = New XGraphicsPath()
            m_PathPoint = New XPoint(GX(X), GY(Y))
        End Sub

        Friend Sub LineTo(ByVal X As Single, ByVal Y As Single)
            ' Without BeginPath or AddGraphicsPath, segment calls are ignored.
            If m_Path Is Nothing Then Exit Sub
            Dim p As New XPoint(GX(X), GY(Y))
            ' Each segment starts at the current point, which is then moved to the segment's end.
            m_Path.AddLine(m_PathPoint, p)
            m_PathPoint = p
        End Sub

        Friend Sub AddCurveToPath3(ByVal X1 As Single, ByVal Y1 As Single, ByVal X2 As Single, ByVal Y2 As Single, ByVal X3 As Single, ByVal Y3 As Single)
            If m_Path Is Nothing Then Exit Sub
            Dim p3 As New XPoint(GX(X3), GY(Y3))
            ' A cubic Bézier with both control points given explicitly, as in the PDF operator c.
            m_Path.AddBezier(m_PathPoint, New XPoint(GX(X1), GY(Y1)), New XPoint(GX(X2), GY(Y2)), p3)
            m_PathPoint = p3
        End Sub

        ''' <summary>The first control point is the current point (PDF operator v).</summary>
        Friend Sub AddCurveToPath2(ByVal X2 As Single, ByVal Y2 As Single, ByVal X3 As Single, ByVal Y3 As Single)
            If m_Path Is Nothing Then Exit Sub
            Dim p3 As New XPoint(GX(X3), GY(Y3))
            m_Path.AddBezier(m_PathPoint, m_PathPoint, New XPoint(GX(X2), GY(Y2)), p3)
            m_PathPoint = p3
        End Sub

        ''' <summary>The second control point is the end point (PDF operator y).</summary>
        Friend Sub AddCurveToPath1(ByVal X1 As Single, ByVal Y1 As Single, ByVal X3 As Single, ByVal Y3 As Single)
            If m_Path Is Nothing Then Exit Sub
            Dim p3 As New XPoint(GX(X3), GY(Y3))
            m_Path.AddBezier(m_PathPoint, New XPoint(GX(X1), GY(Y1)), p3, p3)
            m_PathPoint = p3
        End Sub

        Friend Sub AddGraphicsPath(ByVal Path As Drawing2D.GraphicsPath)
            ' An empty GraphicsPath or a missing page leaves m_Path untouched.
            If CurrentPage() Is Nothing OrElse Path Is Nothing OrElse Path.PointCount = 0 Then Exit Sub
            Dim pts = Path.PathPoints
            Dim types = Path.PathTypes
            ' A GraphicsPath can start a path on its own or be appended to one begun with
            ' BeginPath.
            If m_Path Is Nothing Then m_Path = New XGraphicsPath()
            Dim i As Integer = 0
            Dim start As XPoint
            While i < pts.Length
                ' The low three bits of a PathTypes entry give the point type: 0 starts a figure,
                ' 1 is a line, 3 is a Bézier point. The 0x80 bit marks the point that closes the
                ' subpath.
                Dim t As Integer = types(i) And 7
                Dim p As New XPoint(GX(pts(i).X), GY(pts(i).Y))
                If t = 0 Then
                    m_Path.StartFigure()
                    start = p
                    m_PathPoint = p
                    i += 1
                ElseIf t = 1 Then
                    m_Path.AddLine(m_PathPoint, p)
                    m_PathPoint = p
                    i += 1
                ElseIf t = 3 AndAlso i + 2 < pts.Length Then
                    Dim p2 As New XPoint(GX(pts(i + 1).X), GY(pts(i + 1).Y))
                    Dim p3 As New XPoint(GX(pts(i + 2).X), GY(pts(i + 2).Y))
                    m_Path.AddBezier(m_PathPoint, p, p2, p3)
                    m_PathPoint = p3
                    ' Together with the i += 1 below, i moves past all three points, so types(i -
                    ' 1) refers to the Bézier's end point.
                    i += 2
                    t = types(i)
                    i += 1
                Else
                    i += 1
                End If
                ' The close marker sits on the last point of a segment. After closing, the current
                ' point returns to the figure's start, which is where the next line begins.
                If (types(i - 1) And &H80) <> 0 Then
                    m_Path.CloseFigure()
                    m_PathPoint = start
                End If
            End While
        End Sub

        Friend Sub ClosePath()
            ' Only the figure is closed. m_PathPoint stays where it was, unlike the close step in
            ' AddGraphicsPath.
            If m_Path IsNot Nothing Then m_Path.CloseFigure()
        End Sub

        ''' <summary>Ends the path without painting it.</summary>
        Friend Sub EndPath()
            m_Path = Nothing
        End Sub

        Private Sub PaintPath(ByVal close As Boolean, ByVal fill As Boolean, ByVal stroke As Boolean, ByVal evenOdd As Boolean)
            If m_Path Is Nothing Then Exit Sub
            ' close adds the closing segment before painting, as in the PDF operators s, b and b*.
            If close Then m_Path.CloseFigure()
            ' evenOdd selects the even-odd rule (Alternate). Otherwise the nonzero rule (Winding)
            ' is used.
            m_Path.FillMode = If(evenOdd, XFillMode.Alternate, XFillMode.Winding)
            Paint(m_Path, fill, stroke)
            ' The path is used up by every paint, even when Paint had no page to draw on.
            m_Path = Nothing
        End Sub

        Friend Sub StrokePath()
            ' PDF S: stroke only.
            PaintPath(False, False, True, False)
        End Sub

        Friend Sub CloseAndStrokePath()
            ' PDF s: close, then stroke.
            PaintPath(True, False, True, False)
        End Sub

        Friend Sub FillPath()
            ' PDF f: fill with the nonzero rule.
            PaintPath(False, True, False, False)
        End Sub

        Friend Sub FillPathOdd()
            ' PDF f*: fill with the even-odd rule.
            PaintPath(False, True, False, True)
        End Sub

        Friend Sub FillAndStrokePath()
            ' PDF B: fill with the nonzero rule, then stroke.
            PaintPath(False, True, True, False)
        End Sub

        Friend Sub FillAndStrokePathOdd()
            ' PDF B*: fill with the even-odd rule, then stroke.
            PaintPath(False, True, True, True)
        End Sub

        Friend Sub CloseAndFillAndStrokePath()
            ' PDF b: close, fill with the nonzero rule, then stroke.
            PaintPath(True, True, True, False)
        End Sub

        Friend Sub CloseAndFillAndStrokePathOdd()
            ' PDF b*: close, fill with the even-odd rule, then stroke.
            PaintPath(True, True, True, True)
        End Sub

#End Region

#Region "Fonts and text"

        Private Function NewFontRes(ByVal spec As FontSpec) As String
            m_ResCounter += 1
            ' The counter is incremented first. A counter at 4 gives "F5".
            Dim name As String = "F" & m_ResCounter.ToString()
            m_Fonts(name) = spec
            Return name
        End Function

        Friend Function AddStandardFont(ByVal StdFont As PdfStandardFont) As String
            ' Without a document, an empty name is returned and nothing is stored.
            If m_Doc Is Nothing Then Return ""
            Dim s As New FontSpec
            Select Case StdFont
                ' The Case ranges cover the enum values between the named members, so they follow
                ' the order in which PdfStandardFont declares them. Values outside the listed
                ' ranges fall to Times.
                Case PdfStandardFont.PdfStandardFontCourier To PdfStandardFont.PdfStandardFontCourierOblique : s.Family = "Courier"
                Case PdfStandardFont.PdfStandardFontHelvetica To PdfStandardFont.PdfStandardFontHelveticaOblique : s.Family = "Helvetica"
                Case PdfStandardFont.PdfStandardFontSymbol : s.Family = "Symbol"
                Case PdfStandardFont.PdfStandardFontZapfDingbats : s.Family = "ZapfDingbats"
                Case Else : s.Family = "Times"
            End Select
            Dim n As String = StdFont.ToString()
            ' Style is read from the member's name. For example,
            ' PdfStandardFontHelveticaBoldOblique gives Helvetica with Bold and Italic set.
            s.Bold = n.Contains("Bold")
            s.Italic = n.Contains("Oblique") OrElse n.Contains("Italic")
            Return NewFontRes(s)
        End Function

        Friend Function AddTrueTypeFontA(ByVal FontName As String, ByVal Bold As Boolean, ByVal Italic As Boolean, ByVal Embedded As Boolean, ByVal CharSet As FontCharSet) As String
            ' The family is stored as given. Whether it can be found is only seen at draw time,
            ' when MakeFont builds the XFont.
            If m_Doc Is Nothing OrElse String.IsNullOrEmpty(FontName) Then Return ""
            Return NewFontRes(New FontSpec With {.Family = FontName, .Bold = Bold, .Italic = Italic, .Embedded = Embedded})
        End Function

        ''' <summary>
        ''' A font not to embed is drawn as a WinAnsi TrueType font (MakeFont), which the only
        ''' PdfFont objects of that subtype are. Before a save each gets a plain copy of its
        ''' descriptor and a name without subset tag and spaces (as a PostScript name): PDFsharp
        ''' then adds its font file to the old descriptor only, which is no longer referenced and
        ''' is not written.
        ''' </summary>
        Private Sub UnembedFonts()
            ' Every page's /Resources /Font entries are visited, and indirect entries are followed
            ' with Deref.
            For Each page As PdfPage In m_Doc.Pages
                Dim res = page.Elements.GetDictionary("/Resources")
                Dim fonts = If(res IsNot Nothing, res.Elements.GetDictionary("/Font"), Nothing)
                If fonts Is Nothing Then Continue For
                For Each key In fonts.Elements.Keys
                    Dim f = TryCast(Deref(fonts.Elements(key)), PdfSharp.Pdf.Advanced.PdfFont)
                    ' Only fonts whose /Subtype is /TrueType are changed.
                    If f Is Nothing OrElse f.Elements.GetName("/Subtype") <> "/TrueType" Then Continue For
                    Dim fd = TryCast(Deref(f.Elements("/FontDescriptor")), PdfDictionary)
                    If fd Is Nothing Then Continue For
                    ' The descriptor is copied entry by entry into a new dictionary. The values
                    ' are the same items, so only the dictionary itself is new.
                    Dim plain As New PdfDictionary(m_Doc)
                    For Each k In fd.Elements.Keys
                        plain.Elements(k) = fd.Elements(k)
                    Next
                    ' A six-letter uppercase subset tag and all spaces are removed. For example,
                    ' "/ABCDEF+Arial Bold" becomes "/ArialBold".
                    Dim name As String = System.Text.RegularExpressions.Regex.Replace(f.Elements.GetName("/BaseFont"), "^/[A-Z]{6}\+", "/").Replace(" ", "")
                    plain.Elements.SetName("/FontName", name)
                    f.Elements.SetName("/BaseFont", name)
                    ' The copy becomes an indirect object of the document, so the font can point
                    ' to it by reference instead of to the old descriptor.
                    m_Doc.Internals.AddObject(plain)
                    f.Elements.SetReference("/FontDescriptor", plain)
                Next
            Next
        End Sub

        Friend Function AddType3FontFromNameU(ByVal FontName As String, ByVal CharSet As FontCharSet, ByVal Bold As Boolean, ByVal Italic As Boolean, ByVal Underline As Boolean, ByVal StrikeOut As Boolean, ByVal Embedded As Boolean, ByVal Vertical As Boolean, ByVal Symbolic As Boolean) As String
            ' Only the name, bold, italic and embedding values are passed on to the TrueType path.
            Return AddTrueTypeFontA(FontName, Bold, Italic, Embedded, CharSet)
        End Function

        Friend Function AddTrueTypeFontFileA(ByVal FilePath As String, ByVal Bold As Boolean, ByVal Italic As Boolean, ByVal Embedded As Boolean, ByVal CharSet As FontCharSet) As String
            ' Forwards to the file-based method with no family name.
            Return AddType3FontFromFileU(FilePath, Nothing, CharSet, Bold, Italic, False, False, Embedded, False, False)
        End Function

        Friend Function AddType3FontFromFileU(ByVal FilePath As String, ByVal FontName As String, ByVal CharSet As FontCharSet, ByVal Bold As Boolean, ByVal Italic As Boolean, ByVal Underline As Boolean, ByVal StrikeOut As Boolean, ByVal Embedded As Boolean, ByVal Vertical As Boolean, ByVal Symbolic As Boolean) As String
            ' A missing file returns "" before the resolver is involved.
            If m_Doc Is Nothing OrElse String.IsNullOrEmpty(FilePath) OrElse Not File.Exists(FilePath) Then Return ""
            ' The file is registered under a key built from its full path, so the same file given
            ' as a relative path and as a full path uses one key. A Nothing family means
            ' registration failed, and "" is returned.
            Dim family As String = PdfFontResolver.Instance.RegisterFile(FilePath, "file:" & Path.GetFullPath(FilePath))
            If family Is Nothing Then Return ""
            ' Embedded is not set here, so the spec keeps its default of True.
            Return NewFontRes(New FontSpec With {.Family = family, .Bold = Bold, .Italic = Italic})
        End Function

        Friend Function SelectFont(ByVal FontResName As String) As GdPictureStatus
            ' Only names produced by the Add*Font methods are accepted. Other names leave the
            ' current font selected.
            If FontResName Is Nothing OrElse Not m_Fonts.ContainsKey(FontResName) Then Return GdPictureStatus.InvalidParameter
            m_FontRes = FontResName
            Return GdPictureStatus.OK
        End Function

        Friend Sub SetTextSize(ByVal Size As Single)
            ' Zero and negative sizes are ignored. The size is used as points by MakeFont.
            If Size > 0 Then m_TextSize = Size
        End Sub

        Friend Sub SetTextMode(ByVal Mode As Integer)
            ' PDF text rendering modes. TextBrush only gives 1, 3, 5 and 7 a different brush.
            m_TextMode = Mode
        End Sub

        Friend Sub SetUnderlineStyle(ByVal Style As PDFTextUnderlineStyle)
            m_Underline = Style
        End Sub

        Friend Sub SetUnderlineWidth(ByVal Width As Single)
            ' The underline pen width is not clamped here, unlike SetLineWidth.
            m_UnderlineWidth = GL(Width)
        End Sub

        Friend Sub SetUnderlineColor(ByVal Red As Integer, ByVal Green As Integer, ByVal Blue As Integer)
            ' Only the low byte of each value is kept. For example, 300 becomes 44 and -1 becomes
            ' 255.
            m_UnderlineColor = XColor.FromArgb(Red And 255, Green And 255, Blue And 255)
        End Sub

        Private Function MakeFont(ByVal res As String, ByVal size As Double) As XFont
            Dim spec As FontSpec = Nothing
            ' Unknown or empty resource names give Nothing. Drawing calls then return
            ' InvalidParameter, and the measuring calls return 0.
            If res Is Nothing OrElse Not m_Fonts.TryGetValue(res, spec) Then Return Nothing
            PdfFontResolver.Install()
            Dim style As XFontStyleEx = XFontStyleEx.Regular
            If spec.Bold Then style = style Or XFontStyleEx.Bold
            If spec.Italic Then style = style Or XFontStyleEx.Italic
            ' A new XFont is built on each call from the stored spec. WinAnsi is used for fonts
            ' not to be embedded, and UnembedFonts looks for the TrueType font objects this
            ' produces.
            Return New XFont(spec.Family, size, style, New XPdfFontOptions(If(spec.Embedded, PdfFontEncoding.Unicode, PdfFontEncoding.WinAnsi)))
        End Function

        ''' <summary>The text brush; invisible text (mode 3) is painted fully transparent, so it
        ''' stays searchable and extractable.</summary>
        Private Function TextBrush() As XBrush
            ' Modes 3 and 7 keep the fill colour but with alpha 0.
            If m_TextMode = 3 OrElse m_TextMode = 7 Then Return New XSolidBrush(XColor.FromArgb(0, m_Fill))
            ' Modes 1 and 5 paint the glyphs solid in the line colour with the stroke alpha. The
            ' remaining modes use the fill brush.
            If m_TextMode = 1 OrElse m_TextMode = 5 Then Return New XSolidBrush(XColor.FromArgb(CInt(Math.Round(m_StrokeAlpha * 255)), m_Line))
            Return FillBrush()
        End Function

        ''' <summary>
        ''' Lock object for the one measuring context that all instances share.
        ''' </summary>
        Private Shared ReadOnly s_Measure As New Object()
        Private Shared s_MeasureGfx As XGraphics

        Private Shared Function MeasureGfx() As XGraphics
            ' Created on first use and then kept. It is only reached through MeasureText, so it is
            ' created inside the lock.
            If s_MeasureGfx Is Nothing Then s_MeasureGfx = XGraphics.CreateMeasureContext(New XSize(1000, 1000), XGraphicsUnit.Point, XPageDirection.Downwards, New PdfSharp.Events.RenderEvents())
            Return s_MeasureGfx
        End Function

        Private Function MeasureText(ByVal text As String, ByVal font As XFont) As XSize
            SyncLock s_Measure
                ' A Nothing text is measured as empty, giving width 0.
                Return MeasureGfx().MeasureString(If(text, ""), font, XStringFormats.Default)
            End SyncLock
        End Function

        Friend Function DrawText(ByVal DstX As Single, ByVal DstY As Single, ByVal Text As String) As GdPictureStatus
            ' The same as rotated text with angle 0.
            Return DrawRotatedText(DstX, DstY, 0, Text)
        End Function

        ''' <summary>Draws Text with its baseline starting at (DstX, DstY), turned by Angle degrees
        ''' counter-clockwise.</summary>
        Friend Function DrawRotatedText(ByVal DstX As Single, ByVal DstY As Single, ByVal Angle As Single, ByVal Text As String) As GdPictureStatus
            Dim g = Gfx()
            If g Is Nothing Then Return GdPictureStatus.GenericError
            Dim font = MakeFont(m_FontRes, m_TextSize)
            If font Is Nothing Then Return GdPictureStatus.InvalidParameter
            Dim x As Double = GX(DstX), y As Double = GY(DstY)
            ' The rotation is scoped between Save and Restore, so it does not carry over to later
            ' drawing. The underline drawn inside the scope turns with the text.
            Dim st = g.Save()
            ' The angle is negated, as in Rotate, and the turn is around the baseline start point.
            If Angle <> 0 Then g.RotateAtTransform(-Angle, New XPoint(x, y))
            g.DrawString(If(Text, ""), font, TextBrush(), x, y, XStringFormats.BaseLineLeft)
            If m_Underline = PDFTextUnderlineStyle.TextUnderlineSingle Then
                Dim w As Double = MeasureText(Text, font).Width
                ' The underline lies 0.12 × size below the baseline in y-down space. A 10-point
                ' size puts it 1.2 below.
                Dim uy As Double = y + m_TextSize * 0.12
                ' Only the single style is drawn. Its width comes from the text as measured in
                ' this font.
                g.DrawLine(New XPen(m_UnderlineColor, m_UnderlineWidth), x, uy, x + w, uy)
            End If
            g.Restore(st)
            Return GdPictureStatus.OK
        End Function

        ''' <summary>Wraps Text in the box and aligns it: 0 near, 1 centre, 2 far (the values of
        ''' StringAlignment), horizontally and vertically.</summary>
        Friend Function DrawTextBox(ByVal Left As Single, ByVal Top As Single, ByVal Right As Single, ByVal Bottom As Single, ByVal HAlign As Integer, ByVal VAlign As Integer, ByVal Text As String) As GdPictureStatus
            Dim g = Gfx()
            If g Is Nothing Then Return GdPictureStatus.GenericError
            Dim font = MakeFont(m_FontRes, m_TextSize)
            If font Is Nothing Then Return GdPictureStatus.InvalidParameter
            Dim box = GRect(Left, Top, Right, Bottom)
            Dim lines As New List(Of String)
            ' CRLF is normalised to LF before splitting, so each paragraph wraps separately. An
            ' empty paragraph still gives one empty line.
            For Each para In If(Text, "").Replace(vbCrLf, vbLf).Split(ChrW(10))
                Dim line As String = ""
                For Each word In para.Split(" "c)
                    Dim tryLine As String = If(line = "", word, line & " " & word)
                    ' Greedy wrapping: a word moves to a new line only when adding it to a
                    ' non-empty line would pass the box width. A single word wider than the box
                    ' keeps a line to itself and is not broken.
                    If line <> "" AndAlso MeasureText(tryLine, font).Width > box.Width Then
                        lines.Add(line)
                        line = word
                    Else
                        line = tryLine
                    End If
                Next
                lines.Add(line)
            Next
            ' Every line advances by the font's line height, and the block height is lines × that
            ' height.
            Dim lineH As Double = font.GetHeight()
            Dim totalH As Double = lineH * lines.Count
            Dim y0 As Double = box.Y
            ' For centring, a box 100 high holding 3 lines of 12 has totalH=36, so y0 = Y + 32.
            ' Far alignment gives Y + 64. When the block is taller than the box, y0 lies above the
            ' box, because nothing clips it.
            If VAlign = 1 Then y0 = box.Y + (box.Height - totalH) / 2
            If VAlign = 2 Then y0 = box.Y + box.Height - totalH
            Dim brush = TextBrush()
            For i As Integer = 0 To lines.Count - 1
                Dim w As Double = MeasureText(lines(i), font).Width
                Dim x As Double = box.X
                ' Each line is aligned by its own measured width, with the same near, centre and
                ' far values as VAlign.
                If HAlign = 1 Then x = box.X + (box.Width - w) / 2
                If HAlign = 2 Then x = box.X + box.Width - w
                g.DrawString(lines(i), font, brush, x, y0 + i * lineH, XStringFormats.TopLeft)
            Next
            Return GdPictureStatus.OK
        End Function

        ''' <summary>Width of Text at TextSize (points), in the current unit.</summary>
        Friend Function GetTextWidth(ByVal Text As String, ByVal TextSize As Single, ByVal FontResName As String) As Single
            ' The size is passed to MakeFont as points.
            Dim font = MakeFont(FontResName, TextSize)
            If font Is Nothing Then Return 0
            ' The width is measured in points and then divided by UnitFactor().
            Return CSng(MeasureText(Text, font).Width / UnitFactor())
        End Function

        ''' <summary>The font size (points) at which Text is Width wide (current unit).</summary>
        Friend Function GetFontHeightForTextWidth(ByVal Text As String, ByVal Width As Single, ByVal FontResName As String) As Single
            ' Width grows in proportion to size, so one measurement at size 100 is enough.
            Dim font = MakeFont(FontResName, 100)
            If font Is Nothing OrElse String.IsNullOrEmpty(Text) Then Return 0
            Dim w As Double = MeasureText(Text, font).Width
            If w <= 0 Then Return 0
            ' Example: text 250 wide at size 100 with a target of 50 after GL gives 50 × 100 / 250
            ' = 20. Unknown fonts, empty text and zero width return 0.
            Return CSng(GL(Width) * 100 / w)
        End Function

        ''' <summary>Line height of the font at TextSize, in the current unit.</summary>
        Friend Function GetTextHeight(ByVal TextSize As Single, ByVal FontResName As String) As Single
            Dim font = MakeFont(FontResName, TextSize)
            If font Is Nothing Then Return 0
            ' The font's line height in points, divided by UnitFactor() in the same way as
            ' GetTextWidth.
            Return CSng(font.GetHeight() / UnitFactor())
        End Function

#End Region

#Region "Images"

        ''' <summary>
        ''' Adds a bitmap as an image resource and returns its name. Colour images are stored as
        ''' JPEG when ColorImageCompression asks for it, 1 bpp images as BitonalImageCompression
        ''' asks (CCITT G4, JBIG2), otherwise losslessly (PNG, Flate in the PDF). With ImageMask the
        ''' image is a stencil: dark pixels take the fill colour, light ones are transparent.
        ''' </summary>
        Friend Function AddBitmap(ByVal Bitmap As Bitmap, ByVal ImageMask As Boolean, ByRef ImageName As String, ByVal Collect As Boolean) As GdPictureStatus
            ' ImageName is cleared first, so every failure returns "" in it.
            ImageName = ""
            If m_Doc Is Nothing Then Return GdPictureStatus.GenericError
            If Bitmap Is Nothing Then Return GdPictureStatus.InvalidParameter
            Dim img As XImage
            Try
                ' Any failure in encoding or reading the bitmap becomes GenericError, and no name
                ' is used up.
                img = ToXImage(Bitmap, ImageMask)
            Catch ex As Exception
                Return GdPictureStatus.GenericError
            End Try
            m_ResCounter += 1
            ' The image is only stored here. It reaches a page when DrawImage draws it.
            ImageName = "Im" & m_ResCounter.ToString()
            m_Images(ImageName) = img
            Return GdPictureStatus.OK
        End Function

        Private Function ToXImage(ByVal bmp As Bitmap, ByVal mask As Boolean) As XImage
            Dim ms As New MemoryStream()
            Dim code As KeyValuePair(Of String, Byte()) = Nothing
            ' Masks skip the G4/JBIG2 coding. Other bitmaps get it only when BitonalCode returns
            ' data.
            If Not mask Then code = BitonalCode(bmp)
            If mask Then
                Using stencil As New Bitmap(bmp.Width, bmp.Height, Imaging.PixelFormat.Format32bppArgb)
                    ' The ink colour is fixed when the image is made. Changing the fill later does
                    ' not recolour an image that has already been added.
                    Dim ink As Color = Color.FromArgb(CInt(Math.Round(m_FillAlpha * 255)), Drawing.Color.FromArgb(m_Fill.R, m_Fill.G, m_Fill.B))
                    For y As Integer = 0 To bmp.Height - 1
                        For x As Integer = 0 To bmp.Width - 1
                            ' The brightness test decides each pixel. For example, 128,128,128 has
                            ' brightness 128/255 ≈ 0.502, which is not below 0.5, so it becomes
                            ' transparent.
                            stencil.SetPixel(x, y, If(bmp.GetPixel(x, y).GetBrightness() < 0.5F, ink, Color.Transparent))
                        Next
                    Next
                    stencil.Save(ms, Imaging.ImageFormat.Png)
                End Using
            ElseIf ColorImageCompression = ImageCompression.ImageCompressionJPEG AndAlso Not IsBitonal(bmp) AndAlso Not HasAlpha(bmp) Then
                Dim codec = Array.Find(Imaging.ImageCodecInfo.GetImageEncoders(), Function(c) c.FormatID = Imaging.ImageFormat.Jpeg.Guid)
                Dim ep As New Imaging.EncoderParameters(1)
                ' Quality is clamped to 1–100. For example, JPEGQuality 0 encodes at 1.
                ep.Param(0) = New Imaging.EncoderParameter(Imaging.Encoder.Quality, CLng(Math.Max(1, Math.Min(100, JPEGQuality))))
                bmp.Save(ms, codec, ep)
            Else
                bmp.Save(ms, Imaging.ImageFormat.Png)
            End If
            ' The stream is rewound so XImage reads from its start.
            ms.Position = 0
            Dim img As XImage = XImage.FromStream(ms)
            ' The coded data is keyed by the XImage object itself, so DrawImage can find it for
            ' this exact image.
            If code.Value IsNot Nothing Then m_BitonalCodes(img) = code
            Return img
        End Function

        ''' <summary>
        ''' A 1 bpp image asked for as CCITT G4 or JBIG2, coded by the image plug-in (G4, K -1) or by
        ''' the JBIG2 encoder in its PDF mode: the PDF filter and the coded data, which DrawImage
        ''' puts into the image XObject that PDFsharp writes. Nothing when not asked or not coded.
        ''' </summary>
        Private Function BitonalCode(ByVal bmp As Bitmap) As KeyValuePair(Of String, Byte())
            Dim g4 As Boolean = (BitonalImageCompression = ImageCompression.Image_CCITT_G4)
            ' Returns the empty pair when the bitmap is not 1 bpp or the setting is neither G4 nor
            ' JBIG2. The caller checks code.Value for Nothing.
            If Not IsBitonal(bmp) OrElse Not (g4 OrElse BitonalImageCompression = ImageCompression.ImageCompressionJBig2) Then Return Nothing
            ' Rows top first; G4 codes 1 bits as black, the JBIG2 encoder takes 0 as black.
            Dim data = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), Imaging.ImageLockMode.ReadOnly, Imaging.PixelFormat.Format1bppIndexed)
            ' The rows keep their padded stride, so the buffer is stride × height bytes.
            Dim bits(data.Stride * bmp.Height - 1) As Byte
            Runtime.InteropServices.Marshal.Copy(data.Scan0, bits, 0, bits.Length)
            bmp.UnlockBits(data)
            ' If palette entry 0 is dark and G4 is wanted, the bits are inverted so 1 means black.
            ' If entry 0 is light and JBIG2 is wanted, the condition is False = False, and they
            ' are also inverted, so 0 means black.
            If (bmp.Palette.Entries(0).GetBrightness() < 0.5F) = g4 Then
                For i As Integer = 0 To bits.Length - 1
                    bits(i) = Not bits(i)
                Next
            End If
            ' G4 of noise takes about twice the bits' room; the plug-in writes the whole code here.
            Dim coded As Byte() = New Byte(bits.Length * 8 + 1024) {}
            Dim src = Runtime.InteropServices.GCHandle.Alloc(bits, Runtime.InteropServices.GCHandleType.Pinned)
            Dim dst = Runtime.InteropServices.GCHandle.Alloc(coded, Runtime.InteropServices.GCHandleType.Pinned)
            ' A temp file is created for both encoders. It is deleted in Finally, including when a
            ' Return in the Try block exits.
            Dim tmp As String = Path.GetTempFileName()
            Try
                If g4 Then
                    ' Only a positive byte count is taken as success. The first n bytes of the
                    ' buffer are returned.
                    Dim n As Integer = modgdimgplug.GDIMGPLUG_CompressCCITT4(src.AddrOfPinnedObject(), dst.AddrOfPinnedObject(), bmp.Width, bmp.Height, data.Stride)
                    If n > 0 Then Return New KeyValuePair(Of String, Byte())("/CCITTFaxDecode", coded.Take(n).ToArray())
                ElseIf JBIG2EncoderImports.modJBig2Encoder.JBIG2ENCODER_RAW2JBG2(src.AddrOfPinnedObject(), bmp.Width, bmp.Height, data.Stride, bmp.HorizontalResolution, bmp.VerticalResolution, tmp, "", 1, 0, 0, JBIG2EncoderImports.modJBig2Encoder.JBIG2ENCODER_LIC) = 0 Then
                    Return New KeyValuePair(Of String, Byte())("/JBIG2Decode", File.ReadAllBytes(tmp))
                End If
            Catch ex As Exception
                ' No encoder: the image stays Flate.
            Finally
                ' The pins are released on every exit, even after an exception.
                src.Free()
                dst.Free()
                File.Delete(tmp)
            End Try
            Return Nothing
        End Function

        ''' <summary>Gives an image XObject the coded data of BitonalCode.</summary>
        Private Sub PutBitonalCode(ByVal x As PdfDictionary, ByVal code As KeyValuePair(Of String, Byte()))
            ' The image is retagged with its new filter. Old decode parameters are removed,
            ' because they belong to the data being replaced.
            x.Elements.SetName("/Filter", code.Key)
            x.Elements.Remove("/DecodeParms")
            If code.Key = "/CCITTFaxDecode" Then
                Dim parms As New PdfDictionary(m_Doc)
                ' K -1 means pure two-dimensional (Group 4) coding. Columns and Rows come from the
                ' XObject's own Width and Height.
                parms.Elements.SetInteger("/K", -1)
                parms.Elements.SetInteger("/Columns", x.Elements.GetInteger("/Width"))
                parms.Elements.SetInteger("/Rows", x.Elements.GetInteger("/Height"))
                x.Elements.SetValue("/DecodeParms", parms)
            End If
            ' One bit per pixel gray, with the default decode. This matches the polarity set in
            ' BitonalCode.
            x.Elements.SetName("/ColorSpace", "/DeviceGray")
            x.Elements.SetInteger("/BitsPerComponent", 1)
            ' Decode, SMask and Mask entries would change how the new bits are read or masked, so
            ' they are removed.
            For Each k In {"/Decode", "/SMask", "/Mask"}
                x.Elements.Remove(k)
            Next
            ' The new coded bytes replace the stream.
            x.Stream.Value = code.Value
        End Sub

        Private Shared Function IsBitonal(ByVal bmp As Bitmap) As Boolean
            Return bmp.PixelFormat = Imaging.PixelFormat.Format1bppIndexed
        End Function

        Private Shared Function HasAlpha(ByVal bmp As Bitmap) As Boolean
            Return Image.IsAlphaPixelFormat(bmp.PixelFormat)
        End Function

        ''' <summary>Draws an image resource with its lower-left corner (upper-left with a top
        ''' origin) at (DstX, DstY).</summary>
        Friend Function DrawImage(ByVal ImageName As String, ByVal DstX As Single, ByVal DstY As Single, ByVal Width As Single, ByVal Height As Single) As GdPictureStatus
            Dim img As XImage = Nothing
            ' Only names from AddBitmap are drawn here. The name is checked before any XGraphics
            ' is opened.
            If ImageName Is Nothing OrElse Not m_Images.TryGetValue(ImageName, img) Then Return GdPictureStatus.InvalidParameter
            Dim g = Gfx()
            If g Is Nothing Then Return GdPictureStatus.GenericError
            Dim before As New List(Of String)
            Dim xobj = PageXObjects(CurrentPage())
            ' The page's XObject keys before drawing. Comparing them afterwards shows which key
            ' PDFsharp gave the image.
            If xobj IsNot Nothing Then before.AddRange(xobj.Elements.Keys)
            ' Width and Height may be negative, because GRect normalises the corners.
            g.DrawImage(img, GRect(DstX, DstY, DstX + Width, DstY + Height))
            ' The page names the image itself; that key is remembered for the resource calls below.
            xobj = PageXObjects(CurrentPage())
            If xobj IsNot Nothing Then
                For Each k In xobj.Elements.Keys
                    ' If the image was already on this page, no new key appears, and the key
                    ' recorded earlier stays in use.
                    If Not before.Contains(k) Then m_ImageKeys(ImageName) = k.TrimStart("/"c)
                Next
            End If
            Dim code As KeyValuePair(Of String, Byte()) = Nothing
            Dim owner As PdfDictionary = Nothing
            Dim placed = PageResource(ImageName, "XObject", owner)
            ' On every draw, the placed XObject is given the image's G4 or JBIG2 data when there
            ' is any.
            If placed IsNot Nothing AndAlso m_BitonalCodes.TryGetValue(img, code) Then PutBitonalCode(placed, code)
            Return GdPictureStatus.OK
        End Function

        Friend Function DrawImageEx(ByVal ImageName As String, ByVal DstX As Single, ByVal DstY As Single, ByVal Width As Single, ByVal Height As Single) As GdPictureStatus
            ' Behaves exactly like DrawImage.
            Return DrawImage(ImageName, DstX, DstY, Width, Height)
        End Function

        ''' <summary>The resource dictionary entry of the current page: ResType ("XObject", "Font"...)
        ''' and the name, an image name from AddBitmap standing for the key it was drawn under.</summary>
        Private Function PageResource(ByVal ResName As String, ByVal ResType As String, ByRef owner As PdfDictionary) As PdfDictionary
            Dim page = CurrentPage()
            If page Is Nothing OrElse String.IsNullOrEmpty(ResName) OrElse String.IsNullOrEmpty(ResType) Then Return Nothing
            Dim key As String = Nothing
            ' A name without a recorded key is used as a key directly, with or without a leading
            ' slash.
            If Not m_ImageKeys.TryGetValue(ResName, key) Then key = ResName.TrimStart("/"c)
            Dim res = page.Elements.GetDictionary("/Resources")
            ' owner is set before the entry check, so a caller can receive the type dictionary
            ' even when the entry is missing.
            owner = If(res IsNot Nothing, res.Elements.GetDictionary("/" & ResType.TrimStart("/"c)), Nothing)
            If owner Is Nothing OrElse Not owner.Elements.ContainsKey("/" & key) Then Return Nothing
            ' Indirect entries are followed. A non-dictionary value gives Nothing.
            Return TryCast(Deref(owner.Elements("/" & key)), PdfDictionary)
        End Function

        ''' <summary>Reads a Boolean entry of a page resource's dictionary; 0 when found, 1 otherwise.</summary>
        Friend Function GetCurrentPageResourceStreamBoolFlag(ByVal ResName As String, ByVal ResType As String, ByVal Flag As String, ByRef Value As Boolean) As Integer
            Dim owner As PdfDictionary = Nothing
            Dim d = PageResource(ResName, ResType, owner)
            If d Is Nothing Then Return 1
            ' The flag name works with or without its slash. A missing flag reads as GetBoolean
            ' returns it.
            Value = d.Elements.GetBoolean("/" & Flag.TrimStart("/"c))
            Return 0
        End Function

        Friend Function SetCurrentPageResourceStreamBoolFlag(ByVal ResName As String, ByVal ResType As String, ByVal Flag As String, ByVal Value As Boolean) As Integer
            ' The drawing is closed before the dictionary is changed directly.
            EndDraw()
            Dim owner As PdfDictionary = Nothing
            Dim d = PageResource(ResName, ResType, owner)
            If d Is Nothing Then Return 1
            d.Elements.SetBoolean("/" & Flag.TrimStart("/"c), Value)
            Touch()
            Return 0
        End Function

        Friend Function RemoveCurrentPageResource(ByVal ResName As String, ByVal ResType As String) As Integer
            EndDraw()
            Dim owner As PdfDictionary = Nothing
            Dim d = PageResource(ResName, ResType, owner)
            If d Is Nothing Then Return 1
            ' The keys are copied first, so removing entries during the loop does not break it.
            ' Every key that points to the same object is removed, not only the requested one.
            For Each k In New List(Of String)(owner.Elements.Keys)
                If Deref(owner.Elements(k)) Is d Then owner.Elements.Remove(k)
            Next
            Touch()
            Return 0
        End Function

        Friend Function DeleteBitmap(ByVal ImageName As String) As GdPictureStatus
            If m_Doc Is Nothing Then Return GdPictureStatus.GenericError
            ' An image from AddBitmap is removed from the map only. Pages it was already drawn on
            ' keep their copies.
            If ImageName IsNot Nothing AndAlso m_Images.Remove(ImageName) Then Return GdPictureStatus.OK
            ' A resource of the document itself: it is taken out of the current page's resources.
            Dim xobj = PageXObjects(CurrentPage())
            ' Otherwise the name is taken as a key of the current page's XObjects. This only
            ' removes the resource entry; content that uses it stays.
            If xobj IsNot Nothing AndAlso ImageName IsNot Nothing AndAlso xobj.Elements.ContainsKey("/" & ImageName.TrimStart("/"c)) Then
                EndDraw()
                xobj.Elements.Remove("/" & ImageName.TrimStart("/"c))
                Touch()
                Return GdPictureStatus.OK
            End If
            Return GdPictureStatus.InvalidParameter
        End Function

        ''' <summary>Replaces an image resource by a bitmap. For an image of the document the
        ''' XObject stream is replaced in place; CheckSize requires the same pixel size.</summary>
        Friend Function ReplaceBitmap(ByVal Bitmap As Bitmap, ByVal ImageMask As Boolean, ByVal ImageName As String, ByVal Collect As Boolean, ByVal CheckSize As Boolean) As GdPictureStatus
            If m_Doc Is Nothing Then Return GdPictureStatus.GenericError
            If Bitmap Is Nothing OrElse String.IsNullOrEmpty(ImageName) Then Return GdPictureStatus.InvalidParameter
            If m_Images.ContainsKey(ImageName) Then
                ' With CheckSize, the pixel sizes must match exactly.
                If CheckSize AndAlso (m_Images(ImageName).PixelWidth <> Bitmap.Width OrElse m_Images(ImageName).PixelHeight <> Bitmap.Height) Then Return GdPictureStatus.InvalidParameter
                ' The new XImage is used by later DrawImage calls. Earlier placements are
                ' unchanged.
                m_Images(ImageName) = ToXImage(Bitmap, ImageMask)
                Return GdPictureStatus.OK
            End If
            Dim xobj = PageXObjects(CurrentPage())
            Dim key As String = "/" & ImageName.TrimStart("/"c)
            If xobj Is Nothing OrElse Not xobj.Elements.ContainsKey(key) Then Return GdPictureStatus.InvalidParameter
            Dim old = TryCast(Deref(xobj.Elements(key)), PdfDictionary)
            If old Is Nothing Then Return GdPictureStatus.InvalidParameter
            ' For a page image, the size check uses the XObject's /Width and /Height.
            If CheckSize AndAlso (old.Elements.GetInteger("/Width") <> Bitmap.Width OrElse old.Elements.GetInteger("/Height") <> Bitmap.Height) Then Return GdPictureStatus.InvalidParameter
            EndDraw()
            ' The new pixels as a plain 8-bit RGB Flate image.
            Dim w As Integer = Bitmap.Width, h As Integer = Bitmap.Height
            ' Three bytes per pixel, rows top to bottom, with alpha dropped. A 2×1 bitmap needs 6
            ' bytes.
            Dim raw(w * h * 3 - 1) As Byte
            Dim k As Integer = 0
            For y As Integer = 0 To h - 1
                For x As Integer = 0 To w - 1
                    Dim c = Bitmap.GetPixel(x, y)
                    raw(k) = c.R : raw(k + 1) = c.G : raw(k + 2) = c.B
                    k += 3
                Next
            Next
            ' Every entry that describes the old encoding, mask or colour is removed before the
            ' new one is written.
            For Each drop In {"/Filter", "/DecodeParms", "/SMask", "/Mask", "/ImageMask", "/Decode", "/ColorSpace", "/BitsPerComponent"}
                old.Elements.Remove(drop)
            Next
            old.Elements.SetInteger("/Width", w)
            old.Elements.SetInteger("/Height", h)
            old.Elements.SetName("/ColorSpace", "/DeviceRGB")
            old.Elements.SetInteger("/BitsPerComponent", 8)
            ' The old stream is dropped, the raw bytes are set, and Zip applies Flate to them.
            old.Stream = Nothing
            old.CreateStream(raw)
            old.Stream.Zip()
            Touch()
            Return GdPictureStatus.OK
        End Function

        ''' <summary>Draws page SrcPage of Source into the rectangle, as a form XObject.</summary>
        Friend Function DrawPage(ByVal Source As CTorreZoPDF, ByVal SrcPage As Integer, ByVal DstX As Single, ByVal DstY As Single, ByVal Width As Single, ByVal Height As Single) As GdPictureStatus
            If Source Is Nothing OrElse Not Source.ValidPage(SrcPage) Then Return GdPictureStatus.InvalidParameter
            If CurrentPage() Is Nothing Then Return GdPictureStatus.GenericError
            ' A new form is built on each call from the bytes returned by Source.CommittedBytes().
            Dim form = XPdfForm.FromStream(New MemoryStream(Source.CommittedBytes()))
            ' SrcPage is passed straight through, after ValidPage has accepted it.
            form.PageNumber = SrcPage
            Dim g = Gfx()
            g.DrawImage(form, GRect(DstX, DstY, DstX + Width, DstY + Height))
            Return GdPictureStatus.OK
        End Function

        ''' <summary>Empties the content of the current page (its resources stay).</summary>
        Friend Function ClearPageContent() As Boolean
            Dim page = CurrentPage()
            If page Is Nothing Then Return False
            ' Open drawing is closed first, so nothing is still being written to the page when its
            ' contents are cleared.
            EndDraw()
            ' The content entries are emptied and /Contents is removed. /Resources is left in
            ' place.
            page.Contents.Elements.Clear()
            page.Elements.Remove("/Contents")
            Touch()
            Return True
        End Function

#End Region

        Friend Shared Function Deref(ByVal item As PdfItem) As PdfItem
            Dim r = TryCast(item, PdfSharp.Pdf.Advanced.PdfReference)
            ' A reference gives its target. Direct items are returned as they are, so callers can
            ' use this on any dictionary entry.
            If r IsNot Nothing Then Return r.Value
            Return item
        End Function

        Private Shared Function PageXObjects(ByVal page As PdfPage) As PdfDictionary
            ' Returns Nothing when there is no page, no /Resources or no /XObject.
            If page Is Nothing Then Return Nothing
            Dim res = page.Elements.GetDictionary("/Resources")
            If res Is Nothing Then Return Nothing
            Return res.Elements.GetDictionary("/XObject")
        End Function

    End Class

End Namespace
