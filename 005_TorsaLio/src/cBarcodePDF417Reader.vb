' Reads PDF417 symbols from a loaded image with a native scanner and exposes them by one-based
' index. ReadBarcodes builds a new scanner for each call, may enlarge or crop the region, and
' binarizes the image to 1 bit per pixel. It then passes the image as a DIB and records the count.
' In BestQuality mode it can run itself once more on an enlarged or median-filtered image, whose
' results replace the first ones. The getters query m_Scanner and divide corner coordinates by
' m_ScaleFactor, which ReadBarcodes sets and restores after the median pass. Images created along
' the way are disposed through the bConvert flag, while the caller's handle is left alone.
Imports System.Runtime.ExceptionServices

''' <summary>
''' Wraps one native PDF417 scanner handle. ReadBarcodes fills it, and the getters report the latest
''' scan, returning 0 or an empty string for a BarcodeNo outside 1 to the count.
''' </summary>
Friend NotInheritable Class cBarcodePDF417Reader

    ''' <summary>
    ''' Native scanner handle, recreated by InitScanner at the start of every ReadBarcodes call and
    ''' freed by ClearScanner; all getters read from it.
    ''' </summary>
    Private m_Scanner As IntPtr
    ''' <summary>
    ''' Count from the latest successful scan. It limits the BarcodeNo each getter accepts and
    ''' returns to 0 whenever the scanner is cleared or a new scan starts.
    ''' </summary>
    Private m_BarcodeCount As Integer
    ''' <summary>
    ''' 2 or 3 after an enlarged scan, otherwise 1 from ClearScanner; it stays 0 only before the
    ''' first ReadBarcodes, while the count is still 0.
    ''' </summary>
    Private m_ScaleFactor As Double
    ''' <summary>
    ''' Area in pixels, for example 600 by 600, under which the BestQuality second pass enlarges
    ''' instead of median filtering.
    ''' </summary>
    Private MIN_PIX_FOR_NOSCALE As Integer = 360000

    ''' <summary>
    ''' A zero handle here makes the first ClearScanner skip the native free call.
    ''' </summary>
    Friend Sub New()
        m_Scanner = New IntPtr
        m_BarcodeCount = 0
    End Sub

    Friend Function GetBarcodeCount() As Integer
        Return m_BarcodeCount
    End Function

    ''' <summary>
    ''' BarcodeNo 1 maps to native index 0; the native string pointer is converted with
    ''' modHelper.PtrToStr.
    ''' </summary>
    Friend Function GetBarcodeValue(ByVal BarcodeNo As Integer) As String
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim PtrBarcode As IntPtr = BarcodePDF417ReaderImports.modBarcodePDF417Reader.GDBARCODEPDF417READER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return modHelper.PtrToStr(BarcodePDF417ReaderImports.modBarcodePDF417Reader.GDBARCODEPDF417READER_GetBarcodeValue(PtrBarcode))
        End If
        Return ""
    End Function

    ''' <summary>
    ''' The native coordinate is divided by m_ScaleFactor and rounded to even on conversion to
    ''' Integer, so 905 at factor 2 gives 452.5, which becomes 452. It is measured from the scanned
    ''' area's top-left corner. The other corner getters follow the same pattern.
    ''' </summary>
    Friend Function GetBarcodeX1(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim PtrBarcode As IntPtr = BarcodePDF417ReaderImports.modBarcodePDF417Reader.GDBARCODEPDF417READER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return (BarcodePDF417ReaderImports.modBarcodePDF417Reader.GDBARCODEPDF417READER_GetBarcodeX1(PtrBarcode) / m_ScaleFactor)
        End If
        Return 0
    End Function

    Friend Function GetBarcodeX2(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim PtrBarcode As IntPtr = BarcodePDF417ReaderImports.modBarcodePDF417Reader.GDBARCODEPDF417READER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return (BarcodePDF417ReaderImports.modBarcodePDF417Reader.GDBARCODEPDF417READER_GetBarcodeX2(PtrBarcode) / m_ScaleFactor)
        End If
        Return 0
    End Function

    Friend Function GetBarcodeX3(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim PtrBarcode As IntPtr = BarcodePDF417ReaderImports.modBarcodePDF417Reader.GDBARCODEPDF417READER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return (BarcodePDF417ReaderImports.modBarcodePDF417Reader.GDBARCODEPDF417READER_GetBarcodeX3(PtrBarcode) / m_ScaleFactor)
        End If
        Return 0
    End Function

    Friend Function GetBarcodeX4(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim PtrBarcode As IntPtr = BarcodePDF417ReaderImports.modBarcodePDF417Reader.GDBARCODEPDF417READER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return (BarcodePDF417ReaderImports.modBarcodePDF417Reader.GDBARCODEPDF417READER_GetBarcodeX4(PtrBarcode) / m_ScaleFactor)
        End If
        Return 0
    End Function

    Friend Function GetBarcodeY1(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim PtrBarcode As IntPtr = BarcodePDF417ReaderImports.modBarcodePDF417Reader.GDBARCODEPDF417READER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return (BarcodePDF417ReaderImports.modBarcodePDF417Reader.GDBARCODEPDF417READER_GetBarcodeY1(PtrBarcode) / m_ScaleFactor)
        End If
        Return 0
    End Function

    Friend Function GetBarcodeY2(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim PtrBarcode As IntPtr = BarcodePDF417ReaderImports.modBarcodePDF417Reader.GDBARCODEPDF417READER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return (BarcodePDF417ReaderImports.modBarcodePDF417Reader.GDBARCODEPDF417READER_GetBarcodeY2(PtrBarcode) / m_ScaleFactor)
        End If
        Return 0
    End Function

    Friend Function GetBarcodeY3(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim PtrBarcode As IntPtr = BarcodePDF417ReaderImports.modBarcodePDF417Reader.GDBARCODEPDF417READER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return (BarcodePDF417ReaderImports.modBarcodePDF417Reader.GDBARCODEPDF417READER_GetBarcodeY3(PtrBarcode) / m_ScaleFactor)
        End If
        Return 0
    End Function

    Friend Function GetBarcodeY4(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim PtrBarcode As IntPtr = BarcodePDF417ReaderImports.modBarcodePDF417Reader.GDBARCODEPDF417READER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return (BarcodePDF417ReaderImports.modBarcodePDF417Reader.GDBARCODEPDF417READER_GetBarcodeY4(PtrBarcode) / m_ScaleFactor)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Rows and columns are not divided by m_ScaleFactor, since they are not pixel positions.
    ''' </summary>
    Friend Function GetBarcodeRows(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim PtrBarcode As IntPtr = BarcodePDF417ReaderImports.modBarcodePDF417Reader.GDBARCODEPDF417READER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return BarcodePDF417ReaderImports.modBarcodePDF417Reader.GDBARCODEPDF417READER_GetBarcodeRows(PtrBarcode)
        End If
        Return 0
    End Function

    Friend Function GetBarcodeColumns(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim PtrBarcode As IntPtr = BarcodePDF417ReaderImports.modBarcodePDF417Reader.GDBARCODEPDF417READER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return BarcodePDF417ReaderImports.modBarcodePDF417Reader.GDBARCODEPDF417READER_GetBarcodeColumns(PtrBarcode)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' The confidence is returned as the native reader reports it, with no scaling.
    ''' </summary>
    Friend Function GetBarcodeConfidence(ByVal BarcodeNo As Integer) As Single
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim PtrBarcode As IntPtr = BarcodePDF417ReaderImports.modBarcodePDF417Reader.GDBARCODEPDF417READER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return BarcodePDF417ReaderImports.modBarcodePDF417Reader.GDBARCODEPDF417READER_GetBarcodeConfidence(PtrBarcode)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Returns a status, with the found symbols left in m_Scanner and m_BarcodeCount. ROI's
    ''' RightRect and Bottom act as width and height, as the resize code shows. RecursiveCall blocks
    ''' a further pass, and a positive ExpectedCount stops the first pass once enough symbols are
    ''' found. HandleProcessCorruptedStateExceptions lets the Catch around ScanBar also see
    ''' corrupted-state exceptions from native code on .NET Framework.
    ''' </summary>
    <HandleProcessCorruptedStateExceptions()> Friend Function ReadBarcodes(ByVal ImageID As Integer, ByVal ROI As modTypes.RECT, ByVal ScanMode As BarcodePDF417ReaderScanMode, ByVal scaleInput As Boolean, ByVal RecursiveCall As Boolean, ByVal ExpectedCount As Integer) As TorreZoStatus
        ' Each later step runs only while st is OK, so the first failure skips the rest and
        ' reaches cleanup.
        Dim st As TorreZoStatus = TorreZoStatus.OK
        ' bConvert marks ImageID as an image created by this call that must be disposed;
        ' OriginalImageID keeps the caller's handle for the enlarged rescan.
        Dim bConvert As Boolean = False
        Dim OriginalImageID As Integer = ImageID
        'Check if the PDF417 plugin is loaded
        If InitScanner() Then
            'check scanner unlocking
            If CheckLicensePDF417BarcodeReader() Then
                'check that the image handle is valid
                If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
                    ' The bit depth picks the binarization routine further down.
                    Dim bitdepth As Integer
                    Globals.GdPictureBitmapManager.GetBitDepth(ImageID, bitdepth)
                    Dim resolution As Single
                    Globals.GdPictureBitmapManager.GetHorizontalResolution(ImageID, resolution)

                    Dim Height As Integer
                    Dim Width As Integer
                    Globals.GdPictureBitmapManager.GetHeight(ImageID, Height)
                    Globals.GdPictureBitmapManager.GetWidth(ImageID, Width)

                    ' The factor is 3 under 75 dpi and 2 otherwise, so 96 dpi gives 2 and 50 dpi
                    ' gives 3. AreaFastResize depends on it being set first.
                    If scaleInput = True Then
                        'scale factor
                        If resolution < 75 Then m_ScaleFactor = 3 Else m_ScaleFactor = 2

                        'use the whole image where the ROI has no size
                        If ROI.RightRect = 0 Then ROI.RightRect = Width
                        ' Zero width or height means the full image, so an all-zero RECT on 800 by
                        ' 600 becomes an 800 by 600 area, enlarged to 1600 by 1200 at factor 2.
                        If ROI.Bottom = 0 Then ROI.Bottom = Height
                        Dim sImageID As Integer
                        st = AreaFastResize(ImageID, sImageID, ROI)

                        ' On failure the caller's image stays in ImageID with bConvert False, and
                        ' the error status skips scanning.
                        If st = TorreZoStatus.OK Then
                            ImageID = sImageID
                            bConvert = True
                        End If
                        ' The enlarged bitmap is 24 bits per pixel, so reading the depth again
                        ' sends it to ConvertTo1BppAT.
                        Globals.GdPictureBitmapManager.GetBitDepth(ImageID, bitdepth)
                    Else
                        ' Without scaling, the image is cropped only when the ROI is not the whole
                        ' image, and m_ScaleFactor stays 1.
                        If Not (ROI.Top = 0 And ROI.LeftRect = 0 And ROI.RightRect = Width And ROI.Bottom = Height) Then
                            'crop
                            Dim ny As Integer
                            Dim pfYS As Drawing.Imaging.PixelFormat
                            Globals.GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID, pfYS)
                            st = Globals.GdPictureBitmapManager.CloneBitmapAreaI(ROI.LeftRect, ROI.Top, ROI.RightRect, ROI.Bottom, pfYS, ImageID, ny)
                            bConvert = True
                            ImageID = ny
                        End If
                    End If
                    If st = TorreZoStatus.OK Then

                        'convert bitdepth here
                        If bitdepth <> 1 Then
                            ' The image is first converted to 24-bit RGB in the new handle
                            ' nReserved, then reduced to 1 bit: ConvertTo1BppAT for sources above
                            ' 8 bits per pixel, otherwise ConvertTo1Bpp with threshold 128.
                            Dim xFx As New TorreZoImaging
                            Dim nReserved As Integer
                            st = Globals.GdPictureBitmapManager.ConvertPixelFormat(ImageID, Drawing.Imaging.PixelFormat.Format24bppRgb, True, nReserved, True, False)
                            If st = TorreZoStatus.OK Then
                                If bitdepth > 8 Then st = xFx.ConvertTo1BppAT(nReserved) Else st = xFx.ConvertTo1Bpp(nReserved, 128)
                                ' The earlier crop or resize result is disposed before ImageID
                                ' moves to nReserved, so only one created image is owned at a
                                ' time.
                                If bConvert Then Globals.GdPictureBitmapManager.DisposeImage(ImageID)
                                ImageID = nReserved
                                bConvert = True
                            End If
                        End If
                        If st = TorreZoStatus.OK Then
                            Dim PtrDibObject As IntPtr = New IntPtr(0)
                            ' The scanner reads the image as a DIB pointer, which is freed with
                            ' GlobalFree once the count is taken, whatever the scan status.
                            st = Globals.GdPictureBitmapManager.DibFromGdPictureImage(ImageID, PtrDibObject)
                            If st = TorreZoStatus.OK Then
                                'init scanner
                                BarcodePDF417ReaderImports.modBarcodePDF417Reader.GDBARCODEPDF417READER_SetDibSource(m_Scanner, PtrDibObject)
                                'scan barcodes
                                Try
                                    ' A native failure is turned into a status, and the count
                                    ' stays at the 0 set by ClearScanner.
                                    BarcodePDF417ReaderImports.modBarcodePDF417Reader.GDBARCODEPDF417READER_ScanBar(m_Scanner)
                                Catch ex As Exception
                                    st = modHelper.ToGdPictureStatus(ex)
                                End Try
                                If st = TorreZoStatus.OK Then m_BarcodeCount = BarcodePDF417ReaderImports.modBarcodePDF417Reader.GDBARCODEPDF417READER_GetBarcodeCount(m_Scanner)
                                WinApiInvokes.modWinapi.GlobalFree(PtrDibObject)
                                ' Ends after a single pass for the recursive call, or when a
                                ' positive ExpectedCount is reached, such as 3 found with
                                ' ExpectedCount 3. ExpectedCount 0 never ends the pass early.
                                If RecursiveCall Or (ExpectedCount > 0 AndAlso m_BarcodeCount >= ExpectedCount) Then GoTo _Return
                                'second pass for best quality
                                If st = TorreZoStatus.OK And ScanMode = BarcodePDF417ReaderScanMode.BestQuality Then
                                    ' The nested ReadBarcodes clears the scanner through
                                    ' InitScanner, so second-pass results replace the first
                                    ' pass's. A partial ROI is rescanned enlarged from the
                                    ' caller's image only below MIN_PIX_FOR_NOSCALE, such as 400
                                    ' by 500 = 200000. Larger partial areas get no second pass.
                                    If Not (ROI.Top = 0 And ROI.LeftRect = 0 And ROI.RightRect = Width And ROI.Bottom = Height) Then
                                        'crop
                                        If ROI.Bottom * ROI.RightRect < MIN_PIX_FOR_NOSCALE Then
                                            st = ReadBarcodes(OriginalImageID, ROI, BarcodePDF417ReaderScanMode.BestQuality, True, True, ExpectedCount)
                                        End If
                                    Else
                                        ' For the whole image, an area under the threshold is
                                        ' rescanned enlarged. A larger one, such as 1200 by 900,
                                        ' is rescanned without scaling from a median-filtered
                                        ' clone of the processed ImageID.
                                        If Height * Width < MIN_PIX_FOR_NOSCALE Then
                                            st = ReadBarcodes(OriginalImageID, ROI, BarcodePDF417ReaderScanMode.BestQuality, True, True, ExpectedCount)
                                        Else
                                            Dim xFx As New TorreZoImaging
                                            Dim nClone As Integer = xFx.CreateClonedGdPictureImageI(ImageID)
                                            ' A nonzero handle means the clone exists. It is
                                            ' released after the nested call, which does not
                                            ' dispose the image it receives.
                                            If nClone Then
                                                If xFx.FxMedian(nClone, 1) = TorreZoStatus.OK Then
                                                    ' The nested call resets m_ScaleFactor to 1 through
                                                    ' InitScanner and ClearScanner, so the first pass's
                                                    ' factor is saved here.
                                                    Dim sf As Double = m_ScaleFactor
                                                    ' The clone has the processed image's size, which is
                                                    ' the ROI times sf after an enlarged first pass, so
                                                    ' the ROI is scaled to match. The nested call then
                                                    ' sees the whole clone and skips cropping. For
                                                    ' example, 1200 by 900 at factor 2 becomes 2400 by
                                                    ' 1800; with sf 1 the ROI is unchanged.
                                                    ROI.RightRect = CInt(ROI.RightRect * sf)
                                                    ROI.Bottom = CInt(ROI.Bottom * sf)
                                                    st = ReadBarcodes(nClone, ROI, BarcodePDF417ReaderScanMode.BestQuality, False, True, ExpectedCount)
                                                    ' Restored whatever the nested status, so the
                                                    ' getters divide the clone's coordinates by the
                                                    ' first pass's factor and map them back to the
                                                    ' caller's image.
                                                    m_ScaleFactor = sf
                                                End If
                                                xFx.ReleaseGdPictureImage(nClone)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Else
                    st = TorreZoStatus.InvalidParameter
                End If
            Else
                st = TorreZoStatus.InvalidLicense
            End If
        Else
            st = TorreZoStatus.BarcodePDF417ReaderPluginNotLoaded
        End If

_Return:
        ' Shared exit for the normal path and the GoTo, disposing the last image this call
        ' created.
        If bConvert Then Globals.GdPictureBitmapManager.DisposeImage(ImageID)

        Return st
    End Function

    ''' <summary>
    ''' Creates a 24-bit bitmap of the area's width and height times m_ScaleFactor and draws the
    ''' area into it with bicubic interpolation; a 300 by 200 area at factor 3 gives 900 by 600. Any
    ''' failure disposes the partly built image and sets nNewImage to 0, so OK always comes with a
    ''' usable handle.
    ''' </summary>
    Private Function AreaFastResize(ByVal nImage As Integer, ByRef nNewImage As Integer, ByVal Area As modTypes.RECT) As TorreZoStatus
        Dim st As TorreZoStatus
        Dim gx As IntPtr
        Dim rect As IntPtr

        st = Globals.GdPictureBitmapManager.CreateBitmapFromScan0(Area.RightRect * m_ScaleFactor, Area.Bottom * m_ScaleFactor, 0, Drawing.Imaging.PixelFormat.Format24bppRgb, rect, nNewImage, False)
        If st = TorreZoStatus.OK Then
            st = Globals.GdPictureBitmapManager.GetImageGraphicsContext(nNewImage, gx, Drawing.Imaging.PixelFormat.Format24bppRgb, False)
            If st = TorreZoStatus.OK Then
                Globals.GdPictureBitmapManager.SetInterpolationMode(gx, GdInterpolationMode.InterpolationModeHighQualityBicubic)
                Globals.GdPictureBitmapManager.SetSmoothingMode(gx, GdSmoothingMode.SmoothingModeNone)
                Globals.GdPictureBitmapManager.SetCompositingQuality(gx, GdCompositingQuality.CompositingQualityHighSpeed)
                Globals.GdPictureBitmapManager.SetPixelOffsetMode(gx, GdPixelOffsetMode.PixelOffsetModeHalf)
                st = Globals.GdPictureBitmapManager.DrawImageRectRectI(gx, nImage, 0, 0, Area.RightRect * m_ScaleFactor, Area.Bottom * m_ScaleFactor, Area.LeftRect, Area.Top, Area.RightRect, Area.Bottom, TransparencyTransformFlag.Copy, rect)
                ' The context is released before the draw status is checked; a failed draw is
                ' disposed by the check below.
                Globals.GdPictureBitmapManager.DeleteGraphics(gx)
            Else
                Globals.GdPictureBitmapManager.DisposeImage(nNewImage)
                nNewImage = 0
            End If
        Else
            nNewImage = 0
        End If
        If nNewImage <> 0 And st <> TorreZoStatus.OK Then
            Globals.GdPictureBitmapManager.DisposeImage(nNewImage)
            nNewImage = 0
        End If
        AreaFastResize = st
    End Function

    ''' <summary>
    ''' Frees the native scanner if there is one and resets the count and factor, so the getters
    ''' return defaults. InitScanner calls it before each new scanner.
    ''' </summary>
    Friend Sub ClearScanner()
        If m_Scanner <> Nothing Then BarcodePDF417ReaderImports.modBarcodePDF417Reader.GDBARCODEPDF417READER_FreeBarScanner(m_Scanner)
        m_Scanner = Nothing
        m_BarcodeCount = 0
        m_ScaleFactor = 1
    End Sub

    ''' <summary>
    ''' Returns False without touching the current scanner when the native reader cannot be enabled.
    ''' Otherwise it swaps in a new scanner and discards earlier results.
    ''' </summary>
    Private Function InitScanner() As Boolean
        Dim bRet As Boolean = False
        If BarcodePDF417ReaderImports.modBarcodePDF417Reader.EnableBarcodedmReader(True) Then
            ClearScanner()
            m_Scanner = BarcodePDF417ReaderImports.modBarcodePDF417Reader.GDBARCODEPDF417READER_NewBarScanner(12345, 54128, 215697)
            bRet = True
        End If
        InitScanner = bRet
    End Function

End Class
