' Adds image filters, font lookups, image attribute and resolution queries, and GIF frame
' operations to GdPictureImaging, mostly as thin wrappers over m_Filters and modMain. Every
' wrapper shares the m_Stat field: each call writes its status there, and query methods that
' return a value instead of a status leave their outcome only in m_Stat. Every filter calls
' SetRectFilter before m_Filters.ApplyFilter, because the rectangle it fills is passed straight
' into the filter call. Most GIF methods first pass a CheckLicenseImageProc gate. Frame numbers
' are 1-based at this surface, and some methods convert them to 0-based before calling modMain.
Option Explicit On

Partial Public Class GdPictureImaging

#Region "Local variables"

    ''' <summary>
    ''' Written only by GifOpenMultiFrameForWrite, as the inverse of its argument, and False until
    ''' then.
    ''' </summary>
    Private m_OpenGifMPAsReadOnly As Boolean
    ''' <summary>
    ''' Holds the unit given to FontSetUnit and returned by FontGetUnit; until FontSetUnit is called
    ''' it keeps the enum's zero value.
    ''' </summary>
    Private m_FontUnit As UnitMode

#End Region

#Region "Filters"

    ''' <summary>
    ''' Every Fx method follows the same pattern: reject ImageID 0, fill m_RectFilter, then call
    ''' ApplyFilter with a filter code, one integer argument chosen per filter, and the same
    ''' trailing constants; matrix3x3 and rColor are passed at their default values. The ApplyFilter
    ''' status is stored in m_Stat and returned.
    ''' </summary>
    Function FxEmbossMore(ByVal ImageID As Int32, ByVal BackColor As Color) As TorreZoStatus
        Dim matrix3x3 As modTypes.Matrix3x3xFilter
        Dim rColor As Double
        ' An Int32 used as a condition is True when it is nonzero, so only ID 0 takes the
        ' GenericError branch; negative IDs go on to the filter.
        If ImageID Then
            ' This must run before ApplyFilter, because m_RectFilter is passed on the next line
            ' and has to describe this image.
            SetRectFilter(ImageID)
            ' RGB packs red into the low byte as R + G*256 + B*65536, unlike Color.ToArgb; for
            ' example, R=10, G=20, B=30 gives 10 + 5120 + 1966080 = 1971210.
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.PDF_Filter_EmbossMore, ImageID, Microsoft.VisualBasic.RGB(CInt(BackColor.R), CInt(BackColor.G), CInt(BackColor.B)), m_RectFilter, matrix3x3, 0, 0.5!, 1, 0, 0, 0, rColor)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' With no colour argument, this overload always passes RGB(0, 120, 120). The overload below
    ''' passes the caller's colour to the same filter code.
    ''' </summary>
    Function FxEngrave(ByVal ImageID As Int32) As TorreZoStatus
        Dim matrix3x3 As modTypes.Matrix3x3xFilter
        Dim rColor As Double
        If ImageID Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.PDF_Filter_Engrave, ImageID, Microsoft.VisualBasic.RGB(0, 120, 120), m_RectFilter, matrix3x3, 0, 0.5!, 1, 0, 0, 0, rColor)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Identical to the one-argument FxEngrave except that the packed caller colour replaces the
    ''' fixed RGB(0, 120, 120).
    ''' </summary>
    Function FxEngrave(ByVal ImageID As Int32, ByVal BackColor As Color) As TorreZoStatus
        Dim matrix3x3 As modTypes.Matrix3x3xFilter
        Dim rColor As Double
        If ImageID Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.PDF_Filter_Engrave, ImageID, Microsoft.VisualBasic.RGB(CInt(BackColor.R), CInt(BackColor.G), CInt(BackColor.B)), m_RectFilter, matrix3x3, 0, 0.5!, 1, 0, 0, 0, rColor)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Uses the same fixed RGB(0, 120, 120) as FxEngrave, but with the EngraveMore filter code.
    ''' </summary>
    Function FxEngraveMore(ByVal ImageID As Int32) As TorreZoStatus
        Dim matrix3x3 As modTypes.Matrix3x3xFilter
        Dim rColor As Double
        If ImageID Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.PDF_Filter_EngraveMore, ImageID, Microsoft.VisualBasic.RGB(0, 120, 120), m_RectFilter, matrix3x3, 0, 0.5!, 1, 0, 0, 0, rColor)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    Function FxEngraveMore(ByVal ImageID As Int32, ByVal BackColor As Color) As TorreZoStatus
        Dim matrix3x3 As modTypes.Matrix3x3xFilter
        Dim rColor As Double
        If ImageID Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.PDF_Filter_EngraveMore, ImageID, Microsoft.VisualBasic.RGB(CInt(BackColor.R), CInt(BackColor.G), CInt(BackColor.B)), m_RectFilter, matrix3x3, 0, 0.5!, 1, 0, 0, 0, rColor)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Here the integer slot carries the plain value 1 rather than a packed colour; what it means
    ''' depends on the filter code.
    ''' </summary>
    Function FxEdgeEnhance(ByVal ImageID As Int32) As TorreZoStatus
        Dim matrix3x3 As modTypes.Matrix3x3xFilter
        Dim rColor As Double
        If ImageID Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.PDF_Filter_EdgeEnhance, ImageID, 1, m_RectFilter, matrix3x3, 0, 0.5!, 1, 0, 0, 0, rColor)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    Function FxConnectedContour(ByVal ImageID As Int32) As TorreZoStatus
        Dim matrix3x3 As modTypes.Matrix3x3xFilter
        Dim rColor As Double
        If ImageID Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.PDF_Filter_ConnectedContour, ImageID, 0, m_RectFilter, matrix3x3, 0, 0.5!, 1, 0, 0, 0, rColor)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Passes 50 in the per-filter integer slot.
    ''' </summary>
    Function FxAddNoise(ByVal ImageID As Int32) As TorreZoStatus
        Dim matrix3x3 As modTypes.Matrix3x3xFilter
        Dim rColor As Double
        If ImageID Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.PDF_Filter_AddNoise, ImageID, 50, m_RectFilter, matrix3x3, 0, 0.5!, 1, 0, 0, 0, rColor)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' The packed argument is RGB(255, 255, 255), which equals 16777215.
    ''' </summary>
    Function FxContour(ByVal ImageID As Int32) As TorreZoStatus
        Dim matrix3x3 As modTypes.Matrix3x3xFilter
        Dim rColor As Double
        If ImageID Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.PDF_Filter_Contour, ImageID, Microsoft.VisualBasic.RGB(255, 255, 255), m_RectFilter, matrix3x3, 0, 0.5!, 1, 0, 0, 0, rColor)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    Function FxRelief(ByVal ImageID As Int32) As TorreZoStatus
        Dim matrix3x3 As modTypes.Matrix3x3xFilter
        Dim rColor As Double
        If ImageID Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.PDF_Filter_Relief, ImageID, 0, m_RectFilter, matrix3x3, 0, 0.5!, 1, 0, 0, 0, rColor)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    Function FxErode(ByVal ImageID As Int32) As TorreZoStatus
        Dim matrix3x3 As modTypes.Matrix3x3xFilter
        Dim rColor As Double
        If ImageID Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.PDF_Filter_Erode, ImageID, 0, m_RectFilter, matrix3x3, 0, 0.5!, 1, 0, 0, 0, rColor)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' FxSharpen and FxSharpenMore use the same PDF_Filter_Sharpen code and differ only in the
    ''' integer argument: 2 here and 0 in FxSharpenMore.
    ''' </summary>
    Function FxSharpen(ByVal ImageID As Int32) As TorreZoStatus
        Dim matrix3x3 As modTypes.Matrix3x3xFilter
        Dim rColor As Double
        If ImageID Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.PDF_Filter_Sharpen, ImageID, 2, m_RectFilter, matrix3x3, 0, 0.5!, 1, 0, 0, 0, rColor)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    Function FxSharpenMore(ByVal ImageID As Int32) As TorreZoStatus
        Dim matrix3x3 As modTypes.Matrix3x3xFilter
        Dim rColor As Double
        If ImageID Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.PDF_Filter_Sharpen, ImageID, 0, m_RectFilter, matrix3x3, 0, 0.5!, 1, 0, 0, 0, rColor)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' FxDiffuse and FxDiffuseMore share PDF_Filter_Diffuse and differ only in the integer
    ''' argument, 6 here and 12 there.
    ''' </summary>
    Function FxDiffuse(ByVal ImageID As Int32) As TorreZoStatus
        Dim matrix3x3 As modTypes.Matrix3x3xFilter
        Dim rColor As Double
        If ImageID Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.PDF_Filter_Diffuse, ImageID, 6, m_RectFilter, matrix3x3, 0, 0.5!, 1, 0, 0, 0, rColor)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    Function FxDiffuseMore(ByVal ImageID As Int32) As TorreZoStatus
        Dim matrix3x3 As modTypes.Matrix3x3xFilter
        Dim rColor As Double
        If ImageID Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.PDF_Filter_Diffuse, ImageID, 12, m_RectFilter, matrix3x3, 0, 0.5!, 1, 0, 0, 0, rColor)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    Function FxSmooth(ByVal ImageID As Int32) As TorreZoStatus
        Dim matrix3x3 As modTypes.Matrix3x3xFilter
        Dim rColor As Double
        If ImageID Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.PDF_Filter_Smooth, ImageID, 0, m_RectFilter, matrix3x3, 0, 0.5!, 1, 0, 0, 0, rColor)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    Function FxAqua(ByVal ImageID As Int32) As TorreZoStatus
        Dim matrix3x3 As modTypes.Matrix3x3xFilter
        Dim rColor As Double
        If ImageID Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.PDF_Filter_Aqua, ImageID, 0, m_RectFilter, matrix3x3, 0, 0.5!, 1, 0, 0, 0, rColor)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Passes 3 in the per-filter integer slot.
    ''' </summary>
    Function FxPixelize(ByVal ImageID As Int32) As TorreZoStatus
        Dim matrix3x3 As modTypes.Matrix3x3xFilter
        Dim rColor As Double
        If ImageID Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.PDF_Filter_Pixelize, ImageID, 3, m_RectFilter, matrix3x3, 0, 0.5!, 1, 0, 0, 0, rColor)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    Function FxGrayscale(ByVal ImageID As Int32) As TorreZoStatus
        Dim matrix3x3 As modTypes.Matrix3x3xFilter
        Dim rColor As Double
        If ImageID Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.PDF_Filter_Grayscale, ImageID, 0, m_RectFilter, matrix3x3, 0, 0.5!, 1, 0, 0, 0, rColor)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Delegates to the three-argument overload with PalWeight 15. That is the same value the
    ''' overload substitutes for any PalWeight below 1.
    ''' </summary>
    Function FxBlackNWhite(ByVal ImageID As Int32, ByVal Mode As BitonalReduction) As TorreZoStatus
        Return FxBlackNWhite(ImageID, Mode, 15)
    End Function

    Function FxBlackNWhite(ByVal ImageID As Int32, ByVal Mode As BitonalReduction, ByVal PalWeight As Int32) As TorreZoStatus
        Dim matrix3x3 As modTypes.Matrix3x3xFilter
        Dim rColor As Double
        If ImageID Then
            ' Values below 1 are replaced, so 0 or -5 both become 15. No upper limit is applied.
            If PalWeight < 1 Then PalWeight = 15
            SetRectFilter(ImageID)
            Select Case Mode
                ' NearestColor makes exactly the call that FxBlackNWhiteT(ImageID, 128) makes: the
                ' Direct filter with mid-gray RGB(128, 128, 128).
                Case BitonalReduction.NearestColor
                    m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.PDF_Filter_BlackNWhite_Direct, ImageID, Microsoft.VisualBasic.RGB(128, 128, 128), m_RectFilter, matrix3x3, 0, 0.5!, 1, 0, 0, 0, rColor)
                Case BitonalReduction.OrderedDither
                    ' OrderedDither passes 0 in the integer slot, so PalWeight has no effect in
                    ' this mode.
                    m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.PDF_Filter_BlackNWhite_OrderedDither, ImageID, 0, m_RectFilter, matrix3x3, 0, 0.5!, 1, 0, 0, 0, rColor)
                Case BitonalReduction.Burke
                    ' Only the Burke, Stucki and FloydSteinberg cases forward PalWeight to the
                    ' filter.
                    m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.PDF_Filter_BlackNWhite_Burke, ImageID, PalWeight, m_RectFilter, matrix3x3, 0, 0.5!, 1, 0, 0, 0, rColor)
                Case BitonalReduction.Stucki
                    m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.PDF_Filter_BlackNWhite_Stucki, ImageID, PalWeight, m_RectFilter, matrix3x3, 0, 0.5!, 1, 0, 0, 0, rColor)
                Case BitonalReduction.FloydSteinberg
                    m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.PDF_Filter_BlackNWhite_FloydSteinberg, ImageID, PalWeight, m_RectFilter, matrix3x3, 0, 0.5!, 1, 0, 0, 0, rColor)
            End Select
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    Function FxBlackNWhiteT(ByVal ImageID As Int32, ByVal Threshold As Int32) As TorreZoStatus
        Dim matrix3x3 As modTypes.Matrix3x3xFilter
        Dim rColor As Double
        If ImageID Then
            ' The threshold is clamped to 1..254 before packing: 0 becomes 1, 300 becomes 254, and
            ' 128 is kept.
            If Threshold < 1 Then
                Threshold = 1
            End If
            If Threshold > 254 Then
                Threshold = 254
            End If
            SetRectFilter(ImageID)
            ' The threshold is packed into all three channels. For 128 that gives 128 + 32768 +
            ' 8388608 = 8421504.
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.PDF_Filter_BlackNWhite_Direct, ImageID, Microsoft.VisualBasic.RGB(Threshold, Threshold, Threshold), m_RectFilter, matrix3x3, 0, 0.5!, 1, 0, 0, 0, rColor)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

