' Wraps GDI+ flat-API calls around a table of image descriptors, so callers work with integer
' image IDs instead of raw GDI+ pointers. Each creation path calls GDI+ first. Whenever a native
' image pointer comes back, it registers that pointer through CreateGdPictureBitmap with a format,
' a file path and a pixel-source tag, and hands the new ID to the caller. Lookups go through
' GetImageIDX, which yields -1 for an ID with no descriptor, and GetGdipImageFromTorreZoImage,
' which yields the native pointer for an ID. Composite routines such as the metafile rasteriser
' and the thumbnail builder chain these helpers, stop at the first non-OK status and dispose any
' image they created before failing. Most of the other functions pass pens, brushes, paths, fonts
' and graphics handles straight to GDI+ and leave releasing them to the caller.
Partial Module modMain

    Public Const GDPICTURE_VERSION As Double = 6.7005
    Public Const GDPICTURE_BITMAP_VERSION As Integer = 1
    Public Const GDPICTURE_VERSIONS As String = "6.7.5"
    Public DEBUG As Boolean = False
    Public Const DISABLE_GDIMGPLUG_LOADING As Boolean = False

    ''' <summary>
    ''' Descriptor table shared by every function here that takes an image ID; GetImageIDX maps an
    ''' ID to a slot in it, and CreateBitmapFromScan0 uses the value CreateGdPictureBitmap returns
    ''' directly as a slot index.
    ''' </summary>
    Private m_arGdPictureBitmap() As GdPictureBitmapDescriptor, m_GdPictureBitmapDescriptorLength As Integer = 0, m_GdPictureBitmapDescriptorUsed As Integer = 0

    ''' <summary>
    ''' Sets the descriptor's RemoveFileSource flag and replaces its stored path with sFileSource;
    ''' an ID with no descriptor is ignored silently, so the caller gets no sign that nothing was
    ''' changed.
    ''' </summary>
    Public Sub ForceRemoveFileSource(nImage As Integer, sFileSource As String)
        Dim nImageIDX As Integer
        nImageIDX = GetImageIDX(nImage, False)
        If nImageIDX <> -1 Then
            m_arGdPictureBitmap(nImageIDX).RemoveFileSource = True
            m_arGdPictureBitmap(nImageIDX).FileSource = sFileSource
        End If
    End Sub
    ''' <summary>
    ''' Stores keep in the descriptor's KeepGdipFlateImageOnRelease flag; as in
    ''' ForceRemoveFileSource, an unknown ID is a silent no-op.
    ''' </summary>
    Public Sub ForceKeepGdipFlateImageSrc(nImage As Integer, keep As Boolean)
        Dim nImageIDX As Integer
        nImageIDX = GetImageIDX(nImage, False)
        If nImageIDX <> -1 Then
            m_arGdPictureBitmap(nImageIDX).KeepGdipFlateImageOnRelease = keep   'due to a GDI+ issue, a specific handling is required n GdipFlate Mode when with GDI+ version lower than 1.1
        End If
    End Sub

    ''' <summary>
    ''' Decides from the file name's last three characters first, and only asks the image plugin to
    ''' inspect the file when that extension is not PDF, WMF or EMF.
    ''' </summary>
    Public Function GetDocumentFormatFromFile(FilePath As String) As DocumentFormat
        Dim docFormat As DocumentFormat
        Dim strFileExtension As String = ""
        docFormat = DocumentFormat.DocumentFormatUNKNOWN
        ' Paths of three characters or fewer leave the extension empty, which matches no case and
        ' goes straight to the plugin. Only the last three characters are taken, so "scan.pdf"
        ' yields "PDF" while "photo.tiff" yields "IFF".
        If Len(Trim(FilePath)) > 3 Then
            strFileExtension = UCase(Mid(Trim(FilePath), Len(Trim(FilePath)) - 2, 3))
        End If
        Select Case strFileExtension
            Case "PDF"
                docFormat = DocumentFormat.DocumentFormatPDF
            Case "WMF"
                docFormat = DocumentFormat.DocumentFormatWMF
            Case "EMF"
                docFormat = DocumentFormat.DocumentFormatEMF
        End Select
        If docFormat = DocumentFormat.DocumentFormatUNKNOWN Then
            ' The plugin's file-type code is mapped to a DocumentFormat, and whatever that mapping
            ' returns, unknown included, is the function's result.
            docFormat = modgdimgplug.GdImgPlugFormatToDocumentFormat(modgdimgplug._GDIMGPLUG_GetFileType(FilePath))
        End If
        Return docFormat
    End Function
    ''' <summary>
    ''' Returns 0 on success. Any exception while clearing or setting the clipboard is reported as
    ''' GenericError, for example a call from a thread not in single-threaded apartment mode or a
    ''' failure inside GetGdiplusBitmap or Clone.
    ''' </summary>
    Public Function CopyToClipboard(nImage As Integer) As GdPictureStatus
        CopyToClipboard = 0
        Try
            System.Windows.Forms.Clipboard.Clear()
            ' The clipboard gets its own copy: the image may be disposed before another program pastes.
            System.Windows.Forms.Clipboard.SetData(System.Windows.Forms.DataFormats.Bitmap, GetGdiplusBitmap(nImage).Clone())
        Catch
            CopyToClipboard = GdPictureStatus.GenericError
        End Try
    End Function
    ''' <summary>
    ''' The ID is checked before touching GDI+, so an unknown ID returns InvalidParameter and never
    ''' reaches GdipImageForceValidation.
    ''' </summary>
    Public Function ImageForceValidation(nImage As Integer) As GdPictureStatus
        Dim nImageIDX As Integer
        nImageIDX = GetImageIDX(nImage, False)
        If nImageIDX <> -1 Then
            Return modGdiPlus.GdipImageForceValidation(GetGdipImageFromTorreZoImage(nImage))
        End If
        Return GdPictureStatus.InvalidParameter
    End Function
    ''' <summary>
    ''' Copies a rectangle of the source image into a new bitmap in nPixelFormat. The GDI+ status is
    ''' returned as-is, but the clone is registered whenever a pointer came back. When none did,
    ''' nImageClone keeps whatever value the caller passed in, so callers must test the status
    ''' rather than the ID.
    ''' </summary>
    Public Function CloneBitmapAreaI(nXsrc As Integer, nYsrc As Integer, nWidth As Integer, nHeight As Integer, nPixelFormat As Integer, nImage As Integer, ByRef nImageClone As Integer) As GdPictureStatus
        Dim nImageClonePtr As IntPtr
        CloneBitmapAreaI = modGdiPlus.GdipCloneBitmapAreaI(nXsrc, nYsrc, nWidth, nHeight, nPixelFormat, GetGdipImageFromTorreZoImage(nImage), nImageClonePtr)
        If nImageClonePtr <> Nothing Then
            Dim nNewID As Integer
            ' A cloned bitmap has no file behind it, so it is registered with an unknown format,
            ' an empty path and the UnknownSource tag.
            CreateGdPictureBitmap(nNewID, nImageClonePtr, DocumentFormat.DocumentFormatUNKNOWN, "", modMain.PixelSource.UnknownSource)
            nImageClone = nNewID
        End If
    End Function
    ''' <summary>
    ''' Same pattern as CloneBitmapAreaI but copies the whole image; here the output ID comes first
    ''' in the parameter list, unlike the other creators.
    ''' </summary>
    Public Function CloneImage(ByRef nImageClone As Integer, nImage As Integer) As GdPictureStatus
        Dim nImageClonePtr As IntPtr
        CloneImage = modGdiPlus.GdipCloneImage(GetGdipImageFromTorreZoImage(nImage), nImageClonePtr)
        If nImageClonePtr <> Nothing Then
            Dim nNewID As Integer
            CreateGdPictureBitmap(nNewID, nImageClonePtr, DocumentFormat.DocumentFormatUNKNOWN, "", modMain.PixelSource.UnknownSource)
            nImageClone = nNewID
        End If
    End Function
    Public Function CreateImageAttributes(ByRef nImageAttr As IntPtr) As GdPictureStatus
        CreateImageAttributes = modGdiPlus.GdipCreateImageAttributes(nImageAttr)
    End Function
    ''' <summary>
    ''' The descriptor records FileSource but an empty path and an unknown format;
    ''' GetDocumentFormatFromFile is not consulted when loading this way.
    ''' </summary>
    Public Function CreateBitmapFromFile(ByVal sImagePath As String, ByRef nImage As Integer) As GdPictureStatus
        Dim nImagePtr As IntPtr
        CreateBitmapFromFile = modGdiPlus.GdipCreateBitmapFromFile(sImagePath, nImagePtr)
        If nImagePtr <> Nothing Then
            Dim nNewID As Integer
            CreateGdPictureBitmap(nNewID, nImagePtr, DocumentFormat.DocumentFormatUNKNOWN, "", modMain.PixelSource.FileSource)
            nImage = nNewID
        End If
    End Function
    ''' <summary>
    ''' Creates an empty nWidth by nHeight bitmap compatible with the given graphics handle; like
    ''' the clones, it is registered as UnknownSource.
    ''' </summary>
    Public Function CreateBitmapFromGraphics(nWidth As Integer, nHeight As Integer, nGraphics As IntPtr, ByRef nImage As Integer) As GdPictureStatus
        Dim nImagePtr As IntPtr
        CreateBitmapFromGraphics = modGdiPlus.GdipCreateBitmapFromGraphics(nWidth, nHeight, nGraphics, nImagePtr)
        If nImagePtr <> Nothing Then
            Dim nNewID As Integer
            CreateGdPictureBitmap(nNewID, nImagePtr, DocumentFormat.DocumentFormatUNKNOWN, "", modMain.PixelSource.UnknownSource)
            nImage = nNewID
        End If
    End Function
    ''' <summary>
    ''' Rasterises a metafile: it opens it with GDI+, creates a 32bpp premultiplied-ARGB bitmap
    ''' scaled by nScale, draws the metafile into it and frees the metafile. For a 100 by 50
    ''' metafile and nScale 2 the bitmap is 200 by 100; nScale 0.333 gives CInt(33.3) by
    ''' CInt(16.65), that is 33 by 17.
    ''' </summary>
    Public Function CreateBitmapFromMetaFile(sImagePath As String, nScale As Single, ByRef nImage As Integer) As GdPictureStatus
        Dim hdc As IntPtr, _imgheight As Integer, _imgwidth As Integer, nImageSrc As IntPtr
        ' Cleared first so that the failure branch at the end disposes only an image this call
        ' created, never an ID the caller already held.
        nImage = Nothing
        CreateBitmapFromMetaFile = modGdiPlus.GdipCreateMetafileFromFile(sImagePath, nImageSrc)
        If CreateBitmapFromMetaFile = GdPictureStatus.OK Then
            modGdiPlus.GdipGetImageWidth(nImageSrc, _imgwidth)
            modGdiPlus.GdipGetImageHeight(nImageSrc, _imgheight)
            ' Nothing as scan0 with stride 0 and bRemoveDataOnRelease False sends
            ' CreateBitmapFromScan0 down the branch that neither locks nor frees scan0.
            CreateBitmapFromMetaFile = modMain.CreateBitmapFromScan0(CInt(_imgwidth * nScale), CInt(_imgheight * nScale), 0, System.Drawing.Imaging.PixelFormat.Format32bppPArgb, Nothing, nImage, False, False)
            If CreateBitmapFromMetaFile = GdPictureStatus.OK Then
                CreateBitmapFromMetaFile = modMain.GetImageGraphicsContext(nImage, hdc, System.Drawing.Imaging.PixelFormat.Format32bppPArgb, True)
                If CreateBitmapFromMetaFile = GdPictureStatus.OK Then
                    CreateBitmapFromMetaFile = modGdiPlus.GdipDrawImageRectI(hdc, nImageSrc, 0, 0, CInt(_imgwidth * nScale), CInt(_imgheight * nScale))
                    ' The graphics handle is deleted right after drawing, whether or not the draw
                    ' succeeded. The metafile itself is disposed on every path once it has opened.
                    DeleteGraphics(hdc)
                End If
            End If
            modGdiPlus.GdipDisposeImage(nImageSrc)
        End If
        ' Any non-OK status, including one from the draw itself, disposes the partly built bitmap
        ' and returns ID 0.
        If CreateBitmapFromMetaFile <> GdPictureStatus.OK Then
            If nImage <> Nothing Then modMain.DisposeImage(nImage)
            nImage = Nothing
        End If
    End Function
    ''' <summary>
    ''' ICM variant of CreateBitmapFromFile: GDI+ applies the colour profile embedded in the file
    ''' while loading, and registration is otherwise identical.
    ''' </summary>
    Public Function CreateBitmapFromFileICM(ByVal sImagePath As String, ByRef nImage As Integer) As GdPictureStatus
        Dim nImagePtr As IntPtr
        CreateBitmapFromFileICM = modGdiPlus.GdipCreateBitmapFromFileICM(sImagePath, nImagePtr)
        If nImagePtr <> Nothing Then
            Dim nNewID As Integer
            CreateGdPictureBitmap(nNewID, nImagePtr, DocumentFormat.DocumentFormatUNKNOWN, "", modMain.PixelSource.FileSource)
            nImage = nNewID
        End If
    End Function
    ''' <summary>
    ''' Wraps an icon handle and tags the descriptor HIconSource, with no path and an unknown
    ''' format.
    ''' </summary>
    Public Function CreateBitmapFromHICON(hicon As IntPtr, ByRef nImage As Integer) As GdPictureStatus
        Dim nImagePtr As IntPtr
        CreateBitmapFromHICON = modGdiPlus.GdipCreateBitmapFromHICON(hicon, nImagePtr)
        If nImagePtr <> Nothing Then
            Dim nNewID As Integer
            CreateGdPictureBitmap(nNewID, nImagePtr, DocumentFormat.DocumentFormatUNKNOWN, "", modMain.PixelSource.HIconSource)
            nImage = nNewID
        End If
    End Function
    Public Function CreateBitmapFromGdiDib(ByRef ogdibitmapinfo As IntPtr, nImageData As IntPtr, ByRef nImage As Integer) As GdPictureStatus
        Dim nImagePtr As IntPtr
        CreateBitmapFromGdiDib = modGdiPlus.GdipCreateBitmapFromGdiDib(ogdibitmapinfo, nImageData, nImagePtr)
        If nImagePtr <> Nothing Then
            Dim nNewID As Integer
            CreateGdPictureBitmap(nNewID, nImagePtr, DocumentFormat.DocumentFormatUNKNOWN, "", modMain.PixelSource.DibSource)
            nImage = nNewID
        End If
    End Function
    ''' <summary>
    ''' nDeleteWmf is handed to GDI+, which uses it to decide whether disposing the metafile also
    ''' deletes hWmf; the placeable header supplies the bounds and units.
    ''' </summary>
    Public Function CreateMetafileFromWmf(hWmf As IntPtr, nDeleteWmf As Integer, ByRef oWmfPlaceableFileHeader As modTypes.WmfPlaceableFileHeader, ByRef nImage As Integer) As GdPictureStatus
        Dim nImagePtr As IntPtr
        CreateMetafileFromWmf = modGdiPlus.GdipCreateMetafileFromWmf(hWmf, nDeleteWmf, oWmfPlaceableFileHeader, nImagePtr)
        If nImagePtr <> Nothing Then
            Dim nNewID As Integer
            CreateGdPictureBitmap(nNewID, nImagePtr, DocumentFormat.DocumentFormatUNKNOWN, "", modMain.PixelSource.UnknownSource)
            nImage = nNewID
        End If
    End Function
    ''' <summary>
    ''' Same as the WMF wrapper but with no placeable header; both metafile wrappers register the
    ''' result as UnknownSource.
    ''' </summary>
    Public Function CreateMetafileFromEmf(hEmf As IntPtr, nDeleteEmf As Integer, ByRef nImage As Integer) As GdPictureStatus
        Dim nImagePtr As IntPtr
        CreateMetafileFromEmf = modGdiPlus.GdipCreateMetafileFromEmf(hEmf, nDeleteEmf, nImagePtr)
        If nImagePtr <> Nothing Then
            Dim nNewID As Integer
            CreateGdPictureBitmap(nNewID, nImagePtr, DocumentFormat.DocumentFormatUNKNOWN, "", modMain.PixelSource.UnknownSource)
            nImage = nNewID
        End If
    End Function
    ''' <summary>
    ''' GDI+ copies the HBITMAP's pixels into its own bitmap, so lhMemBmp and hpal stay the caller's
    ''' to delete.
    ''' </summary>
    Public Function CreateBitmapFromHBITMAP(lhMemBmp As IntPtr, hpal As IntPtr, ByRef nImage As Integer) As GdPictureStatus
        Dim nImagePtr As IntPtr
        CreateBitmapFromHBITMAP = modGdiPlus.GdipCreateBitmapFromHBITMAP(lhMemBmp, hpal, nImagePtr)
        If nImagePtr <> Nothing Then
            Dim nNewID As Integer
            CreateGdPictureBitmap(nNewID, nImagePtr, DocumentFormat.DocumentFormatUNKNOWN, "", modMain.PixelSource.HBitmapSource)
            nImage = nNewID
        End If
    End Function
    ''' <summary>
    ''' Uses the GDI+ built-in thumbnail, stretched to exactly nWidth by nHeight and registered as
    ''' MemorySource; unlike CreateThumbnailHQ, it keeps no aspect ratio and fills no background.
    ''' </summary>
    Public Function GetImageThumbnail(nImage As Integer, nWidth As Integer, nHeight As Integer, ByRef nThumbImage As Integer) As GdPictureStatus
        Dim nImagePtr As IntPtr
        ' The last two arguments, an abort callback and its data, are passed as 0.
        GetImageThumbnail = modGdiPlus.GdipGetImageThumbnail(GetGdipImageFromTorreZoImage(nImage), nWidth, nHeight, nImagePtr, 0, 0)
        If nImagePtr <> Nothing Then
            Dim nNewID As Integer
            CreateGdPictureBitmap(nNewID, nImagePtr, DocumentFormat.DocumentFormatUNKNOWN, "", modMain.PixelSource.MemorySource)
            nThumbImage = nNewID
        End If
    End Function
    ''' <summary>
    ''' Builds a Width by Height 32bpp premultiplied-ARGB thumbnail, fills it with BackColor, then
    ''' draws the source inside it, scaled to fit and centred, with high-quality bicubic
    ''' interpolation. Each size and resolution query stops the chain at the first non-OK status,
    ''' and any failure disposes the thumbnail and returns 0. Width and Height are expected to be
    ''' positive, since both are divided by.
    ''' </summary>
    Public Function CreateThumbnailHQ(ImageID As Integer, ByRef nThumbImage As Integer, Width As Integer, Height As Integer, BackColor As System.Drawing.Color) As GdPictureStatus
        Dim m_hdc As IntPtr, _ratioImage As Double, NewTop As Integer, NewLeft As Integer, NewWidth As Integer, NewHeight As Integer, _imgheight As Integer, factor As Double, _imgwidth As Integer, _imgResV As Single, _imgResH As Single
        nThumbImage = Nothing
        ' An ID of 0, which is what Nothing means for an Integer, is rejected as InvalidParameter
        ' before any GDI+ call.
        If ImageID <> Nothing Then
            CreateThumbnailHQ = GetHeight(ImageID, _imgheight)
            If CreateThumbnailHQ = GdPictureStatus.OK Then
                CreateThumbnailHQ = GetWidth(ImageID, _imgwidth)
                If CreateThumbnailHQ = GdPictureStatus.OK Then
                    CreateThumbnailHQ = GetVerticalResolution(ImageID, _imgResV)
                    If CreateThumbnailHQ = GdPictureStatus.OK Then
                        CreateThumbnailHQ = GetHorizontalResolution(ImageID, _imgResH)
                        If CreateThumbnailHQ = GdPictureStatus.OK Then
                            CreateThumbnailHQ = CreateBitmapFromScan0(Width, Height, 0, System.Drawing.Imaging.PixelFormat.Format32bppPArgb, Nothing, nThumbImage, False, False)
                            ' Clearing is skipped only when BackColor is fully transparent black,
                            ' which is what a new bitmap already holds.
                            If BackColor.ToArgb <> 0 Then
                                ' The clear's own status is not kept; only the canvas-creation
                                ' status in CreateThumbnailHQ gates the drawing below.
                                If modMain.GetImageGraphicsContext(nThumbImage, m_hdc, System.Drawing.Imaging.PixelFormat.Format32bppPArgb, True) = GdPictureStatus.OK Then
                                    modMain.GraphicsClear(m_hdc, CInt(BackColor.ToArgb))
                                    modMain.DeleteGraphics(m_hdc)
                                End If
                            End If
                            If CreateThumbnailHQ = GdPictureStatus.OK Then
                                ' The aspect ratio is corrected for non-square pixels. A 400 by
                                ' 200 image at 200 dpi horizontal and 100 dpi vertical gets 2 *
                                ' (100 / 200) = 1, so it is fitted as if it were square.
                                _ratioImage = (_imgwidth / _imgheight) * (_imgResV / _imgResH)
                                Dim _ratioFinal As Double = Width / Height
                                ' A source relatively taller than the target is fitted to Height,
                                ' otherwise to Width. For a 100 by 100 thumbnail of a 400 by 200
                                ' square-pixel image, ratio 2 is not below 1, so factor = 100 /
                                ' 400 = 0.25, width 100, height 50, left 0, top 25. A 200 by 400
                                ' image takes factor 0.25 from the height instead: width 50,
                                ' height 100, left 25, top 0.
                                If _ratioImage < _ratioFinal Then
                                    factor = Height / _imgheight * (_imgResV / _imgResH)
                                Else
                                    factor = Width / _imgwidth
                                End If
                                NewWidth = CInt(_imgwidth * factor)
                                ' Height comes from the width through the corrected ratio, not
                                ' from factor, so the pixel-aspect correction carries into the
                                ' drawn height in both branches.
                                NewHeight = CInt(NewWidth / _ratioImage)
                                NewLeft = CInt((Width - NewWidth) / 2)
                                NewTop = CInt((Height - NewHeight) / 2)
                                ' The whole source rectangle is drawn into the centred box, and
                                ' thumbnail pixels outside that box keep the BackColor fill.
                                CreateThumbnailHQ = modMain.DrawImageRect(nThumbImage, ImageID, NewLeft, NewTop, NewWidth, NewHeight, 0, 0, _imgwidth, _imgheight, System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic)
                            End If
                        End If
                    End If
                End If
            End If
        Else
            CreateThumbnailHQ = GdPictureStatus.InvalidParameter
        End If
        If CreateThumbnailHQ <> GdPictureStatus.OK Then
            If nThumbImage <> Nothing Then DisposeImage(nThumbImage)
            nThumbImage = Nothing
        End If
    End Function

    ''' <summary>
    ''' Wraps a pixel buffer in a registered bitmap. With bRemoveDataOnRelease, scan0 is treated as
    ''' a global memory handle; otherwise it is a plain pointer, and on the direct GDI+ fallback a
    ''' Nothing scan0 makes GDI+ allocate the pixels itself. FromGdipAlloc chooses both the
    ''' allocator that frees a copied buffer and the source tag the descriptor receives.
    ''' </summary>
    Public Function CreateBitmapFromScan0(nWidth As Integer, nHeight As Integer, nStride As Integer, nPixelFormat As System.Drawing.Imaging.PixelFormat, scan0 As IntPtr, ByRef nImage As Integer, bRemoveDataOnRelease As Boolean, FromGdipAlloc As Boolean) As GdPictureStatus
        Dim nImagePtr As IntPtr, _ret As Integer, _nImage As Integer, scan0Ptr As IntPtr, bCopied As Boolean
        If bRemoveDataOnRelease = True Then
            ' A global handle is not an address, so it is locked to get the pointer the copy
            ' reads, then unlocked as soon as the copying call returns.
            scan0Ptr = modWinapi.GlobalLock(scan0)
            CreateBitmapFromScan0 = GdipCreateBitmapFromScan0Copy(nWidth, nHeight, nStride, nPixelFormat, scan0Ptr, nImagePtr, bCopied)
            modWinapi.GlobalUnlock(scan0)
            ' A copied buffer is not the bitmap's memory, so it goes back to its allocator now.
            If bCopied Then
                If FromGdipAlloc Then modGdiPlus.GdipFree(scan0) Else modWinapi.GlobalFree(scan0)
            End If
        Else
            CreateBitmapFromScan0 = GdipCreateBitmapFromScan0Copy(nWidth, nHeight, nStride, nPixelFormat, scan0, nImagePtr, bCopied)
            ' If the copying call fails, a garbage collection is forced and GDI+ is asked to build
            ' the bitmap on scan0 directly; in that case the image uses the caller's buffer, which
            ' must stay valid for as long as the image exists.
            If CreateBitmapFromScan0 <> GdPictureStatus.OK Then
                GC.Collect()
                CreateBitmapFromScan0 = modGdiPlus.GdipCreateBitmapFromScan0(nWidth, nHeight, nStride, CInt(nPixelFormat), scan0, nImagePtr)
            End If
        End If
        If nImagePtr <> Nothing Then
            ' The source tag follows the allocator: GdipMemoryAllocation for buffers from GDI+,
            ' MemorySource otherwise.
            If FromGdipAlloc = True Then
                _ret = modMain.CreateGdPictureBitmap(_nImage, nImagePtr, DocumentFormat.DocumentFormatUNKNOWN, "", modMain.PixelSource.GdipMemoryAllocation)
            Else
                _ret = modMain.CreateGdPictureBitmap(_nImage, nImagePtr, DocumentFormat.DocumentFormatUNKNOWN, "", modMain.PixelSource.MemorySource)
            End If
            ' _ret, the value CreateGdPictureBitmap returns, is used as the descriptor's slot
            ' index, and the handle or pointer the caller passed is stored there.
            m_arGdPictureBitmap(_ret).MemoryHandle = scan0
            nImage = _nImage
            ' RemoveMemorySource is set only when the data was not copied, because a copied buffer
            ' has already been returned to its allocator above.
            If bRemoveDataOnRelease = True And Not bCopied Then m_arGdPictureBitmap(_ret).RemoveMemorySource = True
        End If
    End Function
    ''' <summary>
    ''' Font handles created here are released with DeleteFont, string formats with
    ''' DeleteStringFormat and font families with DeleteFontFamily.
    ''' </summary>
    Public Function CreateFont(nFontFam As IntPtr, nFontSize As Single, nFontStyle As Integer, nUnitPoint As Integer, ByRef nCurFont As IntPtr) As GdPictureStatus
        Return modGdiPlus.GdipCreateFont(nFontFam, nFontSize, nFontStyle, nUnitPoint, nCurFont)
    End Function
    Public Function CreateStringFormat(formatAttributes As Integer, language As Short, ByRef StringFormat As IntPtr) As GdPictureStatus
        Return modGdiPlus.GdipCreateStringFormat(formatAttributes, language, StringFormat)
    End Function
    Public Function CreateFontFamilyFromName(sFontName As String, nFontCollection As Integer, ByRef nFontFamily As IntPtr) As GdPictureStatus
        Return modGdiPlus.GdipCreateFontFamilyFromName(sFontName, nFontCollection, nFontFamily)
    End Function
    Public Function MeasureString(nGraphics As IntPtr, sText As String, Length As Integer, thefont As IntPtr, ByRef layoutRect As modTypes.RECTF, StringFormat As IntPtr, ByRef boundingBox As modTypes.RECTF, ByRef codepointsFitted As Integer, ByRef linesFilled As Integer) As GdPictureStatus
        Return modGdiPlus.GdipMeasureString(nGraphics, sText, Length, thefont, layoutRect, StringFormat, boundingBox, codepointsFitted, linesFilled)
    End Function
    Public Function DrawString(nGraphics As IntPtr, sText As String, Length As Integer, thefont As IntPtr, ByRef layoutRect As modTypes.RECTF, StringFormat As IntPtr, Brush As IntPtr) As GdPictureStatus
        Return modGdiPlus.GdipDrawString(nGraphics, sText, Length, thefont, layoutRect, StringFormat, Brush)
    End Function
    ''' <summary>
    ''' Colours are converted with ToArgb because the GDI+ flat API takes 32-bit ARGB integers; the
    ''' pen, fill and gradient creators below do the same.
    ''' </summary>
    Public Function CreateLineBrushI(ByRef pt1 As System.Drawing.Point, ByRef pt2 As System.Drawing.Point, nStartColor As System.Drawing.Color, nEndColor As System.Drawing.Color, nWrapMode As Integer, ByRef nBrush As IntPtr) As GdPictureStatus
        Return modGdiPlus.GdipCreateLineBrushI(pt1, pt2, nStartColor.ToArgb, nEndColor.ToArgb, nWrapMode, nBrush)
    End Function
    Public Function CreatePen1(nColor As System.Drawing.Color, nPenWidth As Single, nUnit As Integer, ByRef npen As IntPtr) As GdPictureStatus
        Return modGdiPlus.GdipCreatePen1(nColor.ToArgb, nPenWidth, nUnit, npen)
    End Function
    Public Function SetPenEndCap(pen As IntPtr, endCap As Integer) As GdPictureStatus
        Return modGdiPlus.GdipSetPenEndCap(pen, endCap)
    End Function
    Public Function CreatePen2(nBrush As IntPtr, nPenWidth As Single, nUnit As Integer, ByRef npen As IntPtr) As GdPictureStatus
        Return modGdiPlus.GdipCreatePen2(nBrush, nPenWidth, nUnit, npen)
    End Function
    Public Function CreateSolidFill(nColor As System.Drawing.Color, ByRef nBrush As IntPtr) As GdPictureStatus
        Return modGdiPlus.GdipCreateSolidFill(nColor.ToArgb, nBrush)
    End Function
    Public Function DeleteBrush(nBrush As IntPtr) As GdPictureStatus
        Return modGdiPlus.GdipDeleteBrush(nBrush)
    End Function
    Public Function DeleteFont(nFont As IntPtr) As GdPictureStatus
        Return modGdiPlus.GdipDeleteFont(nFont)
    End Function
    Public Function DeleteFontFamily(nFontFamily As IntPtr) As GdPictureStatus
        Return modGdiPlus.GdipDeleteFontFamily(nFontFamily)
    End Function
    ''' <summary>
    ''' A zero handle returns InvalidParameter without calling GDI+, so a handle whose creation
    ''' failed can be passed here harmlessly.
    ''' </summary>
    Public Function DeleteGraphics(nGraphics As IntPtr) As GdPictureStatus
        If nGraphics <> Nothing Then
            Return modGdiPlus.GdipDeleteGraphics(nGraphics)
        End If
        Return GdPictureStatus.InvalidParameter
    End Function
    Public Function DisposeImageAttributes(nImageAttr As IntPtr) As GdPictureStatus
        Return modGdiPlus.GdipDisposeImageAttributes(nImageAttr)
    End Function
    Public Function DeleteRegion(nRegion As IntPtr) As GdPictureStatus
        Return modGdiPlus.GdipDeleteRegion(nRegion)
    End Function
    Public Function SetStringFormatAlign(StringFormat As IntPtr, Align As Integer) As GdPictureStatus
        Return modGdiPlus.GdipSetStringFormatAlign(StringFormat, Align)
    End Function
    Public Function SetStringFormatLineAlign(StringFormat As IntPtr, Align As Integer) As GdPictureStatus
        Return modGdiPlus.GdipSetStringFormatLineAlign(StringFormat, Align)
    End Function
    Public Function SetClipRegion(nGraphics As IntPtr, region As IntPtr, CombineMd As Integer) As GdPictureStatus
        Return modGdiPlus.GdipSetClipRegion(nGraphics, region, CombineMd)
    End Function
    Public Function DeletePen(npen As IntPtr) As GdPictureStatus
        Return modGdiPlus.GdipDeletePen(npen)
    End Function
    Public Function CreateLineBrushFromRect(ByRef RECT As modTypes.RECTF, color1 As System.Drawing.Color, color2 As System.Drawing.Color, Mode As Integer, WrapMd As Integer, ByRef lineGradient As IntPtr) As GdPictureStatus
        Return modGdiPlus.GdipCreateLineBrushFromRect(RECT, color1.ToArgb, color2.ToArgb, Mode, WrapMd, lineGradient)
    End Function
    Public Function DeleteStringFormat(nStringFormat As IntPtr) As GdPictureStatus
        Return modGdiPlus.GdipDeleteStringFormat(nStringFormat)
    End Function
    Public Function SetStringFormatFlags(StringFormat As IntPtr, flags As Integer) As GdPictureStatus
        Return modGdiPlus.GdipSetStringFormatFlags(StringFormat, flags)
    End Function
    ''' <summary>
    ''' GDI+ converts Count points starting at Points in place, from srcSpace to destSpace
    ''' coordinates.
    ''' </summary>
    Public Function TransformPoints(nGraphics As IntPtr, destSpace As Integer, srcSpace As Integer, ByRef Points As System.Drawing.PointF, Count As Integer) As GdPictureStatus
        Return modGdiPlus.GdipTransformPoints(nGraphics, destSpace, srcSpace, Points, Count)
    End Function
    Public Function DrawRectangleI(nGraphics As IntPtr, pen As IntPtr, X As Integer, y As Integer, Width As Integer, Height As Integer) As GdPictureStatus
        Return modGdiPlus.GdipDrawRectangleI(nGraphics, pen, X, y, Width, Height)
    End Function
    Public Function DrawRectangles(nGraphics As IntPtr, pen As IntPtr, ByRef rects As modTypes.RECTF, Count As Integer) As GdPictureStatus
        Return modGdiPlus.GdipDrawRectangles(nGraphics, pen, rects, Count)
    End Function
    Public Function DrawClosedCurveI(nGraphics As IntPtr, pen As IntPtr, ByRef Points As System.Drawing.Point, Count As Integer) As GdPictureStatus
        Return modGdiPlus.GdipDrawClosedCurveI(nGraphics, pen, Points, Count)
    End Function
    Public Function DrawCurveI(nGraphics As IntPtr, pen As IntPtr, ByRef Points As System.Drawing.Point, Count As Integer) As GdPictureStatus
        Return modGdiPlus.GdipDrawCurveI(nGraphics, pen, Points, Count)
    End Function
    Public Function DrawPolygonI(nGraphics As IntPtr, pen As IntPtr, ByRef Points As System.Drawing.Point, Count As Integer) As GdPictureStatus
        Return modGdiPlus.GdipDrawPolygonI(nGraphics, pen, Points, Count)
    End Function
    Public Function FillPolygonI(nGraphics As IntPtr, Brush As IntPtr, ByRef Points As System.Drawing.Point, Count As Integer, fillmd As Integer) As GdPictureStatus
        Return modGdiPlus.GdipFillPolygonI(nGraphics, Brush, Points, Count, fillmd)
    End Function
    Public Function FillClosedCurve2I(nGraphics As IntPtr, Brush As IntPtr, ByRef Points As System.Drawing.Point, Count As Integer, tension As Single, fillMD As Integer) As GdPictureStatus
        Return modGdiPlus.GdipFillClosedCurve2I(nGraphics, Brush, Points, Count, tension, fillMD)
    End Function
    Public Function DrawEllipseI(nGraphics As IntPtr, pen As IntPtr, X As Integer, y As Integer, Width As Integer, Height As Integer) As GdPictureStatus
        Return modGdiPlus.GdipDrawEllipseI(nGraphics, pen, X, y, Width, Height)
    End Function
    Public Function FillEllipseI(nGraphics As IntPtr, Brush As IntPtr, X As Integer, y As Integer, Width As Integer, Height As Integer) As GdPictureStatus
        Return modGdiPlus.GdipFillEllipseI(nGraphics, Brush, X, y, Width, Height)
    End Function
    Public Function DrawPie(nGraphics As IntPtr, pen As IntPtr, X As Single, y As Single, Width As Single, Height As Single, StartAngle As Single, sweepAngle As Single) As GdPictureStatus
        Return modGdiPlus.GdipDrawPie(nGraphics, pen, X, y, Width, Height, StartAngle, sweepAngle)
    End Function
    Public Function DrawArcI(nGraphics As IntPtr, pen As IntPtr, X As Integer, y As Integer, Width As Integer, Height As Integer, StartAngle As Single, sweepAngle As Single) As GdPictureStatus
        Return modGdiPlus.GdipDrawArcI(nGraphics, pen, X, y, Width, Height, StartAngle, sweepAngle)
    End Function
    Public Function DrawBezierI(nGraphics As IntPtr, pen As IntPtr, X1 As Integer, y1 As Integer, X2 As Integer, Y2 As Integer, X3 As Integer, Y3 As Integer, x4 As Integer, y4 As Integer) As GdPictureStatus
        Return modGdiPlus.GdipDrawBezierI(nGraphics, pen, X1, y1, X2, Y2, X3, Y3, x4, y4)
    End Function
    Public Function DrawFillPie(nGraphics As IntPtr, Brush As IntPtr, X As Single, y As Single, Width As Single, Height As Single, StartAngle As Single, sweepAngle As Single) As GdPictureStatus
        Return modGdiPlus.GdipFillPie(nGraphics, Brush, X, y, Width, Height, StartAngle, sweepAngle)
    End Function
    ''' <summary>
    ''' brushmode is the fill mode the path is created with; release the path with DeletePath.
    ''' </summary>
    Public Function CreatePath(brushmode As Integer, ByRef nPath As IntPtr) As GdPictureStatus
        Return modGdiPlus.GdipCreatePath(brushmode, nPath)
    End Function
    ''' <summary>
    ''' The gradient brush takes its boundary from Path and is released with DeleteBrush like any
    ''' other brush.
    ''' </summary>
    Public Function CreatePathGradientFromPath(Path As IntPtr, ByRef polyGradient As IntPtr) As GdPictureStatus
        Return modGdiPlus.GdipCreatePathGradientFromPath(Path, polyGradient)
    End Function
    Public Function SetPathGradientCenterColor(Brush As IntPtr, lColors As System.Drawing.Color) As GdPictureStatus
        Return modGdiPlus.GdipSetPathGradientCenterColor(Brush, lColors.ToArgb)
    End Function
    ''' <summary>
    ''' Release the region with DeleteRegion; SetClipRegion applies it to a graphics handle with the
    ''' given combine mode.
    ''' </summary>
    Public Function CreateRegionPath(nPath As IntPtr, ByRef nRegion As IntPtr) As GdPictureStatus
        Return modGdiPlus.GdipCreateRegionPath(nPath, nRegion)
    End Function
    Public Function AddPathEllipseI(Path As IntPtr, X As Integer, y As Integer, Width As Integer, Height As Integer) As GdPictureStatus
        Return modGdiPlus.GdipAddPathEllipseI(Path, X, y, Width, Height)
    End Function
    Public Function SetPathGradientCenterPointI(Brush As IntPtr, ByRef Points As System.Drawing.Point) As GdPictureStatus
        Return modGdiPlus.GdipSetPathGradientCenterPointI(Brush, Points)
    End Function
    ''' <summary>
    ''' ARGB must hold at least one colour, since the first converted element is what gets passed.
    ''' Count is ByRef because GDI+ writes back how many surround colours it set.
    ''' </summary>
    Public Function SetPathGradientSurroundColorsWithCount(Brush As IntPtr, ARGB() As System.Drawing.Color, ByRef Count As Integer) As GdPictureStatus
        Dim colors() As Integer = Array.ConvertAll(ARGB, Function(c As System.Drawing.Color) c.ToArgb)
        Return modGdiPlus.GdipSetPathGradientSurroundColorsWithCount(Brush, colors(0), Count)
    End Function
    Public Function SetPathGradientFocusScales(Brush As IntPtr, xScale As Single, yScale As Single) As GdPictureStatus
        Return modGdiPlus.GdipSetPathGradientFocusScales(Brush, xScale, yScale)
    End Function
    Public Function AddPathPolygonI(nPath As IntPtr, ByRef Points As System.Drawing.Point, nPoints As Integer) As GdPictureStatus
        Return modGdiPlus.GdipAddPathPolygonI(nPath, Points, nPoints)
    End Function
    Public Function fillPath(nGraphics As IntPtr, nBrushBG As IntPtr, nPath As IntPtr) As GdPictureStatus
        Return modGdiPlus.GdipFillPath(nGraphics, nBrushBG, nPath)
    End Function
    Public Function AddPathLine(nPath As IntPtr, X1 As Single, y1 As Single, X2 As Single, Y2 As Single) As GdPictureStatus
        Return modGdiPlus.GdipAddPathLine(nPath, X1, y1, X2, Y2)
    End Function
    Public Function AddPathArc(nPath As IntPtr, X As Single, y As Single, Width As Single, Height As Single, StartAngle As Single, sweepAngle As Single) As GdPictureStatus
        Return modGdiPlus.GdipAddPathArc(nPath, X, y, Width, Height, StartAngle, sweepAngle)
    End Function
    Public Function DeletePath(nPath As IntPtr) As GdPictureStatus
        Return modGdiPlus.GdipDeletePath(nPath)
    End Function
    Public Function DrawPath(nGraphics As IntPtr, npen As IntPtr, nPath As IntPtr) As GdPictureStatus
        Return modGdiPlus.GdipDrawPath(nGraphics, npen, nPath)
    End Function
    ''' <summary>
    ''' Draws a registered image onto a device context at destination nXsrc, nYsrc with size nWidth
    ''' by nHeight, read in nUnitMode page units. A temporary GDI+ graphics object is created on the
    ''' HDC for this call and deleted before returning, and an unknown ID returns InvalidParameter
    ''' without touching the HDC.
    ''' </summary>
    Public Function DrawGdPictureImageOnHDC(nImage As Integer, nHDC As IntPtr, nXsrc As Single, nYsrc As Single, nWidth As Single, nHeight As Single, Optional nSmoothingMode As Integer = 3, Optional nInterpolationMode As Integer = 0, Optional nUnitMode As Integer = 2) As GdPictureStatus
        Dim nThumbHDC As IntPtr
        If GetImageIDX(nImage, False) <> -1 Then
            DrawGdPictureImageOnHDC = modGdiPlus.GdipCreateFromHDC(nHDC, nThumbHDC)
            If DrawGdPictureImageOnHDC = GdPictureStatus.OK Then
                ' Out-of-range modes are replaced rather than rejected: a smoothing mode outside 0
                ' to 4 becomes 3, and an interpolation mode outside 0 to 7 becomes 5; nUnitMode is
                ' passed on unchecked.
                If nSmoothingMode < 0 Or nSmoothingMode > 4 Then nSmoothingMode = 3
                If nInterpolationMode < 0 Or nInterpolationMode > 7 Then nInterpolationMode = 5
                modGdiPlus.GdipSetPageUnit(nThumbHDC, nUnitMode)
                modGdiPlus.GdipSetSmoothingMode(nThumbHDC, nSmoothingMode)
                modGdiPlus.GdipSetInterpolationMode(nThumbHDC, nInterpolationMode)
                modGdiPlus.GdipSetCompositingQuality(nThumbHDC, 3)
                modGdiPlus.GdipSetPixelOffsetMode(nThumbHDC, 4)
                DrawGdPictureImageOnHDC = modGdiPlus.GdipDrawImageRect(nThumbHDC, GetGdipImageFromTorreZoImage(nImage), nXsrc, nYsrc, nWidth, nHeight)
                If DrawGdPictureImageOnHDC <> GdPictureStatus.OK Then 'failed due to GDI version compatibility, retry with advanced low settings
                    modGdiPlus.GdipSetSmoothingMode(nThumbHDC, 3)
                    modGdiPlus.GdipSetInterpolationMode(nThumbHDC, 5)
                    modGdiPlus.GdipSetCompositingQuality(nThumbHDC, 1)
                    modGdiPlus.GdipSetPixelOffsetMode(nThumbHDC, 3)
                    ' The retry's status becomes the result, and the temporary graphics object is
                    ' deleted after either attempt.
                    DrawGdPictureImageOnHDC = modGdiPlus.GdipDrawImageRect(nThumbHDC, GetGdipImageFromTorreZoImage(nImage), nXsrc, nYsrc, nWidth, nHeight)
                End If
                modGdiPlus.GdipDeleteGraphics(nThumbHDC)
            End If
        Else
            DrawGdPictureImageOnHDC = GdPictureStatus.InvalidParameter
        End If
    End Function
    ''' <summary>
    ''' The caller owns the returned graphics handle and releases it with DeleteGraphics.
    ''' </summary>
    Public Function CreateFromHDC(hdc As IntPtr, ByRef nGraphics As IntPtr) As GdPictureStatus
        Return modGdiPlus.GdipCreateFromHDC(hdc, nGraphics)
    End Function
End Module
