
' The GDI+ flat API settings that the barcode readers and the imaging class pass as plain numbers,
' named as GDI+ numbers them (Unit, InterpolationMode, SmoothingMode, CompositingQuality,
' PixelOffsetMode).
Friend Enum GpUnit
    UnitWorld = 0
    UnitDisplay = 1
    UnitPixel = 2
    UnitPoint = 3
    UnitInch = 4
    UnitDocument = 5
    UnitMillimeter = 6
End Enum

Friend Enum GdInterpolationMode
    InterpolationModeDefault = 0
    InterpolationModeLowQuality = 1
    InterpolationModeHighQuality = 2
    InterpolationModeBilinear = 3
    InterpolationModeBicubic = 4
    InterpolationModeNearestNeighbor = 5
    InterpolationModeHighQualityBilinear = 6
    InterpolationModeHighQualityBicubic = 7
End Enum

Friend Enum GdSmoothingMode
    SmoothingModeDefault = 0
    SmoothingModeHighSpeed = 1
    SmoothingModeHighQuality = 2
    SmoothingModeNone = 3
    SmoothingModeAntiAlias = 4
End Enum

Friend Enum GdCompositingQuality
    CompositingQualityDefault = 0
    CompositingQualityHighSpeed = 1
    CompositingQualityHighQuality = 2
    CompositingQualityGammaCorrected = 3
    CompositingQualityAssumeLinear = 4
End Enum

Friend Enum GdPixelOffsetMode
    PixelOffsetModeDefault = 0
    PixelOffsetModeHighSpeed = 1
    PixelOffsetModeHighQuality = 2
    PixelOffsetModeNone = 3
    PixelOffsetModeHalf = 4
End Enum

''' <summary>
''' How a source rectangle is drawn: Copy copies its pixels as they are (the source is measured in
''' pixels, GDI+ unit 2).
''' </summary>
Friend Enum TransparencyTransformFlag
    Copy = GpUnit.UnitPixel
End Enum

''' <summary>
''' The same GDI+ settings, under the names the QR Code reader uses.
''' </summary>
Friend NotInheritable Class ImageProcessing
    Friend Enum InterpolationModeEnum
        InterpolationModeDefault = GdInterpolationMode.InterpolationModeDefault
        InterpolationModeBilinear = GdInterpolationMode.InterpolationModeBilinear
        InterpolationModeBicubic = GdInterpolationMode.InterpolationModeBicubic
        InterpolationModeNearestNeighbor = GdInterpolationMode.InterpolationModeNearestNeighbor
        InterpolationModeHighQualityBilinear = GdInterpolationMode.InterpolationModeHighQualityBilinear
        InterpolationModeHighQualityBicubic = GdInterpolationMode.InterpolationModeHighQualityBicubic
    End Enum
    Friend Enum SmoothingModeEnum
        SmoothingModeDefault = GdSmoothingMode.SmoothingModeDefault
        SmoothingModeHighQuality = GdSmoothingMode.SmoothingModeHighQuality
        SmoothingModeNone = GdSmoothingMode.SmoothingModeNone
        SmoothingModeAntiAlias = GdSmoothingMode.SmoothingModeAntiAlias
    End Enum
    Friend Enum CompositingQualityEnum
        CompositingQualityDefault = GdCompositingQuality.CompositingQualityDefault
        CompositingQualityHighSpeed = GdCompositingQuality.CompositingQualityHighSpeed
        CompositingQualityHighQuality = GdCompositingQuality.CompositingQualityHighQuality
    End Enum
    Friend Enum GraphicsUnit
        UnitPixel = GpUnit.UnitPixel
        UnitPoint = GpUnit.UnitPoint
        UnitInch = GpUnit.UnitInch
    End Enum
End Class
