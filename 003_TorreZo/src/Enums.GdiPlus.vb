' GDI+ enumerations under their flat-API names (as the GDI+ calls here use them), with the
' System.Drawing member names as aliases of the same values.
' They sit in the module, so that they shadow System.Drawing's enums of the same names only inside
' this library, not in assemblies that import the TorreZo namespace.

Partial Friend Module modGdiPlus

    ''' <summary>
    ''' Numbered like the GDI+ flat-API WrapMode values, so a member passes to a GDI+ call by a
    ''' plain integer cast.
    ''' </summary>
    Public Enum WrapMode
        WrapModeTile = 0
        WrapModeTileFlipX = 1
        WrapModeTileFlipY = 2
        WrapModeTileFlipXY = 3
        WrapModeClamp = 4
    End Enum

    ''' <summary>
    ''' Each order has two names on one value, the flat-API name and the System.Drawing name, so
    ''' code written with either compiles unchanged inside this library.
    ''' </summary>
    Public Enum MatrixOrder
        MatrixOrderPrepend = 0
        MatrixOrderAppend = 1
        Prepend = 0
        Append = 1
    End Enum

    Public Enum CoordinateSpace
        CoordinateSpaceWorld = 0
        CoordinateSpacePage = 1
        CoordinateSpaceDevice = 2
        World = 0
        Page = 1
        Device = 2
    End Enum

    Public Enum LinearGradientMode
        LinearGradientModeHorizontal = 0
        LinearGradientModeVertical = 1
        LinearGradientModeForwardDiagonal = 2
        LinearGradientModeBackwardDiagonal = 3
    End Enum

    ''' <summary>
    ''' Bit flags that combine with Or: NoWrap Or NoClip gives &amp;H5000.
    ''' </summary>
    Public Enum StringFormatFlags
        StringFormatFlagsDirectionRightToLeft = &H1
        StringFormatFlagsDirectionVertical = &H2
        StringFormatFlagsNoFitBlackBox = &H4
        StringFormatFlagsDisplayFormatControl = &H20
        StringFormatFlagsNoFontFallback = &H400
        StringFormatFlagsMeasureTrailingSpaces = &H800
        StringFormatFlagsNoWrap = &H1000
        StringFormatFlagsLineLimit = &H2000
        StringFormatFlagsNoClip = &H4000
    End Enum

    ''' <summary>
    ''' ReadWrite (3) is Read (1) Or Write (2), and UserInputBuf is a second name for the value 4 of
    ''' UserInputBuffer.
    ''' </summary>
    Public Enum ImageLockMode
        ImageLockModeRead = 1
        ImageLockModeWrite = 2
        ImageLockModeUserInputBuffer = 4
        ImageLockModeUserInputBuf = 4
        [ReadOnly] = 1
        [WriteOnly] = 2
        ReadWrite = 3
        UserInputBuffer = 4
    End Enum

    Public Enum ColorAdjustType
        AdjustTypeDefault = 0
        AdjustTypeBitmap = 1
        AdjustTypeBrush = 2
        AdjustTypePen = 3
        AdjustTypeText = 4
    End Enum

    ''' <summary>
    ''' Flat-API names first, then the System.Drawing names on the same values 0 to 4.
    ''' </summary>
    Public Enum CompositingQuality
        CompositingQualityDefault = 0
        CompositingQualityHighSpeed = 1
        CompositingQualityHighQuality = 2
        CompositingQualityGammaCorrected = 3
        CompositingQualityAssumeLinear = 4
        [Default] = 0
        HighSpeed = 1
        HighQuality = 2
        GammaCorrected = 3
        AssumeLinear = 4
    End Enum

    Public Enum PixelOffsetMode
        PixelOffsetModeDefault = 0
        PixelOffsetModeHighSpeed = 1
        PixelOffsetModeHighQuality = 2
        PixelOffsetModeNone = 3
        PixelOffsetModeHalf = 4
        [Default] = 0
        HighSpeed = 1
        HighQuality = 2
        None = 3
        Half = 4
    End Enum

    ''' <summary>
    ''' Same names and values as the public UnitMode, so a UnitMode converts to GpUnit by a plain
    ''' cast; inside the Friend module it stays out of other assemblies.
    ''' </summary>
    Public Enum GpUnit
        UnitWorld = 0
        UnitDisplay = 1
        UnitPixel = 2
        UnitPoint = 3
        UnitInch = 4
        UnitDocument = 5
        UnitMillimeter = 6
    End Enum

End Module
