' Loads images into the module's numbered image table from byte arrays, streams, strings, files,
' metafiles, the clipboard, GDI+ handles, managed Bitmaps and GDI DIB handles, and also covers
' pixel locking, property tags, palette reduction, rotation and saving. Streams and strings become
' byte arrays, byte arrays become a temporary file, and that file goes through LoadFromFile, which
' tries the GDI+ codec and the plug-in codec in a set order. Every routine finds its image through
' GetImageIDX and the shared m_arTorreZoBitmap table, and creators return the new image number
' through a ByRef nImage. Quantization relies on BitmapLockBits and BitmapUnlockBits being called
' as a pair, with caller-supplied buffers, to read and write pixels.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports System.Drawing
Imports System.IO

Partial Module modMain

    ''' <summary>
    ''' Writes the bytes to a fresh temporary file and loads it through LoadFromFile with GDI+ not
    ''' forced and the file dialog disabled. On success the temporary file is handed to the image
    ''' through ForceRemoveFileSource, so the file is kept after loading. On any failure it is
    ''' deleted at once.
    ''' </summary>
    Public Function LoadFromByteArray(ByRef nImage As Integer, ByRef Bin() As Byte, ByVal bUseICM As Boolean, ByVal bOpenMultipageTiffAsReadOnly As Boolean, ByVal bOpenMultipageGifAsReadOnly As Boolean) As TorreZoStatus
        Dim sTmpFile As String = GetNewTmpFile
        ' FreeFile returns an unused file number, so this write does not collide with other open
        ' legacy file handles.
        Dim hFile As Integer = FreeFile()
        FileOpen(hFile, sTmpFile, OpenMode.Binary, OpenAccess.Write)
        FilePut(hFile, Bin)
        FileClose(hFile)
        ' The owner is Nothing and the prompt flag is True. Because the temp path is never blank,
        ' no dialog can appear during the load.
        LoadFromByteArray = LoadFromFile(nImage, sTmpFile, bUseICM, False, bOpenMultipageTiffAsReadOnly, Nothing, True, bOpenMultipageGifAsReadOnly)
        If LoadFromByteArray = TorreZoStatus.OK Then
            ForceRemoveFileSource(nImage, sTmpFile)
        Else
            Kill(sTmpFile)
        End If
    End Function

    ''' <summary>
    ''' Tries the clipboard's bitmap format first and the metafile-picture format second. If neither
    ''' is present, or the metafile data cannot be fetched, the GenericError set below is returned
    ''' and nImage is left untouched.
    ''' </summary>
    Public Function LoadFromClipboard(ByRef nImage As Integer) As TorreZoStatus
        Dim bmp As Bitmap
        Dim CBData As System.Windows.Forms.IDataObject
        Dim cbMFP As IntPtr
        Dim cbMFPHandle As IntPtr
        Dim MfP As Imaging.Metafile
        Dim bmpClone As Bitmap
        Dim gC As Graphics
        LoadFromClipboard = TorreZoStatus.GenericError
        CBData = System.Windows.Forms.Clipboard.GetDataObject
        If (CBData.GetDataPresent(DataFormats.Bitmap)) Then
            bmp = CType(CBData.GetData(DataFormats.Bitmap), Bitmap)
            ' GetHbitmap makes a new GDI bitmap from the managed copy, and CreateBitmapFromHBITMAP
            ' builds the image from it. cbMFPHandle is still its zero default in this branch. The
            ' managed bitmap is disposed once the handle exists.
            LoadFromClipboard = CreateBitmapFromHBITMAP(bmp.GetHbitmap, cbMFPHandle, nImage)
            bmp.Dispose()
        ElseIf (CBData.GetDataPresent(DataFormats.MetafilePict)) Then
            ' The clipboard is opened explicitly here because the metafile handle is read through
            ' the native clipboard calls rather than through the managed data object.
            If (cClipboardAPI.OpenClipboard(cbMFPHandle)) Then
                Try
                    If (cClipboardAPI.IsClipboardFormatAvailable(14) <> 0) Then
                        cbMFP = cClipboardAPI.GetClipboardData(14)
                        ' The clipboard owns the metafile handle: with deleteEmf False, disposing MfP
                        ' leaves it alone, and the clipboard stays open until MfP is disposed.
                        MfP = New Metafile(cbMFP, False)
                        ' The metafile is rasterised at its own width, height and pixel format.
                        ' The white clear means any area the metafile does not paint comes out
                        ' white instead of transparent.
                        bmpClone = New Bitmap(MfP.Width, MfP.Height, MfP.PixelFormat)
                        gC = Graphics.FromImage(bmpClone)
                        gC.Clear(Color.White)
                        gC.DrawImage(MfP, 0, 0, MfP.Width, MfP.Height)
                        gC.Dispose()
                        LoadFromClipboard = CreateBitmapFromHBITMAP(bmpClone.GetHbitmap, cbMFPHandle, nImage)
                        bmpClone.Dispose()
                        MfP.Dispose()
                    End If
                Finally
                    ' Runs even if rendering throws, so the clipboard opened above is always
                    ' released once it was opened successfully.
                    cClipboardAPI.CloseClipboard()
                End Try
            End If
        End If
    End Function

    ''' <summary>
    ''' Finds the file type, opens a plug-in loader on the file, and reads the loader's colour type.
    ''' The loader is unloaded before the result is returned. A file the loader cannot open counts
    ''' as not CMYK.
    ''' </summary>
    Public Function IsCMYKFile(ByVal sImagePath As String) As Boolean
        Dim Loader As IntPtr
        Dim FileType As Integer
        Dim ColorType As modgdimgplug.GDIMGPLUG_COLOR_TYPE
        FileType = _GDIMGPLUG_GetFileType(sImagePath)
        Loader = modgdimgplug.GDIMGPLUG_Loader(FileType, sImagePath, False, True, IntPtr.Zero)
        If (Loader <> Nothing) Then
            ColorType = GDIMGPLUG_GetColorType(Loader)
            GDIMGPLUG_Unload(Loader)
            Return ColorType = modgdimgplug.GDIMGPLUG_COLOR_TYPE.FIC_CMYK
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Picks a codec order from the flags. With bForceGdiplus or bICM set, the GDI+ codec goes
    ''' first, and a result with an undefined pixel format is thrown away as UnknownImageFormat.
    ''' Unless GDI+ is forced, a failed or skipped first attempt falls back to the plug-in codec and
    ''' then to GDI+ again. For example, with bICM True and bForceGdiplus False, a GDI+ failure
    ''' leads to the plug-in codec and then a second GDI+ try. With bForceGdiplus True, only the
    ''' single GDI+ result is returned.
    ''' </summary>
    Public Function LoadFromFile(ByRef nImage As Integer, ByVal sImagePath As String, ByVal bICM As Boolean, Optional ByVal bForceGdiplus As Boolean = False, Optional ByVal bOpenMultipageTiffAsReadOnly As Boolean = True, Optional ByVal owner As IWin32Window = Nothing, Optional ByVal bDeactiveUserPrompt As Boolean = False, Optional ByVal bOpenMultipageGifAsReadOnly As Boolean = True) As TorreZoStatus
        Dim PF As System.Drawing.Imaging.PixelFormat
        ' A blank path opens the file dialog only while prompting is allowed. A cancelled dialog
        ' leaves the path empty, and the existence check below then returns FileNotFound.
        If (Not bDeactiveUserPrompt AndAlso Len(Trim(sImagePath)) = 0) Then
            sImagePath = modHelper.SelectOneFileOpenDialog(owner)
        End If

        sImagePath = modHelper.GoodPath(sImagePath)
        If File.Exists(sImagePath) And Len(Trim(sImagePath)) > 0 Then
            If bForceGdiplus Or bICM Then
                LoadFromFile = LoadFromFileGdiPlusCodec(sImagePath, nImage, bICM, bOpenMultipageTiffAsReadOnly, bOpenMultipageGifAsReadOnly)
                If LoadFromFile = TorreZoStatus.OK Then
                    GetImagePixelFormat(nImage, PF)
                    If PF = PixelFormat.Undefined Then
                        DisposeImage(nImage)
                        nImage = 0
                        LoadFromFile = TorreZoStatus.UnknownImageFormat
                    End If
                End If
            Else
                ' Aborted here only marks that GDI+ was not tried. It is never returned from this
                ' branch, because the fallback below always runs in this case.
                LoadFromFile = TorreZoStatus.Aborted
            End If
            If Not LoadFromFile = TorreZoStatus.OK And Not bForceGdiplus Then
                LoadFromFile = LoadFromFileGdImgPlugCodec(nImage, sImagePath, bICM, bOpenMultipageTiffAsReadOnly, bOpenMultipageGifAsReadOnly)
                If LoadFromFile <> TorreZoStatus.OK Then
                    LoadFromFile = LoadFromFileGdiPlusCodec(sImagePath, nImage, bICM, bOpenMultipageTiffAsReadOnly, bOpenMultipageGifAsReadOnly)
                End If
            End If
        Else
            LoadFromFile = TorreZoStatus.FileNotFound
        End If
    End Function

    ''' <summary>
    ''' With a zero scale the metafile stays a vector GDI+ image, created straight from the file and
    ''' registered as FileSource. Any other scale rasterises it through CreateBitmapFromMetaFile.
    ''' Passing bForceGdiplus False loads nothing and returns Aborted.
    ''' </summary>
    Public Function LoadFromMetaFile(ByRef nImage As Integer, ByVal sImagePath As String, Optional ByVal nScale As Single = 1.0!, Optional ByVal bForceGdiplus As Boolean = True) As TorreZoStatus
        Dim hMF As IntPtr
        sImagePath = modHelper.GoodPath(sImagePath)
        If File.Exists(sImagePath) And Len(Trim(sImagePath)) > 0 Then
            If bForceGdiplus Then
                If nScale = 0 Then
                    ' The status from the flat API call is used directly as this function's
                    ' result, so it decides whether the handle is wrapped.
                    LoadFromMetaFile = GdipCreateMetafileFromFile(sImagePath, hMF)
                    If (LoadFromMetaFile = TorreZoStatus.OK) Then
                        CreateGdPictureBitmap(nImage, hMF, DocumentFormat.DocumentFormatUNKNOWN, "", PixelSource.FileSource)
                    End If
                Else
                    LoadFromMetaFile = CreateBitmapFromMetaFile(sImagePath, nScale, nImage)
                End If
            Else
                LoadFromMetaFile = TorreZoStatus.Aborted
            End If
        Else
            LoadFromMetaFile = TorreZoStatus.FileNotFound
        End If
    End Function

    ''' <summary>
    ''' Validates the GDI+ handle before wrapping it. The returned status reflects only that
    ''' validation, so a caller must also check nImage, which is 0 when wrapping failed.
    ''' KeepDataOnRelease is applied only to an image that was actually created.
    ''' </summary>
    Public Function LoadFromGdiPlusImage(ByRef nImage As Integer, ByVal GdipImage As IntPtr, ByVal KeepDataOnRelease As Boolean) As TorreZoStatus
        If Not GdipImage = Nothing Then
            LoadFromGdiPlusImage = GdipImageForceValidation(GdipImage)
            If LoadFromGdiPlusImage = TorreZoStatus.OK Then
                Call CreateGdPictureBitmap(nImage, GdipImage, DocumentFormat.DocumentFormatUNKNOWN, "", PixelSource.UnknownSource)
                If (Not nImage = 0) Then
                    If KeepDataOnRelease Then
                        ForceKeepGdipFlateImageSrc(nImage, True)
                    End If
                End If
            End If
        Else
            LoadFromGdiPlusImage = TorreZoStatus.InvalidParameter
        End If
    End Function

    ''' <summary>
    ''' Creates an empty image with the source's size and pixel format. It then locks the source
    ''' read-only with UserInputBuffer pointing at the new image's own Scan0 and stride, so GDI+
    ''' copies the pixels straight into the new image. UnlockBits finishes the copy. The source
    ''' bitmap is neither disposed nor kept.
    ''' </summary>
    Public Function LoadFromBitmap(ByRef nImage As Integer, ByRef bm As Bitmap) As TorreZoStatus
        Dim bmd As System.Drawing.Imaging.BitmapData
        Dim r As Rectangle
        Dim lStride As Integer
        Dim lScan0 As IntPtr
        LoadFromBitmap = TorreZoStatus.OK
        If Not bm Is Nothing Then
            bmd = New System.Drawing.Imaging.BitmapData
            r = New Rectangle(0, 0, bm.Width, bm.Height)
            LoadFromBitmap = CreateBitmapFromScan0(bm.Width, bm.Height, 0, bm.PixelFormat, IntPtr.Zero, nImage, False, False)
            If LoadFromBitmap = TorreZoStatus.OK Then
                GetImageStride(nImage, lStride)
                GetScan0(nImage, lScan0)
                bmd.Height = bm.Height
                bmd.Width = bm.Width
                bmd.PixelFormat = bm.PixelFormat
                bmd.Stride = lStride
                bmd.Scan0 = lScan0
                ' Both the lock rectangle and the format match the new image exactly, so the copy
                ' needs no pixel conversion and fills the whole buffer.
                bmd.PixelFormat = bm.PixelFormat
                bm.LockBits(r, ImageLockMode.ReadOnly Or ImageLockMode.UserInputBuffer, bmd.PixelFormat, bmd)
                bm.UnlockBits(bmd)
                ' Copies the source DPI so the new image keeps its physical size. The False
                ' argument differs from the True passed by the DIB and quantizer loaders.
                SetResolution(nImage, bm.HorizontalResolution, bm.VerticalResolution, False)
            End If
        Else
            LoadFromBitmap = TorreZoStatus.InvalidParameter
        End If
    End Function

    ''' <summary>
    ''' Treats nGdiDib as a global memory handle to a packed DIB, with the header and colour table
    ''' followed by the pixel bits. The handle is locked while the image is built and unlocked
    ''' afterwards. The pixel data is taken to start right after the computed header size.
    ''' </summary>
    Public Function LoadFromGdiDib(ByRef nImage As Integer, ByVal nGdiDib As IntPtr, ByVal bHaveToRemoveThisDib As Boolean, ByVal FromTwain As Boolean) As TorreZoStatus
        Dim ColorPal As modTypes.ColorPalette
        ColorPal = New modTypes.ColorPalette
        Dim f As cFilters
        f = New cFilters
        Dim BIH As modTypes.BITMAPINFOHEADER
        Dim r As modTypes.RECT
        Dim dibHeaderPtr As IntPtr
        Dim dibDataPtr As IntPtr
        Dim lHdrSZ As Integer
        Dim hdr As modTypes.BITMAPINFOHEADER
        Dim lBitsPtr As IntPtr
        Dim Status As TorreZoStatus
        Dim lHeight As Integer
        Dim lWidth As Integer
        Dim lResX As Single
        Dim lResY As Single
        Dim FilterMatrix As modTypes.Matrix3x3xFilter
        Dim dFilterResult As Double
        LoadFromGdiDib = TorreZoStatus.OK
        If Not nGdiDib = Nothing Then
            dibHeaderPtr = modWinapi.GlobalLock(nGdiDib)
            If (Not dibHeaderPtr = Nothing) Then
                hdr = CType(Marshal.PtrToStructure(dibHeaderPtr, GetType(modTypes.BITMAPINFOHEADER)), modTypes.BITMAPINFOHEADER)
                BIH = hdr
                Select Case BIH.biBitCount
                    Case 1
                        ' Header size is the 40-byte BITMAPINFOHEADER plus 4 bytes per palette
                        ' entry: a full palette (2 entries give 48, 16 give 104, 256 give 1064)
                        ' unless biClrUsed lists fewer. Formats above 8 bpp get no palette. A
                        ' BI_BITFIELDS header (compression 3) has its three 4-byte colour masks
                        ' after it.
                        lHdrSZ = 48
                    Case 4
                        lHdrSZ = 104
                    Case 8
                        lHdrSZ = 1064
                    Case Else
                        lHdrSZ = 40
                End Select
                ' A palette of biClrUsed entries replaces the full-size default. For example, 8
                ' bpp with biClrUsed 16 gives 40 + 16 × 4 = 104 bytes, not 1064.
                If BIH.biBitCount <= 8 And BIH.biClrUsed > 0 Then lHdrSZ = 40 + BIH.biClrUsed * 4
                If BIH.biCompression = 3 Then lHdrSZ = lHdrSZ + 12
                ' Only the header and palette are copied into a separate buffer. That buffer is
                ' freed right after CreateBitmapFromGdiDib returns, and the locked block is
                ' unlocked after that.
                lBitsPtr = Marshal.AllocHGlobal(lHdrSZ)
                modWinapi.CopyMemoryPtrToPtr(lBitsPtr, dibHeaderPtr, lHdrSZ)
                ' ToInt64 keeps the pointer arithmetic correct on 64-bit processes, where the
                ' address may not fit in an Integer.
                dibDataPtr = New IntPtr(dibHeaderPtr.ToInt64 + lHdrSZ)
                Status = CreateBitmapFromGdiDib(lBitsPtr, dibDataPtr, nImage)
                Marshal.FreeHGlobal(lBitsPtr)
                modWinapi.GlobalUnlock(nGdiDib)
                If (Status = TorreZoStatus.OK) Then
                    ' A 1-bpp DIB whose palette entry 0 is white has its palette swapped to black
                    ' then white. Its pixels are then inverted with the Negative filter, so each
                    ' pixel keeps its visible colour while index 0 now means black. The filter's
                    ' license check is turned off for this internal step.
                    If BIH.biBitCount = 1 Then
                        If (GetImagePalette(nImage, ColorPal) = TorreZoStatus.OK) Then
                            If (ColorPal.Entries(0) = System.Drawing.Color.White.ToArgb) Then
                                GetHeight(nImage, lHeight)
                                GetWidth(nImage, lWidth)
                                r.LeftRect = 0
                                r.Top = 0
                                r.RightRect = lWidth
                                r.Bottom = lHeight
                                ColorPal.Entries(0) = System.Drawing.Color.Black.ToArgb
                                ColorPal.Entries(1) = System.Drawing.Color.White.ToArgb
                                SetImagePaletteInternal(nImage, ColorPal)
                                f.CheckLicense = False
                                f.ApplyFilter(cFilters.TorreZoFilter.ImageAdjustments_Negative, nImage, 0, r, FilterMatrix, 0, 0.5!, 1, 0, 0, 0, dFilterResult)
                            End If
                        End If
                    End If
                    ' Registers the DIB handle with the image through AddDibSource only when the
                    ' caller asks for it. Otherwise the handle stays with the caller.
                    If bHaveToRemoveThisDib Then
                        AddDibSource(nImage, nGdiDib)
                    End If
                    If FromTwain Then
                        ' Pixels per metre become DPI as value / 100 × 2.54. For example, 11811
                        ' gives 299.9994, which TWAIN input rounds to 300 while other input keeps
                        ' three decimals, giving 299.999.
                        lResX = CType(Math.Round(BIH.biXPelsPerMeter / 100 * 2.54, 0), Single)
                        lResY = CType(Math.Round(BIH.biYPelsPerMeter / 100 * 2.54, 0), Single)
                    Else
                        lResX = CType(Math.Round(BIH.biXPelsPerMeter / 100 * 2.54, 3), Single)
                        lResY = CType(Math.Round(BIH.biYPelsPerMeter / 100 * 2.54, 3), Single)
                    End If
                    ' A zero or missing resolution in the header leaves the image's default
                    ' resolution in place.
                    If lResX > 0 And lResY > 0 Then
                        SetResolution(nImage, lResX, lResY, True)
                    End If
                End If
            Else
                LoadFromGdiDib = TorreZoStatus.GenericError
            End If
        Else
            LoadFromGdiDib = TorreZoStatus.InvalidParameter
        End If
    End Function

    ''' <summary>
    ''' Passes the colour straight to the flat GDI+ clear and returns its status.
    ''' </summary>
    Public Function GraphicsClear(ByVal nGraphics As IntPtr, ByVal nColor As Integer) As TorreZoStatus
        GraphicsClear = GdipGraphicsClear(nGraphics, nColor)
    End Function

    ''' <summary>
    ''' Rewinds the stream and reads its whole length into one buffer, then hands it to
    ''' LoadFromByteArray. CInt raises an overflow exception for a stream longer than
    ''' Integer.MaxValue bytes. The buffer is erased after loading.
    ''' </summary>
    Public Function LoadFromStream(ByRef nImage As Integer, ByVal Stream As Stream, ByVal bUseICM As Boolean, ByVal bOpenMultipageTiffAsReadOnly As Boolean, ByVal bOpenMultipageGifAsReadOnly As Boolean) As TorreZoStatus
        Dim Bin() As Byte
        If Not Stream Is Nothing Then
            Stream.Seek(0, SeekOrigin.Begin)
            ReDim Bin(CInt(Stream.Length - 1))
            Stream.Read(Bin, 0, CInt(Stream.Length))
            LoadFromStream = LoadFromByteArray(nImage, Bin, bUseICM, bOpenMultipageTiffAsReadOnly, bOpenMultipageGifAsReadOnly)
            Erase Bin
        Else
            LoadFromStream = TorreZoStatus.InvalidParameter
        End If
    End Function

    ''' <summary>
    ''' Code page 1252 turns each character into one byte, so this only round-trips strings that
    ''' hold raw bytes as characters in that code page. An empty string returns GenericError. A
    ''' result with fewer than two bytes (UBound 0) returns OutOfMemory.
    ''' </summary>
    Public Function LoadFromString(ByRef nImage As Integer, ByRef sImageString As String, ByVal bUseICM As Boolean, ByVal bOpenMultipageTiffAsReadOnly As Boolean, ByVal bOpenMultipageGifAsReadOnly As Boolean) As TorreZoStatus
        Dim lenImage As Integer
        Dim ByteArray() As Byte
        lenImage = sImageString.Length
        If lenImage > 0 Then
            ByteArray = System.Text.Encoding.GetEncoding(1252).GetBytes(sImageString)
            If UBound(ByteArray) > 0 Then
                LoadFromString = LoadFromByteArray(nImage, ByteArray, bUseICM, bOpenMultipageTiffAsReadOnly, bOpenMultipageGifAsReadOnly)
            Else
                LoadFromString = TorreZoStatus.OutOfMemory
            End If
        Else
            LoadFromString = TorreZoStatus.GenericError
        End If
        Erase ByteArray
    End Function

    ''' <summary>
    ''' Unlocks on the underlying GDI+ image. bd must be the same structure the matching
    ''' BitmapLockBits call filled in.
    ''' </summary>
    Public Function BitmapUnlockBits(ByVal nImage As Integer, ByRef bd As modTypes.BitmapData) As TorreZoStatus
        BitmapUnlockBits = GdipBitmapUnlockBits(GetGdipImageFromTorreZoImage(nImage), bd)
    End Function

    ''' <summary>
    ''' Locks a region of the image's GDI+ bitmap, with an optional license check first. When a
    ''' write-only, user-buffer lock asks for a format other than the stored indexed one, the image
    ''' is first converted to 24bpp RGB. For example, an 8bpp indexed image locked this way as 32bpp
    ''' ARGB is converted, then locked. A successful write-only, user-buffer lock marks the image
    ''' edited, except when that conversion happened.
    ''' </summary>
    Public Function BitmapLockBits(ByVal nImage As Integer, ByRef FilterRect As modTypes.RECT, ByVal nLockFlag As Integer, ByVal nLockPixelFormat As PixelFormat, ByRef bd As modTypes.BitmapData, Optional ByVal CheckLicenseImaging As Boolean = True) As TorreZoStatus
        Dim bQuickImgSrc As Boolean
        Dim FPF As PixelFormat
        If CheckLicenseImaging Then
            If Not CheckLicenseImageProc() Then
                BitmapLockBits = TorreZoStatus.InvalidLicense
                Exit Function
            End If
        End If
        bQuickImgSrc = False
        BitmapLockBits = GetImagePixelFormat(nImage, FPF)
        ' The flag must equal exactly WriteOnly Or UserInputBuffer. ReadWrite or a plain WriteOnly
        ' lock never triggers the conversion or the edit mark.
        If (Not FPF = nLockPixelFormat) And IsPixelFormatIndexed(FPF) And nLockFlag = (ImageLockMode.WriteOnly Or ImageLockMode.UserInputBuffer) Then
            BitmapLockBits = ConvertPixelFormat(nImage, PixelFormat.Format24bppRgb, False, 0, True)
            bQuickImgSrc = True
        End If
        If BitmapLockBits = TorreZoStatus.OK Then
            BitmapLockBits = GdipBitmapLockBits(GetGdipImageFromTorreZoImage(nImage), FilterRect, nLockFlag, nLockPixelFormat, bd)
            If BitmapLockBits = TorreZoStatus.OK And Not bQuickImgSrc And nLockFlag = (ImageLockMode.WriteOnly Or ImageLockMode.UserInputBuffer) Then
                MarkAsEdited(nImage)
            End If
        End If
    End Function

    ''' <summary>
    ''' Index is 1-based and must lie in 1..lCount, where lCount is normally taken from
    ''' PropertyCount. The id at position Index - 1 of PropertyIdList is read and wrapped in a
    ''' cGDIPPropertyItem. An out-of-range index returns Nothing.
    ''' </summary>
    Public Function PropertyItem(ByVal nImage As Integer, ByVal Index As Integer, ByVal lCount As Integer) As cGDIPPropertyItem
        Dim lIDX As Integer
        Dim plItem As System.Drawing.Imaging.PropertyItem
        If Index > 0 And Index <= lCount Then
            lIDX = GetImageIDX(nImage, True)
            plItem = m_arTorreZoBitmap(lIDX).GdiPlusBitmap.GetPropertyItem(m_arTorreZoBitmap(lIDX).GdiPlusBitmap.PropertyIdList((Index - 1)))
            If Not plItem Is Nothing Then
                PropertyItem = New cGDIPPropertyItem
                PropertyItem.fInit(plItem.Id, plItem.Len, plItem.Type, plItem.Value)
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the number of GDI+ property ids on the image, or 0 when nImage is not in the table.
    ''' </summary>
    Public Function PropertyCount(ByVal nImage As Integer) As Integer
        Dim PropertyIDX As Integer
        PropertyIDX = GetImageIDX(nImage, True)
        If PropertyIDX <> -1 Then
            PropertyCount = m_arTorreZoBitmap(PropertyIDX).GdiPlusBitmap.PropertyIdList.Length
        Else
            PropertyCount = 0
        End If
    End Function

    ''' <summary>
    ''' Reduces an image to an 8bpp indexed copy in nNewBitmap. The 24bpp pixels are read into a
    ''' padded byte array, an octree palette is built with modOcTree, each pixel is mapped to its
    ''' closest palette index, and the indices are written into a new 8bpp image. The palette is
    ''' also returned in gPal, and lNumColors returns the count used. Optionally the resolution and
    ''' property tags are copied and one palette entry close to TransparentColor is made fully
    ''' transparent.
    ''' </summary>
    Public Function Quantization(ByVal nImage As Integer, ByRef nNewBitmap As Integer, ByRef lNumColors As Integer, ByRef gPal As modTypes.ColorPalette, ByVal bForceTransparency As Boolean, ByVal TransparentColor As Color, ByVal KeepImageProperties As Boolean) As TorreZoStatus
        ' This is an octree quantizer.
        Dim Index As Integer = -1
        Dim bitsRaw As modTypes.BitmapData
        Dim RGB() As Byte
        Dim Source() As Byte
        Dim lSrcWidth As Integer
        Dim SrcIncr As Integer
        Dim SrcPad As Integer
        Dim x As Integer
        Dim y As Integer
        Dim lDestIdx As Integer
        Dim lDestWidth As Integer
        Dim Diff As Integer
        Dim sR As Byte
        Dim sG As Byte
        Dim sB As Byte
        Dim hRes As Single
        Dim vRes As Single
        Dim lPropertiesCount As Integer
        Dim lPropertyItem As cGDIPPropertyItem
        ReDim Source(0)
        ReDim RGB(0)
        ' The requested colour count is clamped to the range 8 to 256 before any work starts.
        If lNumColors < 8 Then lNumColors = 8
        If lNumColors > 256 Then lNumColors = 256

        If GetImageIDX(nImage, False) <> -1 Then

            GetWidth(nImage, lSrcWidth)
            GetHeight(nImage, y)

            ' Resolution and the property count are read now, from the source, because they are
            ' applied only after the new bitmap exists.
            If KeepImageProperties Then
                GetVerticalResolution(nImage, vRes)
                GetHorizontalResolution(nImage, hRes)
                lPropertiesCount = PropertyCount(nImage)
            End If

            gPal.Initialize()

            Dim rc As modTypes.RECT
            rc.Top = 0
            rc.LeftRect = 0
            rc.Bottom = y
            rc.RightRect = lSrcWidth

            bitsRaw.Height = y
            bitsRaw.Width = lSrcWidth
            bitsRaw.PixelFormat = PixelFormat.Format24bppRgb

            'The bitmap data is 24-bit BGR format.
            lDestWidth = lSrcWidth
            SrcIncr = lSrcWidth * 3
            ' Rows are padded to 4 bytes: And Not 3 clears the low two bits after the add. For
            ' example, width 10 gives 30 data bytes, a stride of (30 + 3) And Not 3 = 32, and
            ' SrcIncr = 2 padding bytes.
            lSrcWidth = SrcIncr + 3 And Not 3
            SrcIncr = lSrcWidth - SrcIncr

            Quantization = AllocateArrayOfBytes(Source, lSrcWidth * y)
            If Quantization = TorreZoStatus.OK Then
                bitsRaw.scan0 = Vb6VarPtr(Source)
                bitsRaw.stride = lSrcWidth
                rc.Bottom = y
                rc.RightRect = lDestWidth
                ' Copies the whole source, as 24bpp, into Source through the user-buffer lock.
                ' Each pixel is stored in memory as blue, green, red.
                Quantization = BitmapLockBits(nImage, rc, ImageLockMode.ReadOnly Or ImageLockMode.UserInputBuffer, PixelFormat.Format24bppRgb, bitsRaw)
                If Quantization = TorreZoStatus.OK Then
                    modOcTree.CreateOptimal(lSrcWidth, y, SrcIncr, Source, lNumColors, 8)
                    BitmapUnlockBits(nImage, bitsRaw)

                    ' Build the output array.
                    SrcPad = CShort(lDestWidth + 3 And Not 3) - lDestWidth ' Adds extra data to 32bit boundaries.
                    Quantization = AllocateArrayOfBytes(RGB, (lDestWidth + SrcPad) * y)
                    If Quantization = TorreZoStatus.OK Then
                        ' Walks rows from last to first and pixels from right to left. x is one
                        ' before the start of the current source row, and Diff counts that row's
                        ' data bytes (30 for width 10). Diff + x then addresses each pixel's third
                        ' byte, and Diff stops after 10 pixels. The outer loop ends once row 0 is
                        ' done, when x drops from -1 to -1 - stride.
                        x = (lSrcWidth * (y - 1)) - 1
                        lDestIdx = ((lDestWidth + SrcPad) * y) - 1 - SrcPad
                        Do
                            Diff = lSrcWidth - SrcIncr
                            Do
                                ' Bytes go to ClosestIndex in memory order, blue then green then
                                ' red, the same order CreateOptimal received them.
                                RGB(lDestIdx) = modOcTree.ClosestIndex(Source(Diff + x - 2), Source(Diff + x - 1), Source(Diff + x))
                                lDestIdx -= 1
                                Diff -= 3
                            Loop While Diff > 0
                            lDestIdx -= SrcPad
                            x -= lSrcWidth
                        Loop While x > -2

                        lNumColors = modOcTree.Count
                        ' The loop is inclusive, so it reads Count + 1 palette entries, which is
                        ' why lNumColors is raised by one below. The third returned component, red
                        ' in memory order, is passed as the red argument.
                        For x = 0 To modOcTree.Count
                            'Get the palette.
                            modOcTree.GetPaletteColors(x, sR, sG, sB)
                            gPal.Entries(x) = System.Drawing.Color.FromArgb(255, CInt(sB), CInt(sG), CInt(sR)).ToArgb
                        Next x 'Next palette value.

                        lNumColors += 1
                        If lNumColors > 256 Then lNumColors = 256
                        gPal.Count = lNumColors
                        ' The palette is marked Halftone. The HasAlpha flag is added later, and
                        ' only when a transparent entry is found.
                        gPal.flags = PaletteFlags.Halftone
                        If bForceTransparency Then
                            For x = 0 To gPal.Count - 1
                                ' An entry matches when its absolute blue, green and red
                                ' differences from TransparentColor add up to 3 or less, and the
                                ' first match wins. For example, white against (254, 255, 253)
                                ' differs by 1 + 0 + 2 = 3 and matches.
                                If Math.Abs(CInt(TransparentColor.B) - CInt(System.Drawing.Color.FromArgb(gPal.Entries(x)).B)) + Math.Abs(CInt(TransparentColor.G) - CInt(System.Drawing.Color.FromArgb(gPal.Entries(x)).G)) + Math.Abs(CInt(TransparentColor.R) - CInt(System.Drawing.Color.FromArgb(gPal.Entries(x)).R)) <= 3 Then
                                    Index = x
                                    Exit For
                                End If
                            Next x
                        End If

                        Quantization = CreateBitmapFromScan0(lDestWidth, y, 0, PixelFormat.Format8bppIndexed, IntPtr.Zero, nNewBitmap, False, False)
                        If Quantization = TorreZoStatus.OK Then
                            ' The palette is set before the indices are written, so the new bitmap
                            ' already has the entries the index bytes refer to.
                            SetImagePaletteInternal(nNewBitmap, gPal)

                            rc.RightRect = lDestWidth
                            rc.Bottom = y
                            bitsRaw.Height = y
                            bitsRaw.Width = lDestWidth
                            bitsRaw.PixelFormat = PixelFormat.Format8bppIndexed
                            bitsRaw.scan0 = Vb6VarPtr(RGB)
                            ' The stride matches the padded index array, so the write-only lock
                            ' copies RGB row by row into the new image.
                            bitsRaw.stride = lDestWidth + SrcPad

                            ' The lock format equals the new image's own format, so BitmapLockBits
                            ' does no conversion and marks the new image edited.
                            Quantization = BitmapLockBits(nNewBitmap, rc, ImageLockMode.WriteOnly Or ImageLockMode.UserInputBuffer, PixelFormat.Format8bppIndexed, bitsRaw)
                            If Quantization = TorreZoStatus.OK Then
                                BitmapUnlockBits(nNewBitmap, bitsRaw)
                                If KeepImageProperties Then
                                    If (hRes > 0 And vRes > 0) Then SetResolution(nNewBitmap, hRes, vRes, True)
                                    If (lPropertiesCount > 0) Then
                                        For x = 0 To lPropertiesCount - 1
                                            lPropertyItem = PropertyItem(nImage, (x + 1), lPropertiesCount)
                                            ' PropertyItem is 1-based, hence x + 1. Each tag is
                                            ' copied by id, type, length and data pointer onto the
                                            ' new image.
                                            TagsSetValueRef(nNewBitmap, lPropertyItem.ID, lPropertyItem.ItemType, lPropertyItem.Length, New IntPtr(lPropertyItem.DataPtr), False)
                                        Next x
                                    End If
                                End If
                                ' Transparency is applied last, after pixels and tags. The chosen
                                ' entry gets alpha 0 with the exact TransparentColor values, and
                                ' gPal, which is returned to the caller, carries the same change.
                                If Not Index = -1 Then
                                    gPal.flags = gPal.flags Or PaletteFlags.HasAlpha
                                    gPal.Entries(Index) = System.Drawing.Color.FromArgb(0, CInt(TransparentColor.R), CInt(TransparentColor.G), CInt(TransparentColor.B)).ToArgb
                                    SetImagePalette(nNewBitmap, gPal)
                                End If
                            Else
                                ' If the pixels could not be written, the new image is disposed
                                ' and nNewBitmap is reset to 0, so the caller never receives a
                                ' half-built bitmap.
                                DisposeImage(nNewBitmap)
                                nNewBitmap = 0
                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' Both work arrays are released on every path, including the early failures above.
        Erase Source
        Erase RGB
    End Function

    ''' <summary>
    ''' Turns or flips the image in place through GDI+. For DIB, HBITMAP and icon-backed 1-bpp
    ''' images, any real rotation first swaps the image for a clone. Non-indexed images are turned
    ''' as a clone that replaces the original afterwards. When GDI+ moves the pixels of an image it
    ''' allocated, the old buffer is released and the source type is updated. Unless
    ''' bNoUpdateWrappedImage is set, a successful turn marks the image edited.
    ''' </summary>
    Public Function Rotate(ByVal nImage As Integer, ByVal Rotation As RotateFlipType, Optional ByVal bNoUpdateWrappedImage As Boolean = False) As TorreZoStatus
        Dim Scan0 As IntPtr
        Dim lNewImage As Integer, nTurned As Integer
        Dim index As Integer
        Dim PF As PixelFormat
        Dim nImageSource As PixelSource
        Rotate = TorreZoStatus.OK
        index = GetImageIDX(nImage, False)
        If index <> -1 Then
            nImageSource = GetPixelSource(nImage)
            Call GetImagePixelFormat(nImage, PF)
            If nImageSource = PixelSource.DibSource Or _
               nImageSource = PixelSource.GdImgPlugDibBitmap Or _
               nImageSource = PixelSource.GdImgPlugLockedDibSource Or _
               nImageSource = PixelSource.HBitmapSource Or nImageSource = PixelSource.HIconSource Then
                ' Plain flips and the no-op keep the DIB or handle-backed buffer. Only the
                ' rotating cases on 1-bpp images replace it with a clone first.
                If Not Rotation = RotateFlipType.RotateNoneFlipNone And Not Rotation = RotateFlipType.RotateNoneFlipX And Not Rotation = RotateFlipType.RotateNoneFlipY Then
                    If PF = PixelFormat.Format1bppIndexed Then
                        Rotate = CreateClonedGdPictureImageI(nImage, lNewImage, False)
                        If Rotate = TorreZoStatus.OK Then
                            UpdateGdPictureImage(nImage, lNewImage)
                        End If
                    End If
                End If
            End If
            ' A non-indexed image is turned as a clone that then takes its place: libgdiplus frees
            ' the pixels of a bitmap it has drawn a second time when turning it in place. If
            ' cloning fails, the image itself is turned.
            lNewImage = 0
            If Rotate = TorreZoStatus.OK AndAlso Not IsPixelFormatIndexed(PF) AndAlso CreateClonedGdPictureImageI(nImage, lNewImage, False) <> TorreZoStatus.OK Then lNewImage = 0
            ' Indexed images never get a clone here, so for them nTurned is nImage.
            nTurned = If(lNewImage = 0, nImage, lNewImage)
            nImageSource = GetPixelSource(nTurned)
            ' Scan0 is recorded before the turn, so it can be compared with the buffer GDI+ uses
            ' afterwards.
            If nImageSource = PixelSource.GdipMemoryAllocation Then
                GetScan0(nTurned, Scan0)
            End If
            If Rotate = TorreZoStatus.OK Then
                ' A 1-bpp 180-degree turn is done as two 90-degree turns. nImage equals nTurned
                ' here, because indexed images are not cloned.
                If PF = PixelFormat.Format1bppIndexed And Rotation = RotateFlipType.Rotate180FlipNone Then
                    Rotate = GdipImageRotateFlip(GetGdipImageFromTorreZoImage(nImage), RotateFlipType.Rotate90FlipNone)
                    If Rotate = TorreZoStatus.OK Then
                        Rotate = GdipImageRotateFlip(GetGdipImageFromTorreZoImage(nImage), RotateFlipType.Rotate90FlipNone)
                    End If
                Else
                    Rotate = GdipImageRotateFlip(GetGdipImageFromTorreZoImage(nTurned), Rotation)
                End If
            End If
        Else
            Rotate = TorreZoStatus.InvalidParameter
        End If
        Dim sScan0 As IntPtr
        If Rotate = TorreZoStatus.OK Then
            If Not bNoUpdateWrappedImage Then
                MarkAsEdited(nImage)
            End If
            If nImageSource = PixelSource.GdipMemoryAllocation Then
                GetScan0(nTurned, sScan0)
                ' GDI+ moved the pixels to a new buffer, so the allocation the image owns (not a
                ' lock's copy) is freed and the image recorded as MemorySource.
                If Not sScan0 = Nothing And Not sScan0 = Scan0 Then
                    With m_arTorreZoBitmap(GetImageIDX(nTurned, False))
                        If .RemoveMemorySource And .MemoryHandle = Scan0 Then GdipFree(Scan0)
                    End With
                    UpdatePixelSource(nTurned, PixelSource.MemorySource)
                End If
            End If
            ' The clone takes the original's place only after a successful turn. If the turn
            ' failed, the clone is disposed instead and the original is left as it was.
            If lNewImage <> 0 Then UpdateGdPictureImage(nImage, lNewImage)
        ElseIf lNewImage <> 0 Then
            DisposeImage(lNewImage)
        End If
    End Function

    ''' <summary>
    ''' Passes the angle and matrix order straight to the flat GDI+ call on the given graphics
    ''' handle.
    ''' </summary>
    Public Function RotateWorldTransform(ByVal nGraphics As IntPtr, ByVal nRotation As Single, ByVal nOrder As Integer) As TorreZoStatus
        RotateWorldTransform = GdipRotateWorldTransform(nGraphics, nRotation, nOrder)
    End Function

    ''' <summary>
    ''' Property tags are written into the image before encoding, so the saved file carries them.
    ''' The BMP, PNG and GIF savers differ only in the MIME type they pass.
    ''' </summary>
    Public Function SaveAsBMP(ByVal nImage As Integer, ByVal sFilename As String) As TorreZoStatus
        WriteImagePropertiesTags(nImage)
        Return SaveImageToFileFlatGdip(nImage, sFilename, "image/bmp")
    End Function

    Public Function SaveAsPNG(ByVal nImage As Integer, ByVal sFilename As String, Optional ByVal bModCall As Boolean = False) As TorreZoStatus
        WriteImagePropertiesTags(nImage)
        Return SaveImageToFileFlatGdip(nImage, sFilename, "image/png")
    End Function

    Public Function SaveAsGIF(ByVal nImage As Integer, ByVal sFilename As String, Optional ByVal bModCall As Boolean = False) As TorreZoStatus
        WriteImagePropertiesTags(nImage)
        Return SaveImageToFileFlatGdip(nImage, sFilename, "image/gif")
    End Function

    ''' <summary>
    ''' An item of zero length is rejected with InvalidParameter. Only a successful set that comes
    ''' from the user marks the image edited.
    ''' </summary>
    Public Function SetPropertyItem(ByVal nImage As Integer, ByRef Item As modTypes.PropertyItem, ByVal bFromUser As Boolean) As TorreZoStatus
        SetPropertyItem = TorreZoStatus.OK
        If Item.Length > 0 Then
            SetPropertyItem = GdipSetPropertyItem(GetGdipImageFromTorreZoImage(nImage), Item)
        Else
            SetPropertyItem = TorreZoStatus.InvalidParameter
        End If
        If SetPropertyItem = TorreZoStatus.OK And bFromUser Then
            MarkAsEdited(nImage)
        End If
    End Function

    ''' <summary>
    ''' Saves through the managed Bitmap with the encoder found for the MIME type and the caller's
    ''' parameters. Any exception is turned into GenericError. An unknown image number returns
    ''' InvalidParameter.
    ''' </summary>
    Public Function SaveImageToFile(ByVal nImage As Integer, ByVal FileName As String, ByVal sMimeType As String, ByRef encoderParams As EncoderParameters) As TorreZoStatus
        Dim index As Integer
        index = GetImageIDX(nImage, True)
        If index <> -1 Then
            Try
                m_arTorreZoBitmap(index).GdiPlusBitmap.Save(FileName, GetEncoderInfo(sMimeType), encoderParams)
                SaveImageToFile = TorreZoStatus.OK
            Catch
                SaveImageToFile = TorreZoStatus.GenericError
            End Try
        Else
            SaveImageToFile = TorreZoStatus.InvalidParameter
        End If
    End Function

    Public Function SaveImageToFileFlatGdip(ByVal nImage As Integer, ByVal FileName As String, ByVal MimeType As String) As TorreZoStatus
        Dim index As Integer
        SaveImageToFileFlatGdip = TorreZoStatus.OK
        index = GetImageIDX(nImage, True)
        If index <> -1 Then
            Dim format As System.Guid
            ' Scans every installed encoder for an exact MIME match. If several match, the last
            ' one wins.
            For Each AquiredEncoder As ImageCodecInfo In ImageCodecInfo.GetImageEncoders()
                If (AquiredEncoder.MimeType = MimeType) Then
                    format = AquiredEncoder.Clsid
                End If
            Next
            ' Saves through the flat API with no encoder parameters, using the image's GDI+ handle
            ' rather than the managed bitmap.
            SaveImageToFileFlatGdip = GdipSaveImageToFile2(GetGdiplusImage(nImage), FileName, format, IntPtr.Zero)
        Else
            SaveImageToFileFlatGdip = TorreZoStatus.InvalidParameter
        End If
    End Function

    ''' <summary>
    ''' Saves with a managed ImageFormat instead of a MIME type. Exceptions become GenericError, and
    ''' an unknown image number returns InvalidParameter.
    ''' </summary>
    Public Function SaveImageToFile2(ByVal nImage As Integer, ByVal FileName As String, ByVal format As ImageFormat) As TorreZoStatus
        Dim index As Integer
        SaveImageToFile2 = TorreZoStatus.OK
        index = GetImageIDX(nImage, True)
        If index <> -1 Then
            Try
                m_arTorreZoBitmap(index).GdiPlusBitmap.Save(FileName, format)
            Catch
                SaveImageToFile2 = TorreZoStatus.GenericError
            End Try
        Else
            SaveImageToFile2 = TorreZoStatus.InvalidParameter
        End If
    End Function

End Module
