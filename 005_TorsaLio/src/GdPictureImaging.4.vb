' Runs image-processing operations on images identified by integer IDs, reporting every outcome
' through the shared m_Stat field, which each method resets first and returns last. Most effects
' call SetRectFilter to fill m_RectFilter and then hand the image, a scalar and that rectangle to
' m_Filters.ApplyFilter, so the rectangle must be set before the filter runs. The bitmap routines
' (flood fill, blob, hole punch, form drop-out) instead take a GDI bitmap handle from the image,
' run a native or Win32 routine on it, copy the handle's pixels back into the image buffer and
' release the handle. Line removal works directly on the image's scan buffer and handles vertical
' lines by rotating the image, running the horizontal pass and rotating back.
Imports System.Security.Permissions
Imports TorsaLio.FiltersLibImports
Imports TorsaLio.GDPictureDLLImports
Imports TorsaLio.PDFLibImports

Partial Public NotInheritable Class GdPictureImaging

#Region "Private Members"

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Checks the license before the image ID, so an unlicensed call returns InvalidLicense even
    ''' for an invalid ID; then runs the bitonal erode filter over the current filter rectangle with
    ''' a scalar of -1.0.
    ''' </summary>
    Public Function FxBitonalErode4(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        If Not CheckLicenseImageProc() Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If
        If Not Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = GdPictureStatus.InvalidParameter
            Return m_Stat
        End If

        ' ApplyFilter reads m_RectFilter, so this must run before the filter call or a rectangle
        ' left over from an earlier image would be used.
        SetRectFilter(ImageID)

        ' A freshly constructed matrix is passed; no kernel values are set here.
        Dim MatrixDefault As New Matrix3x3xFilter
        m_Stat = m_Filters.ApplyFilter(GdPictureFilter.fBitonalMorphoErode4, ImageID, -1.0, m_RectFilter, MatrixDefault, 0, 0, 0)

        Return m_Stat
    End Function

    ''' <summary>
    ''' Same license, validation and rectangle sequence as FxBitonalErode4, but applies the vertical
    ''' bitonal dilate filter with a scalar of -2.0.
    ''' </summary>
    Public Function FxBitonalDilateV(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        If Not CheckLicenseImageProc() Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If
        If Not Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = GdPictureStatus.InvalidParameter
            Return m_Stat
        End If

        SetRectFilter(ImageID)

        Dim MatrixDefault As New Matrix3x3xFilter

        m_Stat = m_Filters.ApplyFilter(GdPictureFilter.fBitonalMorphoDilateV, ImageID, -2.0, m_RectFilter, MatrixDefault, 0, 0, 0)

        Return m_Stat
    End Function

    ''' <summary>
    ''' Unpacks a packed ARGB integer into a Color; for example &amp;HFFFF0000 gives R=255, G=0,
    ''' B=0. The alpha byte is later ignored because only R, G and B reach the brush.
    ''' </summary>
    Public Function FloodFill(ByVal ImageID As Integer, ByVal XStart As Integer, ByVal YStart As Integer, ByVal FillColor As Integer) As GdPictureStatus
        resetStatus()
        Return FloodFill(ImageID, XStart, YStart, Color.FromArgb(FillColor))
    End Function

    ''' <summary>
    ''' Fills the region around (XStart, YStart) that has the start pixel's colour, using GDI on a
    ''' memory DC. Images that are neither 24 nor 32 bits per pixel are first converted to 24bpp in
    ''' place, so the caller's image keeps the new depth afterwards.
    ''' </summary>
    Public Function FloodFill(ByVal ImageID As Integer, ByVal XStart As Integer, ByVal YStart As Integer,
                              ByVal FillColor As Color) As GdPictureStatus
        resetStatus()
        CheckLicenseDocumentImaging()

        Dim Hdc, Hbrush, Hbitmap As IntPtr
        Dim BitmapDepth As Integer

        BitmapDepth = GetBitDepth(ImageID)

        ' For example an 8bpp or 1bpp image is converted, while a 32bpp image is filled at its own
        ' depth.
        If ((BitmapDepth <> 24) And (BitmapDepth <> 32)) Then
            ConvertTo24BppRGB(ImageID)
        End If

        ' Any non-OK status at this point ends the call before a DC or bitmap handle exists, so
        ' nothing needs releasing.
        If m_Stat <> GdPictureStatus.OK Then
            Return m_Stat
        End If

        ' Passing Nothing asks for a memory DC compatible with the screen; without a DC there is
        ' nothing to select the bitmap into.
        Hdc = CreateCompatibleDC(Nothing)
        If Hdc = Nothing Then
            m_Stat = GdPictureStatus.InvalidParameter
            Return m_Stat
        End If

        Hbitmap = GetHBitmapFromGdPictureImage(ImageID)
        ' The DC is deleted before returning so it does not leak; the returned status is whatever
        ' m_Stat holds.
        If Hbitmap = Nothing Then
            DeleteDC(Hdc)
            Return m_Stat
        End If

        ' Selecting the bitmap makes GetPixel and ExtFloodFill read and write this bitmap's
        ' pixels.
        SelectObject(Hdc, Hbitmap)

        If m_Stat = GdPictureStatus.OK Then

            ' ExtFloodFill paints with the brush currently selected in the DC, so the new brush is
            ' selected and the previous one kept for restoring.
            Hbrush = CreateSolidBrush(RGB(FillColor.R, FillColor.G, FillColor.B))
            Dim OldBrush As IntPtr = SelectObject(Hdc, Hbrush)

            ' Fill type 1 is the Win32 surface mode: the fill spreads over every connected pixel
            ' matching the colour read at the start point. A start point outside the bitmap makes
            ' the call fail, which is reported as Win32Error.
            If Not (ExtFloodFill(Hdc, XStart, YStart, GetPixel(Hdc, XStart, YStart), 1) = 1) Then
                m_Stat = GdPictureStatus.Win32Error
            End If

            ' The old brush is put back before the new one is deleted, since a brush still
            ' selected into a DC should not be deleted.
            SelectObject(Hdc, OldBrush)
            DeleteObject(Hbrush)
            DeleteDC(Hdc)

            If m_Stat = GdPictureStatus.OK Then
                ' The fill was drawn into the bitmap handle, so its pixels are written back into
                ' the image's buffer, and only when the fill succeeded.
                GDPICTUREFILTERS_HBitmapBitsToImg(Hbitmap, GetBits(ImageID), GetWidth(ImageID), GetHeight(ImageID),
                                                  GetBitDepth(ImageID), GetStride(ImageID))
            End If

            ReleaseHBitmap(Hbitmap)
        Else
            ' Status went bad after selection, so the DC and handle are released without drawing.
            DeleteDC(Hdc)
            ReleaseHBitmap(Hbitmap)
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' Uses the left margin as the default hole-punch location.
    ''' </summary>
    Public Function RemoveHolePunch(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        Return RemoveHolePunch(ImageID, HolePunchMargins.MarginLeft)
    End Function

    ''' <summary>
    ''' Works only on 1bpp images; the four size bounds and the mode go unchanged to the native blob
    ''' remover, which edits the bitmap handle.
    ''' </summary>
    Public Function RemoveBlob(ByVal ImageID As Integer, ByVal MinBlobWidth As Integer, ByVal MinBlobHeight As Integer, ByVal MaxBlobWidth As Integer,
                          ByVal MaxBlobHeight As Integer, ByVal Mode As BlobRemoveMode) As GdPictureStatus
        resetStatus()
        If Not CheckLicenseImageProc() Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If
        Dim BitmapDepth As Integer
        Dim Hbitmap As IntPtr

        BitmapDepth = GetBitDepth(ImageID)
        If BitmapDepth <> 1 Then
            m_Stat = GdPictureStatus.UnsupportedPixelFormat
            Return m_Stat
        End If

        Hbitmap = GetHBitmapFromGdPictureImage(ImageID)
        If Hbitmap = Nothing Then
            Return m_Stat
        End If

        If m_Stat = GdPictureStatus.OK Then
            m_Stat = GDPICTUREFILTERS_RemoveBlob(Hbitmap, MinBlobWidth, MinBlobHeight, MaxBlobWidth, MaxBlobHeight, Mode)
        End If

        ' The copy-back and release run whatever status the native call returned, so once a handle
        ' exists it is freed on every path.
        GDPICTUREFILTERS_HBitmapBitsToImg(Hbitmap, GetBits(ImageID), GetWidth(ImageID), GetHeight(ImageID), 1, GetStride(ImageID))
        ReleaseHBitmap(Hbitmap)

        Return m_Stat
    End Function

    ''' <summary>
    ''' Same 1bpp-only handle pattern as RemoveBlob, passing the chosen margin to the native
    ''' hole-punch remover.
    ''' </summary>
    Public Function RemoveHolePunch(ByVal ImageID As Integer, ByVal Margins As HolePunchMargins) As GdPictureStatus
        resetStatus()
        If Not CheckLicenseImageProc() Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If
        Dim BitmapDepth As Integer
        Dim Hbitmap As IntPtr

        BitmapDepth = GetBitDepth(ImageID)
        If BitmapDepth <> 1 Then
            m_Stat = GdPictureStatus.UnsupportedPixelFormat
            Return m_Stat
        End If

        Hbitmap = GetHBitmapFromGdPictureImage(ImageID)
        If Hbitmap = Nothing Then
            Return m_Stat
        End If

        If m_Stat = GdPictureStatus.OK Then
            m_Stat = GDPICTUREFILTERS_RemoveHolePunch(Hbitmap, Margins)
        End If

        GDPICTUREFILTERS_HBitmapBitsToImg(Hbitmap, GetBits(ImageID), GetWidth(ImageID), GetHeight(ImageID), 1, GetStride(ImageID))
        ReleaseHBitmap(Hbitmap)

        Return m_Stat
    End Function

    ''' <summary>
    ''' Compares the image with a template of identical size, both reduced to 1bpp bitmaps, and lets
    ''' the native routine drop the template's form content from the image; the result is copied
    ''' back into ImageID.
    ''' </summary>
    Public Function FormDropOut(ByVal ImageID As Integer, ByVal TemplateID As Integer, ByVal UseGapCorrection As Boolean) As GdPictureStatus
        resetStatus()

        If Not CheckLicenseImageProc() Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If

        Dim Hbitmap1, Hbitmap2 As IntPtr
        Dim ImgHeight As Integer = GetHeight(ImageID)
        Dim ImgWidth As Integer = GetWidth(ImageID)
        Dim TemplateHeight As Integer = GetHeight(TemplateID)
        Dim TemplateWidth As Integer = GetWidth(TemplateID)

        ' Dimensions must match exactly, e.g. 800x600 against 800x601 returns InvalidParameter; a
        ' zero height or width is rejected too.
        If ImgHeight <> TemplateHeight Or ImgHeight = 0 Then
            m_Stat = GdPictureStatus.InvalidParameter
            Return m_Stat
        End If
        If ImgWidth <> TemplateWidth Or ImgWidth = 0 Then
            m_Stat = GdPictureStatus.InvalidParameter
            Return m_Stat
        End If

        ' Starting both handles as Nothing lets the release checks at the end tell which handles
        ' were actually created.
        Hbitmap1 = Nothing
        Hbitmap2 = Nothing

        ' Asks the native layer whether form drop-out accepts the image's current pixel format; if
        ' not, the image is converted to 24bpp in place before binarising.
        Dim HasPixelFormat As Boolean = GDPICTUREFILTERS_HasNativePixelFormatSupport(GdPictureFilter.fFormDropOut,
                                                                    GDPICTUREFILTERS_GetFilterPixelFormat(ImageID))

        If Not HasPixelFormat Then
            ConvertTo24BppRGB(ImageID)
        End If

        If m_Stat = GdPictureStatus.OK Then
            If GetBitDepth(ImageID) = 1 Then
                Hbitmap1 = GetHBitmapFromGdPictureImage(ImageID)
            Else
                Dim PtrImage As Integer
                ' Produces a temporary 1bpp copy whose ID lands in PtrImage; the handle is taken
                ' from it and the temporary image released at once, so only the handle lives on.
                m_Stat = Get1BppATInternal(ImageID, PtrImage, 10)
                If m_Stat = GdPictureStatus.OK Then
                    Hbitmap1 = GetHBitmapFromGdPictureImage(PtrImage)
                    ReleaseGdPictureImage(PtrImage)
                End If
            End If

            If m_Stat = GdPictureStatus.OK Then

                ' The template goes through the same path; its own pixels are not written back.
                If GetBitDepth(TemplateID) = 1 Then
                    Hbitmap2 = GetHBitmapFromGdPictureImage(TemplateID)
                Else
                    Dim PtrImage As Integer
                    m_Stat = Get1BppATInternal(TemplateID, PtrImage, 10)
                    If m_Stat = GdPictureStatus.OK Then
                        Hbitmap2 = GetHBitmapFromGdPictureImage(PtrImage)
                        ReleaseGdPictureImage(PtrImage)
                    End If
                End If

                If m_Stat = GdPictureStatus.OK Then
                    ' IIf returns an Object, so CInt turns the flag into the 1 or 0 the native
                    ' call expects.
                    m_Stat = GDPICTUREFILTERS_FormDropOut(Hbitmap1, Hbitmap2, CInt(IIf(UseGapCorrection, 1, 0)))
                    If m_Stat = GdPictureStatus.OK Then
                        GDPICTUREFILTERS_HBitmapBitsToImg(Hbitmap1, GetBits(ImageID), GetWidth(ImageID), GetHeight(ImageID),
                                                         GetBitDepth(ImageID), GetStride(ImageID))
                    End If
                End If
            End If

            ' Handles are freed here for every path after the conversion step, including when the
            ' second binarisation failed.
            If Hbitmap1 <> Nothing Then
                ReleaseHBitmap(Hbitmap1)
            End If
            If Hbitmap2 <> Nothing Then
                ReleaseHBitmap(Hbitmap2)
            End If
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' Unlike the bitonal filters, no license check runs here; the factor is widened to Double and
    ''' passed as the filter's scalar.
    ''' </summary>
    Public Function FxTwirl(ByVal ImageID As Integer, ByVal Factor As Single) As GdPictureStatus
        resetStatus()
        If Not Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = GdPictureStatus.InvalidParameter
            Return m_Stat
        End If

        SetRectFilter(ImageID)

        Dim MatrixDefault As New Matrix3x3xFilter
        m_Stat = m_Filters.ApplyFilter(GdPictureFilter.fTwirl, ImageID, CDbl(Factor), m_RectFilter, MatrixDefault)

        Return m_Stat
    End Function

    Public Function FxSwirl(ByVal ImageID As Integer, ByVal Factor As Single) As GdPictureStatus
        resetStatus()
        If Not Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = GdPictureStatus.InvalidParameter
            Return m_Stat
        End If

        SetRectFilter(ImageID)

        Dim MatrixDefault As New Matrix3x3xFilter
        m_Stat = m_Filters.ApplyFilter(GdPictureFilter.fSwirl, ImageID, CDbl(Factor), m_RectFilter, MatrixDefault)

        Return m_Stat
    End Function

    ''' <summary>
    ''' Applies the mirror filter with a zero scalar over the current filter rectangle.
    ''' </summary>
    Public Function FxMirrorRounded(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        If Not Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = GdPictureStatus.InvalidParameter
            Return m_Stat
        End If

        SetRectFilter(ImageID)

        Dim MatrixDefault As New Matrix3x3xFilter
        m_Stat = m_Filters.ApplyFilter(GdPictureFilter.fMirror, ImageID, 0.0, m_RectFilter, MatrixDefault)

        Return m_Stat
    End Function

    ''' <summary>
    ''' The trailing values are passed height first, then width; for example FxhWaves(id, 10, 4)
    ''' passes 4.0 and then 10.0.
    ''' </summary>
    Public Function FxhWaves(ByVal ImageID As Integer, ByVal WidthWave As Integer, ByVal HeightWave As Integer) As GdPictureStatus
        resetStatus()
        If Not Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = GdPictureStatus.InvalidParameter
            Return m_Stat
        End If

        SetRectFilter(ImageID)

        Dim MatrixDefault As New Matrix3x3xFilter
        m_Stat = m_Filters.ApplyFilter(GdPictureFilter.fWavesH, ImageID, 0.0, m_RectFilter, MatrixDefault, 0, 0, 0, CDbl(HeightWave), CDbl(WidthWave))

        Return m_Stat
    End Function

    ''' <summary>
    ''' Here the order is width first, then height, the reverse of FxhWaves.
    ''' </summary>
    Public Function FxvWaves(ByVal ImageID As Integer, ByVal WidthWave As Integer, ByVal HeightWave As Integer) As GdPictureStatus
        resetStatus()
        If Not Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = GdPictureStatus.InvalidParameter
            Return m_Stat
        End If

        SetRectFilter(ImageID)

        Dim MatrixDefault As New Matrix3x3xFilter
        m_Stat = m_Filters.ApplyFilter(GdPictureFilter.fWavesV, ImageID, 0.0, m_RectFilter, MatrixDefault, 0, 0, 0, CDbl(WidthWave), CDbl(HeightWave))

        Return m_Stat
    End Function

    ''' <summary>
    ''' Applies the blur filter with a zero scalar over the current filter rectangle.
    ''' </summary>
    Public Function FxBlur(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        If Not Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = GdPictureStatus.InvalidParameter
            Return m_Stat
        End If

        SetRectFilter(ImageID)

        Dim MatrixDefault As New Matrix3x3xFilter
        m_Stat = m_Filters.ApplyFilter(GdPictureFilter.fBlur, ImageID, 0.0, m_RectFilter, MatrixDefault)

        Return m_Stat
    End Function

    ''' <summary>
    ''' Removes straight lines from a 1bpp image in place, with GoTo endRoutine as the single exit.
    ''' Orientation is tested bit by bit, so a value with both flags runs the horizontal pass and
    ''' then the vertical pass.
    ''' </summary>
    Public Function RemoveLines(ByVal ImageID As Integer, ByVal Orientation As LineRemoveOrientation) As GdPictureStatus
        resetStatus()
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
        End If

        If m_Stat <> GdPictureStatus.OK Then
            GoTo endRoutine
        End If

        If Not Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = GdPictureStatus.InvalidParameter
            GoTo endRoutine
        End If

        Dim BitmapDepth As Integer
        BitmapDepth = GetBitDepth(ImageID)
        If BitmapDepth <> 1 Then
            m_Stat = GdPictureStatus.UnsupportedPixelFormat
        End If
        If m_Stat <> GdPictureStatus.OK Then
            GoTo endRoutine
        End If

        SetRectFilter(ImageID)

        Dim Height, Width As Integer
        Dim ScanData As IntPtr
        Dim stride As Integer

        If (Orientation And LineRemoveOrientation.Horizontal) = LineRemoveOrientation.Horizontal Then
            Globals.GdPictureBitmapManager.GetHeight(ImageID, Height)
            Globals.GdPictureBitmapManager.GetWidth(ImageID, Width)
            ' The native routine edits the pixels through this scan pointer, so no copy-back is
            ' needed afterwards.
            m_Stat = Globals.GdPictureBitmapManager.GetScan0(ImageID, ScanData, False)
            If m_Stat = GdPictureStatus.OK Then
                Globals.GdPictureBitmapManager.GetImageStride(ImageID, stride)
                ' This overload passes 1 followed by zeroed tuning values, while the other
                ' overload passes 0 with the caller's values; the rectangle goes in as left, top,
                ' right, bottom.
                m_Stat = GDPICTUREFILTERS_LineRemoval(ScanData, 1, 0, 0, 0, 0, 0, 0, 0, Width, Height, BitmapDepth, stride, m_RectFilter.LeftRect, m_RectFilter.Top, m_RectFilter.RightRect, m_RectFilter.Bottom)
            End If
        End If
        If m_Stat <> GdPictureStatus.OK Then
            GoTo endRoutine
        End If

        If (Orientation And LineRemoveOrientation.Vertical) = LineRemoveOrientation.Vertical Then
            ' Rotating by 90 degrees turns vertical lines into horizontal ones so the same routine
            ' can remove them; Width and Height are re-read because they swap.
            m_Stat = Rotate(ImageID, RotateFlipType.Rotate90FlipNone)
            If m_Stat <> GdPictureStatus.OK Then
                GoTo endRoutine
            End If

            Globals.GdPictureBitmapManager.GetHeight(ImageID, Height)
            Globals.GdPictureBitmapManager.GetWidth(ImageID, Width)
            m_Stat = Globals.GdPictureBitmapManager.GetScan0(ImageID, ScanData, False)
            If m_Stat = GdPictureStatus.OK Then
                Globals.GdPictureBitmapManager.GetImageStride(ImageID, stride)
                ' The rectangle is remapped for the rotated image: with a rotated width of 200,
                ' Top 20 and Bottom 50, the first value is 200 - 20 - 50 = 130, followed by
                ' LeftRect, Bottom and RightRect.
                m_Stat = GDPICTUREFILTERS_LineRemoval(ScanData, 1, 0, 0, 0, 0, 0, 0, 0, Width, Height, BitmapDepth, stride,
                                                      Width - m_RectFilter.Top - m_RectFilter.Bottom, m_RectFilter.LeftRect, m_RectFilter.Bottom, m_RectFilter.RightRect)
                ' Rotating by 270 degrees restores the original orientation; its status is not
                ' stored, so m_Stat keeps the line-removal result.
                Rotate(ImageID, RotateFlipType.Rotate270FlipNone)
            End If

        End If

