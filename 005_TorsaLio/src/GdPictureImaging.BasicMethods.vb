Imports System.Runtime.InteropServices
Imports TorsaLio.Tesseract3

' Pixel access, OCR of an image, quarter turns, a TWAIN capability's value and text in a box.
Partial Public NotInheritable Class GdPictureImaging

    ''' <summary>
    ''' The address of the first pixel row of an image (its scan0); the pixels may be written.
    ''' </summary>
    Public Function GetBits(ByVal ImageID As Integer) As IntPtr
        resetStatus()
        Dim scan0 As IntPtr = IntPtr.Zero
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = GdPictureBitmapManager.GetScan0(ImageID, scan0, False)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return scan0
    End Function

    ''' <summary>
    ''' The number of bytes from one pixel row of an image to the next.
    ''' </summary>
    Public Function GetStride(ByVal ImageID As Integer) As Integer
        resetStatus()
        Dim stride As Integer = 0
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = GdPictureBitmapManager.GetImageStride(ImageID, stride)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return stride
    End Function

    ''' <summary>
    ''' The colour of one pixel.
    ''' </summary>
    Public Function PixelGetColor(ByVal ImageID As Integer, ByVal X As Integer, ByVal Y As Integer) As Color
        resetStatus()
        Dim c As Color = Color.Empty
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = GdPictureBitmapManager.GetPixelColor(ImageID, X, Y, c)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return c
    End Function

    ''' <summary>
    ''' Copies the pixel bytes of an area, row after row with no padding, in the image's own pixel
    ''' format (for 32 bpp: blue, green, red, alpha).
    ''' </summary>
    Public Function GetPixelArrayByte(ByVal ImageID As Integer, ByRef ArrayARGB() As Byte, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal Width As Integer, ByVal Height As Integer) As GdPictureStatus
        resetStatus()
        If Not GdPictureBitmapManager.IsValidGdPictureImage(ImageID) OrElse Width <= 0 OrElse Height <= 0 OrElse DstLeft < 0 OrElse DstTop < 0 _
            OrElse DstLeft + Width > GetWidth(ImageID) OrElse DstTop + Height > GetHeight(ImageID) Then
            m_Stat = GdPictureStatus.InvalidParameter
            Return m_Stat
        End If
        Dim bpp As Integer = GetBitDepth(ImageID)
        Dim scan0 As IntPtr = IntPtr.Zero
        Dim stride As Integer = 0
        m_Stat = GdPictureBitmapManager.GetScan0(ImageID, scan0, True)
        If m_Stat = GdPictureStatus.OK Then m_Stat = GdPictureBitmapManager.GetImageStride(ImageID, stride)
        If m_Stat <> GdPictureStatus.OK Then Return m_Stat
        Dim rowBytes As Integer = CInt(Math.Ceiling(Width * bpp / 8.0))
        Dim firstByte As Integer = (DstLeft * bpp) \ 8
        ReDim ArrayARGB(rowBytes * Height - 1)
        For y As Integer = 0 To Height - 1
            Marshal.Copy(New IntPtr(scan0.ToInt64() + CLng(DstTop + y) * stride + firstByte), ArrayARGB, y * rowBytes, rowBytes)
        Next
        Return m_Stat
    End Function

    ''' <summary>
    ''' Recognises the text of an image (of the area set by SetROI, else the whole image) and
    ''' answers it line by line; the characters stay available to the OCRTesseractGetChar...
    ''' methods. Timeout is in milliseconds (0 for none).
    ''' </summary>
    Public Function OCRTesseractDoOCR(ByVal ImageID As Integer, ByVal Dictionary As String, ByVal DictionaryPath As String, ByVal CharWhiteList As String, ByVal Timeout As Integer) As String
        resetStatus()
        m_TesseractChar = Nothing
        m_TesseractCharCount = 0
        If Not CheckLicenseOCRTesseract() Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return ""
        End If
        If Not GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = GdPictureStatus.InvalidParameter
            Return ""
        End If
        CheckTesseractObject()
        SetRectFilter(ImageID)
        Dim pChars As IntPtr
        Dim nCharCount As Integer
        m_Stat = m_TesseractOCR.TesseractOCR(ImageID, m_RectFilter.LeftRect, m_RectFilter.Top, m_RectFilter.RightRect, m_RectFilter.Bottom, Dictionary, DictionaryPath, CharWhiteList, pChars, nCharCount, m_TesseractOCRPassCount, Timeout)
        If m_Stat <> GdPictureStatus.OK OrElse nCharCount <= 0 Then Return ""
        Dim arChars() As GdPictureTesseract3Invokes.TESSERACTOCRPLUG_CHAR = Nothing
        m_TesseractOCR.DerefTesseractChars(pChars, nCharCount, arChars, m_TesseractCharFilters, GetWidth(ImageID))
        m_TesseractChar = arChars
        m_TesseractCharCount = nCharCount
        If nCharCount <= 0 Then Return ""
        Return m_TesseractOCR.GetFormatedText(arChars, nCharCount)
    End Function

    ''' <summary>
    ''' Rotates and/or flips an image by quarter turns (RotateFlipType).
    ''' </summary>
    Public Function Rotate(ByVal ImageID As Integer, ByVal Rotation As RotateFlipType) As GdPictureStatus
        resetStatus()
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = GdPictureBitmapManager.Rotate(ImageID, Rotation)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' As Me.TwainGetCapCurrentNumeric(Cap, Value), answering the value itself (0 when it cannot
    ''' be read).
    ''' </summary>
    Public Function TwainGetCapCurrentNumeric(ByVal Cap As TwainCapabilities) As Double
        Dim value As Double = 0
        TwainGetCapCurrentNumeric(Cap, value)
        Return value
    End Function

    ''' <summary>
    ''' Draws a string inside a box of an image, wrapped to the box width and aligned
    ''' horizontally in it; DrawBox also draws the box outline in the text colour. FontSize is in
    ''' the current font unit (SetFontUnit).
    ''' </summary>
    Public Function DrawTextBox(ByVal ImageID As Integer, ByVal Text As String, ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal FontSize As Single, ByVal Alignment As TextAlignment, ByVal FontStyle As FontStyle, ByVal TextColor As Color, ByVal FontName As String, ByVal DrawBox As Boolean, ByVal AntiAlias As Boolean) As GdPictureStatus
        resetStatus()
        If Not GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = GdPictureStatus.InvalidParameter
            Return m_Stat
        End If
        ' Graphics cannot draw on indexed pixel formats, so such images become 24 bpp first.
        If IsPixelFormatIndexed(ImageID) Then m_Stat = ConvertTo24BppRGB(ImageID)
        If m_Stat <> GdPictureStatus.OK Then Return m_Stat
        Try
            Using g As Graphics = Graphics.FromImage(GdPictureBitmapManager.GetGdiplusBitmap(ImageID))
                g.PageUnit = GraphicsUnit.Pixel
                g.TextRenderingHint = If(AntiAlias, Drawing.Text.TextRenderingHint.AntiAlias, Drawing.Text.TextRenderingHint.SingleBitPerPixel)
                Using f As New Font(FontName, FontSize, FontStyle, CType(m_FontUnit, GraphicsUnit))
                    Using b As New SolidBrush(TextColor)
                        Using sf As New StringFormat()
                            sf.Alignment = CType(Alignment, StringAlignment)
                            sf.LineAlignment = StringAlignment.Near
                            g.DrawString(Text, f, b, New RectangleF(Left, Top, Width, Height), sf)
                        End Using
                    End Using
                End Using
                If DrawBox Then
                    Using p As New Pen(TextColor)
                        g.DrawRectangle(p, Left, Top, Width, Height)
                    End Using
                End If
            End Using
        Catch ex As Exception
            m_Stat = ToGdPictureStatus(ex)
        End Try
        Return m_Stat
    End Function

End Class

''' <summary>
''' How a conversion to 8 bpp grey weighs speed against quality; the value is the grey routine
''' that GrayScale8Bpp runs (1 luminance, 2 weighted average, 3 fast).
''' </summary>
Public Enum QualityMode
    AdvancedQuality = 1
    HighQuality = 2
    Fast = 3
End Enum
