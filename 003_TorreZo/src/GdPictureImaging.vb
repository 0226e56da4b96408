' Draws lines and text onto images identified by integer IDs, and runs a few bitonal cleanup
' filters on them, using flat GDI+ handles and helpers of the surrounding partial class. Each
' drawing method opens a graphics context on the image, creates its brushes, fonts and string
' formats, draws, and then deletes the handles it created, releasing on early error returns the
' ones made so far. Most text methods follow one sequence: a string format that counts trailing
' spaces, a MeasureString call that fixes the text rectangle, any fill or gradient brush built
' from that rectangle, and then DrawString. Each method leaves its last status in the shared
' m_Stat field, so callers of the two measuring functions, which return 0 on failure, read the
' cause from there. The filter methods set m_RectFilter for the image and pass it with a filter
' code to m_Filters.ApplyFilter.
Imports System.Drawing

Partial Public Class GdPictureImaging

    ''' <summary>
    ''' The cFilters object whose ApplyFilter receives the filter code, image ID, m_RectFilter and
    ''' pattern matrix from each Fx method at the end of this class part.
    ''' </summary>
    Private m_Filters As cFilters

    ''' <summary>
    ''' Strokes a straight line from (SrcLeft, SrcTop) to (DstLeft, DstTop) on image ImageID with a
    ''' pen cut from a texture brush of image ImageTexture, so the line shows that image's pixels
    ''' instead of a flat colour. The nested Ifs release handles innermost first: pen, then brush,
    ''' then graphics, each only if its creation succeeded. The result is the first failing status
    ''' or the DrawLineI status.
    ''' </summary>
    Public Function DrawLineTextureFromGdPictureImage(ByVal ImageID As Integer, ByVal ImageTexture As Integer, ByVal SrcLeft As Integer, ByVal SrcTop As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal PenWidth As Integer, ByVal AntiAlias As Boolean) As GdPictureStatus
        Dim lpGraph As IntPtr
        Dim lpTextureBrush As IntPtr
        Dim lpPen As IntPtr
        m_Stat = GetImageGraphicsContext(ImageID, lpGraph, System.Drawing.Imaging.PixelFormat.Undefined, False)
        If m_Stat = GdPictureStatus.OK Then
            ' IIf picks AntiAlias smoothing when AntiAlias is True and None otherwise; the call's
            ' return value is not stored in m_Stat.
            SetSmoothingMode(lpGraph, IIf(AntiAlias, System.Drawing.Drawing2D.SmoothingMode.AntiAlias, System.Drawing.Drawing2D.SmoothingMode.None))
            If m_Stat = GdPictureStatus.OK Then
                ' WrapModeTile repeats the texture image, so a line longer or wider than the
                ' texture is still covered by repeated copies of it.
                m_Stat = CreateTexture(ImageTexture, WrapMode.WrapModeTile, lpTextureBrush)
                If m_Stat = GdPictureStatus.OK Then
                    ' UnitPixel makes PenWidth a count of device pixels; for example, PenWidth 3
                    ' gives a three-pixel-wide stroke whatever the image resolution.
                    m_Stat = CreatePen2(lpTextureBrush, PenWidth, UnitMode.UnitPixel, lpPen)
                    If m_Stat = GdPictureStatus.OK Then
                        m_Stat = DrawLineI(lpGraph, lpPen, SrcLeft, SrcTop, DstLeft, DstTop)
                        ' The pen is deleted whether or not DrawLineI succeeded, and the DrawLineI
                        ' status is what the method returns.
                        DeletePen(lpPen)
                    End If
                    DeleteBrush(lpTextureBrush)
                End If
            End If
            ' The graphics context is released last, inside the outer If, so it is deleted only
            ' when it was actually obtained.
            DeleteGraphics(lpGraph)
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Draws Text in one solid colour under a rotation of Angle degrees applied to the image's
    ''' graphics context. Handles are acquired in the order font family, graphics, brush, font,
    ''' string format, and each failure branch deletes exactly those already created, newest first.
    ''' An ImageID of 0 returns GenericError before anything is allocated.
    ''' </summary>
    Public Function DrawRotatedText(ByVal ImageID As Integer, ByVal Angle As Single, ByVal Text As String, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal FontSize As Single, ByVal FontStyle As FontStyle, ByVal TextColor As Color, ByVal FontName As String, ByVal AntiAlias As Boolean) As GdPictureStatus
        If ImageID = 0 Then
            m_Stat = GdPictureStatus.GenericError
            Return m_Stat
        End If
        ' Len returns 0 for Nothing as well as for an empty string, so a null Text reaches
        ' MeasureString as a zero length instead of raising an error.
        Dim PrintLen As Integer = Len(Text)
        Dim lpFontFamily As IntPtr
        m_Stat = CreateFontFamilyFromName(FontName, Nothing, lpFontFamily)
        If m_Stat <> GdPictureStatus.OK Then
            Return m_Stat
        End If
        Dim lpGraph As IntPtr
        m_Stat = GetImageGraphicsContext(ImageID, lpGraph, System.Drawing.Imaging.PixelFormat.Undefined, False)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        ' True gives anti-aliased glyphs; False gives single-bit-per-pixel glyphs with hard edges.
        SetTextRenderingHint(lpGraph, IIf(AntiAlias, TextRenderingHint.TextRenderingHintAntiAlias, TextRenderingHint.TextRenderingHintSingleBitPerPixel))
        Dim lpBrush As IntPtr
        m_Stat = CreateSolidFill(TextColor, lpBrush)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        Dim lpFont As IntPtr
        m_Stat = CreateFont(lpFontFamily, FontSize, FontStyle, m_FontUnit, lpFont)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteBrush(lpBrush)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        ' MatrixOrderAppend applies the rotation after any transform already on the context; with
        ' the y axis pointing down, positive angles turn clockwise on the image.
        m_Stat = RotateWorldTransform(lpGraph, Angle, MatrixOrder.MatrixOrderAppend)
        Dim DstTransformed As PointF = New PointF
        DstTransformed.X = DstLeft
        DstTransformed.Y = DstTop
        ' Maps the requested origin through the rotation from world to device space; for Angle 90
        ' and a destination of (10, 0) the point becomes (0, 10). That mapped point, not the raw
        ' DstLeft and DstTop, becomes the layout origin, which DrawString then draws under the
        ' same rotation.
        TransformPoints(lpGraph, CoordinateSpace.CoordinateSpaceWorld, CoordinateSpace.CoordinateSpaceDevice, DstTransformed, 1)
        Dim ActualRect As modTypes.RECTF
        ' Only the origin is set, so RightRect and Bottom stay 0; GDI+ treats a zero-sized layout
        ' as unbounded, so the text is neither wrapped nor clipped.
        Dim LayoutRect As modTypes.RECTF = New modTypes.RECTF
        LayoutRect.LeftRect = DstTransformed.X
        LayoutRect.Top = DstTransformed.Y
        ' This test covers the RotateWorldTransform status, because the lines since then did not
        ' write m_Stat.
        If m_Stat <> GdPictureStatus.OK Then
            DeleteFont(lpFont)
            DeleteBrush(lpBrush)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        Dim lpStringFormat As IntPtr
        m_Stat = CreateStringFormat(Nothing, Nothing, lpStringFormat)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteFont(lpFont)
            DeleteBrush(lpBrush)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        ' MeasureTrailingSpaces makes trailing blanks count toward the measured extent, so "AB  "
        ' measures wider than "AB".
        m_Stat = SetStringFormatFlags(lpStringFormat, StringFormatFlags.StringFormatFlagsMeasureTrailingSpaces)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteStringFormat(lpStringFormat)
            DeleteFont(lpFont)
            DeleteBrush(lpBrush)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        m_Stat = MeasureString(lpGraph, Text, PrintLen, lpFont, LayoutRect, lpStringFormat, ActualRect, Nothing, Nothing)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteStringFormat(lpStringFormat)
            DeleteFont(lpFont)
            DeleteBrush(lpBrush)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        ' DrawString receives -1 as the length, which GDI+ reads as a null-terminated string,
        ' while MeasureString above received the Len value.
        m_Stat = DrawString(lpGraph, Text, -1, lpFont, LayoutRect, lpStringFormat, lpBrush)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteStringFormat(lpStringFormat)
            DeleteFont(lpFont)
            DeleteBrush(lpBrush)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        ' The success path deletes the same five handles as the failure branches, in the same
        ' reverse order of creation.
        DeleteStringFormat(lpStringFormat)
        DeleteFont(lpFont)
        DeleteBrush(lpBrush)
        DeleteGraphics(lpGraph)
        DeleteFontFamily(lpFontFamily)
        Return m_Stat
    End Function

    ''' <summary>
    ''' Like DrawRotatedText, but paints BackColor behind the text first. Two solid brushes are held
    ''' at once, one for the text and one for the fill, and every cleanup deletes both, fill brush
    ''' first, after the font. An ImageID of 0 returns GenericError before any allocation.
    ''' </summary>
    Public Function DrawRotatedTextBackColor(ByVal ImageID As Integer, ByVal Angle As Single, ByVal Text As String, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal FontSize As Single, ByVal FontStyle As FontStyle, ByVal TextColor As Color, ByVal BackColor As Color, ByVal FontName As String, ByVal AntiAlias As Boolean) As GdPictureStatus
        If ImageID = 0 Then
            m_Stat = GdPictureStatus.GenericError
            Return m_Stat
        End If
        Dim PrintLen As Integer = Len(Text)
        Dim lpFontFamily As IntPtr
        m_Stat = CreateFontFamilyFromName(FontName, Nothing, lpFontFamily)
        If m_Stat <> GdPictureStatus.OK Then
            Return m_Stat
        End If
        Dim lpGraph As IntPtr
        m_Stat = GetImageGraphicsContext(ImageID, lpGraph, System.Drawing.Imaging.PixelFormat.Undefined, False)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        SetTextRenderingHint(lpGraph, IIf(AntiAlias, TextRenderingHint.TextRenderingHintAntiAlias, TextRenderingHint.TextRenderingHintSingleBitPerPixel))
        ' Smoothing affects the filled background rectangle, while the rendering hint on the line
        ' above affects the glyphs; both follow AntiAlias.
        SetSmoothingMode(lpGraph, IIf(AntiAlias, System.Drawing.Drawing2D.SmoothingMode.AntiAlias, System.Drawing.Drawing2D.SmoothingMode.None))
        Dim lpTextBrush As IntPtr
        m_Stat = CreateSolidFill(TextColor, lpTextBrush)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        Dim lpFillBrush As IntPtr
        m_Stat = CreateSolidFill(BackColor, lpFillBrush)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteBrush(lpTextBrush)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        Dim lpFont As IntPtr
        m_Stat = CreateFont(lpFontFamily, FontSize, FontStyle, m_FontUnit, lpFont)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteBrush(lpFillBrush)
            DeleteBrush(lpTextBrush)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        'Rotating
        m_Stat = RotateWorldTransform(lpGraph, Angle, MatrixOrder.MatrixOrderAppend)
        ' Unlike DrawRotatedText, the rotation status is checked immediately, before the
        ' destination point is mapped.
        If m_Stat <> GdPictureStatus.OK Then
            DeleteFont(lpFont)
            DeleteBrush(lpFillBrush)
            DeleteBrush(lpTextBrush)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        Dim DstTransformed As PointF = New PointF
        DstTransformed.X = DstLeft
        DstTransformed.Y = DstTop
        TransformPoints(lpGraph, CoordinateSpace.CoordinateSpaceWorld, CoordinateSpace.CoordinateSpaceDevice, DstTransformed, 1)
        Dim LayoutRect As modTypes.RECTF = New modTypes.RECTF
        LayoutRect.LeftRect = DstTransformed.X
        LayoutRect.Top = DstTransformed.Y
        Dim lpStringFormat As IntPtr
        m_Stat = CreateStringFormat(Nothing, Nothing, lpStringFormat)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteFont(lpFont)
            DeleteBrush(lpFillBrush)
            DeleteBrush(lpTextBrush)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        m_Stat = SetStringFormatFlags(lpStringFormat, StringFormatFlags.StringFormatFlagsMeasureTrailingSpaces)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteStringFormat(lpStringFormat)
            DeleteFont(lpFont)
            DeleteBrush(lpFillBrush)
            DeleteBrush(lpTextBrush)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        Dim ActualRect As modTypes.RECTF
        ' ActualRect comes back positioned at the mapped layout origin and sized to the text,
        ' including trailing spaces, so it is the exact area the background fill covers.
        m_Stat = MeasureString(lpGraph, Text, PrintLen, lpFont, LayoutRect, lpStringFormat, ActualRect, Nothing, Nothing)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteStringFormat(lpStringFormat)
            DeleteFont(lpFont)
            DeleteBrush(lpFillBrush)
            DeleteBrush(lpTextBrush)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        ' The background is filled before DrawString so the text lands on top; swapping the two
        ' calls would hide the text under the fill. The count of 1 passes ActualRect as a
        ' one-element rectangle array.
        m_Stat = FillRectangles(lpGraph, lpFillBrush, ActualRect, 1)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteStringFormat(lpStringFormat)
            DeleteFont(lpFont)
            DeleteBrush(lpFillBrush)
            DeleteBrush(lpTextBrush)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        m_Stat = DrawString(lpGraph, Text, -1, lpFont, LayoutRect, lpStringFormat, lpTextBrush)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteStringFormat(lpStringFormat)
            DeleteFont(lpFont)
            DeleteBrush(lpFillBrush)
            DeleteBrush(lpTextBrush)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        DeleteStringFormat(lpStringFormat)
        DeleteFont(lpFont)
        DeleteBrush(lpFillBrush)
        DeleteBrush(lpTextBrush)
        DeleteGraphics(lpGraph)
        DeleteFontFamily(lpFontFamily)
        Return m_Stat
    End Function

    ''' <summary>
    ''' Draws Text unrotated in TextColor with its layout origin at (DstLeft, DstTop). It follows
    ''' the same acquire, measure, draw and release sequence as the rotated variant but leaves the
    ''' world transform untouched, so coordinates are in the image's own space. An ImageID of 0
    ''' returns GenericError at once.
    ''' </summary>
    Public Function DrawText(ByVal ImageID As Integer, ByVal Text As String, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal FontSize As Single, ByVal FontStyle As FontStyle, ByVal TextColor As Color, ByVal FontName As String, ByVal AntiAlias As Boolean) As GdPictureStatus
        If ImageID = 0 Then
            m_Stat = GdPictureStatus.GenericError
            Return m_Stat
        End If
        Dim PrintLen As Integer = Len(Text)
        Dim lpFontFamily As IntPtr
        m_Stat = CreateFontFamilyFromName(FontName, Nothing, lpFontFamily)
        If m_Stat <> GdPictureStatus.OK Then
            Return m_Stat
        End If
        Dim lpGraph As IntPtr
        m_Stat = GetImageGraphicsContext(ImageID, lpGraph, System.Drawing.Imaging.PixelFormat.Undefined, False)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        SetTextRenderingHint(lpGraph, IIf(AntiAlias, TextRenderingHint.TextRenderingHintAntiAlias, TextRenderingHint.TextRenderingHintSingleBitPerPixel))
        Dim lpBrush As IntPtr
        m_Stat = CreateSolidFill(TextColor, lpBrush)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        Dim lpFont As IntPtr
        m_Stat = CreateFont(lpFontFamily, FontSize, FontStyle, m_FontUnit, lpFont)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteBrush(lpBrush)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        Dim ActualRect As modTypes.RECTF
        ' With only the origin filled in, the text keeps its natural width and height and is not
        ' wrapped.
        Dim LayoutRect As modTypes.RECTF = New modTypes.RECTF
        LayoutRect.LeftRect = DstLeft
        LayoutRect.Top = DstTop
        Dim lpStringFormat As IntPtr
        m_Stat = CreateStringFormat(Nothing, Nothing, lpStringFormat)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteFont(lpFont)
            DeleteBrush(lpBrush)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        m_Stat = SetStringFormatFlags(lpStringFormat, StringFormatFlags.StringFormatFlagsMeasureTrailingSpaces)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteStringFormat(lpStringFormat)
            DeleteFont(lpFont)
            DeleteBrush(lpBrush)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        m_Stat = MeasureString(lpGraph, Text, PrintLen, lpFont, LayoutRect, lpStringFormat, ActualRect, Nothing, Nothing)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteStringFormat(lpStringFormat)
            DeleteFont(lpFont)
            DeleteBrush(lpBrush)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        ' Draws from the same LayoutRect that was measured, so the text occupies the rectangle
        ' MeasureString reported.
        m_Stat = DrawString(lpGraph, Text, -1, lpFont, LayoutRect, lpStringFormat, lpBrush)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteStringFormat(lpStringFormat)
            DeleteFont(lpFont)
            DeleteBrush(lpBrush)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        DeleteStringFormat(lpStringFormat)
        DeleteFont(lpFont)
        DeleteBrush(lpBrush)
        DeleteGraphics(lpGraph)
        DeleteFontFamily(lpFontFamily)
        Return m_Stat
    End Function

    ''' <summary>
    ''' Measures Text with the given font on image ImageID's graphics context and returns the height
    ''' of the result, or 0 with m_Stat holding the cause when a setup step fails. Nothing is drawn,
    ''' so no rendering hint is set. Because the layout origin is (0, 0), the Bottom field equals
    ''' the text's extent whether it is read as an edge or as a size: a line measured 14.5 tall from
    ''' top 0 returns 14.5.
    ''' </summary>
    Public Function GetTextHeight(ByVal ImageID As Integer, ByVal Text As String, ByVal FontName As String, ByVal FontSize As Single, ByVal FontStyle As FontStyle) As Single
        If ImageID = 0 Then
            m_Stat = GdPictureStatus.GenericError
            Return 0
        End If
        Dim PrintLen As Integer = Len(Text)
        Dim lpFontFamily As IntPtr
        m_Stat = CreateFontFamilyFromName(FontName, Nothing, lpFontFamily)
        If m_Stat <> GdPictureStatus.OK Then
            Return 0
        End If
        Dim lpGraph As IntPtr
        m_Stat = GetImageGraphicsContext(ImageID, lpGraph, System.Drawing.Imaging.PixelFormat.Undefined, False)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteFontFamily(lpFontFamily)
            Return 0
        End If
        Dim lpFont As IntPtr
        m_Stat = CreateFont(lpFontFamily, FontSize, FontStyle, m_FontUnit, lpFont)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return 0
        End If
        Dim ActualRect As modTypes.RECTF
        Dim LayoutRect As modTypes.RECTF = New modTypes.RECTF
        ' The zero origin is what makes the returned field a pure size; a non-zero Top would be
        ' added into an edge value.
        LayoutRect.LeftRect = 0.0!
        LayoutRect.Top = 0.0!
        Dim lpStringFormat As IntPtr
        m_Stat = CreateStringFormat(Nothing, Nothing, lpStringFormat)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteFont(lpFont)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return 0
        End If
        m_Stat = SetStringFormatFlags(lpStringFormat, StringFormatFlags.StringFormatFlagsMeasureTrailingSpaces)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteStringFormat(lpStringFormat)
            DeleteFont(lpFont)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return 0
        End If
        ' The MeasureString status is left in m_Stat for the caller, and all four handles are
        ' released regardless of it before the field is returned.
        m_Stat = MeasureString(lpGraph, Text, PrintLen, lpFont, LayoutRect, lpStringFormat, ActualRect, Nothing, Nothing)
        DeleteStringFormat(lpStringFormat)
        DeleteFont(lpFont)
        DeleteGraphics(lpGraph)
        DeleteFontFamily(lpFontFamily)
        Return ActualRect.Bottom
    End Function

    ''' <summary>
    ''' Same steps as GetTextHeight, but returns the RightRect field of the measured rectangle,
    ''' which with the (0, 0) origin equals the text's width. Trailing spaces are counted, so "Hi "
    ''' returns more than "Hi". On a setup failure it returns 0 and m_Stat holds the failing status.
    ''' </summary>
    Public Function GetTextWidth(ByVal ImageID As Integer, ByVal Text As String, ByVal FontName As String, ByVal FontSize As Single, ByVal FontStyle As FontStyle) As Single
        If ImageID = 0 Then
            m_Stat = GdPictureStatus.GenericError
            Return 0
        End If
        Dim PrintLen As Integer = Len(Text)
        Dim lpFontFamily As IntPtr
        m_Stat = CreateFontFamilyFromName(FontName, Nothing, lpFontFamily)
        If m_Stat <> GdPictureStatus.OK Then
            Return 0
        End If
        Dim lpGraph As IntPtr
        m_Stat = GetImageGraphicsContext(ImageID, lpGraph, System.Drawing.Imaging.PixelFormat.Undefined, False)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteFontFamily(lpFontFamily)
            Return 0
        End If
        Dim lpFont As IntPtr
        m_Stat = CreateFont(lpFontFamily, FontSize, FontStyle, m_FontUnit, lpFont)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return 0
        End If
        Dim ActualRect As modTypes.RECTF
        Dim LayoutRect As modTypes.RECTF = New modTypes.RECTF
        LayoutRect.LeftRect = 0.0!
        LayoutRect.Top = 0.0!
        Dim lpStringFormat As IntPtr
        m_Stat = CreateStringFormat(Nothing, Nothing, lpStringFormat)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteFont(lpFont)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return 0
        End If
        m_Stat = SetStringFormatFlags(lpStringFormat, StringFormatFlags.StringFormatFlagsMeasureTrailingSpaces)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteStringFormat(lpStringFormat)
            DeleteFont(lpFont)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return 0
        End If
        m_Stat = MeasureString(lpGraph, Text, PrintLen, lpFont, LayoutRect, lpStringFormat, ActualRect, Nothing, Nothing)
        DeleteStringFormat(lpStringFormat)
        DeleteFont(lpFont)
        DeleteGraphics(lpGraph)
        DeleteFontFamily(lpFontFamily)
        ' RightRect is the field DrawTextBox fills with its Width argument, so here it carries the
        ' measured width.
        Return ActualRect.RightRect
    End Function

    ''' <summary>
    ''' Unrotated counterpart of DrawRotatedTextBackColor: it measures Text at (DstLeft, DstTop),
    ''' fills the measured rectangle with BackColor, then draws the text in TextColor from the same
    ''' layout origin. It sets the text rendering hint but no smoothing mode. Cleanup deletes the
    ''' string format, font, fill brush, text brush, graphics and font family, in that order.
    ''' </summary>
    Public Function DrawTextBackColor(ByVal ImageID As Integer, ByVal Text As String, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal FontSize As Single, ByVal FontStyle As FontStyle, ByVal TextColor As Color, ByVal BackColor As Color, ByVal FontName As String, ByVal AntiAlias As Boolean) As GdPictureStatus
        If ImageID = 0 Then
            m_Stat = GdPictureStatus.GenericError
            Return m_Stat
        End If
        Dim PrintLen As Integer = Len(Text)
        Dim lpFontFamily As IntPtr
        m_Stat = CreateFontFamilyFromName(FontName, Nothing, lpFontFamily)
        If m_Stat <> GdPictureStatus.OK Then
            Return m_Stat
        End If
        Dim lpGraph As IntPtr
        m_Stat = GetImageGraphicsContext(ImageID, lpGraph, System.Drawing.Imaging.PixelFormat.Undefined, False)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        SetTextRenderingHint(lpGraph, IIf(AntiAlias, TextRenderingHint.TextRenderingHintAntiAlias, TextRenderingHint.TextRenderingHintSingleBitPerPixel))
        Dim lpTextBrush As IntPtr
        m_Stat = CreateSolidFill(TextColor, lpTextBrush)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        Dim lpFillBrush As IntPtr
        m_Stat = CreateSolidFill(BackColor, lpFillBrush)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteBrush(lpTextBrush)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        Dim lpFont As IntPtr
        m_Stat = CreateFont(lpFontFamily, FontSize, FontStyle, m_FontUnit, lpFont)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteBrush(lpFillBrush)
            DeleteBrush(lpTextBrush)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        Dim ActualRect As modTypes.RECTF
        Dim LayoutRect As modTypes.RECTF = New modTypes.RECTF
        LayoutRect.LeftRect = DstLeft
        LayoutRect.Top = DstTop
        Dim lpStringFormat As IntPtr
        m_Stat = CreateStringFormat(Nothing, Nothing, lpStringFormat)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteFont(lpFont)
            DeleteBrush(lpFillBrush)
            DeleteBrush(lpTextBrush)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        m_Stat = SetStringFormatFlags(lpStringFormat, StringFormatFlags.StringFormatFlagsMeasureTrailingSpaces)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteStringFormat(lpStringFormat)
            DeleteFont(lpFont)
            DeleteBrush(lpFillBrush)
            DeleteBrush(lpTextBrush)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        m_Stat = MeasureString(lpGraph, Text, PrintLen, lpFont, LayoutRect, lpStringFormat, ActualRect, Nothing, Nothing)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteStringFormat(lpStringFormat)
            DeleteFont(lpFont)
            DeleteBrush(lpFillBrush)
            DeleteBrush(lpTextBrush)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        ' Filling before DrawString keeps the text on top of the background; ActualRect is passed
        ' as a one-element array.
        m_Stat = FillRectangles(lpGraph, lpFillBrush, ActualRect, 1)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteStringFormat(lpStringFormat)
            DeleteFont(lpFont)
            DeleteBrush(lpFillBrush)
            DeleteBrush(lpTextBrush)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        m_Stat = DrawString(lpGraph, Text, -1, lpFont, LayoutRect, lpStringFormat, lpTextBrush)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteStringFormat(lpStringFormat)
            DeleteFont(lpFont)
            DeleteBrush(lpFillBrush)
            DeleteBrush(lpTextBrush)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        DeleteStringFormat(lpStringFormat)
        DeleteFont(lpFont)
        DeleteBrush(lpFillBrush)
        DeleteBrush(lpTextBrush)
        DeleteGraphics(lpGraph)
        DeleteFontFamily(lpFontFamily)
        Return m_Stat
    End Function

    ''' <summary>
    ''' Draws Text inside the box given by Left, Top, Width and Height, positioned by Alignment, and
    ''' outlines that box with a 1-pixel black pen when DrawBox is True. Unlike the other text
    ''' methods it measures nothing and opens the graphics context before the brush and font family,
    ''' so its releases run font, font family, brush, graphics. It returns the DrawString status, or
    ''' the outline status when DrawBox is True and the text drew.
    ''' </summary>
    Public Function DrawTextBox(ByVal ImageID As Integer, ByVal Text As String, ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal FontSize As Single, ByVal Alignment As TextAlign, ByVal FontStyle As FontStyle, ByVal TextColor As Color, ByVal FontName As String, ByVal DrawBox As Boolean, ByVal AntiAlias As Boolean) As GdPictureStatus
        If ImageID = 0 Then
            m_Stat = GdPictureStatus.GenericError
            Return m_Stat
        End If
        Dim lpFontFamily As IntPtr
        Dim lpBrush As IntPtr
        Dim lpGraph As IntPtr
        m_Stat = GetImageGraphicsContext(ImageID, lpGraph, System.Drawing.Imaging.PixelFormat.Undefined, False)
        If m_Stat <> GdPictureStatus.OK Then
            Return m_Stat
        End If
        SetTextRenderingHint(lpGraph, IIf(AntiAlias, TextRenderingHint.TextRenderingHintAntiAlias, TextRenderingHint.TextRenderingHintSingleBitPerPixel))
        m_Stat = CreateSolidFill(TextColor, lpBrush)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteGraphics(lpGraph)
            Return m_Stat
        End If
        m_Stat = CreateFontFamilyFromName(FontName, Nothing, lpFontFamily)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteBrush(lpBrush)
            DeleteGraphics(lpGraph)
            Return m_Stat
        End If
        Dim lpFont As IntPtr
        m_Stat = CreateFont(lpFontFamily, FontSize, FontStyle, m_FontUnit, lpFont)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteFontFamily(lpFontFamily)
            DeleteBrush(lpBrush)
            DeleteGraphics(lpGraph)
            Return m_Stat
        End If
        Dim lpStringFormat As IntPtr
        m_Stat = CreateStringFormat(Nothing, Nothing, lpStringFormat)
        ' Width and Height are stored in RightRect and Bottom, the same fields GetTextWidth and
        ' GetTextHeight return as the measured width and height.
        Dim CurrentRect As modTypes.RECTF = New modTypes.RECTF
        CurrentRect.LeftRect = Left
        CurrentRect.Top = Top
        CurrentRect.RightRect = Width
        CurrentRect.Bottom = Height
        If m_Stat <> GdPictureStatus.OK Then
            DeleteFont(lpFont)
            DeleteFontFamily(lpFontFamily)
            DeleteBrush(lpBrush)
            DeleteGraphics(lpGraph)
            Return m_Stat
        End If
        ' The same Alignment value sets the horizontal alignment here and, through
        ' modMain.SetStringFormatLineAlign, the line alignment, so one TextAlign choice positions
        ' the text on both axes of the box.
        m_Stat = SetStringFormatAlign(lpStringFormat, Alignment)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteStringFormat(lpStringFormat)
            DeleteFont(lpFont)
            DeleteFontFamily(lpFontFamily)
            DeleteBrush(lpBrush)
            DeleteGraphics(lpGraph)
            Return m_Stat
        End If
        m_Stat = modMain.SetStringFormatLineAlign(lpStringFormat, Alignment)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteStringFormat(lpStringFormat)
            DeleteFont(lpFont)
            DeleteFontFamily(lpFontFamily)
            DeleteBrush(lpBrush)
            DeleteGraphics(lpGraph)
            Return m_Stat
        End If
        m_Stat = DrawString(lpGraph, Text, -1, lpFont, CurrentRect, lpStringFormat, lpBrush)
        ' The outline is attempted only after the text drew successfully, so a DrawString failure
        ' returns without drawing a box.
        If DrawBox AndAlso m_Stat = GdPictureStatus.OK Then
            Dim lpPen As IntPtr
            ' If the pen cannot be created, the method returns with the same releases as its
            ' normal end, minus the pen it never got.
            m_Stat = CreatePen1(Color.Black, 1.0!, UnitMode.UnitPixel, lpPen)
            If m_Stat <> GdPictureStatus.OK Then
                DeleteStringFormat(lpStringFormat)
                DeleteFont(lpFont)
                DeleteFontFamily(lpFontFamily)
                DeleteBrush(lpBrush)
                DeleteGraphics(lpGraph)
                Return m_Stat
            End If
            ' Outlines CurrentRect itself, so the box marks the layout area passed to DrawString,
            ' not the measured text; the pen is deleted whatever the outline status.
            m_Stat = DrawRectangles(lpGraph, lpPen, CurrentRect, 1)
            DeletePen(lpPen)
        End If
        DeleteStringFormat(lpStringFormat)
        DeleteFont(lpFont)
        DeleteFontFamily(lpFontFamily)
        DeleteBrush(lpBrush)
        DeleteGraphics(lpGraph)
        Return m_Stat
    End Function

    ''' <summary>
    ''' Fills the glyphs of Text with a horizontal linear gradient from StartColor to EndColor
    ''' spanning the text's measured rectangle. The brush is built after MeasureString because its
    ''' bounds are ActualRect: text measured 100 wide at DstLeft 20 shifts from StartColor near x 20
    ''' to EndColor near x 120, and WrapModeTile repeats the gradient outside that span. An ImageID
    ''' of 0 returns GenericError at once.
    ''' </summary>
    Public Function DrawTextGradient(ByVal ImageID As Integer, ByVal Text As String, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal StartColor As Color, ByVal EndColor As Color, ByVal FontSize As Single, ByVal FontStyle As FontStyle, ByVal FontName As String, ByVal AntiAlias As Boolean) As GdPictureStatus
        If ImageID = 0 Then
            m_Stat = GdPictureStatus.GenericError
            Return m_Stat
        End If
        Dim PrintLen As Integer = Len(Text)
        Dim lpFontFamily As IntPtr
        m_Stat = CreateFontFamilyFromName(FontName, Nothing, lpFontFamily)
        If m_Stat <> GdPictureStatus.OK Then
            Return m_Stat
        End If
        Dim lpGraph As IntPtr
        m_Stat = GetImageGraphicsContext(ImageID, lpGraph, System.Drawing.Imaging.PixelFormat.Undefined, False)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        SetTextRenderingHint(lpGraph, IIf(AntiAlias, TextRenderingHint.TextRenderingHintAntiAlias, TextRenderingHint.TextRenderingHintSingleBitPerPixel))
        Dim lpFont As IntPtr
        m_Stat = CreateFont(lpFontFamily, FontSize, FontStyle, m_FontUnit, lpFont)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        Dim ActualRect As modTypes.RECTF
        Dim LayoutRect As modTypes.RECTF = New modTypes.RECTF
        LayoutRect.LeftRect = DstLeft
        LayoutRect.Top = DstTop
        Dim lpStringFormat As IntPtr
        m_Stat = CreateStringFormat(Nothing, Nothing, lpStringFormat)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteFont(lpFont)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        m_Stat = SetStringFormatFlags(lpStringFormat, StringFormatFlags.StringFormatFlagsMeasureTrailingSpaces)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteStringFormat(lpStringFormat)
            DeleteFont(lpFont)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        m_Stat = MeasureString(lpGraph, Text, PrintLen, lpFont, LayoutRect, lpStringFormat, ActualRect, Nothing, Nothing)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteStringFormat(lpStringFormat)
            DeleteFont(lpFont)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        Dim lpBrush As IntPtr
        ' No brush exists before this call, so its own failure branch releases only the string
        ' format, font, graphics and font family.
        m_Stat = CreateLineBrushFromRect(ActualRect, StartColor, EndColor, LinearGradientMode.LinearGradientModeHorizontal, WrapMode.WrapModeTile, lpBrush)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteStringFormat(lpStringFormat)
            DeleteFont(lpFont)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        ' The DrawString status is returned after cleanup with no separate branch, since the
        ' release steps are the same on success and failure.
        m_Stat = DrawString(lpGraph, Text, -1, lpFont, LayoutRect, lpStringFormat, lpBrush)
        DeleteStringFormat(lpStringFormat)
        DeleteFont(lpFont)
        DeleteBrush(lpBrush)
        DeleteGraphics(lpGraph)
        DeleteFontFamily(lpFontFamily)
        Return m_Stat
    End Function

    ''' <summary>
    ''' Loads TextureFilePath as a temporary image, hands its ID as the texture to
    ''' DrawTextTextureFromGdPictureImage, and disposes it afterwards, so the texture image lives
    ''' only for this call. A load failure returns before any drawing. The drawing status is
    ''' returned after disposal, which happens whether or not the drawing succeeded.
    ''' </summary>
    Public Function DrawTextTextureFromFile(ByVal ImageID As Integer, ByVal TextureFilePath As String, ByVal Text As String, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal FontSize As Single, ByVal FontStyle As FontStyle, ByVal FontName As String, ByVal AntiAlias As Boolean) As GdPictureStatus
        Dim lpImageTexture As Integer
        m_Stat = modMain.LoadFromFile(lpImageTexture, TextureFilePath, False, False, True, Nothing, False, True)
        If m_Stat <> GdPictureStatus.OK Then
            Return m_Stat
        End If
        m_Stat = DrawTextTextureFromGdPictureImage(ImageID, lpImageTexture, Text, DstLeft, DstTop, FontSize, FontStyle, FontName, AntiAlias)
        modMain.DisposeImage(lpImageTexture)
        Return m_Stat
    End Function

    ''' <summary>
    ''' Fills the glyphs of Text with a tiled texture brush made from image ImageTexture, so a
    ''' texture smaller than the text repeats across it. The layout origin is (DstLeft, DstTop), as
    ''' in DrawText. The brush is created after measuring and deleted with the other handles once
    ''' DrawString returns; an ImageID of 0 returns GenericError before anything is allocated.
    ''' </summary>
    Public Function DrawTextTextureFromGdPictureImage(ByVal ImageID As Integer, ByVal ImageTexture As Integer, ByVal Text As String, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal FontSize As Single, ByVal FontStyle As FontStyle, ByVal FontName As String, ByVal AntiAlias As Boolean) As GdPictureStatus
        If ImageID = 0 Then
            m_Stat = GdPictureStatus.GenericError
            Return m_Stat
        End If
        Dim PrintLen As Integer = Len(Text)
        Dim lpFontFamily As IntPtr
        m_Stat = CreateFontFamilyFromName(FontName, Nothing, lpFontFamily)
        If m_Stat <> GdPictureStatus.OK Then
            Return m_Stat
        End If
        Dim lpGraph As IntPtr
        m_Stat = GetImageGraphicsContext(ImageID, lpGraph, System.Drawing.Imaging.PixelFormat.Undefined, False)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        SetTextRenderingHint(lpGraph, IIf(AntiAlias, TextRenderingHint.TextRenderingHintAntiAlias, TextRenderingHint.TextRenderingHintSingleBitPerPixel))
        Dim lpFont As IntPtr
        m_Stat = CreateFont(lpFontFamily, FontSize, FontStyle, m_FontUnit, lpFont)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        Dim ActualRect As modTypes.RECTF
        Dim LayoutRect As modTypes.RECTF = New modTypes.RECTF
        LayoutRect.LeftRect = DstLeft
        LayoutRect.Top = DstTop
        Dim lpStringFormat As IntPtr
        m_Stat = CreateStringFormat(Nothing, Nothing, lpStringFormat)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteFont(lpFont)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        m_Stat = SetStringFormatFlags(lpStringFormat, StringFormatFlags.StringFormatFlagsMeasureTrailingSpaces)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteStringFormat(lpStringFormat)
            DeleteFont(lpFont)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        m_Stat = MeasureString(lpGraph, Text, PrintLen, lpFont, LayoutRect, lpStringFormat, ActualRect, Nothing, Nothing)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteStringFormat(lpStringFormat)
            DeleteFont(lpFont)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        Dim lpTextureBrush As IntPtr
        ' ImageTexture must stay valid until DrawString finishes, because the brush is built from
        ' it; DrawTextTextureFromFile disposes its temporary image only after this method returns.
        m_Stat = CreateTexture(ImageTexture, WrapMode.WrapModeTile, lpTextureBrush)
        If m_Stat <> GdPictureStatus.OK Then
            DeleteStringFormat(lpStringFormat)
            DeleteFont(lpFont)
            DeleteGraphics(lpGraph)
            DeleteFontFamily(lpFontFamily)
            Return m_Stat
        End If
        m_Stat = DrawString(lpGraph, Text, -1, lpFont, LayoutRect, lpStringFormat, lpTextureBrush)
        DeleteStringFormat(lpStringFormat)
        DeleteFont(lpFont)
        DeleteBrush(lpTextureBrush)
        DeleteGraphics(lpGraph)
        DeleteFontFamily(lpFontFamily)
        Return m_Stat
    End Function

    'Bitonal filters
    Public Function FxBitonalRemoveIsolatedDots8(ByVal ImageID As Integer) As GdPictureStatus
        ' Builds a 3x3 input and output pattern pair for the fMATRIX filter: the input is a black
        ' centre pixel with all eight neighbours white, and the output is all white, every pixel
        ' fully opaque.
        Dim PatternMatrix As modTypes.Matrix3x3xFilter = New modTypes.Matrix3x3xFilter()
        Dim Index As Byte

        PatternMatrix.Matrix3x3xIN.Initialize()
        PatternMatrix.Matrix3x3xOUT.Initialize()
        If ImageID = 0 Then
            m_Stat = GdPictureStatus.GenericError
            Return m_Stat
        End If
        ' Index runs from 1 to 9 and is shifted down by one, filling array slots 0 through 8;
        ' every slot of both patterns gets &HFF in each colour and alpha component.
        For Index = 1 To 9
            PatternMatrix.Matrix3x3xIN.n3xPixelsMatrix(Index - 1).Blue = &HFF
            PatternMatrix.Matrix3x3xIN.n3xPixelsMatrix(Index - 1).Green = &HFF
            PatternMatrix.Matrix3x3xIN.n3xPixelsMatrix(Index - 1).Red = &HFF
            PatternMatrix.Matrix3x3xIN.n3xPixelsMatrix(Index - 1).Alpha = &HFF

            PatternMatrix.Matrix3x3xOUT.n3xPixelsMatrix(Index - 1).Blue = &HFF
            PatternMatrix.Matrix3x3xOUT.n3xPixelsMatrix(Index - 1).Green = &HFF
            PatternMatrix.Matrix3x3xOUT.n3xPixelsMatrix(Index - 1).Red = &HFF
            PatternMatrix.Matrix3x3xOUT.n3xPixelsMatrix(Index - 1).Alpha = &HFF
        Next

        'Center
        PatternMatrix.Matrix3x3xIN.n3xPixelsMatrix(4).Blue = &H0
        ' Slot 4 is the middle of slots 0 to 8, the centre of the 3x3 grid whether it is stored by
        ' rows or by columns; together with the Blue line above, only its colour turns black,
        ' while its alpha stays &HFF.
        PatternMatrix.Matrix3x3xIN.n3xPixelsMatrix(4).Green = &H0
        PatternMatrix.Matrix3x3xIN.n3xPixelsMatrix(4).Red = &H0
        PatternMatrix.Matrix3x3xIN.n3xPixelsMatrix(4).Alpha = &HFF

        ' SetRectFilter is called right before ApplyFilter, which receives m_RectFilter; each Fx
        ' method keeps this pairing.
        SetRectFilter(ImageID)
        ' The Double after the image ID is 0 here, while the three other filter methods pass 1;
        ' the trailing Single and Double arguments are zero in all four.
        m_Stat = m_Filters.ApplyFilter(cFilters.GdPictureFilter.fMATRIX, ImageID, 0.0R, m_RectFilter, PatternMatrix, 0.0!, 0.0!, 0.0!, 0.0R, 0.0R, 0.0R, 0.0R)
        Return m_Stat
    End Function

    ''' <summary>
    ''' Dispatches the fREMOVEISOLATEDBLACK code through m_Filters for image ImageID. PatternMatrix
    ''' is passed with its default field values; only the fMATRIX method fills one in. An ImageID of
    ''' 0 returns GenericError without calling the filter.
    ''' </summary>
    Public Function FxBitonalRemoveIsolatedDots4(ByVal ImageID As Integer) As GdPictureStatus
        Dim PatternMatrix As modTypes.Matrix3x3xFilter
        If ImageID = 0 Then
            m_Stat = GdPictureStatus.GenericError
            Return m_Stat
        End If
        SetRectFilter(ImageID)
        m_Stat = m_Filters.ApplyFilter(cFilters.GdPictureFilter.fREMOVEISOLATEDBLACK, ImageID, 1.0R, m_RectFilter, PatternMatrix, 0.0!, 0.0!, 0.0!, 0.0R, 0.0R, 0.0R, 0.0R)
        Return m_Stat
    End Function

    ''' <summary>
    ''' Same dispatch as FxBitonalRemoveIsolatedDots4 but with the fREMOVEISOLATEDBLACK2X2 code;
    ''' PatternMatrix is again passed with its default values.
    ''' </summary>
    Public Function FxBitonalRemoveIsolatedDots2x2(ByVal ImageID As Integer) As GdPictureStatus
        Dim PatternMatrix As modTypes.Matrix3x3xFilter
        If ImageID = 0 Then
            m_Stat = GdPictureStatus.GenericError
            Return m_Stat
        End If
        SetRectFilter(ImageID)
        m_Stat = m_Filters.ApplyFilter(cFilters.GdPictureFilter.fREMOVEISOLATEDBLACK2X2, ImageID, 1.0R, m_RectFilter, PatternMatrix, 0.0!, 0.0!, 0.0!, 0.0R, 0.0R, 0.0R, 0.0R)
        Return m_Stat
    End Function

    ''' <summary>
    ''' Same dispatch with the fFillHolesBLACK code. The argument list matches the two methods
    ''' above, so a change to the shared ApplyFilter call has to be repeated in all three.
    ''' </summary>
    Public Function FxBitonalFillHolesV(ByVal ImageID As Integer) As GdPictureStatus
        Dim PatternMatrix As modTypes.Matrix3x3xFilter
        If ImageID = 0 Then
            m_Stat = GdPictureStatus.GenericError
            Return m_Stat
        End If
        SetRectFilter(ImageID)
        m_Stat = m_Filters.ApplyFilter(cFilters.GdPictureFilter.fFillHolesBLACK, ImageID, 1.0R, m_RectFilter, PatternMatrix, 0.0!, 0.0!, 0.0!, 0.0R, 0.0R, 0.0R, 0.0R)
        Return m_Stat
    End Function
End Class