endRoutine:

        Return m_Stat
    End Function

    ''' <summary>
    ''' Same two-pass flow as the simpler overload, but the gap, thickness, length and interception
    ''' limits come from the caller, along with the broken-character reconnection flag sent as 1 or
    ''' 0; the values 10 and -1 are fixed.
    ''' </summary>
    Public Function RemoveLines(ByVal ImageID As Integer, ByVal Orientation As LineRemoveOrientation, ByVal MaxLineGap As Integer,
                                ByVal MaxLineThickness As Integer, ByVal MinLineLength As Integer, ByVal MaxInterception As Integer, ByVal ReConnectBrokenCharacters As Boolean) As GdPictureStatus
        resetStatus()

        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            GoTo endRoutine
        End If

        If Not Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = GdPictureStatus.InvalidParameter
            GoTo endRoutine
        End If

        Dim BitmapDepth As Integer
        BitmapDepth = GetBitDepth(ImageID)
        If BitmapDepth <> 1 Then
            m_Stat = GdPictureStatus.UnsupportedPixelFormat
        End If
        If m_Stat <> GdPictureStatus.OK Then
            GoTo endRoutine
        End If

        SetRectFilter(ImageID)

        Dim Height, Width As Integer
        Dim ScanData As IntPtr
        Dim stride As Integer

        If (Orientation And LineRemoveOrientation.Horizontal) = LineRemoveOrientation.Horizontal Then
            Globals.GdPictureBitmapManager.GetHeight(ImageID, Height)
            Globals.GdPictureBitmapManager.GetWidth(ImageID, Width)
            m_Stat = Globals.GdPictureBitmapManager.GetScan0(ImageID, ScanData, False)
            If m_Stat = GdPictureStatus.OK Then
                Globals.GdPictureBitmapManager.GetImageStride(ImageID, stride)
                m_Stat = GDPICTUREFILTERS_LineRemoval(ScanData, 0, MaxLineGap, MaxLineThickness, MinLineLength, MaxInterception, 10, -1, CInt(IIf(ReConnectBrokenCharacters, 1, 0)),
                                                      Width, Height, BitmapDepth, stride, m_RectFilter.LeftRect, m_RectFilter.Top, m_RectFilter.RightRect, m_RectFilter.Bottom)
            End If
        End If
        If m_Stat <> GdPictureStatus.OK Then
            GoTo endRoutine
        End If

        ' The vertical pass uses the same rotate, remap and rotate-back sequence as the simpler
        ' overload.
        If (Orientation And LineRemoveOrientation.Vertical) = LineRemoveOrientation.Vertical Then
            m_Stat = Rotate(ImageID, RotateFlipType.Rotate90FlipNone)
            If m_Stat <> GdPictureStatus.OK Then
                GoTo endRoutine
            End If

            Globals.GdPictureBitmapManager.GetHeight(ImageID, Height)
            Globals.GdPictureBitmapManager.GetWidth(ImageID, Width)
            m_Stat = Globals.GdPictureBitmapManager.GetScan0(ImageID, ScanData, False)
            If m_Stat = GdPictureStatus.OK Then
                Globals.GdPictureBitmapManager.GetImageStride(ImageID, stride)
                m_Stat = GDPICTUREFILTERS_LineRemoval(ScanData, 0, MaxLineGap, MaxLineThickness, MinLineLength, MaxInterception, 10, -1, CInt(IIf(ReConnectBrokenCharacters, 1, 0)),
                                                      Width, Height, BitmapDepth, stride, Width - m_RectFilter.Top - m_RectFilter.Bottom, m_RectFilter.LeftRect, m_RectFilter.Bottom, m_RectFilter.RightRect)
                Rotate(ImageID, RotateFlipType.Rotate270FlipNone)
            End If

        End If

endRoutine:

        Return m_Stat
    End Function

    ''' <summary>
    ''' The rolling-ball size becomes the filter's scalar and the light-background flag is passed as
    ''' 1 or 0 in a later slot.
    ''' </summary>
    Public Function FxSubtractBackground(ByVal ImageID As Integer, ByVal RollingBallSize As Integer, ByVal LightBackground As Boolean) As GdPictureStatus
        resetStatus()
        If Not Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = GdPictureStatus.InvalidParameter
            Return m_Stat
        End If

        SetRectFilter(ImageID)

        Dim MatrixDefault As New Matrix3x3xFilter
        m_Stat = m_Filters.ApplyFilter(GdPictureFilter.fSubtractBackground, ImageID, CDbl(RollingBallSize), m_RectFilter, MatrixDefault, 0, 0, 0, CInt(IIf(LightBackground, 1, 0)))

        Return m_Stat
    End Function

    ''' <summary>
    ''' Applies the scan-line filter with a zero scalar over the current filter rectangle.
    ''' </summary>
    Public Function FxScanLine(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        If Not Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = GdPictureStatus.InvalidParameter
            Return m_Stat
        End If

        SetRectFilter(ImageID)

        Dim MatrixDefault As New Matrix3x3xFilter
        m_Stat = m_Filters.ApplyFilter(GdPictureFilter.fScanLine, ImageID, 0.0, m_RectFilter, MatrixDefault)

        Return m_Stat
    End Function

    Public Function FxSepia(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        If Not Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = GdPictureStatus.InvalidParameter
            Return m_Stat
        End If

        SetRectFilter(ImageID)

        Dim MatrixDefault As New Matrix3x3xFilter
        ' Uses the colorize filter with fixed values 0.5, 0.25 and 1.0; the last two match
        ' FxColorize with Saturation 25 and Luminosity 100.
        m_Stat = m_Filters.ApplyFilter(GdPictureFilter.fColorize, ImageID, 0.0, m_RectFilter, MatrixDefault, 0.5F, 0.25F, 1.0F)

        Return m_Stat
    End Function

    Public Function FxColorize(ByVal ImageID As Integer, ByVal Hue As Single, ByVal Saturation As Single, ByVal Luminosity As Single) As GdPictureStatus
        resetStatus()
        If Not Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = GdPictureStatus.InvalidParameter
            Return m_Stat
        End If

        SetRectFilter(ImageID)

        Dim MatrixDefault As New Matrix3x3xFilter
        ' Hue is scaled by 2.4 and rounded by CInt (to the nearest integer, halves to even),
        ' passed through RotateH40 and divided by 40; Saturation and Luminosity are divided by
        ' 100, so 50 and 100 become 0.5 and 1.0.
        m_Stat = m_Filters.ApplyFilter(GdPictureFilter.fColorize, ImageID, 0.0, m_RectFilter, MatrixDefault, RotateH40(CInt(2.4 * Hue)) / 40.0F, CSng(Saturation / 100), CSng(Luminosity / 100))

        Return m_Stat
    End Function

    ''' <summary>
    ''' Applies the general dilate filter with a zero scalar; unlike FxBitonalDilateV it has no
    ''' license check.
    ''' </summary>
    Public Function FxDilate(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        If Not Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = GdPictureStatus.InvalidParameter
            Return m_Stat
        End If

        SetRectFilter(ImageID)

        Dim MatrixDefault As New Matrix3x3xFilter
        m_Stat = m_Filters.ApplyFilter(GdPictureFilter.fDilate, ImageID, 0.0, m_RectFilter, MatrixDefault)

        Return m_Stat
    End Function

    ''' <summary>
    ''' Applies contrast stretching over the current filter rectangle with a zero scalar.
    ''' </summary>
    Public Function FxStretchContrast(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        If Not Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = GdPictureStatus.InvalidParameter
            Return m_Stat
        End If

        SetRectFilter(ImageID)

        Dim MatrixDefault As New Matrix3x3xFilter
        m_Stat = m_Filters.ApplyFilter(GdPictureFilter.fStretchContrast, ImageID, 0.0, m_RectFilter, MatrixDefault)

        Return m_Stat
    End Function

    ''' <summary>
    ''' Applies intensity equalisation over the current filter rectangle with a zero scalar.
    ''' </summary>
    Public Function FxEqualizeIntensity(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        If Not Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = GdPictureStatus.InvalidParameter
            Return m_Stat
        End If

        SetRectFilter(ImageID)

        Dim MatrixDefault As New Matrix3x3xFilter
        m_Stat = m_Filters.ApplyFilter(GdPictureFilter.fEqualizeIntensity, ImageID, 0.0, m_RectFilter, MatrixDefault)

        Return m_Stat
    End Function

    ''' <summary>
    ''' Inverts the image within the current filter rectangle; the zero scalar and default matrix
    ''' are passed only to fill ApplyFilter's arguments.
    ''' </summary>
    Public Function FxNegative(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        If Not Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = GdPictureStatus.InvalidParameter
            Return m_Stat
        End If

        SetRectFilter(ImageID)

        Dim MatrixDefault As New Matrix3x3xFilter
        m_Stat = m_Filters.ApplyFilter(GdPictureFilter.fNegative, ImageID, 0.0, m_RectFilter, MatrixDefault)

        Return m_Stat
    End Function

#End Region

End Class
