' Wraps the shared bitmap manager (Globals.GdPictureBitmapManager) and the m_Filters filter engine
' behind an ID-based API for filters, font queries, image metadata, resolution, GIF frame editing
' and image release or cloning. Most methods first call resetStatus, then do their work and record
' the outcome in m_Stat. Value-returning getters hand back the value and leave the status in
' m_Stat, so callers must read m_Stat afterwards to tell a real zero from a failure. Filter
' methods check the ID, call SetRectFilter for the image, then pass m_RectFilter to ApplyFilter.
' GIF frame numbers at this API are 1-based wherever the code shifts them, and most GIF operations
' require CheckLicenseImageProc to succeed.
Imports System.ComponentModel
Imports TorsaLio.CursorsLibImports.modCursorsDll

Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Drawing.Printing


Imports System.Runtime.InteropServices.ComTypes

Imports TorsaLio.FiltersLib

Imports TorsaLio.FiltersLibImports

Imports System.Windows.Forms.Form

Imports System.IO
Imports TorsaLio.PDFLibNet


Imports TorsaLio.GPhoto

Partial Public NotInheritable Class GdPictureImaging
    Implements IDisposable


    ''' <summary>
    ''' Applies the sharpen-more filter in place with the shared argument set used by most filters
    ''' here: third argument 0, the m_RectFilter rectangle, an unassigned Matrix3x3xFilter, then 0,
    ''' 0.5F, 1 and four zeros; returns InvalidParameter for an unknown ID, otherwise the
    ''' ApplyFilter status.
    ''' </summary>
    Public Function FxSharpenMore(ByVal ImageID As Integer) As GdPictureStatus

        '' Error checking
        Me.resetStatus()

        '' Definitions
        Dim Matrix3x3xFilter As modTypes.Matrix3x3xFilter

        '' Code
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then

            ' SetRectFilter is given this image before ApplyFilter reads m_RectFilter, so the
            ' rectangle passed on the next line is prepared for the same image.
            Me.SetRectFilter(ImageID)

            ' Matrix3x3xFilter is passed just as declared; nothing in this method assigns it.
            Me.m_Stat = Me.m_Filters.ApplyFilter(GdPictureFilter.FilterSharpenMore, ImageID, 0, Me.m_RectFilter, Matrix3x3xFilter, 0, 0.5F, 1, 0, 0, 0, 0)

        Else

            ' An unknown ID never reaches SetRectFilter or the filter engine.
            Me.m_Stat = GdPictureStatus.InvalidParameter

        End If

        Return Me.m_Stat

    End Function
    ''' <summary>
    ''' Same flow as FxSharpenMore but with the diffuse filter and 6 as the third argument.
    ''' </summary>
    Public Function FxDiffuse(ByVal ImageID As Integer) As GdPictureStatus

        '' Error checking
        Me.resetStatus()

        '' Definitions
        Dim Matrix3x3xFilter As modTypes.Matrix3x3xFilter

        '' Code
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then

            Me.SetRectFilter(ImageID)

            ' FxDiffuseMore runs this same filter with 12 in this position; these two values are
            ' the only difference between the two methods.
            Me.m_Stat = Me.m_Filters.ApplyFilter(GdPictureFilter.FilterDiffuse, ImageID, 6, Me.m_RectFilter, Matrix3x3xFilter, 0, 0.5F, 1, 0, 0, 0, 0)

        Else

            Me.m_Stat = GdPictureStatus.InvalidParameter

        End If

        Return Me.m_Stat

    End Function
    ''' <summary>
    ''' Identical to FxDiffuse except that the third ApplyFilter argument is 12 instead of 6.
    ''' </summary>
    Public Function FxDiffuseMore(ByVal ImageID As Integer) As GdPictureStatus

        '' Error checking
        Me.resetStatus()

        '' Definitions
        Dim Matrix3x3xFilter As modTypes.Matrix3x3xFilter

        '' Code
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then

            Me.SetRectFilter(ImageID)

            Me.m_Stat = Me.m_Filters.ApplyFilter(GdPictureFilter.FilterDiffuse, ImageID, 12, Me.m_RectFilter, Matrix3x3xFilter, 0, 0.5F, 1, 0, 0, 0, 0)

        Else

            Me.m_Stat = GdPictureStatus.InvalidParameter

        End If

        Return Me.m_Stat

    End Function
    ''' <summary>
    ''' Smoothing filter with the shared argument set and 0 as the third argument.
    ''' </summary>
    Public Function FxSmooth(ByVal ImageID As Integer) As GdPictureStatus

        '' Error checking
        Me.resetStatus()

        '' Definitions
        Dim Matrix3x3xFilter As modTypes.Matrix3x3xFilter

        '' Code
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then

            Me.SetRectFilter(ImageID)

            Me.m_Stat = Me.m_Filters.ApplyFilter(GdPictureFilter.FilterSmooth, ImageID, 0, Me.m_RectFilter, Matrix3x3xFilter, 0, 0.5F, 1, 0, 0, 0, 0)

        Else

            Me.m_Stat = GdPictureStatus.InvalidParameter

        End If

        Return Me.m_Stat

    End Function
    ''' <summary>
    ''' Aqua stylize filter with the shared argument set and 0 as the third argument.
    ''' </summary>
    Public Function FxAqua(ByVal ImageID As Integer) As GdPictureStatus

        '' Error checking
        Me.resetStatus()

        '' Definitions
        Dim Matrix3x3xFilter As modTypes.Matrix3x3xFilter

        '' Code
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then

            Me.SetRectFilter(ImageID)

            Me.m_Stat = Me.m_Filters.ApplyFilter(GdPictureFilter.FilterStylize_Aqua, ImageID, 0, Me.m_RectFilter, Matrix3x3xFilter, 0, 0.5F, 1, 0, 0, 0, 0)

        Else

            Me.m_Stat = GdPictureStatus.InvalidParameter

        End If

        Return Me.m_Stat

    End Function
    ''' <summary>
    ''' Makes the keyed colour range transparent: ensures the image has an alpha channel, clamps
    ''' Variation, then runs the chroma-key filter with Component, MinKeyValue and Variation in the
    ''' last numeric arguments.
    ''' </summary>
    Public Function fxRemoveBackgroundChromaKey(ByVal ImageID As Integer, ByVal Component As ColorKey, ByVal Variation As Integer, ByVal MinKeyValue As Integer) As GdPictureStatus

        '' Error checking
        Me.resetStatus()

        '' Definitions
        Dim Matrix3x3xFilter As modTypes.Matrix3x3xFilter

        '' Code
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then

            Me.SetRectFilter(ImageID)

            ' IsPixelFormatHasAlpha resets m_Stat and stores the pixel-format query result there;
            ' only when that image lacks alpha is it converted to 32bpp ARGB, and the conversion
            ' status replaces m_Stat.
            If Me.IsPixelFormatHasAlpha(ImageID) = False Then Me.m_Stat = Globals.GdPictureBitmapManager.ConvertPixelFormat(ImageID, System.Drawing.Imaging.PixelFormat.Format32bppArgb, False, 0, True, True)

            ' Variation is clamped to 0..512, so -5 becomes 0 and 600 becomes 512 before it
            ' reaches the filter.
            If Variation < 0 Then Variation = 0
            If Variation > 512 Then Variation = 512

            ' This single check covers both the pixel-format query and the conversion, because
            ' whichever ran last left its status in m_Stat; a failed conversion skips the filter
            ' and that failure is returned.
            If Me.m_Stat = GdPictureStatus.OK Then

                ' Unlike the other filters, the 0.5F and 1 slots are passed as 0 here and the last
                ' four arguments carry Component, MinKeyValue, Variation and 0.
                Me.m_Stat = Me.m_Filters.ApplyFilter(GdPictureFilter.FilterChromaKeyer, ImageID, 0, Me.m_RectFilter, Matrix3x3xFilter, 0, 0, 0, Component, MinKeyValue, Variation, 0)

            End If

        Else

            Me.m_Stat = GdPictureStatus.InvalidParameter

        End If

        Return Me.m_Stat

    End Function
    ''' <summary>
    ''' Pixelize filter with the shared argument set and 3 as the third argument.
    ''' </summary>
    Public Function FxPixelize(ByVal ImageID As Integer) As GdPictureStatus

        '' Error checking
        Me.resetStatus()

        '' Definitions
        Dim Matrix3x3xFilter As modTypes.Matrix3x3xFilter

        '' Code
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then

            Me.SetRectFilter(ImageID)

            Me.m_Stat = Me.m_Filters.ApplyFilter(GdPictureFilter.FilterPixelize, ImageID, 3, Me.m_RectFilter, Matrix3x3xFilter, 0, 0.5F, 1, 0, 0, 0, 0)

        Else

            Me.m_Stat = GdPictureStatus.InvalidParameter

        End If

        Return Me.m_Stat

    End Function
    ''' <summary>
    ''' Converts to grayscale unless the image already has a gray palette.
    ''' </summary>
    Public Function FxGrayscale(ByVal ImageID As Integer) As GdPictureStatus

        '' Error checking
        Me.resetStatus()

        '' Definitions
        Dim Matrix3x3xFilter As modTypes.Matrix3x3xFilter

        '' Code
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then

            ' When HasGrayPalette returns True nothing runs, and the method returns whatever
            ' resetStatus left in m_Stat rather than a filter status.
            If Globals.GdPictureBitmapManager.HasGrayPalette(ImageID, False) = False Then

                Me.SetRectFilter(ImageID)

                Me.m_Stat = Me.m_Filters.ApplyFilter(GdPictureFilter.FilterGrayscale, ImageID, 0, Me.m_RectFilter, Matrix3x3xFilter, 0, 0.5F, 1, 0, 0, 0, 0)

            End If

        Else

            Me.m_Stat = GdPictureStatus.InvalidParameter

        End If

        Return Me.m_Stat

    End Function
    ''' <summary>
    ''' Two-argument overload: delegates with a palette weight of 15, the same value the full
    ''' overload substitutes for weights below 1.
    ''' </summary>
    Public Function FxBlackNWhite(ByVal ImageID As Integer, ByVal Mode As BitonalReduction) As GdPictureStatus

        Me.resetStatus()

        ' The callee calls resetStatus again, so the reset made just above has no lasting effect
        ' on m_Stat.
        Return Me.FxBlackNWhite(ImageID, Mode, 15)

    End Function
    ''' <summary>
    ''' Reduces the image to black and white with the chosen BitonalReduction method; PalWeight is
    ''' passed only to the Burke, Stucki and Floyd-Steinberg filters.
    ''' </summary>
    Public Function FxBlackNWhite(ByVal ImageID As Integer, ByVal Mode As BitonalReduction, ByVal PalWeight As Integer) As GdPictureStatus

        '' Error checking
        Me.resetStatus()

        '' Definitions
        Dim Matrix3x3xFilter As modTypes.Matrix3x3xFilter

        '' Code
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then

            ' Zero or negative weights fall back to 15, so 0 and -3 both become 15 while 1 and
            ' above pass through unchanged.
            If PalWeight < 1 Then PalWeight = 15

            Me.SetRectFilter(ImageID)

            ' A Mode value matching none of these cases runs no filter, and m_Stat keeps the value
            ' resetStatus gave it.
            Select Case Mode
                Case BitonalReduction.NearestColor

                    ' Nearest-colour reduction with a fixed mid-gray of 128,128,128 packed by
                    ' ToArgb into the integer argument; FxBlackNWhiteT uses this same filter with
                    ' a caller-chosen gray.
                    Me.m_Stat = Me.m_Filters.ApplyFilter(GdPictureFilter.FilterNearestColor, ImageID, Me.ARGB(128, 128, 128).ToArgb(), Me.m_RectFilter, Matrix3x3xFilter, 0, 0.5F, 1, 0, 0, 0, 0)

                Case BitonalReduction.OrderedDither

                    Me.m_Stat = Me.m_Filters.ApplyFilter(GdPictureFilter.FilterOrderedDither, ImageID, 0, Me.m_RectFilter, Matrix3x3xFilter, 0, 0.5F, 1, 0, 0, 0, 0)

                Case BitonalReduction.Burke

                    Me.m_Stat = Me.m_Filters.ApplyFilter(GdPictureFilter.FilterBurke, ImageID, PalWeight, Me.m_RectFilter, Matrix3x3xFilter, 0, 0.5F, 1, 0, 0, 0, 0)

                Case BitonalReduction.Stucki

                    Me.m_Stat = Me.m_Filters.ApplyFilter(GdPictureFilter.FilterStucki, ImageID, PalWeight, Me.m_RectFilter, Matrix3x3xFilter, 0, 0.5F, 1, 0, 0, 0, 0)

                Case BitonalReduction.FloydSteinberg

                    Me.m_Stat = Me.m_Filters.ApplyFilter(GdPictureFilter.FilterFloydSteinberg, ImageID, PalWeight, Me.m_RectFilter, Matrix3x3xFilter, 0, 0.5F, 1, 0, 0, 0, 0)

            End Select

        Else

            Me.m_Stat = GdPictureStatus.InvalidParameter

        End If

        Return Me.m_Stat

    End Function
    ''' <summary>
    ''' Threshold black and white: the nearest-colour filter is given a gray made from Threshold in
    ''' all three components instead of the fixed 128 used by FxBlackNWhite.
    ''' </summary>
    Public Function FxBlackNWhiteT(ByVal ImageID As Integer, ByVal Threshold As Byte) As GdPictureStatus

        '' Error checking
        Me.resetStatus()

        '' Definitions
        Dim Matrix3x3xFilter As modTypes.Matrix3x3xFilter

        '' Code
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then

            ' Threshold is clamped to 1..254, so 0 becomes 1 and 255 becomes 254; a Threshold of
            ' 100 yields ARGB(100, 100, 100).
            If Threshold < 1 Then Threshold = 1
            If Threshold > 254 Then Threshold = 254

            Me.SetRectFilter(ImageID)

            Me.m_Stat = Me.m_Filters.ApplyFilter(GdPictureFilter.FilterNearestColor, ImageID, Me.ARGB(Threshold, Threshold, Threshold).ToArgb(), Me.m_RectFilter, Matrix3x3xFilter, 0, 0.5F, 1, 0, 0, 0, 0)

        Else

            Me.m_Stat = GdPictureStatus.InvalidParameter

        End If

        Return Me.m_Stat

    End Function
    ''' <summary>
    ''' Stores the font unit only; it neither resets nor sets m_Stat.
    ''' </summary>
    Public Sub FontSetUnit(ByVal UnitMode As UnitMode)

        Me.m_FontUnit = UnitMode

    End Sub
    Public Function FontGetUnit() As UnitMode

        Me.resetStatus()

        Return Me.m_FontUnit

    End Function
    ''' <summary>
    ''' Counts FontFamily.Families, the installed font families known to System.Drawing.
    ''' </summary>
    Public Function FontGetCount() As Integer

        Me.resetStatus()

        Return Global.System.Drawing.FontFamily.Families.Length

    End Function
    ''' <summary>
    ''' Returns the family name at a 1-based position, or an empty string when the position is out
    ''' of range.
    ''' </summary>
    Public Function FontGetName(ByVal FontNo As Integer) As String

        Me.resetStatus()

        Dim FontName As String

        FontName = ""
        ' FontNo 1 reads Families(0); 0, negative values, or values above the count leave FontName
        ' empty, for example FontNo 200 with 150 families returns an empty string.
        If (FontNo > 0) And (FontNo <= Me.FontGetCount()) Then FontName = System.Drawing.FontFamily.Families(FontNo - 1).Name

        Return FontName

    End Function
    ''' <summary>
    ''' Availability comes back through the Available output argument, and the bitmap manager's
    ''' status goes to m_Stat.
    ''' </summary>
    Public Function FontIsStyleAvailable(ByVal FontName As String, ByVal FontStyle As FontStyle) As Boolean

        Me.resetStatus()

        Dim Available As Boolean

        Me.m_Stat = Globals.GdPictureBitmapManager.FontIsStyleAvailable(FontName, FontStyle, Available)

        Return Available

    End Function
    ''' <summary>
    ''' Width stays 0 when GetWidth fails; m_Stat tells that apart from a real width.
    ''' </summary>
    Public Function GetWidth(ByVal ImageID As Integer) As Integer

        Me.resetStatus()

        Dim Width As Integer

        Me.m_Stat = Globals.GdPictureBitmapManager.GetWidth(ImageID, Width)

        Return Width

    End Function
    Public Function GetHeight(ByVal ImageID As Integer) As Integer

        Me.resetStatus()

        Dim Height As Integer

        Me.m_Stat = Globals.GdPictureBitmapManager.GetHeight(ImageID, Height)

        Return Height

    End Function
    ''' <summary>
    ''' Physical height is pixel height divided by vertical DPI: 600 pixels at 300 DPI gives 2.0
    ''' inches.
    ''' </summary>
    Public Function GetHeightInches(ByVal ImageID As Integer) As Double

        Me.resetStatus()

        Dim Height As Double, PixelHeight As Integer, Resolution As Single

        Me.m_Stat = Globals.GdPictureBitmapManager.GetHeight(ImageID, PixelHeight)

        If Me.m_Stat = GdPictureStatus.OK Then

            Me.m_Stat = Globals.GdPictureBitmapManager.GetVerticalResolution(ImageID, Resolution)

            ' A zero or negative resolution leaves Height at 0 with m_Stat still OK, so the result
            ' alone cannot separate an unset resolution from an error.
            If (Me.m_Stat = GdPictureStatus.OK) And (Resolution > 0) Then

                ' Integer divided by Single with / performs floating-point division, so 500 pixels
                ' at 300 DPI gives about 1.667 rather than a truncated 1.
                Height = PixelHeight / Resolution

            End If

        End If

        Return Height

    End Function
    ''' <summary>
    ''' Same calculation as GetHeightInches using width and horizontal DPI, with the same
    ''' zero-resolution behaviour.
    ''' </summary>
    Public Function GetWidthInches(ByVal ImageID As Integer) As Double

        Me.resetStatus()

        Dim Width As Double, PixelWidth As Integer, Resolution As Single

        Me.m_Stat = Globals.GdPictureBitmapManager.GetWidth(ImageID, PixelWidth)

        If Me.m_Stat = GdPictureStatus.OK Then

            Me.m_Stat = Globals.GdPictureBitmapManager.GetHorizontalResolution(ImageID, Resolution)

            If (Me.m_Stat = GdPictureStatus.OK) And (Resolution > 0) Then

                Width = PixelWidth / Resolution

            End If

        End If

        Return Width

    End Function
    ''' <summary>
    ''' Reads the format stored in the image descriptor; m_Stat is only reset here, never set from
    ''' this call.
    ''' </summary>
    Public Function GetImageFormat(ByVal ImageID As Integer) As DocumentFormat

        Me.resetStatus()

        Return Globals.GdPictureBitmapManager.GetDescriptorImageFormat(ImageID)

    End Function
    Public Function GetPixelFormat(ByVal ImageID As Integer) As System.Drawing.Imaging.PixelFormat

        Me.resetStatus()

        Dim PixelFormat As System.Drawing.Imaging.PixelFormat

        Me.m_Stat = Globals.GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID, PixelFormat)

        Return PixelFormat

    End Function
    Public Function GetImageColorSpace(ByVal ImageID As Integer) As ImageColorSpace

        Me.resetStatus()

        Dim ColorSpace As ImageColorSpace

        Me.m_Stat = Globals.GdPictureBitmapManager.GetImageColorSpace(ImageID, ColorSpace)

        Return ColorSpace

    End Function
    Public Function GetBitDepth(ByVal ImageID As Integer) As Integer

        Me.resetStatus()

        Dim BitDepth As Integer

        Me.m_Stat = Globals.GdPictureBitmapManager.GetBitDepth(ImageID, BitDepth)

        Return BitDepth

    End Function
    ''' <summary>
    ''' Reads the compression from the image's tags, falling back to TiffCompressionNONE when no
    ''' compression tag is found.
    ''' </summary>
    Public Function GetTiffCompression(ByVal ImageID As Integer) As TiffCompression

        Me.resetStatus()

        Dim TiffComp As TiffCompression

        TiffComp = TiffCompression.TiffCompressionNONE
        Dim Index As Integer
        ' Tag indexes run from 1 to TagCount; with no tags the loop body never runs and NONE is
        ' returned.
        For Index = 1 To Me.TagCount(ImageID)

            ' Val parses the tag's string value into a number that is cast to TiffCompression; if
            ' several compression tags exist, the last one scanned wins.
            If Me.TagGetID(ImageID, Index) = Tags.TagCompression Then TiffComp = CType(Val(Me.TagGetValueString(ImageID, Index)), TiffCompression)

        Next

        Return TiffComp

    End Function
    ''' <summary>
    ''' Returns False both for a non-indexed format and for a failed query; m_Stat tells the two
    ''' apart.
    ''' </summary>
    Public Function IsPixelFormatIndexed(ByVal ImageID As Integer) As Boolean

        Me.resetStatus()

        Dim IsIndexed As Boolean
        Dim PixFormat As System.Drawing.Imaging.PixelFormat

        Me.m_Stat = Globals.GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID, PixFormat)

        If Me.m_Stat = GdPictureStatus.OK Then IsIndexed = Globals.GdPictureBitmapManager.IsPixelFormatIndexed(PixFormat)

        Return IsIndexed

    End Function
    ''' <summary>
    ''' Same pattern as IsPixelFormatIndexed for alpha; fxRemoveBackgroundChromaKey relies on the
    ''' status it leaves in m_Stat.
    ''' </summary>
    Public Function IsPixelFormatHasAlpha(ByVal ImageID As Integer) As Boolean

        Me.resetStatus()

        Dim HasAlpha As Boolean
        Dim PixFormat As System.Drawing.Imaging.PixelFormat

        Me.m_Stat = Globals.GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID, PixFormat)

        If Me.m_Stat = GdPictureStatus.OK Then HasAlpha = Globals.GdPictureBitmapManager.IsPixelFormatHasAlpha(PixFormat)


        Return HasAlpha

    End Function
    Public Function GetHorizontalResolution(ByVal ImageID As Integer) As Single

        Me.resetStatus()

        Dim HorRes As Single

        Me.m_Stat = Globals.GdPictureBitmapManager.GetHorizontalResolution(ImageID, HorRes)

        Return HorRes

    End Function
    Public Function GetVerticalResolution(ByVal ImageID As Integer) As Single

        Me.resetStatus()

        Dim VertRes As Single

        Me.m_Stat = Globals.GdPictureBitmapManager.GetVerticalResolution(ImageID, VertRes)

        Return VertRes

    End Function
    ''' <summary>
    ''' Sets only the horizontal DPI by reading the current vertical DPI and passing both to
    ''' SetResolution.
    ''' </summary>
    Public Function SetHorizontalResolution(ByVal ImageID As Integer, ByVal HorizontalResolution As Single) As GdPictureStatus

        Me.resetStatus()

        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then

            ' GetVerticalResolution runs while the arguments are evaluated and resets m_Stat, but
            ' SetResolution's status then replaces it, so the returned status reflects only the
            ' set.
            Me.m_Stat = Globals.GdPictureBitmapManager.SetResolution(ImageID, HorizontalResolution, Me.GetVerticalResolution(ImageID), False)

        Else

            Me.m_Stat = GdPictureStatus.InvalidParameter

        End If

        Return Me.m_Stat

    End Function

    ''' <summary>
    ''' Mirror of SetHorizontalResolution: keeps the current horizontal DPI and replaces the
    ''' vertical one.
    ''' </summary>
    Public Function SetVerticalResolution(ByVal ImageID As Integer, ByVal VerticalResolution As Single) As GdPictureStatus

        Me.resetStatus()

        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then

            Me.m_Stat = Globals.GdPictureBitmapManager.SetResolution(ImageID, Me.GetHorizontalResolution(ImageID), VerticalResolution, False)

        Else

            Me.m_Stat = GdPictureStatus.InvalidParameter

        End If

        Return Me.m_Stat

    End Function
    ''' <summary>
    ''' Chooses the transparency route by pixel format: palette-based for indexed images,
    ''' colour-based otherwise.
    ''' </summary>
    Public Function GifSetTransparency(ByVal ImageID As Integer, ByVal TransparentColor As System.Drawing.Color) As GdPictureStatus

        Me.resetStatus()

        ' IsPixelFormatIndexed also returns False when the format query fails, so an invalid ID
        ' takes the SetTransparencyColor branch; the returned m_Stat is whatever the last call
        ' left.
        If Me.IsPixelFormatIndexed(ImageID) Then

            Me.PaletteSetTransparentColor(ImageID, TransparentColor)

        Else

            Me.SetTransparencyColor(ImageID, TransparentColor)

        End If

        Return Me.m_Stat

    End Function
    ''' <summary>
    ''' Loads a file and returns an editable multi-frame GIF ID, or 0 when the license check, the
    ''' load or the conversion fails.
    ''' </summary>
    Public Function GifCreateMultiFrameFromFile(ByVal FilePath As String) As Integer

        Me.resetStatus()

        ' On a failed license check, m_Stat is set to InvalidLicense and 0 is returned before
        ' anything is loaded.
        If modUnlock.CheckLicenseImageProc(False) = False Then Me.m_Stat = GdPictureStatus.InvalidLicense : Return 0

        Dim PCHImageID As Integer, ImageID As Integer = 0

        ' An empty path opens a file selection dialog; the chosen path, possibly still empty, is
        ' stored in m_LastPath and used for the load.
        If FilePath = "" Then FilePath = modHelper.SelectOneFileOpenDialog(Nothing, "")
        m_LastPath = FilePath

        ' The load writes the new ID into ImageID; on failure PCHImageID keeps its default of 0.
        Me.m_Stat = Globals.GdPictureBitmapManager.LoadFromFile(ImageID, FilePath, False, False, True, False, False, DocumentFormat.DocumentFormatUNKNOWN, False, False)

        If Me.m_Stat = GdPictureStatus.OK Then

            ' An image that is already editable is returned as loaded, so the caller owns that ID;
            ' otherwise the caller owns the converted ID.
            If Me.GifIsEditableMultiFrame(ImageID) = True Then

                PCHImageID = ImageID

            Else

                PCHImageID = Me.GifCreateMultiFrameFromGdPictureImage(ImageID)

                ' The loaded original is disposed whether or not conversion returned a new ID.
                ' If conversion fails, 0 is returned and no image stays allocated.
                Globals.GdPictureBitmapManager.DisposeImage(ImageID)

            End If

        End If

        Return PCHImageID

    End Function
    ''' <summary>
    ''' Builds a new multi-frame GIF image from an existing one and returns its ID; the source image
    ''' is left to the caller.
    ''' </summary>
    Public Function GifCreateMultiFrameFromGdPictureImage(ByVal ImageID As Integer) As Integer

        Me.resetStatus()

        If modUnlock.CheckLicenseImageProc(False) = False Then Me.m_Stat = GdPictureStatus.InvalidLicense : Return 0

        Dim NewImageID As Integer

        Me.m_Stat = Globals.GdPictureBitmapManager.GifCreateFromImage(ImageID, NewImageID)

        Return NewImageID

    End Function
    ''' <summary>
    ''' Returns 0 when the license check fails; on success the loop count comes straight from the
    ''' bitmap manager and m_Stat is not set.
    ''' </summary>
    Public Function GifGetLoopCount(ByVal ImageID As Integer) As Integer

        Me.resetStatus()

        If modUnlock.CheckLicenseImageProc(False) = False Then Me.m_Stat = GdPictureStatus.InvalidLicense : Return 0

        Return Globals.GdPictureBitmapManager.GifGetLoopCount(ImageID)

    End Function
    ''' <summary>
    ''' The setter's status is returned directly rather than stored in m_Stat.
    ''' </summary>
    Public Function GifSetLoopCount(ByVal ImageID As Integer, ByVal LoopCount As Integer) As GdPictureStatus

        Me.resetStatus()

        If modUnlock.CheckLicenseImageProc(False) = False Then Me.m_Stat = GdPictureStatus.InvalidLicense : Return GdPictureStatus.OK

        Return Globals.GdPictureBitmapManager.GifSetLoopCount(ImageID, LoopCount)

    End Function
    ''' <summary>
    ''' Frame is 1-based here and converted to the manager's 0-based index, so Frame 1 selects index
    ''' 0; GifGetCurrentFrame adds the 1 back.
    ''' </summary>
    Public Function GifSelectFrame(ByVal ImageID As Integer, ByVal Frame As Integer) As GdPictureStatus

        Me.resetStatus()

        If Globals.GdPictureBitmapManager.GifIsMultiBitmapGif(ImageID) Then

            Me.m_Stat = Globals.GdPictureBitmapManager.GifSelectFrame(ImageID, Frame - 1)

        Else

            Me.m_Stat = GdPictureStatus.UnsupportedImageFormat

        End If

        Return Me.m_Stat

    End Function
    ''' <summary>
    ''' Returns the delay of a 1-based frame, or 0 when the license check fails, the query fails or
    ''' the frame is out of range.
    ''' </summary>
    Public Function GifGetFrameTime(ByVal ImageID As Integer, ByVal Frame As Integer) As Integer

        Me.resetStatus()

        If modUnlock.CheckLicenseImageProc(False) = False Then Me.m_Stat = GdPictureStatus.InvalidLicense : Return 0

        ' The one-element array is only a starting value handed to GifGetFrameDelay; the bounds
        ' check below uses whatever array is there after the call.
        Dim DelayArray(0) As Integer, Delay As Integer

        Me.m_Stat = Globals.GdPictureBitmapManager.GifGetFrameDelay(ImageID, DelayArray)

        If Me.m_Stat = GdPictureStatus.OK Then

            ' AndAlso keeps Length from being read on Nothing; with 3 delays, Frame 3 reads
            ' DelayArray(2) while Frame 0 or 4 leaves Delay at 0.
            If ((Not DelayArray Is Nothing) AndAlso (DelayArray.Length >= Frame)) And (Frame > 0) Then

                Delay = DelayArray(Frame - 1)

            End If

        End If

        Return Delay

    End Function
    Public Function GifSetFrameTime(ByVal ImageID As Integer, ByVal Frame As Integer, ByVal FrameTime As Integer) As GdPictureStatus

        Me.resetStatus()

        If modUnlock.CheckLicenseImageProc(False) = False Then Me.m_Stat = GdPictureStatus.InvalidLicense : Return GdPictureStatus.OK

        Return Globals.GdPictureBitmapManager.GifSetFrameTime(ImageID, Frame, FrameTime)

    End Function
    ''' <summary>
    ''' Passes Frame and FrameDisposal straight through with no license check and without setting
    ''' m_Stat.
    ''' </summary>
    Public Function GifSetFrameDisposal(ByVal ImageID As Integer, ByVal Frame As Integer, ByVal FrameDisposal As Integer) As GdPictureStatus

        Me.resetStatus()

        Dim DisposeMethod As GdPictureStatus

        DisposeMethod = Globals.GdPictureBitmapManager.GifSetFrameDisposal(ImageID, Frame, FrameDisposal)

        Return DisposeMethod

    End Function
    ''' <summary>
    ''' Count starts at 0, so a failed query returns 0 frames with the failure in m_Stat.
    ''' </summary>
    Public Function GifGetFrameCount(ByVal ImageID As Integer) As Integer

        Me.resetStatus()

        Dim Count As Integer = 0

        Me.m_Stat = Globals.GdPictureBitmapManager.GifGetFrameCount(ImageID, Count)

        Return Count

    End Function
    ''' <summary>
    ''' Shifts the manager's 0-based selected frame to 1-based, matching GifSelectFrame's input.
    ''' </summary>
    Public Function GifGetCurrentFrame(ByVal ImageID As Integer) As Integer

        Me.resetStatus()

        Return Globals.GdPictureBitmapManager.GifGetSelectedFrame(ImageID) + 1

    End Function
    Public Function GifIsMultiFrame(ByVal ImageID As Integer) As Boolean

        Me.resetStatus()

        Return Globals.GdPictureBitmapManager.GifIsMultiBitmapGif(ImageID)

    End Function
    Public Function GifIsEditableMultiFrame(ByVal ImageID As Integer) As Boolean

        Me.resetStatus()

        Return Globals.GdPictureBitmapManager.GifIsEditableMultiBitmapGif(ImageID)

    End Function
    ''' <summary>
    ''' Only editable multi-frame GIFs accept deletion; other images get UnsupportedImageFormat.
    ''' Frame is passed unchanged, without the -1 shift used by GifSelectFrame.
    ''' </summary>
    Public Function GifDeleteFrame(ByVal ImageID As Integer, ByVal Frame As Integer) As GdPictureStatus

        Me.resetStatus()

        If modUnlock.CheckLicenseImageProc(False) = False Then Me.m_Stat = GdPictureStatus.InvalidLicense : Return Me.m_Stat

        If Globals.GdPictureBitmapManager.GifIsEditableMultiBitmapGif(ImageID) Then

            Me.m_Stat = Globals.GdPictureBitmapManager.GifDeleteFrame(ImageID, Frame)

        Else

            Me.m_Stat = GdPictureStatus.UnsupportedImageFormat

        End If
        Return Me.m_Stat


    End Function
    ''' <summary>
    ''' Stores the inverse of WriteAccess in m_OpenGifMPAsReadOnly, so passing True clears the
    ''' read-only flag.
    ''' </summary>
    Public Sub GifOpenMultiFrameForWrite(ByVal WriteAccess As Boolean)

        Me.m_OpenGifMPAsReadOnly = Not WriteAccess

    End Sub
    ''' <summary>
    ''' Saves only editable multi-frame GIFs; any other image returns UnsupportedImageFormat without
    ''' writing.
    ''' </summary>
    Public Function GifSaveMultiFrameToFile(ByVal ImageID As Integer, ByVal FilePath As String) As GdPictureStatus

        Me.resetStatus()

        If modUnlock.CheckLicenseImageProc(False) = False Then Me.m_Stat = GdPictureStatus.InvalidLicense : Return Me.m_Stat

        If Globals.GdPictureBitmapManager.GifIsEditableMultiBitmapGif(ImageID) Then

            Me.m_Stat = Globals.GdPictureBitmapManager.GifSavegdimgplug(ImageID, FilePath)

        Else

            Me.m_Stat = GdPictureStatus.UnsupportedImageFormat

        End If
        Return Me.m_Stat

    End Function
    ''' <summary>
    ''' Appends by inserting at one past the current frame count: with 4 frames the new frame goes
    ''' to position 5.
    ''' </summary>
    Public Function GifAppendFrameFromFile(ByVal ImageID As Integer, ByVal FilePath As String) As GdPictureStatus

        Me.resetStatus()

        If modUnlock.CheckLicenseImageProc(False) = False Then Me.m_Stat = GdPictureStatus.InvalidLicense : Return Me.m_Stat

        ' GifGetFrameCount returns 0 when its query fails, which makes the insert position 1.
        Return Me.GifInsertFrameFromFile(ImageID, Me.GifGetFrameCount(ImageID) + 1, FilePath)

    End Function
    Public Function GifAppendFrameFromGdPictureImage(ByVal ImageID As Integer, ByVal ImageToAddID As Integer) As GdPictureStatus

        Me.resetStatus()

        If modUnlock.CheckLicenseImageProc(False) = False Then Me.m_Stat = GdPictureStatus.InvalidLicense : Return Me.m_Stat

        Return Me.GifInsertFrameFromGdPictureImage(ImageID, Me.GifGetFrameCount(ImageID) + 1, ImageToAddID)

    End Function
    ''' <summary>
    ''' Inserts a frame read from FilePath at Position into an editable multi-frame GIF; other
    ''' images get UnsupportedImageFormat.
    ''' </summary>
    Public Function GifInsertFrameFromFile(ByVal ImageID As Integer, ByVal Position As Integer, ByVal FilePath As String) As GdPictureStatus

        Me.resetStatus()

        If modUnlock.CheckLicenseImageProc(False) = False Then Me.m_Stat = GdPictureStatus.InvalidLicense : Return Me.m_Stat

        If Globals.GdPictureBitmapManager.GifIsEditableMultiBitmapGif(ImageID) Then

            Me.m_Stat = Globals.GdPictureBitmapManager.GifInsertFrameFromFile(ImageID, Position, FilePath, False)

        Else
            Me.m_Stat = GdPictureStatus.UnsupportedImageFormat

        End If
        Return Me.m_Stat

    End Function
    ''' <summary>
    ''' Same as GifInsertFrameFromFile but takes the frame from another image ID, which the bitmap
    ''' manager receives unchanged.
    ''' </summary>
    Public Function GifInsertFrameFromGdPictureImage(ByVal ImageID As Integer, ByVal Position As Integer, ByVal ImageToAddID As Integer) As GdPictureStatus

        Me.resetStatus()

        If modUnlock.CheckLicenseImageProc(False) = False Then Me.m_Stat = GdPictureStatus.InvalidLicense : Return Me.m_Stat

        If Globals.GdPictureBitmapManager.GifIsEditableMultiBitmapGif(ImageID) Then

            Me.m_Stat = Globals.GdPictureBitmapManager.GifInsertFrameFromImage(ImageID, Position, ImageToAddID)

        Else
            Me.m_Stat = GdPictureStatus.UnsupportedImageFormat

        End If

        Return Me.m_Stat

    End Function
    ''' <summary>
    ''' Swaps two frames of an editable multi-frame GIF; the frame numbers are passed through
    ''' unchanged.
    ''' </summary>
    Public Function GifSwapFrames(ByVal ImageID As Integer, ByVal Frame1 As Integer, ByVal Frame2 As Integer) As GdPictureStatus

        Me.resetStatus()

        If modUnlock.CheckLicenseImageProc(False) = False Then Me.m_Stat = GdPictureStatus.InvalidLicense : Return Me.m_Stat

        If Globals.GdPictureBitmapManager.GifIsEditableMultiBitmapGif(ImageID) Then

            Me.m_Stat = Globals.GdPictureBitmapManager.GifSwapFrames(ImageID, Frame1, Frame2)

        Else
            Me.m_Stat = GdPictureStatus.UnsupportedImageFormat

        End If

        Return Me.m_Stat

    End Function
    ''' <summary>
    ''' Frees an image by ID; neither resets nor sets m_Stat and returns the disposal status or
    ''' InvalidParameter directly.
    ''' </summary>
    Public Function ReleaseGdPictureImage(ByVal ImageID As Integer) As GdPictureStatus

        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then

            Return Globals.GdPictureBitmapManager.DisposeImage(ImageID)

        Else

            Return GdPictureStatus.InvalidParameter

        End If

    End Function
    ''' <summary>
    ''' Returns the ID of a copy that carries over the source's bitmap properties, or 0 when the
    ''' license check fails; on a failed clone, NewImageID is returned as CloneImage left it.
    ''' </summary>
    Public Function CreateClonedGdPictureImage(ByVal ImageID As Integer) As Integer

        Me.resetStatus()

        Dim NewImageID As Integer = 0

        If modUnlock.CheckLicenseImageProc(False) = False Then Me.m_Stat = GdPictureStatus.InvalidLicense : Return NewImageID

        '' Backup bitmap properties
        Dim BitmapProperties As BitmapProperties = ImageMGRGlobals.GetBitmapProperties(ImageID, Me.m_PreserveTags)

        ' Properties are read from the source before cloning, with m_PreserveTags passed in, so
        ' they are ready to copy onto the new ID.
        Me.m_Stat = Globals.GdPictureBitmapManager.CloneImage(NewImageID, ImageID)

        ' Properties are restored only after a successful clone, because NewImageID is meaningful
        ' only then.
        If Me.m_Stat = GdPictureStatus.OK Then

            '' Restore bitmap properties
            ImageMGRGlobals.SetBitmapProperties(NewImageID, BitmapProperties)

        End If

        Return NewImageID

    End Function

End Class
