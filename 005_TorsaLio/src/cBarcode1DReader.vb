' Reads 1D barcodes from an image held by the bitmap manager through a native scanner, then serves
' each result's type, value, corner points, skew and checksum flag by 1-based index. ReadBarcodes
' builds a fresh scanner with InitScanner, may crop or upscale the region of interest, converts
' the working image to 1 bpp, hands its pixel buffer to the scanner and stores the result count.
' The getters read that count, the scanner handle and the scale factor, so their answers reflect
' only the most recent ReadBarcodes call. In best-quality mode a weak first pass triggers one
' retry on the original image, with scaling chosen by pixel count.
Imports TorsaLio.Barcode1DReaderImports.modBarcode1DReader

Friend NotInheritable Class cBarcode1DReader
    ''' <summary>
    ''' Native scanner handle, zero when none exists; replaced on every ReadBarcodes call, so
    ''' earlier results are lost.
    ''' </summary>
    Private m_Scanner As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Number of results from the last scan that finished without error; every getter rejects
    ''' indexes outside 1..m_BarcodeCount.
    ''' </summary>
    Private m_BarcodeCount As Integer = 0
    ''' <summary>
    ''' Factor by which the scanned image was enlarged; getters divide native coordinates by it to
    ''' map them back to the scanned region. ClearScanner resets it to 1.
    ''' </summary>
    Private m_ScaleFactor As Double
    ''' <summary>
    ''' Pixel-area threshold for the retry pass: a smaller region is upscaled on retry, a larger one
    ''' is rescanned at its own size.
    ''' </summary>
    Private MIN_PIX_FOR_NOSCALE As Integer = 360000

    '//Public Interface

    Friend Function GetBarcodeCount() As Integer
        Return m_BarcodeCount
    End Function

    ''' <summary>
    ''' Returns Barcode1DReaderNone for an out-of-range index; the scan loop in ReadBarcodes also
    ''' uses a None result to mark a corrupted entry.
    ''' </summary>
    Friend Function GetBarcodeType(ByVal BarcodeNo As Integer) As Barcode1DReaderType

        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            ' Callers number results from 1 while the native list starts at 0, hence the minus
            ' one.
            Dim pBarcode As IntPtr = GDBARCODE1DREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return CType(GDBARCODE1DREADER_GetBarcodeType(pBarcode), Barcode1DReaderType)
        End If
        Return Barcode1DReaderType.Barcode1DReaderNone
    End Function

    Friend Function GetBarcodeValue(ByVal BarcodeNo As Integer) As String
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then

            Dim pBarcode As IntPtr = GDBARCODE1DREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            ' The native value comes back as a pointer and is converted to a managed string;
            ' out-of-range indexes return an empty string.
            Return modHelper.PtrToStr(GDBARCODE1DREADER_GetBarcodeValue(pBarcode))
        End If

        Return ""
    End Function


    Friend Function GetBarcodeX1(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then

            Dim pBarcode As IntPtr = GDBARCODE1DREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            ' Maps the point back to pre-scaling pixels, e.g. with factor 2 a native 300 gives
            ' 150; CInt rounds half to even, so 301 gives 150 too.
            Return CInt(GDBARCODE1DREADER_GetBarcodeX1(pBarcode) / m_ScaleFactor)
        End If

        Return 0
    End Function

    Friend Function GetBarcodeX2(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then

            Dim pBarcode As IntPtr = GDBARCODE1DREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return CInt(GDBARCODE1DREADER_GetBarcodeX2(pBarcode) / m_ScaleFactor)
        End If

        Return 0
    End Function

    Friend Function GetBarcodeX3(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then

            Dim pBarcode As IntPtr = GDBARCODE1DREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return CInt(GDBARCODE1DREADER_GetBarcodeX3(pBarcode) / m_ScaleFactor)
        End If

        Return 0
    End Function

    Friend Function GetBarcodeX4(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim pBarcode As IntPtr = GDBARCODE1DREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return CInt(GDBARCODE1DREADER_GetBarcodeX4(pBarcode) / m_ScaleFactor)
        End If
        Return 0
    End Function

    Friend Function GetBarcodeY1(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim pBarcode As IntPtr = GDBARCODE1DREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return CInt(GDBARCODE1DREADER_GetBarcodeY1(pBarcode) / m_ScaleFactor)
        End If
        Return 0
    End Function

    Friend Function GetBarcodeY2(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim pBarcode As IntPtr = GDBARCODE1DREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return CInt(GDBARCODE1DREADER_GetBarcodeY2(pBarcode) / m_ScaleFactor)
        End If
        Return 0
    End Function

    Friend Function GetBarcodeY3(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim pBarcode As IntPtr = GDBARCODE1DREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return CInt(GDBARCODE1DREADER_GetBarcodeY3(pBarcode) / m_ScaleFactor)
        End If
        Return 0
    End Function

    Friend Function GetBarcodeY4(ByVal BarcodeNo As Integer) As Integer
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim pBarcode As IntPtr = GDBARCODE1DREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            Return CInt(GDBARCODE1DREADER_GetBarcodeY4(pBarcode) / m_ScaleFactor)
        End If
        Return 0
    End Function

    Friend Function GetBarcodeSkewAngle(ByVal BarcodeNo As Integer) As Double
        Dim skewAngle As Double = 0
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then
            Dim pBarcode As IntPtr = GDBARCODE1DREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            ' Reverses the native angle's direction, e.g. a raw 30 becomes 330; a raw 0 would give
            ' 360, which the next line folds back to 0 so the range stays 0 to under 360.
            skewAngle = 360 - GDBARCODE1DREADER_GetSkewAngle(pBarcode)  'Corrects an inversion.
            If skewAngle = 360 Then skewAngle = 0
        End If
        Return skewAngle
    End Function


    Friend Function HasCheckSum(ByVal BarcodeNo As Integer) As Boolean
        If BarcodeNo <= m_BarcodeCount And BarcodeNo >= 1 Then

            Dim pBarcode As IntPtr = GDBARCODE1DREADER_GetBarcode(m_Scanner, BarcodeNo - 1)
            ' Only a native value of exactly 1 counts as having a checksum.
            Return GDBARCODE1DREADER_HasCheckSum(pBarcode) = 1
        End If

        Return False
    End Function

    ''' <summary>
    ''' The attribute lets corrupted-state exceptions thrown inside the native scan reach the Catch
    ''' below instead of ending the process.
    ''' </summary>
    <System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions()> Friend Function ReadBarcodes(
        ByVal ImageID As Integer,
        ByVal ROI As RECT,
        ByVal ScanMode As Barcode1DReaderScanMode,
        ByVal RecursiveCall As Boolean,
        ByVal type As Barcode1DReaderType,
        ByVal returnCorrupted As Boolean,
        ByVal scaleInput As Boolean,
        ByVal traceMode As Integer,
        ByVal expectedBarcode As Integer
    ) As GdPictureStatus
        ' Status travels through every stage; each later step runs only while it is still OK, and
        ' the Else branches at the end report which precondition failed.
        Dim status As GdPictureStatus = GdPictureStatus.OK

        Dim bpp As Integer, hres As Single, resizedImage As Integer, h As Integer, w As Integer, pxf As System.Drawing.Imaging.PixelFormat
        Dim img As Integer = 0
        Dim needDispose As Boolean = False
        ' Kept because ImageID is later swapped for derived images; the retry pass must start
        ' again from the caller's image.
        Dim originalImageId As Integer = ImageID

        If InitScanner(ScanMode, returnCorrupted) Then
            If CheckLicense1DBarcodeReader() Then
                If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then

                    Globals.GdPictureBitmapManager.GetBitDepth(ImageID, bpp)

                    Globals.GdPictureBitmapManager.GetHorizontalResolution(ImageID, hres)
                    Globals.GdPictureBitmapManager.GetHeight(ImageID, h)
                    Globals.GdPictureBitmapManager.GetWidth(ImageID, w)

                    ' A zero right edge or bottom means the ROI reaches the image's full width or
                    ' height.
                    If ROI.RightRect = 0 Then ROI.RightRect = w
                    If ROI.Bottom = 0 Then ROI.Bottom = h

                    If scaleInput Then
                        ' Low-resolution input gets more enlargement: e.g. 72 dpi gives factor 3,
                        ' 300 dpi gives factor 2.
                        If hres < 75 Then
                            m_ScaleFactor = 3
                        Else
                            m_ScaleFactor = 2
                        End If

                        status = AreaFastResize(ImageID, resizedImage, ROI)

                        If status = GdPictureStatus.OK Then

                            ImageID = resizedImage
                            needDispose = True

                        End If

                        ' The resized copy is always 24 bpp, so the depth is read again to steer
                        ' the bitonal conversion below.
                        Globals.GdPictureBitmapManager.GetBitDepth(ImageID, bpp)

                    ElseIf Not (ROI.Top = 0 And ROI.LeftRect = 0 And ROI.RightRect = w And ROI.Bottom = h) Then

                        status = Globals.GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID, pxf)
                        If status = GdPictureStatus.OK Then

                            status = Globals.GdPictureBitmapManager.CloneBitmapAreaI(ROI.LeftRect, ROI.Top, ROI.RightRect, ROI.Bottom, CInt(pxf), ImageID, resizedImage)


                            needDispose = True
                            ImageID = resizedImage

                        End If
                    End If

                    If status = GdPictureStatus.OK Then
                        ' A 1 bpp image is scanned as is; anything else is first made 24 bpp, then
                        ' thresholded to 1 bpp.
                        If bpp <> 1 Then

                            Dim imaging As New GdPictureImaging
                            status = Globals.GdPictureBitmapManager.ConvertPixelFormat(ImageID, (System.Drawing.Imaging.PixelFormat.Format24bppRgb), True, img, True, False) 'S08770
                            If status = GdPictureStatus.OK Then


                                ' Deeper images use the AT conversion; 8 bpp and below use a fixed
                                ' threshold of 128.
                                If bpp > 8 Then
                                    status = imaging.ConvertTo1BppAT(img)
                                Else
                                    status = imaging.ConvertTo1Bpp(img, 128)
                                End If

                                If needDispose Then  'The image is created during the bitonal conversion so we dont need to make the difference between the 2 processes if we want to destroy the image in any case when we exit the function
                                    Call Globals.GdPictureBitmapManager.DisposeImage(ImageID)
                                End If

                                ' The converted copy replaces the working image and must itself be
                                ' disposed at the end.
                                ImageID = img
                                needDispose = True
                            End If

                        End If

                        If status = GdPictureStatus.OK Then
                            ' This following code is an exact duplicate of what happened in the 1D API or the Com API in GdPicture 6
                            Dim pScan0 As IntPtr
                            Globals.GdPictureBitmapManager.GetScan0(ImageID, pScan0, True)
                            Dim stride As Integer
                            Globals.GdPictureBitmapManager.GetImageStride(ImageID, stride)
                            Globals.GdPictureBitmapManager.GetHorizontalResolution(ImageID, hres)
                            Dim vres As Single
                            Globals.GdPictureBitmapManager.GetVerticalResolution(ImageID, vres)
                            Dim scanHeight As Integer
                            Globals.GdPictureBitmapManager.GetHeight(ImageID, scanHeight)
                            Dim scanWidth As Integer
                            Globals.GdPictureBitmapManager.GetWidth(ImageID, scanWidth)

                            If status = GdPictureStatus.OK Then
                                ' The buffer is described as 1 bpp, with stride, size and
                                ' resolution read from the converted image itself.
                                Call GDBARCODE1DREADER_SetDibSource(m_Scanner, pScan0, stride, scanWidth, scanHeight, 1, hres, vres)
                                Call GDBARCODE1DREADER_SetBarcodeTypes(m_Scanner, CInt(type))

                                Try
                                    ' Native failures surface as exceptions here and are turned
                                    ' into a status instead of propagating.
                                    GDBARCODE1DREADER_ScanBar(m_Scanner, traceMode)
                                Catch ex As Exception
                                    status = modHelper.ToGdPictureStatus(ex)
                                End Try

                                If status = GdPictureStatus.OK Then
                                    ' Only a clean scan updates the count; otherwise it keeps the
                                    ' zero set when the scanner was created.
                                    m_BarcodeCount = GDBARCODE1DREADER_GetBarcodeCount(m_Scanner)
                                End If
                                Dim corruptedBarcodeCount As Integer = GDBARCODE1DREADER_GetCorruptedBarcodeCount(m_Scanner)

                                Dim barcodeCount As Integer = m_BarcodeCount
                                Dim corruptedBarcodeFound As Integer = 0
                                If barcodeCount > 0 Then
                                    ' Entries whose type reads as None are counted as corrupted
                                    ' and removed from the valid total used against
                                    ' expectedBarcode.
                                    If returnCorrupted AndAlso Not RecursiveCall Then
                                        For i = 1 To barcodeCount
                                            If GetBarcodeType(i) = Barcode1DReaderType.Barcode1DReaderNone Then
                                                barcodeCount -= 1
                                                corruptedBarcodeFound += 1
                                            End If
                                        Next
                                    End If
                                End If
                                ' When corrupted results are wanted and anything was found, the
                                ' pass ends with no retry.
                                If returnCorrupted And m_BarcodeCount <> 0 Then
                                    'Done
                                ElseIf expectedBarcode <= 0 OrElse barcodeCount < expectedBarcode Then
                                    ' Retries only once, only in best-quality mode, and only if
                                    ' the pass found corrupted results or too few results.
                                    If status = GdPictureStatus.OK AndAlso (corruptedBarcodeFound <> 0 Or corruptedBarcodeCount <> 0 Or m_BarcodeCount < expectedBarcode) _
                                AndAlso ScanMode = Barcode1DReaderScanMode.BestQuality AndAlso Not RecursiveCall Then
                                        If Not (ROI.Top = 0 And ROI.LeftRect = 0 And ROI.RightRect = w And ROI.Bottom = h) Then
                                            ' The ROI's right edge times its bottom decides
                                            ' scaling: e.g. 400 by 300 gives 120000, under 360000,
                                            ' so the retry upscales with trace mode 0; 800 by 600
                                            ' gives 480000, so it rescans unscaled with trace mode
                                            ' 1.
                                            If ROI.Bottom * ROI.RightRect < MIN_PIX_FOR_NOSCALE Then
                                                ' The nested call builds a new scanner, so its
                                                ' results replace this pass's, and its status
                                                ' becomes this call's result.
                                                status = ReadBarcodes(originalImageId, ROI, Barcode1DReaderScanMode.BestQuality, True, type, returnCorrupted, True, 0, expectedBarcode)
                                            Else
                                                status = ReadBarcodes(originalImageId, ROI, Barcode1DReaderScanMode.BestQuality, True, type, returnCorrupted, False, 1, expectedBarcode)
                                            End If
                                        Else
                                            If h * w < MIN_PIX_FOR_NOSCALE Then
                                                status = ReadBarcodes(originalImageId, ROI, Barcode1DReaderScanMode.BestQuality, True, type, returnCorrupted, True, 0, expectedBarcode)
                                            Else
                                                status = ReadBarcodes(originalImageId, ROI, Barcode1DReaderScanMode.BestQuality, True, type, returnCorrupted, False, 1, expectedBarcode)
                                            End If
                                        End If
                                    End If
                                End If

                            End If

                        End If

                        ' needDispose is set only for images created here, so the caller's image
                        ' is never disposed.
                        If needDispose Then
                            Call Globals.GdPictureBitmapManager.DisposeImage(ImageID)
                        End If
                    End If

                Else
                    ' An unknown image identifier is reported as an invalid parameter.
                    status = GdPictureStatus.InvalidParameter
                End If

            Else
                status = GdPictureStatus.InvalidLicense
            End If
        Else
            status = GdPictureStatus.Barcode1DReaderPluginNotLoaded
        End If

        Return status
    End Function

    ''' <summary>
    ''' Frees the native scanner if one exists and returns all state to empty, with scale 1 so
    ''' coordinates pass through unchanged.
    ''' </summary>
    Friend Sub ClearScanner()

        If m_Scanner <> IntPtr.Zero Then
            Call GDBARCODE1DREADER_FreeBarScanner(m_Scanner)
        End If
        m_Scanner = IntPtr.Zero
        m_BarcodeCount = 0
        m_ScaleFactor = 1
    End Sub

    '//Private Interface

    Private Function InitScanner(ByVal ScanMode As Barcode1DReaderScanMode, ByVal returnCorrupted As Boolean) As Boolean
        Dim success As Boolean = False

        ' If the reader cannot be enabled no scanner is created, and ReadBarcodes reports that the
        ' plugin is not loaded.
        If EnableBarcode1dReader(True) Then
            ' Any earlier scanner is freed first, so each read starts with no results.
            ClearScanner()
            m_Scanner = GDBARCODE1DREADER_NewBarScanner(39238, 434356, 324535)

            If returnCorrupted Then
                ' Adds the corrupted-results flag to the scan mode whenever the caller asks for
                ' corrupted barcodes.
                ScanMode = ScanMode Or Barcode1DReaderScanMode.ReturnCorruptedBarcodes 'Force callback to have value
            End If
            Call GDBARCODE1DREADER_SetPerformance(m_Scanner, ScanMode)
            success = True
        End If

        Return success
    End Function


    ''' <summary>
    ''' Draws the area onto a new 24 bpp bitmap enlarged by m_ScaleFactor, e.g. a 400 by 300 area at
    ''' factor 2 becomes 800 by 600. On any failure nNewImage comes back as zero and no image is
    ''' left allocated.
    ''' </summary>
    Private Function AreaFastResize(ByVal nImage As Integer, ByRef nNewImage As Integer, ByVal Area As RECT) As GdPictureStatus
        Dim hGraphics As IntPtr
        Dim status As GdPictureStatus
        Dim s1 As IntPtr

        status = Globals.GdPictureBitmapManager.CreateBitmapFromScan0(CInt(Area.RightRect * m_ScaleFactor), CInt(Area.Bottom * m_ScaleFactor), 0, System.Drawing.Imaging.PixelFormat.Format24bppRgb, s1, nNewImage, False)
        If status = GdPictureStatus.OK Then

            status = Globals.GdPictureBitmapManager.GetImageGraphicsContext(nNewImage, hGraphics, System.Drawing.Imaging.PixelFormat.Format24bppRgb, False)
            If status = GdPictureStatus.OK Then

                ' Bicubic interpolation with half-pixel offset is used for the enlargement;
                ' smoothing is off and compositing favours speed.
                Call Globals.GdPictureBitmapManager.SetInterpolationMode(hGraphics, System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic)
                Call Globals.GdPictureBitmapManager.SetSmoothingMode(hGraphics, System.Drawing.Drawing2D.SmoothingMode.None)
                Call Globals.GdPictureBitmapManager.SetCompositingQuality(hGraphics, System.Drawing.Drawing2D.CompositingQuality.HighSpeed)
                Call Globals.GdPictureBitmapManager.SetPixelOffsetMode(hGraphics, System.Drawing.Drawing2D.PixelOffsetMode.Half)

                status = Globals.GdPictureBitmapManager.DrawImageRectRectI(hGraphics, nImage, 0, 0, CInt(Area.RightRect * m_ScaleFactor), CInt(Area.Bottom * m_ScaleFactor), Area.LeftRect, Area.Top, Area.RightRect, Area.Bottom, System.Drawing.GraphicsUnit.Pixel, s1)
                Call Globals.GdPictureBitmapManager.DeleteGraphics(hGraphics)

            Else
                Call Globals.GdPictureBitmapManager.DisposeImage(nNewImage)
                nNewImage = 0
            End If
        Else
            nNewImage = 0
        End If

        ' Covers a failed draw: the half-built bitmap is disposed so the caller never gets an
        ' image with a failing status.
        If nNewImage <> 0 And status <> GdPictureStatus.OK Then
            Call Globals.GdPictureBitmapManager.DisposeImage(nNewImage)
            nNewImage = 0
        End If

        Return status

    End Function

    Friend Sub New()
    End Sub

End Class
