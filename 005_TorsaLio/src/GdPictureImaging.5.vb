' Exposes image filters as methods on GdPictureImaging, and every method follows the same pattern:
' reset the status, check the image ID with GdPictureBitmapManager, run any parameter checks, then
' call SetRectFilter and pass a filter code and one integer setting to m_Filters.ApplyFilter. The
' outcome is written to the shared m_Stat field and also returned, so the return value and the
' stored status always match. An invalid image ID gives InvalidParameter without reaching
' ApplyFilter. Some methods also clamp or range-check their setting or require a 1-bit image, and
' they return early before SetRectFilter runs.
Imports TorsaLio.FiltersLibImports
Imports System.Drawing.Imaging
Imports System.Runtime.CompilerServices
Imports TorsaLio.FiltersLibImports.modFiltersDll.GdPictureFilter


Partial Public NotInheritable Class GdPictureImaging


#Region "GdPictureImaging Declarations"
#End Region


    ''' <summary>
    ''' Runs the FIRE filter with a setting of 0 over the region SetRectFilter prepares for this
    ''' image.
    ''' </summary>
    Public Function FxFire(ByVal ImageID As Integer) As GdPictureStatus
        ' Runs before any check so that every exit path, including early returns in the other
        ' methods, starts from the reset status.
        resetStatus()
        Dim matrix3x3 As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            ' SetRectFilter comes right before ApplyFilter because m_RectFilter is a shared field;
            ' skipping or reordering it would pass a region left over from an earlier call,
            ' possibly for another image.
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(FIRE, ImageID, 0, m_RectFilter, matrix3x3)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Passes Left, Top and Radius as trailing arguments after three zero placeholders, with 0 as
    ''' the main setting; none of them is range-checked here, so any limits are applied inside
    ''' ApplyFilter.
    ''' </summary>
    Public Function FxHalo(ByVal ImageID As Integer, ByVal Left As Integer, ByVal Top As Integer, ByVal Radius As Integer) As GdPictureStatus
        resetStatus()
        Dim matrix3x3 As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(HALO, ImageID, 0, m_RectFilter, matrix3x3, 0, 0, 0, Left, Top, Radius)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Takes no settings and passes 0, so the REDEYES filter covers only the region from
    ''' SetRectFilter with whatever defaults ApplyFilter uses.
    ''' </summary>
    Public Function FxRedEyesCorrection(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        Dim matrix3x3 As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(REDEYES, ImageID, 0, m_RectFilter, matrix3x3)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Clamps SoftenValue to 1..100 instead of rejecting it, so 0 becomes 1, 250 becomes 100 and 37
    ''' passes unchanged; the clamp runs only after the ID check, so a bad ID still returns
    ''' InvalidParameter.
    ''' </summary>
    Public Function FxSoften(ByVal ImageID As Integer, ByVal SoftenValue As Integer) As GdPictureStatus
        resetStatus()
        Dim matrix3x3 As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            If SoftenValue < 1 Then SoftenValue = 1
            If SoftenValue > 100 Then SoftenValue = 100
            m_Stat = m_Filters.ApplyFilter(SOFTEN, ImageID, SoftenValue, m_RectFilter, matrix3x3)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Passes 0 as the setting; FxDespeckleMore follows the same pattern with a different filter
    ''' code.
    ''' </summary>
    Public Function FxDespeckle(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        Dim matrix3x3 As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(DESPECKLE, ImageID, 0, m_RectFilter, matrix3x3)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Accepts only 1-bit images; any other depth returns UnsupportedPixelFormat before
    ''' SetRectFilter, so m_RectFilter is left as it was.
    ''' </summary>
    Public Function FxBitonalDespeckle(ByVal ImageID As Integer, ByVal FixText As Boolean) As GdPictureStatus
        resetStatus()
        Dim matrix3x3 As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            Dim bitDepth As Integer = GetBitDepth(ImageID)
            If bitDepth <> 1 Then
                m_Stat = GdPictureStatus.UnsupportedPixelFormat
                Return m_Stat
            End If
            SetRectFilter(ImageID)
            ' IIf returns Object, so CInt converts the result; FixText reaches ApplyFilter as 1
            ' for True and 0 for False.
            m_Stat = m_Filters.ApplyFilter(BITONALDESPECKLE, ImageID, CInt(IIf(FixText, 1, 0)), m_RectFilter, matrix3x3)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Same bit-depth gate and FixText encoding as FxBitonalDespeckle, but uses the
    ''' BITONALDESPECKLEMORE code.
    ''' </summary>
    Public Function FxBitonalDespeckleMore(ByVal ImageID As Integer, ByVal FixText As Boolean) As GdPictureStatus
        resetStatus()
        Dim matrix3x3 As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            Dim bitDepth As Integer = GetBitDepth(ImageID)
            If bitDepth <> 1 Then
                m_Stat = GdPictureStatus.UnsupportedPixelFormat
                Return m_Stat
            End If
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(BITONALDESPECKLEMORE, ImageID, CInt(IIf(FixText, 1, 0)), m_RectFilter, matrix3x3)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function


    ''' <summary>
    ''' Accepts KernelSize from 1 to 60 inclusive. A value outside that range returns the same
    ''' InvalidParameter as a bad image ID, so a caller cannot tell the two failures apart from the
    ''' status.
    ''' </summary>
    Public Function FxMedian(ByVal ImageID As Integer, ByVal KernelSize As Integer) As GdPictureStatus
        resetStatus()
        Dim matrix3x3 As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            ' Or evaluates both comparisons. That is harmless here because each side is a plain
            ' integer test.
            If KernelSize < 1 Or KernelSize > 60 Then
                m_Stat = GdPictureStatus.InvalidParameter
                Return m_Stat
            End If
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(MEDIAN, ImageID, KernelSize, m_RectFilter, matrix3x3)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' KernelSize must be at least 2 and at most half the shorter image side, using integer
    ''' division. For a 300x101 image the bound is 101\2 = 50, so 2..50 is accepted. For an image
    ''' with a side under 4 pixels the bound is 1 or less, so every KernelSize is rejected.
    ''' </summary>
    Public Function FxGaussian(ByVal ImageID As Integer, ByVal KernelSize As Integer) As GdPictureStatus
        resetStatus()
        Dim matrix3x3 As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            If KernelSize < 2 Then
                m_Stat = GdPictureStatus.InvalidParameter
                Return m_Stat
            End If
            Dim minValue As Integer
            ' Reads the current width and height at call time, so the bound follows the image as
            ' it is now, for example after an earlier resize.
            minValue = Math.Min(GetWidth(ImageID), GetHeight(ImageID))
            If KernelSize > minValue \ 2 Then
                m_Stat = GdPictureStatus.InvalidParameter
                Return m_Stat
            End If
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(GAUSSIAN_2, ImageID, KernelSize, m_RectFilter, matrix3x3)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Radius is the main setting, while Amount (a Double) and Threshold follow three zero
    ''' placeholders; none of them is validated here.
    ''' </summary>
    Public Function FxUnsharpMask(ByVal ImageID As Integer, ByVal Radius As Integer, ByVal Amount As Double, ByVal Threshold As Integer) As GdPictureStatus
        resetStatus()
        Dim matrix3x3 As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(UNSHARPEN, ImageID, Radius, m_RectFilter, matrix3x3, 0, 0, 0, Amount, Threshold)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Uses the same two bounds as FxGaussian: KernelSize of at least 2 and at most Min(width,
    ''' height) \ 2.
    ''' </summary>
    Public Function FxMax(ByVal ImageID As Integer, ByVal KernelSize As Integer) As GdPictureStatus
        resetStatus()
        Dim matrix3x3 As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            If KernelSize < 2 Then
                m_Stat = GdPictureStatus.InvalidParameter
                Return m_Stat
            End If
            Dim minValue As Integer
            minValue = Math.Min(GetWidth(ImageID), GetHeight(ImageID))
            ' For a 64x64 image this allows 2..32. Rejection returns InvalidParameter before
            ' SetRectFilter, so m_RectFilter keeps its earlier value.
            If KernelSize > minValue \ 2 Then
                m_Stat = GdPictureStatus.InvalidParameter
                Return m_Stat
            End If
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(MAX, ImageID, KernelSize, m_RectFilter, matrix3x3)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Same validation as FxMax and FxGaussian, but with the MIN filter code; changing the bounds
    ''' in one of these methods does not change the others.
    ''' </summary>
    Public Function FxMin(ByVal ImageID As Integer, ByVal KernelSize As Integer) As GdPictureStatus
        resetStatus()
        Dim matrix3x3 As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            If KernelSize < 2 Then
                m_Stat = GdPictureStatus.InvalidParameter
                Return m_Stat
            End If
            Dim minValue As Integer
            minValue = Math.Min(GetWidth(ImageID), GetHeight(ImageID))
            If KernelSize > minValue \ 2 Then
                m_Stat = GdPictureStatus.InvalidParameter
                Return m_Stat
            End If
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(MIN, ImageID, KernelSize, m_RectFilter, matrix3x3)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Despeckles with the DESPECKLEMORE code and a setting of 0, without the bit-depth gate the
    ''' bitonal variants apply.
    ''' </summary>
    Public Function FxDespeckleMore(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        Dim matrix3x3 As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(DESPECKLEMORE, ImageID, 0, m_RectFilter, matrix3x3)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' This overload passes the packed value of ARGB(0, 120, 120), so it behaves like the Color
    ''' overload called with that same color.
    ''' </summary>
    Public Function FxEmboss(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        Dim matrix3x3 As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(EMBOSS, ImageID, ARGB(0, 120, 120).ToArgb(), m_RectFilter, matrix3x3)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Color.ToArgb packs the caller's color into one 32-bit Integer, which is how the color fits
    ''' the single integer setting of ApplyFilter.
    ''' </summary>
    Public Function FxEmboss(ByVal ImageID As Integer, ByVal BackColor As Color) As GdPictureStatus
        resetStatus()
        Dim matrix3x3 As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(EMBOSS, ImageID, BackColor.ToArgb(), m_RectFilter, matrix3x3)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Uses the EMBOSS_2 code with the same default color as FxEmboss.
    ''' </summary>
    Public Function FxEmbossMore(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        Dim matrix3x3 As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(EMBOSS_2, ImageID, ARGB(0, 120, 120).ToArgb(), m_RectFilter, matrix3x3)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Caller-supplied color version of FxEmbossMore, packed with ToArgb like FxEmboss.
    ''' </summary>
    Public Function FxEmbossMore(ByVal ImageID As Integer, ByVal BackColor As Color) As GdPictureStatus
        resetStatus()
        Dim matrix3x3 As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(EMBOSS_2, ImageID, BackColor.ToArgb(), m_RectFilter, matrix3x3)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Uses the ENGRAVE code with the default color ARGB(0, 120, 120) packed into the setting.
    ''' </summary>
    Public Function FxEngrave(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        Dim matrix3x3 As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(ENGRAVE, ImageID, ARGB(0, 120, 120).ToArgb(), m_RectFilter, matrix3x3)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Same as FxEngrave with a caller color, packed into the integer setting by ToArgb.
    ''' </summary>
    Public Function FxEngrave(ByVal ImageID As Integer, ByVal BackColor As Color) As GdPictureStatus
        resetStatus()
        Dim matrix3x3 As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(ENGRAVE, ImageID, BackColor.ToArgb(), m_RectFilter, matrix3x3)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Uses the ENGRAVE_2 code with the same default color as the other parameterless emboss and
    ''' engrave overloads.
    ''' </summary>
    Public Function FxEngraveMore(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        Dim matrix3x3 As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(ENGRAVE_2, ImageID, ARGB(0, 120, 120).ToArgb(), m_RectFilter, matrix3x3)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Caller-supplied color version of FxEngraveMore.
    ''' </summary>
    Public Function FxEngraveMore(ByVal ImageID As Integer, ByVal BackColor As Color) As GdPictureStatus
        resetStatus()
        Dim matrix3x3 As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(ENGRAVE_2, ImageID, BackColor.ToArgb(), m_RectFilter, matrix3x3)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Always passes a fixed setting of 1; this method has no way to change it.
    ''' </summary>
    Public Function FxEdgeEnhance(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        Dim matrix3x3 As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(EDGE_ENHANCE, ImageID, 1, m_RectFilter, matrix3x3)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Passes 0 as the setting, with no bit-depth check before the CONNECTEDCONTOUR filter.
    ''' </summary>
    Public Function FxConnectedContour(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        Dim matrix3x3 As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(CONNECTEDCONTOUR, ImageID, 0, m_RectFilter, matrix3x3)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' The noise setting is fixed at 50, so every call uses the same setting.
    ''' </summary>
    Public Function FxAddNoise(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        Dim matrix3x3 As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(NOISE, ImageID, 50, m_RectFilter, matrix3x3)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Passes the packed value of ARGB(255, 255, 255) as the setting and, unlike the emboss and
    ''' engrave methods, has no overload that accepts a color.
    ''' </summary>
    Public Function FxContour(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        Dim matrix3x3 As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(EXTRACT_CONTOUR, ImageID, ARGB(255, 255, 255).ToArgb(), m_RectFilter, matrix3x3)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Passes 0 as the setting for the RELIEF filter.
    ''' </summary>
    Public Function FxRelief(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        Dim matrix3x3 As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(RELIEF, ImageID, 0, m_RectFilter, matrix3x3)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Passes 0, so the ERODE filter uses no caller settings.
    ''' </summary>
    Public Function FxErode(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        Dim matrix3x3 As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(ERODE, ImageID, 0, m_RectFilter, matrix3x3)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' The sharpen setting is fixed at 2, so callers cannot adjust the strength through this
    ''' method.
    ''' </summary>
    Public Function FxSharpen(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        Dim matrix3x3 As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(SHARPEN, ImageID, 2, m_RectFilter, matrix3x3)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

End Class
