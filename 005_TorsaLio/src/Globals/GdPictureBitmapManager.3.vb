' Loads images into the shared image manager (oImgManager) from files, byte arrays, strings,
' streams, the clipboard, GDI+ images, .NET Bitmaps and packed GDI DIBs, and saves a writable
' multi-frame GIF through the gdimgplug library. The loaders call each other. LoadFromString feeds
' LoadFromByteArray. LoadFromByteArray either writes a temporary file for LoadFromFile or wraps
' the bytes in a MemoryStream for LoadFromStream. When the gdimgplug stream codec does not load
' the data, LoadFromStream reads the stream into a byte array and calls LoadFromByteArray again
' with the file cache on. That call ends in LoadFromFile, so the loop does not repeat.
' LoadFromFile tries GDI+ and gdimgplug decoders in turn and falls back to the JBIG2 decoder.
' BitmapLockBits and BitmapUnlockBits are used as a pair on the GDI+ bitmap behind an image.
Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.Windows.Forms
Imports System.Text
Imports TorsaLio.Gdiplus
Imports TorsaLio.FiltersLibImports
Imports TorsaLio.WinApiInvokes
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports TorsaLio.GdImgPlugImports
Imports System.IO

Namespace Globals
Partial Friend Module GdPictureBitmapManager


    ''' <summary>
    ''' Rebuilds the GIF file frame by frame. Each frame is brought to 8 bpp indexed, turned into a
    ''' gdimgplug DIB, given its delay, disposal and (first frame only) loop count, and appended to
    ''' a new multi-page container. The container is then closed. A missing image gives
    ''' InvalidParameter, an image that is not a writable GIF multi-bitmap gives
    ''' UnsupportedImageFormat, and a missing gdimgplug gives GdimgplugDllRequired.
    ''' </summary>
    Friend Function GifSavegdimgplug(ByVal ImageID As Integer, ByVal filePath As String) As GdPictureStatus

        Dim i As Integer
        Dim delays() As Integer
        Dim ColorDepth As Integer
        Dim Pit As IntPtr
        Dim EffectError As Double
        Dim oFilters As cFilters
        Dim RC As modTypes.RECT
        Dim Bitmap As GdPictureBitmapDescriptor
        Dim TwoColors As Boolean
        Dim CanDispose As Boolean
        Dim currentImageId As Integer
        Dim currentPixelFormat As PixelFormat
        Dim nativeStatus As Integer
        Dim sta As GdPictureStatus

        sta = GdPictureStatus.OK
        ' Starts as a one-element array that GifGetFrameDelay is given to fill. The loop below
        ' reads delays(i) for every frame index.
        ReDim delays(0)
        oFilters = New cFilters()
        Bitmap = oImgManager.GetGdPictureImage(ImageID, False)
        If Bitmap Is Nothing Then Return GdPictureStatus.InvalidParameter
        If Bitmap.IsMultiBitmapGif And Not Bitmap.MultiBitmap.IsReadOnly Then
            If EnableGdImgPlug(True) Then

                oImgManager.UpdateSelectedBitmap(ImageID, "GIF", False)
                GifGetFrameDelay(ImageID, delays)

                ' Any existing file is removed first. If the delete throws, the exception becomes
                ' the returned status and nothing is written.
                If File.Exists(filePath) Then
                    Try
                        File.Delete(filePath)
                    Catch ex As Exception
                        sta = ToGdPictureStatus(ex)
                    End Try
                End If
                If sta = GdPictureStatus.OK Then
                    ' A zero handle means the output container could not be opened, which is
                    ' reported as CanNotCreateFile.
                    Dim mBmP = GDIMGPLUG_OpenMultiBitmapU(25, filePath, 1, 0, 0, 0)

                    If mBmP <> IntPtr.Zero Then
                        For i = 0 To Bitmap.MultiBitmap.BitmapCount - 1
                            ' After the first failing frame, sta stays non-OK and the remaining
                            ' iterations do nothing, so the loop stops writing at the first error.
                            If sta = GdPictureStatus.OK Then
                                ' CanDispose reports whether currentImageId is an image this loop
                                ' must dispose of rather than the frame held by the multi-bitmap.
                                sta = GetBitmapInMultiBitmapDA(ImageID, i, currentImageId, CanDispose)
                                If sta = GdPictureStatus.OK Then
                                    GetGdPictureImagePixelFormat(currentImageId, currentPixelFormat)
                                    ColorDepth = BitDepthFromPixelFormat(currentPixelFormat)
                                    ' Frames already at 8 bpp go straight to the DIB conversion.
                                    ' Any other depth is cloned first, unless the image is already
                                    ' owned, so that alpha removal and quantization never touch
                                    ' the multi-bitmap's own frame.
                                    If ColorDepth <> 8 Then
                                        If CanDispose = False Then
                                            CanDispose = True
                                            sta = CreateClonedGdPictureImageI(currentImageId, currentImageId, False)
                                        End If
                                        ' Alpha is stripped before quantization. An EffectError
                                        ' above zero from the filter sets TwoColors, which is
                                        ' passed to Quantization.
                                        If IsPixelFormatHasAlpha(currentPixelFormat) Then
                                            EffectError = 0
                                            ' The filter rectangle covers the whole frame: left
                                            ' and top 0, right set to the width, bottom set to the
                                            ' height.
                                            RC.LeftRect = 0
                                            RC.Top = 0
                                            GetHeight(currentImageId, RC.Bottom)
                                            GetWidth(currentImageId, RC.RightRect)
                                            oFilters.CheckLicense = False
                                            oFilters.ApplyFilter(modFiltersDll.GdPictureFilter.GPF_RemoveAlphaChannel, currentImageId, Nothing, RC, Nothing, 0, 0, 0, Nothing, Nothing, Nothing, EffectError)
                                            If EffectError > 0 Then TwoColors = True
                                        End If
                                        ' The quantized 256-colour 8 bpp indexed image comes back
                                        ' as an image ID in nativeStatus. The pre-quantization
                                        ' image is disposed and replaced. CanDispose is already
                                        ' True here, so the quantized image is released at the end
                                        ' of the iteration.
                                        sta = Quantization(currentImageId, nativeStatus, 256, TwoColors, Color.Blue, False, PixelFormat.Format8bppIndexed, 0)
                                        If sta = GdPictureStatus.OK Then
                                            DisposeImage(currentImageId)
                                            currentImageId = nativeStatus
                                        End If
                                    End If
                                    If sta = GdPictureStatus.OK Then
                                        Pit = New IntPtr(0)
                                        sta = GdPictureImageToGdImgPlugDib(Pit, currentImageId, False)
                                        If sta = GdPictureStatus.OK Then
                                            ' The stored delay is multiplied by 10 before writing,
                                            ' so a stored delay of 5 is written as 50.
                                            GDIMGPLUG_WriteFrameDelay(Pit, delays(i) * 10)
                                            ' A disposal value of -1 leaves the frame without a
                                            ' written disposal method. Any other value is narrowed
                                            ' to a Byte.
                                            If Not Bitmap.MultiBitmap.FrameDisposal(i) = -1 Then
                                                GDIMGPLUG_WriteFrameDisposal(Pit, CByte(Bitmap.MultiBitmap.FrameDisposal(i)))
                                            End If
                                            ' Only the first frame carries the loop count.
                                            If i = 0 Then GDIMGPLUG_WriteLoopCount(Pit, Bitmap.MultiBitmap.LoopCount)
                                            GDIMGPLUG_AppendPage(mBmP, Pit)
                                            GDIMGPLUG_Unload(Pit)
                                        End If
                                    End If
                                    ' Only images this iteration cloned or quantized are disposed.
                                    ' Frames borrowed from the multi-bitmap are left alone.
                                    If CanDispose = True Then DisposeImage(currentImageId)
                                End If
                            End If
                        Next

                        If sta = GdPictureStatus.OK Then
                            ' Closing is what completes the file. A return value other than 1 is
                            ' reported as GenericError, and a file that still does not exist
                            ' afterwards is reported as CanNotCreateFile.
                            sta = IIf(GDIMGPLUG_CloseMultiBitmap(mBmP, 0) = 1, GdPictureStatus.OK, GdPictureStatus.GenericError)
                            If sta = GdPictureStatus.OK Then
                                If Not File.Exists(filePath) Then sta = GdPictureStatus.CanNotCreateFile
                            End If
                        Else
                            ' On an earlier failure the container is still closed to release its
                            ' handle, and the failure status is kept.
                            GDIMGPLUG_CloseMultiBitmap(mBmP, 0)
                        End If
                    Else
                        sta = GdPictureStatus.CanNotCreateFile
                    End If
                Else
                    sta = GdPictureStatus.CanNotCreateFile
                End If
            Else
                sta = GdPictureStatus.GdimgplugDllRequired
            End If
        Else
            sta = GdPictureStatus.UnsupportedImageFormat
        End If
        Return sta
    End Function

    ''' <summary>
    ''' Null or empty data gives InvalidParameter. With useFileCache, the bytes go to a temporary
    ''' file loaded by LoadFromFile. Otherwise they are decoded from a read-only MemoryStream. If
    ''' that attempt reports UnknownImageFormat, the whole call is repeated with the file cache and
    ''' the JBIG2 format, which sends LoadFromFile straight to its JBIG2 check.
    ''' </summary>
    Friend Function LoadFromByteArray(ByRef ImageID As Integer, data() As Byte, ByVal bUseICM As Boolean, ByVal bOpenMultipageTiffAsReadOnly As Boolean, ByVal bOpenMultipageGifAsReadOnly As Boolean, ByVal useFileCache As Boolean, ByVal thumbnail As Boolean, ByVal documentFormat As DocumentFormat) As GdPictureStatus

        Dim str As String
        Dim stream As MemoryStream
        Dim sta As GdPictureStatus

        If data IsNot Nothing Then
            If data.Length > 0 Then
                If useFileCache Then
                    str = GetNewTmpFile(True)
                    sta = ByteToFile(str, data)
                    If sta = GdPictureStatus.OK Then
                        sta = LoadFromFile(ImageID, str, bUseICM, False, bOpenMultipageTiffAsReadOnly, bOpenMultipageGifAsReadOnly, False, documentFormat, False, thumbnail)
                        If sta = GdPictureStatus.OK Then
                            ' On success the temporary file is tied to the image.
                            AttachTmpFileSource(ImageID, str)
                        Else
                            Try
                                ' Delete failures are ignored, and the load status is returned
                                ' unchanged.
                                File.Delete(str)
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                Else
                    stream = New MemoryStream(data, False)
                    sta = LoadFromStream(ImageID, stream, bUseICM, bOpenMultipageTiffAsReadOnly, bOpenMultipageGifAsReadOnly, thumbnail, documentFormat)
                    ' The MemoryStream is disposed on failure, or when the loaded image is not a
                    ' multi-bitmap. Only a multi-bitmap keeps it undisposed.
                    If sta <> GdPictureStatus.OK Then
                        SafeStreamDispose(stream)
                        If sta = GdPictureStatus.UnknownImageFormat Then
                            sta = LoadFromByteArray(ImageID, data, bUseICM, bOpenMultipageTiffAsReadOnly, bOpenMultipageGifAsReadOnly, True, thumbnail, DocumentFormat.DocumentFormatJBIG2)
                        End If
                    ElseIf Not IsMultiBitmap(ImageID) Then
                        SafeStreamDispose(stream)
                    End If
                End If
            Else
                sta = GdPictureStatus.InvalidParameter
            End If
        Else
            sta = GdPictureStatus.InvalidParameter
        End If
        Return sta
    End Function

    ''' <summary>
    ''' Prefers the Bitmap clipboard format. If that is absent, it falls back to an enhanced
    ''' metafile read through the Win32 clipboard API, format 14 being CF_ENHMETAFILE. GenericError
    ''' is returned when neither format is present or the clipboard cannot be opened.
    ''' </summary>
    Friend Function LoadFromClipboard(ByRef ImageID As Integer) As GdPictureStatus
        Dim clphDIBtmp As IntPtr
        Dim clpdO As IDataObject
        Dim sta As GdPictureStatus = GdPictureStatus.GenericError
        clpdO = Clipboard.GetDataObject()
        If clpdO.GetDataPresent(DataFormats.Bitmap) Then
            ' Disposing the clipboard Bitmap afterwards is possible because LoadFromBitmap, called
            ' with UseSrcPix False, copies its pixels into a new image.
            Using bmP As Bitmap = DirectCast(clpdO.GetData(DataFormats.Bitmap), Bitmap)
                sta = LoadFromBitmap(ImageID, bmP, False)
            End Using
        ElseIf clpdO.GetDataPresent(DataFormats.MetafilePict) Then
            If cClipboardAPI.OpenClipboard(IntPtr.Zero) Then
                Try
                    If cClipboardAPI.IsClipboardFormatAvailable(14) <> 0 Then
                        Dim hDC As IntPtr = cClipboardAPI.GetClipboardData(14)
                        ' The clipboard owns the metafile handle: with deleteEmf False, disposing
                        ' emf leaves it alone, and the clipboard stays open until emf is disposed.
                        Using emf As New Metafile(hDC, False)
                            Using bm As New Bitmap(emf.Width, emf.Height, emf.PixelFormat)
                                Using g As Graphics = Graphics.FromImage(bm)
                                    ' The metafile is drawn over a white background at its own
                                    ' width, height and pixel format, so areas the metafile leaves
                                    ' undrawn come out white.
                                    g.Clear(Color.White)
                                    g.DrawImage(emf, 0, 0, emf.Width, emf.Height)
                                End Using
                                ' The rendered bitmap is handed over as an HBITMAP from
                                ' GetHbitmap.
                                sta = CreateBitmapFromHBITMAP(bm.GetHbitmap(), clphDIBtmp, ImageID)
                            End Using
                        End Using
                    End If
                Finally
                    ' Closing happens in Finally, so the clipboard is released even if rendering
                    ' throws.
                    cClipboardAPI.CloseClipboard()
                End Try
            End If
        End If
        Return sta
    End Function

    ''' <summary>
    ''' Only TIFF, JPEG, JP2, J2K and PSD files are inspected. Every other type, and any file
    ''' gdimgplug fails to load, gives False. A loaded DIB is unloaded before the colour type is
    ''' compared with CMYK.
    ''' </summary>
    Friend Function IsCMYKFile(ByVal sImagePath As String) As Boolean
        Dim bDib As IntPtr = IntPtr.Zero
        Dim fileFormat As GDIMGPLUG_FORMAT = GDIMGPLUG_GetFileType(sImagePath)

        Select Case fileFormat
            Case GDIMGPLUG_FORMAT.FIF_TIFF, GDIMGPLUG_FORMAT.FIF_JPEG, GDIMGPLUG_FORMAT.FIF_JP2, GDIMGPLUG_FORMAT.FIF_J2K, GDIMGPLUG_FORMAT.FIF_PSD
                GDIMGPLUG_LoaderDA(sImagePath, fileFormat, True, bDib)
                If bDib <> IntPtr.Zero Then
                    Dim eData As GDIMGPLUG_COLOR_TYPE
                    eData = GDIMGPLUG_GetColorType(bDib)
                    GDIMGPLUG_Unload(bDib)
                    Return eData = GDIMGPLUG_COLOR_TYPE.FIC_CMYK
                Else
                    Return False
                End If
            Case Else
                Return False
        End Select

    End Function

    ''' <summary>
    ''' The order is as follows. A requested JBIG2 format skips everything except the final JBIG2
    ''' check. Otherwise, a loadInMemory request decodes a memory copy of the file and returns at
    ''' once. A GDI+ or ICM request tries the GDI+ codec. Then, unless GDI+ was forced, the
    ''' gdimgplug codec runs, followed by GDI+ again without ICM. Finally the file is given to the
    ''' JBIG2 decoder if it is a JB2 file. filePath is ByRef and comes back as the full path.
    ''' </summary>
    Friend Function LoadFromFile(ByRef ImageID As Integer, ByRef filePath As String, ByVal bICM As Boolean, ByVal bForceGdiplus As Boolean, ByVal bOpenMultipageTiffAsReadOnly As Boolean, ByVal bOpenMultipageGifAsReadOnly As Boolean, ByVal OnlyFirstPage As Boolean, ByVal DocumentFormat As DocumentFormat, ByVal loadInMemory As Boolean, ByVal thumbnail As Boolean) As GdPictureStatus
        Dim currentPixelFormat As PixelFormat
        Dim sta As GdPictureStatus = GdPictureStatus.UnknownImageFormat
        If DocumentFormat <> DocumentFormat.DocumentFormatJBIG2 Then
            EnableGdImgPlug(True)
            filePath = GetFullPath(filePath)
            ' A missing or blank path gives FileNotFound.
            If File.Exists(filePath) And Len(Trim(filePath)) > 0 Then
                If loadInMemory Then
                    ' An unknown format is resolved from the file's type before the stream decoder
                    ' runs.
                    If DocumentFormat = DocumentFormat.DocumentFormatUNKNOWN Then
                        DocumentFormat = GDIMGPLUG_ImageFormatToDocumentFormat(GDIMGPLUG_GetFileType(filePath))
                    End If
                    Dim memStream As New MemoryStream
                    sta = FileToStream(filePath, memStream)
                    If sta = GdPictureStatus.OK Then
                        sta = LoadFromStream(ImageID, memStream, bICM, bOpenMultipageTiffAsReadOnly, bOpenMultipageGifAsReadOnly, thumbnail, DocumentFormat)
                    End If
                    If sta = GdPictureStatus.OK Then
                        ' On success the image takes the memory stream. On failure the stream is
                        ' disposed. Either way no other decoder is tried.
                        AttachStream(ImageID, memStream)
                    Else
                        memStream.Dispose()
                    End If
                    Return sta
                ElseIf bForceGdiplus Or bICM Then
                    sta = LoadFromFileGdiPlusCodec(filePath, ImageID, bICM, bOpenMultipageTiffAsReadOnly, bOpenMultipageGifAsReadOnly)
                    If sta = GdPictureStatus.OK Then
                        Call GetGdPictureImagePixelFormat(ImageID, currentPixelFormat)
                        ' GDI+ may load something whose pixel format is Undefined. Such a load is
                        ' treated as failure: the image is disposed, ImageID is reset to 0, and
                        ' the later decoders get their chance.
                        If currentPixelFormat = PixelFormat.Undefined Then
                            DisposeImage(ImageID)
                            ImageID = 0
                            sta = GdPictureStatus.UnknownImageFormat
                        End If
                    End If
                Else
                    ' Aborted only marks that no decoder has run yet, so the gdimgplug branch
                    ' below runs next.
                    sta = GdPictureStatus.Aborted
                End If

                ' When GDI+ was forced, its failure is final except for the JBIG2 check.
                If sta <> GdPictureStatus.OK And Not bForceGdiplus Then
                    sta = LoadFromFileGdImgPlugCodec(ImageID, filePath, bOpenMultipageTiffAsReadOnly, bOpenMultipageGifAsReadOnly, OnlyFirstPage, thumbnail, GDIMGPLUG_DocumentFormatToImageFormat(DocumentFormat))
                    If sta <> GdPictureStatus.OK Then
                        If DEBUG Then Console.WriteLine("Failed to load using gdimgplug, let's try with GDI+ !")
                        sta = LoadFromFileGdiPlusCodec(filePath, ImageID, False, bOpenMultipageTiffAsReadOnly, bOpenMultipageGifAsReadOnly)
                    End If
                End If
                If sta = GdPictureStatus.OK Then Return sta
                If DEBUG Then Console.WriteLine("Failed to load using gdimgplug, let's try with JBIG2 decoder !")
            Else
                Return GdPictureStatus.FileNotFound
            End If
        End If
        ' When the file is not JBIG2, the last decoder's failure status is returned, or
        ' UnknownImageFormat when the JBIG2 format was asked for and no decoder ran.
        If GDIMGPLUG_JB2_IsJB2File(filePath) = 1 Then
            sta = LoadJBIG2FromFileGdImgPlugCodec(ImageID, filePath, True)
        End If
        Return sta
    End Function

    ''' <summary>
    ''' Rasterizes a metafile through CreateBitmapFromMetaFile at nScale, which is 1 by default. An
    ''' nScale of 0 instead keeps the GDI+ metafile object itself as the image. bForceGdiplus False
    ''' returns Aborted without loading, and a missing or blank path gives FileNotFound.
    ''' </summary>
    Friend Function LoadFromMetaFileGdip(ByRef ImageID As Integer, ByVal sImagePath As String, Optional ByVal nScale As Single = 1, Optional ByVal bForceGdiplus As Boolean = True) As GdPictureStatus
        Dim bDib As IntPtr
        Dim sta As GdPictureStatus
        sImagePath = GetFullPath(sImagePath)
        If System.IO.File.Exists(sImagePath) And Len(Trim(sImagePath)) > 0 Then
            If bForceGdiplus Then
                If nScale = 0 Then
                    ' The GDI+ status number is cast straight to GdPictureStatus before comparing
                    ' with OK.
                    sta = CType(GdiPlusImports.GdipCreateMetafileFromFile(sImagePath, bDib), GdPictureStatus)
                    If sta = GdPictureStatus.OK Then
                        oImgManager.CreateGdPictureBitmap(ImageID, bDib, DocumentFormat.DocumentFormatUNKNOWN, "", PixelSource.FileSourceGdip)
                    End If
                Else
                    sta = CreateBitmapFromMetaFile(sImagePath, nScale, ImageID)
                End If
            Else
                sta = GdPictureStatus.Aborted
            End If
        Else
            sta = GdPictureStatus.FileNotFound
        End If
        Return sta
    End Function

    ''' <summary>
    ''' A zero pointer gives InvalidParameter. Otherwise the native GDI+ image is wrapped as a
    ''' Bitmap and its pixels are copied into a new image.
    ''' </summary>
    Friend Function LoadFromGdiPlusImage(ByRef ImageID As Integer, ByVal GdipImage As IntPtr) As GdPictureStatus
        If GdipImage <> Nothing Then
            Return LoadFromBitmap(ImageID, GdiplusGlobals.GetBitmapFromGdip(GdipImage), False)
        Else
            Return GdPictureStatus.InvalidParameter
        End If
    End Function

    ''' <summary>
    ''' UseSrcPix True builds the image from the Scan0 address and stride read during a momentary
    ''' lock of the Bitmap. UseSrcPix False first creates an empty image of the same size and
    ''' format, then copies the Bitmap's pixels into it. Either way the resolution and, for indexed
    ''' formats, the palette are copied over afterwards.
    ''' </summary>
    Friend Function LoadFromBitmap(ByRef ImageID As Integer, ByVal bm As Bitmap, ByVal UseSrcPix As Boolean) As GdPictureStatus

        Dim sta As GdPictureStatus
        Dim bmpData0, bmpData1 As System.Drawing.Imaging.BitmapData
        Dim bmpCopyRT As Rectangle
        Dim Scan0 As IntPtr
        Dim ImageStride As Integer
        Dim pal As modTypes.ColorPalette
        Dim iCpt As Integer
        Dim bDib As IntPtr

        sta = GdPictureStatus.OK

        If bm IsNot Nothing Then
            If UseSrcPix Then
                ' The lock is released at once. Only its stride and Scan0 address are used
                ' afterwards.
                bmpData0 = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadOnly, bm.PixelFormat)
                bm.UnlockBits(bmpData0)
                sta = CreateBitmapFromScan0(bm.Width, bm.Height, bmpData0.Stride, bm.PixelFormat, bmpData0.Scan0, ImageID, False)
            Else
                bmpData1 = New System.Drawing.Imaging.BitmapData
                bmpCopyRT = New Rectangle(0, 0, bm.Width, bm.Height)
                sta = CreateBitmapFromScan0(bm.Width, bm.Height, 0, bm.PixelFormat, bDib, ImageID, False)
                If sta = GdPictureStatus.OK Then
                    GetImageStride(ImageID, ImageStride)
                    GetScan0(ImageID, Scan0, True)
                    bmpData1.Height = bm.Height
                    bmpData1.Width = bm.Width
                    bmpData1.PixelFormat = bm.PixelFormat
                    bmpData1.Stride = ImageStride
                    bmpData1.Scan0 = Scan0
                    bmpData1.PixelFormat = bm.PixelFormat
                    ' ImageLockMode.UserInputBuffer makes GDI+ write the locked pixels into the
                    ' buffer given in bmpData1. That buffer is the new image's own Scan0 with its
                    ' stride, so this lock and unlock perform the pixel copy.
                    bm.LockBits(bmpCopyRT, ImageLockMode.ReadOnly Or ImageLockMode.UserInputBuffer, bmpData1.PixelFormat, bmpData1)
                    bm.UnlockBits(bmpData1)
                End If
            End If
            If sta = GdPictureStatus.OK Then
                SetResolution(ImageID, bm.HorizontalResolution, bm.VerticalResolution, False)
                ' Palette entries are copied as ARGB integers together with the palette flags.
                If IsPixelFormatIndexed(bm.PixelFormat) Then
                    pal = New modTypes.ColorPalette
                    pal.Initialize()
                    pal.Count = bm.Palette.Entries.Length
                    pal.flags = bm.Palette.Flags
                    For iCpt = 0 To pal.Count - 1
                        pal.Entries(iCpt) = bm.Palette.Entries(iCpt).ToArgb
                    Next
                    SetImagePaletteInternal(ImageID, pal)
                End If
            End If
        Else
            sta = GdPictureStatus.InvalidParameter
        End If
        Return sta
    End Function


    ''' <summary>
    ''' Returns a pointer to the pixel bits of a packed DIB held in global memory by skipping the
    ''' header, palette and colour masks. The handle is not unlocked here, and the returned pointer
    ''' points inside the locked block. A failed lock returns IntPtr.Zero.
    ''' </summary>
    Friend Function GetDibBits(ByVal dib As IntPtr) As IntPtr
        Dim hdrSize As Integer
        Dim lpbi As IntPtr
        Dim filters As New cFilters
        Dim bih As modTypes.BITMAPINFOHEADER

        lpbi = GlobalLock(dib)

        If lpbi <> IntPtr.Zero Then
            bih = DirectCast(Marshal.PtrToStructure(lpbi, GetType(modTypes.BITMAPINFOHEADER)), modTypes.BITMAPINFOHEADER)
            ' Header size is the 40-byte BITMAPINFOHEADER plus 4 bytes per palette entry. 1 bpp
            ' gives 40 + 2*4 = 48, 4 bpp gives 40 + 16*4 = 104, and 8 bpp gives 40 + 256*4 = 1064,
            ' unless biClrUsed lists fewer entries.
            ' Other depths are taken to have no palette after the header, and colour masks (12
            ' bytes) only with BI_BITFIELDS compression (3).
            Select Case bih.biBitCount
                Case 1
                    hdrSize = 48
                Case 4
                    hdrSize = 104
                Case 8
                    hdrSize = 1064
                Case Else
                    hdrSize = 40
            End Select
            ' A nonzero biClrUsed replaces the default palette size for 8 bpp or less. For
            ' example, 8 bpp with biClrUsed 16 gives 40 + 16*4 = 104 instead of 1064.
            If bih.biBitCount <= 8 And bih.biClrUsed > 0 Then hdrSize = 40 + bih.biClrUsed * 4
            If bih.biCompression = 3 Then hdrSize = hdrSize + 12
            Return New IntPtr(lpbi.ToInt64 + hdrSize)
        Else
            Return IntPtr.Zero
        End If

    End Function

    ''' <summary>
    ''' Computes the header size the same way as GetDibBits. The header and palette are copied into
    ''' a separate HGlobal block, and the pixel pointer is taken just past them inside the locked
    ''' DIB. Both are passed to CreateBitmapFromGdiDib. After that, the DIB resolution and a 1 bpp
    ''' palette fix-up are applied.
    ''' </summary>
    Friend Function LoadFromGdiDib(ByRef ImageID As Integer, ByVal nGdiDib As IntPtr, ByVal bHaveToRemoveThisDib As Boolean, ByVal FromTwain As Boolean) As GdPictureStatus
        Dim nNewDibData As IntPtr
        Dim nDibData As IntPtr
        Dim hdrSize As Integer
        Dim lpbi As IntPtr
        Dim bih As modTypes.BITMAPINFOHEADER
        Dim pal As modTypes.ColorPalette
        Dim oFilters As New cFilters
        Dim R As modTypes.RECT
        Dim FltError As Double
        Dim hr, vr As Single
        Dim bheight, bwidth As Integer
        Dim sta As GdPictureStatus

        If nGdiDib <> IntPtr.Zero Then
            lpbi = GlobalLock(nGdiDib)
            If lpbi <> IntPtr.Zero Then
                bih = DirectCast(Marshal.PtrToStructure(lpbi, GetType(modTypes.BITMAPINFOHEADER)), modTypes.BITMAPINFOHEADER)
                Select Case bih.biBitCount
                    Case 1
                        hdrSize = 48
                    Case 4
                        hdrSize = 104
                    Case 8
                        hdrSize = 1064
                    Case Else
                        hdrSize = 40
                End Select
                If bih.biBitCount <= 8 And bih.biClrUsed > 0 Then hdrSize = 40 + bih.biClrUsed * 4
                If bih.biCompression = 3 Then hdrSize = hdrSize + 12
                ' The header copy is freed and the DIB unlocked whether or not the image was
                ' created.
                nNewDibData = Marshal.AllocHGlobal(hdrSize)
                sta = CopyMemory(nNewDibData, lpbi, hdrSize)
                If sta = GdPictureStatus.OK Then
                    nDibData = New IntPtr(lpbi.ToInt64 + hdrSize)
                    sta = CreateBitmapFromGdiDib(nNewDibData, nDibData, ImageID)
                End If
                Marshal.FreeHGlobal(nNewDibData)
                GlobalUnlock(nGdiDib)
                If sta = GdPictureStatus.OK Then
                    If bih.biBitCount = 1 Then
                        pal = New modTypes.ColorPalette
                        If GetImagePalette(ImageID, pal) = GdPictureStatus.OK Then
                            ' A 1 bpp DIB with white at index 0 gets its palette rewritten to
                            ' black at 0 and white at 1. GPF_SetBinary is then run over the full
                            ' image rectangle.
                            If pal.Entries(0) = Color.White.ToArgb Then
                                GetHeight(ImageID, bheight)
                                GetWidth(ImageID, bwidth)
                                R.LeftRect = 0
                                R.Top = 0
                                R.RightRect = bwidth
                                R.Bottom = bheight
                                pal.Entries(0) = Color.Black.ToArgb
                                pal.Entries(1) = Color.White.ToArgb
                                SetImagePaletteInternal(ImageID, pal)
                                oFilters.CheckLicense = False
                                oFilters.ApplyFilter(modFiltersDll.GdPictureFilter.GPF_SetBinary, ImageID, Nothing, R, Nothing, 0.0, 0.5, 1.0, Nothing, Nothing, Nothing, FltError)
                            End If
                        End If
                    End If
                    ' The source DIB is attached to the image only on success. On failure the
                    ' caller keeps it.
                    If bHaveToRemoveThisDib Then AttachDibSource(ImageID, nGdiDib)
                    If FromTwain Then
                        ' Pixels per metre become DPI by /100*2.54. For example, 3780 gives
                        ' 96.012, which is rounded to 96 for TWAIN and kept as 96.012 otherwise. A
                        ' zero value in either direction leaves the resolution unset.
                        hr = Math.Round(bih.biXPelsPerMeter / 100 * 2.54, 0)
                        vr = Math.Round(bih.biYPelsPerMeter / 100 * 2.54, 0)
                    Else
                        hr = Math.Round(bih.biXPelsPerMeter / 100 * 2.54, 3)
                        vr = Math.Round(bih.biYPelsPerMeter / 100 * 2.54, 3)
                    End If
                    If hr > 0 And vr > 0 Then
                        SetResolution(ImageID, hr, vr, True)
                    End If
                End If
            Else
                sta = GdPictureStatus.GenericError
            End If
        Else
            sta = GdPictureStatus.InvalidParameter
        End If
        Return sta
    End Function

    ''' <summary>
    ''' nColor is passed to GdipGraphicsClear as an ARGB integer.
    ''' </summary>
    Friend Function GraphicsClear(ByVal graphics As IntPtr, ByVal nColor As Integer) As GdPictureStatus
        Return CType(GdiPlusImports.GdipGraphicsClear(graphics, nColor), GdPictureStatus)
    End Function

    ''' <summary>
    ''' Needs a seekable stream; a null or non-seekable one gives InvalidParameter. If the format is
    ''' unknown it is first detected from the stream. Formats gdimgplug knows are decoded straight
    ''' from the stream. BMP, PNG, GIF and ICM requests skip that step. If the direct decode is
    ''' skipped or fails, the whole stream is read into a byte array and loaded through
    ''' LoadFromByteArray with the file cache on.
    ''' </summary>
    Friend Function LoadFromStream(ByRef ImageID As Integer, Stream As Stream, ByVal bUseICM As Boolean, ByVal bOpenMultipageTiffAsReadOnly As Boolean, ByVal bOpenMultipageGifAsReadOnly As Boolean, ByVal thumbnail As Boolean, ByVal documentFormat As DocumentFormat) As GdPictureStatus
        Dim datasize As Integer
        Dim byteData As Byte()
        Dim sta As GdPictureStatus
        If Stream IsNot Nothing Then
            If Stream.CanSeek Then
                If documentFormat = DocumentFormat.DocumentFormatUNKNOWN Then documentFormat = GetDocumentFormatFromStream(Stream)
                Select Case documentFormat
                    ' BMP and PNG deliberately do nothing here and go to the byte-array path.
                    Case DocumentFormat.DocumentFormatBMP, DocumentFormat.DocumentFormatPNG
                    Case Else
                        If documentFormat <> DocumentFormat.DocumentFormatGIF Then
                            If bUseICM = False Then
                                If GDIMGPLUG_DocumentFormatToImageFormat(documentFormat) <> GDIMGPLUG_FORMAT.FIF_UNKNOWN Then
                                    sta = LoadFromStreamGdImgPlugCodec(ImageID, Stream, bOpenMultipageTiffAsReadOnly, bOpenMultipageGifAsReadOnly, False, thumbnail, GDIMGPLUG_DocumentFormatToImageFormat(documentFormat))
                                    ' A successful direct decode returns at once. Any failure
                                    ' falls through to the byte-array copy.
                                    If sta = GdPictureStatus.OK Then Return sta
                                End If
                            End If
                        End If
                End Select
                ' The whole stream must fit one Byte array indexed
                ' by Integer, so larger streams return Aborted.
                If Stream.Length < Integer.MaxValue Then
                    sta = GdPictureStatus.OK
                    datasize = CInt(Stream.Length)
                    ' Reading always starts from position 0, whatever the current position is.
                    Stream.Seek(0, SeekOrigin.Begin)
                    Try
                        ' A failed allocation for a large stream is reported as OutOfMemory.
                        ReDim byteData(datasize - 1)
                    Catch
                        Return GdPictureStatus.OutOfMemory
                    End Try
                    Try
                        Stream.Read(byteData, 0, datasize)
                    Catch ex As Exception
                        sta = ToGdPictureStatus(ex)
                    End Try
                    If sta = GdPictureStatus.OK Then
                        sta = LoadFromByteArray(ImageID, byteData, bUseICM, bOpenMultipageTiffAsReadOnly, bOpenMultipageGifAsReadOnly, True, thumbnail, documentFormat)
                    End If
                    Return sta
                Else
                    Return GdPictureStatus.Aborted
                End If
            Else
                Return GdPictureStatus.InvalidParameter
            End If
        Else
            Return GdPictureStatus.InvalidParameter
        End If
    End Function

    Friend Function LoadFromString(ByRef ImageID As Integer, ByRef sImageString As String, ByVal bUseICM As Boolean, ByVal bOpenMultipageTiffAsReadOnly As Boolean, ByVal bOpenMultipageGifAsReadOnly As Boolean, ByVal thumbnail As Boolean, ByVal documentFormat As DocumentFormat) As GdPictureStatus
        Dim datasize As Integer
        Dim byteData As Byte()
        datasize = sImageString.Length
        If datasize > 0 Then
            ' Code page 1252 maps each character to one byte, so the string is treated as raw
            ' bytes. A Nothing string throws on .Length. An empty string gives GenericError.
            byteData = Encoding.GetEncoding(1252).GetBytes(sImageString)
            ' UBound > 0 needs at least two bytes, so a one-character string returns OutOfMemory
            ' without loading.
            If UBound(byteData) > 0 Then
                LoadFromString = LoadFromByteArray(ImageID, byteData, bUseICM, bOpenMultipageTiffAsReadOnly, bOpenMultipageGifAsReadOnly, True, thumbnail, documentFormat)
            Else
                LoadFromString = GdPictureStatus.OutOfMemory
            End If
        Else
            LoadFromString = GdPictureStatus.GenericError
        End If
        byteData = Nothing
        Exit Function
    End Function

    ''' <summary>
    ''' Passes the same BitmapData that BitmapLockBits filled back to GDI+ for the image's bitmap.
    ''' </summary>
    Friend Function BitmapUnlockBits(ByVal ImageID As Integer, ByRef bd As modTypes.BitmapData) As GdPictureStatus
        Return CType(GdiPlusImports.GdipBitmapUnlockBits(oImgManager.GetGdipImageFromGdPictureImage(ImageID), bd), GdPictureStatus)
    End Function

    ''' <summary>
    ''' Returns InvalidLicense when the license check is on and fails, and NotImplemented for
    ''' metafiles. An indexed image locked in a different format with WriteOnly Or UserInputBuffer
    ''' is first converted to 24 bpp RGB. For example, an 8 bpp indexed image locked as 32 bpp ARGB
    ''' that way is converted before locking.
    ''' </summary>
    Friend Function BitmapLockBits(ByVal ImageID As Integer, ByRef FilterRect As modTypes.RECT, ByVal nLockFlag As Integer, ByVal nLockPixelFormat As PixelFormat, ByRef bd As modTypes.BitmapData, Optional ByVal CheckLicenseImaging As Boolean = True) As GdPictureStatus
        Dim newPixelFormat As PixelFormat
        Dim sta As GdPictureStatus
        Dim forcewrite As Boolean

        If CheckLicenseImaging Then
            If CheckLicenseImageProc(False) = False Then
                Return GdPictureStatus.InvalidLicense
            End If
        End If

        If oImgManager.IsMetaFile(ImageID) Then Return GdPictureStatus.NotImplemented
        forcewrite = False
        sta = GetGdPictureImagePixelFormat(ImageID, newPixelFormat)
        If newPixelFormat <> nLockPixelFormat And IsPixelFormatIndexed(newPixelFormat) And nLockFlag = CInt(ImageLockMode.WriteOnly Or ImageLockMode.UserInputBuffer) Then
            sta = ConvertPixelFormat(ImageID, PixelFormat.Format24bppRgb, False, 0, True, True)
            forcewrite = True
        End If
        ' libgdiplus hands a 24 bpp or ARGB lock out as a converted copy: a write-only lock would start from
        ' undefined bytes where Windows GDI+ exposes the bitmap's own pixels, so the copy is filled
        ' from the pixels first.
        If TorreZo.Gdiplus.GdiplusScan0Shadow.NeedsShadow(nLockPixelFormat) AndAlso nLockFlag = CInt(ImageLockMode.WriteOnly) Then nLockFlag = CInt(ImageLockMode.ReadWrite)
        ' The lock is attempted only if reading, or converting, the pixel format succeeded.
        If sta = GdPictureStatus.OK Then
            sta = CType(GdiPlusImports.GdipBitmapLockBits(oImgManager.GetGdipImageFromGdPictureImage(ImageID), FilterRect, nLockFlag, CInt(nLockPixelFormat), bd), GdPictureStatus)
            ' Only write-only user-buffer locks that did not trigger the conversion mark the image
            ' as edited here.
            If sta = GdPictureStatus.OK And forcewrite = False And nLockFlag = CInt(ImageLockMode.WriteOnly Or ImageLockMode.UserInputBuffer) Then
                MarkAsEdited(ImageID)
            End If
        End If
        Return sta
    End Function

    ''' <summary>
    ''' Index is 1-based and must lie in 1..lCount; anything else returns Nothing. It selects
    ''' PropertyIdList(Index - 1) and wraps that GDI+ property in a cGDIPPropertyItem.
    ''' </summary>
    Friend Function PropertyItem(ByVal ImageID As Integer, ByVal Index As Integer, ByVal lCount As Integer) As cGDIPPropertyItem
        Dim bmpDescriptor As GdPictureBitmapDescriptor
        Dim prop As System.Drawing.Imaging.PropertyItem
        Dim pi As cGDIPPropertyItem
        If Index > 0 And Index <= lCount Then
            bmpDescriptor = oImgManager.GetGdPictureImage(ImageID, True)
            If bmpDescriptor Is Nothing Then Return Nothing
            prop = bmpDescriptor.GdiPlusBitmap.GetPropertyItem(bmpDescriptor.GdiPlusBitmap.PropertyIdList(Index - 1))
            If prop IsNot Nothing Then
                pi = New cGDIPPropertyItem
                pi.fInit(prop.Id, prop.Len, prop.Type, prop.Value)
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
        Return pi
    End Function

    Friend Function PropertyCount(ByVal ImageID As Integer) As Integer
        Dim bmpDescriptor As GdPictureBitmapDescriptor
        bmpDescriptor = oImgManager.GetGdPictureImage(ImageID, True)
        ' Return Nothing from an Integer function yields 0, so a missing image reports zero
        ' properties.
        If bmpDescriptor Is Nothing Then Return Nothing
        Return bmpDescriptor.GdiPlusBitmap.PropertyIdList.Length
    End Function

End Module
End Namespace
