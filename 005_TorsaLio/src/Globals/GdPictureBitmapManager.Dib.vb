Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Namespace Globals
    ' Packed DIBs, scan lines and palette conversions of GdPictureBitmapManager.
    Partial Friend Module GdPictureBitmapManager

        ''' <summary>
        ''' Builds a packed device-independent bitmap of an image in one unmanaged block: the
        ''' BITMAPINFOHEADER, the palette for 1, 4 and 8 bpp, then the rows bottom-up, each padded to
        ''' 4 bytes. Images of other depths are written as 32 bpp. The caller frees the block
        ''' (GlobalFree / Marshal.FreeHGlobal).
        ''' </summary>
        Friend Function DibFromGdPictureImage(ByVal ImageID As Integer, ByRef Dib As IntPtr) As GdPictureStatus
            ' Dib is cleared before any check, so every early return and the failure path below
            ' leave the caller holding IntPtr.Zero and nothing to free.
            Dib = IntPtr.Zero
            If Not IsValidGdPictureImage(ImageID) Then Return GdPictureStatus.InvalidParameter
            Dim bmp As Bitmap = GetGdiplusBitmap(ImageID)
            If bmp Is Nothing Then Return GdPictureStatus.InvalidParameter
            Try
                Dim fmt As PixelFormat = bmp.PixelFormat
                Dim bpp As Integer
                ' Every format outside the four listed, 32 bpp ARGB included, is locked below as
                ' Format32bppArgb, so GDI+ converts those pixels while locking and no palette is
                ' written for them.
                Select Case fmt
                    Case PixelFormat.Format1bppIndexed : bpp = 1
                    Case PixelFormat.Format4bppIndexed : bpp = 4
                    Case PixelFormat.Format8bppIndexed : bpp = 8
                    Case PixelFormat.Format24bppRgb : bpp = 24
                    Case Else
                        fmt = PixelFormat.Format32bppArgb : bpp = 32
                End Select
                Dim w As Integer = bmp.Width, h As Integer = bmp.Height
                ' Each DIB row is rounded up to whole 32-bit words: a 10-pixel row at 24 bpp is
                ' 240 bits, (240 + 31) \ 32 = 8 words, so 32 bytes with 2 bytes of padding.
                Dim dibStride As Integer = ((w * bpp + 31) \ 32) * 4
                Dim colors As Integer = 0
                If bpp <= 8 Then colors = 1 << bpp
                ' The header is 40 bytes and each palette entry 4, so an 8 bpp image gets 40 + 256
                ' * 4 = 1064 bytes before its first pixel row.
                Dim headerSize As Integer = 40 + colors * 4
                Dib = Marshal.AllocHGlobal(headerSize + dibStride * h)
                ' The fields follow BITMAPINFOHEADER in order; a positive height at offset 8 marks
                ' the rows as stored bottom-up, and compression 0 is uncompressed BI_RGB.
                Marshal.WriteInt32(Dib, 0, 40)
                Marshal.WriteInt32(Dib, 4, w)
                Marshal.WriteInt32(Dib, 8, h)
                Marshal.WriteInt16(Dib, 12, 1)
                Marshal.WriteInt16(Dib, 14, CShort(bpp))
                Marshal.WriteInt32(Dib, 16, 0)
                Marshal.WriteInt32(Dib, 20, dibStride * h)
                ' The DIB holds pixels per metre, so dots per inch are divided by 0.0254; 300 dpi
                ' gives 11811.
                Marshal.WriteInt32(Dib, 24, CInt(bmp.HorizontalResolution / 0.0254))
                Marshal.WriteInt32(Dib, 28, CInt(bmp.VerticalResolution / 0.0254))
                Marshal.WriteInt32(Dib, 32, colors)
                Marshal.WriteInt32(Dib, 36, 0)
                If colors > 0 Then
                    Dim entries() As Color = bmp.Palette.Entries
                    For i As Integer = 0 To colors - 1
                        Dim c As Color = If(i < entries.Length, entries(i), Color.Black)
                        ' Each entry is an RGBQUAD with blue in the lowest byte, then green, then
                        ' red, and a zero top byte, so alpha is dropped; pure red becomes
                        ' &H00FF0000. Entries missing from a short GDI+ palette are written as
                        ' black.
                        Marshal.WriteInt32(Dib, 40 + i * 4, c.B Or (CInt(c.G) << 8) Or (CInt(c.R) << 16))
                    Next
                End If
                Dim bd As System.Drawing.Imaging.BitmapData = bmp.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.ReadOnly, fmt)
                Try
                    Dim row(dibStride - 1) As Byte
                    ' Only as many bytes as fit a DIB row are read, and GDI+ may report a negative
                    ' stride, hence the absolute value. Bytes of row past rowBytes are never
                    ' written, so they stay zero in every row.
                    Dim rowBytes As Integer = Math.Min(dibStride, Math.Abs(bd.Stride))
                    For y As Integer = 0 To h - 1
                        Marshal.Copy(New IntPtr(bd.Scan0.ToInt64() + CLng(y) * bd.Stride), row, 0, rowBytes)
                        ' Source row y goes to DIB row h - 1 - y, which turns the top-down lock
                        ' into the bottom-up DIB; with h = 3 the top row lands in the last slot.
                        Marshal.Copy(row, 0, New IntPtr(Dib.ToInt64() + headerSize + CLng(h - 1 - y) * dibStride), dibStride)
                    Next
                Finally
                    bmp.UnlockBits(bd)
                End Try
                Return GdPictureStatus.OK
            Catch ex As Exception
                ' The block is freed here because the caller only takes ownership of it when OK is
                ' returned.
                If Dib <> IntPtr.Zero Then Marshal.FreeHGlobal(Dib)
                Dib = IntPtr.Zero
                Return ToGdPictureStatus(ex)
            End Try
        End Function

        ''' <summary>
        ''' The address of each pixel row of an image, top row first.
        ''' </summary>
        Friend Function GetScanLines(ByVal ImageID As Integer) As IntPtr()
            Dim scan0 As IntPtr = IntPtr.Zero
            Dim stride As Integer = 0
            Dim h As Integer = 0
            ' Any failing query yields an empty array rather than Nothing, so callers can loop
            ' over the result without a null check.
            If GetScan0(ImageID, scan0, False) <> GdPictureStatus.OK OrElse GetImageStride(ImageID, stride) <> GdPictureStatus.OK OrElse GetHeight(ImageID, h) <> GdPictureStatus.OK Then
                Return New IntPtr() {}
            End If
            Dim lines(h - 1) As IntPtr
            For y As Integer = 0 To h - 1
                lines(y) = New IntPtr(scan0.ToInt64() + CLng(y) * stride)
            Next
            Return lines
        End Function

        ''' <summary>
        ''' A palette of the image plug-in (the older edition's type) as this library's type; both
        ''' hold the same entries.
        ''' </summary>
        Friend Function ToPaletteARGB(ByVal Palette As TorreZo.modTypes.ColorPaletteARGB) As modTypes.ColorPaletteARGB
            Dim result As New modTypes.ColorPaletteARGB
            result.Initialize()
            result.flags = Palette.flags
            result.Count = Palette.Count
            If Palette.Entries IsNot Nothing Then
                ' The copy stops at the shorter of the two entry arrays, so extra source entries
                ' are dropped, while Count is taken over unchanged.
                For i As Integer = 0 To Math.Min(Palette.Entries.Length, result.Entries.Length) - 1
                    result.Entries(i).Alpha = Palette.Entries(i).Alpha
                    result.Entries(i).Red = Palette.Entries(i).Red
                    result.Entries(i).Green = Palette.Entries(i).Green
                    result.Entries(i).Blue = Palette.Entries(i).Blue
                Next
            End If
            Return result
        End Function

        Friend Function ToPluginColors(ByVal Entries() As modTypes.ColorARGB) As TorreZo.modTypes.ColorARGB()
            ' Nothing maps to Nothing and an empty array to an empty array; otherwise each channel
            ' is copied entry by entry, the reverse of ToPaletteARGB.
            If Entries Is Nothing Then Return Nothing
            Dim result(Entries.Length - 1) As TorreZo.modTypes.ColorARGB
            For i As Integer = 0 To Entries.Length - 1
                result(i).Alpha = Entries(i).Alpha
                result(i).Red = Entries(i).Red
                result(i).Green = Entries(i).Green
                result(i).Blue = Entries(i).Blue
            Next
            Return result
        End Function

    End Module
End Namespace
