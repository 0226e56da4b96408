Imports System.Runtime.InteropServices

Partial Module modMain

    ''' <summary>
    ''' Writes the image as a packed DIB (BITMAPINFOHEADER, palette, bottom-up rows) into global
    ''' memory and returns its handle in hDib; the caller frees it with GlobalFree. Depths other than
    ''' 1, 4, 8, 24 and 32 bits are written as 24 bits.
    ''' </summary>
    Public Function DibFromTorreZoImage(ByVal nImage As Integer, ByRef hDib As IntPtr) As TorreZoStatus
        Dim oBitmap As Bitmap = GetBitmapFromTorreZoImage(nImage)
        hDib = IntPtr.Zero
        If oBitmap Is Nothing Then Return TorreZoStatus.InvalidParameter
        Dim eFormat As System.Drawing.Imaging.PixelFormat = oBitmap.PixelFormat
        Dim nBpp As Integer = System.Drawing.Image.GetPixelFormatSize(eFormat)
        Select Case nBpp
            Case 1, 4, 8, 24, 32
            Case Else
                eFormat = System.Drawing.Imaging.PixelFormat.Format24bppRgb
                nBpp = 24
        End Select
        Dim nWidth As Integer = oBitmap.Width, nHeight As Integer = oBitmap.Height
        Dim nStride As Integer = ((nWidth * nBpp + 31) \ 32) * 4
        Dim arEntries() As Color = New Color() {}
        If nBpp <= 8 Then arEntries = oBitmap.Palette.Entries
        Dim nSize As Integer = 40 + arEntries.Length * 4 + nStride * nHeight
        hDib = modWinapi.GlobalAlloc(&H42, nSize)
        If hDib = IntPtr.Zero Then Return TorreZoStatus.OutOfMemory
        Dim pDib As IntPtr = modWinapi.GlobalLock(hDib)
        Dim arHeader(39) As Byte
        BitConverter.GetBytes(40).CopyTo(arHeader, 0)
        BitConverter.GetBytes(nWidth).CopyTo(arHeader, 4)
        BitConverter.GetBytes(nHeight).CopyTo(arHeader, 8)
        BitConverter.GetBytes(CShort(1)).CopyTo(arHeader, 12)
        BitConverter.GetBytes(CShort(nBpp)).CopyTo(arHeader, 14)
        BitConverter.GetBytes(nStride * nHeight).CopyTo(arHeader, 20)
        BitConverter.GetBytes(CInt(oBitmap.HorizontalResolution / 0.0254)).CopyTo(arHeader, 24)
        BitConverter.GetBytes(CInt(oBitmap.VerticalResolution / 0.0254)).CopyTo(arHeader, 28)
        BitConverter.GetBytes(arEntries.Length).CopyTo(arHeader, 32)
        Marshal.Copy(arHeader, 0, pDib, 40)
        For i As Integer = 0 To arEntries.Length - 1
            Marshal.WriteInt32(pDib, 40 + i * 4, arEntries(i).ToArgb And &HFFFFFF)
        Next
        Dim pBits As IntPtr = IntPtr.Add(pDib, 40 + arEntries.Length * 4)
        Dim oData As System.Drawing.Imaging.BitmapData = oBitmap.LockBits(New Rectangle(0, 0, nWidth, nHeight), System.Drawing.Imaging.ImageLockMode.ReadOnly, eFormat)
        Try
            Dim arRow(nStride - 1) As Byte
            Dim nCopy As Integer = Math.Min(nStride, Math.Abs(oData.Stride))
            For y As Integer = 0 To nHeight - 1
                Marshal.Copy(IntPtr.Add(oData.Scan0, y * oData.Stride), arRow, 0, nCopy)
                Marshal.Copy(arRow, 0, IntPtr.Add(pBits, (nHeight - 1 - y) * nStride), nStride)
            Next
        Finally
            oBitmap.UnlockBits(oData)
            modWinapi.GlobalUnlock(hDib)
        End Try
        Return TorreZoStatus.OK
    End Function

    ''' <summary>
    ''' GdipCreateBitmapFromScan0, except on libgdiplus (Mono's GDI+) for a 24-bit caller buffer,
    ''' which libgdiplus would read as 32 bits a pixel: there the bitmap gets its own memory and the
    ''' rows are copied in (bCopied tells so; the caller's buffer is then not used any more).
    ''' </summary>
    Private Function GdipCreateBitmapFromScan0Copy(ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal nStride As Integer, ByVal nPixelFormat As System.Drawing.Imaging.PixelFormat, ByVal scan0 As IntPtr, ByRef nImagePtr As IntPtr, ByRef bCopied As Boolean) As Integer
        bCopied = False
        If scan0 = IntPtr.Zero OrElse nPixelFormat <> System.Drawing.Imaging.PixelFormat.Format24bppRgb OrElse Type.GetType("Mono.Runtime") Is Nothing Then
            Return modGdiPlus.GdipCreateBitmapFromScan0(nWidth, nHeight, nStride, CInt(nPixelFormat), scan0, nImagePtr)
        End If
        Dim nStatus As Integer = modGdiPlus.GdipCreateBitmapFromScan0(nWidth, nHeight, 0, CInt(nPixelFormat), IntPtr.Zero, nImagePtr)
        If nStatus <> 0 Then Return nStatus
        nStatus = GdipBitmapCopyIn(nWidth, nHeight, nStride, nPixelFormat, scan0, nImagePtr)
        If nStatus <> 0 Then
            modGdiPlus.GdipDisposeImage(nImagePtr)
            nImagePtr = IntPtr.Zero
        Else
            bCopied = True
        End If
        Return nStatus
    End Function

    ''' <summary>
    ''' Copies the rows of a caller buffer into a bitmap of its size and format.
    ''' </summary>
    Private Function GdipBitmapCopyIn(ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal nStride As Integer, ByVal nPixelFormat As System.Drawing.Imaging.PixelFormat, ByVal scan0 As IntPtr, ByVal nImagePtr As IntPtr) As Integer
        Dim nStatus As Integer
        Dim bd As modTypes.BitmapData
        Dim rc As modTypes.RECT
        rc.RightRect = nWidth
        rc.Bottom = nHeight
        bd.Width = nWidth
        bd.Height = nHeight
        bd.stride = nStride
        bd.PixelFormat = nPixelFormat
        bd.scan0 = scan0
        nStatus = modGdiPlus.GdipBitmapLockBits(nImagePtr, rc, ImageLockMode.WriteOnly Or ImageLockMode.UserInputBuffer, CInt(nPixelFormat), bd)
        If nStatus = 0 Then nStatus = modGdiPlus.GdipBitmapUnlockBits(nImagePtr, bd)
        Return nStatus
    End Function

End Module
