' Converts, turns and saves images identified by integer IDs. It covers colour quantization to 8
' or 4 bits with an optional transparent palette entry, in-place or clone-based rotation and
' flipping, and saving to many formats through GDI+, the image plugin or a JBIG2 encoder. Most
' plugin savers follow one order: enable the plugin, check the pixel format, write the image's
' property tags, convert it to a plugin DIB, save, then unload the DIB. Functions that replace an
' image's pixels build a new image and swap it in with UpdateGdPictureImage, and temporary images
' are released with DisposeImage. SaveAsGIF and SaveAsByteArray reuse the quantizer and the other
' savers.
Imports System.IO
Imports System.Runtime.InteropServices
Imports TorsaLio.Gdiplus
Imports TorsaLio.GdImgPlugImports
Imports TorsaLio.JBIG2EncoderImports
Imports System.Drawing.Imaging
Imports TorsaLio.FiltersLibImports

Namespace Globals
Partial Module GdPictureBitmapManager

    ''' <summary>
    ''' Quantizes the image in place. It reads the image's bitmap properties, has the other overload
    ''' build a new indexed bitmap, copies the properties onto the result and swaps it in. On any
    ''' failure the image is left unchanged and the status is returned. An ID that is not a valid
    ''' image yields InvalidParameter without calling the worker.
    ''' </summary>
    Friend Function Quantization(ByVal ImageID As Integer, ByRef lNumColors As Integer, ByVal bForceTransparency As Boolean, ByVal TransparentColor As System.Drawing.Color, ByVal destPixelFormat As Imaging.PixelFormat, ByVal Quality As Integer) As TorreZoStatus
        Dim lNewBitmap As Integer
        Dim biProperties As BitmapProperties
        Dim eSt As TorreZoStatus
        If (IsValidGdPictureImage(ImageID)) Then
            biProperties = ImageMGRGlobals.GetBitmapProperties(ImageID, True)
            eSt = Quantization(ImageID, lNewBitmap, lNumColors, bForceTransparency, TransparentColor, True, destPixelFormat, Quality)
            If (eSt = TorreZoStatus.OK) Then
                ImageMGRGlobals.SetBitmapProperties(lNewBitmap, biProperties)
                UpdateGdPictureImage(ImageID, lNewBitmap)
            End If
        Else
            eSt = TorreZoStatus.InvalidParameter
        End If
        Return eSt
    End Function


    ''' <summary>
    ''' Builds a new indexed bitmap from ImageID and returns its ID in nNewBitmap, leaving the
    ''' source untouched; the caller owns the new bitmap. Only Format8bppIndexed and
    ''' Format4bppIndexed work as destPixelFormat. Any other format still creates the bitmap, then
    ''' fails with InvalidParameter, and the bitmap is disposed again.
    ''' </summary>
    Friend Function Quantization(ByVal ImageID As Integer, ByRef nNewBitmap As Integer, ByVal lNumColors As Integer, ByVal bForceTransparency As Boolean, ByVal TransparentColor As System.Drawing.Color, ByVal KeepImageProperties As Boolean, ByVal destPixelFormat As Imaging.PixelFormat, ByVal Quality As Integer) As TorreZoStatus
        Dim lBitDepth As Integer
        Dim eSt As TorreZoStatus
        Dim lHeight As Integer
        Dim lWidth As Integer
        Dim lTempID As Integer = 0
        Dim biProperties As New BitmapProperties
        eSt = GetBitDepth(ImageID, lBitDepth)
        If eSt = TorreZoStatus.OK Then
            ' Properties are read from the original image before it may be swapped for a 24-bit
            ' copy, so the new bitmap carries the caller's properties and not the temporary's.
            If KeepImageProperties = True Then biProperties = ImageMGRGlobals.GetBitmapProperties(ImageID, True)
            GetWidth(ImageID, lWidth)
            GetHeight(ImageID, lHeight)


            ' The quantize filters are only ever handed 24-bit source rows, so any other depth is
            ' first converted to a temporary 24bpp copy. ImageID, passed by value, points at that
            ' copy only inside this call, and lTempID lets the end of the function dispose it on
            ' every path. If the conversion fails, nothing further runs and its status is
            ' returned.
            If lBitDepth <> 24 Then
                eSt = ConvertPixelFormat(ImageID, Imaging.PixelFormat.Format24bppRgb, True, lTempID, False, False)
                If (eSt = TorreZoStatus.OK) Then ImageID = lTempID
            End If
            If (eSt = TorreZoStatus.OK) Then
                ' The destination has the source's width and height and the requested indexed
                ' format, with no caller-supplied pixel buffer.
                eSt = CreateBitmapFromScan0(lWidth, lHeight, 0, destPixelFormat, IntPtr.Zero, nNewBitmap, False)
                If (eSt = TorreZoStatus.OK) Then
                    If (KeepImageProperties = True) Then ImageMGRGlobals.SetBitmapProperties(nNewBitmap, biProperties)
                    Dim pScan0Dest As IntPtr
                    Dim pScan0Source As IntPtr
                    Dim lStride As Integer
                    Dim lDestStride As Integer
                    ' Source and destination rows differ in length, so each gets its own stride.
                    ' For a width of 10, a 24-bit source row holds 30 bytes of pixels, an 8bpp
                    ' destination row holds 10 and a 4bpp row holds 5.
                    GetImageStride(ImageID, lStride)
                    GetImageStride(nNewBitmap, lDestStride)
                    GetScan0(ImageID, pScan0Source, True)
                    GetScan0(nNewBitmap, pScan0Dest, False)

                    ' The 1024 bytes hold 256 four-byte palette entries. Every entry is zeroed
                    ' first, so slots the filter leaves unwritten read back as 0.
                    Dim pPalette As IntPtr = Marshal.AllocHGlobal(1024)
                    Dim i As Integer
                    For i = 0 To 255
                        Marshal.WriteInt32(pPalette, i * 4, 0)
                    Next

                    ' The last filter argument falls as Quality rises: 30 - CInt(0.3 * Quality)
                    ' gives 30 at quality 0, 15 at 50 and 0 at 100. The filter's integer result is
                    ' cast straight to TorreZoStatus.
                    Select Case destPixelFormat
                        Case Imaging.PixelFormat.Format8bppIndexed
                            eSt = CType(GDPICTUREFILTERS_Quantize8(pScan0Source, lWidth, lHeight, lStride, pScan0Dest, lDestStride, lNumColors, 0, IntPtr.Zero, pPalette, 30 - CInt(0.3 * Quality)), TorreZoStatus)
                        Case Imaging.PixelFormat.Format4bppIndexed
                            eSt = CType(GDPICTUREFILTERS_Quantize4(pScan0Source, lWidth, lHeight, lStride, pScan0Dest, lDestStride, lNumColors, 0, IntPtr.Zero, pPalette, 30 - CInt(0.3 * Quality)), TorreZoStatus)
                        Case Else
                            eSt = TorreZoStatus.InvalidParameter
                    End Select

                    If (eSt = TorreZoStatus.OK) Then
                        ' The palette always has 256 entries copied from the native buffer, even
                        ' for 4bpp output or when fewer colours were asked for; the unused tail
                        ' stays 0.
                        Dim nPalette As New modTypes.ColorPalette
                        nPalette.Initialize()
                        nPalette.Count = 256
                        nPalette.Flags = PaletteFlags.Halftone
                        For i = 0 To 255
                            nPalette.Entries(i) = Marshal.ReadInt32(pPalette, i * 4)
                        Next

                        ' With forced transparency, the first entry among the first lNumColors
                        ' whose blue, green and red differ from TransparentColor by 3 or less in
                        ' total is chosen; alpha is not compared. Example: white (255,255,255)
                        ' matches (253,254,255), since 2 + 1 + 0 = 3, but not (251,255,255), which
                        ' differs by 4.
                        Dim nTPos As Integer = -1
                        Dim bMatch As Integer
                        If bForceTransparency = True Then
                            For i = 0 To lNumColors - 1
                                bMatch = Math.Abs(CInt(TransparentColor.B) - Color.FromArgb(nPalette.Entries(i)).B) + Math.Abs(CInt(TransparentColor.G) - Color.FromArgb(nPalette.Entries(i)).G) + Math.Abs(CInt(TransparentColor.R) - Color.FromArgb(nPalette.Entries(i)).R)
                                If bMatch <= 3 Then
                                    nTPos = i
                                    Exit For
                                End If
                            Next
                        End If
                        ' The opaque palette is set first. Only if a match was found is the
                        ' palette changed and set again through SetImagePalette: HasAlpha is added
                        ' to the flags and the matched entry is overwritten with the exact
                        ' TransparentColor at alpha 0, not the near-matching palette colour.
                        SetImagePaletteInternal(nNewBitmap, nPalette)
                        If nTPos <> -1 Then
                            nPalette.Flags = nPalette.Flags Or PaletteFlags.HasAlpha
                            nPalette.Entries(nTPos) = System.Drawing.Color.FromArgb(0, TransparentColor.R, TransparentColor.G, TransparentColor.B).ToArgb
                            SetImagePalette(nNewBitmap, nPalette)
                        End If
                    End If
                    ' The native palette buffer is freed on both success and failure, after its
                    ' entries have been copied into nPalette.
                    Marshal.FreeHGlobal(pPalette)
                    ' A failed filter or an unsupported format leaves a half-built bitmap, so it
                    ' is disposed and nNewBitmap is reset to 0 before returning.
                    If eSt <> TorreZoStatus.OK Then
                        DisposeImage(nNewBitmap)
                        nNewBitmap = 0
                    End If
                End If
            End If
        End If
        ' lTempID is non-zero only when the 24-bit conversion succeeded, so the temporary copy is
        ' released whatever happened afterwards.
        If lTempID <> 0 Then DisposeImage(lTempID)
        Return eSt
    End Function

    ''' <summary>
    ''' Turns or flips the image and, unless bNoUpdateWrappedImage is set, marks it edited.
    ''' RotateNoneFlipNone returns OK at once without touching the image.
    ''' </summary>
    Friend Function Rotate(ByVal ImageID As Integer, ByVal Rotation As RotateFlipType, Optional ByVal bNoUpdateWrappedImage As Boolean = False) As TorreZoStatus
        Dim eSt As TorreZoStatus = TorreZoStatus.OK
        If Rotation = RotateFlipType.RotateNoneFlipNone Then Return eSt
        ' Rotate180FlipX has the same enum value as RotateNoneFlipY, a vertical flip. Both are
        ' therefore done in place by reversing the row order of the pixel buffer from its Scan0,
        ' height and stride, and no new bitmap is made. A failed lookup stops the chain and its
        ' status is returned.
        If Rotation = RotateFlipType.Rotate180FlipX Then
            Dim pScan0 As IntPtr
            eSt = GetScan0(ImageID, pScan0, False)
            If eSt = TorreZoStatus.OK Then
                Dim lHeight As Integer
                Dim lStride As Integer
                eSt = GetHeight(ImageID, lHeight)
                If eSt = TorreZoStatus.OK Then
                    eSt = GetImageStride(ImageID, lStride)
                    If eSt = TorreZoStatus.OK Then
                        eSt = GDPICTUREFILTERS_FlipY(pScan0, lHeight, lStride)
                        If eSt = TorreZoStatus.OK Then
                            If bNoUpdateWrappedImage = False Then
                                MarkAsEdited(ImageID)
                            End If
                        End If
                    End If
                End If
            End If
            Return eSt
        End If

        Dim PixSource As PixelSource = GetPixelSource(ImageID)
        Dim lDestID As Integer
        Dim ePixelFormat As Imaging.PixelFormat
        GetGdPictureImagePixelFormat(ImageID, ePixelFormat)
        ' For images whose pixels come from a DIB, an HBITMAP or an HICON, a 1bpp image is first
        ' replaced by a clone before any rotation other than a horizontal mirror. If cloning
        ' fails, eSt carries that status and nothing is turned. ePixelFormat was read before this
        ' swap and is reused below.
        If (PixSource = PixelSource.DibSource Or PixSource = PixelSource.GdImgPlugDibBitmap Or PixSource = PixelSource.GdImgPlugLockedDibSource Or PixSource = PixelSource.HBitmapSource Or PixSource = PixelSource.HIconSource) Then
            If Rotation <> RotateFlipType.RotateNoneFlipX Then
                If (ePixelFormat = Imaging.PixelFormat.Format1bppIndexed) Then
                    eSt = CreateClonedGdPictureImageI(ImageID, lDestID, False)
                    If (eSt = TorreZoStatus.OK) Then UpdateGdPictureImage(ImageID, lDestID)
                End If
            End If
        End If
        PixSource = GetPixelSource(ImageID)
        ' The clone made above has already replaced the image, so lDestID is cleared to keep it
        ' from being swapped in or disposed again below.
        lDestID = 0
        If (eSt = TorreZoStatus.OK) Then
            ' A 1bpp image is turned 180 degrees as two GDI+ turns with value 1, which is
            ' Rotate90FlipNone: 90 + 90 = 180. If the first turn fails, the second is skipped.
            If (ePixelFormat = Imaging.PixelFormat.Format1bppIndexed And Rotation = RotateFlipType.Rotate180FlipNone) Then
                eSt = GdipImageRotateFlip(oImgManager.GetGdipImageFromGdPictureImage(ImageID), 1)
                If eSt = TorreZoStatus.OK Then
                    eSt = GdipImageRotateFlip(oImgManager.GetGdipImageFromGdPictureImage(ImageID), 1)
                End If
            Else
                ' A non-indexed image is turned as a clone that then replaces it: libgdiplus frees
                ' the pixels of a bitmap it has drawn a second time when turning it in place. If
                ' cloning fails, the image itself is turned.
                If IsPixelFormatIndexed(ePixelFormat) = False AndAlso CreateClonedGdPictureImageI(ImageID, lDestID, False) <> TorreZoStatus.OK Then lDestID = 0
                eSt = GdipImageRotateFlip(oImgManager.GetGdipImageFromGdPictureImage(If(lDestID = 0, ImageID, lDestID)), Rotation)
            End If
        End If

        ' On success the image is marked edited, unless that is suppressed, and a turned clone
        ' replaces it. On failure the clone is disposed and the original stays as it was.
        If eSt = TorreZoStatus.OK Then
            If bNoUpdateWrappedImage = False Then
                MarkAsEdited(ImageID)
            End If
            If lDestID <> 0 Then UpdateGdPictureImage(ImageID, lDestID)
        ElseIf lDestID <> 0 Then
            DisposeImage(lDestID)
        End If

        Return eSt
    End Function


    ''' <summary>
    ''' Passes a rotation of a GDI+ graphics handle's world transform straight to
    ''' GdipRotateWorldTransform. nRotation is in degrees and nOrder is a GDI+ MatrixOrder value: 0
    ''' prepends, 1 appends.
    ''' </summary>
    Friend Function RotateWorldTransform(ByVal graphics As IntPtr, ByVal nRotation As Single, ByVal nOrder As Integer) As TorreZoStatus
        Return GdipRotateWorldTransform(graphics, nRotation, nOrder)
    End Function

    ''' <summary>
    ''' Writes the image to sFilename through the JBIG2 encoder with fixed option flags and returns
    ''' the encoder's result as is.
    ''' </summary>
    Friend Function SaveAsJBIG2(ByVal ImageID As Integer, ByVal sFilename As String) As TorreZoStatus
        Return JBIG2ENCODER_SaveAsJB2(ImageID, sFilename, False, False, True)
    End Function

    ''' <summary>
    ''' An item with Length 0 is rejected with InvalidParameter before GDI+ is called. Only calls
    ''' flagged bFromUser mark the image edited, so property writes made internally do not register
    ''' as a change.
    ''' </summary>
    Friend Function SetPropertyItem(ByVal ImageID As Integer, ByRef Item As modTypes.PropertyItem, ByVal bFromUser As Boolean) As TorreZoStatus
        Dim eSt As TorreZoStatus = TorreZoStatus.OK
        If Item.Length > 0 Then
            eSt = GdipSetPropertyItem(oImgManager.GetGdipImageFromGdPictureImage(ImageID), Item)
        Else
            eSt = TorreZoStatus.InvalidParameter
        End If
        If eSt = TorreZoStatus.OK And bFromUser = True Then MarkAsEdited(ImageID)
        Return eSt
    End Function

    ''' <summary>
    ''' Encodes the image into bBmpBits and sets nBytesRead to its length. There are three routes:
    ''' an 8-bit grey-palette JPEG goes through SaveAsJPEG and a temporary file, J2K and JP2 go
    ''' through the plugin and a temporary file, and everything else is encoded by GDI+ into a
    ''' memory stream.
    ''' </summary>
    Friend Function SaveAsByteArray(ByVal ImageID As Integer, ByRef nBytesRead As Integer, ByRef bBmpBits() As Byte, ByVal ImageFormat As DocumentFormat, Optional ByVal nEncoderParameter As Integer = 0) As TorreZoStatus
        Dim bUseGdipToSaveToStream As Boolean = True
        Dim eSt As TorreZoStatus
        ' If the JPEG file cannot be written or comes out empty, bUseGdipToSaveToStream stays True
        ' and GDI+ encodes the image instead. The temporary file is deleted only when SaveAsJPEG
        ' has succeeded.
        If ImageFormat = DocumentFormat.DocumentFormatJPEG AndAlso BitDepthFromGdPictureImage(ImageID) = 8 AndAlso HasGrayPalette(ImageID, True) = True Then
            Dim sFileTMP As String = modHelper.GetNewTmpFile(True)
            If SaveAsJPEG(ImageID, sFileTMP, nEncoderParameter, False, False) = TorreZoStatus.OK Then
                Dim lSize As Long
                Dim nFI As FileInfo
                nFI = New FileInfo(sFileTMP)
                Dim fileStream As FileStream = nFI.OpenRead()
                lSize = fileStream.Length
                If lSize > 0 Then
                    ReDim bBmpBits(lSize - 1)
                    fileStream.Read(bBmpBits, 0, lSize)
                    fileStream.Close()
                    nBytesRead = lSize
                    bUseGdipToSaveToStream = False
                    eSt = TorreZoStatus.OK
                End If
                File.Delete(sFileTMP)
            End If
        End If
        ' Both J2K and JP2 are written by SaveAsJ2KGdImgPlug, and this route never falls back to
        ' GDI+: a plugin failure is returned as the status.
        If ImageFormat = DocumentFormat.DocumentFormatJ2K Or ImageFormat = DocumentFormat.DocumentFormatJP2 Then
            bUseGdipToSaveToStream = False
            Dim sFileTMP As String = modHelper.GetNewTmpFile(True)
            eSt = SaveAsJ2KGdImgPlug(ImageID, sFileTMP, nEncoderParameter)
            If eSt = TorreZoStatus.OK Then
                Dim lSize As Long
                Dim nFI As FileInfo
                nFI = New FileInfo(sFileTMP)
                Dim fileStream As FileStream = nFI.OpenRead()
                lSize = fileStream.Length
                If lSize > 0 Then
                    ReDim bBmpBits(lSize - 1)
                    fileStream.Read(bBmpBits, 0, lSize)
                    fileStream.Close()
                    nBytesRead = lSize
                    bUseGdipToSaveToStream = False
                    eSt = TorreZoStatus.OK
                End If
                File.Delete(sFileTMP)
            End If
        End If
        If bUseGdipToSaveToStream = True Then
            Using ms As MemoryStream = New MemoryStream
                eSt = SaveAsStreamGdip(ImageID, ms, ImageFormat, nEncoderParameter, False, False)
                If eSt = TorreZoStatus.OK Then
                    ' The stream is rewound so the read starts at the first encoded byte rather
                    ' than wherever saving left the position. A 5000-byte result gives an array
                    ' indexed 0 to 4999 and an nBytesRead of 5000; an empty stream yields
                    ' GenericError.
                    ms.Seek(0, SeekOrigin.Begin)
                    Dim nStreamSize As Integer
                    nStreamSize = ms.Length
                    If nStreamSize > 0 Then
                        ReDim bBmpBits(nStreamSize - 1)
                        ms.Read(bBmpBits, 0, nStreamSize)
                        nBytesRead = nStreamSize
                    Else
                        eSt = TorreZoStatus.GenericError
                    End If
                End If
            End Using
        End If
        Return eSt
    End Function

    ''' <summary>
    ''' Saves through the plugin's J2K writer. If the plugin cannot be enabled, the result is
    ''' GdimgplugDllRequired; only 8bpp indexed, 24bpp and the three 32bpp formats pass, else
    ''' UnsupportedPixelFormat. Tags are written before the DIB conversion, and the DIB is unloaded
    ''' whether the save succeeded or not. The plugin's Boolean result becomes OK or GenericError,
    ''' and nCompRate is handed over unchanged.
    ''' </summary>
    Friend Function SaveAsJ2KGdImgPlug(ByVal ImageID As Integer, ByVal sFilename As String, ByVal nCompRate As Integer) As TorreZoStatus
        Dim eSt As TorreZoStatus
        Dim lBPP As Integer
        If modgdimgplug.EnableGdImgPlug(True) = True Then
            lBPP = GetGdPictureImagePixelFormat(ImageID)
            If lBPP = PixelFormat.Format8bppIndexed Or lBPP = PixelFormat.Format24bppRgb Or lBPP = PixelFormat.Format32bppArgb Or lBPP = PixelFormat.Format32bppRgb Or lBPP = PixelFormat.Format32bppPArgb Then
                If eSt = TorreZoStatus.OK Then
                    WriteImagePropertiesTags(ImageID)
                    Dim nGdImgPlugDIB As IntPtr
                    eSt = GdPictureImageToGdImgPlugDib(nGdImgPlugDIB, ImageID, False)
                    If eSt = TorreZoStatus.OK Then
                        eSt = If(GDIMGPLUG_Save(GDIMGPLUG_FORMAT.FIF_J2K, nGdImgPlugDIB, sFilename, nCompRate), TorreZoStatus.OK, TorreZoStatus.GenericError)
                        GDIMGPLUG_Unload(nGdImgPlugDIB)
                    End If
                Else
                    eSt = TorreZoStatus.InvalidParameter
                End If
            Else
                eSt = TorreZoStatus.UnsupportedPixelFormat
            End If
        Else
            eSt = TorreZoStatus.GdimgplugDllRequired
        End If
        Return eSt
    End Function


    ''' <summary>
    ''' Every pixel format is accepted. The plugin DIB goes through GDIMGPLUG_ConvertToRGBF, and the
    ''' source DIB is unloaded right away, so only the converted DIB is saved and then unloaded. A
    ''' conversion returning Nothing is reported as OutOfMemory. ComOpt is passed to the plugin as
    ''' its save flags.
    ''' </summary>
    Friend Function SaveAsEXRGdImgPlug(ByVal ImageID As Integer, ByVal sFilename As String, ByVal ComOpt As ExrCompression) As TorreZoStatus
        Dim eSt As TorreZoStatus
        If modgdimgplug.EnableGdImgPlug(True) = True Then
            If eSt = TorreZoStatus.OK Then
                WriteImagePropertiesTags(ImageID)
                Dim nGdImgPlugDIB As IntPtr
                eSt = GdPictureImageToGdImgPlugDib(nGdImgPlugDIB, ImageID, False)
                If eSt = TorreZoStatus.OK Then
                    Dim nRGBFDIB As IntPtr = GDIMGPLUG_ConvertToRGBF(nGdImgPlugDIB)
                    GDIMGPLUG_Unload(nGdImgPlugDIB)
                    If nRGBFDIB <> Nothing Then
                        eSt = If(GDIMGPLUG_Save(GDIMGPLUG_FORMAT.FIF_EXR, nRGBFDIB, sFilename, ComOpt), TorreZoStatus.OK, TorreZoStatus.GenericError)
                        GDIMGPLUG_Unload(nRGBFDIB)
                    Else
                        eSt = TorreZoStatus.OutOfMemory
                    End If
                End If
            Else
                eSt = TorreZoStatus.InvalidParameter
            End If
        Else
            eSt = TorreZoStatus.GdimgplugDllRequired
        End If
        Return eSt
    End Function


    ''' <summary>
    ''' Writes an icon file through the plugin with no pixel-format check and save flags of 0. A
    ''' failed DIB conversion returns the conversion's own status.
    ''' </summary>
    Friend Function SaveAsICOGdImgPlug(ByVal ImageID As Integer, ByVal sFilename As String) As TorreZoStatus
        Dim eSt As TorreZoStatus
        Dim lBPP As Integer
        If modgdimgplug.EnableGdImgPlug(True) = True Then
            lBPP = GetGdPictureImagePixelFormat(ImageID)
            If eSt = TorreZoStatus.OK Then
                WriteImagePropertiesTags(ImageID)
                Dim nGdImgPlugDIB As IntPtr
                eSt = GdPictureImageToGdImgPlugDib(nGdImgPlugDIB, ImageID, False)
                If eSt = TorreZoStatus.OK Then
                    eSt = If(GDIMGPLUG_Save(GDIMGPLUG_FORMAT.FIF_ICO, nGdImgPlugDIB, sFilename, 0), TorreZoStatus.OK, TorreZoStatus.GenericError)
                    GDIMGPLUG_Unload(nGdImgPlugDIB)
                End If
            Else
                eSt = TorreZoStatus.InvalidParameter
            End If
        Else
            eSt = TorreZoStatus.GdimgplugDllRequired
        End If
        Return eSt
    End Function


    ''' <summary>
    ''' Accepts only 1bpp indexed, 8bpp indexed, 24bpp RGB and 32bpp RGB; formats with an alpha
    ''' channel get UnsupportedPixelFormat.
    ''' </summary>
    Friend Function SaveAsPBMGdImgPlug(ByVal ImageID As Integer, ByVal sFilename As String) As TorreZoStatus
        Dim eSt As TorreZoStatus
        Dim eBmpPF As System.Drawing.Imaging.PixelFormat
        If modgdimgplug.EnableGdImgPlug(True) = True Then
            eBmpPF = GetGdPictureImagePixelFormat(ImageID)
            If eBmpPF = PixelFormat.Format1bppIndexed Or eBmpPF = PixelFormat.Format8bppIndexed Or eBmpPF = PixelFormat.Format24bppRgb Or eBmpPF = PixelFormat.Format32bppRgb Then
                If eSt = TorreZoStatus.OK Then
                    WriteImagePropertiesTags(ImageID)
                    Dim nGdImgPlugDIB As IntPtr
                    eSt = GdPictureImageToGdImgPlugDib(nGdImgPlugDIB, ImageID, False)
                    If eSt = TorreZoStatus.OK Then
                        eSt = If(GDIMGPLUG_Save(GDIMGPLUG_FORMAT.FIF_PBM, nGdImgPlugDIB, sFilename, 0), TorreZoStatus.OK, TorreZoStatus.GenericError)
                        GDIMGPLUG_Unload(nGdImgPlugDIB)
                    End If
                Else
                    eSt = TorreZoStatus.InvalidParameter
                End If
            Else
                eSt = TorreZoStatus.UnsupportedPixelFormat
            End If
        Else
            eSt = TorreZoStatus.GdimgplugDllRequired
        End If
        Return eSt
    End Function


    ''' <summary>
    ''' Only 1bpp indexed images can be written; anything else gets UnsupportedPixelFormat before a
    ''' plugin DIB is made.
    ''' </summary>
    Friend Function SaveAsJBIGGdImgPlug(ByVal ImageID As Integer, ByVal sFilename As String) As TorreZoStatus
        Dim eSt As TorreZoStatus
        Dim eBmpPF As System.Drawing.Imaging.PixelFormat
        If modgdimgplug.EnableGdImgPlug(True) = True Then
            eBmpPF = GetGdPictureImagePixelFormat(ImageID)
            If eBmpPF = PixelFormat.Format1bppIndexed Then
                If eSt = TorreZoStatus.OK Then
                    WriteImagePropertiesTags(ImageID)
                    Dim nGdImgPlugDIB As IntPtr
                    eSt = GdPictureImageToGdImgPlugDib(nGdImgPlugDIB, ImageID, False)
                    If eSt = TorreZoStatus.OK Then
                        eSt = If(GDIMGPLUG_Save(GDIMGPLUG_FORMAT.FIF_JBIG, nGdImgPlugDIB, sFilename, 0), TorreZoStatus.OK, TorreZoStatus.GenericError)
                        GDIMGPLUG_Unload(nGdImgPlugDIB)
                    End If
                Else
                    eSt = TorreZoStatus.InvalidParameter
                End If
            Else
                eSt = TorreZoStatus.UnsupportedPixelFormat
            End If
        Else
            eSt = TorreZoStatus.GdimgplugDllRequired
        End If
        Return eSt
    End Function


    ''' <summary>
    ''' Same checks and steps as SaveAsJ2KGdImgPlug, but the plugin is asked for FIF_JP2 instead of
    ''' FIF_J2K.
    ''' </summary>
    Friend Function SaveAsJP2GdImgPlug(ByVal ImageID As Integer, ByVal sFilename As String, ByVal nCompRate As Integer) As TorreZoStatus
        Dim eSt As TorreZoStatus
        Dim lBPP As Integer
        If modgdimgplug.EnableGdImgPlug(True) = True Then
            lBPP = GetGdPictureImagePixelFormat(ImageID)
            If lBPP = PixelFormat.Format8bppIndexed Or lBPP = PixelFormat.Format24bppRgb Or lBPP = PixelFormat.Format32bppArgb Or lBPP = PixelFormat.Format32bppRgb Or lBPP = PixelFormat.Format32bppPArgb Then
                If eSt = TorreZoStatus.OK Then
                    WriteImagePropertiesTags(ImageID)
                    Dim nGdImgPlugDIB As IntPtr
                    eSt = GdPictureImageToGdImgPlugDib(nGdImgPlugDIB, ImageID, False)
                    If eSt = TorreZoStatus.OK Then
                        eSt = If(GDIMGPLUG_Save(GDIMGPLUG_FORMAT.FIF_JP2, nGdImgPlugDIB, sFilename, nCompRate), TorreZoStatus.OK, TorreZoStatus.GenericError)
                        GDIMGPLUG_Unload(nGdImgPlugDIB)
                    End If
                Else
                    eSt = TorreZoStatus.InvalidParameter
                End If
            Else
                eSt = TorreZoStatus.UnsupportedPixelFormat
            End If
        Else
            eSt = TorreZoStatus.GdimgplugDllRequired
        End If
        Return eSt
    End Function


    ''' <summary>
    ''' The depth check includes both ends: a 1-bit or 4-bit image is rejected, while 8, 24 and
    ''' 32-bit images go on to the plugin.
    ''' </summary>
    Friend Function SaveAsTGAGdImgPlug(ByVal ImageID As Integer, ByVal sFilename As String) As TorreZoStatus
        Dim eSt As TorreZoStatus
        Dim eBmpPF As System.Drawing.Imaging.PixelFormat
        If modgdimgplug.EnableGdImgPlug(True) = True Then
            eBmpPF = GetGdPictureImagePixelFormat(ImageID)
            If BitDepthFromPixelFormat(eBmpPF) >= 8 And BitDepthFromPixelFormat(eBmpPF) <= 32 Then
                WriteImagePropertiesTags(ImageID)
                Dim nGdImgPlugDIB As IntPtr
                eSt = GdPictureImageToGdImgPlugDib(nGdImgPlugDIB, ImageID, False)
                If eSt = TorreZoStatus.OK Then
                    eSt = If(GDIMGPLUG_Save(GDIMGPLUG_FORMAT.FIF_TARGA, nGdImgPlugDIB, sFilename, 0), TorreZoStatus.OK, TorreZoStatus.GenericError)
                    GDIMGPLUG_Unload(nGdImgPlugDIB)
                End If
            Else
                eSt = TorreZoStatus.UnsupportedPixelFormat
            End If
        Else
            eSt = TorreZoStatus.GdimgplugDllRequired
        End If
        Return eSt
    End Function

    Friend Function SaveAsTiff(ByVal ImageID As Integer, ByVal FilePath As String, ByVal compression As TiffCompression, ByVal JpegQuality As Integer, ByVal CMYKMode As Boolean) As TorreZoStatus
        Dim eSt As TorreZoStatus
        If IsValidGdPictureImage(ImageID) Then
            ' GDI+ writes the TIFF only for non-CMYK output with a compression it supports.
            ' Everything else goes to the plugin. An invalid image returns GenericError.
            ' libgdiplus writes no tags into a TIFF, so there an image that carries tags goes to
            ' the plugin as well.
            If CMYKMode = False AndAlso HasGdipTiffCompressionSupport(compression) AndAlso Not (TorreZo.Gdiplus.GdiplusScan0Shadow.IsLibgdiplus AndAlso PropertyCount(ImageID) > 0) Then
                eSt = GdiplusGlobals.SaveAsTIFF(ImageID, FilePath, ToGdipTiffCompression(compression))
            Else
                eSt = SaveAsTiffGdImgPlug(ImageID, FilePath, compression, JpegQuality, CMYKMode)
            End If
        Else
            eSt = TorreZoStatus.GenericError
        End If
        Return eSt
    End Function

    ''' <summary>
    ''' Routes exactly as the file overload, but GDI+ or the plugin writes into the caller's stream.
    ''' </summary>
    Friend Function SaveAsTiff(ByVal ImageID As Integer, ByVal Stream As Stream, ByVal compression As TiffCompression, ByVal JpegQuality As Integer, ByVal CMYKMode As Boolean) As TorreZoStatus
        Dim eSt As TorreZoStatus
        If IsValidGdPictureImage(ImageID) Then
            If CMYKMode = False AndAlso HasGdipTiffCompressionSupport(compression) AndAlso Not (TorreZo.Gdiplus.GdiplusScan0Shadow.IsLibgdiplus AndAlso PropertyCount(ImageID) > 0) Then
                eSt = GdiplusGlobals.SaveAsTIFF(ImageID, Stream, ToGdipTiffCompression(compression))
            Else
                eSt = SaveAsTiffGdImgPlug(ImageID, Stream, compression, JpegQuality, CMYKMode)
            End If
        Else
            eSt = TorreZoStatus.GenericError
        End If
        Return eSt
    End Function


    ''' <summary>
    ''' Writes a TIFF file through the plugin. For JPEG and OJPEG compression the quality is clamped
    ''' to 0..100 and set on the plugin before saving, so 150 becomes 100 and -5 becomes 0. Other
    ''' compressions leave that setting alone.
    ''' </summary>
    Friend Function SaveAsTiffGdImgPlug(ByVal ImageID As Integer, ByVal sFilename As String, ByVal compression As TiffCompression, ByVal nQuality As Integer, ByVal cmyk As Boolean) As TorreZoStatus
        Dim eSt As TorreZoStatus
        If modgdimgplug.EnableGdImgPlug(True) = True Then
            If compression = TiffCompression.TiffCompressionJPEG Or compression = TiffCompression.TiffCompressionOJPEG Then
                If nQuality < 0 Then nQuality = 0
                If nQuality > 100 Then nQuality = 100
                GDIMGPLUG_SetTiffJpegCompression(nQuality)
            End If
            Dim eBmpPF As System.Drawing.Imaging.PixelFormat = GetGdPictureImagePixelFormat(ImageID)
            WriteImagePropertiesTags(ImageID)
            Dim nGdImgPlugDIB As IntPtr
            eSt = GdPictureImageToGdImgPlugDib(nGdImgPlugDIB, ImageID, False)
            If eSt = TorreZoStatus.OK Then
                Dim lCMYKFlag As Integer
                ' With cmyk set, the DIB is replaced by a CMYK conversion, the source DIB is
                ' unloaded, and 1 is ORed into the compression flags handed to the plugin. If the
                ' conversion returns Nothing, OutOfMemory is returned, no file is written, and the
                ' original DIB is still unloaded at the end.
                If cmyk = True Then
                    lCMYKFlag = 1
                    Dim nCMYKDIB As IntPtr = GDIMGPLUG_ConvertToCMYK(nGdImgPlugDIB)
                    If nCMYKDIB <> Nothing Then
                        GDIMGPLUG_Unload(nGdImgPlugDIB)
                        nGdImgPlugDIB = nCMYKDIB
                    Else
                        eSt = TorreZoStatus.OutOfMemory
                    End If
                Else
                    lCMYKFlag = 0
                End If
                If eSt = TorreZoStatus.OK Then
                    eSt = If(GDIMGPLUG_Save(GDIMGPLUG_FORMAT.FIF_TIFF, nGdImgPlugDIB, sFilename, ToGdimgplugTiffCompression(compression) Or lCMYKFlag), TorreZoStatus.OK, TorreZoStatus.GenericError)
                End If
                GDIMGPLUG_Unload(nGdImgPlugDIB)
            End If
        Else
            eSt = TorreZoStatus.GdimgplugDllRequired
        End If
        Return eSt
    End Function

    ''' <summary>
    ''' Stream counterpart of the file overload. An invalid image ID returns InvalidParameter before
    ''' the plugin is touched, and the plugin's stream writer returns a status directly rather than
    ''' a Boolean.
    ''' </summary>
    Friend Function SaveAsTiffGdImgPlug(ByVal ImageID As Integer, ByVal Stream As Stream, ByVal compression As TiffCompression, ByVal nQuality As Integer, ByVal cmyk As Boolean) As TorreZoStatus
        Dim eSt As TorreZoStatus
        If Not IsValidGdPictureImage(ImageID) Then Return TorreZoStatus.InvalidParameter
        If modgdimgplug.EnableGdImgPlug(True) = True Then
            If compression = TiffCompression.TiffCompressionJPEG Or compression = TiffCompression.TiffCompressionOJPEG Then
                If nQuality < 0 Then nQuality = 0
                If nQuality > 100 Then nQuality = 100
                GDIMGPLUG_SetTiffJpegCompression(nQuality)
            End If
            Dim eBmpPF As System.Drawing.Imaging.PixelFormat = GetGdPictureImagePixelFormat(ImageID)
            WriteImagePropertiesTags(ImageID)
            Dim nGdImgPlugDIB As IntPtr
            eSt = GdPictureImageToGdImgPlugDib(nGdImgPlugDIB, ImageID, False)
            If eSt = TorreZoStatus.OK Then
                Dim lCMYKFlag As Integer
                If cmyk = True Then
                    lCMYKFlag = 1
                    Dim nCMYKDIB As IntPtr = GDIMGPLUG_ConvertToCMYK(nGdImgPlugDIB)
                    If nCMYKDIB <> Nothing Then
                        GDIMGPLUG_Unload(nGdImgPlugDIB)
                        nGdImgPlugDIB = nCMYKDIB
                    Else
                        eSt = TorreZoStatus.OutOfMemory
                    End If
                Else
                    lCMYKFlag = 0
                End If
                If eSt = TorreZoStatus.OK Then
                    eSt = GDIMGPLUG_SaveToStream(Stream, GDIMGPLUG_FORMAT.FIF_TIFF, nGdImgPlugDIB, ToGdimgplugTiffCompression(compression) Or lCMYKFlag)
                End If
                GDIMGPLUG_Unload(nGdImgPlugDIB)
            End If
        Else
            eSt = TorreZoStatus.GdimgplugDllRequired
        End If
        Return eSt
    End Function


    ''' <summary>
    ''' Only 1-bit images are saved. If the plugin DIB cannot be made, InvalidParameter is returned
    ''' rather than the conversion status.
    ''' </summary>
    Friend Function SaveAsWBMPGdImgPlug(ByVal ImageID As Integer, ByVal sFilename As String) As TorreZoStatus
        Dim eSt As TorreZoStatus
        If modgdimgplug.EnableGdImgPlug(True) = True Then
            Dim eBmpPF As System.Drawing.Imaging.PixelFormat = GetGdPictureImagePixelFormat(ImageID)
            If BitDepthFromPixelFormat(eBmpPF) = 1 Then
                WriteImagePropertiesTags(ImageID)
                Dim nGdImgPlugDIB As IntPtr
                eSt = GdPictureImageToGdImgPlugDib(nGdImgPlugDIB, ImageID, False)
                If eSt = TorreZoStatus.OK Then
                    eSt = If(GDIMGPLUG_Save(GDIMGPLUG_FORMAT.FIF_WBMP, nGdImgPlugDIB, sFilename, 0), TorreZoStatus.OK, TorreZoStatus.GenericError)
                    GDIMGPLUG_Unload(nGdImgPlugDIB)
                Else
                    eSt = TorreZoStatus.InvalidParameter
                End If
            Else
                eSt = TorreZoStatus.UnsupportedPixelFormat
            End If
        Else
            eSt = TorreZoStatus.GdimgplugDllRequired
        End If
        Return eSt
    End Function


    ''' <summary>
    ''' Accepts 8-bit and 24-bit images only. As in the WBMP saver, a failed DIB conversion is
    ''' reported as InvalidParameter.
    ''' </summary>
    Friend Function SaveAsXPMGdImgPlug(ByVal ImageID As Integer, ByVal sFilename As String) As TorreZoStatus
        Dim eSt As TorreZoStatus
        If modgdimgplug.EnableGdImgPlug(True) = True Then
            Dim eBmpPF As System.Drawing.Imaging.PixelFormat = GetGdPictureImagePixelFormat(ImageID)
            If BitDepthFromPixelFormat(eBmpPF) = 8 Or BitDepthFromPixelFormat(eBmpPF) = 24 Then
                WriteImagePropertiesTags(ImageID)
                Dim nGdImgPlugDIB As IntPtr
                eSt = GdPictureImageToGdImgPlugDib(nGdImgPlugDIB, ImageID, False)
                If eSt = TorreZoStatus.OK Then
                    eSt = If(GDIMGPLUG_Save(GDIMGPLUG_FORMAT.FIF_XPM, nGdImgPlugDIB, sFilename, 0), TorreZoStatus.OK, TorreZoStatus.GenericError)
                    GDIMGPLUG_Unload(nGdImgPlugDIB)
                Else
                    eSt = TorreZoStatus.InvalidParameter
                End If
            Else
                eSt = TorreZoStatus.UnsupportedPixelFormat
            End If
        Else
            eSt = TorreZoStatus.GdimgplugDllRequired
        End If
        Return eSt
    End Function

    ''' <summary>
    ''' An image deeper than 8 bits, such as a 24-bit one, is first quantized to a 256-colour 8bpp
    ''' copy with no forced transparency and quality 0, and that copy is saved; the caller's image
    ''' is not changed. If quantizing fails, GDI+ gets the original as it is. The copy is disposed
    ''' after the save.
    ''' </summary>
    Friend Function SaveAsGIF(ByVal ImageID As Integer, ByVal FilePath As String) As TorreZoStatus
        Dim eSt As TorreZoStatus
        Dim nNewColorID As Integer = 0
        Dim lBitDepth As Integer
        eSt = GetBitDepth(ImageID, lBitDepth)
        If eSt = TorreZoStatus.OK Then
            If lBitDepth > 8 Then
                If Quantization(ImageID, nNewColorID, 256, False, Nothing, True, Imaging.PixelFormat.Format8bppIndexed, 0) = TorreZoStatus.OK Then
                    ImageID = nNewColorID
                End If
            End If
            eSt = GdiplusGlobals.SaveAsGIF(ImageID, FilePath)
            If nNewColorID <> 0 Then DisposeImage(nNewColorID)
        End If
        Return eSt
    End Function


    ''' <summary>
    ''' Returns the plugin's status when the plugin wrote the file. When the plugin is disabled, not
    ''' chosen, or fails to convert or save, GDI+ writes the JPEG instead and its status is
    ''' returned. nQuality reaches either writer unchanged.
    ''' </summary>
    Friend Function SaveAsJPEG(ByVal ImageID As Integer, ByVal sFilename As String, ByVal nQuality As Integer, ByVal bModCall As Boolean, ByVal DisableGdImgPlug As Boolean) As TorreZoStatus
        Dim bUseGdipToSave As Boolean = True
        Dim eSt As TorreZoStatus
        If DisableGdImgPlug = False Then
            ' The plugin is used only for 8bpp grey-palette images, and only when it is not
            ' disabled; under libgdiplus, which writes no tags, also for an image that carries tags.
            If (BitDepthFromGdPictureImage(ImageID) = 8 AndAlso modgdimgplug.EnableGdImgPlug(True) = True AndAlso HasGrayPalette(ImageID, True) = True) OrElse
               (TorreZo.Gdiplus.GdiplusScan0Shadow.IsLibgdiplus AndAlso PropertyCount(ImageID) > 0 AndAlso modgdimgplug.EnableGdImgPlug(True) = True) Then
                ' Tags are written into the image before the DIB conversion, in the same order the
                ' other plugin savers use.
                WriteImagePropertiesTags(ImageID)
                Dim nGdImgPlugDIB As IntPtr
                If GdPictureImageToGdImgPlugDib(nGdImgPlugDIB, ImageID, False) = TorreZoStatus.OK Then
                    eSt = If(GDIMGPLUG_Save(GDIMGPLUG_FORMAT.FIF_JPEG, nGdImgPlugDIB, sFilename, nQuality), TorreZoStatus.OK, TorreZoStatus.GenericError)
                    If eSt = TorreZoStatus.OK Then bUseGdipToSave = False
                    GDIMGPLUG_Unload(nGdImgPlugDIB)
                End If
            End If
        End If
        If bUseGdipToSave = True Then eSt = GdiplusGlobals.SaveAsJPEG(ImageID, sFilename, nQuality)
        Return eSt
    End Function

End Module
End Namespace
