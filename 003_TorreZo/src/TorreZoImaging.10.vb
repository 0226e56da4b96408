' Implements internal image-conversion helpers for the GdPictureImaging class: copying pixels into
' a new pixel format, colour quantization, extracting a colour channel through GDI+ image
' attributes, 8-bit grayscale conversion, and resizing. Each converter builds a new image from the
' source, then moves it in place or hands it back. Property tags and resolution are read from the
' source into shared fields before conversion. SetImageProperties writes them onto the result and
' then clears the stored tags. So a GetImageProperties call on the source must come before the
' matching SetImageProperties call on the new image. Results are reported through the shared
' m_Stat field as well as return values.
Imports System.Drawing
Imports dr = System.Drawing

Partial Public Class GdPictureImaging
    ''' <summary>
    ''' Tags from the most recently inspected source image; only the first m_NativeTagCount entries
    ''' are written back, and the array is released after one use.
    ''' </summary>
    Private m_arPropertyItems() As cGDIPPropertyItem
    Private m_PDFCreatorObjects As Integer = 0
    Private m_OpenTiffMPAsReadOnly As Boolean
    Private m_PdfMeasureUnit As PdfMeasurementUnit = PdfMeasurementUnit.PdfMeasurementUnitPoint
    ''' <summary>
    ''' Resolution of the last inspected source, restored onto new images by SetImageProperties so
    ''' conversions keep the original DPI.
    ''' </summary>
    Private m_CurrentImageVerticalResolution, m_CurrentImageHorizontalResolution As Single
    Private m_HttpBufferSize As Int32
    Private m_FtpPassiveMode As Boolean
    ''' <summary>
    ''' Number of valid entries in m_arPropertyItems; zero means there are no pending tags to copy.
    ''' </summary>
    Private m_NativeTagCount As Integer

    Private m_TesseractOCRLoaded As Boolean
    ''' <summary>
    ''' Starts at one pass; nothing in these methods changes it.
    ''' </summary>
    Private m_TesseractOCRPassCount As Integer = 1
    Private m_Printer As New cPrinter
    Private m_ADR As cADR
    Private m_Barcode1DReader As cBarcode1DReader
    Private m_BarcodeDMReader As cBarcodeDMReader
    ''' <summary>
    ''' Chooses whether SetRectFilter resets the filter rectangle to the full image or leaves a
    ''' rectangle set elsewhere untouched.
    ''' </summary>
    Private m_FilterTo As FilterDestination

    Public Delegate Sub OCRTesseractProgressEventHandler(ByVal Progress As Integer)

    ''' <summary>
    ''' Two filter targets: the whole image, or the rectangle held in m_RectFilter.
    ''' </summary>
    Private Enum FilterDestination As Integer
        FDEntireImage = 0
        FDAreaRect = 1
    End Enum

    ''' <summary>
    ''' Sets defaults: passive FTP, a 4096-byte HTTP buffer, status OK, filtering over the entire
    ''' image, and tag preservation on. The readers and filter objects are created up front so later
    ''' calls can use them without null checks.
    ''' </summary>
    Public Sub New()
        m_FtpPassiveMode = True
        m_HttpBufferSize = 4096
        m_Stat = TorreZoStatus.OK
        m_FilterTo = FilterDestination.FDEntireImage
        ' The zero rectangle only matters in area mode, because SetRectFilter replaces it with
        ' full-image bounds while m_FilterTo is FDEntireImage.
        m_RectFilter.Top = 0
        m_RectFilter.Bottom = 0
        m_RectFilter.LeftRect = 0
        m_RectFilter.RightRect = 0
        m_FontUnit = UnitMode.UnitPoint
        m_PreserveTags = True
        m_NativeTagCount = 0
        m_ADR = New cADR
        m_Filters = New cFilters
        m_Filters.CheckLicense = True
        m_OpenTiffMPAsReadOnly = True
        m_OpenGifMPAsReadOnly = True
        m_Barcode1DReader = New cBarcode1DReader
        m_BarcodeDMReader = New cBarcodeDMReader
        ' A 1x1 Bitmap is created and disposed right away, so the constructor keeps no image.
        Dim bmpInit As New Bitmap(1, 1)
        bmpInit.Dispose()
    End Sub

    ''' <summary>
    ''' Copies the stored source properties onto ImageID. Resolution is rewritten only when it
    ''' differs from the stored values. Tags are copied only when tag preservation is on and tags
    ''' are pending. After the copy the pending tags are discarded, so a second call for another
    ''' image writes no tags.
    ''' </summary>
    Private Sub SetImageProperties(ByVal ImageID As Integer, Optional ByRef bDoNotWriteICCTag As Boolean = False)
        Dim ImageResolutionH, ImageResolutionV As Single

        Dim TmpBuff(0) As Byte
        Dim i As Integer

        modMain.GetVerticalResolution(ImageID, ImageResolutionV)
        modMain.GetHorizontalResolution(ImageID, ImageResolutionH)

        ' Resolution is reset when either axis differs, for example a 300x300 source drawn into a
        ' 96x96 bitmap.
        If Not m_CurrentImageHorizontalResolution = ImageResolutionH Or Not m_CurrentImageVerticalResolution = ImageResolutionV Then
            modMain.SetResolution(ImageID, m_CurrentImageHorizontalResolution, m_CurrentImageVerticalResolution, True)
        End If



        ' Tag copying needs both the preservation switch and at least one tag captured from the
        ' source.
        If m_PreserveTags AndAlso m_NativeTagCount > 0 Then
            Try
                For i = 0 To m_NativeTagCount - 1
                    ' With bDoNotWriteICCTag set, every stored item except tag &H8773 is still
                    ' written.
                    If bDoNotWriteICCTag And m_arPropertyItems(i).ID = &H8773I Then
                        'don't write ICC profile property tag
                    Else
                        ' Each item's raw bytes are pulled into the shared TmpBuff, then written
                        ' with the item's own ID and type.
                        m_arPropertyItems(i).GetDataB(TmpBuff)
                        modMain.TagsSetValueB(ImageID, m_arPropertyItems(i).ID, m_arPropertyItems(i).ItemType, TmpBuff, False)
                    End If
                Next i
            Catch

            End Try

            m_arPropertyItems = Nothing
            TmpBuff = Nothing
            ' Resetting the count means the tags are applied once per GetImageProperties capture.
            m_NativeTagCount = 0
        End If
    End Sub


    ''' <summary>
    ''' In entire-image mode the rectangle becomes the full bounds; a 640x480 image gives Top 0,
    ''' Bottom 480, LeftRect 0, RightRect 640. In area-rect mode the existing rectangle is kept as
    ''' is.
    ''' </summary>
    Private Sub SetRectFilter(ByVal ImageID As Integer)
        If m_FilterTo = FilterDestination.FDEntireImage Then
            m_RectFilter.Top = 0
            m_RectFilter.Bottom = GetHeight(ImageID)
            m_RectFilter.LeftRect = 0
            m_RectFilter.RightRect = GetWidth(ImageID)
        End If
    End Sub

    ''' <summary>
    ''' Creates the OCR object lazily on first use; later calls keep the same instance.
    ''' </summary>
    Private Sub CheckTesseractObject()
        If Not m_TesseractOCRLoaded Then
            m_TesseractOCR = New cTesseractOCR
        End If
        m_TesseractOCRLoaded = True
    End Sub

    ''' <summary>
    ''' Converts ImageID into a new image of TopixelFormat by round-tripping its pixels through a
    ''' 32-bit ARGB byte array. The pixels are read from the source with the flag set to True, then
    ''' written into the fresh bitmap with it set to False. The format conversion happens on that
    ''' write. Tags and resolution are then copied over. Returns the status; on success nNewImage
    ''' holds the new handle.
    ''' </summary>
    Private Function CloneToXBpp(ByVal ImageID As Integer, ByRef nNewImage As Integer, ByVal TopixelFormat As Drawing.Imaging.PixelFormat) As Integer

        'will be destroyed
        Dim arrData(0) As Byte

        Dim ImageRect As RECT


        'check source image properties
        GetImageProperties(ImageID)

        'set working area rect
        ImageRect.Top = 0
        ' The rectangle covers the whole source, so the size of the pixel array matches the new
        ' bitmap exactly.
        ImageRect.Bottom = m_CurrentImageHeight
        ImageRect.LeftRect = 0
        ImageRect.RightRect = m_CurrentImageWidth

        m_Stat = m_Filters.PixelArrayARGB32B(ImageID, arrData, ImageRect, True)

        If m_Stat = TorreZoStatus.OK Then

            'create new bitmap
            Dim Scan0 As IntPtr        'scan0 = 0 to allocate one for us
            ' Width and height come from GetImageProperties above, so the new bitmap has the same
            ' dimensions as the source.
            m_Stat = CreateBitmapFromScan0(m_CurrentImageWidth, m_CurrentImageHeight, 0, TopixelFormat, Scan0, nNewImage, False, False)

            If m_Stat = TorreZoStatus.OK Then


                'assign bit data
                m_Stat = m_Filters.PixelArrayARGB32B(nNewImage, arrData, ImageRect, False)

                If m_Stat = TorreZoStatus.OK Then
                    'keep tags and properties
                    SetImageProperties(nNewImage)
                Else
                    ' When writing the pixels fails, the partly built image is disposed, so the
                    ' caller gets no half-filled bitmap.
                    DisposeImage(nNewImage)
                End If

            End If

        End If

        arrData = Nothing
        Return m_Stat

    End Function

    ''' <summary>
    ''' ImageID is passed ByVal, so the handle returned by UpdateGdPictureImage is not seen by the
    ''' caller.
    ''' </summary>
    Private Function QuantizeImage(ByVal ImageID As Integer, ByRef lNumColors As Integer, ByVal bForceTransparency As Boolean, ByVal TransparentColor As dr.Color) As TorreZoStatus

        ' Receives the handle of the quantized copy that Quantization produces.
        Dim lNewImage As Integer
        Dim cpPal As New ColorPalette

        ' A zero handle counts as no image and gives GenericError; any other value goes on to
        ' quantization.
        If ImageID Then
            GetImageProperties(ImageID)
            m_Stat = Quantization(ImageID, lNewImage, lNumColors, cpPal, bForceTransparency, TransparentColor, False)
            If m_Stat = TorreZoStatus.OK Then
                SetImageProperties(lNewImage)
                ' UpdateGdPictureImage swaps the quantized copy in for the original handle.
                ImageID = modMain.UpdateGdPictureImage(ImageID, lNewImage)
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat


    End Function

    ''' <summary>
    ''' Builds a copy of ImageID drawn through GDI+ image attributes that keep only the colour
    ''' channel given by ColorChannelFlags. Returns the new image handle, or zero when any step
    ''' fails; the detailed status stays in m_Stat. Size, pixel format and resolution are copied
    ''' from the source.
    ''' </summary>
    Private Function GetColorChannelFlags(ByVal ImageID As Integer, ByVal ColorChannelFlags As dr.Imaging.ColorChannelFlag) As Integer
        Dim nImageAttr As IntPtr
        Dim nWidth, nHeight As Integer
        Dim nGraphics As IntPtr
        Dim nNewImage As Integer
        Dim fResH, fResV As Single
        Dim PixelFormat As Drawing.Imaging.PixelFormat
        Dim sIcc As String = ""

        ' A zero handle skips all work and returns zero with GenericError.
        If ImageID Then

            modMain.GetWidth(ImageID, nWidth)
            modMain.GetHeight(ImageID, nHeight)
            modMain.GetImagePixelFormat(ImageID, PixelFormat)
            modMain.GetHorizontalResolution(ImageID, fResH)
            modMain.GetVerticalResolution(ImageID, fResV)

            'create image attributes
            m_Stat = modMain.CreateImageAttributes(nImageAttr)

            If m_Stat = TorreZoStatus.OK Then

                ' A source with an embedded ICC profile exports it to a temporary file, so the
                ' channel separation can use that profile. If the export fails, m_Stat is still OK
                ' from CreateImageAttributes and the drawing goes ahead without a profile.
                If ICCImageHasProfile(ImageID) Then
                    'export ICC to temp file
                    sIcc = modHelper.GetNewTmpFile()
                    If ICCExportToFile(ImageID, sIcc) = TorreZoStatus.OK Then
                        'set image attribs colour profile
                        m_Stat = modMain.SetImageAttributesOutputChannelColorProfile(nImageAttr, ColorAdjustType.AdjustTypeDefault, 1, sIcc)
                    End If
                End If

                ' A failed profile assignment skips the drawing, so the method returns zero and
                ' keeps that error status.
                If m_Stat = TorreZoStatus.OK Then

                    'set image attribs flags
                    modMain.SetImageAttributesOutputChannel(nImageAttr, ColorAdjustType.AdjustTypeDefault, 1, ColorChannelFlags)

                    'create a new bitmap as new image
                    m_Stat = modMain.CreateBitmapFromScan0(nWidth, nHeight, CType(0, UInteger), PixelFormat, New System.IntPtr(), nNewImage, False, False)

                    'get graphics object from the new created image
                    If m_Stat = TorreZoStatus.OK Then
                        ' The new bitmap takes the source's pixel format, so the drawn channel
                        ' image has the same layout as the original.
                        m_Stat = modMain.GetImageGraphicsContext(nNewImage, nGraphics, PixelFormat, False)

                        If m_Stat = TorreZoStatus.OK Then

                            'turn graphics to default
                            modMain.SetDrawingDefault(nGraphics)

                            'draw using image attributes
                            m_Stat = modMain.DrawImageRectRectI(nGraphics, ImageID, 0, 0, nWidth, nHeight, 0, 0, nWidth, nHeight, 2, nImageAttr)

                            'destroy the graphics object
                            modMain.DeleteGraphics(nGraphics)

                            'set resolutions
                            modMain.SetResolution(nNewImage, fResH, fResV, True)


                        Else
                            'clean up
                            modMain.DisposeImage(nNewImage)
                            ' With no graphics context the new bitmap is disposed and the handle
                            ' zeroed, so the function returns zero.
                            nNewImage = 0
                            ImageID = 0
                        End If
                    End If
                End If

                'destroy the image attributes object
                modMain.DisposeImageAttributes(nImageAttr)

                ' The temporary profile file is deleted after the attributes object no longer
                ' needs it; a failed delete is ignored.
                If Len(sIcc) > 0 And System.IO.File.Exists(sIcc) Then
                    Try
                        Kill(sIcc)
                    Catch

                    End Try
                End If
            End If

        Else
            m_Stat = TorreZoStatus.GenericError

        End If

        ' The caller must check for zero; m_Stat says why a zero was returned.
        Return nNewImage

    End Function

    ''' <summary>
    ''' Converts ImageID into an 8-bit indexed grayscale image and swaps it in through
    ''' UpdateGdPictureImage. Mode 1 uses weighted luminance, mode 2 the plain average of R, G and
    ''' B, and mode 3 copies the blue channel. Any other mode leaves the output buffer as allocated.
    ''' Source pixels are locked as 32bpp PArgb into a caller-owned ColorARGB array. Output bytes
    ''' are built in a row-padded buffer and written back through a second UserInputBuffer lock.
    ''' </summary>
    Private Overloads Function GrayScale8Bpp(ByVal ImageID As Integer, ByVal nMode As Integer) As TorreZoStatus

        Dim bmpData As BitmapData
        Dim bmpDataOut As BitmapData
        Dim lPixel As Integer
        Dim y As Integer
        Dim x As Integer
        Dim index As Integer

        'contains pixel RGBA and data
        Dim PixelInfo(0) As ColorARGB

        'will be destroyed
        Dim arrData(0) As Byte

        Dim nNewImage As Integer
        Dim nScan As Integer
        Dim Padd As Integer
        Dim NewWidth As Integer
        Dim ImageRect As RECT
        Dim tCP As ColorPalette
        tCP = New ColorPalette

        ' Lookup table for mode 2, indexed by R+G+B (0 to 765). Each entry is that sum divided by
        ' three and rounded by CByte: index 765 gives 255, and index 4 gives 1.
        Dim GreyTable(0 To 765) As Byte
        For y = 0 To 765
            GreyTable(y) = CByte(y / 3)
        Next y

        If ImageID Then


            GetImageProperties(ImageID)

            'set working area rect
            ImageRect.Top = 0
            ImageRect.Bottom = m_CurrentImageHeight
            ImageRect.LeftRect = 0
            ImageRect.RightRect = m_CurrentImageWidth

            'init palette
            tCP.Initialize()
            ' The palette maps index y to opaque gray (y,y,y), so each output byte value is
            ' directly the gray level.
            tCP.flags = tCP.flags Or Drawing.Imaging.PaletteFlags.GrayScale
            tCP.Count = 256
            For y = 0 To 255
                tCP.Entries(y) = ARGB(255, y, y, y).ToArgb
            Next

            'allocate buffers, get source data
            m_Stat = AllocateArrayOfColorARGB(PixelInfo, m_CurrentImageHeight * m_CurrentImageWidth)

            If m_Stat = TorreZoStatus.OK Then

                'setup bitmap data, dest
                bmpData.Height = m_CurrentImageHeight
                bmpData.Width = m_CurrentImageWidth
                bmpData.stride = GetStrideNext32(m_CurrentImageWidth, 32)  'always 32 bpp if indexed to us
                bmpData.PixelFormat = Drawing.Imaging.PixelFormat.Format32bppPArgb
                ' With UserInputBuffer, LockBits fills PixelInfo itself, one ColorARGB per pixel,
                ' row after row.
                bmpData.scan0 = Vb6VarPtr(PixelInfo)

                'get bitmap data
                m_Stat = BitmapLockBits(ImageID, ImageRect, dr.Imaging.ImageLockMode.ReadOnly Or dr.Imaging.ImageLockMode.UserInputBuffer, Drawing.Imaging.PixelFormat.Format32bppPArgb, bmpData)

                If m_Stat = TorreZoStatus.OK Then

                    'create a new bitmap as new image
                    Dim Scan0 As IntPtr        'scan0 = 0 to allocate one for us

                    m_Stat = CreateBitmapFromScan0(m_CurrentImageWidth, m_CurrentImageHeight, 0, Drawing.Imaging.PixelFormat.Format8bppIndexed, Scan0, nNewImage, False, False)

                    'mark it of color type grayscale 
                    If m_Stat = TorreZoStatus.OK Then
                        SetImagePalette(nNewImage, tCP)
                    End If

                    If m_Stat = TorreZoStatus.OK Then

                        'calculate padding before scanline properties get changed
                        Padd = (-Int(-(m_CurrentImageWidth / 4))) * 4 - m_CurrentImageWidth
                        NewWidth = m_CurrentImageWidth + Padd

                        'setup bitmap data, dest
                        bmpDataOut.Height = m_CurrentImageHeight
                        bmpDataOut.Width = m_CurrentImageWidth
                        bmpDataOut.stride = GetStrideNext32(m_CurrentImageWidth, 8)
                        ' The buffer holds every padded row, for example 12 * height bytes for a
                        ' 10-pixel-wide image.
                        nScan = NewWidth * m_CurrentImageHeight

                        'allocate buffer to hold new array
                        m_Stat = AllocateArrayOfBytes(arrData, nScan)
                        If m_Stat = TorreZoStatus.OK Then

                            'process pixels
                            lPixel = 0
                            Select Case nMode
                                Case 1
                                    For y = 1 To m_CurrentImageHeight
                                        For x = 1 To m_CurrentImageWidth
                                            ' lPixel counts unpadded source pixels, so each
                                            ' earlier row adds Padd skipped bytes. With width 10,
                                            ' the first pixel of row 2 has lPixel 10 and goes to
                                            ' index 10 + 2 = 12.
                                            index = lPixel + ((y - 1) * Padd)
                                            With PixelInfo(lPixel)
                                                ' The weights add up to 1000, so white (255,255,255)
                                                ' maps to 255000/1000 = 255 and black to 0.
                                                arrData(index) = ((222 * .Red) + (707 * .Green) + (71 * .Blue)) / 1000
                                            End With
                                            lPixel = lPixel + 1
                                        Next
                                    Next
                                Case 2
                                    For y = 1 To m_CurrentImageHeight
                                        For x = 1 To m_CurrentImageWidth
                                            index = lPixel + ((y - 1) * Padd)
                                            With PixelInfo(lPixel)
                                                ' CInt widens the first term, so the sum of three
                                                ' channels up to 765 is done in Integer arithmetic
                                                ' before it indexes GreyTable.
                                                arrData(index) = GreyTable(CInt(.Blue) + .Green + .Red)
                                            End With
                                            lPixel = lPixel + 1
                                        Next
                                    Next
                                Case 3
                                    For y = 1 To m_CurrentImageHeight
                                        For x = 1 To m_CurrentImageWidth
                                            index = lPixel + ((y - 1) * Padd)
                                            ' Mode 3 keeps only the blue component as the gray
                                            ' value.
                                            arrData(index) = PixelInfo(lPixel).Blue
                                            lPixel = lPixel + 1
                                        Next
                                    Next
                            End Select

                            'unlock source
                            BitmapUnlockBits(ImageID, bmpData)

                            'setup data dest
                            bmpDataOut.scan0 = Vb6VarPtr(arrData)

                            'get bitmap data
                            m_Stat = BitmapLockBits(nNewImage, ImageRect, dr.Imaging.ImageLockMode.WriteOnly Or dr.Imaging.ImageLockMode.UserInputBuffer, Drawing.Imaging.PixelFormat.Format8bppIndexed, bmpDataOut)

                            'set image data
                            If m_Stat = TorreZoStatus.OK Then
                                ' Unlocking the write-only lock is what copies the user buffer
                                ' into the new 8bpp bitmap.
                                m_Stat = BitmapUnlockBits(nNewImage, bmpDataOut)
                            End If

                            If m_Stat <> TorreZoStatus.OK Then
                                ' Any failure in the write-back disposes the new image, so no
                                ' partial result is swapped in.
                                DisposeImage(nNewImage)
                            End If

                            arrData = Nothing

                            If m_Stat = TorreZoStatus.OK Then
                                SetImageProperties(nNewImage)
                                ' Tags and resolution are applied to the new image before it
                                ' replaces the source handle.
                                ImageID = modMain.UpdateGdPictureImage(ImageID, nNewImage)
                            End If

                        Else
                            'unable to alloc ... unlock source
                            BitmapUnlockBits(ImageID, bmpData)
                        End If
                    Else
                        'unable to create ... unlock source
                        BitmapUnlockBits(ImageID, bmpData)
                    End If

                End If

                PixelInfo = Nothing

            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        Return m_Stat

    End Function

    ''' <summary>
    ''' Resizes nImage into a new nNewImageWidth x nNewImageHeight image. Without a target format,
    ''' indexed sources are drawn in 24bpp and then reduced again to match their original palette
    ''' type. The draw is tried twice through a Graphics context, then by GetImageThumbnail as a
    ''' last resort. Resolution is scaled so the physical size stays the same. Returns OK whenever
    ''' some image was produced.
    ''' </summary>
    Private Function GetResizedTorreZoImageInternal(ByVal nImage As Integer, ByRef nNewImage As Integer, ByVal nNewImageWidth As Integer, ByVal nNewImageHeight As Integer, ByVal InterpolationMode As dr.Drawing2D.InterpolationMode, Optional ByVal TopixelFormat As dr.Imaging.PixelFormat = dr.Imaging.PixelFormat.Undefined, Optional ByVal bKeepTags As Boolean = True) As TorreZoStatus

        Dim lIndex As Integer
        Dim nNewGraphics As IntPtr
        Dim bIsGrayScale As Boolean
        Dim bHasAlpha As Boolean
        Dim bIsIndexed As Boolean
        Dim nImageResH As Single
        Dim nImageResV As Single
        Dim lSourceWidth As Integer
        Dim lSourceHeight As Integer
        Dim PixelFormat As dr.Imaging.PixelFormat
        Dim nPixelFormat As Integer

        Dim tPalArgb As New ColorPaletteARGB
        Dim lPal(15) As dr.Color
        Dim nTransparentColor As New dr.Color

        If nImage Then

            ' With bKeepTags off, the source properties are not captured and none are written to
            ' the result.
            If bKeepTags Then
                'check source image properties
                GetImageProperties(nImage)
            End If

            modMain.GetHorizontalResolution(nImage, nImageResH)
            modMain.GetVerticalResolution(nImage, nImageResV)
            modMain.GetWidth(nImage, lSourceWidth)
            modMain.GetHeight(nImage, lSourceHeight)
            PixelFormat = GetImagePixelFormat2(nImage)

            If TopixelFormat = dr.Imaging.PixelFormat.Undefined Then

                nPixelFormat = GetIntPixelFormat2(PixelFormat)
                bIsIndexed = modMain.IsPixelFormatIndexed(PixelFormat)

                ' GDI+ cannot draw onto indexed formats, so indexed sources are drawn into 24bpp.
                ' The palette facts needed to reduce the colours again afterwards are recorded
                ' here.
                If bIsIndexed Then

                    'source image is indexed
                    TopixelFormat = dr.Imaging.PixelFormat.Format24bppRgb

                    'get image indexed properties
                    If modMain.GetImagePaletteARGB(nImage, tPalArgb) = TorreZoStatus.OK Then
                        Select Case PixelFormat
                            Case dr.Imaging.PixelFormat.Format4bppIndexed

                                'copy palette
                                For lIndex = 0 To tPalArgb.Count - 1
                                    ' lPal has 16 slots, matching a 4bpp palette, and keeps the
                                    ' original colours for ConvertTo4BppPal.
                                    lPal(lIndex) = dr.Color.FromArgb(tPalArgb.Entries(lIndex).Alpha, tPalArgb.Entries(lIndex).Red, tPalArgb.Entries(lIndex).Green, tPalArgb.Entries(lIndex).Blue)
                                Next lIndex

                            Case dr.Imaging.PixelFormat.Format8bppIndexed

                                'get image properties
                                bIsGrayScale = True
                                bHasAlpha = False
                                For lIndex = 0 To tPalArgb.Count - 1
                                    With tPalArgb.Entries(lIndex)
                                        ' The palette counts as grayscale only if every entry has
                                        ' R = G = B. The first entry with alpha 0 becomes the
                                        ' transparent colour for quantization.
                                        If Not (.Red = .Blue And .Red = .Green) Then bIsGrayScale = False
                                        If Not bHasAlpha Then
                                            If .Alpha = 0 Then
                                                bHasAlpha = True
                                                nTransparentColor = dr.Color.FromArgb(tPalArgb.Entries(lIndex).Alpha, tPalArgb.Entries(lIndex).Red, tPalArgb.Entries(lIndex).Green, tPalArgb.Entries(lIndex).Blue)
                                            End If
                                        End If
                                    End With
                                Next lIndex

                        End Select

                    End If
                Else
                    TopixelFormat = PixelFormat
                End If

            End If

            'create new bitmap
            Dim scan0 As IntPtr        'scan0 = 0 to allocate one for us
            m_Stat = CreateBitmapFromScan0(nNewImageWidth, nNewImageHeight, 0, TopixelFormat, scan0, nNewImage, False, False)

            If m_Stat = TorreZoStatus.OK Then

                'get graphics
                m_Stat = modMain.GetImageGraphicsContext(nNewImage, nNewGraphics, TopixelFormat)

                If m_Stat = TorreZoStatus.OK Then

                    ' Formats without alpha are cleared to white first, so any pixels the draw
                    ' leaves untouched come out white.
                    If Not IsPixelFormatHasAlpha(TopixelFormat) Then GraphicsClear(nNewGraphics, dr.Color.White.ToArgb)

                    SetInterpolationMode(nNewGraphics, InterpolationMode)

                    'set NONE-antialias
                    SetSmoothingMode(nNewGraphics, SmoothingMode.SmoothingModeNone)
                    ' Smoother modes also get gamma-corrected compositing and a half-pixel offset;
                    ' nearest neighbour keeps plain pixel copying.
                    If InterpolationMode <> (dr.Drawing2D.InterpolationMode.NearestNeighbor) Then
                        SetCompositingQuality(nNewGraphics, CompositingQuality.CompositingQualityGammaCorrected)
                        SetPixelOffsetMode(nNewGraphics, PixelOffsetMode.PixelOffsetModeHalf)
                    End If

                    'draw source to dest
                    m_Stat = modMain.DrawImageRectI(nNewGraphics, nImage, 0, 0, nNewImageWidth, nNewImageHeight)
                    ' A failed draw is retried once with default drawing settings. If that also
                    ' fails, the new image and graphics are released and nNewImage is zeroed,
                    ' which triggers the thumbnail fallback.
                    If m_Stat <> TorreZoStatus.OK Then
                        'trying again
                        modMain.SetDrawingDefault(nNewGraphics)
                        m_Stat = modMain.DrawImageRectI(nNewGraphics, nImage, 0, 0, nNewImageWidth, nNewImageHeight)
                        If m_Stat <> TorreZoStatus.OK Then
                            'still failed
                            modMain.DeleteGraphics(nNewGraphics)
                            nNewGraphics = Nothing
                            modMain.DisposeImage(nNewImage)
                            nNewImage = 0
                        End If
                    End If

                    'release
                    If nNewGraphics <> scan0 Then modMain.DeleteGraphics(nNewGraphics)

                Else
                    modMain.DisposeImage(nNewImage)
                    nNewImage = 0
                End If

            Else
                ' When bitmap creation fails, nNewImage is zeroed so the thumbnail path below
                ' runs.
                nNewImage = 0
            End If

            'drawing failed ... try fast scale
            If nNewImage = 0 Then
                ' GetImageThumbnail is the last way to produce the resized image; if it fails, the
                ' handle stays zero.
                m_Stat = modMain.GetImageThumbnail(nImage, nNewImageWidth, nNewImageHeight, nNewImage)
                If m_Stat <> TorreZoStatus.OK Then
                    nNewImage = 0
                End If
            End If

            If nNewImage Then

                If bKeepTags Then
                    'keep tags and properties
                    SetImageProperties(nNewImage)
                End If

                'revise image resolution
                If nNewImageHeight > 0 And nNewImageWidth > 0 And lSourceWidth > 0 And lSourceHeight > 0 Then
                    ' Resolution scales with the size ratio so the physical size is kept. For
                    ' example, a 1000-pixel-wide 300 dpi source resized to 500 pixels gets 300 *
                    ' 0.5 = 150 dpi.
                    modMain.SetResolution(nNewImage, nImageResH * (nNewImageWidth / CDbl(lSourceWidth)), nImageResV * (nNewImageHeight / CDbl(lSourceHeight)))
                End If

                'reduce the image colors
                If bIsIndexed Then
                    ' The reduction uses the values 1, 4 and 8 from GetIntPixelFormat2 to pick
                    ' black-and-white, 16-colour palette, or 8-bit grayscale or quantized output.
                    ' Other values keep the 24bpp result.
                    Select Case nPixelFormat
                        Case 1
                            'resulting image is b/w only
                            ConvertTo1Bpp(nNewImage)
                        Case 4
                            'resulting image is 16 color
                            ConvertTo4BppPal(nNewImage, lPal)
                        Case 8
                            If bIsGrayScale Then
                                'resulting image is grayscale
                                ConvertTo8BppGrayScale(nNewImage)
                            Else
                                'resulting image is 8bpp
                                QuantizeImage(nNewImage, 256, bHasAlpha, nTransparentColor)
                            End If
                    End Select
                End If

                ' Status is forced to OK once an image exists, whatever the colour-reduction steps
                ' returned.
                m_Stat = TorreZoStatus.OK

            End If

        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        'clean up
        Array.Clear(lPal, 0, lPal.Length)

        Return m_Stat

    End Function

End Class
