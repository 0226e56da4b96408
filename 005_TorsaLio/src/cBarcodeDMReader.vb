' Decodes DataMatrix symbols from a loaded image with a native scanner and exposes the results by
' one-based index. ReadBarcodes creates a fresh scanner on each call and may enlarge or crop the
' region. It then reduces the image to 1 bit per pixel, passes it as a DIB and stores the number
' of symbols found. In BestQuality mode it may call itself once more on an enlarged or
' median-filtered image, and that pass's results replace the first ones. The getters query
' m_Scanner and divide corner coordinates by m_ScaleFactor so they refer back to the unscaled
' area. Images created along the way are tracked by the bConvert flag and disposed before
' returning; the caller's image handle is not disposed here.
Imports System.Runtime.ExceptionServices

''' <summary>
''' Wraps one native DataMatrix scanner handle. ReadBarcodes fills it, and the getters read the
''' results of the latest scan. A BarcodeNo outside 1 to the count gives 0 or an empty string.
''' </summary>
Friend NotInheritable Class cBarcodeDMReader

    ''' <summary>
    ''' Native scanner handle; InitScanner replaces it on every ReadBarcodes call, ClearScanner
    ''' frees it, and every getter reads its results from it.
    ''' </summary>
    Private m_Scanner As IntPtr
    ''' <summary>
    ''' Symbols found by the latest successful scan; it bounds the BarcodeNo the getters accept and
    ''' is reset to 0 whenever the scanner is cleared, so getters return 0 or an empty string until
    ''' a scan succeeds.
    ''' </summary>
    Private m_BarcodeCount As Integer
    ''' <summary>
    ''' Enlargement applied before the latest scan: 2 or 3 when scaling was used, otherwise 1 from
    ''' ClearScanner. It is 0 from construction until the first ReadBarcodes, which does no harm
    ''' because the count is 0 then and no getter divides by it.
    ''' </summary>
    Private m_ScaleFactor As Double
    ''' <summary>
    ''' Pixel-count threshold, for example 600 by 600, below which the BestQuality second pass
    ''' rescans with enlargement instead of median filtering.
    ''' </summary>
    Private MIN_PIX_FOR_NOSCALE As Integer = 360000

    ''' <summary>
    ''' Starts with a zero handle so the first ClearScanner call skips freeing a scanner.
    ''' </summary>
    Friend Sub New()
        m_Scanner = New IntPtr
        m_BarcodeCount = 0
    End Sub

    Friend Function GetBarcodeCount() As Integer
        Return m_BarcodeCount
    End Function

    ''' <summary>
    ''' Maps the one-based BarcodeNo to the scanner's zero-based index, and turns the native string
    ''' pointer into a String with modHelper.PtrToStr.
    ''' </summary>
    Friend Function GetBarcodeValue(ByVal BarcodeNo As Integer) As String
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim PtrBarcode As IntPtr = BarcodeDMReaderImports.modBarcodeDMReader.GDBARCODEDMREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return modHelper.PtrToStr(BarcodeDMReaderImports.modBarcodeDMReader.GDBARCODEDMREADER_GetBarcodeValue(PtrBarcode))
        End If
        Return ""
    End Function

    ''' <summary>
    ''' The native value is divided by m_ScaleFactor and converted to Integer with VB's rounding to
    ''' even, so 601 at factor 2 gives 300.5, which becomes 300. The result is measured from the
    ''' top-left corner of the scanned area, because both the resize and the crop start the new
    ''' image at the ROI's left and top. The other X and Y getters work the same way.
    ''' </summary>
    Friend Function GetBarcodeX1(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim PtrBarcode As IntPtr = BarcodeDMReaderImports.modBarcodeDMReader.GDBARCODEDMREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return (BarcodeDMReaderImports.modBarcodeDMReader.GDBARCODEDMREADER_GetBarcodeX1(PtrBarcode) / m_ScaleFactor)
        End If
        Return 0
    End Function

    Friend Function GetBarcodeX2(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim PtrBarcode As IntPtr = BarcodeDMReaderImports.modBarcodeDMReader.GDBARCODEDMREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return (BarcodeDMReaderImports.modBarcodeDMReader.GDBARCODEDMREADER_GetBarcodeX2(PtrBarcode) / m_ScaleFactor)
        End If
        Return 0
    End Function

    Friend Function GetBarcodeX3(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim PtrBarcode As IntPtr = BarcodeDMReaderImports.modBarcodeDMReader.GDBARCODEDMREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return (BarcodeDMReaderImports.modBarcodeDMReader.GDBARCODEDMREADER_GetBarcodeX3(PtrBarcode) / m_ScaleFactor)
        End If
        Return 0
    End Function

    Friend Function GetBarcodeX4(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim PtrBarcode As IntPtr = BarcodeDMReaderImports.modBarcodeDMReader.GDBARCODEDMREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return (BarcodeDMReaderImports.modBarcodeDMReader.GDBARCODEDMREADER_GetBarcodeX4(PtrBarcode) / m_ScaleFactor)
        End If
        Return 0
    End Function

    Friend Function GetBarcodeY1(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim PtrBarcode As IntPtr = BarcodeDMReaderImports.modBarcodeDMReader.GDBARCODEDMREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return (BarcodeDMReaderImports.modBarcodeDMReader.GDBARCODEDMREADER_GetBarcodeY1(PtrBarcode) / m_ScaleFactor)
        End If
        Return 0
    End Function

    Friend Function GetBarcodeY2(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim PtrBarcode As IntPtr = BarcodeDMReaderImports.modBarcodeDMReader.GDBARCODEDMREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return (BarcodeDMReaderImports.modBarcodeDMReader.GDBARCODEDMREADER_GetBarcodeY2(PtrBarcode) / m_ScaleFactor)
        End If
        Return 0
    End Function

    Friend Function GetBarcodeY3(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim PtrBarcode As IntPtr = BarcodeDMReaderImports.modBarcodeDMReader.GDBARCODEDMREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return (BarcodeDMReaderImports.modBarcodeDMReader.GDBARCODEDMREADER_GetBarcodeY3(PtrBarcode) / m_ScaleFactor)
        End If
        Return 0
    End Function

    Friend Function GetBarcodeY4(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim PtrBarcode As IntPtr = BarcodeDMReaderImports.modBarcodeDMReader.GDBARCODEDMREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return (BarcodeDMReaderImports.modBarcodeDMReader.GDBARCODEDMREADER_GetBarcodeY4(PtrBarcode) / m_ScaleFactor)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Rows and columns are passed on as the native reader reports them, with no division by
    ''' m_ScaleFactor, since they are not pixel positions.
    ''' </summary>
    Friend Function GetBarcodeRows(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim PtrBarcode As IntPtr = BarcodeDMReaderImports.modBarcodeDMReader.GDBARCODEDMREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return BarcodeDMReaderImports.modBarcodeDMReader.GDBARCODEDMREADER_GetBarcodeRows(PtrBarcode)
        End If
        Return 0
    End Function

    Friend Function GetBarcodeColumns(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim PtrBarcode As IntPtr = BarcodeDMReaderImports.modBarcodeDMReader.GDBARCODEDMREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return BarcodeDMReaderImports.modBarcodeDMReader.GDBARCODEDMREADER_GetBarcodeColumns(PtrBarcode)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Returns a status and leaves results in m_Scanner and m_BarcodeCount. ROI's RightRect and
    ''' Bottom serve as the area's width and height, as AreaFastResize shows. RecursiveCall marks
    ''' the internal second pass, which never starts another one. An ExpectedCount above 0 ends the
    ''' first pass early once that many symbols are found. HandleProcessCorruptedStateExceptions
    ''' lets the Catch around the native ScanBar also receive corrupted-state exceptions such as
    ''' access violations on .NET Framework.
    ''' </summary>
    <HandleProcessCorruptedStateExceptions()> Friend Function ReadBarcodes(ByVal ImageID As Integer, ByVal ROI As modTypes.RECT, ByVal ScanMode As BarcodeDataMatrixReaderScanMode, ByVal scaleInput As Boolean, ByVal RecursiveCall As Boolean, ByVal ExpectedCount As Integer) As TorreZoStatus
        ' st stays OK only while each step succeeds; every later step checks it, so the first
        ' failure skips the remaining work and reaches the cleanup at _Return.
        Dim st As TorreZoStatus = TorreZoStatus.OK
        ' True while ImageID holds an image created by this call that must be disposed;
        ' OriginalImageID keeps the caller's handle for a rescan with enlargement.
        Dim bConvert As Boolean = False
        Dim OriginalImageID As Integer = ImageID
        'Check if the DM plugin is loaded
        If InitScanner() Then
            'check scanner unlocking
            If CheckLicenseDataMatrixBarcodeReader() Then
                'check that the image handle is valid
                If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
                    ' The bit depth read here selects the binarization path further down.
                    Dim bitdepth As Integer
                    Globals.GdPictureBitmapManager.GetBitDepth(ImageID, bitdepth)
                    Dim resolution As Single
                    Globals.GdPictureBitmapManager.GetHorizontalResolution(ImageID, resolution)

                    Dim Height As Integer
                    Dim Width As Integer
                    Globals.GdPictureBitmapManager.GetHeight(ImageID, Height)
                    Globals.GdPictureBitmapManager.GetWidth(ImageID, Width)

                    ' The factor is 3 below 75 dpi and 2 otherwise, so 72 dpi gives 3 and 300 dpi
                    ' gives 2. It must be set before AreaFastResize, which sizes the new bitmap
                    ' with it.
                    If scaleInput = True Then
                        'scale factor
                        If resolution < 75 Then m_ScaleFactor = 3 Else m_ScaleFactor = 2

                        'use the whole image where the ROI has no size
                        If ROI.RightRect = 0 Then ROI.RightRect = Width
                        ' A zero width or height stands for the full image size. For example, an
                        ' all-zero RECT on a 1000 by 800 image is resized to 2000 by 1600 at
                        ' factor 2.
                        If ROI.Bottom = 0 Then ROI.Bottom = Height
                        Dim sImageID As Integer
                        st = AreaFastResize(ImageID, sImageID, ROI)

                        ' If resizing fails, ImageID stays the caller's image and bConvert stays
                        ' False, so the error status skips scanning without disposing that image.
                        If st = TorreZoStatus.OK Then
                            ImageID = sImageID
                            bConvert = True
                        End If
                        ' The resized bitmap is 24 bits per pixel, so the bit depth is read again;
                        ' this sends every enlarged image to ConvertTo1BppAT below.
                        Globals.GdPictureBitmapManager.GetBitDepth(ImageID, bitdepth)
                    Else
                        ' Without scaling, only an ROI that differs from the whole image causes a
                        ' crop. m_ScaleFactor stays 1 from ClearScanner, so the getters return the
                        ' scanner's values unchanged.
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
                            ' The image is first converted to 24-bit RGB into the new handle
                            ' nReserved, then binarized. Sources above 8 bits per pixel go through
                            ' ConvertTo1BppAT, and the others through ConvertTo1Bpp with threshold
                            ' 128. A 1-bit image skips this whole block.
                            Dim xFx As New TorreZoImaging
                            Dim nReserved As Integer
                            st = Globals.GdPictureBitmapManager.ConvertPixelFormat(ImageID, Drawing.Imaging.PixelFormat.Format24bppRgb, True, nReserved, True, False)
                            If st = TorreZoStatus.OK Then
                                If bitdepth > 8 Then st = xFx.ConvertTo1BppAT(nReserved) Else st = xFx.ConvertTo1Bpp(nReserved, 128)
                                ' The earlier intermediate image, from a crop or resize, is
                                ' disposed before ImageID is replaced, so at most one created
                                ' image is held at a time.
                                If bConvert Then Globals.GdPictureBitmapManager.DisposeImage(ImageID)
                                ImageID = nReserved
                                bConvert = True
                            End If
                        End If
                        If st = TorreZoStatus.OK Then
                            Dim PtrDibObject As IntPtr = New IntPtr(0)
                            ' The scanner takes the image as a DIB pointer. It is released with
                            ' GlobalFree right after the count is read, whether or not the scan
                            ' succeeded.
                            st = Globals.GdPictureBitmapManager.DibFromGdPictureImage(ImageID, PtrDibObject)
                            If st = TorreZoStatus.OK Then
                                'init scanner
                                BarcodeDMReaderImports.modBarcodeDMReader.GDBARCODEDMREADER_SetDibSource(m_Scanner, PtrDibObject)
                                'scan barcodes
                                Try
                                    ' A native failure becomes a status through
                                    ' modHelper.ToGdPictureStatus, and m_BarcodeCount then keeps
                                    ' the 0 set by ClearScanner.
                                    BarcodeDMReaderImports.modBarcodeDMReader.GDBARCODEDMREADER_ScanBar(m_Scanner)
                                Catch ex As Exception
                                    st = modHelper.ToGdPictureStatus(ex)
                                End Try
                                If st = TorreZoStatus.OK Then m_BarcodeCount = BarcodeDMReaderImports.modBarcodeDMReader.GDBARCODEDMREADER_GetBarcodeCount(m_Scanner)
                                WinApiInvokes.modWinapi.GlobalFree(PtrDibObject)
                                ' Ends after one pass for the internal recursive call, or once a
                                ' positive ExpectedCount is met; for example, ExpectedCount 2 with
                                ' 2 symbols found ends here. With ExpectedCount 0 only the scan
                                ' mode decides.
                                If RecursiveCall Or (ExpectedCount > 0 AndAlso m_BarcodeCount >= ExpectedCount) Then GoTo _Return
                                'second pass for best quality
                                If st = TorreZoStatus.OK And ScanMode = BarcodeDataMatrixReaderScanMode.BestQuality Then
                                    ' The second pass calls ReadBarcodes again, and its
                                    ' InitScanner clears the scanner, so its results replace the
                                    ' first pass's even when it finds fewer. A partial ROI is
                                    ' rescanned with enlargement from the caller's image only when
                                    ' width times height is under MIN_PIX_FOR_NOSCALE, such as 500
                                    ' by 600 = 300000. Larger partial areas get no second pass.
                                    If Not (ROI.Top = 0 And ROI.LeftRect = 0 And ROI.RightRect = Width And ROI.Bottom = Height) Then
                                        'crop
                                        If ROI.Bottom * ROI.RightRect < MIN_PIX_FOR_NOSCALE Then
                                            st = ReadBarcodes(OriginalImageID, ROI, BarcodeDataMatrixReaderScanMode.BestQuality, True, True, ExpectedCount)
                                        End If
                                    Else
                                        ' For the whole image, a small image such as 500 by 600 is
                                        ' rescanned with enlargement. A larger one, such as 1000
                                        ' by 800 = 800000, is rescanned without scaling from a
                                        ' median-filtered clone of the already processed ImageID.
                                        If Height * Width < MIN_PIX_FOR_NOSCALE Then
                                            st = ReadBarcodes(OriginalImageID, ROI, BarcodeDataMatrixReaderScanMode.BestQuality, True, True, ExpectedCount)
                                        Else
                                            Dim xFx As New TorreZoImaging
                                            Dim nClone As Integer = xFx.CreateClonedGdPictureImageI(ImageID)
                                            ' A nonzero clone handle means cloning worked. The
                                            ' clone is released here after the recursive call,
                                            ' which does not dispose the image it is given.
                                            If nClone Then
                                                If xFx.FxMedian(nClone, 1) = TorreZoStatus.OK Then
                                                    st = ReadBarcodes(nClone, ROI, BarcodeDataMatrixReaderScanMode.BestQuality, False, True, ExpectedCount)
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
            st = TorreZoStatus.BarcodeDataMatrixReaderPluginNotLoaded
        End If

_Return:
        ' Single cleanup point for the normal path and the GoTo; it disposes the last image this
        ' call created.
        If bConvert Then Globals.GdPictureBitmapManager.DisposeImage(ImageID)

        Return st
    End Function

    ''' <summary>
    ''' Builds a 24-bit bitmap sized as the area's width and height times m_ScaleFactor, then draws
    ''' the area into it with high-quality bicubic interpolation; a 400 by 300 area at factor 2
    ''' gives 800 by 600. On any failure, nNewImage is disposed if it was created and set to 0. The
    ''' caller therefore gets either a usable image with OK, or 0 with an error status.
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
                ' The graphics context is deleted before the draw status is checked; a failed draw
                ' is handled by the disposal below.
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
    ''' Frees the native scanner when one exists and resets the count and scale factor, so the
    ''' getters fall back to their defaults. InitScanner calls it before each new scanner is
    ''' created.
    ''' </summary>
    Friend Sub ClearScanner()
        If m_Scanner <> Nothing Then BarcodeDMReaderImports.modBarcodeDMReader.GDBARCODEDMREADER_FreeBarScanner(m_Scanner)
        m_Scanner = Nothing
        m_BarcodeCount = 0
        m_ScaleFactor = 1
    End Sub

    ''' <summary>
    ''' When the native reader cannot be enabled, returns False and leaves the current scanner in
    ''' place. Otherwise it replaces the scanner with a new one, discarding earlier results.
    ''' </summary>
    Private Function InitScanner() As Boolean
        Dim bRet As Boolean = False
        If BarcodeDMReaderImports.modBarcodeDMReader.EnableBarcodedmReader(True) Then
            ClearScanner()
            m_Scanner = BarcodeDMReaderImports.modBarcodeDMReader.GDBARCODEDMREADER_NewBarScanner(39238, 434356, 324536)
            bRet = True
        End If
        InitScanner = bRet
    End Function

End Class
