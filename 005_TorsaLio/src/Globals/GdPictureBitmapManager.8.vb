' Helpers of the bitmap manager module that tie image IDs to their pixel backing and manage
' multi-page TIFF, GIF and JBIG2 containers. Most helpers look up the image's descriptor through
' oImgManager and do nothing, or return InvalidParameter, when the ID is unknown. A multi-bitmap
' descriptor keeps parallel per-page arrays (streams, frame delays, disposals, XMP, owner page)
' sized by BitmapCount, plus the selected page index and the ID of the image loaded for that page.
' Selection, extraction, deletion and creation keep these arrays and the selection in step. A page
' is backed either by its own encoded stream or by a 1-based owner page inside the source
' container, which ExtractBitmapInMultiBitmapOwner decodes through the plug-in, GDI+ or the JBIG2
' plug-in.
Imports System.Diagnostics, TorsaLio.GdImgPlugImports, TorsaLio.GdImgPlugImports.modgdimgplug, TorsaLio.GdPictureBarcodeImports
Imports System.Drawing.Drawing2D, System.Drawing.Imaging, TorsaLio.JBig2Imports.JBig2PlugImport, TorsaLio.JBig2Imports.modMain
Imports System.Runtime.InteropServices, TorsaLio.WiaImports.WiaImport

Namespace Globals
    Partial Friend Module GdPictureBitmapManager

#Region "Variables"

#End Region

