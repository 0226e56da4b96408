' Creates, copies and converts in-memory images identified by integer IDs. The descriptors behind
' those IDs are kept by oImgManager. Cloning and format conversion first create an empty bitmap
' and read its stride and scan-line pointer through GetImageStride and GetScan0. They then lock
' the source with ImageLockMode.UserInputBuffer, so the lock writes the source pixels straight
' into the new bitmap's memory. Other helpers compute row strides, test palettes for gray ramps
' and map TIFF compression values to the GDI+ or GdImgPlug enums. The file loaders open an image
' through either codec; a TIFF or GIF with several pages becomes a multi-bitmap descriptor whose
' per-page arrays are sized first, with page 0 selected last.
Imports TorsaLio.GdImgPlugImports
Imports TorsaLio.GdImgPlugImports.modgdimgplug
Imports TorsaLio.FiltersLibImports.modFiltersDll
Imports TorsaLio.Gdiplus.GdiplusGlobals
Imports TorsaLio.Globals.ImageMGRGlobals
Imports System.Security.AccessControl
Imports TorsaLio.TWAINLib
Imports System.Runtime.InteropServices
Imports TorsaLio.AdvancedRemotingDLLlLib
Imports TorsaLio.TWAINLib.modTwain
Imports TorsaLio.ToolboxLib.GdPicturePDFImports.modPDF
Imports PixelFormat = System.Drawing.Imaging.PixelFormat
Imports ImageLockMode = System.Drawing.Imaging.ImageLockMode

