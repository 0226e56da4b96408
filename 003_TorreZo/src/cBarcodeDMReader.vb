' Reads DataMatrix barcodes from an image through a native scanner handle and exposes the results
' by 1-based index. ReadBarcodes creates a fresh scanner and may crop or enlarge the requested
' region into a temporary image. It converts that image to 1 or 24 bits per pixel, hands a DIB to
' the scanner and stores the number of barcodes found. In best-quality mode, a read that finds
' nothing on a small image or region is repeated once on an enlarged copy, and m_ScaleFactor
' records that enlargement so the coordinate getters can divide it back out. The getters index
' into the last scan, so they belong after ReadBarcodes.
#If Not NOGDIPALL Then
Imports System.Drawing.Imaging

#If Not NOGDIPBDMREADER Then
Friend Class cBarcodeDMReader

    ''' <summary>
    ''' Native scanner handle; InitScanner replaces it on every read and ClearScanner frees it, and
    ''' zero means none is held.
    ''' </summary>
    Private m_Scanner As IntPtr
    ''' <summary>
    ''' Number of barcodes found by the last scan; every getter checks its 1-based index against
    ''' this before asking the scanner.
    ''' </summary>
    Private m_BarcodeCount As Integer
    ''' <summary>
    ''' Factor by which the scanned image was enlarged relative to the source; ClearScanner resets
    ''' it to 1 at the start of each read, and only the recursive retry raises it to 2 or 3.
    ''' </summary>
    Private m_ScaleFactor As Double

    ''' <summary>
    ''' Retry thresholds: a whole image is retried only when it has fewer than 360000 pixels, and a
    ''' region only when its resolution is below 150 dpi.
    ''' </summary>
    Private MIN_DPI_FOR_NOSCALE As Single = 150, MIN_PIX_FOR_NOSCALE As Integer = 600 * 600

    Public Function GetBarcodeCount() As Integer
        GetBarcodeCount = m_BarcodeCount
    End Function

    ''' <summary>
    ''' Converts the 1-based BarcodeNo to the scanner's 0-based index; an out-of-range index,
    ''' including any index when nothing was found, gives an empty string.
    ''' </summary>
    Public Function GetBarcodeValue(ByVal BarcodeNo As Integer) As String
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim BarcodeDecoded As IntPtr
            BarcodeDecoded = GDBARCODEDMREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            GetBarcodeValue = PtrToStr(GDBARCODEDMREADER_GetBarcodeValue(BarcodeDecoded))
        Else
            GetBarcodeValue = ""
        End If
    End Function

    ''' <summary>
    ''' The corner coordinate from the scanned image is divided by m_ScaleFactor to undo the
    ''' enlargement, and the Double result is rounded into the Integer return, so 301 at factor 2
    ''' gives 150.5, which rounds to 150. An out-of-range index leaves the default 0. The other
    ''' corner getters below work the same way.
    ''' </summary>
    Public Function GetBarcodeX1(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim BarcodeDecoded As IntPtr
            BarcodeDecoded = GDBARCODEDMREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            GetBarcodeX1 = GDBARCODEDMREADER_GetBarcodeX1(BarcodeDecoded) / m_ScaleFactor
        End If
    End Function

    Public Function GetBarcodeX2(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim BarcodeDecoded As IntPtr
            BarcodeDecoded = GDBARCODEDMREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            GetBarcodeX2 = GDBARCODEDMREADER_GetBarcodeX2(BarcodeDecoded) / m_ScaleFactor
        End If
    End Function

    Public Function GetBarcodeX3(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim BarcodeDecoded As IntPtr
            BarcodeDecoded = GDBARCODEDMREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            GetBarcodeX3 = GDBARCODEDMREADER_GetBarcodeX3(BarcodeDecoded) / m_ScaleFactor
        End If
    End Function

    Public Function GetBarcodeX4(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim BarcodeDecoded As IntPtr
            BarcodeDecoded = GDBARCODEDMREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            GetBarcodeX4 = GDBARCODEDMREADER_GetBarcodeX4(BarcodeDecoded) / m_ScaleFactor
        End If
    End Function

    Public Function GetBarcodeY1(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim BarcodeDecoded As IntPtr
            BarcodeDecoded = GDBARCODEDMREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            GetBarcodeY1 = GDBARCODEDMREADER_GetBarcodeY1(BarcodeDecoded) / m_ScaleFactor
        End If
    End Function

    Public Function GetBarcodeY2(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim BarcodeDecoded As IntPtr
            BarcodeDecoded = GDBARCODEDMREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            GetBarcodeY2 = GDBARCODEDMREADER_GetBarcodeY2(BarcodeDecoded) / m_ScaleFactor
        End If
    End Function

    Public Function GetBarcodeY3(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim BarcodeDecoded As IntPtr
            BarcodeDecoded = GDBARCODEDMREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            GetBarcodeY3 = GDBARCODEDMREADER_GetBarcodeY3(BarcodeDecoded) / m_ScaleFactor
        End If
    End Function

    Public Function GetBarcodeY4(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim BarcodeDecoded As IntPtr
            BarcodeDecoded = GDBARCODEDMREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            GetBarcodeY4 = GDBARCODEDMREADER_GetBarcodeY4(BarcodeDecoded) / m_ScaleFactor
        End If
    End Function

    ''' <summary>
    ''' Rows and columns are returned without dividing by m_ScaleFactor; an out-of-range index gives
    ''' 0.
    ''' </summary>
    Public Function GetBarcodeRows(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim BarcodeDecoded As IntPtr
            BarcodeDecoded = GDBARCODEDMREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            GetBarcodeRows = GDBARCODEDMREADER_GetBarcodeRows(BarcodeDecoded)
        End If
    End Function

    Public Function GetBarcodeColumns(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim BarcodeDecoded As IntPtr
            BarcodeDecoded = GDBARCODEDMREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            GetBarcodeColumns = GDBARCODEDMREADER_GetBarcodeColumns(BarcodeDecoded)
        End If
    End Function

    ''' <summary>
    ''' Scans ImageID, limited to ROI when ROI is non-zero, and returns a status; the found barcodes
    ''' are then read through the getters. RecursiveCall marks the enlarged retry, which scales the
    ''' region instead of cropping it and never retries again.
    ''' </summary>
    Public Function ReadBarcodes(ByVal ImageID As Integer, ByVal ROI As RECT, ByVal ScanMode As BarcodeDataMatrixReaderScanMode, ByVal RecursiveCall As Boolean) As TorreZoStatus
        Dim nStatus As TorreZoStatus = TorreZoStatus.OK, ImageBitDepth As Integer, clsDdbDibObj As IntPtr,
        HorizontalResolution As Single, VerticalResolution As Single, lTmpImageID As Integer,
        Height As Integer, Width As Integer, DoRelease As Boolean = False, SubImageID As Integer
        DoRelease = False
        ' Keeps the caller's image ID, because ImageID is later replaced by temporary images that
        ' are disposed before the retry needs the original.
        SubImageID = ImageID

        ' Each call starts a new scanner, so results of any earlier read, including those of the
        ' outer call during a retry, are discarded here.
        If Not InitScanner() Then
            Return TorreZoStatus.BarcodeDataMatrixReaderPluginNotLoaded
        End If

        If Not CheckLicenseDataMatrixBarcodeReader() Then
            Return TorreZoStatus.InvalidLicense
        End If

        ' An image ID of 0 skips all work and returns InvalidParameter.
        If ImageID <> 0 Then
            GetBitDepth(ImageID, ImageBitDepth)
            GetHorizontalResolution(ImageID, HorizontalResolution)
            GetHeight(ImageID, Height)
            GetWidth(ImageID, Width)

            If RecursiveCall Then
                ' Low-resolution sources get the larger enlargement: 72 dpi gives a factor of 3,
                ' while 96 or 300 dpi gives 2.
                If HorizontalResolution < 75 Then
                    m_ScaleFactor = 3
                Else
                    m_ScaleFactor = 2
                End If
                ' A zero right or bottom edge is filled with the image size, so an all-zero ROI
                ' becomes the whole image. AreaFastResize uses RightRect and Bottom as the extent,
                ' so 640x480 at factor 2 yields a 1280x960 copy.
                If ROI.RightRect = 0 Then
                    ROI.RightRect = Width
                End If
                If ROI.Bottom = 0 Then
                    ROI.Bottom = Height
                End If
                ' On success the enlarged temporary replaces ImageID and is disposed later; on
                ' failure the non-OK status skips scanning and is returned.
                nStatus = AreaFastResize(ImageID, lTmpImageID, ROI)
                If nStatus = TorreZoStatus.Ok Then
                    ImageID = lTmpImageID
                    DoRelease = True
                End If
                ' Re-read because the enlarged copy is 24 bpp, which skips the conversion below.
                GetBitDepth(ImageID, ImageBitDepth)
            Else
                ' Without recursion, a region is cropped into a temporary image unless it is all
                ' zero or equals the full image; in those cases the source is scanned directly.
                If ROI.Top <> 0 Or ROI.Bottom <> 0 Or ROI.LeftRect <> 0 Or ROI.RightRect <> 0 Then
                    If Not (ROI.Top = 0 And ROI.LeftRect = 0 And ROI.RightRect = Width And
                        ROI.Bottom = Height) Then
                        Dim nPixelFormat As PixelFormat
                        GetImagePixelFormat(ImageID, nPixelFormat)
                        nStatus = CloneBitmapAreaI(ROI.LeftRect, ROI.Top, ROI.RightRect, ROI.Bottom, nPixelFormat, ImageID,
                            lTmpImageID)
                        DoRelease = True
                        ImageID = lTmpImageID
                    End If
                End If
            End If

            If nStatus = TorreZoStatus.Ok Then
                ' The scanner is fed only 1 or 24 bpp images; any other depth is converted into a
                ' new temporary, and the previous temporary, if any, is disposed before its ID is
                ' overwritten.
                If ImageBitDepth <> 1 And ImageBitDepth <> 24 Then
                    nStatus = ConvertPixelFormat(ImageID, PixelFormat.Format24bppRgb, True, lTmpImageID, True)
                    If DoRelease Then
                        DisposeImage(ImageID)
                    End If
                    ImageID = lTmpImageID
                    DoRelease = True
                End If
                If nStatus = TorreZoStatus.Ok Then
                    ' The temporary image is disposed right after the DIB is made from it, while
                    ' the DIB itself stays until GlobalFree after the scan.
                    nStatus = DibFromTorreZoImage(ImageID, clsDdbDibObj)
                    If DoRelease Then
                        DisposeImage(ImageID)
                    End If

                    If nStatus = TorreZoStatus.Ok Then
                        GDBARCODEDMREADER_SetDibSource(m_Scanner, clsDdbDibObj)
                        Try
                            ' An exception during the scan becomes
                            ' BarcodeDataMatrixReaderUnknownError, and the message box appears
                            ' only when DEBUG is set.
                            GDBARCODEDMREADER_ScanBar(m_Scanner)
                            m_BarcodeCount = GDBARCODEDMREADER_GetBarcodeCount(m_Scanner)
                        Catch ex As Exception
                            If DEBUG Then
                                MsgBox("DataMatrix Barcode Reader exception: " & ex.Message)
                            End If
                            nStatus = TorreZoStatus.BarcodeDataMatrixReaderUnknownError
                        End Try
                        ' Runs after the scan whether it succeeded or threw.
                        GlobalFree(clsDdbDibObj)

                        ' A best-quality read that found nothing is retried once on an enlarged
                        ' copy of the original image. RecursiveCall stops further retries, and the
                        ' retry's status and results replace this call's.
                        If m_BarcodeCount = 0 And ScanMode = BarcodeDataMatrixReaderScanMode.BestQuality And Not RecursiveCall Then
                            If ROI.Top <> 0 Or ROI.Bottom <> 0 Or ROI.LeftRect <> 0 Or ROI.RightRect <> 0 Then
                                ' For a region, the retry needs ROI.RightRect * ROI.Bottom under a
                                ' quarter of the pixel count, and under 150 dpi. For an 800x600
                                ' image a quarter is 120000.
                                If (ROI.RightRect * ROI.Bottom) < ((Height * Width) / 4) And HorizontalResolution < MIN_DPI_FOR_NOSCALE Then
                                    nStatus = ReadBarcodes(SubImageID, ROI, BarcodeDataMatrixReaderScanMode.BestQuality, True)
                                End If
                            Else
                                ' Only small whole images are retried: 640x480 is 307200 pixels
                                ' and is retried, while 800x600 is 480000 and is not.
                                If (Height * Width) < MIN_PIX_FOR_NOSCALE Then
                                    nStatus = ReadBarcodes(SubImageID, ROI, BarcodeDataMatrixReaderScanMode.BestQuality, True)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Else
            nStatus = TorreZoStatus.InvalidParameter
        End If

        Return nStatus
    End Function

    ''' <summary>
    ''' Frees the native scanner if one is held and resets the count and scale factor, so the
    ''' getters see no barcodes until the next scan.
    ''' </summary>
    Public Sub ClearScanner()
        If Not m_Scanner = CType(Nothing, IntPtr) Then
            GDBARCODEDMREADER_FreeBarScanner(m_Scanner)
        End If
        m_Scanner = 0
        m_BarcodeCount = 0
        m_ScaleFactor = 1
    End Sub

    ''' <summary>
    ''' Returns False and leaves the current scanner alone when the reader cannot be enabled;
    ''' otherwise it frees any old scanner and creates a new one.
    ''' </summary>
    Private Function InitScanner() As Boolean
        InitScanner = False
        If EnableBarcodedmReader() Then
            ClearScanner()
            m_Scanner = GDBARCODEDMREADER_NewBarScanner(39238, 434356, 324536)
            InitScanner = True
        End If
    End Function

    ''' <summary>
    ''' Copies Area into a new 24 bpp image m_ScaleFactor times larger, drawing from origin
    ''' (LeftRect, Top) with RightRect and Bottom as width and height, using bicubic interpolation.
    ''' On any failure nNewImage is disposed and set to 0, so the caller gets either OK with a valid
    ''' image or a non-OK status with 0.
    ''' </summary>
    Private Function AreaFastResize(ByVal nImage As Integer, ByRef nNewImage As Integer, ByVal Area As RECT) As TorreZoStatus
        Dim nStatus As TorreZoStatus, lNewImageGraphics As IntPtr
        nStatus = CreateBitmapFromScan0(Area.RightRect * m_ScaleFactor, Area.Bottom * m_ScaleFactor, 0, PixelFormat.Format24bppRgb, 0,
                                        nNewImage, False, False)
        If nStatus = TorreZoStatus.OK Then
            nStatus = GetImageGraphicsContext(nNewImage, lNewImageGraphics,
                                              PixelFormat.Format24bppRgb,
                                              False)
            If nStatus = TorreZoStatus.OK Then
                SetInterpolationMode(lNewImageGraphics, InterpolationMode.InterpolationModeHighQualityBicubic)
                SetSmoothingMode(lNewImageGraphics, SmoothingMode.SmoothingModeNone)
                SetCompositingQuality(lNewImageGraphics, CompositingQuality.CompositingQualityHighSpeed)
                SetPixelOffsetMode(lNewImageGraphics, PixelOffsetMode.PixelOffsetModeHalf)
                nStatus = DrawImageRectRectI(lNewImageGraphics, nImage, 0, 0, Area.RightRect * m_ScaleFactor,
                                             Area.Bottom * m_ScaleFactor, Area.LeftRect, Area.Top, Area.RightRect, Area.Bottom,
                                             Unit.UnitPixel, IntPtr.Zero)
                ' The graphics context is deleted whether or not the draw succeeded.
                DeleteGraphics(lNewImageGraphics)
            Else
                DisposeImage(nNewImage)
                nNewImage = 0
            End If
        Else
            nNewImage = 0
        End If
        ' Reached with both a new image and a non-OK status only when the draw itself failed.
        If Not nNewImage = 0 And Not nStatus = TorreZoStatus.OK Then
            DisposeImage(nNewImage)
            nNewImage = 0
        End If
        Return nStatus
    End Function

    ''' <summary>
    ''' m_ScaleFactor is not set here; it becomes 1 when ReadBarcodes calls ClearScanner.
    ''' </summary>
    Public Sub New()
        m_Scanner = 0
        m_BarcodeCount = 0
    End Sub

End Class
#End If
#End If