#End Region

#Region "Fonts"

    Public Sub FontSetUnit(ByVal UnitMode As UnitMode)
        m_FontUnit = UnitMode
    End Sub

    Public Function FontGetUnit() As UnitMode
        Return m_FontUnit
    End Function

    ''' <summary>
    ''' Counts the families in System.Drawing.FontFamily.Families, which is read fresh on every
    ''' call.
    ''' </summary>
    Function FontGetCount() As Int32
        Return System.Drawing.FontFamily.Families.Length
    End Function

    ''' <summary>
    ''' FontNo is 1-based. FontNo 1 reads Families(0), and FontNo equal to FontGetCount() reads the
    ''' last family.
    ''' </summary>
    Function FontGetName(ByVal FontNo As Int32) As String
        Dim Font As String = ""
        ' Out-of-range numbers return the empty string. `And` does not short-circuit, so
        ' FontGetCount still runs when FontNo is 0 or negative.
        If FontNo > 0 And FontNo <= FontGetCount() Then
            Font = System.Drawing.FontFamily.Families(FontNo - 1).Name
        End If
        Return Font
    End Function

    Function FontIsStyleAvailable(ByVal FontName As String, ByVal FontStyle As FontStyle) As Boolean
        ' The function's own return variable is passed to modMain to receive the answer, and the
        ' status goes to m_Stat. If that call does not set the variable, the result is False.
        m_Stat = modMain.FontIsStyleAvailable(FontName, FontStyle, FontIsStyleAvailable)
    End Function

