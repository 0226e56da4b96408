' Loads images through the GdImgPlug plugin into GdPicture images, and turns GdPicture images back
' into plugin DIBs. Stream and JBIG2 loaders take one of two paths. A single-page result is
' converted to a GdPicture bitmap by GdImgPlugDibToGdPictureImage or JB2ToGdPictureImage. A
' multipage GIF, TIFF or JBIG2 keeps the plugin handle inside the descriptor's MultiBitmap and
' selects page 0. GdImgPlugDibToGdPictureImage first turns the DIB into an ordinary bitmap type
' and maps its depth to a PixelFormat, then copies resolution, metadata tags and palette.
' GdPictureImageToGdImgPlugDib goes the other way, and GdImgPlugTagsToGdiplusTags carries IPTC,
' EXIF, GPS, XMP and ICC data into the image.
Imports TorsaLio.GdImgPlugImports.modgdimgplug
Imports TorsaLio.WinApiInvokes.modWinapi
Imports TorsaLio.TiffLibApi
Imports TorsaLio.FiltersLibImports
Imports TorsaLio.GdPicturePDFImports
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Globals
Partial Module GdPictureBitmapManager

    ''' <summary>
    ''' Ownership depends on the path. In the multipage branch the DIB handle is kept as
    ''' MultiBitmapHandle and the stream handler stays attached to the image, so later page
    ''' selection can read the stream. In the single-page branch the handler is disposed at once.
    ''' The DIB is attached to the image if conversion succeeds and unloaded if it fails. Every
    ''' failure path disposes the handler before returning.
    ''' </summary>
    Private Function LoadFromStreamGdImgPlugCodec(ByRef ImageID As Integer, Stream As Stream, bOpenMultipageTiffAsReadOnly As Boolean, bOpenMultipageGifAsReadOnly As Boolean, OnlyFirstPage As Boolean, thumbnail As Boolean, GdImgPlugImageFormat As GDIMGPLUG_FORMAT) As GdPictureStatus
        Dim MultipageBitmap As Boolean
        Dim MultipageBitmapReadOnly As Boolean
        Dim DibSrc As IntPtr = Nothing
        Dim ImgMgr As GdPictureBitmapDescriptor
        Dim DocFormat As DocumentFormat
        Dim i As Integer, PageCount As Integer
        Dim LoadFromstreamGdImgPlug As GdimgplugStreamHandler = New GdimgplugStreamHandler(Stream)
        If GdImgPlugImageFormat = GDIMGPLUG_FORMAT.FIF_UNKNOWN Then
            ' An unknown format is resolved by asking the plugin to sniff the stream through the
            ' handler. If it still comes back unknown, the load ends with UnknownImageFormat.
            GdImgPlugImageFormat = GDIMGPLUG_GetFileType(LoadFromstreamGdImgPlug)
        End If
        If GdImgPlugImageFormat <> GDIMGPLUG_FORMAT.FIF_UNKNOWN Then
            ' MultipageBitmap is filled in by the plugin and decides which of the two branches
            ' below is taken.
            DibSrc = GDIMGPLUG_LoadFromStream(GdImgPlugImageFormat, Stream, MultipageBitmap, False, OnlyFirstPage, thumbnail, LoadFromstreamGdImgPlug)
            If DibSrc <> Nothing Then
                DocFormat = GDIMGPLUG_ImageFormatToDocumentFormat(GdImgPlugImageFormat)
                If MultipageBitmap Then
                    Select Case GdImgPlugImageFormat
                        Case GDIMGPLUG_FORMAT.FIF_GIF
                            MultipageBitmapReadOnly = bOpenMultipageGifAsReadOnly
                        Case GDIMGPLUG_FORMAT.FIF_TIFF
                            MultipageBitmapReadOnly = bOpenMultipageTiffAsReadOnly
                    End Select
                    ' The pixel source is GdImgPlugDibBitmap only for read-only multipage images;
                    ' otherwise UnknownSource is passed. Read-only mode is chosen per format from
                    ' the two flags. For a multipage format other than GIF or TIFF it stays False.
                    ImgMgr = oImgManager.CreateGdPictureBitmap(ImageID, Nothing, DocFormat, "", IIf(MultipageBitmapReadOnly, PixelSource.GdImgPlugDibBitmap, PixelSource.UnknownSource))
                    With ImgMgr
                        .MultiBitmap.IsReadOnly = MultipageBitmapReadOnly
                        Select Case GdImgPlugImageFormat
                            Case GDIMGPLUG_FORMAT.FIF_GIF
                                .IsMultiBitmapGif = True
                            Case GDIMGPLUG_FORMAT.FIF_TIFF
                                .IsMultiBitmapTiff = True
                        End Select
                        PageCount = GDIMGPLUG_GetPageCount(DibSrc)
                        .MultiBitmap.BitmapCount = PageCount
                        ' Each per-page array is sized to PageCount, so index i always refers to
                        ' page i+1, as recorded in OwnerPage below.
                        ReDim .MultiBitmap.BitmapStreams(PageCount - 1)
                        ReDim .MultiBitmap.FrameDelay(PageCount - 1)
                        ReDim .MultiBitmap.FrameDisposal(PageCount - 1)
                        ReDim .MultiBitmap.XmpField(PageCount - 1)
                        ReDim .MultiBitmap.OwnerPage(PageCount - 1)
                        ' The selection index starts at -1 and is only set when TiffSelectPage or
                        ' GifSelectFrame selects page 0 at the end of this block.
                        .MultiBitmap.IdxSelectedBitmap = -1
                        If GdImgPlugImageFormat = GDIMGPLUG_FORMAT.FIF_GIF Then
                            Dim FrameDelay() As Integer = New Integer() {0}
                            ' FrameDelay starts with one element and is handed to the helper to
                            ' fill. The copy loop stops at BitmapCount, so a longer delay array
                            ' cannot overrun the per-page array.
                            GifGetFrameDelayGdimgplug(DibSrc, PageCount, FrameDelay)
                            For i = 0 To FrameDelay.Length - 1
                                If i < .MultiBitmap.BitmapCount Then
                                    .MultiBitmap.FrameDelay(i) = FrameDelay(i)
                                End If
                            Next
                            For i = 0 To PageCount - 1
                                ' A non-positive delay is replaced by 25, so every GIF frame ends
                                ' up with a positive delay. Disposal is set to -1 for every frame.
                                If .MultiBitmap.FrameDelay(i) <= 0 Then .MultiBitmap.FrameDelay(i) = 25
                                .MultiBitmap.FrameDisposal(i) = -1
                            Next
                            FrameDelay = Nothing
                        End If
                        .MultiBitmap.CodecProvider = CodecProvider.CodecProviderGdimgPlug
                        .MultiBitmap.MultiBitmapHandle = DibSrc
                        For i = 0 To PageCount - 1
                            .MultiBitmap.OwnerPage(i) = i + 1
                        Next
                        ' The page-selection call is chosen by the document format mapped from the
                        ' plugin format, not by the plugin format itself.
                        Select Case DocFormat
                            Case DocumentFormat.DocumentFormatTIFF
                                TiffSelectPage(ImageID, 0)
                            Case DocumentFormat.DocumentFormatGIF
                                GifSelectFrame(ImageID, 0)
                        End Select
                    End With
                    AttachGdimgplugStreamHandler(ImageID, LoadFromstreamGdImgPlug)
                Else
                    LoadFromstreamGdImgPlug.Dispose()
                    ' With ByRef, DibSrc may come back as a different handle if the conversion
                    ' replaced it with a converted copy. The handle that is attached or unloaded
                    ' afterwards is therefore the current one.
                    LoadFromStreamGdImgPlugCodec = GdImgPlugDibToGdPictureImage(DibSrc, ImageID, False, Nothing, True, GdImgPlugImageFormat)
                    If LoadFromStreamGdImgPlugCodec <> GdPictureStatus.OK Then
                        GDIMGPLUG_Unload(DibSrc)
                    Else
                        AttachGdImgPlugDibBitmap(ImageID, DibSrc)
                    End If
                    ' ForceBitmapFormat runs even when conversion failed, tagging ImageID with the
                    ' format detected from the stream.
                    ForceBitmapFormat(ImageID, DocFormat)
                End If
            Else
                LoadFromstreamGdImgPlug.Dispose()
                LoadFromStreamGdImgPlugCodec = GdPictureStatus.GenericError
            End If
        Else
            LoadFromstreamGdImgPlug.Dispose()
            LoadFromStreamGdImgPlugCodec = GdPictureStatus.UnknownImageFormat
        End If
    End Function

    ''' <summary>
    ''' Loads a JBIG2 file. When it has more than one page, the plugin image is kept as Jbig2Img and
    ''' pages are decoded on demand by JB2SelectPage. A single page is decoded straight into a 1bpp
    ''' bitmap by JB2ToGdPictureImage. UnknownImageFormat means the plugin returned no handle at
    ''' all.
    ''' </summary>
    Private Function LoadJBIG2FromFileGdImgPlugCodec(ByRef ImageID As Integer, sImagePath As String, bOpenAsReadOnly As Boolean) As GdPictureStatus
        Dim ImgMgr As GdPictureBitmapDescriptor
        Dim DibSrc As IntPtr = GDIMGPLUG_JB2_LoadFromFile(sImagePath)
        If DibSrc <> Nothing Then
            ' A page count of 1 or less takes the single-page branch.
            Dim PageCount As Integer = GDIMGPLUG_JB2_GetPageCount(DibSrc), IsMultipageJBig2 As Boolean = PageCount > 1
            Dim i As Integer
            If IsMultipageJBig2 Then
                ImgMgr = oImgManager.CreateGdPictureBitmap(ImageID, Nothing, DocumentFormat.DocumentFormatJBIG2, sImagePath, PixelSource.Jbig2Img)
                ImgMgr.Jbig2Image = DibSrc
                With ImgMgr
                    .MultiBitmap.IsReadOnly = bOpenAsReadOnly
                    .IsMultiBitmapJB2 = True
                    .MultiBitmap.BitmapCount = PageCount
                    ReDim .MultiBitmap.BitmapStreams(PageCount - 1)
                    ReDim .MultiBitmap.FrameDelay(PageCount - 1)
                    ReDim .MultiBitmap.FrameDisposal(PageCount - 1)
                    ReDim .MultiBitmap.XmpField(PageCount - 1)
                    ReDim .MultiBitmap.OwnerPage(PageCount - 1)
                    .MultiBitmap.CodecProvider = CodecProvider.CodecProviderJbig2Plug
                    .MultiBitmap.IdxSelectedBitmap = -1
                    For i = 0 To PageCount - 1
                        .MultiBitmap.OwnerPage(i) = i + 1
                    Next
                    ' The function's result in the multipage case is the status of selecting page
                    ' 0, so a failure to decode the first page fails the whole load.
                    LoadJBIG2FromFileGdImgPlugCodec = JB2SelectPage(ImageID, 0)
                End With
            Else
                LoadJBIG2FromFileGdImgPlugCodec = JB2ToGdPictureImage(DibSrc, ImageID, 0)
                If LoadJBIG2FromFileGdImgPlugCodec = GdPictureStatus.OK Then
                    AttachJB2ImgBitmap(ImageID, DibSrc)
                End If
            End If
            ' ForceBitmapFormat is only applied when the page decode succeeded, on both branches.
            If LoadJBIG2FromFileGdImgPlugCodec = GdPictureStatus.OK Then
                ForceBitmapFormat(ImageID, DocumentFormat.DocumentFormatJBIG2)
            End If
        Else
            LoadJBIG2FromFileGdImgPlugCodec = GdPictureStatus.UnknownImageFormat
        End If
    End Function

    ''' <summary>
    ''' Turns a plugin DIB into a GdPicture image by working directly on the DIB's pixel buffer. The
    ''' DIB is first reduced to a standard bitmap type the mapping below can handle. After a
    ''' successful conversion, dib points to the new DIB. The old one is either unlocked as a page
    ''' of nLockedDibSource (clearing bIsLockedDib) or unloaded. Depths outside 1 to 64, or a failed
    ''' conversion, give UnknownImageFormat or OutOfMemory, and ImageID is not created.
    ''' </summary>
    Friend Function GdImgPlugDibToGdPictureImage(ByRef dib As IntPtr, ByRef ImageID As Integer, ByRef bIsLockedDib As Boolean, nLockedDibSource As IntPtr, CopyTags As Boolean, FromFormat As GDIMGPLUG_FORMAT) As GdPictureStatus
        Dim BPP As Integer
        Dim ColorType As Integer
        Dim ImgType As Integer
        Dim dibNew As IntPtr
        Dim gdRaw As GdPictureStatus = GdPictureStatus.OK, ptr As Integer
        Dim Pixfmt As PixelFormat
        Dim Palette As ColorPalette = Nothing
        Dim PaletteARGB As ColorPaletteARGB = Nothing
        Dim bNeedPaletteAffectation As Boolean = False
        Dim FilterMatrix As Matrix3x3xFilter
        If dib = IntPtr.Zero Then Return GdPictureStatus.InvalidParameter
        BPP = GDIMGPLUG_GetBPP(dib)
        ColorType = GDIMGPLUG_GetColorType(dib)
        ImgType = GDIMGPLUG_GetImageType(dib)
        Select Case ImgType
            ' The 16-bit and floating-point RGB types cannot be mapped to a PixelFormat directly,
            ' so they are reduced to an ordinary bitmap first.
            Case GDIMGPLUG_TYPE.FIT_RGB16, GDIMGPLUG_TYPE.FIT_RGBF, GDIMGPLUG_TYPE.FIT_RGBAF
                dibNew = GDIMGPLUG_TmoReinhard05(dib, 0, 0, 1, 0)
                If dibNew = Nothing Then
                    gdRaw = GdPictureStatus.OutOfMemory
                End If
            Case GDIMGPLUG_TYPE.FIT_UINT16
                dibNew = GDIMGPLUG_ConvertToGreyscale(dib)
                If dibNew = Nothing Then
                    gdRaw = GdPictureStatus.OutOfMemory
                End If
            Case GDIMGPLUG_TYPE.FIT_BITMAP
                ' An 8bpp DIB with transparent palette entries is widened to 32 bits so the
                ' transparency survives as alpha. An 8bpp DIB without them stays indexed, and
                ' 16bpp becomes 24bpp. Other standard-bitmap depths are left unchanged and dibNew
                ' stays zero.
                If BPP = 8 Then
                    If GDIMGPLUG_GetTransparencyCount(dib) > 0 Then
                        dibNew = GDIMGPLUG_ConvertTo32Bits(dib)
                        If dibNew = Nothing Then
                            gdRaw = GdPictureStatus.OutOfMemory
                        End If
                    End If
                ElseIf BPP = 16 Then
                    dibNew = GDIMGPLUG_ConvertTo24Bits(dib)
                    If dibNew = Nothing Then
                        gdRaw = GdPictureStatus.OutOfMemory
                    End If
                End If
            Case Else
                ' Any other image type is converted to a standard bitmap with the flag 1 passed to
                ' the plugin.
                dibNew = GDIMGPLUG_ConvertToType(dib, GDIMGPLUG_TYPE.FIT_BITMAP, 1)
                If dibNew = Nothing Then
                    gdRaw = GdPictureStatus.OutOfMemory
                End If
        End Select
        If gdRaw = GdPictureStatus.OK Then
            ' The original DIB is released only after a replacement exists. BPP is re-read because
            ' the conversion changed the depth.
            If dibNew <> Nothing Then
                If bIsLockedDib Then
                    GDIMGPLUG_UnlockPage(nLockedDibSource, dib, 0)
                    bIsLockedDib = False
                Else
                    GDIMGPLUG_Unload(dib)
                End If
                dib = dibNew
                BPP = GDIMGPLUG_GetBPP(dibNew)
            End If
        End If
        If gdRaw = GdPictureStatus.OK AndAlso BPP > 0 AndAlso BPP <= 64 Then
            Dim bNeedInvert As Boolean = False
            Dim bitmap_sourcex, bitmap_sourcey As Single
            Select Case BPP
                Case 1
                    Pixfmt = PixelFormat.Format1bppIndexed
                    ' ---- PHOTOMETRIC_MINISWHITE = 0 / maximum value is white
                    ptr = GDIMGPLUG_GetPhotoMetric(dib)
                    ' In this case the palette is built as black at index 0 and white at index 1,
                    ' and the image is marked for a full invert after creation. Other photometric
                    ' values take the DIB's own palette.
                    If ptr = 0 Then
                        bNeedInvert = True
                        PaletteARGB.Initialize()
                        PaletteARGB.Count = 2
                        PaletteARGB.flags = PaletteFlags.Halftone
                        PaletteARGB.Entries(0).Alpha = 255
                        PaletteARGB.Entries(0).Red = 0
                        PaletteARGB.Entries(0).Green = 0
                        PaletteARGB.Entries(0).Blue = 0
                        PaletteARGB.Entries(1).Alpha = 255
                        PaletteARGB.Entries(1).Red = 255
                        PaletteARGB.Entries(1).Green = 255
                        PaletteARGB.Entries(1).Blue = 255
                    Else
                        PaletteARGB = ToPaletteARGB(GDIMGPLUG_GetPaletteARGB(dib))
                    End If
                    bNeedPaletteAffectation = True
                Case 4
                    Pixfmt = PixelFormat.Format4bppIndexed
                    PaletteARGB = ToPaletteARGB(GDIMGPLUG_GetPaletteARGB(dib))
                    bNeedPaletteAffectation = True
                Case 8
                    Pixfmt = PixelFormat.Format8bppIndexed
                    PaletteARGB = ToPaletteARGB(GDIMGPLUG_GetPaletteARGB(dib))
                    bNeedPaletteAffectation = True
                Case 16
                    Pixfmt = PixelFormat.Format16bppGrayScale
                Case 24
                    Pixfmt = PixelFormat.Format24bppRgb
                Case 32
                    ' A 32bpp DIB is treated as ARGB only when the plugin reports an alpha colour
                    ' type; otherwise the fourth byte is ignored.
                    If ColorType = GDIMGPLUG_COLOR_TYPE.FIC_RGBALPHA Then
                        Pixfmt = PixelFormat.Format32bppArgb
                    Else
                        Pixfmt = PixelFormat.Format32bppRgb
                    End If
                Case 48
                    ' A DIB reported as 48bpp is read as 24bpp RGB when its pitch matches the
                    ' stride computed for 24 bits at that width. Only otherwise is it treated as
                    ' true 48bpp. The 64bpp case below does the same with 32 bits.
                    If GetStrideNext32(GDIMGPLUG_GetWidth(dib), 24) = GDIMGPLUG_GetPitch(dib) Then
                        Pixfmt = PixelFormat.Format24bppRgb
                    Else
                        Pixfmt = PixelFormat.Format48bppRgb
                    End If
                Case 64
                    If GetStrideNext32(GDIMGPLUG_GetWidth(dib), 32) = GDIMGPLUG_GetPitch(dib) Then
                        Pixfmt = PixelFormat.Format32bppArgb
                    Else
                        Pixfmt = PixelFormat.Format64bppArgb
                    End If
            End Select
            ' The GdPicture bitmap is created over the DIB's own width, height, pitch and bit
            ' pointer, using the PixelFormat chosen above.
            gdRaw = CreateBitmapFromScan0(GDIMGPLUG_GetWidth(dib), GDIMGPLUG_GetHeight(dib), GDIMGPLUG_GetPitch(dib), Pixfmt, GDIMGPLUG_GetBits(dib), ImageID, False)
            If gdRaw = GdPictureStatus.OK Then
                ' Rows are flipped vertically for every source format except TIFF, JPEG, PNG, J2K
                ' and JP2.
                If Not (FromFormat = GDIMGPLUG_FORMAT.FIF_TIFF Or FromFormat = GDIMGPLUG_FORMAT.FIF_JPEG _
                     Or FromFormat = GDIMGPLUG_FORMAT.FIF_PNG Or FromFormat = GDIMGPLUG_FORMAT.FIF_J2K _
                     Or FromFormat = GDIMGPLUG_FORMAT.FIF_JP2) Then
                    GDPICTUREFILTERS_FlipY(GDIMGPLUG_GetBits(dib), GDIMGPLUG_GetHeight(dib), GDIMGPLUG_GetPitch(dib))
                End If
                ' invert 1bpp grayscale if ptr=0
                If bNeedInvert Then
                    Dim F As cFilters = New cFilters()
                    Dim rc As RECT = New RECT()
                    rc.LeftRect = 0
                    rc.Top = 0
                    GetWidth(ImageID, rc.RightRect)
                    GetHeight(ImageID, rc.Bottom)
                    Dim F2 = New cFilters()
                    F2.CheckLicense = False
                    Dim ignoredOutput As Double = 0
                    ' The invert runs over the full image rectangle read back from ImageID. A
                    ' second filter object is used with its license check turned off, and its
                    ' status becomes the function's result.
                    gdRaw = F2.ApplyFilter(GdPictureFilter.GdPictureFilterFastInvert, ImageID, 0, rc, FilterMatrix, 0, 0.5F, 1, 0, 0, 0, ignoredOutput)
                End If
                bitmap_sourcex = GDIMGPLUG_GetResolutionX(dib)
                bitmap_sourcey = GDIMGPLUG_GetResolutionY(dib)
                ' A resolution of 0 from the plugin is replaced by 72 on each axis independently.
                If bitmap_sourcex = 0 Then bitmap_sourcex = 72
                If bitmap_sourcey = 0 Then bitmap_sourcey = 72
                Dim xNew As Single, yNew As Single
                If CopyTags Then GdImgPlugTagsToGdiplusTags(ImageID, dib, xNew, yNew)
                ' When either tag-supplied value is positive and differs from the DIB's value,
                ' both tag values replace the DIB's values. Example: DIB 0,0 becomes 72,72, then
                ' tags report 300,300, so 300,300 is applied.
                If xNew > 0 And xNew <> bitmap_sourcex Or yNew > 0 And yNew <> bitmap_sourcey Then
                    bitmap_sourcex = xNew
                    bitmap_sourcey = yNew
                End If
                SetResolution(ImageID, bitmap_sourcex, bitmap_sourcey, True)
                ' The palette is written last, after the bitmap, the resolution and the tags are
                ' in place.
                If bNeedPaletteAffectation Then SetImagePaletteARGB(ImageID, PaletteARGB)
            Else
                If dibNew <> Nothing AndAlso dibNew <> dib Then GDIMGPLUG_Unload(dibNew)
            End If
        Else
            gdRaw = GdPictureStatus.UnknownImageFormat
            If dibNew <> Nothing AndAlso dibNew <> dib Then GDIMGPLUG_Unload(dibNew)
        End If
        GdImgPlugDibToGdPictureImage = gdRaw
    End Function

    ''' <summary>
    ''' Decodes one JBIG2 page into a new 1bpp bitmap. A non-zero result from the plugin's page
    ''' select gives GenericError. The bitmap is created empty, with stride 0 and no buffer, and the
    ''' page data is then copied in row by row.
    ''' </summary>
    Friend Function JB2ToGdPictureImage(ByRef img As IntPtr, ByRef ImageID As Integer, pageNo As Integer) As GdPictureStatus
        Dim bNeedPaletteAffectation As Boolean = True
        Dim srcResX, srcResY As Single
        Dim rslt As GdPictureStatus
        Dim FilterMatrix As Matrix3x3xFilter
        If GDIMGPLUG_JB2_SelectPage(img, pageNo) = 0 Then
            rslt = CreateBitmapFromScan0(GDIMGPLUG_JB2PDF_GetImageWidth(img), GDIMGPLUG_JB2PDF_GetImageHeight(img), 0, PixelFormat.Format1bppIndexed, Nothing, ImageID, False)
            If rslt = GdPictureStatus.OK Then
                Dim scanLines() As IntPtr = GetScanLines(ImageID)
                Dim ptr As IntPtr = GDIMGPLUG_JB2PDF_GetImageData(img)
                Dim stride As Integer = GDIMGPLUG_JB2PDF_GetImageStride(img)
                Dim uIndex As New IntPtr
                ' Each row copies stride bytes from the plugin buffer at offset row index times
                ' stride. Example: a stride of 200 puts row 3 at byte 600. The loop stops at the
                ' first failed copy.
                For idT As Integer = 0 To GDIMGPLUG_JB2PDF_GetImageHeight(img) - 1
                    uIndex = New IntPtr(ptr.ToInt64() + idT * stride)
                    rslt = CopyMemory(scanLines(idT), uIndex, stride)
                    If rslt <> GdPictureStatus.OK Then Exit For
                Next
                If rslt = GdPictureStatus.OK Then
                    srcResX = GDIMGPLUG_JB2PDF_GetImageHorizontalResolution(img)
                    srcResY = GDIMGPLUG_JB2PDF_GetImageVerticalResolution(img)
                    ' Resolution is set only when both axes are positive; otherwise the bitmap
                    ' keeps whatever it was created with.
                    If srcResX > 0 And srcResY > 0 Then SetResolution(ImageID, srcResX, srcResY, True)
                    Dim rc As RECT = New RECT()
                    rc.LeftRect = 0
                    rc.Top = 0
                    rc.RightRect = GDIMGPLUG_JB2PDF_GetImageWidth(img)
                    rc.Bottom = GDIMGPLUG_JB2PDF_GetImageHeight(img)
                    Dim F As New cFilters()
                    F.CheckLicense = False
                    Dim ignoredOutput As Double
                    ' Every successful page is fully inverted before returning, and the invert
                    ' status becomes the result.
                    rslt = F.ApplyFilter(GdPictureFilter.GdPictureFilterFastInvert, ImageID, 0, rc, FilterMatrix, 0, 0.5F, 1, 0, 0, 0, ignoredOutput)
                Else
                    ' After a failed row copy, the partly filled image is disposed and ImageID is
                    ' reset to 0, so the caller gets no image handle.
                    DisposeImage(ImageID)
                    ImageID = 0
                End If
            End If
        Else
            rslt = GdPictureStatus.GenericError
        End If
        JB2ToGdPictureImage = rslt
    End Function

    ''' <summary>
    ''' Builds a new plugin DIB from a GdPicture image of 32bpp or less. Deeper formats give
    ''' UnsupportedPixelFormat with dib left Nothing. The caller owns the returned DIB.
    ''' </summary>
    Friend Function GdPictureImageToGdImgPlugDib(ByRef dib As IntPtr, ImageID As Integer, Optional ByVal flipForMultipage As Boolean = False) As GdPictureStatus
        Dim Scan0Ptr As IntPtr
        Dim j As Integer
        Dim ImageHeight As Integer, ImagePixelFormat As Integer
        Dim dib32 As IntPtr
        Dim PixelFormat As PixelFormat
        Dim PaletteARGB As New ColorPaletteARGB()
        Dim bIs32BppRgb As Boolean
        Dim StrideDest As Integer, ImageWidth As Integer
        dib = Nothing
        GetGdPictureImagePixelFormat(ImageID, PixelFormat)
        ImagePixelFormat = BitDepthFromPixelFormat(PixelFormat)
        GetHeight(ImageID, ImageHeight)
        GetWidth(ImageID, ImageWidth)
        If ImagePixelFormat <= 32 Then
            GdPictureImageToGdImgPlugDib = GetScan0(ImageID, Scan0Ptr, True)
        Else
            GdPictureImageToGdImgPlugDib = GdPictureStatus.UnsupportedPixelFormat
        End If
        If GdPictureImageToGdImgPlugDib = GdPictureStatus.OK Then
            PaletteARGB.Initialize()
            GetImageStride(ImageID, StrideDest)
            ' Scan0 is locked only for the duration of the raw-bits conversion. The last argument
            ' is 0 when flipForMultipage is set and 1 otherwise.
            GlobalLock(Scan0Ptr)
            dib = GDIMGPLUG_ConvertFromRawBits(Scan0Ptr, ImageWidth, ImageHeight, StrideDest, ImagePixelFormat, 0, 0, 0, IIf(flipForMultipage, 0, 1))
            GlobalUnlock(Scan0Ptr)
            If dib <> Nothing Then
                ' For indexed images, the palette is copied across and every entry with alpha 0 is
                ' passed, in order, to SetTransparentIndex.
                If ImagePixelFormat <= 8 Then
                    If GetImagePaletteARGB(ImageID, PaletteARGB) = GdPictureStatus.OK Then
                        GDIMGPLUG_SetPalette(dib, ToPluginColors(PaletteARGB.Entries))
                        For j = 0 To PaletteARGB.Count - 1
                            If PaletteARGB.Entries(j).Alpha = 0 Then
                                GDIMGPLUG_SetTransparentIndex(dib, j)
                            End If
                        Next j
                    End If
                End If
                bIs32BppRgb = False
                If PixelFormat = PixelFormat.Format32bppRgb Then bIs32BppRgb = True
                If PixelFormat = PixelFormat.Format32bppArgb Or PixelFormat = PixelFormat.Format32bppPArgb Then
                    ' 32bpp ARGB and PARGB images count as RGB when the plugin finds no
                    ' transparency in the new DIB. 32bpp RGB always does. Both are then narrowed
                    ' to 24 bits.
                    bIs32BppRgb = GDIMGPLUG_IsTransparent(dib) = 0
                End If
                If bIs32BppRgb Then
                    dib32 = GDIMGPLUG_ConvertTo24Bits(dib)
                    ' The 32-bit DIB is only replaced when the 24-bit conversion succeeds;
                    ' otherwise it is returned as is.
                    If dib32 <> Nothing Then
                        GDIMGPLUG_Unload(dib)
                        dib = dib32
                    End If
                End If
                ' Copy Tags
                GdiPlusTagsToGdImgPlug(ImageID, dib)
            Else
                ' A null DIB from the raw-bits conversion is reported as OutOfMemory.
                GdPictureImageToGdImgPlugDib = GdPictureStatus.OutOfMemory
            End If
        End If
    End Function

    ''' <summary>
    ''' Copies plugin metadata onto the image descriptor of ImageID. nXRes and nYRes are passed
    ''' through to ApplyGdImgPlugTags for each EXIF, GPS and XMP group, so resolution tags can reach
    ''' the caller. If the descriptor is not found, nothing happens.
    ''' </summary>
    Private Sub GdImgPlugTagsToGdiplusTags(ImageID As Integer, dib As IntPtr, ByRef nXRes As Single, ByRef nYres As Single)
        Dim ImgMgr As GdPictureBitmapDescriptor
        Dim Item As Integer, de As Integer
        ' TagArray starts with one element and is refilled by each metadata query. Each group is
        ' processed only when its query returns a count above zero.
        Dim TagArray() As FITAG = New FITAG(0) {}
        ImgMgr = oImgManager.GetGdPictureImage(ImageID, False)
        If ImgMgr Is Nothing Then Exit Sub
        ' Convert Iptc tags from GDIMGPLUG to GdPicture
        If GDIMGPLUG_GetAllMetadataTags2(GDIMGPLUG_MDMODEL.FIMD_IPTC, dib, TagArray) > 0 Then
            ' The IPTC count comes from the array bounds after the query, and the descriptor's
            ' IPTC array is resized to match before the loop fills it.
            de = UBound(TagArray) - LBound(TagArray) + 1
            ReDim ImgMgr.IPTC(de - 1)
            ImgMgr.IPTCcount = de
            Dim ptr As IntPtr
            For Item = 0 To de - 1
                ImgMgr.IPTC(Item).ID = TagArray(Item).ID
                ImgMgr.IPTC(Item).Length = TagArray(Item).Length
                ImgMgr.IPTC(Item).type = TagArray(Item).type
                ImgMgr.IPTC(Item).Count = TagArray(Item).Count
                If TagArray(Item).Length > 0 Then
                    ' Each tag value is copied first into an unmanaged buffer, then into a managed
                    ' byte array. The buffer is freed whether or not the copy succeeded, and
                    ' ValueB stays unset if it failed. Tags with zero length get no value bytes.
                    ptr = Marshal.AllocHGlobal(TagArray(Item).Length)
                    If CopyMemory(ptr, TagArray(Item).value, TagArray(Item).Length) = GdPictureStatus.OK Then
                        ReDim ImgMgr.IPTC(Item).ValueB(TagArray(Item).Length - 1)
                        Marshal.Copy(ptr, ImgMgr.IPTC(Item).ValueB, 0, TagArray(Item).Length)
                    End If
                    Marshal.FreeHGlobal(ptr)
                End If
            Next Item
        End If
        ' Convert Exif tags from GDIMGPLUG to GdPicture
        If GDIMGPLUG_GetAllMetadataTags2(GDIMGPLUG_MDMODEL.FIMD_EXIF_EXIF, dib, TagArray) > 0 Then
            ApplyGdImgPlugTags(ImageID, TagArray, nXRes, nYres)
        End If
        ' Convert Gps tags from GDIMGPLUG to GdPicture
        If GDIMGPLUG_GetAllMetadataTags2(GDIMGPLUG_MDMODEL.FIMD_EXIF_GPS, dib, TagArray) > 0 Then
            ApplyGdImgPlugTags(ImageID, TagArray, nXRes, nYres)
        End If
        ' Convert Exif main tags from GDIMGPLUG to GdPicture
        If GDIMGPLUG_GetAllMetadataTags2(GDIMGPLUG_MDMODEL.FIMD_EXIF_MAIN, dib, TagArray) > 0 Then
            ApplyGdImgPlugTags(ImageID, TagArray, nXRes, nYres)
        End If
        ' Convert Xmp tags from GDIMGPLUG to GdPicture
        If GDIMGPLUG_GetAllMetadataTags2(GDIMGPLUG_MDMODEL.FIMD_XMP, dib, TagArray) > 0 Then
            ' The first XMP tag is stored under the XML packets tag ID, so it is applied as the
            ' image's XMP packet.
            TagArray(0).ID = Tags.TagXMLPackets
            ApplyGdImgPlugTags(ImageID, TagArray, nXRes, nYres)
        End If
        If GDIMGPLUG_HasICCProfile(dib) = 1 Then
            ' The ICC profile is stored only when the plugin reports exactly 1 for HasICCProfile.
            ' Its data is passed by reference as an ASCII-typed tag, with the length reported by
            ' the plugin.
            TagsSetValueRef(ImageID, Tags.TagICCProfile, TagType.TagTypeASCII, GDIMGPLUG_GetICCProfileLength(dib), GDIMGPLUG_GetICCProfileData(dib), False)
        End If
    End Sub

End Module
End Namespace
