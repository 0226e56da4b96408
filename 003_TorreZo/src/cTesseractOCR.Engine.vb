Imports System.Runtime.InteropServices

Partial Class cTesseractOCR

    ''' <summary>
    ''' Runs the OCR engine on the area LeftPos, Top, RightPos, Bottom of the image with the
    ''' dictionary found in DictionaryPath. On success res points to the engine's character array
    ''' and wcount holds its length (read them with DerefTesseractChars). Images above 400 dpi are
    ''' first scaled down (see ScaleBitmap), and the area with them.
    ''' </summary>
    Public Function TesseractOCR(ByVal nImage As Integer, ByVal LeftPos As Integer, ByVal Top As Integer, ByVal RightPos As Integer, ByVal Bottom As Integer, ByVal Dictionary As TesseractDictionary, ByVal DictionaryPath As String, ByVal CharWhiteList As String, ByRef res As IntPtr, ByRef wcount As Integer, ByVal PassCount As Integer) As TorreZoStatus
        ' Both outputs are cleared first, so every early return below leaves the caller with no
        ' array to read. m_ScaleInput starts at 1 for each call, and the area is multiplied by it
        ' only when ScaleBitmap reports that it scaled the image.
        res = IntPtr.Zero
        wcount = 0
        m_ScaleInput = 1.0F
        If Not CheckLicenseOCRTesseract() Then Return TorreZoStatus.InvalidLicense
        If Not EnableTesseractPlug() Then Return TorreZoStatus.OCRTesseractDllRequired

        Dim sLang As String = TesseractGetDictPrefix(Dictionary)
        Dim sDataPath As String = Trim(DictionaryPath)
        ' A separator is added so the dictionary file is found inside the folder, for example
        ' "tessdata" becomes "tessdata\" on Windows. An empty path is left as it is.
        If sDataPath <> "" AndAlso Not sDataPath.EndsWith(IO.Path.DirectorySeparatorChar) AndAlso Not sDataPath.EndsWith("\") Then sDataPath &= IO.Path.DirectorySeparatorChar
        If Not IO.File.Exists(modHelper.GoodPath(sDataPath & sLang & ".traineddata")) Then Return TorreZoStatus.OCRDictionaryNotFound

        Dim nWorkImage As Integer = nImage
        Dim bScaled As Boolean = ScaleBitmap(nWorkImage)
        If bScaled Then
            ' The area is scaled by the same factor as the image. CInt rounds halves to even, so
            ' with a factor of 0.5 a LeftPos of 801 becomes 400.
            LeftPos = CInt(LeftPos * m_ScaleInput) : Top = CInt(Top * m_ScaleInput)
            RightPos = CInt(RightPos * m_ScaleInput) : Bottom = CInt(Bottom * m_ScaleInput)
        End If

        Dim nDepth As Integer
        modMain.GetBitDepth(nWorkImage, nDepth)
        Dim nBpp As Integer = TesseractOCRGetBitDepthLock(nDepth)
        Dim eLockFormat As System.Drawing.Imaging.PixelFormat = TesseractOCRGetPixelFormatLock(nDepth)
        Dim oSource As Bitmap = modMain.GetGdiplusBitmap(nWorkImage)
        Dim oBitmap As Bitmap = oSource
        ' The bitmap is cloned into the lock format when its format differs, so that Scan0, Stride
        ' and nBpp all describe one pixel layout. Only the clone is disposed later, never the
        ' source bitmap.
        If oSource.PixelFormat <> eLockFormat Then oBitmap = oSource.Clone(New Rectangle(0, 0, oSource.Width, oSource.Height), eLockFormat)
        Dim oData As System.Drawing.Imaging.BitmapData = oBitmap.LockBits(New Rectangle(0, 0, oBitmap.Width, oBitmap.Height), System.Drawing.Imaging.ImageLockMode.ReadOnly, eLockFormat)
        Dim nRet As Integer, nErrCode As Integer
        Try
            Select Case m_LibraryAccessMode
                Case LibraryAccessMode.LAMLoadLibrary
                    Marshal.GetDelegateForFunctionPointer(m_hPASSCOUNT, GetType(_PASSCOUNT)).DynamicInvoke(PassCount)
                    ' The slot order must match the _OCR delegate. The outputs are read back from
                    ' slots 3 (array), 4 (error code) and 10 (count) after DynamicInvoke.
                    Dim arArgs() As Object = {sLang, sDataPath, CharWhiteList, IntPtr.Zero, 0, oData.Width, oData.Height, oData.Scan0, nBpp, oData.Stride, 0, LeftPos, RightPos, Top, Bottom, 0, 0, 0, 0, 0, 0, 0, 0}
                    nRet = CInt(Marshal.GetDelegateForFunctionPointer(m_hOCR, GetType(_OCR)).DynamicInvoke(arArgs))
                    res = CType(arArgs(3), IntPtr) : nErrCode = CInt(arArgs(4)) : wcount = CInt(arArgs(10))
                Case LibraryAccessMode.LAMDeclare
                    modTesseractOCR.TesseractPASSCOUNT_(PassCount)
                    nRet = modTesseractOCR.TesseractOCR_(sLang, sDataPath, CharWhiteList, res, nErrCode, oData.Width, oData.Height, oData.Scan0, nBpp, oData.Stride, wcount, LeftPos, RightPos, Top, Bottom, 0, 0, 0, 0, 0, 0, 0, 0)
            End Select
        Finally
            ' The bits are unlocked before the clone is disposed. The working image is released
            ' only when scaling created it, so nImage stays untouched.
            oBitmap.UnlockBits(oData)
            If oBitmap IsNot oSource Then oBitmap.Dispose()
            If bScaled Then modMain.DisposeImage(nWorkImage)
        End Try

        ' Failure is judged by the engine's error code. The outputs are cleared so the caller
        ' never reads a partial array.
        If nErrCode <> 0 Then
            res = IntPtr.Zero
            wcount = 0
            Return TorreZoStatus.GenericError
        End If
        Return TorreZoStatus.OK
    End Function

End Class