#End Region

#Region "Image attributes"

    Function GetWidth(ByVal ImageID As Int32) As Int32
        ' GetWidth and GetHeight return through their own return variables. When the lookup fails,
        ' the caller must read m_Stat to tell a real 0 from a failure.
        m_Stat = modMain.GetWidth(ImageID, GetWidth)
    End Function

    Function GetHeight(ByVal ImageID As Int32) As Int32
        m_Stat = modMain.GetHeight(ImageID, GetHeight)
    End Function

    ''' <summary>
    ''' Height in pixels divided by vertical resolution. For example, 3000 px at 300 dpi gives 10.0.
    ''' A failed lookup or a resolution of 0 or below leaves the result at 0.
    ''' </summary>
    Function GetHeightInches(ByVal ImageID As Int32) As Double
        Dim height As Int32
        Dim hResolution As Single
        m_Stat = modMain.GetHeight(ImageID, height)
        If m_Stat = TorreZoStatus.OK Then
            m_Stat = modMain.GetVerticalResolution(ImageID, hResolution)
            If (m_Stat = TorreZoStatus.OK) AndAlso (hResolution > 0) Then
                ' In VB `/` always divides in floating point, so fractions are kept: 2550 / 300
                ' gives 8.5.
                GetHeightInches = height / hResolution
            End If
        End If
    End Function

    ''' <summary>
    ''' Width divides by the horizontal resolution, although the local is named vResolution. For
    ''' example, 2480 px at 200 dpi gives 12.4.
    ''' </summary>
    Function GetWidthInches(ByVal ImageID As Int32) As Double
        Dim vResolution As Single
        Dim width As Int32
        m_Stat = modMain.GetWidth(ImageID, width)
        If m_Stat = TorreZoStatus.OK Then
            m_Stat = modMain.GetHorizontalResolution(ImageID, vResolution)
            If (m_Stat = TorreZoStatus.OK) AndAlso (vResolution > 0) Then
                GetWidthInches = width / vResolution
            End If
        End If
    End Function

    Function GetImageFormat(ByVal ImageID As Int32) As DocumentFormat
        ' Unlike its neighbours, this method does not update m_Stat.
        Return modMain.GetDescriptorImageFormat(ImageID)
    End Function

    Function GetPixelFormat(ByVal ImageID As Int32) As System.Drawing.Imaging.PixelFormat
        m_Stat = modMain.GetImagePixelFormat(ImageID, GetPixelFormat)
    End Function

    Function GetImageColorSpace(ByVal ImageID As Int32) As ImageColorSpace
        m_Stat = modMain.GetImageColorSpace(ImageID, GetImageColorSpace)
    End Function

    Function GetBitDepth(ByVal ImageID As Int32) As Int32
        m_Stat = modMain.GetBitDepth(ImageID, GetBitDepth)
    End Function

    ''' <summary>
    ''' Returns TiffCompressionNONE unless a tag with ID TagCompression is found, in which case that
    ''' tag's value string is converted to the enum.
    ''' </summary>
    Function GetTiffCompression(ByVal ImageID As Int32) As TiffCompression
        GetTiffCompression = TiffCompression.TiffCompressionNONE
        ' Tag indexes are 1-based. When TagCount is 0 the loop body never runs and the default
        ' stays.
        For nCount As Int32 = 1 To Me.TagCount(ImageID)
            If Me.TagGetID(ImageID, nCount) = Tags.TagCompression Then
                ' Val reads the leading number in the string and yields 0 if there is none. The
                ' loop does not stop at a match, so the last matching tag decides.
                GetTiffCompression = CType(Val(Me.TagGetValueString(ImageID, nCount)), TiffCompression)
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns False when the pixel format lookup fails, so a False result is only meaningful when
    ''' m_Stat is OK. IsPixelFormatHasAlpha follows the same rule.
    ''' </summary>
    Function IsPixelFormatIndexed(ByVal ImageID As Int32) As Boolean
        Dim pixelFormat As System.Drawing.Imaging.PixelFormat
        m_Stat = modMain.GetImagePixelFormat(ImageID, pixelFormat)
        If m_Stat = TorreZoStatus.OK Then
            IsPixelFormatIndexed = modMain.IsPixelFormatIndexed(pixelFormat)
        End If
    End Function

    Function IsPixelFormatHasAlpha(ByVal ImageID As Int32) As Boolean
        Dim pixelFormat As System.Drawing.Imaging.PixelFormat
        m_Stat = modMain.GetImagePixelFormat(ImageID, pixelFormat)
        If m_Stat = TorreZoStatus.OK Then
            IsPixelFormatHasAlpha = modMain.IsPixelFormatHasAlpha(pixelFormat)
        End If
    End Function

