' Converts between GDI+ pixel formats, bit depths and display strings; reads and writes image
' palettes in packed-ARGB and per-channel form; forwards image-attribute and graphics settings to
' the GDI+ flat API; and handles GIF frames. Images are passed by integer ID and resolved through
' oImgManager to a descriptor, a managed Bitmap or a native GDI+ handle, depending on the
' operation. Writes that succeed call MarkAsEdited. Public GIF functions work on the descriptor's
' MultiBitmap (frame count, delays, loop count, disposal, selected frame). Private Gdip helpers
' read the same data from GDI+ property tags by switching the managed bitmap's active frame, and a
' Gdimgplug helper reads delays from per-page animation metadata.
Imports System.Runtime.InteropServices

Imports TorsaLio.Gdiplus.GdiPlusImports
Imports TorsaLio.GdImgPlugImports
Imports TorsaLio.GdImgPlugImports.modgdimgplug
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices.Marshal
Imports System.Drawing
Imports System.Drawing.Text
Imports TorsaLio.GdPictureTypes
Imports TorsaLio.Globals.GdPictureAPIBinder

Namespace Globals
Partial Friend Module GdPictureBitmapManager

    ''' <summary>
    ''' Maps a pixel format to bits per pixel. Undefined skips the Select, so the return variable is
    ''' never assigned and the result is 0. For example, Format24bppRgb gives 24, Format16bppRgb565
    ''' gives 16 and Undefined gives 0.
    ''' </summary>
    Friend Function GetPixelFormatBitDepth(nPixelFormat As System.Drawing.Imaging.PixelFormat) As Integer
        If Not nPixelFormat = System.Drawing.Imaging.PixelFormat.Undefined Then

            Select Case nPixelFormat
                Case System.Drawing.Imaging.PixelFormat.Format1bppIndexed
                    GetPixelFormatBitDepth = 1
                Case System.Drawing.Imaging.PixelFormat.Format4bppIndexed
                    GetPixelFormatBitDepth = 4
                Case System.Drawing.Imaging.PixelFormat.Format8bppIndexed
                    GetPixelFormatBitDepth = 8
                Case System.Drawing.Imaging.PixelFormat.Format16bppGrayScale
                    GetPixelFormatBitDepth = 16
                Case System.Drawing.Imaging.PixelFormat.Format16bppRgb555
                    GetPixelFormatBitDepth = 16
                Case System.Drawing.Imaging.PixelFormat.Format16bppRgb565
                    GetPixelFormatBitDepth = 16
                Case System.Drawing.Imaging.PixelFormat.Format16bppArgb1555
                    GetPixelFormatBitDepth = 16
                Case System.Drawing.Imaging.PixelFormat.Format24bppRgb
                    GetPixelFormatBitDepth = 24
                Case System.Drawing.Imaging.PixelFormat.Format32bppRgb
                    GetPixelFormatBitDepth = 32
                Case System.Drawing.Imaging.PixelFormat.Format32bppArgb
                    GetPixelFormatBitDepth = 32
                Case System.Drawing.Imaging.PixelFormat.Format32bppPArgb
                    GetPixelFormatBitDepth = 32
                Case System.Drawing.Imaging.PixelFormat.Format48bppRgb
                    GetPixelFormatBitDepth = 48
                Case System.Drawing.Imaging.PixelFormat.Format64bppArgb
                    GetPixelFormatBitDepth = 64
                Case System.Drawing.Imaging.PixelFormat.Format64bppPArgb
                    GetPixelFormatBitDepth = 64
                ' Any format not listed above is reported as 32 rather than 0, so callers cannot
                ' use this value to spot an unrecognised format.
                Case Else
                    GetPixelFormatBitDepth = 32
            End Select
        End If
    End Function
    ''' <summary>
    ''' Tests only the Indexed flag bit of the enum value. Format8bppIndexed has it set and
    ''' Format24bppRgb does not.
    ''' </summary>
    Friend Function IsPixelFormatIndexed(nPixelFormat As System.Drawing.Imaging.PixelFormat) As Boolean
        Return (nPixelFormat And System.Drawing.Imaging.PixelFormat.Indexed) <> 0
    End Function
    ''' <summary>
    ''' Tests only the Alpha flag bit. Format32bppArgb and Format32bppPArgb have it set, while
    ''' Format32bppRgb does not.
    ''' </summary>
    Friend Function IsPixelFormatHasAlpha(nPixelFormat As System.Drawing.Imaging.PixelFormat) As Boolean
        Return (nPixelFormat And System.Drawing.Imaging.PixelFormat.Alpha) <> 0
    End Function
    ''' <summary>
    ''' Reads the palette in packed form through GetImagePalette, then splits each packed Integer
    ''' into byte channels. Any non-OK status leaves oPaletteARGB untouched. For example, the entry
    ''' &amp;HFF102030 becomes Alpha 255, Red 16, Green 32 and Blue 48.
    ''' </summary>
    Friend Function GetImagePaletteARGB(ImageID As Integer, ByRef oPaletteARGB As ColorPaletteARGB) As GdPictureStatus
        Dim oPalette As New ColorPalette
        Dim oColor As Color = New Color
        GetImagePaletteARGB = GetImagePalette(ImageID, oPalette)

        If GetImagePaletteARGB = GdPictureStatus.OK Then
            oPaletteARGB.Initialize()
            oPaletteARGB.flags = oPalette.flags
            oPaletteARGB.Count = oPalette.Count

            Dim i As Integer
            For i = 0 To oPalette.Count - 1
                oColor = Color.FromArgb(oPalette.Entries(i))
                oPaletteARGB.Entries(i).Alpha = oColor.A
                oPaletteARGB.Entries(i).Red = oColor.R
                oPaletteARGB.Entries(i).Green = oColor.G
                oPaletteARGB.Entries(i).Blue = oColor.B
            Next

        End If
    End Function

    ''' <summary>
    ''' Copies the managed bitmap's palette into the packed structure as ToArgb integers. It returns
    ''' InvalidParameter if the ID resolves to no bitmap and NotIndexedPixelFormat if the palette is
    ''' empty. In the empty case the output is still initialised. Exceptions are converted to a
    ''' status by ToGdPictureStatus.
    ''' </summary>
    Friend Function GetImagePalette(ImageID As Integer, ByRef oPalette As ColorPalette) As GdPictureStatus
        GetImagePalette = GdPictureStatus.OK
        ' The bitmap the pixels come from: while a page is being selected, the container's own.
        Dim oBmp As System.Drawing.Bitmap = oImgManager.GetBitmapFromGdPictureImage(ImageID)
        If oBmp Is Nothing Then Return GdPictureStatus.InvalidParameter

        Dim i As Integer
        Try
            oPalette.Initialize()

            ' A palette with zero entries is the only test used here to tell that an image is not
            ' indexed.
            If oBmp.Palette.Entries.Length > 0 Then
                oPalette.flags = CType(oBmp.Palette.Flags, PaletteFlags)
                oPalette.Initialize()

                For i = 0 To oBmp.Palette.Entries.Length - 1
                    oPalette.Count = oBmp.Palette.Entries.Length
                    oPalette.Entries(i) = oBmp.Palette.Entries(i).ToArgb
                Next
            Else
                GetImagePalette = GdPictureStatus.NotIndexedPixelFormat
            End If
        Catch ex As Exception
            GetImagePalette = ToGdPictureStatus(ex)
        End Try
    End Function

    ''' <summary>
    ''' Writes the palette through the native handle path. MarkAsEdited runs only on OK, so a failed
    ''' write leaves the image's edited state as it was.
    ''' </summary>
    Friend Function SetImagePalette(ImageID As Integer, oPalette As ColorPalette) As GdPictureStatus
        SetImagePalette = SetImagePaletteInternal(ImageID, oPalette)
        If SetImagePalette = GdPictureStatus.OK Then MarkAsEdited(ImageID)

    End Function
    ''' <summary>
    ''' Wraps the palette write in two whole-image lock/unlock cycles that use the image's own pixel
    ''' format: a read-only cycle before the write and a read-write cycle after it. Each step runs
    ''' only if the step before returned OK, so the first failing status is the one returned and
    ''' later steps are skipped.
    ''' </summary>
    Friend Function SetImagePaletteEx(ImageID As Integer, ByRef oPalette As ColorPalette) As GdPictureStatus
        Dim BitmapData As BitmapData
        Dim ImgHeight As Integer
        Dim PixelFormat As PixelFormat
        Dim imgRect As RECT

        GetGdPictureImagePixelFormat(ImageID, PixelFormat)
        GetHeight(ImageID, ImgHeight)
        Dim ImgWidth As Integer
        GetWidth(ImageID, ImgWidth)

        ' The lock rectangle starts at the origin, and RightRect and Bottom are set to the width
        ' and height, so it covers every pixel.
        imgRect.LeftRect = 0
        imgRect.Top = 0
        imgRect.RightRect = ImgWidth
        imgRect.Bottom = ImgHeight

        SetImagePaletteEx = BitmapLockBits(ImageID, imgRect, CInt(System.Drawing.Imaging.ImageLockMode.ReadOnly), PixelFormat, BitmapData, True)

        If SetImagePaletteEx = GdPictureStatus.OK Then
            SetImagePaletteEx = BitmapUnlockBits(ImageID, BitmapData)
            If SetImagePaletteEx = GdPictureStatus.OK Then
                SetImagePaletteEx = SetImagePalette(ImageID, oPalette)
                If SetImagePaletteEx = GdPictureStatus.OK Then
                    SetImagePaletteEx = BitmapLockBits(ImageID, imgRect, CInt(System.Drawing.Imaging.ImageLockMode.ReadWrite), PixelFormat, BitmapData, True)
                    If SetImagePaletteEx = GdPictureStatus.OK Then
                        SetImagePaletteEx = BitmapUnlockBits(ImageID, BitmapData)
                    End If

                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Builds a native palette block in unmanaged memory for GdipSetImagePalette. The layout is the
    ''' flags as an Int32 at offset 0, Count as an Int32 at offset 4, then Count Int32 ARGB entries
    ''' from offset 8. For example, Count 2 puts entries at offsets 8 and 12, using 16 bytes. The
    ''' buffer is sized by Len of the structure and freed after the call.
    ''' </summary>
    Private Function SetImagePaletteInternal(ImageID As Integer, oPalette As ColorPalette) As GdPictureStatus
        Dim ptrPalette As IntPtr
        SetImagePaletteInternal = GdPictureStatus.OK

        ptrPalette = Marshal.AllocHGlobal(Len(oPalette))
        Marshal.WriteInt32(ptrPalette, 0, CInt(oPalette.flags))
        Marshal.WriteInt32(ptrPalette, 4, oPalette.Count)
        Dim i As Integer
        For i = 0 To oPalette.Count - 1
            Marshal.WriteInt32(ptrPalette, i * 4 + 8, oPalette.Entries(i))
        Next

        ' The GDI+ status is returned unchanged as this function's result.
        SetImagePaletteInternal = GdipSetImagePalette(oImgManager.GetGdipImageFromGdPictureImage(ImageID), ptrPalette)

        Marshal.FreeHGlobal(ptrPalette)
    End Function

    ''' <summary>
    ''' Overload for a managed Bitmap. Image.Palette hands back a copy, so the first Count entries
    ''' are written into that copy and then assigned back; without the assignment the bitmap would
    ''' not change. Flags are not copied. The result is always OK, and any exception reaches the
    ''' caller.
    ''' </summary>
    Private Function SetImagePaletteInternal(Image As System.Drawing.Bitmap, oPalette As ColorPalette) As GdPictureStatus
        SetImagePaletteInternal = GdPictureStatus.OK

        Dim i As Integer

        Dim oBmpPalette As System.Drawing.Imaging.ColorPalette = Image.Palette
        For i = 0 To oPalette.Count - 1
            oBmpPalette.Entries(i) = Color.FromArgb(oPalette.Entries(i))
        Next
        Image.Palette = oBmpPalette
    End Function

    ''' <summary>
    ''' Packs each per-channel entry back into one Integer with Color.FromArgb(a, r, g, b).ToArgb.
    ''' For example, Alpha 255, Red 16, Green 32 and Blue 48 become &amp;HFF102030. It then writes
    ''' the palette through the native path and returns that status directly, without calling
    ''' MarkAsEdited.
    ''' </summary>
    Friend Function SetImagePaletteARGB(ImageID As Integer, oPaletteARGB As ColorPaletteARGB) As GdPictureStatus
        SetImagePaletteARGB = GdPictureStatus.OK


        Dim oPalette As New ColorPalette

        oPalette.Initialize()
        oPalette.Count = oPaletteARGB.Count
        oPalette.flags = oPaletteARGB.flags

        Dim i As Integer
        For i = 0 To oPaletteARGB.Count - 1
            oPalette.Entries(i) = Color.FromArgb(oPaletteARGB.Entries(i).Alpha, oPaletteARGB.Entries(i).Red, oPaletteARGB.Entries(i).Green, oPaletteARGB.Entries(i).Blue).ToArgb
        Next

        Return SetImagePaletteInternal(ImageID, oPalette)
    End Function


    ''' <summary>
    ''' Thin pass-through to the GDI+ flat API on an image-attributes handle. The status comes back
    ''' unchanged. The same holds for the other SetImageAttributes wrappers below.
    ''' </summary>
    Friend Function SetImageAttributesWrapMode(imageAttr As IntPtr, WrapMode As Integer, argb As Integer, clamp As Integer) As GdPictureStatus
        Return GdipSetImageAttributesWrapMode(imageAttr, WrapMode, argb, clamp)
    End Function

    ''' <summary>
    ''' The map is passed ByRef so GDI+ receives the address of the first ColorMapStructure; mapSize
    ''' tells it how many structures follow.
    ''' </summary>
    Friend Function SetImageAttributesRemapTable(imageattr As IntPtr, ClrAdjType As Integer, enableFlag As Integer, mapSize As Integer, ByRef map As ColorMapStructure) As GdPictureStatus
        Return GdipSetImageAttributesRemapTable(imageattr, ClrAdjType, enableFlag, mapSize, map)
    End Function

    ''' <summary>
    ''' The two Color values are packed to ARGB integers before the call, because the flat API takes
    ''' integers rather than Color structures.
    ''' </summary>
    Friend Function SetImageAttributesColorKeys(imageattr As IntPtr, ClrAdjType As Integer, enableFlag As Integer, colorLow As Color, colorHigh As Color) As GdPictureStatus
        Return GdipSetImageAttributesColorKeys(imageattr, ClrAdjType, enableFlag, colorLow.ToArgb(), colorHigh.ToArgb())
    End Function

    Friend Function SetImageAttributesOutputChannel(imageattr As IntPtr, ClrAdjstType As Integer, enableFlag As Integer, channelFlags As Integer) As GdPictureStatus
        Return GdipSetImageAttributesOutputChannel(imageattr, ClrAdjstType, enableFlag, channelFlags)
    End Function

    Friend Function SetImageAttributesGamma(imageattr As IntPtr, ClrAdjType As Integer, enableFlag As Integer, gamma As Single) As GdPictureStatus
        Return GdipSetImageAttributesGamma(imageattr, ClrAdjType, enableFlag, gamma)
    End Function

    ''' <summary>
    ''' The colour profile is passed by file name; this wrapper does not check or open the file.
    ''' </summary>
    Friend Function SetImageAttributesOutputChannelColorProfile(imageattr As IntPtr, ClrAdjType As Integer, enableFlag As Integer, colorProfileFilename As String) As GdPictureStatus
        Return GdipSetImageAttributesOutputChannelColorProfile(imageattr, ClrAdjType, enableFlag, colorProfileFilename)
    End Function

    ''' <summary>
    ''' Resolves the ID to its native GDI+ handle and asks GDI+ for a GDI bitmap handle. nBackGround
    ''' is an ARGB value. The returned handle belongs to the caller to release.
    ''' </summary>
    Friend Function CreateHBITMAPFromBitmap(ImageID As Integer, ByRef nhBmpReturn As IntPtr, nBackGround As Integer) As GdPictureStatus
        Return GdipCreateHBITMAPFromBitmap(oImgManager.GetGdipImageFromGdPictureImage(ImageID), nhBmpReturn, nBackGround)
    End Function

    ''' <summary>
    ''' Same resolution as above; the created icon handle is returned through nhBmpReturn for the
    ''' caller to release.
    ''' </summary>
    Friend Function CreateHICONFromBitmap(ImageID As Integer, ByRef nhBmpReturn As IntPtr) As GdPictureStatus
        Return GdipCreateHICONFromBitmap(oImgManager.GetGdipImageFromGdPictureImage(ImageID), nhBmpReturn)
    End Function

    ''' <summary>
    ''' Settings wrapper on a native graphics handle; the mode is passed as a raw Integer with no
    ''' range check.
    ''' </summary>
    Friend Function SetCompositingQuality(graphics As IntPtr, nCompositingQuality As Integer) As GdPictureStatus
        Return GdipSetCompositingQuality(graphics, nCompositingQuality)
    End Function


    Friend Function SetPixelOffsetMode(graphics As IntPtr, nPixelOffsetmode As Integer) As GdPictureStatus
        Return GdipSetPixelOffsetMode(graphics, nPixelOffsetmode)
    End Function

    ''' <summary>
    ''' Metafiles are rejected with NotImplemented before any GDI+ call. The packed value is
    ''' converted to a Color whatever the status, so callers should check the status before using
    ''' PixelColor.
    ''' </summary>
    Friend Function GetPixelColor(ImageID As Integer, nXcord As Integer, nYcord As Integer, ByRef PixelColor As Color) As GdPictureStatus
        If oImgManager.IsMetaFile(ImageID) Then Return GdPictureStatus.NotImplemented

        Dim PixelColorLong As Integer
        GetPixelColor = GdipBitmapGetPixel(oImgManager.GetGdipImageFromGdPictureImage(ImageID), nXcord, nYcord, PixelColorLong)

        PixelColor = Color.FromArgb(PixelColorLong)
    End Function

    ''' <summary>
    ''' Metafiles are rejected first. On success the image is marked as edited, so a failed write
    ''' changes nothing.
    ''' </summary>
    Friend Function SetPixelColor(ImageID As Integer, nXcord As Integer, nYcord As Integer, nPixelColor As Color) As GdPictureStatus
        If oImgManager.IsMetaFile(ImageID) Then Return GdPictureStatus.NotImplemented

        SetPixelColor = GdipBitmapSetPixel(oImgManager.GetGdipImageFromGdPictureImage(ImageID), nXcord, nYcord, nPixelColor.ToArgb)

        If SetPixelColor = GdPictureStatus.OK Then MarkAsEdited(ImageID)
    End Function

    ''' <summary>
    ''' The colour-space flags are tested in a fixed order, so if several are set the last match
    ''' wins: YCCK beats YCbCr, which beats Gray, then CMYK, then RGB. If no flag is set, bit depth
    ''' decides instead. Depths 4, 16, 24, 32, 48 and 64 give RGB; 1 or 8 gives Gray when
    ''' HasGrayPalette agrees and RGB otherwise. Any other depth stays Unknown. The returned status
    ''' comes only from GdipGetImageFlags.
    ''' </summary>
    Friend Function GetImageColorSpace(ImageID As Integer, ByRef nColorSpace As ImageColorSpace) As GdPictureStatus
        Dim nFlags As Integer
        GetImageColorSpace = GdipGetImageFlags(oImgManager.GetGdipImageFromGdPictureImage(ImageID), nFlags)
        nColorSpace = ImageColorSpace.ImageColorSpaceUnknown
        If (nFlags And ImageFlags.ColorSpaceRgb) <> 0 Then nColorSpace = ImageColorSpace.ImageColorSpaceRGB
        If (nFlags And ImageFlags.ColorSpaceCmyk) <> 0 Then nColorSpace = ImageColorSpace.ImageColorSpaceCMYK
        If (nFlags And ImageFlags.ColorSpaceGray) <> 0 Then nColorSpace = ImageColorSpace.ImageColorSpaceGRAY
        If (nFlags And ImageFlags.ColorSpaceYcbcr) <> 0 Then nColorSpace = ImageColorSpace.ImageColorSpaceYCBCR
        If (nFlags And ImageFlags.ColorSpaceYcck) <> 0 Then nColorSpace = ImageColorSpace.ImageColorSpaceYCCK

        If nColorSpace = ImageColorSpace.ImageColorSpaceUnknown Then
            Dim nBitDepth As Integer
            GetBitDepth(ImageID, nBitDepth)
            If nBitDepth = 4 Or nBitDepth = 24 Or nBitDepth = 32 Or nBitDepth = 16 Or nBitDepth = 48 Or nBitDepth = 64 Then
                nColorSpace = ImageColorSpace.ImageColorSpaceRGB
            ElseIf nBitDepth = 1 Or nBitDepth = 8 Then
                If HasGrayPalette(ImageID, True) Then
                    nColorSpace = ImageColorSpace.ImageColorSpaceGRAY
                Else
                    nColorSpace = ImageColorSpace.ImageColorSpaceRGB
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' A zero native handle returns InvalidParameter without calling GDI+.
    ''' </summary>
    Friend Function GetGdPictureImagePixelFormat(ImageID As Integer, ByRef nPixelFormat As PixelFormat) As GdPictureStatus
        GetGdPictureImagePixelFormat = GdPictureStatus.OK

        Dim nGdipImage As IntPtr = oImgManager.GetGdipImageFromGdPictureImage(ImageID)
        If Not nGdipImage = IntPtr.Zero Then
            GetGdPictureImagePixelFormat = GdipGetImagePixelFormat(nGdipImage, nPixelFormat)
        Else
            GetGdPictureImagePixelFormat = GdPictureStatus.InvalidParameter
        End If
    End Function

    ''' <summary>
    ''' Collapses every failure into PixelFormat.Undefined, so a caller cannot tell a failed lookup
    ''' from an image whose format really is Undefined.
    ''' </summary>
    Friend Function GetGdPictureImagePixelFormat(ImageID As Integer) As PixelFormat
        Dim nPixelFormat As PixelFormat
        Dim nStatus As GdPictureStatus = GdPictureStatus.OK

        nStatus = GetGdPictureImagePixelFormat(ImageID, nPixelFormat)

        If nStatus = GdPictureStatus.OK Then Return nPixelFormat

        Return PixelFormat.Undefined
    End Function

    ''' <summary>
    ''' On a failed lookup sPixelFormat is left exactly as the caller passed it. A format that is
    ''' found but not listed gives "Undefined".
    ''' </summary>
    Friend Function PixelFormatString(ImageID As Integer, ByRef sPixelFormat As String) As GdPictureStatus
        Dim nPixelFormat As PixelFormat = PixelFormat.Undefined
        PixelFormatString = GetGdPictureImagePixelFormat(ImageID, nPixelFormat)

        If PixelFormatString = GdPictureStatus.OK Then
            Select Case nPixelFormat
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
                Case Else
                    sPixelFormat = "Undefined"
            End Select
        End If
    End Function


    ''' <summary>
    ''' The output is reset to 0 before the GDI+ call.
    ''' </summary>
    Friend Function GetVerticalResolution(ImageID As Integer, ByRef nVerticalresolution As Single) As GdPictureStatus
        nVerticalresolution = 0
        GetVerticalResolution = GdipGetImageVerticalResolution(oImgManager.GetGdipImageFromGdPictureImage(ImageID), nVerticalresolution)
    End Function


#Region "GIF"
    ''' <summary>
    ''' Delegates to CreateMultiBitmapFromImage with the GIF document format. The new image's ID
    ''' comes back in nCreatedImage.
    ''' </summary>
    Friend Function GifCreateFromImage(ImageID As Integer, ByRef nCreatedImage As Integer) As GdPictureStatus
        GifCreateFromImage = CreateMultiBitmapFromImage(ImageID, nCreatedImage, DocumentFormat.DocumentFormatGIF)
    End Function

    ''' <summary>
    ''' Counts frames along the time dimension of the descriptor's managed bitmap. nPagesCount is
    ''' reset to 0 before the call, so after an exception it reads 0 and the status is the converted
    ''' exception.
    ''' </summary>
    Private Function GifGetFrameCountGdip(ImageID As Integer, ByRef nPagesCount As Integer) As GdPictureStatus
        Dim oDescriptor As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
        If oDescriptor Is Nothing Then
            Return GdPictureStatus.InvalidParameter
        End If
        GifGetFrameCountGdip = GdPictureStatus.OK
        nPagesCount = 0
        Try
            nPagesCount = oDescriptor.GdiPlusBitmap.GetFrameCount(System.Drawing.Imaging.FrameDimension.Time)

        Catch ex As Exception
            GifGetFrameCountGdip = ToGdPictureStatus(ex)
        End Try
    End Function
    ''' <summary>
    ''' Only descriptors flagged as multi-bitmap GIFs report a count, taken from
    ''' MultiBitmap.BitmapCount. Any other image gets 0 and UnsupportedImageFormat.
    ''' </summary>
    Friend Function GifGetFrameCount(ImageID As Integer, ByRef nPagesCount As Integer) As GdPictureStatus
        Dim oDescriptor As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
        If oDescriptor Is Nothing Then
            Return GdPictureStatus.InvalidParameter
        End If
        If oDescriptor.IsMultiBitmapGif Then
            nPagesCount = oDescriptor.MultiBitmap.BitmapCount
        Else
            nPagesCount = 0
            Return GdPictureStatus.UnsupportedImageFormat
        End If
    End Function
    ''' <summary>
    ''' True only for a multi-bitmap GIF whose MultiBitmap is not read-only. A missing descriptor
    ''' gives False.
    ''' </summary>
    Friend Function GifIsEditableMultiBitmapGif(ImageID As Integer) As Boolean
        Dim oDescriptor As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
        If oDescriptor Is Nothing Then Return False
        Return (oDescriptor.IsMultiBitmapGif And Not oDescriptor.MultiBitmap.IsReadOnly)
    End Function

    ''' <summary>
    ''' The "GIF" argument tells the shared multi-bitmap insert routine which format the container
    ''' is.
    ''' </summary>
    Friend Function GifInsertFrameFromFile(ImageID As Integer, nPosition As Integer, sFilePath As String, Optional bICM As Boolean = False) As GdPictureStatus
        Return InsertPageFromFileToMultiBitmap(ImageID, nPosition, sFilePath, bICM, "GIF")
    End Function

    Friend Function GifInsertFrameFromImage(ImageID As Integer, nPosition As Integer, nImageAdd As Integer) As GdPictureStatus
        Return InsertPageFromImageToMultiBitmap(ImageID, nPosition, nImageAdd, "GIF")
    End Function

    Friend Function GifIsMultiBitmapGif(ImageID As Integer) As Boolean
        Dim oDescriptor As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
        If oDescriptor Is Nothing Then Return False
        Return oDescriptor.IsMultiBitmapGif
    End Function

    ''' <summary>
    ''' Delete, swap and move below all go to the shared multi-bitmap routines and differ only in
    ''' the "GIF" tag they pass.
    ''' </summary>
    Friend Function GifDeleteFrame(ImageID As Integer, nPosition As Integer) As GdPictureStatus
        Return DeletePageInMultiBitmap(ImageID, nPosition, "GIF")
    End Function

    Friend Function GifSwapFrames(ImageID As Integer, nPage1 As Integer, nPage2 As Integer) As GdPictureStatus
        Return SwapPagesInMultiBitmap(ImageID, nPage1, nPage2, "GIF")
    End Function

    Friend Function GifMoveFrame(ImageID As Integer, nPage As Integer, nDestination As Integer) As GdPictureStatus
        Return MovePageInMultiBitmap(ImageID, nPage, nDestination, "GIF")
    End Function

    ''' <summary>
    ''' Resizes the array to BitmapCount entries, with index i holding the delay of frame i
    ''' (0-based). For example, a 3-frame GIF fills arFrameDelay(0) to (2). A non-GIF or empty
    ''' container returns UnsupportedImageFormat and leaves the array untouched.
    ''' </summary>
    Friend Function GifGetFrameDelay(ImageID As Integer, ByRef arFrameDelay As Integer()) As GdPictureStatus
        Dim oDescriptor As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
        If oDescriptor Is Nothing Then Return GdPictureStatus.InvalidParameter
        Dim i As Integer
        If oDescriptor.IsMultiBitmapGif And oDescriptor.MultiBitmap.BitmapCount > 0 Then
            ReDim arFrameDelay(oDescriptor.MultiBitmap.BitmapCount - 1)
            For i = 0 To oDescriptor.MultiBitmap.BitmapCount - 1
                arFrameDelay(i) = oDescriptor.MultiBitmap.FrameDelay(i)
            Next
            Return GdPictureStatus.OK
        End If
        Return GdPictureStatus.UnsupportedImageFormat
    End Function

    ''' <summary>
    ''' A missing descriptor returns 0, but an image that is not a multi-bitmap GIF, or one with no
    ''' frames, returns -1. A result of 0 can therefore also be a stored loop count of 0.
    ''' </summary>
    Friend Function GifGetLoopCount(ImageID As Integer) As Integer
        Dim retCount As Integer = -1
        Dim oDescriptor As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
        If oDescriptor Is Nothing Then Return 0
        If oDescriptor.IsMultiBitmapGif And oDescriptor.MultiBitmap.BitmapCount > 0 Then
            retCount = oDescriptor.MultiBitmap.LoopCount
        End If
        Return retCount
    End Function

    ''' <summary>
    ''' The range is checked before storing. The value goes straight onto the descriptor's
    ''' MultiBitmap and is not written to any frame here.
    ''' </summary>
    Friend Function GifSetLoopCount(ImageID As Integer, nLoopCount As Integer) As GdPictureStatus
        Dim oDescriptor As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
        If oDescriptor Is Nothing Then Return GdPictureStatus.InvalidParameter
        ' Accepts 0 through 65535 inclusive.
        If nLoopCount < 0 Or nLoopCount > 65535 Then
            Return GdPictureStatus.InvalidParameter
        End If
        GifSetLoopCount = GdPictureStatus.OK
        oDescriptor.MultiBitmap.LoopCount = nLoopCount
    End Function

    ''' <summary>
    ''' nPage is 1-based and stored at index nPage - 1. On a 3-frame GIF, nPage 1 writes
    ''' FrameDelay(0), while nPage 0, nPage 4 or a frame time of 0 or less returns InvalidParameter.
    ''' </summary>
    Friend Function GifSetFrameTime(ImageID As Integer, nPage As Integer, nFrameTime As Integer) As GdPictureStatus
        Dim oDescriptor As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
        If oDescriptor Is Nothing Then Return GdPictureStatus.InvalidParameter
        If nPage > 0 And oDescriptor.MultiBitmap.BitmapCount >= nPage And nFrameTime > 0 Then
            GifSetFrameTime = GdPictureStatus.OK
            oDescriptor.MultiBitmap.FrameDelay(nPage - 1) = nFrameTime
        Else
            Return GdPictureStatus.InvalidParameter
        End If
    End Function

    ''' <summary>
    ''' The disposal value must be 1, 2 or 3, and nPage is 1-based as in GifSetFrameTime. Either
    ''' check failing returns InvalidParameter with nothing stored.
    ''' </summary>
    Friend Function GifSetFrameDisposal(ImageID As Integer, nPage As Integer, nFrameDisposal As Integer) As GdPictureStatus
        Dim oDescriptor As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
        If oDescriptor Is Nothing Then Return GdPictureStatus.InvalidParameter
        If nFrameDisposal > 0 And nFrameDisposal <= 3 Then
            If nPage > 0 And oDescriptor.MultiBitmap.BitmapCount >= nPage Then
                GifSetFrameDisposal = GdPictureStatus.OK
                oDescriptor.MultiBitmap.FrameDisposal(nPage - 1) = nFrameDisposal
            Else
                Return GdPictureStatus.InvalidParameter
            End If
        Else
            Return GdPictureStatus.InvalidParameter
        End If
    End Function

    ''' <summary>
    ''' Returns the frame count only when the image has more than one frame and a long-typed tag
    ''' &amp;H5100 with values is found; otherwise it returns 0 and leaves the array untouched. If
    ''' counting frames fails, nFrameCount stays at 0, so the function also returns 0.
    ''' </summary>
    Private Function GifGetFrameDelayGdip(ImageID As Integer, ByRef arFrameDelay As Integer()) As Integer
        Dim i As Integer, m As Integer, nFrameCount As Integer
        Dim nRetFrameCount As Integer = 0
        Dim nCount As Integer

        Dim status = GifGetFrameCountGdip(ImageID, nFrameCount)
        If nFrameCount > 1 Then
            TagsCount(ImageID, nCount)
            If nCount > 0 Then
                ' Property items are addressed by a 1-based index up to nCount.
                For i = 1 To nCount
                    Dim pItem = PropertyItem(ImageID, i, nCount)
                    If pItem.ID = &H5100 And pItem.ItemType = TagType.TagTypeLong Then
                        ' A delay tag with no values ends the search, and 0 is returned.
                        If pItem.ValueCount <= 0 Then Exit For
                        nRetFrameCount = nFrameCount
                        ' The array is sized before the raw bytes are read. If GetData fails,
                        ' every delay stays 0, yet the frame count is still returned.
                        ReDim arFrameDelay(nFrameCount - 1)
                        Dim rawData() As Byte = Nothing
                        If pItem.GetData(rawData) Then
                            ' Each delay is a four-byte integer at offset m * 4. libgdiplus holds
                            ' the active frame's delay only: a frame whose bytes are missing is made
                            ' active and its own delay read (0 if that fails); frame 0 is active after.
                            For m = 0 To nFrameCount - 1
                                If Not rawData Is Nothing AndAlso rawData.Length >= m * 4 + 4 Then
                                    arFrameDelay(m) = BitConverter.ToInt32(rawData, m * 4)
                                Else
                                    Try
                                        GifSelectFrameGdip(ImageID, m)
                                        arFrameDelay(m) = BitConverter.ToInt32(GetGdiplusBitmap(ImageID).GetPropertyItem(&H5100).Value, 0)
                                    Catch
                                        arFrameDelay(m) = 0
                                    End Try
                                End If
                            Next
                            GifSelectFrameGdip(ImageID, 0)
                        End If
                        Exit For
                    End If
                Next
            End If
        End If
        Return nRetFrameCount
    End Function

    ''' <summary>
    ''' For each page, the page is locked, its animation metadata tags are read, and the delay comes
    ''' from a tag with ID &amp;H1005, type long and length 4. The raw value is divided by 10 and
    ''' CInt rounds half to even: 100 gives 10 and 105 gives 10. Pages without that tag keep 0. A
    ''' PageCount of 0 or less leaves the array untouched.
    ''' </summary>
    Private Sub GifGetFrameDelayGdimgplug(dib As IntPtr, PageCount As Integer, ByRef arFrameDelay As Integer())
        If PageCount > 0 Then
            ReDim arFrameDelay(PageCount - 1)

            For i As Integer = 0 To PageCount - 1
                Dim tag() As FITAG = New FITAG(0) {}
                Dim hpage As IntPtr = GDIMGPLUG_LockPage(dib, i)
                Dim tagCount As Integer = GDIMGPLUG_GetAllMetadataTags2(GDIMGPLUG_MDMODEL.FIMD_ANIMATION, hpage, tag)
                If tagCount > 0 Then
                    For m As Integer = 0 To tagCount - 1
                        If tag(m).ID = &H1005 And tag(m).type = FREE_IMAGE_MDTYPE.FIDT_LONG And tag(m).Length = 4 Then
                            arFrameDelay(i) = CInt(ReadInt32(tag(m).value) / 10.0)
                        End If
                    Next
                End If
                ' Every locked page is unlocked with flag 0 before the next one is locked.
                GDIMGPLUG_UnlockPage(dib, hpage, 0)
            Next
        End If

    End Sub


    ''' <summary>
    ''' Reads tag &amp;H5101 only for images with more than one frame, and only if it holds exactly
    ''' one value. The value goes through TagGetValueString and Val, so text that does not parse
    ''' gives 0. In every other case the result is also 0.
    ''' </summary>
    Private Function GifGetLoopCountGdip(ImageID As Integer) As Integer
        Dim i As Integer
        Dim ret = 0
        Dim nFrameCount As Integer
        Dim nCount As Integer
        Dim status = GifGetFrameCountGdip(ImageID, nFrameCount)

        If nFrameCount > 1 Then
            TagsCount(ImageID, nCount)
            If nCount > 0 Then
                For i = 1 To nCount
                    Dim pItem = PropertyItem(ImageID, i, nCount)
                    If pItem.ID = &H5101 Then
                        If pItem.ValueCount <> 1 Then Exit For
                        ret = CInt(Val(TagGetValueString(ImageID, i)))
                        Exit For
                    End If
                Next
            End If
        End If

        Return ret

    End Function

    ''' <summary>
    ''' Returns 0 for a missing descriptor, -1 for an image that is not a multi-bitmap GIF, and
    ''' otherwise the container's IdxSelectedBitmap.
    ''' </summary>
    Friend Function GifGetSelectedFrame(ImageID As Integer) As Integer
        Dim retSelectedBitmap As Integer = -1
        Dim oDescriptor As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
        If oDescriptor Is Nothing Then Return 0
        If oDescriptor.IsMultiBitmapGif Then
            retSelectedBitmap = oDescriptor.MultiBitmap.IdxSelectedBitmap
        End If
        Return retSelectedBitmap
    End Function

    ''' <summary>
    ''' Returns the string value of tag &amp;H9286 for images with more than one frame. An empty
    ''' string is returned when there is a single frame or the tag is absent.
    ''' </summary>
    Private Function GifGetUserCommentGdip(ImageID As Integer) As String
        Dim i As Integer
        Dim ret As String = ""
        Dim nFrameCount As Integer
        Dim nCount As Integer
        Dim status = GifGetFrameCountGdip(ImageID, nFrameCount)
        If nFrameCount > 1 Then
            TagsCount(ImageID, nCount)
            If nCount > 0 Then
                For i = 1 To nCount
                    Dim pItem = PropertyItem(ImageID, i, nCount)
                    If pItem.ID = &H9286 Then
                        ret = TagGetValueString(ImageID, i)
                        Exit For
                    End If
                Next
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Goes to the shared multi-bitmap selection routine, tagged "GIF".
    ''' </summary>
    Friend Function GifSelectFrame(ImageID As Integer, nFrame As Integer) As GdPictureStatus
        Return SelectBitmapInMultiBitmap(ImageID, nFrame, "GIF")
    End Function

    ''' <summary>
    ''' nFrame is 0-based along the time dimension, unlike the 1-based nPage used by the setters
    ''' above. Changing the active frame changes which frame's pixels and property items the managed
    ''' bitmap exposes, which is why GifGetFrameDelayGdip resets it to 0 afterwards.
    ''' </summary>
    Private Function GifSelectFrameGdip(ImageID As Integer, nFrame As Integer) As GdPictureStatus
        Dim oDescriptor As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
        If oDescriptor Is Nothing Then Return GdPictureStatus.InvalidParameter
        GifSelectFrameGdip = GdPictureStatus.OK
        Try
            oDescriptor.GdiPlusBitmap.SelectActiveFrame(System.Drawing.Imaging.FrameDimension.Time, nFrame)
        Catch ex As Exception
            Return ToGdPictureStatus(ex)
        End Try


    End Function

#End Region

End Module

End Namespace