Namespace Globals
Partial Module GdPictureBitmapManager

    ''' <summary>
    ''' Acts only on an indexed image whose palette has exactly two entries. When those entries are
    ''' white then black, filter 2 is applied over the whole image from (0,0) to (width,height), and
    ''' the two palette entries are swapped. The result is assigned only in that case; in every
    ''' other case the caller receives GdPictureStatus's default value.
    ''' </summary>
    Friend Function ForcePhotometricZero(ImageID As Integer) As GdPictureStatus
        Dim p As PixelFormat
        GetGdPictureImagePixelFormat(ImageID, p)
        If IsPixelFormatIndexed(p) Then
            Dim tmpPal As ColorPalette = New ColorPalette
            GetImagePalette(ImageID, tmpPal)
            If tmpPal.Count = 2 Then
                ' The colours are compared as packed ARGB integers, so alpha must match too: a
                ' white entry with alpha below 255 is not treated as white.
                If tmpPal.Entries(0) = Color.White.ToArgb And tmpPal.Entries(1) = Color.Black.ToArgb Then
                    Dim r As New RECT
                    r.Top = 0
                    r.LeftRect = 0
                    GetHeight(ImageID, r.Bottom)
                    GetWidth(ImageID, r.RightRect)
                    Dim gpFilter As cFilters = New cFilters
                    gpFilter.CheckLicense = False
                    ForcePhotometricZero = gpFilter.ApplyFilter(2, ImageID, 0, r, Nothing, 0, 0.5F, 1, 0, 0, 0, 0)
                    tmpPal.Entries(0) = Color.Black.ToArgb
                    tmpPal.Entries(1) = Color.White.ToArgb
                End If
                ' This runs for every two-entry palette, including one left unchanged, which
                ' writes back the same entries.
                SetImagePalette(ImageID, tmpPal)
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds an empty bitmap with the source's size and pixel format, then fills it by locking the
    ''' source into that bitmap's own buffer. Tags and properties read beforehand are applied only
    ''' after the copy succeeds. NewImage is zeroed only when the lock fails; if creation itself
    ''' fails, the status is returned and NewImage is left as the create call set it.
    ''' </summary>
    Friend Function CreateClonedGdPictureImageI(ImageID As Integer, ByRef NewImage As Integer, ForcePhotometric0 As Boolean) As GdPictureStatus
        Dim lHeight As Integer
        Dim lWidth As Integer
        GetHeight(ImageID, lHeight)
        GetWidth(ImageID, lWidth)
        ' Properties are read with tags kept and applied after a successful copy.
        Dim tmpBitmapProperties As BitmapProperties = GetBitmapProperties(ImageID, True)
        Dim nPixelFrmt As PixelFormat
        GetGdPictureImagePixelFormat(ImageID, nPixelFrmt)
        Dim cp As ColorPalette = New ColorPalette
        ' A zero or negative width or height skips all work and returns GenericError.
        If lWidth > 0 And lHeight > 0 Then
            Dim bIsIndexed As Boolean = False
            Dim r As New RECT
            r.Top = 0
            r.LeftRect = 0
            r.RightRect = lWidth
            r.Bottom = lHeight
            Dim bddst As BitmapData
            If IsPixelFormatIndexed(nPixelFrmt) Then
                GetImagePalette(ImageID, cp)
                bIsIndexed = True
            End If
            ' The palette must be set on the new image before the copy; the pixel copy transfers
            ' only index values, which the palette gives meaning.
            CreateClonedGdPictureImageI = CreateBitmapFromScan0(lWidth, lHeight, 0, nPixelFrmt, Nothing, NewImage, False)
            If CreateClonedGdPictureImageI = GdPictureStatus.OK Then
                If bIsIndexed Then SetImagePalette(NewImage, cp)
                Dim nStride As Integer
                GetImageStride(NewImage, nStride)
                Dim nScan0 As IntPtr
                ' The stride and scan0 of the destination go into bddst, so the source lock below
                ' uses that memory as its output instead of allocating its own.
                GetScan0(NewImage, nScan0, True)
                bddst.Height = lHeight
                bddst.Width = lWidth
                bddst.PixelFormat = nPixelFrmt
                bddst.stride = nStride
                bddst.scan0 = nScan0
                ' With ReadOnly Or UserInputBuffer, the lock copies the source pixels in the
                ' requested format into the buffer that bddst describes. That buffer is the new
                ' image's pixels.
                CreateClonedGdPictureImageI = BitmapLockBits(ImageID, r, ImageLockMode.ReadOnly Or ImageLockMode.UserInputBuffer, bddst.PixelFormat, bddst, False)
                If CreateClonedGdPictureImageI = GdPictureStatus.OK Then
                    BitmapUnlockBits(ImageID, bddst)
                    ' Runs when ForcePhotometric0 is set, so a two-entry white-then-black palette
                    ' then comes out as black-then-white.
                    If ForcePhotometric0 Then CreateClonedGdPictureImageI = ForcePhotometricZero(NewImage)
                    SetBitmapProperties(NewImage, tmpBitmapProperties)
                Else
                    ' A failed copy leaves a blank bitmap, so it is disposed and the caller's ID
                    ' cleared.
                    DisposeImage(NewImage)
                    NewImage = 0
                End If
            End If
        Else
            CreateClonedGdPictureImageI = GdPictureStatus.GenericError
        End If
    End Function

    ''' <summary>
    ''' Returns OK at once when the image is already in the requested format and the source need not
    ''' be kept. Otherwise it creates a target-format bitmap and locks the source into it with
    ''' UserInputBuffer, so the conversion happens during the copy. With bKeepImageSource the new ID
    ''' goes to nNewImage and ImageID is untouched. Otherwise UpdateGdPictureImage receives the new
    ''' image in place of ImageID, and nNewImage is never written. A zero width or height leaves the
    ''' result unassigned.
    ''' </summary>
    Friend Function ConvertPixelFormat(ImageID As Integer, nPixelFormat As PixelFormat, bKeepImageSource As Boolean, ByRef nNewImage As Integer, CheckLicenseImaging As Boolean, keepTags As Boolean) As GdPictureStatus
        Dim p As PixelFormat = GetGdPictureImagePixelFormat(ImageID)
        ' When bKeepImageSource is True, a matching format still goes through the full copy, so
        ' the caller always gets a separate image.
        If bKeepImageSource = False And p = nPixelFormat Then
            ConvertPixelFormat = GdPictureStatus.OK
        Else
            Dim lHeight As Integer
            Dim lWidth As Integer
            GetHeight(ImageID, lHeight)
            GetWidth(ImageID, lWidth)
            If lWidth > 0 And lHeight > 0 Then
                Dim nPixelFrmt As New BitmapData
                Dim nNewimage1 As Integer
                ConvertPixelFormat = CreateBitmapFromScan0(lWidth, lHeight, 0, nPixelFormat, Nothing, nNewimage1, False)
                If ConvertPixelFormat = GdPictureStatus.OK Then
                    GetImageStride(nNewimage1, nPixelFrmt.stride)
                    ' The destination pointer is taken through a WriteOnly lock (bReadOnly False),
                    ' because the conversion below writes into it.
                    GetScan0(nNewimage1, nPixelFrmt.scan0, False)
                    nPixelFrmt.Height = lHeight
                    nPixelFrmt.Width = lWidth
                    nPixelFrmt.PixelFormat = nPixelFormat
                    Dim r As New RECT
                    r.Top = 0
                    r.LeftRect = 0
                    r.RightRect = lWidth
                    r.Bottom = lHeight
                    ' Asking for nPixelFormat rather than the source's own format is what makes
                    ' the lock convert. CheckLicenseImaging is passed through to the lock.
                    ConvertPixelFormat = BitmapLockBits(ImageID, r, ImageLockMode.ReadOnly Or ImageLockMode.UserInputBuffer, nPixelFormat, nPixelFrmt, CheckLicenseImaging)
                    If ConvertPixelFormat = GdPictureStatus.OK Then
                        BitmapUnlockBits(ImageID, nPixelFrmt)
                    End If
                    If ConvertPixelFormat = GdPictureStatus.OK Then
                        ' Properties are copied only after a successful conversion; keepTags
                        ' decides whether tags come along.
                        Dim tmpBitmapProperties As BitmapProperties = GetBitmapProperties(ImageID, keepTags)
                        SetBitmapProperties(nNewimage1, tmpBitmapProperties)
                        If bKeepImageSource Then
                            nNewImage = nNewimage1
                        Else
                            UpdateGdPictureImage(ImageID, nNewimage1)
                        End If
                    End If
                    ' Any failure after creation disposes the half-built image, so no orphan ID is
                    ' left behind.
                    If ConvertPixelFormat <> GdPictureStatus.OK Then
                        DisposeImage(nNewimage1)
                        nNewimage1 = 0
                    End If
                End If
            End If
        End If
    End Function

    Friend Function GetGdiplusImage(ImageID As Integer) As IntPtr
        Return oImgManager.GetGdipImageFromGdPictureImage(ImageID)
    End Function

    Friend Function GetGdiplusBitmap(ImageID As Integer) As Bitmap
        Return oImgManager.GetBitmapFromGdPictureImage(ImageID)
    End Function

    ''' <summary>
    ''' Reads the stride by locking the full image read-only in its own pixel format and taking
    ''' bd.stride. The steps run as a chain: each one runs only if the one before returned OK, and
    ''' its failing status is returned. nStride is written only when the lock succeeds.
    ''' </summary>
    Friend Function GetImageStride(ImageID As Integer, ByRef nStride As Integer) As GdPictureStatus
        Dim nPixelFrmt As PixelFormat
        GetImageStride = GetGdPictureImagePixelFormat(ImageID, nPixelFrmt)
        If GetImageStride = GdPictureStatus.OK Then
            Dim r As RECT
            GetImageStride = GetHeight(ImageID, r.Bottom)
            If GetImageStride = GdPictureStatus.OK Then
                GetImageStride = GetWidth(ImageID, r.RightRect)
                If GetImageStride = GdPictureStatus.OK Then
                    Dim bd As BitmapData
                    ' r is a structure, so Top and LeftRect start at 0 without being set; the
                    ' rectangle covers the whole image.
                    GetImageStride = BitmapLockBits(ImageID, r, ImageLockMode.ReadOnly, nPixelFrmt, bd, False)
                    If GetImageStride = GdPictureStatus.OK Then
                        GetImageStride = BitmapUnlockBits(ImageID, bd)
                        nStride = bd.stride
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns a pointer to the image's pixel rows. For formats that don't need the shadow buffer,
    ''' it locks the full image, records scan0, and unlocks before returning. Callers such as the
    ''' clone and convert functions write through this pointer after that unlock. nScan0 is left
    ''' unchanged when the lock fails.
    ''' </summary>
    Friend Function GetScan0(ImageID As Integer, ByRef nScan0 As IntPtr, bReadOnly As Boolean) As GdPictureStatus
        Dim p As PixelFormat = GetGdPictureImagePixelFormat(ImageID)
        ' libgdiplus: a 24 bpp or ARGB lock gives a copy freed at unlock, so the pointer is a kept buffer.
        If TorreZo.Gdiplus.GdiplusScan0Shadow.NeedsShadow(p) Then
            nScan0 = TorreZo.Gdiplus.GdiplusScan0Shadow.Scan0Of(oImgManager.GetGdipImageFromGdPictureImage(ImageID))
            Return If(nScan0 = IntPtr.Zero, GdPictureStatus.GenericError, GdPictureStatus.OK)
        End If
        Dim r As New RECT
        r.LeftRect = 0
        r.Top = 0
        GetWidth(ImageID, r.RightRect)
        GetHeight(ImageID, r.Bottom)
        Dim bmdbitmap As New BitmapData
        bmdbitmap.Width = r.RightRect
        bmdbitmap.Height = r.Bottom
        bmdbitmap.PixelFormat = p
        ' bReadOnly only picks the lock mode used to obtain the pointer; nothing in this function
        ' reads or writes pixels.
        If bReadOnly Then
            GetScan0 = BitmapLockBits(ImageID, r, ImageLockMode.ReadOnly, p, bmdbitmap, False)
        Else
            GetScan0 = BitmapLockBits(ImageID, r, ImageLockMode.WriteOnly, p, bmdbitmap, False)
        End If
        ' An out-of-memory lock is retried exactly once after a forced garbage collection; a
        ' second failure is returned as is.
        If GetScan0 = GdPictureStatus.OutOfMemory Then
            System.GC.Collect()
            If bReadOnly Then
                GetScan0 = BitmapLockBits(ImageID, r, ImageLockMode.ReadOnly, p, bmdbitmap, False)
            Else
                GetScan0 = BitmapLockBits(ImageID, r, ImageLockMode.WriteOnly, p, bmdbitmap, False)
            End If
        End If
        If GetScan0 = GdPictureStatus.OK Then
            nScan0 = bmdbitmap.scan0
            BitmapUnlockBits(ImageID, bmdbitmap)
        End If
    End Function

    ''' <summary>
    ''' Returns the row size in bytes padded up to a multiple of 4. Depths other than 1, 4, 8, 16,
    ''' 24, 32, 48 and 64, or a width or depth of 0 or less, return 0. The / operator divides in
    ''' floating point and Int floors, so Int(-x) negated is the ceiling of x.
    ''' </summary>
    Friend Function GetStrideNext32(nWidth As Integer, nBitDepth As Integer) As Integer
        If nBitDepth > 0 And nWidth > 0 Then
            Select Case nBitDepth
                Case 1
                    ' This is the ceiling of width/32 times 4, so width 33 gives Int(-1.03125) =
                    ' -2, then times -4 = 8 bytes.
                    GetStrideNext32 = Int(-(nWidth / 32)) * -4
                Case 4
                    ' ceil(width/8)*4, e.g. width 10 gives 8.
                    GetStrideNext32 = Int(-(nWidth / 8)) * -4
                Case 8
                    ' This reduces to ceil(width/4)*4: width 10 gives 10 + (12 - 10) = 12.
                    GetStrideNext32 = nWidth + (-Int(-(nWidth / 4)) * 4 - nWidth)
                Case 16
                    ' The And binds after the +, so this is (2*width+2) And -3. 2*width+2 is even,
                    ' and clearing bit 1 rounds it down to a multiple of 4, which equals 2*width
                    ' rounded up to 4: width 5 gives 12 And -3 = 12, width 4 gives 10 And -3 = 8.
                    GetStrideNext32 = 2 * nWidth + 2 And -3
                Case 24
                    ' (3*width+3) And -4 rounds 3*width up to a multiple of 4: width 5 gives 18
                    ' And -4 = 16.
                    GetStrideNext32 = 3 * nWidth + 3 And -4
                Case 32
                    GetStrideNext32 = 4 * nWidth
                Case 48
                    ' Same rounding for 6 bytes per pixel: width 1 gives 9 And -4 = 8.
                    GetStrideNext32 = 6 * nWidth + 3 And -4
                Case 64
                    GetStrideNext32 = 8 * nWidth
            End Select
        End If
    End Function

    ''' <summary>
    ''' Returns the unpadded row size in bytes: whole bytes needed for the pixels with no 4-byte
    ''' alignment. Unlisted depths or a width or depth of 0 or less give 0.
    ''' </summary>
    Friend Function GetStrideSmaller(nWidth As Integer, nBitDepth As Integer) As Integer
        If nBitDepth > 0 And nWidth > 0 Then
            Select Case nBitDepth
                Case 1
                    ' 1 bpp rounds width/8 up: width 10 gives 2 bytes. The 4 bpp case below rounds
                    ' width/2 up: width 5 gives 3.
                    GetStrideSmaller = -Int(-(nWidth / 8))
                Case 4
                    GetStrideSmaller = -Int(-(nWidth / 2))
                Case 8
                    GetStrideSmaller = nWidth
                Case 16
                    GetStrideSmaller = nWidth * 2
                Case 24
                    GetStrideSmaller = 3 * nWidth
                Case 32
                    GetStrideSmaller = 4 * nWidth
                Case 48
                    GetStrideSmaller = 6 * nWidth
                Case 64
                    GetStrideSmaller = 8 * nWidth
            End Select
        End If
    End Function

    ''' <summary>
    ''' The key is trimmed before it is compared for exact, case-sensitive equality with each entry
    ''' in BlackListItems; the loop stops at the first match.
    ''' </summary>
    Friend Function IsBlackListed(sLicenseKey As String) As Boolean
        Dim BlackListItems(0) As String, i As Integer
        IsBlackListed = False
        sLicenseKey = Trim(sLicenseKey)
        For i = 0 To UBound(BlackListItems)
            If sLicenseKey = BlackListItems(i) Then
                IsBlackListed = True
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' A palette that cannot be read counts as not gray; otherwise the palette overload below
    ''' decides.
    ''' </summary>
    Friend Function HasGrayPalette(ImageID As Integer, Strict As Boolean) As Boolean
        Dim coPal As New ColorPaletteARGB
        HasGrayPalette = False
        If GetImagePaletteARGB(ImageID, coPal) = GdPictureStatus.OK Then HasGrayPalette = HasGrayPalette(coPal, Strict)
    End Function

    Friend Function HasGrayPalette256(ImageID As Integer) As Boolean
        Dim coPal As New ColorPaletteARGB
        HasGrayPalette256 = False
        ' The strict test also accepts a two-entry black/white palette, so the count check limits
        ' this to the 256-level ramp.
        If GetImagePaletteARGB(ImageID, coPal) = GdPictureStatus.OK Then HasGrayPalette256 = HasGrayPalette(coPal, True) And coPal.Count = 256
    End Function

    ''' <summary>
    ''' Strict mode accepts only two exact layouts. The first is 256 entries where entry i has red,
    ''' green and blue all equal to i. The second is 2 entries: opaque black then opaque white.
    ''' Loose mode accepts any palette whose entries each have red = green = blue, whatever the
    ''' count or order. An empty palette passes the loose test because its loop never runs.
    ''' </summary>
    Friend Function HasGrayPalette(oPalette As ColorPaletteARGB, Strict As Boolean) As Boolean
        Dim i As Integer
        If Strict Then
            ' Alpha is not examined in the 256-entry case, only the three colour channels.
            If oPalette.Count = 256 Then
                HasGrayPalette = True
                For i = 0 To oPalette.Count - 1
                    If (oPalette.Entries(i).Blue <> i Or oPalette.Entries(i).Red <> i Or oPalette.Entries(i).Green <> i) Then
                        HasGrayPalette = False
                        Exit For
                    End If
                Next
            ElseIf oPalette.Count = 2 Then
                ' In the two-entry case the order matters: white then black fails here, the layout
                ' ForcePhotometricZero swaps.
                HasGrayPalette = oPalette.Entries(0).Alpha = 255 And oPalette.Entries(0).Red = 0 And
                oPalette.Entries(0).Green = 0 And oPalette.Entries(0).Blue = 0 And
                oPalette.Entries(1).Alpha = 255 And oPalette.Entries(1).Red = 255 And
                oPalette.Entries(1).Green = 255 And oPalette.Entries(1).Blue = 255

            Else
                HasGrayPalette = False
            End If
        Else
            ' Every entry must be neutral; for example (10,10,10) passes and (10,10,11) fails, and
            ' alpha is ignored.
            HasGrayPalette = True
            For i = 0 To oPalette.Count - 1
                If (oPalette.Entries(i).Blue <> oPalette.Entries(i).Red Or oPalette.Entries(i).Green <> oPalette.Entries(i).Red) Then
                    HasGrayPalette = False
                    Exit For
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Returns True exactly for the values that ToGdipTiffCompression maps to a matching GDI+
    ''' value. Others, such as JPEG or the deflate variants, need the GdImgPlug path.
    ''' </summary>
    Friend Function HasGdipTiffCompressionSupport(Tiffcomp As TiffCompression) As Boolean
        Select Case Tiffcomp
            Case TiffCompression.TiffCompressionAUTO, TiffCompression.TiffCompressionCCITT3, TiffCompression.TiffCompressionCCITT4, TiffCompression.TiffCompressionLZW, TiffCompression.TiffCompressionRLE, TiffCompression.TiffCompressionCCITTRLEW, TiffCompression.TiffCompressionNEXT, TiffCompression.TiffCompressionTHUNDERSCAN, TiffCompression.TiffCompressionPACKBITS, TiffCompression.TiffCompressionNONE
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Each of the five run-length style inputs is written as GDI+ RLE. Values outside the
    ''' supported set fall back to LZW instead of failing.
    ''' </summary>
    Friend Function ToGdipTiffCompression(Tiffcomp As TiffCompression) As GdipTiffCompression
        Select Case Tiffcomp
            Case TiffCompression.TiffCompressionAUTO
                ToGdipTiffCompression = GdipTiffCompression.GdipTiffCompressionAUTO
            Case TiffCompression.TiffCompressionCCITT3
                ToGdipTiffCompression = GdipTiffCompression.GdipTiffCompressionCCITT3
            Case TiffCompression.TiffCompressionCCITT4
                ToGdipTiffCompression = GdipTiffCompression.GdipTiffCompressionCCITT4
            Case TiffCompression.TiffCompressionLZW
                ToGdipTiffCompression = GdipTiffCompression.GdipTiffCompressionLZW
            Case TiffCompression.TiffCompressionRLE, TiffCompression.TiffCompressionCCITTRLEW, TiffCompression.TiffCompressionNEXT, TiffCompression.TiffCompressionTHUNDERSCAN, TiffCompression.TiffCompressionPACKBITS
                ToGdipTiffCompression = GdipTiffCompression.GdipTiffCompressionRLE
            Case TiffCompression.TiffCompressionNONE
                ToGdipTiffCompression = GdipTiffCompression.GdipTiffCompressionNone
            Case Else
                ToGdipTiffCompression = GdipTiffCompression.GdipTiffCompressionLZW
        End Select
    End Function

    ''' <summary>
    ''' Maps to the GdImgPlug codec's TIFF compression. Unlike the GDI+ mapping, JPEG, OJPEG and
    ''' both deflate kinds are kept. AUTO is not listed, so it falls to LZW here.
    ''' </summary>
    Friend Function ToGdimgplugTiffCompression(Tiffcomp As TiffCompression) As Integer
        Select Case Tiffcomp
            ' Old-style and new-style JPEG both become the same TIFF_JPEG setting.
            Case TiffCompression.TiffCompressionJPEG, TiffCompression.TiffCompressionOJPEG
                ToGdimgplugTiffCompression = GDIMGPLUG_TIFF_COMP.TIFF_JPEG
            Case TiffCompression.TiffCompressionCCITT3
                ToGdimgplugTiffCompression = GDIMGPLUG_TIFF_COMP.TIFF_CCITT3
            Case TiffCompression.TiffCompressionCCITT4
                ToGdimgplugTiffCompression = GDIMGPLUG_TIFF_COMP.TIFF_CCITT4
            Case TiffCompression.TiffCompressionLZW
                ToGdimgplugTiffCompression = GDIMGPLUG_TIFF_COMP.TIFF_LZW
            Case TiffCompression.TiffCompressionRLE, TiffCompression.TiffCompressionCCITTRLEW, TiffCompression.TiffCompressionNEXT, TiffCompression.TiffCompressionTHUNDERSCAN, TiffCompression.TiffCompressionPACKBITS
                ToGdimgplugTiffCompression = GDIMGPLUG_TIFF_COMP.TIFF_RLE
            Case TiffCompression.TiffCompressionADOBEDEFLATE
                ToGdimgplugTiffCompression = GDIMGPLUG_TIFF_COMP.TIFF_ADOBE_DEFLATE
            Case TiffCompression.TiffCompressionDEFLATE
                ToGdimgplugTiffCompression = GDIMGPLUG_TIFF_COMP.TIFF_DEFLATE
            Case TiffCompression.TiffCompressionNONE
                ToGdimgplugTiffCompression = GDIMGPLUG_TIFF_COMP.TIFF_NONE
            Case Else
                ToGdimgplugTiffCompression = GDIMGPLUG_TIFF_COMP.TIFF_LZW
        End Select
    End Function

    ''' <summary>
    ''' Byte arguments keep every channel within 0 to 255, the range Color.FromArgb accepts.
    ''' </summary>
    Private Function ARGB(nAlpha As Byte, nRed As Byte, nGreen As Byte, nBlue As Byte) As Color
        ARGB = Color.FromArgb(CInt(nAlpha), CInt(nRed), CInt(nGreen), CInt(nBlue))
    End Function

    ''' <summary>
    ''' Reports where an image's pixels come from; an unknown ID gives UnknownSource. For a
    ''' multipage TIFF or GIF, a read-only container loaded from a GDI+ file reports FileSourceGdip
    ''' itself. Otherwise the answer comes from the selected page through a recursive call, and
    ''' UnknownSource is returned when no page is selected (index -1).
    ''' </summary>
    Private Function GetPixelSource(ImageID As Integer) As PixelSource
        Dim oImage As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
        If oImage Is Nothing Then Return PixelSource.UnknownSource
        If oImage.IsMultiBitmapTiff Or oImage.IsMultiBitmapGif Then
            If oImage.MultiBitmap.IsReadOnly And oImage.PixelSource = PixelSource.FileSourceGdip Then
                GetPixelSource = PixelSource.FileSourceGdip
            ElseIf oImage.MultiBitmap.IdxSelectedBitmap >= 0 Then
                GetPixelSource = GetPixelSource(oImage.MultiBitmap.SelectedBitmapID)
            Else
                GetPixelSource = PixelSource.UnknownSource
            End If
        Else
            GetPixelSource = oImage.PixelSource
        End If
    End Function

    ''' <summary>
    ''' Mirrors GetPixelSource: on a multipage container only the selected page is updated, and
    ''' nothing changes when no page is selected. The container's own PixelSource is never written
    ''' here.
    ''' </summary>
    Private Sub UpdatePixelSource(ImageID As Integer, PixelSource As PixelSource)
        Dim oImage As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
        If oImage Is Nothing Then Exit Sub
        If oImage.IsMultiBitmapTiff Or oImage.IsMultiBitmapGif Then
            If oImage.MultiBitmap.IdxSelectedBitmap >= 0 Then UpdatePixelSource(oImage.MultiBitmap.SelectedBitmapID, PixelSource)
        Else
            oImage.PixelSource = PixelSource
        End If
    End Sub

    ''' <summary>
    ''' Writes each tag to the image and picks up resolutions. The two strip tags, TagStripOffsets
    ''' and TagStripBytesCount, are skipped unless their type is Long. For IDs 283 and 282 holding a
    ''' single 8-byte rational, the two 32-bit integers are read as numerator and denominator. 300/1
    ''' gives 300 and 144/2 gives 72; the value goes to nYres for 283 and nXRes for 282. Zero or
    ''' negative parts leave the resolution unchanged.
    ''' </summary>
    Private Sub ApplyGdImgPlugTags(ImageID As Integer, ByRef Tag() As FITAG, ByRef nXRes As Single, ByRef nYres As Single)
        Dim i As Integer, sTEmp(1) As Integer, nTagID As Integer, bCanSetValue As Boolean
        For i = 0 To UBound(Tag)
            bCanSetValue = True
            nTagID = modHelper.ShortToUshort(Tag(i).ID)
            ' Only the strip tags are compared after the ShortToUshort conversion; the resolution
            ' test below uses the raw Tag(i).ID.
            If nTagID = Tags.TagStripOffsets Or nTagID = Tags.TagStripBytesCount Then
                If Tag(i).type <> TagType.TagTypeLong Then bCanSetValue = False
            End If
            If bCanSetValue Then
                TagsSetValueRef(ImageID, nTagID, Tag(i).type, Tag(i).Length, Tag(i).value, False)
                If Tag(i).ID = 283 Or Tag(i).ID = 282 Then
                    If Tag(i).Length = 8 And Tag(i).type = TagType.TagTypeRational And Tag(i).Count = 1 Then
                        ' Marshal.Copy reads 8 bytes from the tag's unmanaged value pointer,
                        ' matching the Length = 8 check.
                        Marshal.Copy(Tag(i).value, sTEmp, 0, 2)
                        If sTEmp(1) > 0 And sTEmp(0) > 0 Then
                            If Tag(i).ID = 283 Then
                                nYres = CSng(sTEmp(0)) / CSng(sTEmp(1))
                            Else
                                nXRes = CSng(sTEmp(0)) / CSng(sTEmp(1))
                            End If
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Loads a file through GDI+, with ICM colour handling when bICM is set. A TIFF or GIF with
    ''' more than one page or frame is turned into a multi-bitmap descriptor, whose read-only flag
    ''' comes from the matching option. A successful load then passes through one pixel-format
    ''' check.
    ''' </summary>
    Friend Function LoadFromFileGdiPlusCodec(sImagePath As String, ByRef ImageID As Integer, bICM As Boolean, bOpenMultipageTiffAsReadOnly As Boolean, bOpenMultipageGifAsReadOnly As Boolean) As GdPictureStatus
        Dim bIsMultiBitmap As Boolean
        Dim ImageFormat As DocumentFormat
        Dim nImageCount As Integer
        If bICM = False Then
            LoadFromFileGdiPlusCodec = CreateBitmapFromFileGdip(sImagePath, ImageID)
        Else
            LoadFromFileGdiPlusCodec = CreateBitmapFromFileICMGdip(sImagePath, ImageID)
        End If
        If LoadFromFileGdiPlusCodec = GdPictureStatus.OK Then
            ImageFormat = GetGdipImageFormat(ImageID)
        End If
        ' The page count is read only for TIFF and GIF; a single-page file of either kind stays an
        ' ordinary image.
        If ImageFormat = DocumentFormat.DocumentFormatTIFF Or ImageFormat = DocumentFormat.DocumentFormatGIF Then
            Select Case ImageFormat
                Case DocumentFormat.DocumentFormatTIFF
                    TiffGetPageCountGdip(ImageID, nImageCount)
                    bIsMultiBitmap = bOpenMultipageTiffAsReadOnly
                Case DocumentFormat.DocumentFormatGIF
                    GifGetFrameCountGdip(ImageID, nImageCount)
                    bIsMultiBitmap = bOpenMultipageGifAsReadOnly
            End Select
            If nImageCount > 1 Then
                LoadFromFileGdiPlusCodec = CreateMultiPageFromGDIPImage(bIsMultiBitmap, ImageID, ImageFormat, nImageCount, sImagePath)
            End If
        End If

        If LoadFromFileGdiPlusCodec = GdPictureStatus.OK Then
            Dim oBitmap As Bitmap = GdPictureBitmapManager.GetGdiplusBitmap(ImageID)
            If oBitmap IsNot Nothing Then
                ' A bitmap with pixel format value 8207 is converted in place to 137224, keeping
                ' tags. bKeepImageSource is False, so ImageID is updated and the Nothing passed
                ' for the output ID is never used.
                If oBitmap.PixelFormat = 8207 Then LoadFromFileGdiPlusCodec = GdPictureBitmapManager.ConvertPixelFormat(ImageID, 137224, False, Nothing, False, True)
            End If
        End If

    End Function

    ''' <summary>
    ''' Turns an already loaded GDI+ image into a multi-bitmap descriptor. All per-page arrays are
    ''' sized to nImageCount before any entry is filled. The MultiBitmapHandle is the image ID
    ''' itself, and OwnerPage numbers pages from 1. The selection index starts at -1, and selecting
    ''' page or frame 0 at the end sets the current page; that step's status is the return value.
    ''' </summary>
    Private Function CreateMultiPageFromGDIPImage(bReadOnlyOpen As Boolean, ByRef ImageID As Integer, ImageFormat As DocumentFormat, nImageCount As Integer, sImagePath As String) As GdPictureStatus
        Dim oImageDescriptor As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False),
            i As Integer, tmpVarReturn As GdPictureStatus,
            tmpArray() As Integer ' will be used to hold array values

        With oImageDescriptor
            .MultiBitmap.BitmapCount = nImageCount
            ReDim .MultiBitmap.BitmapStreams(nImageCount - 1)
            ReDim .MultiBitmap.FrameDelay(nImageCount - 1)
            ReDim .MultiBitmap.FrameDisposal(nImageCount - 1)
            ReDim .MultiBitmap.XmpField(nImageCount - 1)
            ReDim .MultiBitmap.OwnerPage(nImageCount - 1)
            Select Case ImageFormat
                Case DocumentFormat.DocumentFormatTIFF
                    .IsMultiBitmapTiff = True
                Case DocumentFormat.DocumentFormatGIF
                    ReDim tmpArray(0)
                    ' Only as many delays as there are frames are copied. A delay of 0 or less is
                    ' replaced by 25 in the loop below, and each frame's disposal is set to -1.
                    GifGetFrameDelayGdip(ImageID, tmpArray)
                    For i = 0 To tmpArray.Length - 1
                        If i < .MultiBitmap.BitmapCount Then .MultiBitmap.FrameDelay(i) = tmpArray(i)
                    Next
                    For i = 0 To nImageCount - 1
                        If .MultiBitmap.FrameDelay(i) <= 0 Then .MultiBitmap.FrameDelay(i) = 25
                        .MultiBitmap.FrameDisposal(i) = -1
                    Next
                    .MultiBitmap.LoopCount = GifGetLoopCountGdip(ImageID)
                    .MultiBitmap.UserComment = GifGetUserCommentGdip(ImageID)
                    .IsMultiBitmapGif = True
            End Select
            ' -1 marks no page selected until TiffSelectPage or GifSelectFrame below runs;
            ' GetPixelSource and UpdatePixelSource treat -1 as no page.
            .MultiBitmap.IdxSelectedBitmap = -1
            .MultiBitmap.CodecProvider = CodecProvider.CodecProviderGdiplus
            .MultiBitmap.MultiBitmapHandle = ImageID ' set the gdiplus image handle
            .MultiBitmap.IsReadOnly = bReadOnlyOpen
            For i = 0 To nImageCount - 1
                .MultiBitmap.OwnerPage(i) = i + 1 ' set the page owner
            Next

            Select Case ImageFormat
                Case DocumentFormat.DocumentFormatTIFF
                    tmpVarReturn = TiffSelectPage(ImageID, 0)
                Case DocumentFormat.DocumentFormatGIF
                    tmpVarReturn = GifSelectFrame(ImageID, 0)
            End Select
        End With
        CreateMultiPageFromGDIPImage = tmpVarReturn
    End Function

    ''' <summary>
    ''' Loads through the GdImgPlug codec, detecting the format from the file when FIF_UNKNOWN is
    ''' passed. BMP, PNG, GIF and negative format values are refused with UnknownImageFormat, and a
    ''' zero DIB handle gives GenericError. A multipage file becomes a descriptor whose
    ''' MultiBitmapHandle is the DIB handle, with page 0 selected. A single page is converted to an
    ''' image that stays attached to its DIB. In the multipage branch nothing is assigned to the
    ''' return value.
    ''' </summary>
    Private Function LoadFromFileGdImgPlugCodec(ByRef ImageID As Integer, sImagePath As String, bOpenMultipageTiffAsReadOnly As Boolean, bOpenMultipageGifAsReadOnly As Boolean, OnlyFirstPage As Boolean, thumbnail As Boolean, GdImgPlugImageFormat As GDIMGPLUG_FORMAT) As GdPictureStatus
        If GdImgPlugImageFormat = GDIMGPLUG_FORMAT.FIF_UNKNOWN Then GdImgPlugImageFormat = GDIMGPLUG_GetFileType(sImagePath)
        If GdImgPlugImageFormat <> GDIMGPLUG_FORMAT.FIF_BMP And GdImgPlugImageFormat <> GDIMGPLUG_FORMAT.FIF_PNG And GdImgPlugImageFormat <> GDIMGPLUG_FORMAT.FIF_GIF And GdImgPlugImageFormat >= 0 Then
            Dim bIsMultiBitmap As Boolean
            Dim bIsMultiBitmapGif As Boolean
            Dim nDibHandle As IntPtr = GDIMGPLUG_LoadFromFile(GdImgPlugImageFormat, sImagePath, bIsMultiBitmap, False, OnlyFirstPage, False, thumbnail)
            If nDibHandle <> Nothing Then
                Dim DocFormat As DocumentFormat = GDIMGPLUG_ImageFormatToDocumentFormat(GdImgPlugImageFormat)
                If bIsMultiBitmap Then
                    Select Case GdImgPlugImageFormat
                        Case GDIMGPLUG_FORMAT.FIF_GIF
                            bIsMultiBitmapGif = bOpenMultipageGifAsReadOnly
                        Case GDIMGPLUG_FORMAT.FIF_TIFF
                            bIsMultiBitmapGif = bOpenMultipageTiffAsReadOnly
                    End Select
                    ' bIsMultiBitmapGif holds the read-only choice for the detected format. When
                    ' read-only, the descriptor is created with source GdImgPlugDibBitmap;
                    ' otherwise with UnknownSource.
                    Dim oImageDescriptor As GdPictureBitmapDescriptor = oImgManager.CreateGdPictureBitmap(ImageID, Nothing, DocFormat, sImagePath, CInt(IIf(bIsMultiBitmapGif, PixelSource.GdImgPlugDibBitmap, PixelSource.UnknownSource)))
                    With oImageDescriptor
                        .MultiBitmap.IsReadOnly = bIsMultiBitmapGif
                        Select Case GdImgPlugImageFormat
                            Case GDIMGPLUG_FORMAT.FIF_GIF
                                .IsMultiBitmapGif = True
                            Case GDIMGPLUG_FORMAT.FIF_TIFF
                                .IsMultiBitmapTiff = True
                        End Select
                        ' The arrays are sized from the codec's page count, not from the
                        ' bIsMultiBitmap flag, so nPages must be at least 1 for the ReDim bounds
                        ' to be valid.
                        Dim nPages As Integer = GDIMGPLUG_GetPageCount(nDibHandle)
                        .MultiBitmap.BitmapCount = nPages
                        ReDim .MultiBitmap.BitmapStreams(nPages - 1)
                        ReDim .MultiBitmap.FrameDelay(nPages - 1)
                        ReDim .MultiBitmap.FrameDisposal(nPages - 1)
                        ReDim .MultiBitmap.XmpField(nPages - 1)
                        ReDim .MultiBitmap.OwnerPage(nPages - 1)
                        .MultiBitmap.IdxSelectedBitmap = -1

                        Dim i As Integer

                        If GdImgPlugImageFormat = GDIMGPLUG_FORMAT.FIF_GIF Then
                            Dim tmpArray(0) As Integer
                            GifGetFrameDelayGdimgplug(nDibHandle, nPages, tmpArray)
                            For i = 0 To tmpArray.Length - 1
                                If i < .MultiBitmap.BitmapCount Then .MultiBitmap.FrameDelay(i) = tmpArray(i)
                            Next
                            For i = 0 To nPages - 1
                                If .MultiBitmap.FrameDelay(i) <= 0 Then .MultiBitmap.FrameDelay(i) = 25
                                .MultiBitmap.FrameDisposal(i) = -1
                            Next
                        End If

                        .MultiBitmap.CodecProvider = CodecProvider.CodecProviderGdimgPlug
                        .MultiBitmap.MultiBitmapHandle = nDibHandle
                        For i = 0 To nPages - 1
                            .MultiBitmap.OwnerPage(i) = i + 1
                        Next

                        ' The page-select status is not checked, so a failed selection still
                        ' returns the unassigned result.
                        Select Case DocFormat
                            Case DocumentFormat.DocumentFormatTIFF
                                TiffSelectPage(ImageID, 0)
                            Case DocumentFormat.DocumentFormatGIF
                                GifSelectFrame(ImageID, 0)
                        End Select
                    End With
                Else
                    ' On failure the DIB is unloaded here, because no image owns it. On success it
                    ' is attached to the new image, which keeps the handle alive alongside the
                    ' image.
                    LoadFromFileGdImgPlugCodec = GdImgPlugDibToGdPictureImage(nDibHandle, ImageID, False, Nothing, True, GdImgPlugImageFormat)
                    If LoadFromFileGdImgPlugCodec <> GdPictureStatus.OK Then
                        GDIMGPLUG_Unload(nDibHandle)
                    Else
                        AttachGdImgPlugDibBitmap(ImageID, nDibHandle)
                    End If
                    ' The document format is forced whether or not the conversion succeeded.
                    ForceBitmapFormat(ImageID, DocFormat)
                End If

            Else
                LoadFromFileGdImgPlugCodec = GdPictureStatus.GenericError
            End If
        Else
            LoadFromFileGdImgPlugCodec = GdPictureStatus.UnknownImageFormat
        End If
    End Function

End Module
End Namespace