#End Region

#Region "Image resolution"

    ''' <summary>
    ''' Like GetWidth, the resolution comes back through the return variable, and the status is left
    ''' in m_Stat.
    ''' </summary>
    Function GetHorizontalResolution(ByVal ImageID As Int32) As Single
        m_Stat = modMain.GetHorizontalResolution(ImageID, GetHorizontalResolution)
    End Function

    Function GetVerticalResolution(ByVal ImageID As Int32) As Single
        m_Stat = modMain.GetVerticalResolution(ImageID, GetVerticalResolution)
    End Function

    ''' <summary>
    ''' The current vertical resolution is read first so that SetResolution keeps it. That read
    ''' overwrites m_Stat, which SetResolution then replaces.
    ''' </summary>
    Function SetHorizontalResolution(ByVal ImageID As Int32, ByVal HorizontalResolution As Single) As TorreZoStatus
        If ImageID Then
            m_Stat = modMain.SetResolution(ImageID, HorizontalResolution, Me.GetVerticalResolution(ImageID), False)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Mirrors SetHorizontalResolution: the current horizontal value is read and passed back
    ''' unchanged.
    ''' </summary>
    Function SetVerticalResolution(ByVal ImageID As Int32, ByVal VerticalResolution As Single) As TorreZoStatus
        If ImageID Then
            m_Stat = modMain.SetResolution(ImageID, Me.GetHorizontalResolution(ImageID), VerticalResolution, False)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