#Region "Private Functions"

        ''' <summary>
        ''' Copies every GDI+ property item of ImageID into the plug-in bitmap dib as EXIF or XMP
        ''' metadata, then copies the resolution. One plug-in tag object is reused across items
        ''' until a value is accepted; after a successful SetMetadata it is deleted and a fresh one
        ''' is created for the next item. Items are walked 1 to nTagCount.
        ''' </summary>
        Private Sub GdiPlusTagsToGdImgPlug(ByVal ImageID As Integer, ByRef dib As IntPtr)
            Dim dblResolutionY As Single, dblResolutionX As Single
            Dim nTagCount As Integer
            Call TagsCount(ImageID, nTagCount)
            Dim TagID As Integer
            Dim GdiTag As cGDIPPropertyItem
            Dim TagCount As Integer
            Dim TagLength As Integer
            Dim nGdiPlusTag As Integer
            Dim currentTagSet As GDIMGPLUG_MDMODEL
            For TagID = 1 To nTagCount
                ' The current 1-based index and the total count are both passed to fetch the
                ' property item.
                GdiTag = PropertyItem(ImageID, TagID, nTagCount)
                If nGdiPlusTag = 0 Then
                    nGdiPlusTag = GDIMGPLUG_CreateTag()
                End If
                If nGdiPlusTag <> 0 Then
                    ' The model is reset to EXIF on every item, so the XMP choice made for tag 700
                    ' never carries over to later items.
                    currentTagSet = GDIMGPLUG_MDMODEL.FIMD_EXIF_EXIF
                    Dim sTagName As String = GdiTag.GetName
                    Dim nTagType As Integer = GdiTag.ItemType
                    TagLength = GdiTag.Length
                    TagCount = GdiTag.ValueCount
                    ' For byte and ASCII items the count becomes the byte length. For example, an
                    ' ASCII item 12 bytes long gets count 12 whatever ValueCount says.
                    If GdiTag.ItemType = TagType.TagTypeByte Or GdiTag.ItemType = TagType.TagTypeASCII Then
                        TagCount = TagLength
                    End If
                    Select Case GdiTag.ID
                        ' Tags 282 and 283 are the TIFF X and Y resolution, each one RATIONAL of 8
                        ' bytes. A reported length of 9 is cut to 8 so that the plug-in gets
                        ' exactly one rational.
                        Case 283, 282
                            If GdiTag.Length = 9 Then
                                TagLength = 8
                            End If
                        ' Tag 700 is the TIFF XMP packet, so it goes to the XMP model under the
                        ' key "XMLPacket" instead of its GDI+ name.
                        Case 700
                            currentTagSet = GDIMGPLUG_MDMODEL.FIMD_XMP
                            sTagName = "XMLPacket"
                    End Select
                    Call GDIMGPLUG_SetTagKey(nGdiPlusTag, sTagName)
                    Call GDIMGPLUG_SetTagLength(nGdiPlusTag, TagLength)
                    Call GDIMGPLUG_SetTagCount(nGdiPlusTag, TagCount)
                    Call GDIMGPLUG_SetTagType(nGdiPlusTag, nTagType)
                    Call GDIMGPLUG_SetTagID(nGdiPlusTag, GdiTag.ID)
                    ' The data buffer locked here is unlocked on both branches, whether or not the
                    ' plug-in accepts the value.
                    If GDIMGPLUG_SetTagValue(nGdiPlusTag, GdiTag.LockData()) Then
                        Call GdiTag.UnlockData()
                        ' The metadata key is read back from the plug-in tag rather than taken
                        ' from sTagName. The result of SetMetadata does not change what happens
                        ' next.
                        Dim nResultL As Integer = (GDIMGPLUG_SetMetadata(CInt(currentTagSet), dib, PtrToStr(modgdimgplug.GDIMGPLUG_GetTagKey(nGdiPlusTag)), nGdiPlusTag))
                        If nResultL = 0 Then
                        End If
                        Call GDIMGPLUG_DeleteTag(nGdiPlusTag) : nGdiPlusTag = 0
                    Else
                        Call GdiTag.UnlockData()
                    End If
                End If
            Next TagID
            ' Releases the tag left over when the last item's value was rejected, or when the last
            ' item was never written.
            If nGdiPlusTag <> 0 Then
                Call GDIMGPLUG_DeleteTag(nGdiPlusTag) : nGdiPlusTag = 0
            End If
            Call GetVerticalResolution(ImageID, dblResolutionY)
            Call GetHorizontalResolution(ImageID, dblResolutionX)
            ' Resolution is copied only when both axes are positive. CInt rounds half to even, so
            ' 96.5 dpi becomes 96 and 97.5 becomes 98.
            If dblResolutionY > 0 And dblResolutionX > 0 Then
                Call GDIMGPLUG_SetResolutionX(dib, CInt(dblResolutionX))
                Call GDIMGPLUG_SetResolutionY(dib, CInt(dblResolutionY))
            End If
        End Sub

        ''' <summary>
        ''' Records sFileSource as the image's file source and sets RemoveFileSource. Unlike the
        ''' Attach helpers below, it leaves PixelSource unchanged.
        ''' </summary>
        Friend Sub AttachTmpFileSource(ByVal ImageID As Integer, ByVal sFileSource As String)
            Dim myGdPictureImage As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
            If myGdPictureImage Is Nothing Then Return
            myGdPictureImage.RemoveFileSource = True
            myGdPictureImage.FileSource = sFileSource
        End Sub

        ''' <summary>
        ''' Each Attach helper sets PixelSource together with the matching handle, so the descriptor
        ''' names the backing that holds the pixels. An unknown ID makes it a no-op.
        ''' </summary>
        Private Sub AttachDibSource(ByVal ImageID As Integer, ByVal nDib As IntPtr)
            Dim myGdPictureImage As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
            If myGdPictureImage Is Nothing Then Return
            myGdPictureImage.PixelSource = PixelSource.DibSource
            myGdPictureImage.DibSource = nDib
        End Sub

        Private Sub AttachGdImgPlugDibBitmap(ByVal ImageID As Integer, ByVal nGdImgPlugDib As IntPtr)
            Dim myGdPictureImage As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
            If myGdPictureImage Is Nothing Then Return
            myGdPictureImage.PixelSource = PixelSource.GdImgPlugDibBitmap
            myGdPictureImage.GdImgPlugDibBitmap = nGdImgPlugDib
        End Sub

        ''' <summary>
        ''' Only sets backStream. PixelSource and every other handle stay as they were.
        ''' </summary>
        Private Sub AttachStream(ByVal ImageID As Integer, ByVal Stream As System.IO.Stream)
            Dim myGdPictureImage As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
            If myGdPictureImage Is Nothing Then Return
            myGdPictureImage.backStream = Stream
        End Sub

        ''' <summary>
        ''' Marks the backing as a plug-in DIB and stores the stream handler, but does not set the
        ''' GdImgPlugDibBitmap handle itself.
        ''' </summary>
        Private Sub AttachGdimgplugStreamHandler(ByVal ImageID As Integer, ByVal sh As GdimgplugStreamHandler)
            Dim myGdPictureImage As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
            If myGdPictureImage Is Nothing Then Return
            myGdPictureImage.PixelSource = PixelSource.GdImgPlugDibBitmap
            myGdPictureImage.streamHandler = sh
        End Sub

        Private Sub AttachJB2ImgBitmap(ByVal ImageID As Integer, ByVal img As IntPtr)
            Dim myGdPictureImage As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
            If myGdPictureImage Is Nothing Then Return
            myGdPictureImage.PixelSource = PixelSource.Jbig2Img
            myGdPictureImage.Jbig2Image = img
        End Sub

        ''' <summary>
        ''' Both handles are kept because unlocking needs the multi-bitmap and the locked page
        ''' together, as GDIMGPLUG_UnlockPage is called in ExtractBitmapInMultiBitmapOwner.
        ''' </summary>
        Private Sub AttachGdImgPlugLockedDibSource(ByVal ImageID As Integer, ByVal nGdImgPlugDib As IntPtr, ByVal nGdImgPlugLockedDib As IntPtr)
            Dim myGdPictureImage As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
            If myGdPictureImage Is Nothing Then Return
            myGdPictureImage.PixelSource = PixelSource.GdImgPlugLockedDibSource
            myGdPictureImage.GdImgPlugDibBitmap = nGdImgPlugDib
            myGdPictureImage.GdImgPlugLockedDibSource = nGdImgPlugLockedDib
        End Sub

        ''' <summary>
        ''' Overrides the descriptor's stored format without touching the pixels.
        ''' </summary>
        Private Sub ForceBitmapFormat(ByVal ImageID As Integer, ByVal ImageFormat As DocumentFormat)
            Dim myGdPictureImage As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
            If myGdPictureImage Is Nothing Then Return
            myGdPictureImage.ImageFormat = ImageFormat
        End Sub

        ''' <summary>
        ''' Passes its own return variable ByRef to the private overload and discards the status.
        ''' For an unknown ID the result stays at the enum's default value.
        ''' </summary>
        Friend Function GetGdipImageFormat(ByVal ImageID As Integer) As DocumentFormat
            GetGdipImageFormat(ImageID, GetGdipImageFormat)
        End Function

        ''' <summary>
        ''' Maps the GDI+ bitmap's RawFormat GUID to a DocumentFormat by testing each System.Drawing
        ''' ImageFormat in turn. The GUIDs are distinct, so at most one test matches, and no match
        ''' leaves UNKNOWN. GdiPlusBitmap must be set for an image found here.
        ''' </summary>
        Private Function GetGdipImageFormat(ByVal ImageID As Integer, ByRef DocumentFormat As DocumentFormat) As GdPictureStatus
            Dim myGdPictureImage As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
            If myGdPictureImage Is Nothing Then Return GdPictureStatus.InvalidParameter
            DocumentFormat = Global.TorreZo.DocumentFormat.DocumentFormatUNKNOWN
            If ImageFormat.Bmp.Guid = myGdPictureImage.GdiPlusBitmap.RawFormat.Guid Then DocumentFormat = Global.TorreZo.DocumentFormat.DocumentFormatBMP
            If ImageFormat.Emf.Guid = myGdPictureImage.GdiPlusBitmap.RawFormat.Guid Then DocumentFormat = Global.TorreZo.DocumentFormat.DocumentFormatEMF
            If ImageFormat.Exif.Guid = myGdPictureImage.GdiPlusBitmap.RawFormat.Guid Then DocumentFormat = Global.TorreZo.DocumentFormat.DocumentFormatEXIF
            If ImageFormat.Gif.Guid = myGdPictureImage.GdiPlusBitmap.RawFormat.Guid Then DocumentFormat = Global.TorreZo.DocumentFormat.DocumentFormatGIF
            If ImageFormat.Icon.Guid = myGdPictureImage.GdiPlusBitmap.RawFormat.Guid Then DocumentFormat = Global.TorreZo.DocumentFormat.DocumentFormatICO
            If ImageFormat.Jpeg.Guid = myGdPictureImage.GdiPlusBitmap.RawFormat.Guid Then DocumentFormat = Global.TorreZo.DocumentFormat.DocumentFormatJPEG
            If ImageFormat.MemoryBmp.Guid = myGdPictureImage.GdiPlusBitmap.RawFormat.Guid Then DocumentFormat = Global.TorreZo.DocumentFormat.DocumentFormatMemoryBMP
            If ImageFormat.Png.Guid = myGdPictureImage.GdiPlusBitmap.RawFormat.Guid Then DocumentFormat = Global.TorreZo.DocumentFormat.DocumentFormatPNG
            If ImageFormat.Tiff.Guid = myGdPictureImage.GdiPlusBitmap.RawFormat.Guid Then DocumentFormat = Global.TorreZo.DocumentFormat.DocumentFormatTIFF
            If ImageFormat.Wmf.Guid = myGdPictureImage.GdiPlusBitmap.RawFormat.Guid Then DocumentFormat = Global.TorreZo.DocumentFormat.DocumentFormatWMF
            Return GdPictureStatus.OK
        End Function

        ''' <summary>
        ''' Counts pages along FrameDimension.Page. If GDI+ throws, the exception is turned into the
        ''' returned status and nPagesCount stays 0.
        ''' </summary>
        Private Function TiffGetPageCountGdip(ByVal ImageID As Integer, ByRef nPagesCount As Integer) As GdPictureStatus
            nPagesCount = 0
            Dim myGdPictureImage As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
            If myGdPictureImage Is Nothing Then Return GdPictureStatus.InvalidParameter
            Try
                nPagesCount = myGdPictureImage.GdiPlusBitmap.GetFrameCount(FrameDimension.Page)
            Catch ex As Exception
                TiffGetPageCountGdip = ToGdPictureStatus(ex)
            End Try
        End Function

        ''' <summary>
        ''' Flags the image as edited. First, a read-only multi-page TIFF or GIF backed by a GDI+
        ''' file that turns out to hold fewer than two frames is turned into a plain single image by
        ''' dropping its multi-bitmap flags and arrays.
        ''' </summary>
        Friend Sub MarkAsEdited(ByVal ImageID As Integer)
            Dim myGdPictureImage As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
            If myGdPictureImage Is Nothing Then Return
            Dim TiffFrameCount As Integer
            If (myGdPictureImage.IsMultiBitmapTiff Or myGdPictureImage.IsMultiBitmapGif) And myGdPictureImage.MultiBitmap.IsReadOnly And myGdPictureImage.PixelSource = PixelSource.FileSourceGdip Then
                If myGdPictureImage.IsMultiBitmapTiff Then Call TiffGetPageCountGdip(ImageID, TiffFrameCount)
                If myGdPictureImage.IsMultiBitmapGif Then Call GifGetFrameCountGdip(ImageID, TiffFrameCount)
                ' TiffFrameCount starts at 0, so if the count call fails the image is also treated
                ' as single-frame. A one-page TIFF opened read-only, for example, counts 1 and
                ' loses its multi-bitmap state.
                If TiffFrameCount < 2 Then
                    myGdPictureImage.IsMultiBitmapTiff = False
                    myGdPictureImage.IsMultiBitmapGif = False
                    myGdPictureImage.MultiBitmap.BitmapStreams = Nothing
                    myGdPictureImage.MultiBitmap.XmpField = Nothing
                    myGdPictureImage.MultiBitmap.OwnerPage = Nothing
                End If
            End If
            ' This lookup passes True, unlike the lookup at the top, and it is not checked for
            ' Nothing.
            oImgManager.GetGdPictureImage(ImageID, True).HasEdited = True
        End Sub

        Friend Sub MarkAsNotEdited(ByVal ImageID As Integer)
            Dim myGdPictureImage As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, True)
            If myGdPictureImage Is Nothing Then Return
            myGdPictureImage.HasEdited = False
        End Sub

        ''' <summary>
        ''' Re-applies the image's current horizontal and vertical resolution through SetResolution.
        ''' Metafiles are skipped, and so is a zero on either axis.
        ''' </summary>
        Friend Sub WriteImagePropertiesTags(ByVal ImageID As Integer)
            Dim Resolution As Single, ResolutionY As Single
            If oImgManager.IsMetaFile(ImageID) = False Then
                Call GetVerticalResolution(ImageID, ResolutionY)
                Call GetHorizontalResolution(ImageID, Resolution)
                If Resolution <> 0 And ResolutionY <> 0 Then Call SetResolution(ImageID, Resolution, ResolutionY, True)
            End If
        End Sub

        ''' <summary>
        ''' Decodes page nPage (0-based) of the container that GdPictureImg owns into a new image,
        ''' returned in PageImage. The container's codec provider chooses the decoder, and
        ''' sImageFormat must be "TIFF" or "GIF" for the plug-in and GDI+ paths, otherwise Aborted.
        ''' </summary>
        Private Function ExtractBitmapInMultiBitmapOwner(ByVal GdPictureImg As GdPictureBitmapDescriptor, ByVal nPage As Integer, ByVal sImageFormat As String, ByRef PageImage As Integer) As GdPictureStatus
            Dim lStatus As GdPictureStatus = GdPictureStatus.OK
            Dim nMultiBitmap As IntPtr
            Dim nPageID As IntPtr
            Dim bLocked As Boolean
            Dim ImageFormat As modgdimgplug.GDIMGPLUG_FORMAT
            Dim sMultiBitmapFilePath As IntPtr

            Select Case GdPictureImg.MultiBitmap.CodecProvider
                Case CodecProvider.CodecProviderGdimgPlug
                    nMultiBitmap = CType(GdPictureImg.MultiBitmap.MultiBitmapHandle, IntPtr)
                    ' Locks the page inside the plug-in multi-bitmap. The returned handle is what
                    ' gets wrapped as the page image.
                    nPageID = GDIMGPLUG_LockPage(nMultiBitmap, nPage)
                    ' sMultiBitmapFilePath is never assigned, so it holds IntPtr.Zero, and this
                    ' test accepts any non-zero page handle.
                    If Not nPageID = sMultiBitmapFilePath Then
                        bLocked = True

                        Select Case sImageFormat
                            Case "TIFF" : ImageFormat = GDIMGPLUG_FORMAT.FIF_TIFF
                            Case "GIF" : ImageFormat = GDIMGPLUG_FORMAT.FIF_GIF
                            Case Else : lStatus = GdPictureStatus.Aborted
                        End Select
                        If lStatus = GdPictureStatus.OK Then
                            ' On failure the page is released at once. On success it stays locked
                            ' and is attached to the new image with its container handle, so it
                            ' can be unlocked later.
                            lStatus = GdImgPlugDibToGdPictureImage(nPageID, PageImage, bLocked, CType(GdPictureImg.MultiBitmap.MultiBitmapHandle, IntPtr), True, ImageFormat)

                            If Not lStatus = GdPictureStatus.OK Then
                                If bLocked Then
                                    Call GDIMGPLUG_UnlockPage(nMultiBitmap, nPageID, 0)
                                Else
                                    Call GDIMGPLUG_Unload(nPageID)
                                End If
                            Else
                                If bLocked Then
                                    Call AttachGdImgPlugLockedDibSource(PageImage, nMultiBitmap, nPageID)
                                Else
                                    Call AttachGdImgPlugDibBitmap(PageImage, nPageID)
                                End If
                            End If
                        End If
                    Else
                        lStatus = GdPictureStatus.GenericError
                    End If

                Case CodecProvider.CodecProviderGdiplus
                    Select Case sImageFormat
                        ' The GDI+ path moves the container's active frame to nPage and clones
                        ' that frame into a new image, so the container's current frame is changed
                        ' as a side effect.
                        Case "TIFF" : lStatus = TiffSelectPageGdip(CInt(GdPictureImg.MultiBitmap.MultiBitmapHandle), nPage)
                        Case "GIF" : lStatus = GifSelectFrameGdip(CInt(GdPictureImg.MultiBitmap.MultiBitmapHandle), nPage)
                        Case Else : lStatus = GdPictureStatus.Aborted
                    End Select
                    If lStatus = GdPictureStatus.OK Then
                        lStatus = CreateClonedGdPictureImageI(CInt(GdPictureImg.MultiBitmap.MultiBitmapHandle), PageImage, False)
                    End If

                Case CodecProvider.CodecProviderJbig2Plug
                    ' JBIG2 pages are decoded from the descriptor's Jbig2Image handle, not from
                    ' MultiBitmapHandle.
                    lStatus = JB2ToGdPictureImage(GdPictureImg.Jbig2Image, PageImage, nPage)

                Case Else
                    lStatus = GdPictureStatus.Aborted
            End Select
            Return lStatus
        End Function

        ''' <summary>
        ''' Makes page nPage (0-based) the selected page of a multi-page image and loads it into a
        ''' separate image whose ID is kept in SelectedBitmapID. For GIF it then rewrites the frame
        ''' timing tags on ImageID.
        ''' </summary>
        Private Function SelectBitmapInMultiBitmap(ByVal ImageID As Integer, ByVal nPage As Integer, ByVal sImageFormat As String) As GdPictureStatus
            Dim bMultiBitmap As Boolean, ImageFormat As modgdimgplug.GDIMGPLUG_FORMAT
            Dim myGdPictureImage As GdPictureBitmapDescriptor
            Dim lPageID As Integer
            Dim lStatus As GdPictureStatus = GdPictureStatus.GenericError

            myGdPictureImage = oImgManager.GetGdPictureImage(ImageID, False)
            If myGdPictureImage Is Nothing Then Return GdPictureStatus.InvalidParameter

            Select Case sImageFormat
                Case "TIFF" : bMultiBitmap = myGdPictureImage.IsMultiBitmapTiff : ImageFormat = GDIMGPLUG_FORMAT.FIF_TIFF
                Case "GIF" : bMultiBitmap = myGdPictureImage.IsMultiBitmapGif : ImageFormat = GDIMGPLUG_FORMAT.FIF_GIF
                ' ImageFormat is left unset for JBIG2. A format string not listed here leaves
                ' bMultiBitmap False, which ends in UnsupportedImageFormat.
                Case "JBIG2" : bMultiBitmap = myGdPictureImage.IsMultiBitmapJB2
            End Select

            If bMultiBitmap Then
                ' Valid pages run from 0 to BitmapCount - 1.
                If (nPage < myGdPictureImage.MultiBitmap.BitmapCount) And (nPage >= 0) Then
                    lStatus = GdPictureStatus.OK
                    ' Selecting the page that is already selected skips reloading but still
                    ' rewrites the GIF tags below.
                    If Not myGdPictureImage.MultiBitmap.IdxSelectedBitmap = nPage Then
                        Call oImgManager.UpdateSelectedBitmap(ImageID, sImageFormat, True)
                        myGdPictureImage.MultiBitmap.IdxSelectedBitmap = nPage
                        ' Loading goes ahead only if SelectedBitmapID is 0 after
                        ' UpdateSelectedBitmap. Otherwise the result is Aborted, with
                        ' IdxSelectedBitmap already moved to nPage.
                        If myGdPictureImage.MultiBitmap.SelectedBitmapID = 0 Then
                            ' OwnerPage 0 means the page has its own encoded stream. A non-zero
                            ' value is a 1-based page number in the owner container.
                            If myGdPictureImage.MultiBitmap.OwnerPage(nPage) = 0 Then
                                If Not myGdPictureImage.MultiBitmap.BitmapStreams(nPage) Is Nothing Then
                                    lStatus = LoadFromStream(lPageID, myGdPictureImage.MultiBitmap.BitmapStreams(nPage), False, True, True, False, DocumentFormat.DocumentFormatUNKNOWN)
                                Else
                                    lStatus = GdPictureStatus.GenericError
                                End If
                            Else
                                ' OwnerPage is 1-based, so a value of 3 extracts container page 2.
                                lStatus = ExtractBitmapInMultiBitmapOwner(myGdPictureImage, myGdPictureImage.MultiBitmap.OwnerPage(nPage) - 1, sImageFormat, lPageID)
                            End If
                        Else
                            lStatus = GdPictureStatus.Aborted
                        End If
                        ' SelectedBitmapID changes only when loading succeeded. A failed load
                        ' leaves it as UpdateSelectedBitmap left it.
                        If lStatus = GdPictureStatus.OK Then myGdPictureImage.MultiBitmap.SelectedBitmapID = lPageID
                    End If
                    If lStatus = GdPictureStatus.OK Then
                        ' Joins all frame delays with commas. Str$ puts a leading space before
                        ' non-negative numbers, so delays 10 and 20 give " 10, 20".
                        If sImageFormat = "GIF" Then
                            Dim s As String = ""
                            For i As Integer = 0 To myGdPictureImage.MultiBitmap.BitmapCount - 1
                                If Len(s) > 0 Then s &= ","
                                s &= Str$(myGdPictureImage.MultiBitmap.FrameDelay(i))
                            Next i
                            Call TagSetULong(ImageID, Tags.TagFrameDelay, s, False)
                            Call TagSetShort(ImageID, Tags.TagLoopCount, Str$(myGdPictureImage.MultiBitmap.LoopCount), False)
                            ' The user comment tag is written only when the comment holds more
                            ' than whitespace.
                            If Len(Trim$(myGdPictureImage.MultiBitmap.UserComment)) > 0 Then
                                Call TagSetString(ImageID, Tags.TagExifUserComment, myGdPictureImage.MultiBitmap.UserComment, False)
                            End If
                        End If
                    End If
                Else
                    lStatus = GdPictureStatus.InvalidParameter
                End If
            Else
                lStatus = GdPictureStatus.UnsupportedImageFormat
            End If
            Return lStatus
        End Function

        ''' <summary>
        ''' Gives the caller an image for page nPage without changing the selection. When
        ''' bReleasePage comes back True, nImagePage is a new image the caller must dispose. When it
        ''' is False, nImagePage is ImageID itself and must not be disposed.
        ''' </summary>
        Friend Function GetBitmapInMultiBitmapDA(ByVal ImageID As Integer, ByVal nPage As Integer, ByRef nImagePage As Integer, ByRef bReleasePage As Boolean) As GdPictureStatus
            Dim myGdPictureImage As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
            If myGdPictureImage Is Nothing Then Return GdPictureStatus.InvalidParameter
            If IsMultiBitmap(ImageID) Then
                If (nPage < myGdPictureImage.MultiBitmap.BitmapCount) And (nPage >= 0) Then
                    ' When the page is already selected, ImageID itself is returned as the page
                    ' image.
                    If Not myGdPictureImage.MultiBitmap.IdxSelectedBitmap = nPage Then
                        ' Unlike SelectBitmapInMultiBitmap, the page's own stream is tried before
                        ' its owner page.
                        If Not myGdPictureImage.MultiBitmap.BitmapStreams(nPage) Is Nothing Then
                            GetBitmapInMultiBitmapDA = LoadFromStream(nImagePage, myGdPictureImage.MultiBitmap.BitmapStreams(nPage), False, True, True, False, DocumentFormat.DocumentFormatUNKNOWN)
                            bReleasePage = True
                        ElseIf Not myGdPictureImage.MultiBitmap.OwnerPage(nPage) = 0 Then
                            Dim sImageFormat As String = ""
                            If myGdPictureImage.IsMultiBitmapTiff Then
                                sImageFormat = "TIFF"
                            ElseIf myGdPictureImage.IsMultiBitmapGif Then
                                sImageFormat = "GIF"
                            ElseIf myGdPictureImage.IsMultiBitmapJB2 Then
                                sImageFormat = "JBIG2"
                            End If
                            ' The format string comes from the multi-bitmap flags. If none of them
                            ' is set it is empty, and the extraction returns Aborted on the
                            ' plug-in and GDI+ paths.
                            GetBitmapInMultiBitmapDA = ExtractBitmapInMultiBitmapOwner(myGdPictureImage, myGdPictureImage.MultiBitmap.OwnerPage(nPage) - 1, sImageFormat, nImagePage)
                            bReleasePage = True
                        Else
                            GetBitmapInMultiBitmapDA = GdPictureStatus.GenericError
                        End If
                    Else
                        bReleasePage = False
                        GetBitmapInMultiBitmapDA = GdPictureStatus.OK
                        nImagePage = ImageID
                    End If
                Else
                    GetBitmapInMultiBitmapDA = GdPictureStatus.InvalidParameter
                End If
            Else
                GetBitmapInMultiBitmapDA = GdPictureStatus.UnsupportedImageFormat
            End If
        End Function

        ''' <summary>
        ''' Removes the page at 1-based nPosition from a writable multi-page image. The per-page
        ''' arrays are shifted left, and the selection is kept on a valid page. Read-only containers
        ''' and unknown format strings give UnsupportedImageFormat.
        ''' </summary>
        Private Function DeletePageInMultiBitmap(ByVal ImageID As Integer, ByVal nPosition As Integer, ByVal sImageFormat As String) As GdPictureStatus
            Dim bMultiBitmap As Boolean, bSelect As Boolean
            Dim myGdPictureImage As GdPictureBitmapDescriptor
            Dim lIndex As Integer
            Dim lStatus As GdPictureStatus = GdPictureStatus.GenericError

            myGdPictureImage = oImgManager.GetGdPictureImage(ImageID, False)
            If myGdPictureImage Is Nothing Then Return GdPictureStatus.InvalidParameter

            Select Case sImageFormat
                Case "GIF" : bMultiBitmap = myGdPictureImage.IsMultiBitmapGif And Not myGdPictureImage.MultiBitmap.IsReadOnly
                Case "TIFF" : bMultiBitmap = myGdPictureImage.IsMultiBitmapTiff And Not myGdPictureImage.MultiBitmap.IsReadOnly
                Case "JBIG2" : bMultiBitmap = myGdPictureImage.IsMultiBitmapJB2 And Not myGdPictureImage.MultiBitmap.IsReadOnly
            End Select

            If bMultiBitmap Then
                ' nPosition runs from 1 to BitmapCount, unlike the 0-based page arguments
                ' elsewhere in this module.
                If nPosition <= myGdPictureImage.MultiBitmap.BitmapCount And nPosition > 0 Then
                    lStatus = GdPictureStatus.OK
                    ' When the selected page is deleted, its loaded image is disposed and the
                    ' selection is cleared before the arrays move. It is re-established after the
                    ' count drops.
                    If nPosition = myGdPictureImage.MultiBitmap.IdxSelectedBitmap + 1 Then
                        bSelect = True
                        myGdPictureImage.MultiBitmap.IdxSelectedBitmap = -1
                        Call DisposeImage(myGdPictureImage.MultiBitmap.SelectedBitmapID)
                        myGdPictureImage.MultiBitmap.SelectedBitmapID = 0
                    End If
                    ' The deleted page's stream is disposed before its slot is overwritten by the
                    ' shift.
                    Call modHelper.SafeStreamDispose(myGdPictureImage.MultiBitmap.BitmapStreams(nPosition - 1))
                    If myGdPictureImage.MultiBitmap.BitmapCount > 1 Then
                        ' Shifts every per-page array one slot left from the deleted position, so
                        ' that all five arrays keep the same length and order.
                        For lIndex = nPosition - 1 To myGdPictureImage.MultiBitmap.BitmapCount - 2
                            myGdPictureImage.MultiBitmap.BitmapStreams(lIndex) = myGdPictureImage.MultiBitmap.BitmapStreams(lIndex + 1)
                            myGdPictureImage.MultiBitmap.FrameDelay(lIndex) = myGdPictureImage.MultiBitmap.FrameDelay(lIndex + 1)
                            myGdPictureImage.MultiBitmap.FrameDisposal(lIndex) = myGdPictureImage.MultiBitmap.FrameDisposal(lIndex + 1)
                            myGdPictureImage.MultiBitmap.XmpField(lIndex) = myGdPictureImage.MultiBitmap.XmpField(lIndex + 1)
                            myGdPictureImage.MultiBitmap.OwnerPage(lIndex) = myGdPictureImage.MultiBitmap.OwnerPage(lIndex + 1)
                        Next lIndex
                        ' Shrinks each array to BitmapCount - 1 elements. When the last page is
                        ' deleted this block is skipped and the arrays keep one element while the
                        ' count drops to 0.
                        ReDim Preserve myGdPictureImage.MultiBitmap.BitmapStreams(myGdPictureImage.MultiBitmap.BitmapCount - 2)
                        ReDim Preserve myGdPictureImage.MultiBitmap.FrameDelay(myGdPictureImage.MultiBitmap.BitmapCount - 2)
                        ReDim Preserve myGdPictureImage.MultiBitmap.FrameDisposal(myGdPictureImage.MultiBitmap.BitmapCount - 2)
                        ReDim Preserve myGdPictureImage.MultiBitmap.XmpField(myGdPictureImage.MultiBitmap.BitmapCount - 2)
                        ReDim Preserve myGdPictureImage.MultiBitmap.OwnerPage(myGdPictureImage.MultiBitmap.BitmapCount - 2)
                    End If
                    myGdPictureImage.MultiBitmap.BitmapCount = myGdPictureImage.MultiBitmap.BitmapCount - 1
                    If bSelect Then
                        ' The same position is re-selected, or the previous one if the deleted
                        ' page was last. With 3 pages and position 3 deleted, the count becomes 2
                        ' and index 1 is selected.
                        If nPosition - 1 >= myGdPictureImage.MultiBitmap.BitmapCount Then nPosition -= 1
                        Select Case sImageFormat
                            Case "GIF" : Call GifSelectFrame(ImageID, nPosition - 1)
                            Case "TIFF" : Call TiffSelectPage(ImageID, nPosition - 1)
                            Case "JBIG2" : Call JB2SelectPage(ImageID, nPosition - 1)
                        End Select
                    Else
                        ' A deletion before the selected page moves the selected index down by
                        ' one. For example, selected index 4 with position 2 deleted becomes index
                        ' 3.
                        If myGdPictureImage.MultiBitmap.IdxSelectedBitmap > nPosition - 1 Then
                            myGdPictureImage.MultiBitmap.IdxSelectedBitmap = myGdPictureImage.MultiBitmap.IdxSelectedBitmap - 1
                        End If
                    End If
                Else
                    lStatus = GdPictureStatus.InvalidParameter
                End If
            Else
                lStatus = GdPictureStatus.UnsupportedImageFormat
            End If
            Return lStatus
        End Function

        ''' <summary>
        ''' Creates a new one-page TIFF or GIF multi-bitmap image, returned in nCreatedImage, whose
        ''' only page is ImageID encoded into a memory stream. Any other format gives Aborted.
        ''' </summary>
        Private Function CreateMultiBitmapFromImage(ByVal ImageID As Integer, ByRef nCreatedImage As Integer, ByVal ImageFormat As DocumentFormat) As GdPictureStatus
            Dim myGdPictureImage As GdPictureBitmapDescriptor, lIndex As Integer, lPageID As Integer, myStream As New IO.MemoryStream

            Select Case ImageFormat

                Case DocumentFormat.DocumentFormatTIFF
                    Dim bSupportColor As Boolean = False, nPixelFormat As PixelFormat
                    ' bSupportColor stays False unless the pixel format can be read. It then
                    ' follows HasGrayPalette and chooses the TIFF compression below.
                    If GetGdPictureImagePixelFormat(ImageID, nPixelFormat) = GdPictureStatus.OK Then
                        bSupportColor = HasGrayPalette(ImageID, False)
                    End If
                    If TorreZo.Gdiplus.GdiplusScan0Shadow.IsLibgdiplus Then
                        ' libgdiplus has no CCITT encoder: under Mono the plug-in writes the page
                        ' with the same compression, as it writes every multipage TIFF there.
                        CreateMultiBitmapFromImage = SaveAsTiffGdImgPlug(ImageID, myStream, If(bSupportColor, TiffCompression.TiffCompressionCCITT4, TiffCompression.TiffCompressionLZW), 75, False)
                    ElseIf bSupportColor Then
                        CreateMultiBitmapFromImage = SaveAsStreamGdip(ImageID, myStream, DocumentFormat.DocumentFormatTIFF, 4, True, True)
                    Else
                        CreateMultiBitmapFromImage = SaveAsStreamGdip(ImageID, myStream, DocumentFormat.DocumentFormatTIFF, 2, True, True)
                    End If

                Case DocumentFormat.DocumentFormatGIF
                    ' A GIF page is stored as a PNG encoding of the image.
                    CreateMultiBitmapFromImage = SaveAsStreamGdip(ImageID, myStream, DocumentFormat.DocumentFormatPNG, 0, True, True)

                Case Else
                    CreateMultiBitmapFromImage = GdPictureStatus.Aborted

            End Select

            ' On success the descriptor takes over myStream as page 0. Otherwise the stream is
            ' disposed here.
            If CreateMultiBitmapFromImage = GdPictureStatus.OK Then
                Dim bpp As Integer = BitDepthFromGdPictureImage(ImageID)
                myGdPictureImage = oImgManager.CreateGdPictureBitmap(nCreatedImage, IntPtr.Zero, ImageFormat, "", PixelSource.UnknownSource)
                Select Case ImageFormat
                    Case DocumentFormat.DocumentFormatTIFF : myGdPictureImage.IsMultiBitmapTiff = True
                    Case DocumentFormat.DocumentFormatGIF : myGdPictureImage.IsMultiBitmapGif = True
                End Select
                ' All five per-page arrays are created with one element so they match BitmapCount
                ' = 1.
                ReDim myGdPictureImage.MultiBitmap.BitmapStreams(0)
                ReDim myGdPictureImage.MultiBitmap.FrameDelay(0)
                ReDim myGdPictureImage.MultiBitmap.FrameDisposal(0)
                ReDim myGdPictureImage.MultiBitmap.XmpField(0)
                ReDim myGdPictureImage.MultiBitmap.OwnerPage(0)
                myGdPictureImage.MultiBitmap.BitmapCount = 1
                myGdPictureImage.MultiBitmap.BitmapStreams(0) = myStream
                ' Page 0 gets a frame delay of 25, a disposal of -1, no XMP, and OwnerPage 0,
                ' which marks it as backed by its own stream.
                myGdPictureImage.MultiBitmap.FrameDelay(0) = 25
                myGdPictureImage.MultiBitmap.FrameDisposal(0) = -1
                myGdPictureImage.MultiBitmap.XmpField(0) = Nothing
                myGdPictureImage.MultiBitmap.OwnerPage(0) = 0
                myGdPictureImage.MultiBitmap.IdxSelectedBitmap = 0
                ' The page is decoded from the stream just written and becomes the selected page.
                ' The load status is not checked, so SelectedBitmapID takes whatever lPageID
                ' holds.
                Call LoadFromStream(lPageID, myStream, False, True, True, False, ImageFormat)
                myGdPictureImage.MultiBitmap.SelectedBitmapID = lPageID
            Else
                Call modHelper.SafeStreamDispose(myStream)
            End If
            Return CreateMultiBitmapFromImage
        End Function

        ''' <summary>
        ''' Loads sFilePath into a temporary image and inserts it at nPosition through
        ''' InsertPageFromImageToMultiBitmap. The temporary image is disposed whether or not the
        ''' insert succeeded, and a failed load skips the insert.
        ''' </summary>
        Private Function InsertPageFromFileToMultiBitmap(ByVal ImageID As Integer, ByVal nPosition As Integer, ByVal sFilePath As String, ByVal bICM As Boolean, ByVal sImageFormat As String) As GdPictureStatus
            Dim lNewPage As Integer
            InsertPageFromFileToMultiBitmap = LoadFromFile(lNewPage, sFilePath, bICM, False, True, True, False, DocumentFormat.DocumentFormatUNKNOWN, False, False)
            If InsertPageFromFileToMultiBitmap = GdPictureStatus.OK Then
                InsertPageFromFileToMultiBitmap = InsertPageFromImageToMultiBitmap(ImageID, nPosition, lNewPage, sImageFormat)
                Call DisposeImage(lNewPage)
            End If
        End Function

#End Region

    End Module
End Namespace
