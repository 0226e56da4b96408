' Reads QR codes and barcodes from an image by handing a monochrome DIB to a native scanner, then
' exposes each result's value, corner coordinates, version and confidence through 1-based getters.
' ReadBarcodes may crop and upscale the region of interest, converts it to 1 bpp and scans it. In
' BestQuality mode it may call itself once more with an upscaled or median-filtered image. Every
' ReadBarcodes call first recreates the scanner, so the getters report only the latest scan,
' including a retry's, and the coordinate getters divide by the scale factor used for that scan.
Imports System.Drawing.Imaging
Imports TorsaLio.BarcodeQRReaderImports
Imports TorsaLio.Globals
Imports TorsaLio.WinApiInvokes

Friend NotInheritable Class cBarcodeQRReader

    ''' <summary>
    ''' Native scanner handle created in InitScanner and released in ClearScanner; every getter
    ''' reads its results from it, so they stay valid until the next ReadBarcodes or ClearScanner.
    ''' </summary>
    Private m_Scanner As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Number of results from the last successful scan; the getters accept 1 to m_BarcodeCount and
    ''' return empty or zero outside it.
    ''' </summary>
    Private m_BarcodeCount As Integer = 0
    ''' <summary>
    ''' Upscale factor applied before the last scan: 1 after ClearScanner, 2 or 3 after a scaled
    ''' read; coordinate getters divide by it to map back to the unscaled area.
    ''' </summary>
    Private m_ScaleFactor As Double
    Private MIN_DPI_FOR_NOSCALE As Single = 150.0F
    ''' <summary>
    ''' Pixel-count threshold for BestQuality retries: a smaller area is rescanned upscaled, while a
    ''' larger full image is rescanned after a median filter.
    ''' </summary>
    Private MIN_PIX_FOR_NOSCALE As Integer = 360000

    Friend Function GetBarcodeCount() As Integer
        Return m_BarcodeCount
    End Function

    ''' <summary>
    ''' Converts the 1-based number to the scanner's 0-based index; numbers out of range, including
    ''' any when no scan succeeded, give an empty string.
    ''' </summary>
    Friend Function GetBarcodeValue(BarcodeNo As Integer) As String
        Dim b As IntPtr
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            b = GDBARCODEQRREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return PtrToStr(GDBARCODEQRREADER_GetBarcodeValue(b))
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Native coordinates come from the possibly upscaled image, so they are divided by
    ''' m_ScaleFactor and rounded; for example, native 301 with factor 2 gives 150.5, which CInt
    ''' rounds to 150. The other corner getters follow the same pattern.
    ''' </summary>
    Friend Function GetBarcodeX1(BarcodeNo As Integer) As Integer
        Dim b As IntPtr
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            b = GDBARCODEQRREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return CInt(GDBARCODEQRREADER_GetBarcodeX1(b) / m_ScaleFactor)
        Else
            Return 0
        End If
    End Function

    Friend Function GetBarcodeX2(BarcodeNo As Integer) As Integer
        Dim b As IntPtr
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            b = GDBARCODEQRREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return CInt(GDBARCODEQRREADER_GetBarcodeX2(b) / m_ScaleFactor)
        Else
            Return 0
        End If
    End Function

    Friend Function GetBarcodeX3(BarcodeNo As Integer) As Integer
        Dim b As IntPtr
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            b = GDBARCODEQRREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return CInt(GDBARCODEQRREADER_GetBarcodeX3(b) / m_ScaleFactor)
        Else
            Return 0
        End If
    End Function

    Friend Function GetBarcodeX4(BarcodeNo As Integer) As Integer
        Dim b As IntPtr
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            b = GDBARCODEQRREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return CInt(GDBARCODEQRREADER_GetBarcodeX4(b) / m_ScaleFactor)
        Else
            Return 0
        End If
    End Function

    Friend Function GetBarcodeY1(BarcodeNo As Integer) As Integer
        Dim b As IntPtr
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            b = GDBARCODEQRREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return CInt(GDBARCODEQRREADER_GetBarcodeY1(b) / m_ScaleFactor)
        Else
            Return 0
        End If
    End Function

    Friend Function GetBarcodeY2(BarcodeNo As Integer) As Integer
        Dim b As IntPtr
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            b = GDBARCODEQRREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return CInt(GDBARCODEQRREADER_GetBarcodeY2(b) / m_ScaleFactor)
        Else
            Return 0
        End If
    End Function

    Friend Function GetBarcodeY3(BarcodeNo As Integer) As Integer
        Dim b As IntPtr
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            b = GDBARCODEQRREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return CInt(GDBARCODEQRREADER_GetBarcodeY3(b) / m_ScaleFactor)
        Else
            Return 0
        End If
    End Function

    Friend Function GetBarcodeY4(BarcodeNo As Integer) As Integer
        Dim b As IntPtr
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            b = GDBARCODEQRREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return CInt(GDBARCODEQRREADER_GetBarcodeY4(b) / m_ScaleFactor)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Version and confidence are returned as the scanner reports them, with no scaling.
    ''' </summary>
    Friend Function GetBarcodeVersion(BarcodeNo As Integer) As Integer
        Dim b As IntPtr
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            b = GDBARCODEQRREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return GDBARCODEQRREADER_GetBarcodeVersion(b)
        Else
            Return 0
        End If
    End Function

    Friend Function GetBarcodeConfidence(BarcodeNo As Integer) As Single
        Dim b As IntPtr
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            b = GDBARCODEQRREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return GDBARCODEQRREADER_GetBarcodeConfidence(b)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Lets the Catch around the native scan handle corrupted-state exceptions such as access
    ''' violations, which .NET Framework otherwise does not deliver to managed handlers.
    ''' </summary>
    <Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions()>
    Friend Function ReadBarcodes(ImageID As Integer, ROI As RECT, ScanMode As BarcodeQRReaderScanMode, scaleInput As Boolean, RecursiveCall As Boolean, ExpectedCount As Integer) As TorreZoStatus
        Dim bpp As Integer
        Dim dibHandle As IntPtr
        Dim hRes As Single
        Dim newImageID As Integer
        ' True whenever ImageID holds a copy made in this call, so it can be disposed; the
        ' caller's own image is never disposed.
        Dim originalImageID As Boolean
        Dim H As Integer
        Dim W As Integer
        Dim TempPF As System.Drawing.Imaging.PixelFormat
        Dim imaging As TorreZoImaging
        ' Keeps the caller's image number, because ImageID is replaced by working copies and the
        ' upscaled retries must start again from the source.
        Dim nImage As Integer

        ReadBarcodes = TorreZoStatus.OK

        nImage = ImageID

        ' InitScanner also clears earlier results and resets m_ScaleFactor to 1, which the
        ' unscaled path relies on.
        If InitScanner() Then
            If CheckLicenseQRBarcodeReader() Then

                If TorreZoBitmapManager.IsValidGdPictureImage(ImageID) Then
                    TorreZoBitmapManager.GetBitDepth(ImageID, bpp)
                    TorreZoBitmapManager.GetHorizontalResolution(ImageID, hRes)
                    TorreZoBitmapManager.GetHeight(ImageID, H)
                    TorreZoBitmapManager.GetWidth(ImageID, W)

                    If scaleInput Then
                        ' Low-resolution sources get a larger factor: below 75 dpi the area is
                        ' tripled, otherwise doubled.
                        If hRes < 75 Then
                            m_ScaleFactor = 3
                        Else
                            m_ScaleFactor = 2
                        End If

                        ' A zero right or bottom edge means the full width or height.
                        If ROI.RightRect = 0 Then ROI.RightRect = W
                        If ROI.Bottom = 0 Then ROI.Bottom = H

                        ' AreaFastResize uses RightRect and Bottom as the area's width and height;
                        ' for example, 600 by 400 with factor 2 yields a 1200 by 800 24-bit copy.
                        ReadBarcodes = AreaFastResize(ImageID, newImageID, ROI)

                        If ReadBarcodes = TorreZoStatus.OK Then
                            ImageID = newImageID
                            originalImageID = True
                        End If
                        ' Depth is read again because the resized copy is 24-bit, which sends it
                        ' through the thresholding below.
                        TorreZoBitmapManager.GetBitDepth(ImageID, bpp)
                    Else
                        ' An ROI other than the full image is cropped into a copy in the source
                        ' pixel format.
                        If ROI.Top <> 0 Or ROI.LeftRect <> 0 Or ROI.RightRect <> W Or ROI.Bottom <> H Then
                            TorreZoBitmapManager.GetGdPictureImagePixelFormat(ImageID, TempPF)
                            ReadBarcodes = TorreZoBitmapManager.CloneBitmapAreaI(ROI.LeftRect, ROI.Top, ROI.RightRect, ROI.Bottom, CInt(TempPF), ImageID, newImageID)
                            originalImageID = True
                            ImageID = newImageID
                        End If
                    End If


                    If ReadBarcodes = TorreZoStatus.OK Then
                        ' Non-monochrome input is first normalized to 24-bit RGB; images above 8
                        ' bpp then go through ConvertTo1BppAT, others through a fixed threshold of
                        ' 128.
                        If Not bpp = 1 Then
                            imaging = New TorreZoImaging
                            ReadBarcodes = TorreZoBitmapManager.ConvertPixelFormat(ImageID, System.Drawing.Imaging.PixelFormat.Format24bppRgb, True, newImageID, True, False)

                            If ReadBarcodes = TorreZoStatus.OK Then
                                If bpp > 8 Then
                                    ReadBarcodes = imaging.ConvertTo1BppAT(newImageID)
                                Else
                                    ReadBarcodes = imaging.ConvertTo1Bpp(newImageID, 128)
                                End If

                                ' The previous working copy is disposed before switching, so at
                                ' most one owned copy is live.
                                If originalImageID Then
                                    TorreZoBitmapManager.DisposeImage(ImageID)
                                End If
                                ImageID = newImageID
                                originalImageID = True
                            End If
                        End If

                        If ReadBarcodes = TorreZoStatus.OK Then
                            ' The scanner reads a DIB in global memory, which is freed with
                            ' GlobalFree right after the scan whatever its outcome.
                            ReadBarcodes = TorreZoBitmapManager.DibFromGdPictureImage(ImageID, dibHandle)

                            If ReadBarcodes = TorreZoStatus.OK Then
                                GDBARCODEQRREADER_SetDibSource(m_Scanner, dibHandle)
                                Try
                                    GDBARCODEQRREADER_ScanQR(m_Scanner)
                                Catch ex As Exception
                                    ReadBarcodes = ToGdPictureStatus(ex)
                                End Try

                                If ReadBarcodes = TorreZoStatus.OK Then
                                    ' The count changes only after a successful scan; on failure
                                    ' it stays 0 from InitScanner.
                                    m_BarcodeCount = GDBARCODEQRREADER_GetBarcodeCount(m_Scanner)
                                End If

                                GlobalFree(dibHandle)
                                ' No retry happens inside a retry, or once a positive
                                ' ExpectedCount has been reached; for example, ExpectedCount 2
                                ' with 2 found returns at once.
                                If Not (RecursiveCall Or (ExpectedCount > 0 AndAlso m_BarcodeCount >= ExpectedCount)) Then

                                    If ReadBarcodes = TorreZoStatus.OK And ScanMode = BarcodeQRReaderScanMode.BestQuality Then
                                        ' A cropped area is retried with upscaling only when
                                        ' Bottom times RightRect is under the threshold; larger
                                        ' cropped areas get no retry.
                                        If Not (ROI.Top = 0 And ROI.LeftRect = 0 And ROI.RightRect = W And ROI.Bottom = H) Then
                                            If ROI.Bottom * ROI.RightRect < MIN_PIX_FOR_NOSCALE Then
                                                ' The retry recreates the scanner, so its results
                                                ' replace the first pass even when it finds fewer.
                                                ReadBarcodes = ReadBarcodes(nImage, ROI, BarcodeQRReaderScanMode.BestQuality, True, True, ExpectedCount)
                                            End If
                                        Else
                                            ' For the full image, 600 by 500 (300000 pixels) is
                                            ' retried upscaled from the source, while 800 by 600
                                            ' (480000) gets a median-filtered copy of the current
                                            ' 1 bpp image.
                                            If H * W < MIN_PIX_FOR_NOSCALE Then
                                                ReadBarcodes = ReadBarcodes(nImage, ROI, BarcodeQRReaderScanMode.BestQuality, True, True, ExpectedCount)
                                            Else
                                                Dim MedianImage As Integer
                                                With New TorreZoImaging
                                                    MedianImage = .CreateClonedGdPictureImageI(ImageID)
                                                    ' A nonzero number means the clone was created; it
                                                    ' is released after its rescan, and the rescan's
                                                    ' results remain in the scanner.
                                                    If MedianImage Then
                                                        If .FxMedian(MedianImage, 1) = TorreZoStatus.OK Then ReadBarcodes = ReadBarcodes(MedianImage, ROI, BarcodeQRReaderScanMode.BestQuality, False, True, ExpectedCount)
                                                        .ReleaseGdPictureImage(MedianImage)
                                                    End If
                                                End With
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Else
                    ReadBarcodes = TorreZoStatus.InvalidParameter
                End If
            Else
                ReadBarcodes = TorreZoStatus.InvalidLicense
            End If
        Else
            ReadBarcodes = TorreZoStatus.BarcodeQRCodeReaderPluginNotLoaded
        End If

        ' Frees the last working copy on every path that reaches here, failures included.
        If originalImageID Then
            TorreZoBitmapManager.DisposeImage(ImageID)
        End If
    End Function

    ''' <summary>
    ''' Frees the native scanner if one exists and resets count and scale factor, so the getters
    ''' return empty or zero afterwards.
    ''' </summary>
    Friend Sub ClearScanner()
        If Not m_Scanner = Nothing Then
            GDBARCODEQRREADER_FreeQRScanner(m_Scanner)
        End If
        m_Scanner = IntPtr.Zero
        m_BarcodeCount = 0
        m_ScaleFactor = 1
    End Sub
    ''' <summary>
    ''' Needs EnableBarcodeQRReader to succeed; each call discards the previous scanner and its
    ''' results before creating a new one.
    ''' </summary>
    Private Function InitScanner() As Boolean
        InitScanner = False

        If EnableBarcodeQRReader(True) Then
            ClearScanner()
            m_Scanner = GDBARCODEQRREADER_NewBarScanner(&H9946, &H6A0B4, &H4F3B8)
            InitScanner = True
        End If
    End Function

    ''' <summary>
    ''' Draws the area starting at LeftRect, Top into a new 24-bit bitmap m_ScaleFactor times
    ''' larger, using high-quality bicubic interpolation; on any failure nNewImage is disposed and
    ''' set to 0.
    ''' </summary>
    Private Function AreaFastResize(ByVal nImage As Integer, ByRef nNewImage As Integer, ByVal Area As RECT) As TorreZoStatus
        Dim mGraphics As IntPtr
        Dim hImgAttributes As IntPtr

        AreaFastResize = TorreZoBitmapManager.CreateBitmapFromScan0(CInt(Area.RightRect * m_ScaleFactor), CInt(Area.Bottom * m_ScaleFactor), 0, System.Drawing.Imaging.PixelFormat.Format24bppRgb, hImgAttributes, nNewImage, False)

        If AreaFastResize = TorreZoStatus.OK Then

            AreaFastResize = TorreZoBitmapManager.GetImageGraphicsContext(nNewImage, mGraphics, System.Drawing.Imaging.PixelFormat.Format24bppRgb, False)
            If AreaFastResize = TorreZoStatus.OK Then

                TorreZoBitmapManager.SetInterpolationMode(mGraphics, ImageProcessing.InterpolationModeEnum.InterpolationModeHighQualityBicubic)
                TorreZoBitmapManager.SetSmoothingMode(mGraphics, ImageProcessing.SmoothingModeEnum.SmoothingModeNone)
                TorreZoBitmapManager.SetCompositingQuality(mGraphics, ImageProcessing.CompositingQualityEnum.CompositingQualityHighSpeed)
                TorreZoBitmapManager.SetPixelOffsetMode(mGraphics, 4) ' PixelOffsetModeHalf

                ' The destination is the whole new bitmap; the source rectangle's size is
                ' RightRect by Bottom.
                AreaFastResize = TorreZoBitmapManager.DrawImageRectRectI(mGraphics, nImage, 0, 0, CInt(Area.RightRect * m_ScaleFactor), CInt(Area.Bottom * m_ScaleFactor), Area.LeftRect, Area.Top, Area.RightRect, Area.Bottom, ImageProcessing.GraphicsUnit.UnitPixel, hImgAttributes)
                TorreZoBitmapManager.DeleteGraphics(mGraphics)
            Else
                TorreZoBitmapManager.DisposeImage(nNewImage)
                nNewImage = 0
            End If
        Else
            nNewImage = 0
        End If

        ' A failed draw leaves a created bitmap, which is disposed here so the caller never
        ' receives a partial image.
        If (Not nNewImage = 0) And Not AreaFastResize = TorreZoStatus.OK Then
            TorreZoBitmapManager.DisposeImage(nNewImage)
            nNewImage = 0
        End If

    End Function

End Class