#End Region

#Region "GIF methods"

    ''' <summary>
    ''' Indexed images get the colour set in their palette, and all others go through
    ''' SetTransparencyColor. A failed pixel-format lookup gives False and so takes the non-palette
    ''' path.
    ''' </summary>
    Function GifSetTransparency(ByVal ImageID As Int32, ByVal TransparentColor As Color) As TorreZoStatus
        If Me.IsPixelFormatIndexed(ImageID) Then
            Me.PaletteSetTransparentColor(ImageID, TransparentColor)
        Else
            Me.SetTransparencyColor(ImageID, TransparentColor)
        End If
        ' Returns the shared m_Stat field rather than the setter's own return value.
        Return m_Stat
    End Function

    ''' <summary>
    ''' License failure returns 0 with InvalidLicense in m_Stat. A file that already loads as an
    ''' editable multi-frame GIF is returned under its own ID. Any other file is converted, and the
    ''' loaded image is disposed after the conversion attempt, so the caller holds only the
    ''' returned ID.
    ''' </summary>
    Function GifCreateMultiFrameFromFile(ByVal FilePath As String) As Int32
        If CheckLicenseImageProc() = False Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return 0
        End If
        Dim ID As Int32
        ' If loading fails, nothing is assigned to the return variable, so the function returns 0
        ' and m_Stat holds the load status.
        m_Stat = modMain.LoadFromFile(ID, FilePath, False, False, True, Nothing, False, False)
        If m_Stat = TorreZoStatus.OK Then
            If Me.GifIsEditableMultiFrame(ID) = True Then
                Return ID
            Else
                ' The conversion runs before DisposeImage because it reads from the loaded image,
                ' which is disposed straight afterwards.
                GifCreateMultiFrameFromFile = Me.GifCreateMultiFrameFromTorreZoImage(ID)
                modMain.DisposeImage(ID)
            End If
        End If
    End Function

    ''' <summary>
    ''' After the license gate, modMain.GifCreateFromImage writes the new ID into the return
    ''' variable and its status into m_Stat.
    ''' </summary>
    Function GifCreateMultiFrameFromTorreZoImage(ByVal ImageID As Int32) As Int32
        If CheckLicenseImageProc() = False Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return 0
        End If
        m_Stat = modMain.GifCreateFromImage(ImageID, GifCreateMultiFrameFromTorreZoImage)
    End Function

    Function GifGetLoopCount(ByVal ImageID As Int32) As Int32
        If CheckLicenseImageProc() = False Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return 0
        End If
        Return modMain.GifGetLoopCount(ImageID)
    End Function

    Function GifSetLoopCount(ByVal ImageID As Int32, ByVal LoopCount As Int32) As TorreZoStatus
        If CheckLicenseImageProc() = False Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return TorreZoStatus.OK
        End If
        Return modMain.GifSetLoopCount(ImageID, LoopCount)
    End Function

    Function GifSelectFrame(ByVal ImageID As Int32, ByVal Frame As Int32) As TorreZoStatus
        If modMain.GifIsMultiBitmapGif(ImageID) Then
            ' Converts the 1-based Frame to modMain's 0-based index, so frame 1 selects index 0.
            ' Images that are not multi-frame GIFs get UnsupportedImageFormat instead.
            m_Stat = modMain.GifSelectFrame(ImageID, Frame - 1)
        Else
            m_Stat = TorreZoStatus.UnsupportedImageFormat
        End If
        Return m_Stat
    End Function

    Function GifGetFrameTime(ByVal ImageID As Int32, ByVal Frame As Int32) As Int32
        If CheckLicenseImageProc() = False Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return 0
        End If
        ' Starts as a one-element array that GifGetFrameDelay is given to fill with the per-frame
        ' delays.
        Dim frameDelay(0) As Int32
        m_Stat = modMain.GifGetFrameDelay(ImageID, frameDelay)
        ' Frame 3 reads frameDelay(2). When Frame is below 1 the result stays 0, but `And` still
        ' evaluates the size check first.
        If (modHelper.ArraySize1DInteger(frameDelay) >= (Frame - 1)) And Frame >= 1 Then
            GifGetFrameTime = frameDelay(Frame - 1)
        End If
        ' Releases the delay array once the requested value has been copied out.
        Erase frameDelay
    End Function

    Function GifSetFrameTime(ByVal ImageID As Int32, ByVal Frame As Int32, ByVal FrameTime As Int32) As TorreZoStatus
        If CheckLicenseImageProc() = False Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return TorreZoStatus.OK
        End If
        ' Frame is forwarded without the minus-one conversion that GifSelectFrame applies.
        Return modMain.GifSetFrameTime(ImageID, Frame, FrameTime)
    End Function

    Function GifSetFrameDisposal(ByVal ImageID As Int32, ByVal Frame As Int32, ByVal FrameDisposal As Int32) As TorreZoStatus
        ' Unlike the neighbouring setters, this one has no license gate and passes straight to
        ' modMain.
        Return modMain.GifSetFrameDisposal(ImageID, Frame, FrameDisposal)
    End Function

    Function GifGetFrameCount(ByVal ImageID As Int32) As Int32
        m_Stat = modMain.GifGetFrameCount(ImageID, GifGetFrameCount)
    End Function

    Function GifGetCurrentFrame(ByVal ImageID As Int32) As Int32
        ' Converts modMain's 0-based selection back to the 1-based numbering, so a selected index
        ' 0 reports frame 1.
        Return modMain.GifGetSelectedFrame(ImageID) + 1
    End Function

    Function GifIsMultiFrame(ByVal ImageID As Int32) As Boolean
        Return modMain.GifIsMultiBitmapGif(ImageID)
    End Function

    ''' <summary>
    ''' Editability is a stricter check than GifIsMultiFrame: deleting and saving require it, while
    ''' GifSelectFrame only needs the multi-frame check.
    ''' </summary>
    Function GifIsEditableMultiFrame(ByVal ImageID As Int32) As Boolean
        Return modMain.GifIsEditableMultiBitmapGif(ImageID)
    End Function

    Function GifDeleteFrame(ByVal ImageID As Int32, ByVal Frame As Int32) As TorreZoStatus
        If Not (CheckLicenseImageProc()) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        ' After the license gate, only editable multi-frame GIFs reach modMain.GifDeleteFrame. Any
        ' other image gets UnsupportedImageFormat.
        If modMain.GifIsEditableMultiBitmapGif(ImageID) Then
            m_Stat = modMain.GifDeleteFrame(ImageID, Frame)
        Else
            m_Stat = TorreZoStatus.UnsupportedImageFormat
        End If
        Return m_Stat
    End Function

    Sub GifOpenMultiFrameForWrite(ByVal WriteAccess As Boolean)
        ' The value is stored inverted: passing True stores False in m_OpenGifMPAsReadOnly.
        Me.m_OpenGifMPAsReadOnly = Not WriteAccess
    End Sub

    Function GifSaveMultiFrameToFile(ByVal ImageID As Int32, ByVal FilePath As String) As TorreZoStatus
        If Not (CheckLicenseImageProc()) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        ' Only editable multi-frame GIFs are saved. Anything else returns UnsupportedImageFormat
        ' without writing a file.
        If modMain.GifIsEditableMultiBitmapGif(ImageID) Then
            m_Stat = modMain.GifSave(ImageID, FilePath)
        Else
            m_Stat = TorreZoStatus.UnsupportedImageFormat
        End If
        Return m_Stat
    End Function

    Function GifAppendFrameFromFile(ByVal ImageID As Int32, ByVal FilePath As String) As TorreZoStatus
        If Not (CheckLicenseImageProc()) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        ' Inserting at frame count + 1 places the new frame after the last one, so a 4-frame GIF
        ' gets it at position 5. GifGetFrameCount overwrites m_Stat before the insert runs.
        Return GifInsertFrameFromFile(ImageID, GifGetFrameCount(ImageID) + 1, FilePath)
    End Function

#End Region

End Class
