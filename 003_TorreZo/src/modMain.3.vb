' Wraps GDI+ flat-API calls for palettes, image attributes, pixels, pixel formats, color spaces
' and resolution, and manages the frames of editable multi-frame GIFs. Images are integer handles:
' GetImageIDX turns a handle into an index into m_arGdPictureBitmap, or -1 if the handle is
' unknown, and GetGdipImageFromTorreZoImage gives the native GDI+ pointer that the flat-API calls
' take. Native status integers are cast straight to GdPictureStatus. Many functions return
' InvalidParameter when the index is -1. The GIF functions read and write the MultiBitmap record:
' frame count, delays, disposals, loop count and selected frame. GifSave flushes an edited
' selected frame back to its stream, reduces each frame to 256 colors where needed, and writes all
' frames through modgdimgplug.
Option Strict Off
Option Explicit On

Imports System.Drawing.Imaging
Imports GdPicture.cBarcode1dWriter
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports GdPicture.cBarcode1dReader
Imports GdPicture.cBarcode2dReader

Partial Module modMain

#Region "Global Vars"


#End Region

#Region "functions"

    ''' <summary>
    ''' Locks the whole image with mode 1 and unlocks it, sets the palette, then locks with mode 3
    ''' and unlocks again. Each step runs only if the one before returned OK, so the status returned
    ''' is the first failure or the final OK. The locked pixel data in bd is never read; the lock
    ''' and unlock pairs only bracket the palette change.
    ''' </summary>
    Public Function SetImagePaletteEx(ByVal ImageID As Integer, ByRef oPalette As ColorPalette) As GdPictureStatus

        Dim bd As BitmapData
        Dim nHeight As Integer
        Dim nWidth As Integer
        Dim oRectangle As RECT
        Dim oPixelFormat As PixelFormat
        Dim oStatus As GdPictureStatus
        ' The pixel format is read first so both locks use the image's own format rather than a
        ' converted one.
        GetImagePixelFormat(ImageID, oPixelFormat)

        GetHeight(ImageID, nHeight)
        GetWidth(ImageID, nWidth)
        oRectangle.LeftRect = 0
        oRectangle.Top = 0
        oRectangle.RightRect = nWidth
        oRectangle.Bottom = nHeight
        oStatus = BitmapLockBits(ImageID, oRectangle, 1, oPixelFormat, bd, True)
        If oStatus = GdPictureStatus.OK Then
            oStatus = BitmapUnlockBits(ImageID, bd)
            If oStatus = GdPictureStatus.OK Then
                oStatus = SetImagePalette(ImageID, oPalette)
                If oStatus = GdPictureStatus.OK Then
                    oStatus = BitmapLockBits(ImageID, oRectangle, 3, oPixelFormat, bd, True)
                    If oStatus = GdPictureStatus.OK Then
                        oStatus = BitmapUnlockBits(ImageID, bd)
                    End If
                End If
            End If
        End If
        SetImagePaletteEx = oStatus

    End Function




    ''' <summary>
    ''' Builds an unmanaged palette block and hands it to GdipSetImagePalette. An unknown handle
    ''' returns InvalidParameter without allocating anything.
    ''' </summary>
    Private Function SetImagePaletteInternal(ByVal nImage As Integer, ByRef oPalette As ColorPalette) As GdPictureStatus
        Dim oStatus As GdPictureStatus
        Dim nImageIdx As Integer
        Dim comObjPaletteEx As IntPtr
        oStatus = GdPictureStatus.OK
        nImageIdx = GetImageIDX(nImage, False)

        If nImageIdx <> -1 Then
            ' Block layout: flags as an Int32 at offset 0, the entry count at offset 4, then one
            ' packed 32-bit ARGB value per entry starting at offset 8.
            comObjPaletteEx = Marshal.AllocHGlobal(Len(oPalette))
            Marshal.WriteInt32(comObjPaletteEx, 0, oPalette.flags)
            Marshal.WriteInt32(comObjPaletteEx, 4, oPalette.Count)

            For I = 0 To oPalette.Count - 1
                Marshal.WriteInt32(comObjPaletteEx, (I * 4) + 8, oPalette.Entries(I))
            Next
            oStatus = CType(GdipSetImagePalette(GetGdipImageFromTorreZoImage(nImage), comObjPaletteEx), GdPictureStatus)
            ' The block is freed right after the native call, whatever status that call returned.
            Marshal.FreeHGlobal(comObjPaletteEx)
        Else
            oStatus = GdPictureStatus.InvalidParameter
        End If
        SetImagePaletteInternal = oStatus
    End Function

    ''' <summary>
    ''' Copies the first oPalette.Count packed ARGB entries into the managed Bitmap's palette and
    ''' always reports OK. oPalette.Count must not exceed the number of entries in the bitmap's own
    ''' palette, or the indexing fails.
    ''' </summary>
    Private Function SetImagePaletteInternal(ByVal Image As Bitmap, ByRef oPalette As ColorPalette) As GdPictureStatus
        SetImagePaletteInternal = GdPictureStatus.OK
        ' Bitmap.Palette returns a copy, so the edited copy has to be assigned back on the closing
        ' line for the change to reach the image.
        Dim oBitmapPalette As System.Drawing.Imaging.ColorPalette = Image.Palette
        For I = 0 To oPalette.Count - 1
            oBitmapPalette.Entries(I) = Color.FromArgb(oPalette.Entries(I))
        Next
        Image.Palette = oBitmapPalette

    End Function

    ''' <summary>
    ''' Converts a palette of separate ARGB components into the packed-integer form, keeping its
    ''' count and flags, then applies it through the handle-based SetImagePaletteInternal.
    ''' </summary>
    Public Function SetImagePaletteARGB(ByVal nImage As Integer, ByRef oPaletteARGB As ColorPaletteARGB) As GdPictureStatus

        Dim oStatus As GdPictureStatus = GdPictureStatus.OK
        Dim oPalette As ColorPalette
        oPalette = New ColorPalette
        oPalette.Initialize()
        oPalette.Count = oPaletteARGB.Count
        oPalette.flags = oPaletteARGB.flags

        For I = 0 To oPaletteARGB.Count - 1
            ' Each entry is packed through Color.FromArgb(...).ToArgb(). For example, alpha 255,
            ' red 255, green 0, blue 0 packs to &HFFFF0000, which is -65536 as an Integer.
            oPalette.Entries(I) = Color.FromArgb(oPaletteARGB.Entries(I).Alpha, oPaletteARGB.Entries(I).Red, oPaletteARGB.Entries(I).Green, oPaletteARGB.Entries(I).Blue).ToArgb()
        Next
        SetImagePaletteARGB = SetImagePaletteInternal(nImage, oPalette)
    End Function


    ''' <summary>
    ''' This and the SetImageAttributes wrappers below pass their arguments unchanged to GDI+ on an
    ''' existing ImageAttributes handle and cast the native status. They do no validation of their
    ''' own.
    ''' </summary>
    Public Function SetImageAttributesRemapTable(ByVal imageattr As IntPtr, ByVal ClrAdjType As Integer, ByVal enableFlag As Integer, ByVal mapSize As Integer, ByRef map As modTypes.ColorMapStructure) As GdPictureStatus
        SetImageAttributesRemapTable = CType(GdipSetImageAttributesRemapTable(imageattr, ClrAdjType, enableFlag, mapSize, map), GdPictureStatus)
    End Function

    Public Function SetImageAttributesColorKeys(ByVal imageattr As IntPtr, ByVal ClrAdjType As Integer, ByVal enableFlag As Integer, ByVal colorLow As Color, ByVal colorHigh As Color) As GdPictureStatus
        ' Both colors are packed with ToArgb before the call; GDI+ treats colorLow and colorHigh
        ' as the bounds of the color-key range.
        SetImageAttributesColorKeys = CType(GdipSetImageAttributesColorKeys(imageattr, ClrAdjType, enableFlag, CType(colorLow.ToArgb, Integer), CType(colorHigh.ToArgb, Integer)), GdPictureStatus)
    End Function

    Public Function SetImageAttributesOutputChannel(ByVal imageattr As IntPtr, ByVal ClrAdjstType As Integer, ByVal enableFlag As Integer, ByVal channelFlags As Integer) As GdPictureStatus
        SetImageAttributesOutputChannel = CType(GdipSetImageAttributesOutputChannel(imageattr, ClrAdjstType, enableFlag, channelFlags), GdPictureStatus)
    End Function

    Public Function SetImageAttributesGamma(ByVal imageattr As IntPtr, ByVal ClrAdjType As Integer, ByVal enableFlag As Integer, ByVal gamma As Single) As GdPictureStatus
        SetImageAttributesGamma = CType(GdipSetImageAttributesGamma(imageattr, ClrAdjType, enableFlag, gamma), GdPictureStatus)
    End Function

    Public Function SetImageAttributesOutputChannelColorProfile(ByVal imageattr As IntPtr, ByVal ClrAdjType As Integer, ByVal enableFlag As Integer, ByVal colorProfileFilename As String) As GdPictureStatus
        SetImageAttributesOutputChannelColorProfile = CType(GdipSetImageAttributesOutputChannelColorProfile(imageattr, ClrAdjType, enableFlag, colorProfileFilename), GdPictureStatus)
    End Function

    ''' <summary>
    ''' The handle is not looked up first; whatever pointer GetGdipImageFromTorreZoImage yields is
    ''' passed on. nBackGround is a packed ARGB value. The returned GDI bitmap handle belongs to the
    ''' caller.
    ''' </summary>
    Public Function CreateHBITMAPFromBitmap(ByVal nImage As Integer, ByRef nhBmpReturn As IntPtr, ByVal nBackGround As Integer) As GdPictureStatus
        CreateHBITMAPFromBitmap = CType(GdipCreateHBITMAPFromBitmap(GetGdipImageFromTorreZoImage(nImage), nhBmpReturn, nBackGround), GdPictureStatus)
    End Function

    ''' <summary>
    ''' Like CreateHBITMAPFromBitmap, but produces an icon handle with no background color argument.
    ''' The icon handle also belongs to the caller.
    ''' </summary>
    Public Function CreateHICONFromBitmap(ByVal nImage As Integer, ByRef nhBmpReturn As IntPtr) As GdPictureStatus
        CreateHICONFromBitmap = CType(GdipCreateHICONFromBitmap(GetGdipImageFromTorreZoImage(nImage), nhBmpReturn), GdPictureStatus)
    End Function

    ''' <summary>
    ''' Thin pass-throughs on a native Graphics handle. The integer mode values go to GDI+
    ''' unchecked.
    ''' </summary>
    Public Function SetCompositingQuality(ByVal nGraphics As IntPtr, ByVal nCompositingQuality As Integer) As GdPictureStatus
        SetCompositingQuality = CType(GdipSetCompositingQuality(nGraphics, nCompositingQuality), GdPictureStatus)
    End Function

    Public Function SetPixelOffsetMode(ByVal nGraphics As IntPtr, ByVal nPixelOffsetmode As Integer) As GdPictureStatus
        SetPixelOffsetMode = CType(GdipSetPixelOffsetMode(nGraphics, nPixelOffsetmode), GdPictureStatus)
    End Function
    ''' <summary>
    ''' Reads one pixel as a packed ARGB integer and converts it to a Color.
    ''' </summary>
    Public Function GetPixelColor(ByVal nImage As Integer, ByVal nXcord As Integer, ByVal nYcord As Integer, ByRef PixelColor As Color) As GdPictureStatus
        Dim oStatus As GdPictureStatus
        Dim ColorValue As Integer = 0
        Dim idxImage As Integer
        idxImage = GetImageIDX(nImage, False)
        If idxImage <> -1 Then
            oStatus = CType(GdipBitmapGetPixel(GetGdipImageFromTorreZoImage(nImage), nXcord, nYcord, ColorValue), GdPictureStatus)
        Else
            oStatus = GdPictureStatus.InvalidParameter
        End If
        ' This runs on every path. If the handle is unknown or the native read fails to fill it,
        ' ColorValue stays 0 and PixelColor is built from that, so callers must check the returned
        ' status.
        PixelColor = Color.FromArgb(ColorValue)
        GetPixelColor = oStatus
    End Function

    ''' <summary>
    ''' Writes one pixel as a packed ARGB value. Coordinates are range-checked only by GDI+, whose
    ''' failure status is passed back.
    ''' </summary>
    Public Function SetPixelColor(ByVal nImage As Integer, ByVal nXcord As Integer, ByVal nYcord As Integer, ByVal nPixelColor As Color) As GdPictureStatus
        Dim idxImage As Integer
        Dim oStatus As GdPictureStatus
        idxImage = GetImageIDX(nImage, False)
        If idxImage <> -1 Then
            oStatus = CType(GdipBitmapSetPixel(GetGdipImageFromTorreZoImage(nImage), nXcord, nYcord, nPixelColor.ToArgb), GdPictureStatus)
            If oStatus = GdPictureStatus.OK Then
                ' Only a successful write marks the image as edited.
                MarkAsEdited(nImage)
            End If
        Else
            oStatus = GdPictureStatus.InvalidParameter
        End If
        SetPixelColor = oStatus

    End Function
    ''' <summary>
    ''' Reads the native pixel format through the flat API.
    ''' </summary>
    Public Function GetImagePixelFormat(ByVal nImage As Integer, ByRef nPixelFormat As System.Drawing.Imaging.PixelFormat) As GdPictureStatus
        Dim oStatus As GdPictureStatus = GdPictureStatus.OK
        ' When there is no native pointer, the status stays OK and nPixelFormat is left as the
        ' caller passed it. That is why PixelFormatString presets Undefined before calling.
        If GetGdipImageFromTorreZoImage(nImage) <> Nothing Then oStatus = CType(GdipGetImagePixelFormat(GetGdipImageFromTorreZoImage(nImage), nPixelFormat), GdPictureStatus)
        GetImagePixelFormat = oStatus
    End Function
    ''' <summary>
    ''' Works out a color space first from the image flag bits, then from bit depth. The returned
    ''' status comes only from the flags query.
    ''' </summary>
    Public Function GetImageColorSpace(ByVal nImage As Integer, ByRef nColorSpace As ImageColorSpace) As GdPictureStatus
        Dim oStatus As GdPictureStatus
        Dim cFlags As Integer
        Dim nBitDepth As Integer
        oStatus = CType(GdipGetImageFlags(GetGdipImageFromTorreZoImage(nImage), cFlags), GdPictureStatus)
        nColorSpace = ImageColorSpace.ImageColorSpaceUnknown
        ' The tests are independent Ifs, so a later set bit overwrites an earlier one. For
        ' example, flags containing 16 and 64 (value 80) end as GRAY, and any flags containing 256
        ' end as YCCK.
        If cFlags And 16 Then
            nColorSpace = ImageColorSpace.ImageColorSpaceRGB
        End If
        If cFlags And 32 Then
            nColorSpace = ImageColorSpace.ImageColorSpaceCMYK
        End If
        If cFlags And 64 Then
            nColorSpace = ImageColorSpace.ImageColorSpaceGRAY
        End If
        If cFlags And 128 Then
            nColorSpace = ImageColorSpace.ImageColorSpaceYCBCR
        End If
        If cFlags And 256 Then
            nColorSpace = ImageColorSpace.ImageColorSpaceYCCK
        End If
        ' The fallback applies only when no flag bit matched. Depths 1, 4, 16, 24, 32, 48 and 64
        ' count as RGB; depth 8 is GRAY only when HasGrayPalette says so. Any other depth leaves
        ' the result Unknown.
        If nColorSpace = ImageColorSpace.ImageColorSpaceUnknown Then
            GetBitDepth(nImage, nBitDepth)
            If (nBitDepth = 1) Or (nBitDepth = 4) Or (nBitDepth = 24) Or (nBitDepth = 32) Or (nBitDepth = 16) Or (nBitDepth = 48) Or (nBitDepth = 64) Then
                nColorSpace = ImageColorSpace.ImageColorSpaceRGB
            ElseIf (nBitDepth = 8) Then
                If HasGrayPalette(nImage) Then
                    nColorSpace = ImageColorSpace.ImageColorSpaceGRAY
                Else
                    nColorSpace = ImageColorSpace.ImageColorSpaceRGB
                End If
            End If
        End If
        GetImageColorSpace = oStatus
    End Function
    ''' <summary>
    ''' Status-free variant. It returns the default PixelFormat value when the lookup fails or there
    ''' is no native pointer, so the result cannot tell a failure from a real format.
    ''' </summary>
    Public Function GetImagePixelFormat2(ByVal nImage As Integer) As System.Drawing.Imaging.PixelFormat
        Dim cPixelFormat As PixelFormat
        GetImagePixelFormat2 = cPixelFormat
        GetImagePixelFormat(nImage, cPixelFormat)
        GetImagePixelFormat2 = cPixelFormat
    End Function
    ''' <summary>
    ''' Maps the pixel format to a fixed display name. sPixelFormat is assigned only on success, so
    ''' on InvalidParameter or a failed read it keeps the caller's value.
    ''' </summary>
    Public Function PixelFormatString(ByVal nImage As Integer, ByRef sPixelFormat As String) As GdPictureStatus
        Dim cPixelFormat As PixelFormat
        Dim oStatus As GdPictureStatus
        Dim nImageIdx As Integer
        nImageIdx = GetImageIDX(nImage, False)
        If nImageIdx <> -1 Then

            cPixelFormat = PixelFormat.Undefined
            oStatus = GetImagePixelFormat(nImage, cPixelFormat)
            If oStatus = GdPictureStatus.OK Then
                Select Case cPixelFormat
                    Case PixelFormat.Format1bppIndexed
                        sPixelFormat = "1bppIndexed"
                    Case PixelFormat.Format4bppIndexed
                        sPixelFormat = "4bppIndexed"
                    Case PixelFormat.Format8bppIndexed
                        sPixelFormat = "8bppIndexed"
                    Case PixelFormat.Format16bppGrayScale
                        sPixelFormat = "16bppGrayScale"
                    Case PixelFormat.Format16bppRgb555
                        sPixelFormat = "16bppRGB555"
                    Case PixelFormat.Format16bppRgb565
                        sPixelFormat = "16bppRGB565"
                    Case PixelFormat.Format16bppArgb1555
                        sPixelFormat = "16bppARGB1555"
                    Case PixelFormat.Format24bppRgb
                        sPixelFormat = "24bppRGB"
                    Case PixelFormat.Format32bppRgb
                        sPixelFormat = "32bppRGB"
                    Case PixelFormat.Format32bppArgb
                        sPixelFormat = "32bppARGB"
                    Case PixelFormat.Format32bppPArgb
                        sPixelFormat = "32bppPARGB"
                    Case PixelFormat.Format48bppRgb
                        sPixelFormat = "48bppRGB"
                    Case PixelFormat.Format64bppArgb
                        sPixelFormat = "64bppARGB"
                    Case PixelFormat.Format64bppPArgb
                        sPixelFormat = "64bppPARGB"
                    ' Formats outside the listed cases, including Undefined itself, map to the
                    ' name "Undefined".
                    Case Else
                        sPixelFormat = "Undefined"
                End Select
            End If
        Else
            oStatus = GdPictureStatus.InvalidParameter
        End If
        PixelFormatString = oStatus
    End Function
    Public Function GetVerticalResolution(ByVal nImage As Integer, ByRef nVerticalresolution As Single) As GdPictureStatus
        Dim oStatus As GdPictureStatus
        ' Reset first so an unknown handle leaves 0 rather than a stale caller value.
        nVerticalresolution = 0
        If GetImageIDX(nImage, False) <> -1 Then
            oStatus = CType(GdipGetImageVerticalResolution(GetGdipImageFromTorreZoImage(nImage), nVerticalresolution), GdPictureStatus)
        Else
            oStatus = GdPictureStatus.InvalidParameter
        End If
        GetVerticalResolution = oStatus
    End Function
    ''' <summary>
    ''' Creates a new editable GIF multi-bitmap handle from an existing image through the shared
    ''' multi-bitmap creator.
    ''' </summary>
    Public Function GifCreateFromImage(ByVal nImage As Integer, ByRef nCreatedImage As Integer) As GdPictureStatus
        Dim oStatus As GdPictureStatus
        oStatus = CreateMultiBitmapFromImage(nImage, nCreatedImage, DocumentFormat.DocumentFormatGIF)
        GifCreateFromImage = oStatus
    End Function
    ''' <summary>
    ''' Counts frames on the managed GDI+ Bitmap itself, not on the MultiBitmap record. nPagesCount
    ''' is 0 unless the count succeeds.
    ''' </summary>
    Private Function GifGetFrameCountGdip(ByVal nImage As Integer, ByRef nPagesCount As Integer) As GdPictureStatus
        Dim oStatus As GdPictureStatus
        nPagesCount = 0
        Dim nImageIdx As Integer = GetImageIDX(nImage, False)
        If nImageIdx <> -1 Then
            Try
                ' Counting along FrameDimension.Time throws for images that lack that dimension.
                ' The Catch turns this into GenericError with a count of 0; on success oStatus
                ' keeps its default value.
                nPagesCount = m_arGdPictureBitmap(nImageIdx).GdiPlusBitmap.GetFrameCount(FrameDimension.Time)
            Catch
                oStatus = GdPictureStatus.GenericError
            End Try
        Else
            oStatus = GdPictureStatus.InvalidParameter
        End If
        GifGetFrameCountGdip = oStatus
    End Function
    ''' <summary>
    ''' Reports the frame count held by the MultiBitmap record. Images that are not multi-bitmap
    ''' GIFs get 0 and UnsupportedImageFormat.
    ''' </summary>
    Public Function GifGetFrameCount(ByVal nImage As Integer, ByRef nPagesCount As Integer) As GdPictureStatus
        Dim nImageIdx As Integer
        Dim oStatus As GdPictureStatus
        nImageIdx = GetImageIDX(nImage, False)
        If nImageIdx <> -1 Then
            If m_arGdPictureBitmap(nImageIdx).IsMultiBitmapGif Then
                nPagesCount = m_arGdPictureBitmap(nImageIdx).MultiBitmap.BitmapCount
                oStatus = GdPictureStatus.OK
            Else
                nPagesCount = 0
                oStatus = GdPictureStatus.UnsupportedImageFormat
            End If
        Else
            oStatus = GdPictureStatus.InvalidParameter
        End If
        GifGetFrameCount = oStatus
    End Function
    ''' <summary>
    ''' True only when the handle resolves, the image is a multi-bitmap GIF and its MultiBitmap is
    ''' not read-only.
    ''' </summary>
    Public Function GifIsEditableMultiBitmapGif(ByVal nImage As Integer) As Boolean
        Dim nImageIdx As Integer
        nImageIdx = GetImageIDX(nImage, False)
        GifIsEditableMultiBitmapGif = False
        If nImageIdx <> -1 Then
            GifIsEditableMultiBitmapGif = (m_arGdPictureBitmap(nImageIdx).IsMultiBitmapGif) And (m_arGdPictureBitmap(nImageIdx).MultiBitmap.IsReadOnly = False)
        End If
    End Function
    ''' <summary>
    ''' This and the following insert, delete and swap functions delegate to the shared multi-bitmap
    ''' routines and pass "GIF" as the format tag.
    ''' </summary>
    Public Function GifInsertFrameFromFile(ByVal nImage As Integer, ByVal nPosition As Integer, ByVal sFilePath As String, Optional ByVal bICM As Boolean = False) As GdPictureStatus
        Dim oStatus As GdPictureStatus
        oStatus = InsertPageFromFileToMultiBitmap(nImage, nPosition, sFilePath, bICM, "GIF")
        GifInsertFrameFromFile = oStatus
    End Function
    Public Function GifInsertFrameFromImage(ByVal nImage As Integer, ByVal nPosition As Integer, ByVal nImageAdd As Integer) As GdPictureStatus
        Dim oStatus As GdPictureStatus
        oStatus = InsertPageFromImageToMultiBitmap(nImage, nPosition, nImageAdd, "GIF")
        GifInsertFrameFromImage = oStatus
    End Function
    Public Function GifIsMultiBitmapGif(ByVal nImage As Integer) As Boolean
        Dim nImageIdx As Integer
        nImageIdx = GetImageIDX(nImage, False)
        GifIsMultiBitmapGif = False
        If nImageIdx <> -1 Then
            GifIsMultiBitmapGif = (m_arGdPictureBitmap(nImageIdx).IsMultiBitmapGif)
        End If
    End Function

    Public Function GifDeleteFrame(ByVal nImage As Integer, ByVal nPosition As Integer) As GdPictureStatus
        Dim oStatus As GdPictureStatus
        oStatus = DeletePageInMultiBitmap(nImage, nPosition, "GIF")
        GifDeleteFrame = oStatus
    End Function
    Public Function GifSwapFrames(ByVal nImage As Integer, ByVal nPage1 As Integer, ByVal nPage2 As Integer) As GdPictureStatus
        Dim oStatus As GdPictureStatus
        oStatus = SwapPagesInMultiBitmap(nImage, nPage1, nPage2, "GIF")
        GifSwapFrames = oStatus
    End Function
    ''' <summary>
    ''' Copies the per-frame delays into a zero-based array sized to the frame count. The status is
    ''' OK even when the image is not a multi-bitmap GIF or has no frames; in that case arFrameDelay
    ''' is left exactly as passed in.
    ''' </summary>
    Public Function GifGetFrameDelay(ByVal nImage As Integer, ByRef arFrameDelay() As Integer) As GdPictureStatus
        Dim oStatus As GdPictureStatus
        Dim i As Integer
        Dim nImageIdx As Integer
        nImageIdx = GetImageIDX(nImage, False)
        If nImageIdx <> -1 Then
            oStatus = GdPictureStatus.OK
            If (m_arGdPictureBitmap(nImageIdx).IsMultiBitmapGif) And (m_arGdPictureBitmap(nImageIdx).MultiBitmap.BitmapCount > 0) Then
                ReDim arFrameDelay(m_arGdPictureBitmap(nImageIdx).MultiBitmap.BitmapCount - 1)
                For i = 0 To m_arGdPictureBitmap(nImageIdx).MultiBitmap.BitmapCount - 1
                    arFrameDelay(i) = m_arGdPictureBitmap(nImageIdx).MultiBitmap.FrameDelay(i)
                Next
            End If

        Else
            oStatus = GdPictureStatus.InvalidParameter
        End If

        GifGetFrameDelay = oStatus

    End Function
    ''' <summary>
    ''' Returns 0 for an unknown handle, a non-multi-bitmap image or an empty MultiBitmap, so 0 is
    ''' ambiguous with a real loop count of 0.
    ''' </summary>
    Public Function GifGetLoopCount(ByVal nImage As Integer) As Integer
        Dim nImageIdx As Integer
        nImageIdx = GetImageIDX(nImage, False)
        GifGetLoopCount = 0
        If nImageIdx <> -1 Then
            If (m_arGdPictureBitmap(nImageIdx).IsMultiBitmapGif) And (m_arGdPictureBitmap(nImageIdx).MultiBitmap.BitmapCount > 0) Then
                GifGetLoopCount = m_arGdPictureBitmap(nImageIdx).MultiBitmap.LoopCount
            End If
        End If
    End Function
    Public Function GifSetLoopCount(ByVal nImage As Integer, ByVal nLoopCount As Integer) As GdPictureStatus
        Dim nImageIdx As Integer
        Dim oStatus As GdPictureStatus
        nImageIdx = GetImageIDX(nImage, False)
        If nImageIdx <> -1 Then
            ' The accepted range is 0 to 65535 inclusive. The multi-bitmap flag is not checked
            ' here.
            If (nLoopCount >= 0) And (nLoopCount <= 65535) Then
                oStatus = GdPictureStatus.OK
                m_arGdPictureBitmap(nImageIdx).MultiBitmap.LoopCount = nLoopCount
            Else
                oStatus = GdPictureStatus.InvalidParameter
            End If
        Else
            oStatus = GdPictureStatus.InvalidParameter
        End If
        GifSetLoopCount = oStatus
    End Function
    ''' <summary>
    ''' Sets the delay of one frame using a one-based page number. The frame time must be positive.
    ''' </summary>
    Public Function GifSetFrameTime(ByVal nImage As Integer, ByVal nPage As Integer, ByVal nFrameTime As Integer) As GdPictureStatus
        Dim oStatus As GdPictureStatus
        Dim nImageIdx As Integer
        nImageIdx = GetImageIDX(nImage, False)
        If nImageIdx <> -1 Then
            ' For example, nPage = 1 with 3 frames writes FrameDelay(0). nPage = 4 with 3 frames,
            ' or nPage = 0, gives InvalidParameter.
            If (nPage > 0) And (m_arGdPictureBitmap(nImageIdx).MultiBitmap.BitmapCount >= nPage) And (nFrameTime > 0) Then
                oStatus = GdPictureStatus.OK
                m_arGdPictureBitmap(nImageIdx).MultiBitmap.FrameDelay(nPage - 1) = nFrameTime
            Else
                oStatus = GdPictureStatus.InvalidParameter
            End If
        Else
            oStatus = GdPictureStatus.InvalidParameter
        End If
        GifSetFrameTime = oStatus
    End Function
    ''' <summary>
    ''' Sets the disposal value of one frame using a one-based page number, as in GifSetFrameTime.
    ''' </summary>
    Public Function GifSetFrameDisposal(ByVal nImage As Integer, ByVal nPage As Integer, ByVal nFrameDisposal As Integer) As GdPictureStatus
        Dim nImageIdx As Integer
        Dim oStatus As GdPictureStatus
        ' Only disposal values 1 to 3 are accepted. This check runs before the handle lookup, so
        ' an out-of-range value returns InvalidParameter without touching the image.
        If (nFrameDisposal > 0) And (nFrameDisposal <= 3) Then
            nImageIdx = GetImageIDX(nImage, False)
            If nImageIdx <> -1 Then
                If (nPage > 0) And (m_arGdPictureBitmap(nImageIdx).MultiBitmap.BitmapCount >= nPage) Then
                    oStatus = GdPictureStatus.OK
                    m_arGdPictureBitmap(nImageIdx).MultiBitmap.FrameDisposal(nPage - 1) = nFrameDisposal
                Else
                    oStatus = GdPictureStatus.InvalidParameter
                End If
            Else
                oStatus = GdPictureStatus.InvalidParameter
            End If
        Else
            oStatus = GdPictureStatus.InvalidParameter
        End If
        GifSetFrameDisposal = oStatus
    End Function


    Private Function GetBitmap(ByVal nGdiplusImage As IntPtr) As Bitmap
        ' Wraps the GDI+ image through a non-public member of Bitmap: the static FromGDIplus of
        ' the .NET Framework, or else Mono's internal Bitmap(IntPtr) constructor.
        If GetType(Bitmap).GetMethod("FromGDIplus", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Static) IsNot Nothing Then
            GetBitmap = CType(GetType(Bitmap).InvokeMember("FromGDIplus", System.Reflection.BindingFlags.InvokeMethod Or System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Static, Nothing, Nothing, New Object() {nGdiplusImage}), Bitmap)
        Else
            GetBitmap = CType(Activator.CreateInstance(GetType(Bitmap), System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance, Nothing, New Object() {nGdiplusImage}, Nothing), Bitmap)
        End If
    End Function

    ''' <summary>
    ''' Reads frame delays from the image's property tags. It returns the frame count when the tag
    ''' &amp;H5100 is found with at least one value, and 0 otherwise. Images with one frame or fewer
    ''' are skipped entirely.
    ''' </summary>
    Private Function GifGetFrameDelayGdip(ByVal nImage As Integer, ByRef arFrameDelay() As Integer) As Integer
        Dim i As Integer
        Dim nCount As Integer
        Dim nTempTagId As Integer
        Dim nFrameCount As Integer
        GifGetFrameDelayGdip = 0
        Dim oStatus As GdPictureStatus
        If GetImageIDX(nImage, False) <> -1 Then
            oStatus = GifGetFrameCountGdip(nImage, nFrameCount)
            If nFrameCount > 1 Then
                Dim nTagCount As Integer
                TagsCount(nImage, nTagCount)
                If (nTagCount > 0) Then
                    For i = 1 To nTagCount
                        Dim cPropertyItem As cGDIPPropertyItem
                        cPropertyItem = PropertyItem(nImage, i, nTagCount)
                        ' The tags are scanned with one-based indexes, and the scan stops at the
                        ' first tag with this ID, whether or not it holds values.
                        If cPropertyItem.ID = &H5100I Then
                            If cPropertyItem.ValueCount <= 0 Then Exit For
                            GifGetFrameDelayGdip = nFrameCount
                            ReDim arFrameDelay(nFrameCount - 1)
                            ' Tag values are one-based and the array is zero-based. Values beyond
                            ' the frame count are dropped, and missing ones stay 0. For example, 3
                            ' frames with 5 values fill slots 0 to 2 from values 1 to 3.
                            For nCount = 1 To cPropertyItem.ValueCount()
                                If nCount <= nFrameCount Then arFrameDelay(nCount - 1) = cPropertyItem.Value(nCount)
                            Next
                            Exit For
                        End If
                    Next
                End If
            End If
        Else
            oStatus = GdPictureStatus.InvalidParameter
        End If
    End Function
    ''' <summary>
    ''' Reads the loop count from tag &amp;H5101, but only for images with more than one frame and
    ''' only when that tag holds exactly one value. Otherwise it returns 0.
    ''' </summary>
    Private Function GifGetLoopCountGdip(ByVal nImage As Integer) As Integer
        Dim nCount As Integer
        Dim nFrameCount As Integer
        GifGetLoopCountGdip = 0
        Dim oStatus As GdPictureStatus
        If GetImageIDX(nImage, False) <> -1 Then
            oStatus = GifGetFrameCountGdip(nImage, nFrameCount)
            If nFrameCount > 1 Then
                Dim nTagCount As Integer
                TagsCount(nImage, nTagCount)
                If (nTagCount > 0) Then
                    For nCount = 1 To nTagCount
                        Dim cPropertyItem As cGDIPPropertyItem
                        cPropertyItem = PropertyItem(nImage, nCount, nTagCount)
                        If cPropertyItem.ID = &H5101I Then
                            If cPropertyItem.ValueCount <> 1 Then Exit For
                            ' Val parses leading digits of the tag's string form, so text that
                            ' does not start with a number becomes 0.
                            GifGetLoopCountGdip = CInt(Val(TagGetValueString(nImage, nCount)))
                            Exit For
                        End If
                    Next
                End If
            End If
        Else
            oStatus = GdPictureStatus.InvalidParameter
        End If
    End Function
    'get the selected frame of a gif
    Public Function GifGetSelectedFrame(ByVal nImage As Integer) As Integer
        ' Returns -1 for an unknown handle or a non-multi-bitmap image; otherwise it returns the
        ' MultiBitmap's selected index, which can itself be -1 when no frame is selected.
        GifGetSelectedFrame = -1
        Dim nImage_Idx As Integer = GetImageIDX(nImage, False)
        If nImage_Idx <> -1 Then
            If m_arGdPictureBitmap(nImage_Idx).IsMultiBitmapGif = True Then
                GifGetSelectedFrame = m_arGdPictureBitmap(nImage_Idx).MultiBitmap.IdxSelectedBitmap
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns the string form of the first tag with ID &amp;H9286. It returns an empty string for
    ''' single-frame images, unknown handles or when the tag is absent.
    ''' </summary>
    Private Function GifGetUserCommentGdip(ByVal nImage As Integer) As String
        Dim nCount As Integer
        Dim nFrameCount As Integer
        Dim oStatus As GdPictureStatus
        Dim nTagCount As Integer
        Dim cPropertyItem As cGDIPPropertyItem
        GifGetUserCommentGdip = ""
        If GetImageIDX(nImage, False) <> -1 Then
            oStatus = GifGetFrameCountGdip(nImage, nFrameCount)
            If nFrameCount > 1 Then
                TagsCount(nImage, nTagCount)
                If (nTagCount > 0) Then
                    For nCount = 1 To nTagCount
                        cPropertyItem = PropertyItem(nImage, nCount, nTagCount)
                        If cPropertyItem.ID = &H9286I Then
                            GifGetUserCommentGdip = TagGetValueString(nImage, nCount)
                            Exit For
                        End If
                    Next
                End If
            End If
        Else
            oStatus = GdPictureStatus.InvalidParameter
        End If
    End Function
    ''' <summary>
    ''' Selection goes through the shared multi-bitmap routine with the "GIF" tag;
    ''' GifUpdateSelectedBitmap relies on this to reselect a frame.
    ''' </summary>
    Public Function GifSelectFrame(ByVal nImage As Integer, ByVal nFrame As Integer) As GdPictureStatus
        Dim oStatus As GdPictureStatus
        oStatus = SelectBitmapInMultiBitmap(nImage, nFrame, "GIF")
        GifSelectFrame = oStatus
    End Function
    ''' <summary>
    ''' Selects a frame directly on the managed GDI+ Bitmap. An exception from SelectActiveFrame,
    ''' such as an out-of-range frame, becomes GenericError.
    ''' </summary>
    Private Function GifSelectFrameGdip(ByVal nImage As Integer, ByVal nFrame As Integer) As GdPictureStatus
        Dim nImageIdx As Integer
        Dim oStatus As GdPictureStatus
        oStatus = GdPictureStatus.OK
        nImageIdx = GetImageIDX(nImage, False)
        If nImageIdx <> -1 Then
            Try
                m_arGdPictureBitmap(nImageIdx).GdiPlusBitmap.SelectActiveFrame(System.Drawing.Imaging.FrameDimension.Time, nFrame)
            Catch
                oStatus = GdPictureStatus.GenericError
            End Try
        Else
            oStatus = GdPictureStatus.InvalidParameter
        End If
        GifSelectFrameGdip = oStatus
    End Function
    ''' <summary>
    ''' Writes the currently selected frame's image back into its stored stream, then drops the
    ''' in-memory image and selects the frame again. It does nothing unless a frame is selected, the
    ''' MultiBitmap has frames and the selected slot holds an image handle.
    ''' </summary>
    Private Sub GifUpdateSelectedBitmap(ByVal nImage As Integer)
        Dim oStatus As GdPictureStatus
        Dim nImageTMP As Integer
        Dim nImageIdx As Integer
        Dim sFilePath As String
        nImageIdx = GetImageIDX(nImage, False)
        If nImageIdx <> -1 Then
            If (m_arGdPictureBitmap(nImageIdx).MultiBitmap.IdxSelectedBitmap >= 0) AndAlso (m_arGdPictureBitmap(nImageIdx).MultiBitmap.BitmapCount > 0) Then
                If (m_arGdPictureBitmap(nImageIdx).MultiBitmap.BitmapHandle(m_arGdPictureBitmap(nImageIdx).MultiBitmap.IdxSelectedBitmap) <> Nothing) Then
                    sFilePath = modHelper.GetNewTmpFile
                    ' The old stream for this slot is disposed before SaveAsStream fills the slot
                    ' with a fresh PNG encoding of the frame.
                    SafeStreamDispose(m_arGdPictureBitmap(nImageIdx).MultiBitmap.BitmapStreams(m_arGdPictureBitmap(nImageIdx).MultiBitmap.IdxSelectedBitmap))
                    oStatus = SaveAsStream(m_arGdPictureBitmap(nImageIdx).MultiBitmap.BitmapHandle(m_arGdPictureBitmap(nImageIdx).MultiBitmap.IdxSelectedBitmap), m_arGdPictureBitmap(nImageIdx).MultiBitmap.BitmapStreams(m_arGdPictureBitmap(nImageIdx).MultiBitmap.IdxSelectedBitmap), DocumentFormat.DocumentFormatPNG, 0, True, True)
                    If oStatus = Global.TorreZo.GdPictureStatus.OK Then
                        nImageTMP = m_arGdPictureBitmap(nImageIdx).MultiBitmap.IdxSelectedBitmap
                        DisposeImage(m_arGdPictureBitmap(nImageIdx).MultiBitmap.BitmapHandle(m_arGdPictureBitmap(nImageIdx).MultiBitmap.IdxSelectedBitmap))
                        m_arGdPictureBitmap(nImageIdx).MultiBitmap.BitmapHandle(m_arGdPictureBitmap(nImageIdx).MultiBitmap.IdxSelectedBitmap) = Nothing
                        ' The index is kept in nImageTMP because the selection is cleared to -1
                        ' and its handle set to Nothing before GifSelectFrame is called with it.
                        m_arGdPictureBitmap(nImageIdx).MultiBitmap.IdxSelectedBitmap = -1
                        GifSelectFrame(nImage, nImageTMP)
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Writes every stored frame to sFilePath as a GIF through modgdimgplug. This needs an editable
    ''' (not read-only) multi-bitmap GIF and the plug-in enabled; otherwise it returns
    ''' UnsupportedImageFormat or GdimgplugDllRequired without writing anything.
    ''' </summary>
    Public Function GifSave(ByVal nImage As Integer, ByVal sFilePath As String) As GdPictureStatus
        Dim arFrameDelay(0) As Integer
        Dim bHasAlpha As Boolean
        Dim oColorPalette As ColorPalette
        Dim nImage_Idx As Integer
        Dim nImageX As Integer
        Dim cPixelFormat As PixelFormat
        Dim nPage As Integer
        Dim OutputImage As System.IntPtr
        Dim nQuantizedImage As Integer
        Dim oOutputImage As IntPtr
        Dim oStatus As GdPictureStatus
        Dim nAlpha As Double
        Dim ocFilter As cFilters
        ocFilter = New cFilters
        oColorPalette = New ColorPalette
        oColorPalette.Initialize()
        nImage_Idx = GetImageIDX(nImage, False)
        If nImage_Idx <> -1 Then
            With m_arGdPictureBitmap(nImage_Idx)
                If (.IsMultiBitmapGif) And (.MultiBitmap.IsReadOnly = False) Then
                    If modgdimgplug.EnableGdImgPlug Then
                        oStatus = GdPictureStatus.OK
                        ' Frames are written from BitmapStreams, so an edited selected frame is
                        ' first flushed into its stream; otherwise the unsaved edits would be
                        ' missing from the file.
                        Dim nSelectedBitmapIndex As Integer = GetImageIDX(.MultiBitmap.BitmapHandle(.MultiBitmap.IdxSelectedBitmap), False)
                        If (nSelectedBitmapIndex <> -1) Then
                            If m_arGdPictureBitmap(nSelectedBitmapIndex).HasEdited Then
                                GifUpdateSelectedBitmap(nImage)
                            End If
                        End If
                        ' Delays are fetched after the flush and indexed by nPage below. This
                        ' assumes FrameDelay holds one entry per frame.
                        GifGetFrameDelay(nImage, arFrameDelay)
                        ' A Nothing handle from the plug-in means the output could not be opened,
                        ' which is reported as CanNotCreateFile.
                        OutputImage = modgdimgplug.GDIMGPLUG_OpenMultiBitmap(CInt(DocumentFormat.DocumentFormatGIF), sFilePath, 1, 0, 0, 0)
                        If OutputImage <> Nothing Then
                            For nPage = 0 To m_arGdPictureBitmap(nImage_Idx).MultiBitmap.BitmapCount - 1
                                ' Frames with no stream are skipped. After the first failure the
                                ' remaining pages are skipped too, because every page requires
                                ' oStatus to still be OK.
                                If (m_arGdPictureBitmap(nImage_Idx).MultiBitmap.BitmapStreams(nPage) Is Nothing = False) And (oStatus = GdPictureStatus.OK) Then
                                    oStatus = LoadFromStream(nImageX, m_arGdPictureBitmap(nImage_Idx).MultiBitmap.BitmapStreams(nPage), False, True, True)
                                    If oStatus = GdPictureStatus.OK Then
                                        GetImagePixelFormat(nImageX, cPixelFormat)
                                        ' Frames that are not 8-bit are reduced to a 256-color
                                        ' palette before writing. 8-bit frames are written as
                                        ' loaded.
                                        If (GetIntPixelFormat2(cPixelFormat) <> 8) Then
                                            bHasAlpha = False
                                            If (IsPixelFormatHasAlpha(cPixelFormat)) Then
                                                nAlpha = 0
                                                Dim oRectangle As RECT
                                                oRectangle.LeftRect = 0
                                                oRectangle.Top = 0
                                                GetHeight(nImageX, oRectangle.Bottom)
                                                GetWidth(nImageX, oRectangle.RightRect)
                                                ocFilter.CheckLicense = False
                                                ' The GrayScale filter runs with the license check
                                                ' off and fills nAlpha; only alpha-capable formats
                                                ' reach this call.
                                                ocFilter.ApplyFilter(cFilters.GdPictureFilter.GrayScale, nImageX, 0, oRectangle, Nothing, 0, 0, 0, 0, 0, 0, nAlpha)
                                                ' bHasAlpha is cleared for each frame, so only a
                                                ' frame that reports alpha is quantized with it
                                                ' set.
                                                If nAlpha > 0 Then bHasAlpha = True
                                            End If
                                            ' On success the source frame is disposed and nImageX
                                            ' takes the quantized handle, so the single
                                            ' DisposeImage after writing releases whichever image
                                            ' is current. A failed quantization stops the rest of
                                            ' the save.
                                            oStatus = Quantization(nImageX, nQuantizedImage, 256, oColorPalette, bHasAlpha, System.Drawing.Color.Blue, False)
                                            If oStatus = GdPictureStatus.OK Then
                                                DisposeImage(nImageX)
                                                nImageX = nQuantizedImage
                                            End If
                                        End If
                                        If oStatus = GdPictureStatus.OK Then
                                            oOutputImage = Nothing
                                            oStatus = GdPictureImageToGdImgPlugDib(oOutputImage, nImageX)
                                            If oStatus = GdPictureStatus.OK Then
                                                ' The stored delay is multiplied by ten before
                                                ' writing; for example, a stored 25 is written as
                                                ' 250.
                                                modgdimgplug.GDIMGPLUG_WriteFrameDelay(oOutputImage, (arFrameDelay(nPage) * 10))
                                                If m_arGdPictureBitmap(nImage_Idx).MultiBitmap.FrameDisposal(nPage) <> -1 Then
                                                    modgdimgplug.GDIMGPLUG_WriteFrameDisposal(oOutputImage, CByte(m_arGdPictureBitmap(nImage_Idx).MultiBitmap.FrameDisposal(nPage)))
                                                End If
                                                ' The loop count is written only with the first
                                                ' page, so it is not repeated on later frames.
                                                If (nPage = 0) Then
                                                    modgdimgplug.GDIMGPLUG_WriteLoopCount(oOutputImage, m_arGdPictureBitmap(nImage_Idx).MultiBitmap.LoopCount)
                                                End If
                                                ' Once the page is appended, the per-frame DIB is
                                                ' unloaded, so the next page starts with a fresh
                                                ' oOutputImage.
                                                modgdimgplug.GDIMGPLUG_AppendPage(OutputImage, oOutputImage)
                                                modgdimgplug.GDIMGPLUG_Unload(oOutputImage)
                                            End If
                                        End If
                                        DisposeImage(nImageX)
                                    End If
                                End If
                            Next
                            ' A successful save needs the plug-in's close to return exactly 1 and
                            ' the file to exist afterwards; a missing file is reported as
                            ' CanNotCreateFile.
                            If oStatus = GdPictureStatus.OK Then
                                oStatus = IIf(modgdimgplug.GDIMGPLUG_CloseMultiBitmap(OutputImage, 0) = 1, GdPictureStatus.OK, GdPictureStatus.GenericError)
                                If oStatus = GdPictureStatus.OK Then
                                    If IO.File.Exists(sFilePath) = False Then
                                        oStatus = GdPictureStatus.CanNotCreateFile
                                    End If
                                End If
                            Else
                                ' On failure the output is still closed so the plug-in releases
                                ' it, but that close result is ignored and the earlier error
                                ' status is kept.
                                modgdimgplug.GDIMGPLUG_CloseMultiBitmap(OutputImage, 0)
                            End If
                        Else
                            oStatus = GdPictureStatus.CanNotCreateFile
                        End If
                    Else
                        oStatus = GdPictureStatus.GdimgplugDllRequired
                    End If
                Else
                    oStatus = GdPictureStatus.UnsupportedImageFormat
                End If
            End With
        Else
            oStatus = GdPictureStatus.InvalidParameter
        End If
        GifSave = oStatus
    End Function

#End Region


End Module
