' Wraps a native 1D barcode scanner handle. ReadBarcodes prepares an image, hands it to the
' scanner as a DIB and stores how many barcodes were found, and the getters then query results by
' 1-based number. Preparation crops to a region of interest, or on a retry enlarges it with
' AreaFastResize, and converts any depth other than 1 or 24 bits to 24-bit RGB. m_ScaleFactor
' records the enlargement so the getters can divide coordinates back. Each ReadBarcodes discards
' the previous scanner and its results through InitScanner and ClearScanner, so results must be
' read before the next scan.
Option Strict Off
Option Explicit On

Imports System.Drawing.Imaging


Friend Class cBarcode1DReader

    ''' <summary>
    ''' Native scanner handle, IntPtr.Zero when none is held; it is replaced on each scan and freed
    ''' by ClearScanner.
    ''' </summary>
    Private m_Scanner As IntPtr

    Private m_BarcodeCount As Integer
    ''' <summary>
    ''' Enlargement used for the last scan: 1 after ClearScanner, and 2 or 3 on a retry.
    ''' </summary>
    Private m_ScaleFactor As Double

    Public Function GetBarcodeCount() As Integer
        GetBarcodeCount = m_BarcodeCount
    End Function

    ''' <summary>
    ''' Barcode numbers are 1-based and mapped to the native 0-based index. A number outside 1 to
    ''' GetBarcodeCount returns None here, and an empty string, 0 or False in the other getters,
    ''' without touching the scanner.
    ''' </summary>
    Public Function GetBarcodeType(ByVal BarcodeNo As Integer) As Barcode1DReaderType
        Dim pBarcode As IntPtr
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            pBarcode = GDBARCODE1DREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            GetBarcodeType = GDBARCODE1DREADER_GetBarcodeType(pBarcode)
        Else
            GetBarcodeType = Barcode1DReaderType.Barcode1DReaderNone
        End If
    End Function

    Public Function GetBarcodeValue(ByVal BarcodeNo As Integer) As String
        Dim pBarcode As IntPtr
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            pBarcode = GDBARCODE1DREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            GetBarcodeValue = PtrToStr(GDBARCODE1DREADER_GetBarcodeValue(pBarcode))
        Else
            GetBarcodeValue = ""
        End If
    End Function

    Public Function GetBarcodeX1(ByVal BarcodeNo As Integer) As Integer
        Dim pBarcode As IntPtr
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            pBarcode = GDBARCODE1DREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            ' Coordinates are divided by m_ScaleFactor and rounded; for example, 801 at factor 2
            ' gives CInt(400.5) = 400, because CInt rounds halves to even.
            GetBarcodeX1 = CInt(GDBARCODE1DREADER_GetBarcodeX1(pBarcode) / m_ScaleFactor)
        Else
            GetBarcodeX1 = 0
        End If
    End Function

    Public Function GetBarcodeX2(ByVal BarcodeNo As Integer) As Integer
        Dim pBarcode As IntPtr
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            pBarcode = GDBARCODE1DREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            GetBarcodeX2 = CInt(GDBARCODE1DREADER_GetBarcodeX2(pBarcode) / m_ScaleFactor)
        Else
            GetBarcodeX2 = 0
        End If
    End Function

    Public Function GetBarcodeX3(ByVal BarcodeNo As Integer) As Integer
        Dim pBarcode As IntPtr
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            pBarcode = GDBARCODE1DREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            GetBarcodeX3 = CInt(GDBARCODE1DREADER_GetBarcodeX3(pBarcode) / m_ScaleFactor)
        Else
            GetBarcodeX3 = 0
        End If
    End Function

    Public Function GetBarcodeX4(ByVal BarcodeNo As Integer) As Integer
        Dim pBarcode As IntPtr
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            pBarcode = GDBARCODE1DREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            GetBarcodeX4 = CInt(GDBARCODE1DREADER_GetBarcodeX4(pBarcode) / m_ScaleFactor)
        Else
            GetBarcodeX4 = 0
        End If
    End Function

    Public Function GetBarcodeY1(ByVal BarcodeNo As Integer) As Integer
        Dim pBarcode As IntPtr
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            pBarcode = GDBARCODE1DREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            GetBarcodeY1 = CInt(GDBARCODE1DREADER_GetBarcodeY1(pBarcode) / m_ScaleFactor)
        Else
            GetBarcodeY1 = 0
        End If
    End Function

    Public Function GetBarcodeY2(ByVal BarcodeNo As Integer) As Integer
        Dim pBarcode As IntPtr
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            pBarcode = GDBARCODE1DREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            GetBarcodeY2 = CInt(GDBARCODE1DREADER_GetBarcodeY2(pBarcode) / m_ScaleFactor)
        Else
            GetBarcodeY2 = 0
        End If
    End Function

    Public Function GetBarcodeY3(ByVal BarcodeNo As Integer) As Integer
        Dim pBarcode As IntPtr
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            pBarcode = GDBARCODE1DREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            GetBarcodeY3 = CInt(GDBARCODE1DREADER_GetBarcodeY3(pBarcode) / m_ScaleFactor)
        Else
            GetBarcodeY3 = 0
        End If
    End Function

    Public Function GetBarcodeY4(ByVal BarcodeNo As Integer) As Integer
        Dim pBarcode As IntPtr
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            pBarcode = GDBARCODE1DREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            GetBarcodeY4 = CInt(GDBARCODE1DREADER_GetBarcodeY4(pBarcode) / m_ScaleFactor)
        Else
            GetBarcodeY4 = 0
        End If
    End Function

    Public Function GetBarcodeSkewAngle(ByVal BarcodeNo As Integer) As Double
        Dim pBarcode As IntPtr
        GetBarcodeSkewAngle = 0
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            pBarcode = GDBARCODE1DREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            ' The result is 360 minus the native value, so 10 becomes 350, and a native 0 would
            ' give 360, which is folded back to 0.
            GetBarcodeSkewAngle = 360 - GDBARCODE1DREADER_GetSkewAngle(pBarcode)
            If GetBarcodeSkewAngle = 360 Then GetBarcodeSkewAngle = 0
        End If
    End Function

    Public Function HasCheckSum(ByVal BarcodeNo As Integer) As Boolean
        Dim pBarcode As IntPtr
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            pBarcode = GDBARCODE1DREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            ' Only a native 1 means a checksum is present.
            HasCheckSum = (GDBARCODE1DREADER_HasCheckSum(pBarcode) = 1)
        Else
            HasCheckSum = False
        End If
    End Function

    ''' <summary>
    ''' Checks fail in this order: plugin not enabled, then license, then zero ImageID. ROI is
    ''' passed by value, so the edits below stay local. RecursiveCall True marks the enlarged retry,
    ''' which never retries again.
    ''' </summary>
    Public Function ReadBarcodes(ByVal ImageID As Integer, ByVal ROI As RECT, ByVal ScanMode As Barcode1DReaderScanMode, ByVal RecursiveCall As Boolean) As TorreZoStatus

        Dim ImageDepth As Integer
        Dim dibhandle As IntPtr
        Dim nX_DPI As Single
        Dim NewImageID, OriginalImageID, ImageHeight, ImageWidth As Integer
        Dim lStatus As TorreZoStatus
        Dim IsNewImage As Boolean
        Dim OriginalFormat As System.Drawing.Imaging.PixelFormat

        lStatus = TorreZoStatus.OK

        IsNewImage = False
        OriginalImageID = ImageID

        If InitScanner(ScanMode) = True Then

            If CheckLicense1DBarcodeReader = True Then

                If ImageID <> 0 Then

                    GetBitDepth(ImageID, ImageDepth)
                    GetHorizontalResolution(ImageID, nX_DPI)
                    GetHeight(ImageID, ImageHeight)
                    GetWidth(ImageID, ImageWidth)

                    If RecursiveCall = True Then

                        ' Lower resolution gets more enlargement: 3 times below 75 DPI and 2 times
                        ' otherwise. InitScanner has already reset the factor to 1.
                        If nX_DPI < 75 Then
                            m_ScaleFactor = 3
                        Else
                            m_ScaleFactor = 2
                        End If

                        ' Zero right or bottom edges mean the full width or height, so an all-zero
                        ' ROI enlarges the whole image.
                        If ROI.RightRect = 0 Then
                            ROI.RightRect = ImageWidth
                        End If
                        If ROI.Bottom = 0 Then
                            ROI.Bottom = ImageHeight
                        End If

                        ' If the resize fails, lStatus carries the error and the scan is skipped.
                        ' On success the depth is re-read from the new 24-bit image, so no
                        ' conversion follows.
                        lStatus = AreaFastResize(ImageID, NewImageID, ROI)
                        If lStatus = TorreZoStatus.OK Then
                            ImageID = NewImageID
                            IsNewImage = True

                        End If
                        GetBitDepth(ImageID, ImageDepth)

                    Else
                        ' An all-zero ROI, or one covering the full image, scans the caller's
                        ' image directly; otherwise the area is cloned in its original pixel
                        ' format.
                        If (ROI.Top <> 0) Or (ROI.Bottom <> 0) Or (ROI.LeftRect <> 0) Or (ROI.RightRect <> 0) Then
                            If ((ROI.Top = 0) And (ROI.LeftRect = 0) And (ROI.RightRect = ImageWidth) And (ROI.Bottom = ImageHeight)) = False Then
                                GetImagePixelFormat(ImageID, OriginalFormat)
                                lStatus = CloneBitmapAreaI(ROI.LeftRect, ROI.Top, ROI.RightRect, ROI.Bottom, OriginalFormat, ImageID, NewImageID)
                                IsNewImage = True
                                ImageID = NewImageID
                            End If
                        End If
                    End If

                    If lStatus = TorreZoStatus.OK Then
                        ' An intermediate image is disposed once it is replaced, but the caller's
                        ' image never is, since IsNewImage is False for it.
                        If ImageDepth <> 1 And ImageDepth <> 24 Then
                            lStatus = ConvertPixelFormat(ImageID, PixelFormat.Format24bppRgb, True, NewImageID, True)
                            If IsNewImage = True Then
                                DisposeImage(ImageID)
                            End If
                            ImageID = NewImageID
                            IsNewImage = True
                        End If
                        If lStatus = TorreZoStatus.OK Then
                            ' The image is disposed as soon as the DIB exists; the scanner is
                            ' given only the DIB.
                            lStatus = DibFromTorreZoImage(ImageID, dibhandle)
                            If IsNewImage = True Then
                                DisposeImage(ImageID)
                            End If
                            If lStatus = TorreZoStatus.OK Then
                                GDBARCODE1DREADER_SetDibSource(m_Scanner, dibhandle)
                                Try
                                    ' A native exception becomes Barcode1DReaderUnknownError and
                                    ' leaves m_BarcodeCount at the 0 set by ClearScanner.
                                    GDBARCODE1DREADER_ScanBar(m_Scanner)
                                    m_BarcodeCount = GDBARCODE1DREADER_GetBarcodeCount(m_Scanner)
                                Catch Ex As Exception
                                    If DEBUG Then
                                        MsgBox("1D Barcode Reader exception: " & Ex.Message)
                                    End If
                                    lStatus = TorreZoStatus.Barcode1DReaderUnknownError
                                End Try

                                ' The DIB is freed whether or not the scan succeeded.
                                GlobalFree(dibhandle)
                                ' With no barcodes in BestQuality mode, one enlarged retry on the
                                ' original image follows. With a ROI, the area must be under a
                                ' quarter of the image and the resolution below
                                ' MIN_DPI_FOR_NOSCALE; right 800 and bottom 600 in a 2000 by 1000
                                ' image give 480000, below 500000. Without a ROI, the image must
                                ' have fewer than MIN_PIX_FOR_NOSCALE pixels, as 600 by 500 does.
                                ' The retry's status replaces this one.
                                If m_BarcodeCount = 0 And ScanMode = Barcode1DReaderScanMode.BestQuality And RecursiveCall = False Then
                                    If ((ROI.Top <> 0) Or (ROI.Bottom <> 0) Or (ROI.LeftRect <> 0) Or (ROI.RightRect <> 0)) = True Then
                                        If (ROI.Bottom * ROI.RightRect < (ImageHeight * ImageWidth) / 4) And nX_DPI < MIN_DPI_FOR_NOSCALE Then
                                            lStatus = ReadBarcodes(OriginalImageID, ROI, Barcode1DReaderScanMode.BestQuality, True)
                                        End If
                                    Else
                                        If (ImageHeight * ImageWidth) < MIN_PIX_FOR_NOSCALE Then
                                            lStatus = ReadBarcodes(OriginalImageID, ROI, Barcode1DReaderScanMode.BestQuality, True)
                                        End If
                                    End If
                                End If

                            End If
                        End If
                    End If

                Else
                    lStatus = TorreZoStatus.InvalidParameter
                End If
            Else
                lStatus = TorreZoStatus.InvalidLicense
            End If
        Else
            lStatus = TorreZoStatus.Barcode1DReaderPluginNotLoaded
        End If

        Return lStatus

    End Function

    ''' <summary>
    ''' Frees the native scanner if one is held and resets the count and scale factor; InitScanner
    ''' calls it before every scan, and calling it after use releases the scanner.
    ''' </summary>
    Public Sub ClearScanner()
        If m_Scanner <> IntPtr.Zero Then
            GDBARCODE1DREADER_FreeBarScanner(m_Scanner)
        End If
        m_Scanner = IntPtr.Zero
        m_BarcodeCount = 0
        m_ScaleFactor = 1
    End Sub


    ''' <summary>
    ''' Returns False when EnableBarcode1dReader fails, which ReadBarcodes reports as plugin not
    ''' loaded. Otherwise it replaces any existing scanner with a new one set to the requested scan
    ''' mode.
    ''' </summary>
    Private Function InitScanner(ByVal ScanMode As Barcode1DReaderScanMode) As Boolean
        Dim lResult As Boolean
        lResult = False
        If EnableBarcode1dReader() = True Then
            ClearScanner()
            m_Scanner = GDBARCODE1DREADER_NewBarScanner(39238, 434356, 324535) 'LOCK HERE
            GDBARCODE1DREADER_SetPerformance(m_Scanner, ScanMode)
            lResult = True
        End If
        Return lResult
    End Function

    ''' <summary>
    ''' Draws the area starting at (LeftRect, Top) into a new 24-bit image of RightRect by Bottom
    ''' times m_ScaleFactor, using bicubic interpolation; 400 by 300 at factor 2 gives 800 by 600.
    ''' nNewImage holds an image only when OK is returned, and every failure disposes it and sets it
    ''' to 0.
    ''' </summary>
    Private Function AreaFastResize(ByVal nImage As Integer, ByRef nNewImage As Integer, ByVal Area As RECT) As TorreZoStatus
        Dim nGraphics As IntPtr
        Dim lStatus As TorreZoStatus
        Dim nContent As IntPtr
        lStatus = CreateBitmapFromScan0(CInt(Area.RightRect * m_ScaleFactor), CInt(Area.Bottom * m_ScaleFactor), 0, PixelFormat.Format24bppRgb, nContent, nNewImage, False, False)
        If lStatus = TorreZoStatus.OK Then
            lStatus = GetImageGraphicsContext(nNewImage, nGraphics, PixelFormat.Format24bppRgb, False)
            If lStatus = TorreZoStatus.OK Then
                SetInterpolationMode(nGraphics, InterpolationMode.InterpolationModeHighQualityBicubic)
                SetSmoothingMode(nGraphics, SmoothingMode.SmoothingModeNone)
                SetCompositingQuality(nGraphics, CompositingQuality.CompositingQualityHighSpeed)
                SetPixelOffsetMode(nGraphics, PixelOffsetMode.PixelOffsetModeHalf)
                lStatus = DrawImageRectRectI(nGraphics, nImage, 0, 0, CInt(Area.RightRect * m_ScaleFactor), CInt(Area.Bottom * m_ScaleFactor), Area.LeftRect, Area.Top, Area.RightRect, Area.Bottom, GpUnit.UnitPixel, nContent)
                DeleteGraphics(nGraphics)
            Else
                DisposeImage(nNewImage)
                nNewImage = 0
            End If
        Else
            nNewImage = 0
        End If
        If nNewImage <> 0 And lStatus <> TorreZoStatus.OK Then
            DisposeImage(nNewImage)
            nNewImage = 0
        End If
        Return lStatus
    End Function


    ''' <summary>
    ''' Retry thresholds for ReadBarcodes: the DPI below which a small ROI is enlarged, and the
    ''' pixel count below which a whole image is.
    ''' </summary>
    Private MIN_DPI_FOR_NOSCALE As Single = 150
    Private MIN_PIX_FOR_NOSCALE As Integer = 360000

    ''' <summary>
    ''' No scanner exists until ReadBarcodes runs, so the count is 0 and every getter returns its
    ''' neutral value.
    ''' </summary>
    Sub New()
        m_Scanner = IntPtr.Zero
        m_BarcodeCount = 0
    End Sub

End Class
