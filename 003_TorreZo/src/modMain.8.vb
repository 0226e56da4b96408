' Loads multi-page and single-page images into the descriptor table m_arGdPictureBitmap and
' converts pixels and metadata between GDI+ bitmaps and the image plug-in's DIBs.
' LoadFromFileGdImgPlugCodec either keeps an open multi-page handle for read-only access or
' converts each page with GdImgPlugDibToGdPictureImage and encodes it into a per-page stream.
' CreateEditableMultiPageFromGDIPImage does the same for a multi-frame GDI+ bitmap.
' GdImgPlugDibToGdPictureImage reduces a DIB's type and depth, builds a bitmap over its bits, then
' applies orientation, tags, resolution and palette; GdPictureImageToGdImgPlugDib and
' GdiPlusTagsToGdImgPlug go the other way. GetImageIDX maps a handle to its slot for nearly every
' routine here, and a container's page arrays must be sized and IdxSelectedBitmap reset before a
' page is selected.
Imports System.Drawing

Partial Module modMain

    ''' <summary>
    ''' Builds a multi-page descriptor from a GDI+ TIFF or GIF bitmap. In read-only mode the source
    ''' bitmap becomes nImage and only per-page metadata is filled. Otherwise a new descriptor is
    ''' created, each frame that can be selected and saved is encoded into BitmapStreams, and the
    ''' source bitmap is disposed, so the caller must not use nGdPictureBitmap afterwards. Returns
    ''' UnknownImageFormat and disposes nImage when no frame could be stored.
    ''' </summary>
    Private Function CreateEditableMultiPageFromGDIPImage(bReadOnlyOpen As Boolean, ByRef nImage As Int32, nGdPictureBitmap As Int32, ImageFormat As DocumentFormat, nImageCount As Int32, sImagePath As String) As GdPictureStatus
        Dim nIDX As Int32
        Dim i As Int32
        Dim enumResult As GdPictureStatus
        ' arFrameDelay starts with one element; the return value of GifGetFrameDelayGdip, not this
        ' size, bounds the loop that reads it.
        Dim arFrameDelay(0) As Int32
        Dim lCounter As Int32

        If bReadOnlyOpen Then
            ' Read-only mode reuses the source bitmap's handle and descriptor, so no pixels are
            ' copied.
            nImage = nGdPictureBitmap
            nIDX = GetImageIDX(nImage)
        Else
            ' The return value is used as the descriptor index for everything below.
            nIDX = CreateGdPictureBitmap(nImage, Nothing, ImageFormat, sImagePath, PixelSource.UnknownSource)
        End If

        With m_arGdPictureBitmap(nIDX)
            ' All five page arrays are sized to nImageCount, so index i addresses the same page in
            ' each; a count of 0 gives ReDim(-1), which makes the arrays empty.
            .MultiBitmap.BitmapCount = nImageCount

            ReDim .MultiBitmap.BitmapHandle(nImageCount - 1)

            ReDim .MultiBitmap.BitmapStreams(nImageCount - 1)
            ReDim .MultiBitmap.bpp(nImageCount - 1)
            ReDim .MultiBitmap.FrameDelay(nImageCount - 1)
            ReDim .MultiBitmap.FrameDisposal(nImageCount - 1)

            Select Case ImageFormat
                Case DocumentFormat.DocumentFormatTIFF
                    .IsMultiBitmapTiff = True

                Case DocumentFormat.DocumentFormatGIF

                    ' Copies only delays that the GIF reports and the container has room for. With
                    ' 3 reported delays and nImageCount 5, frames 3 and 4 keep 0 here and get 25
                    ' in the next loop; a sixth reported delay would be dropped.
                    For i = 0 To GifGetFrameDelayGdip(nGdPictureBitmap, arFrameDelay) - 1
                        If i < .MultiBitmap.BitmapCount Then
                            .MultiBitmap.FrameDelay(i) = arFrameDelay(i)
                        End If
                    Next
                    For i = 0 To nImageCount - 1
                        If .MultiBitmap.FrameDelay(i) <= 0 Then .MultiBitmap.FrameDelay(i) = 25
                        .MultiBitmap.FrameDisposal(i) = -1
                    Next
                    Erase arFrameDelay
                    .MultiBitmap.LoopCount = GifGetLoopCountGdip(nGdPictureBitmap)
                    .MultiBitmap.UserComment = GifGetUserCommentGdip(nGdPictureBitmap)
                    .IsMultiBitmapGif = True

            End Select

            ' GetImageIDX follows IdxSelectedBitmap only when it is 0 or more, so -1 means no page
            ' is selected until the selection below runs.
            .MultiBitmap.IdxSelectedBitmap = -1

            If bReadOnlyOpen Then

                ' Nothing is decoded or streamed in read-only mode: BitmapStreams stays empty and
                ' the first page is selected on the reused bitmap through nImage.
                .MultiBitmap.IsReadOnly = True
                Select Case ImageFormat
                    Case DocumentFormat.DocumentFormatTIFF
                        TiffSelectPage(nImage, 0)
                    Case DocumentFormat.DocumentFormatGIF
                        GifSelectFrame(nImage, 0)
                End Select

            Else

                ' lCounter counts the frames actually stored; a frame that fails to select or save
                ' keeps bpp 0 but does not stop the loop.
                lCounter = 0

                For i = 0 To nImageCount - 1
                    Select Case ImageFormat
                        Case DocumentFormat.DocumentFormatTIFF
                            enumResult = TiffSelectPageGdip(nGdPictureBitmap, i)
                        Case DocumentFormat.DocumentFormatGIF
                            enumResult = GifSelectFrameGdip(nGdPictureBitmap, i)
                    End Select

                    If enumResult = GdPictureStatus.OK Then
                        Select Case ImageFormat
                            Case DocumentFormat.DocumentFormatTIFF
                                ' TIFF pages are re-encoded as TIFF with the option 2 passed
                                ' through to SaveAsStream, while GIF frames are stored as PNG
                                ' rather than GIF.
                                enumResult = SaveAsStream(nGdPictureBitmap, .MultiBitmap.BitmapStreams(i), DocumentFormat.DocumentFormatTIFF, 2, True, True)
                            Case DocumentFormat.DocumentFormatGIF
                                enumResult = SaveAsStream(nGdPictureBitmap, .MultiBitmap.BitmapStreams(i), DocumentFormat.DocumentFormatPNG, 0, True, True)
                        End Select
                        If enumResult = GdPictureStatus.OK Then
                            lCounter = lCounter + 1
                            ' bpp is read after the save, from the frame currently selected in the
                            ' source bitmap.
                            .MultiBitmap.bpp(i) = GetIntPixelFormat3(nGdPictureBitmap)
                        End If
                    End If
                Next

                ' The source bitmap is released only after the loop, because every iteration
                ' selects and saves from it.
                DisposeImage(nGdPictureBitmap)

                Select Case ImageFormat
                    Case DocumentFormat.DocumentFormatTIFF
                        TiffSelectPage(.BitmapHandle, 0)
                    Case DocumentFormat.DocumentFormatGIF
                        GifSelectFrame(.BitmapHandle, 0)
                End Select

                ' With no frame stored, the container is disposed and the status reports an
                ' unknown format; partial success keeps the container with its failed slots.
                If lCounter = 0 Then
                    CreateEditableMultiPageFromGDIPImage = GdPictureStatus.UnknownImageFormat
                    DisposeImage(nImage)
                End If

            End If


        End With

    End Function

    ''' <summary>
    ''' Opens a file through the image plug-in for formats other than GIF, BMP and PNG. When the
    ''' loader sets success, it builds a multi-page descriptor (flagged as TIFF or GIF for those
    ''' formats) that is either read-only or has each page stored as a stream. Otherwise the single
    ''' loaded DIB is converted into nImage. Returns OutOfMemory when the loader gives no DIB.
    ''' </summary>
    Private Function LoadFromFileGdImgPlugCodec(ByRef nImage As Int32, sImagePath As String, bICM As Boolean,
                                                bOpenMultipageTiffAsReadOnly As Boolean, bOpenMultipageGifAsReadOnly As Boolean) As GdPictureStatus
        Dim success As Boolean
        Dim dontLoadDib As Boolean
        Dim nDib As IntPtr = Nothing
        Dim ptrCurrentPageDib As IntPtr
        Dim nDibCopy As IntPtr
        Dim page_count As Int32
        Dim nNewGdPictureBitmap As Int32
        Dim nPageImage As Int32
        Dim nPage As Int32
        Dim enumResult As GdPictureStatus
        Dim bReadOnlyOpen As Boolean

        Dim nFif As Int32 = modgdimgplug._GDIMGPLUG_GetFileType(sImagePath)
        ' Negative file types are rejected together with GIF, BMP and PNG, and all of them end
        ' with UnknownImageFormat.
        If nFif <> modgdimgplug.GDIMGPLUG_FORMAT.FIF_GIF _
            And nFif <> modgdimgplug.GDIMGPLUG_FORMAT.FIF_BMP _
            And nFif <> modgdimgplug.GDIMGPLUG_FORMAT.FIF_PNG _
            And nFif >= 0 Then

            ' success is set through its ByRef argument and decides below between the multi-page
            ' and single-DIB paths; nDib comes back as the handle kept on the descriptor as
            ' FileHandle.
            ptrCurrentPageDib = modgdimgplug.GDIMGPLUG_Loader(nFif, sImagePath, success, bICM, nDib)

            If Not ptrCurrentPageDib = Nothing Then

                Dim ImageFormat As DocumentFormat
                ImageFormat = modgdimgplug.GdImgPlugFormatToDocumentFormat(nFif)

                If success Then

                    Select Case nFif

                        Case modgdimgplug.GDIMGPLUG_FORMAT.FIF_GIF
                            ' Only GIF and TIFF honour the read-only flags; any other format on
                            ' this path leaves bReadOnlyOpen False and is converted page by page.
                            bReadOnlyOpen = bOpenMultipageGifAsReadOnly

                        Case modgdimgplug.GDIMGPLUG_FORMAT.FIF_TIFF
                            bReadOnlyOpen = bOpenMultipageTiffAsReadOnly

                    End Select

                    ' Read-only descriptors are tagged with the plug-in DIB as their pixel source,
                    ' and editable ones with an unknown source.
                    nNewGdPictureBitmap = CreateGdPictureBitmap(nImage, Nothing, ImageFormat, sImagePath, CInt(IIf(bReadOnlyOpen, PixelSource.GdImgPlugDibBitmap, PixelSource.UnknownSource)))

                    With m_arGdPictureBitmap(nNewGdPictureBitmap)
                        .FileHandle = nDib
                        .MultiBitmap.IsReadOnly = bReadOnlyOpen

                        Select Case nFif
                            Case modgdimgplug.GDIMGPLUG_FORMAT.FIF_GIF
                                .IsMultiBitmapGif = True
                            Case modgdimgplug.GDIMGPLUG_FORMAT.FIF_TIFF
                                .IsMultiBitmapTiff = True
                        End Select

                        ' The page count read from the multi-page handle sizes all five page
                        ' arrays, so page n maps to slot n in each.
                        page_count = modgdimgplug.GDIMGPLUG_GetPageCount(ptrCurrentPageDib)
                        .MultiBitmap.BitmapCount = page_count
                        ReDim .MultiBitmap.BitmapHandle(page_count - 1)
                        ReDim .MultiBitmap.BitmapStreams(page_count - 1)
                        ReDim .MultiBitmap.bpp(page_count - 1)
                        ReDim .MultiBitmap.FrameDelay(page_count - 1)
                        ReDim .MultiBitmap.FrameDisposal(page_count - 1)


                        .MultiBitmap.IdxSelectedBitmap = -1

                        If bReadOnlyOpen Then

                            ' The multi-page handle stays open and is stored on the descriptor; no
                            ' page is decoded here.
                            .GdImgPlugDibBitmap = ptrCurrentPageDib

                            Select Case nFif
                                Case modgdimgplug.GDIMGPLUG_FORMAT.FIF_GIF
                                    GifSelectFrame(nImage, 0)
                                Case modgdimgplug.GDIMGPLUG_FORMAT.FIF_TIFF
                                    TiffSelectPage(nImage, 0)
                            End Select

                        Else

                            Dim pageCounter As Int32 = 0

                            For nPage = 0 To page_count - 1

                                ' Each page is locked from the multi-page handle and has to be
                                ' released before the handle is closed after the loop.
                                nDibCopy = modgdimgplug.GDIMGPLUG_LockPage(ptrCurrentPageDib, nPage)

                                If Not nDibCopy = Nothing Then

                                    dontLoadDib = False

                                    ' nLockedPage remembers the locked pointer because the
                                    ' conversion takes nDibCopy ByRef. When it converts the page,
                                    ' for example from 16 bpp to 24 bpp, it unlocks the original
                                    ' itself and returns the new DIB in nDibCopy.
                                    Dim nLockedPage As IntPtr = nDibCopy
                                    enumResult = GdImgPlugDibToGdPictureImage(nDibCopy, nPageImage, dontLoadDib, True, ptrCurrentPageDib, True, True)

                                    If enumResult = GdPictureStatus.OK Then

                                        Select Case nFif
                                            Case modgdimgplug.GDIMGPLUG_FORMAT.FIF_GIF
                                                enumResult = SaveAsStream(nPageImage, .MultiBitmap.BitmapStreams(nPage), DocumentFormat.DocumentFormatPNG, 0, True, True)
                                            Case modgdimgplug.GDIMGPLUG_FORMAT.FIF_TIFF
                                                enumResult = SaveAsStream(nPageImage, .MultiBitmap.BitmapStreams(nPage), DocumentFormat.DocumentFormatTIFF, 2, True, True)
                                        End Select

                                        ' The page image is needed only to produce the stream, so
                                        ' it is disposed right after saving.
                                        DisposeImage(nPageImage)

                                    End If

                                    If enumResult = GdPictureStatus.OK Then
                                        pageCounter += 1
                                        ' bpp is read from nDibCopy after conversion, so a 16 bpp
                                        ' page is recorded as 24.
                                        .MultiBitmap.bpp(nPage) = modgdimgplug.GDIMGPLUG_GetBPP(nDibCopy)
                                    End If


                                    ' If the pointer is still the locked one, it is unlocked back
                                    ' into the multi-page handle; a replacement DIB was allocated
                                    ' by the conversion and is unloaded instead.
                                    If nDibCopy = nLockedPage Then
                                        modgdimgplug.GDIMGPLUG_UnlockPage(ptrCurrentPageDib, nDibCopy, Nothing)
                                    Else
                                        modgdimgplug.GDIMGPLUG_Unload(nDibCopy)
                                    End If

                                Else

                                    ' A page that cannot be locked sets GenericError, and the loop
                                    ' goes on with the next page.
                                    enumResult = GdPictureStatus.GenericError

                                End If

                            Next

                            ' Once the handle is closed, all page data the editable descriptor
                            ' keeps is in BitmapStreams.
                            modgdimgplug.GDIMGPLUG_CloseMultiBitmap(ptrCurrentPageDib, Nothing)

                            Select Case ImageFormat
                                Case DocumentFormat.DocumentFormatTIFF
                                    TiffSelectPage(.BitmapHandle, Nothing)
                                Case DocumentFormat.DocumentFormatGIF
                                    GifSelectFrame(.BitmapHandle, Nothing)
                            End Select


                            ' enumResult holds the outcome of the last page only. The image is
                            ' therefore disposed when that page failed or when no page was stored,
                            ' and an OK status with zero pages becomes UnknownImageFormat.
                            If pageCounter = 0 Or enumResult <> GdPictureStatus.OK Then
                                If enumResult = GdPictureStatus.OK Then
                                    enumResult = GdPictureStatus.UnknownImageFormat
                                End If
                                DisposeImage(nImage)
                            End If

                        End If
                    End With

                Else

                    ' Single-DIB path: the DIB is converted unlocked, tags are copied, and the
                    ' orientation tag is checked only for TIFF files. The conversion may replace
                    ' ptrCurrentPageDib with a converted DIB, and that DIB is the one released or
                    ' attached below.
                    enumResult = GdImgPlugDibToGdPictureImage(ptrCurrentPageDib, nImage, dontLoadDib, False, Nothing, True, (nFif = modgdimgplug.GDIMGPLUG_FORMAT.FIF_TIFF))

                    ' dontLoadDib True means no bitmap was built over the DIB, so it is freed;
                    ' otherwise the image keeps the DIB as its pixel source.
                    If dontLoadDib Then
                        modgdimgplug.GDIMGPLUG_Unload(ptrCurrentPageDib)
                    Else
                        If GetImageIDX(nImage) <> -1 Then AddGdImgPlugDibBitmap(nImage, ptrCurrentPageDib)
                    End If

                    ' Records the plug-in's document format on the new image.
                    If GetImageIDX(nImage) <> -1 Then ForceBitmapFormat(nImage, ImageFormat)

                End If
            Else
                enumResult = GdPictureStatus.OutOfMemory
            End If

        Else
            enumResult = GdPictureStatus.UnknownImageFormat
        End If

        Return enumResult
    End Function

    ''' <summary>
    ''' Turns a plug-in DIB into an image. It first reduces pixel types and depths to ones it can
    ''' map to a GDI+ pixel format, then builds a bitmap over the DIB's bits and applies
    ''' orientation, tags, resolution and palette. Whenever a conversion succeeds, the original DIB
    ''' is unlocked (if it was a locked page) or unloaded, and dib is replaced. bRemoveDib tells the
    ''' caller whether the DIB may be released (True) or must stay with the image (False).
    ''' </summary>
    Private Function GdImgPlugDibToGdPictureImage(ByRef dib As IntPtr, ByRef nImage As Int32, ByRef bRemoveDib As Boolean, bIsLockedDib As Boolean,
                                                  nLockedDibSource As IntPtr, CopyTags As Boolean, CheckOrientationTag As Boolean) As GdPictureStatus

        Dim NewDib As IntPtr
        Dim BPP As Int32
        Dim ColorType As modgdimgplug.GDIMGPLUG_COLOR_TYPE
        Dim ImageType As modgdimgplug.GDIMGPLUG_TYPE
        Dim PixelFormat As Imaging.PixelFormat
        Dim nPhotometric As Int32
        Dim nXRes, nYres As Single
        Dim GdPicturePalette As modTypes.ColorPalette
        Dim GdPicturePaletteARGB As modTypes.ColorPaletteARGB
        Dim bSetPaletteARGB As Boolean
        Dim bProcessOrientationTag As Boolean
        Dim enumResult As GdPictureStatus

        GdPicturePaletteARGB = New modTypes.ColorPaletteARGB
        GdPicturePalette = New modTypes.ColorPalette

        bSetPaletteARGB = False
        bProcessOrientationTag = True

        ' Resolution is read before any conversion replaces the DIB; the tag copy may update it,
        ' and it is applied near the end.
        nXRes = CSng(modgdimgplug.GDIMGPLUG_GetResolutionX(dib))
        nYres = CSng(modgdimgplug.GDIMGPLUG_GetResolutionY(dib))

        BPP = modgdimgplug.GDIMGPLUG_GetBPP(dib)
        ColorType = CType(modgdimgplug.GDIMGPLUG_GetColorType(dib), modgdimgplug.GDIMGPLUG_COLOR_TYPE)

        ImageType = CType(modgdimgplug.GDIMGPLUG_GetImageType(dib), modgdimgplug.GDIMGPLUG_TYPE)

        Select Case ImageType
            Case modgdimgplug.GDIMGPLUG_TYPE.FIT_RGB16, modgdimgplug.GDIMGPLUG_TYPE.FIT_RGBF, modgdimgplug.GDIMGPLUG_TYPE.FIT_RGBAF
                ' 16-bit RGB and floating-point RGB or RGBA images go through
                ' GDIMGPLUG_TmoReinhard05 into a new DIB whose depth is read back.
                NewDib = modgdimgplug.GDIMGPLUG_TmoReinhard05(dib, 0, 0)

                ' If a conversion returns Nothing, the original DIB and its BPP are kept and go on
                ' to the depth mapping.
                If Not NewDib = Nothing Then

                    If bIsLockedDib Then
                        modgdimgplug.GDIMGPLUG_UnlockPage(nLockedDibSource, dib, Nothing)
                        bIsLockedDib = False
                    Else
                        modgdimgplug.GDIMGPLUG_Unload(dib)
                    End If

                    dib = NewDib
                    BPP = modgdimgplug.GDIMGPLUG_GetBPP(NewDib)

                End If
            Case modgdimgplug.GDIMGPLUG_TYPE.FIT_UINT16
                NewDib = modgdimgplug.GDIMGPLUG_ConvertToGreyscale(dib)
                If Not NewDib = Nothing Then

                    If bIsLockedDib Then
                        modgdimgplug.GDIMGPLUG_UnlockPage(nLockedDibSource, dib, Nothing)
                        bIsLockedDib = False
                    Else
                        modgdimgplug.GDIMGPLUG_Unload(dib)
                    End If

                    dib = NewDib
                    BPP = modgdimgplug.GDIMGPLUG_GetBPP(NewDib)

                End If
            Case modgdimgplug.GDIMGPLUG_TYPE.FIT_BITMAP

                ' An 8 bpp bitmap with transparency entries is widened to 32 bits; without them it
                ' stays 8 bpp with its palette.
                If BPP = 8 Then
                    If modgdimgplug.GDIMGPLUG_GetTransparencyCount(dib) > 0 Then
                        NewDib = modgdimgplug.GDIMGPLUG_ConvertTo32Bits(dib)
                        If Not NewDib = Nothing Then

                            If bIsLockedDib Then
                                modgdimgplug.GDIMGPLUG_UnlockPage(nLockedDibSource, dib, Nothing)
                                bIsLockedDib = False
                            Else
                                modgdimgplug.GDIMGPLUG_Unload(dib)
                            End If

                            dib = NewDib
                            BPP = 32

                        End If
                    End If
                ElseIf BPP = 16 Then
                    ' 16-bit colour (5-5-5 or 5-6-5) is widened to 24 bits.
                    NewDib = modgdimgplug.GDIMGPLUG_ConvertTo24Bits(dib)
                    If Not NewDib = Nothing Then

                        If bIsLockedDib Then
                            modgdimgplug.GDIMGPLUG_UnlockPage(nLockedDibSource, dib, Nothing)
                            bIsLockedDib = False
                        Else
                            modgdimgplug.GDIMGPLUG_Unload(dib)
                        End If

                        dib = NewDib
                        BPP = 24

                    End If
                End If

            Case Else
                ' Any other image type is converted with GDIMGPLUG_ConvertToType and its new depth
                ' read back.
                NewDib = modgdimgplug.GDIMGPLUG_ConvertToType(dib, 1, 1)

                If Not NewDib = Nothing Then

                    If bIsLockedDib Then
                        modgdimgplug.GDIMGPLUG_UnlockPage(nLockedDibSource, dib, Nothing)
                        bIsLockedDib = False
                    Else
                        modgdimgplug.GDIMGPLUG_Unload(dib)
                    End If

                    dib = NewDib
                    BPP = modgdimgplug.GDIMGPLUG_GetBPP(NewDib)

                End If

        End Select

        ' Depths outside 1 to 64 end in UnknownImageFormat with bRemoveDib True, so the caller
        ' frees the DIB.
        If BPP > 0 And BPP <= 64 Then

            Select Case BPP
                Case 1
                    PixelFormat = Imaging.PixelFormat.Format1bppIndexed
                    nPhotometric = modgdimgplug.GDIMGPLUG_GetPhotoMetric(dib)
                    ' For a photometric value of 0 the bits are inverted in place, and a fixed
                    ' palette with black at index 0 and white at index 1 replaces the DIB's own.
                    If nPhotometric = 0 Then
                        modgdimgplug.GDIMGPLUG_Invert(dib)
                        GdPicturePaletteARGB.Initialize()
                        With GdPicturePaletteARGB
                            .Count = 2
                            .flags = Imaging.PaletteFlags.Halftone
                            .Entries(0).Alpha = 255
                            .Entries(0).Red = 0
                            .Entries(0).Green = 0
                            .Entries(0).Blue = 0

                            .Entries(1).Alpha = 255
                            .Entries(1).Red = 255
                            .Entries(1).Green = 255
                            .Entries(1).Blue = 255
                        End With
                    Else
                        GdPicturePaletteARGB = modgdimgplug.GDIMGPLUG_GetPaletteARGB(dib)
                    End If
                    bSetPaletteARGB = True
                Case 4
                    PixelFormat = Imaging.PixelFormat.Format4bppIndexed
                    GdPicturePaletteARGB = modgdimgplug.GDIMGPLUG_GetPaletteARGB(dib)
                    bSetPaletteARGB = True
                Case 8
                    PixelFormat = Imaging.PixelFormat.Format8bppIndexed
                    GdPicturePaletteARGB = modgdimgplug.GDIMGPLUG_GetPaletteARGB(dib)
                    bSetPaletteARGB = True
                Case 16
                    PixelFormat = Imaging.PixelFormat.Format16bppGrayScale
                Case 24
                    PixelFormat = Imaging.PixelFormat.Format24bppRgb
                Case 32
                    ' Alpha is kept only when the plug-in reports an RGBA colour type; other 32
                    ' bpp DIBs become 32bppRgb, whose fourth byte GDI+ ignores.
                    If ColorType = modgdimgplug.GDIMGPLUG_COLOR_TYPE.FIC_RGBALPHA Then
                        PixelFormat = Imaging.PixelFormat.Format32bppArgb
                    Else
                        PixelFormat = Imaging.PixelFormat.Format32bppRgb
                    End If
                Case 48
                    ' For 48 and 64 bpp, the DIB's pitch is compared with GetStrideNext32 for a 24
                    ' or 32 bpp row of the same width; on a match the buffer is wrapped as
                    ' 24bppRgb or 32bppArgb instead of the wider format.
                    If GetStrideNext32(modgdimgplug.GDIMGPLUG_GetWidth(dib), 24) = modgdimgplug.GDIMGPLUG_GetPitch(dib) Then
                        PixelFormat = Imaging.PixelFormat.Format24bppRgb
                    Else
                        PixelFormat = Imaging.PixelFormat.Format48bppRgb
                    End If

                Case 64
                    If GetStrideNext32(modgdimgplug.GDIMGPLUG_GetWidth(dib), 32) = modgdimgplug.GDIMGPLUG_GetPitch(dib) Then
                        PixelFormat = Imaging.PixelFormat.Format32bppArgb
                    Else
                        PixelFormat = Imaging.PixelFormat.Format64bppArgb
                    End If
            End Select

            ' The bitmap is created over the DIB's own bits from GetBits, which is why later flips
            ' of the DIB still change the image and the DIB has to outlive it.
            enumResult = CreateBitmapFromScan0(modgdimgplug.GDIMGPLUG_GetWidth(dib), modgdimgplug.GDIMGPLUG_GetHeight(dib), modgdimgplug.GDIMGPLUG_GetPitch(dib),
                                               PixelFormat, modgdimgplug.GDIMGPLUG_GetBits(dib), nImage, False, False)

            If enumResult = GdPictureStatus.OK Then

                ' Orientation is checked only when asked and for depths above 8 bpp; the first
                ' orientation tag found in the main EXIF model decides the flips.
                If CheckOrientationTag And BPP > 8 Then

                    Dim arFiTag(0) As modgdimgplug.FITAG
                    If modgdimgplug.GDIMGPLUG_GetAllMetadataTags2(modgdimgplug.GDIMGPLUG_MDMODEL.FIMD_EXIF_MAIN, dib, arFiTag) > 0 Then
                        Dim tag_index As Int32
                        For tag_index = 0 To arFiTag.Length - 1
                            If arFiTag(tag_index).ID = Tags.TagOrientation Then 'orientation
                                Dim ipOrientation As IntPtr = New IntPtr(arFiTag(tag_index).value)
                                ' The tag value is read as a 16-bit integer from the native
                                ' pointer held in the tag.
                                Dim nOrientation As Int32 = Runtime.InteropServices.Marshal.ReadInt16(ipOrientation)
                                ' Values 4 and 8 suppress the default vertical flip, and 3 and 7
                                ' replace it with a horizontal flip. Values 2 and 6 apply vertical
                                ' and horizontal flips now and suppress the default. 5 and any
                                ' other value leave the default in place.
                                Select Case nOrientation
                                    Case 4, 8
                                        bProcessOrientationTag = False

                                    Case 3, 7
                                        bProcessOrientationTag = False
                                        modgdimgplug.GDIMGPLUG_FlipHorizontal(dib)

                                    Case 2, 6
                                        bProcessOrientationTag = False
                                        modgdimgplug.GDIMGPLUG_FlipVertical(dib)
                                        modgdimgplug.GDIMGPLUG_FlipHorizontal(dib)

                                    Case 5
                                End Select
                                Exit For
                            End If
                        Next
                    End If

                End If

                ' Unless orientation handling took over, the DIB is flipped vertically. If that
                ' flip returns Nothing, the image gets Rotate180FlipX below instead, which is the
                ' same vertical flip done on the GDI+ side.
                Dim bIsFlippedvertical As Boolean = True
                If bProcessOrientationTag Then bIsFlippedvertical = (modgdimgplug.GDIMGPLUG_FlipVertical(dib) <> Nothing)
                ' A 24 bpp bitmap made under Mono holds a copy of the DIB's rows taken before the
                ' flips (GdipCreateBitmapFromScan0Copy), so the flipped rows are copied in again.
                If PixelFormat = Imaging.PixelFormat.Format24bppRgb AndAlso Type.GetType("Mono.Runtime") IsNot Nothing Then
                    GdipBitmapCopyIn(modgdimgplug.GDIMGPLUG_GetWidth(dib), modgdimgplug.GDIMGPLUG_GetHeight(dib), modgdimgplug.GDIMGPLUG_GetPitch(dib), PixelFormat, modgdimgplug.GDIMGPLUG_GetBits(dib), GetGdipImageFromTorreZoImage(nImage))
                End If

                ' The tag copy may change nXRes and nYres through ApplyGdImgPlugTags, so
                ' resolution is set after it and only when both values are positive.
                If CopyTags Then
                    GdImgPlugTagsToGdiplusTags(nImage, dib, nXRes, nYres)
                End If

                If nXRes > 0 And nYres > 0 Then
                    SetResolution(nImage, nXRes, nYres, True)
                End If

                ' Only the 1, 4 and 8 bpp formats set bSetPaletteARGB, so only indexed images get
                ' a palette here.
                If bSetPaletteARGB = True Then
                    SetImagePaletteARGB(nImage, GdPicturePaletteARGB)
                End If

                If bProcessOrientationTag = True And bIsFlippedvertical = False Then
                    Rotate(nImage, RotateFlipType.Rotate180FlipX, True)
                End If

                ' On success the image still uses the DIB's memory, so the caller must keep the
                ' DIB; LoadFromFileGdImgPlugCodec attaches it as the pixel source.
                bRemoveDib = False

            Else
                ' Bitmap creation failed, so no image refers to the DIB and it may be released.
                bRemoveDib = True
            End If

        Else
            enumResult = GdPictureStatus.UnknownImageFormat
            bRemoveDib = True
        End If

        Return enumResult

    End Function

    ''' <summary>
    ''' Copies an image of at most 32 bpp into a new plug-in DIB returned through dib, then adds
    ''' palette, transparency, tags and resolution. Wider formats return UnsupportedPixelFormat and
    ''' a failed raw-bits copy returns OutOfMemory; in both cases dib stays Nothing.
    ''' </summary>
    Private Function GdPictureImageToGdImgPlugDib(ByRef dib As IntPtr, nImage As Int32) As GdPictureStatus
        Dim nDib As IntPtr
        Dim Y As Int32
        Dim Height As Int32
        Dim bmpData As modTypes.BitmapData, lRect As modTypes.RECT
        Dim HasAlpha As Boolean
        Dim s_PixelFormat As Imaging.PixelFormat
        Dim PixelFormatBPP As Int32
        Dim enumResult As GdPictureStatus
        Dim Width As Int32
        Dim cPaletteARGB As modTypes.ColorPaletteARGB
        cPaletteARGB = New modTypes.ColorPaletteARGB

        dib = Nothing

        GetImagePixelFormat(nImage, s_PixelFormat)
        PixelFormatBPP = GetIntPixelFormat2(s_PixelFormat)
        GetHeight(nImage, Height)
        GetWidth(nImage, Width)

        If PixelFormatBPP <= 32 Then
            ' The lock covers the whole image (the other RECT fields keep their defaults) in the
            ' image's own pixel format, so the raw copy needs no pixel conversion.
            lRect.RightRect = Width
            lRect.Bottom = Height
            enumResult = BitmapLockBits(nImage, lRect, ImageLockMode.ReadOnly, s_PixelFormat, bmpData, False)
        Else
            enumResult = GdPictureStatus.UnsupportedPixelFormat
        End If

        If enumResult = GdPictureStatus.OK Then

            cPaletteARGB.Initialize()

            ' The bitmap stays locked for the raw copy: under Mono a 24 bpp lock hands out a copy
            ' of the pixels that the unlock frees.
            dib = modgdimgplug.GDIMGPLUG_ConvertFromRawBits(bmpData.scan0, Width, Height, bmpData.stride, PixelFormatBPP, 0, 0, 0, 1)
            BitmapUnlockBits(nImage, bmpData)

            If Not dib = Nothing Then

                ' For images of 8 bpp or less the palette is copied, and each entry with alpha 0
                ' is passed to GDIMGPLUG_SetTransparentIndex in turn.
                If PixelFormatBPP <= 8 Then

                    If GetImagePaletteARGB(nImage, cPaletteARGB) = GdPictureStatus.OK Then

                        modgdimgplug.GDIMGPLUG_SetPalette(dib, cPaletteARGB.Entries)

                        For Y = 0 To cPaletteARGB.Count - 1
                            If cPaletteARGB.Entries(Y).Alpha = 0 Then
                                modgdimgplug.GDIMGPLUG_SetTransparentIndex(dib, Y)
                            End If
                        Next

                    End If

                End If

                ' The 24-bit conversion below runs for every 32bppRgb image, and for 32bppArgb or
                ' 32bppPArgb images when GDIMGPLUG_IsTransparent returns 0; all other formats keep
                ' their depth.
                HasAlpha = False
                If s_PixelFormat = Imaging.PixelFormat.Format32bppRgb Then HasAlpha = True
                If s_PixelFormat = Imaging.PixelFormat.Format32bppArgb Or s_PixelFormat = Imaging.PixelFormat.Format32bppPArgb Then
                    HasAlpha = (modgdimgplug.GDIMGPLUG_IsTransparent(dib) = 0)
                End If

                If HasAlpha Then

                    ' If the conversion fails, the 32-bit DIB is kept; on success the old DIB is
                    ' unloaded, so only one DIB is returned.
                    nDib = modgdimgplug.GDIMGPLUG_ConvertTo24Bits(dib)

                    If Not nDib = Nothing Then

                        modgdimgplug.GDIMGPLUG_Unload(dib)
                        dib = nDib

                    End If

                End If

                ' Tags and resolution are written onto the final DIB, after any depth change.
                GdiPlusTagsToGdImgPlug(nImage, dib)

            Else
                enumResult = GdPictureStatus.OutOfMemory
            End If

        End If

        Return enumResult

    End Function

    ''' <summary>
    ''' Copies plug-in metadata into the image. IPTC tags go raw into the descriptor's IPTC array,
    ''' while EXIF, GPS, main EXIF and XMP tags are passed to ApplyGdImgPlugTags in that order,
    ''' which may also update nXRes and nYres. An ICC profile, if present, is stored as a tag last.
    ''' </summary>
    Private Sub GdImgPlugTagsToGdiplusTags(nImage As Int32, dib As IntPtr, ByRef nXRes As Single, ByRef nYres As Single)
        Dim i, idx As Int32

        Dim arFiTag(0) As modgdimgplug.FITAG
        Dim iterRes As Int32

        iterRes = modgdimgplug.GDIMGPLUG_GetAllMetadataTags2(modgdimgplug.GDIMGPLUG_MDMODEL.FIMD_IPTC, dib, arFiTag)
        If iterRes > 0 Then

            idx = GetImageIDX(nImage)
            Dim tagsCount As Int32

            ' The tag count comes from the array bounds after the call, not from iterRes.
            tagsCount = UBound(arFiTag) - LBound(arFiTag) + 1

            ' Existing IPTC entries on the descriptor are replaced, not merged.
            ReDim m_arGdPictureBitmap(idx).IPTC(tagsCount - 1)
            m_arGdPictureBitmap(idx).IPTCcount = tagsCount

            For i = 0 To tagsCount - 1

                ' Tag IDs arrive as signed 16-bit values, and ShortToUshort maps them into the
                ' unsigned range used by IPTCTags.
                m_arGdPictureBitmap(idx).IPTC(i).ID = CType(modHelper.ShortToUshort(arFiTag(i).ID), IPTCTags)
                m_arGdPictureBitmap(idx).IPTC(i).Length = arFiTag(i).Length
                m_arGdPictureBitmap(idx).IPTC(i).type = arFiTag(i).type
                m_arGdPictureBitmap(idx).IPTC(i).Count = arFiTag(i).Count

                ' Tags with Length 0 keep no value buffer; the others get exactly Length bytes
                ' copied from the tag's native value pointer.
                If arFiTag(i).Length > 0 Then
                    ReDim m_arGdPictureBitmap(idx).IPTC(i).ValueB(arFiTag(i).Length - 1)
                    Dim tagValuePtr As IntPtr = modHelper.Vb6VarPtr(m_arGdPictureBitmap(idx).IPTC(i).ValueB)
                    Dim nPtrtagValue As New IntPtr(arFiTag(i).value)
                    CopyMemoryPtrToPtr(tagValuePtr, nPtrtagValue, arFiTag(i).Length)
                End If
            Next

            arFiTag = Nothing

        End If

        iterRes = modgdimgplug.GDIMGPLUG_GetAllMetadataTags2(modgdimgplug.GDIMGPLUG_MDMODEL.FIMD_EXIF_EXIF, dib, arFiTag)
        If iterRes > 0 Then
            ApplyGdImgPlugTags(nImage, arFiTag, nXRes, nYres)
        End If

        ' arFiTag is reset before each metadata model, so each call starts from an empty array.
        arFiTag = Nothing
        iterRes = modgdimgplug.GDIMGPLUG_GetAllMetadataTags2(modgdimgplug.GDIMGPLUG_MDMODEL.FIMD_EXIF_GPS, dib, arFiTag)
        If iterRes > 0 Then
            ApplyGdImgPlugTags(nImage, arFiTag, nXRes, nYres)
        End If

        arFiTag = Nothing
        iterRes = modgdimgplug.GDIMGPLUG_GetAllMetadataTags2(modgdimgplug.GDIMGPLUG_MDMODEL.FIMD_EXIF_MAIN, dib, arFiTag)
        If iterRes > 0 Then
            ApplyGdImgPlugTags(nImage, arFiTag, nXRes, nYres)
        End If

        arFiTag = Nothing
        iterRes = modgdimgplug.GDIMGPLUG_GetAllMetadataTags2(modgdimgplug.GDIMGPLUG_MDMODEL.FIMD_XMP, dib, arFiTag)
        If iterRes > 0 Then
            ApplyGdImgPlugTags(nImage, arFiTag, nXRes, nYres)
        End If

        arFiTag = Nothing

        If modgdimgplug.GDIMGPLUG_HasICCProfile(dib) = 1 Then
            ' The ICC profile is stored with the length and data pointer the plug-in reports, and
            ' the final False is passed through to TagsSetValueRef.
            TagsSetValueRef(nImage, Tags.TagICCProfile, TagType.TagTypeASCII, modgdimgplug.GDIMGPLUG_GetICCProfileLength(dib), modgdimgplug.GDIMGPLUG_GetICCProfileData(dib), False)
        End If

    End Sub

    ''' <summary>
    ''' Writes each GDI+ property item of the image into the DIB's EXIF model, keyed by the item's
    ''' trimmed name, then copies the resolution.
    ''' </summary>
    Private Sub GdiPlusTagsToGdImgPlug(nImage As Int32, ByRef dib As IntPtr)

        Dim nTagObject, lIdx As Int32
        Dim nTagLength As Int32

        Dim propItem As cGDIPPropertyItem

        Dim nXRes, nYres As Single

        Dim lTagcount As Int32

        TagsCount(nImage, lTagcount)

        For lIdx = 1 To lTagcount

            propItem = PropertyItem(nImage, lIdx, lTagcount)

            ' One plug-in tag object is reused across items. A new one is created only after the
            ' previous one was consumed, so an item whose value cannot be set leaves the object to
            ' be refilled by the next item.
            If nTagObject = 0 Then nTagObject = modgdimgplug.GDIMGPLUG_CreateTag

            If nTagObject Then

                nTagLength = propItem.Length

                ' For these two tag IDs a stored length of 9 is passed as 8; all other lengths are
                ' used as they are.
                If (propItem.ID = &H11B Or propItem.ID = &H11A) AndAlso propItem.Length = 9 Then
                    nTagLength = 8
                End If

                modgdimgplug.GDIMGPLUG_SetTagKey(nTagObject, Trim(propItem.GetName()))
                modgdimgplug.GDIMGPLUG_SetTagLength(nTagObject, nTagLength)
                modgdimgplug.GDIMGPLUG_SetTagCount(nTagObject, propItem.ValueCount)
                modgdimgplug.GDIMGPLUG_SetTagType(nTagObject, CInt(propItem.ItemType))
                modgdimgplug.GDIMGPLUG_SetTagID(nTagObject, propItem.ID)

                ' The tag is attached only if its value could be set; after GDIMGPLUG_SetMetadata
                ' the object is deleted and cleared, so the next item creates a fresh one.
                If modgdimgplug.GDIMGPLUG_SetTagValue(nTagObject, propItem.DataPtr) Then
                    modgdimgplug.GDIMGPLUG_SetMetadata(modgdimgplug.GDIMGPLUG_MDMODEL.FIMD_EXIF_EXIF, dib, modgdimgplug.GDIMGPLUG_GetTagKey(nTagObject), nTagObject)
                    modgdimgplug.GDIMGPLUG_DeleteTag(nTagObject)
                    nTagObject = Nothing
                End If

            End If

        Next

        ' A tag object left over from a failed last item is deleted here.
        If nTagObject Then modgdimgplug.GDIMGPLUG_DeleteTag(nTagObject)

        GetVerticalResolution(nImage, nYres)
        GetHorizontalResolution(nImage, nXRes)

        ' Resolution goes over as whole numbers, and only when both axes are positive; CInt
        ' rounds, so 299.6 becomes 300.
        If nYres > 0 And nXRes > 0 Then

            modgdimgplug.GDIMGPLUG_SetResolutionX(dib, CInt(nXRes))
            modgdimgplug.GDIMGPLUG_SetResolutionY(dib, CInt(nYres))

        End If

    End Sub

    ''' <summary>
    ''' Maps an image handle to its index in m_arGdPictureBitmap, or returns -1 when the handle is 0
    ''' or less or is unknown. With bSearchForCurrentPage, a TIFF or GIF container resolves
    ''' recursively to its selected page's descriptor. A read-only container whose pixel source is
    ''' the file counts as its own page.
    ''' </summary>
    Private Function GetImageIDX(nImage As Int32, Optional bSearchForCurrentPage As Boolean = False) As Int32
        Dim idx As Int32
        Dim Ret As Int32
        Dim bFound As Boolean

        Ret = -1

        bFound = False

        ' Fast path: handle n is expected at slot n-1, so handle 5 is checked against the
        ' BitmapHandle in slot 4 before any search.
        If nImage > 0 AndAlso nImage <= m_GdPictureBitmapDescriptorUsed Then
            If nImage = m_arGdPictureBitmap(nImage - 1).BitmapHandle Then
                bFound = True
                Ret = nImage - 1

                With m_arGdPictureBitmap(Ret)

                    If bSearchForCurrentPage Then

                        If (.IsMultiBitmapTiff Or .IsMultiBitmapGif) AndAlso (.MultiBitmap.BitmapCount > 0) Then

                            ' In this path, a container with no selected page (IdxSelectedBitmap
                            ' -1) resolves to itself.
                            If Not .MultiBitmap.IsReadOnly OrElse .PixelSource <> PixelSource.FileSource Then

                                If .MultiBitmap.IdxSelectedBitmap >= 0 Then Ret = GetImageIDX(.MultiBitmap.BitmapHandle(.MultiBitmap.IdxSelectedBitmap))

                            End If

                        End If
                    End If

                End With

            End If
        End If

        ' Slow path: a linear scan when the handle is not at its usual slot. Here an editable
        ' container with no selected page, or with BitmapCount 0, gives -1 rather than the
        ' container.
        If Not bFound AndAlso nImage > 0 Then

            For idx = 0 To m_GdPictureBitmapDescriptorUsed - 1
                If nImage = m_arGdPictureBitmap(idx).BitmapHandle Then

                    With m_arGdPictureBitmap(idx)

                        If bSearchForCurrentPage And (.IsMultiBitmapTiff Or .IsMultiBitmapGif) Then

                            If .MultiBitmap.BitmapCount > 0 Then

                                If .MultiBitmap.IsReadOnly And _
                                    .PixelSource = PixelSource.FileSource Then
                                    Ret = idx
                                Else
                                    If .MultiBitmap.IdxSelectedBitmap >= 0 Then Ret = GetImageIDX(.MultiBitmap.BitmapHandle(.MultiBitmap.IdxSelectedBitmap))
                                End If

                            End If

                        Else
                            Ret = idx
                        End If

                    End With

                    Exit For
                End If
            Next
        End If

        GetImageIDX = Ret

    End Function

    ''' <summary>
    ''' Finds the descriptor whose DC equals hdc by linear scan; the first match wins, and -1 means
    ''' none.
    ''' </summary>
    Private Function GetImageIDXFromDC(hdc As IntPtr) As Int32
        Dim idx As Int32
        Dim Ret As Int32

        Ret = -1

        For idx = 0 To m_GdPictureBitmapDescriptorUsed - 1
            If hdc = m_arGdPictureBitmap(idx).DC Then
                Ret = idx
                Exit For
            End If
        Next

        GetImageIDXFromDC = Ret
    End Function

    ''' <summary>
    ''' Switches an existing image's pixel source to a DIB; an unknown handle is ignored.
    ''' </summary>
    Private Sub AddDibSource(nImage As Int32, nDib As IntPtr)
        Dim nIDX As Int32
        nIDX = GetImageIDX(nImage)

        If nIDX <> -1 Then
            m_arGdPictureBitmap(nIDX).PixelSource = PixelSource.DibSource
            m_arGdPictureBitmap(nIDX).DibSource = nDib
        End If
    End Sub

    ''' <summary>
    ''' Marks the image as backed by a plug-in DIB, which the single-page load does when the bitmap
    ''' was built over that DIB's bits; unknown handles are ignored.
    ''' </summary>
    Private Sub AddGdImgPlugDibBitmap(nImage As Int32, nGdImgPlugDib As IntPtr)
        Dim nIDX As Int32

        nIDX = GetImageIDX(nImage)

        If nIDX <> -1 Then
            m_arGdPictureBitmap(nIDX).PixelSource = PixelSource.GdImgPlugDibBitmap
            m_arGdPictureBitmap(nIDX).GdImgPlugDibBitmap = nGdImgPlugDib
        End If

    End Sub

    ''' <summary>
    ''' Records both the DIB and the locked page it came from; unknown handles are ignored.
    ''' </summary>
    Private Sub AddGdImgPlugLockedDibSource(nImage As Int32, nGdImgPlugDib As IntPtr, nGdImgPlugLockedDib As IntPtr)
        Dim nIDX As Int32

        nIDX = GetImageIDX(nImage)

        If nIDX <> -1 Then
            m_arGdPictureBitmap(nIDX).PixelSource = PixelSource.GdImgPlugLockedDibSource
            m_arGdPictureBitmap(nIDX).GdImgPlugDibBitmap = nGdImgPlugDib
            m_arGdPictureBitmap(nIDX).GdImgPlugLockedDibSource = nGdImgPlugLockedDib
        End If

    End Sub

    ''' <summary>
    ''' Overrides the document format recorded for the image and has no effect on an unknown handle.
    ''' </summary>
    Private Sub ForceBitmapFormat(nImage As Int32, ImageFormat As DocumentFormat)
        Dim nIDX As Int32
        nIDX = GetImageIDX(nImage)

        If nIDX <> -1 Then
            m_arGdPictureBitmap(nIDX).ImageFormat = ImageFormat
        End If

    End Sub

    ''' <summary>
    ''' Reads the image's palette and tests it with the palette overload; unknown images and images
    ''' without a readable palette give False.
    ''' </summary>
    Public Function HasGrayPalette(nImage As Int32) As Boolean

        Dim ret As Boolean
        Dim lIdx As Int32
        Dim cPaletteARGB As modTypes.ColorPaletteARGB
        cPaletteARGB = New modTypes.ColorPaletteARGB

        ret = False
        lIdx = GetImageIDX(nImage)

        If lIdx <> -1 Then
            If GetImagePaletteARGB(nImage, cPaletteARGB) = GdPictureStatus.OK Then
                ret = HasGrayPalette(cPaletteARGB)
            End If
        End If

        HasGrayPalette = ret

    End Function

    ''' <summary>
    ''' True only for a 256-entry palette where entry i has red, green and blue all equal to i, so
    ''' entry 200 must be (200, 200, 200). Alpha is not checked, and a 16-entry grey palette gives
    ''' False.
    ''' </summary>
    Public Function HasGrayPalette(oPalette As modTypes.ColorPaletteARGB) As Boolean

        Dim i As Int32

        HasGrayPalette = False

        If oPalette.Count = 256 Then
            HasGrayPalette = True
            For i = 0 To oPalette.Count - 1
                If Not (oPalette.Entries(i).Blue = i And oPalette.Entries(i).Red = i And oPalette.Entries(i).Green = i) Then
                    HasGrayPalette = False
                    Exit For
                End If
            Next
        End If

    End Function

    ''' <summary>
    ''' Returns the format from GetGdipImageFormat as a value; if that call leaves its ByRef
    ''' argument untouched, the enum's default value is returned.
    ''' </summary>
    Private Function GetGdipImageFormat2(nImage As Int32) As DocumentFormat
        Dim nImageFormat As DocumentFormat
        GetGdipImageFormat(nImage, nImageFormat)
        GetGdipImageFormat2 = nImageFormat
    End Function

End Module
