''' <summary>
''' Defines three integer enumerations for image interpolation modes, pixel formats and polygon fill
''' rules, where some members are aliases that share one value.
''' </summary>
Public Enum InterpolationMode
    [Default] = 0
    Low = 1
    High = 2
    Bilinear = 3
    Bicubic = 4
    NearestNeighbor = 5
    HighQualityBilinear = 6
    HighQualityBicubic = 7
    ''' <summary>
    ''' Alias of HighQualityBicubic: both equal 7, so ToString on that value may return either name.
    ''' </summary>
    InterpolationModeHighQualityBicubic = 7
End Enum

Public Enum PixelFormat
    ''' <summary>
    ''' These three members all equal 0, so a zero value matches each of them.
    ''' </summary>
    FormatDontCare = 0
    FormatUndefined = 0
    Undefined = 0
    FormatMax = 15
    Format1_8 = 256
    Format4_8 = 1024
    Format8_8 = 2048
    Format16_8 = 4096
    Format24_8 = 6144
    Format32_8 = 8192
    Format48_8 = 12288
    Format64_8 = 16384
    Format16bppRGB555 = 135173
    Format16bppRGB565 = 135174
    Format16bppGrayScale = 1052676
    Format16bppARGB1555 = 397319
    Format24bppRGB = 137224
    Format32bppRGB = 139273
    Format32bppARGB = 2498570
    Format32bppPARGB = 925707
    Format48bppRGB = 1060876
    Format64bppARGB = 3424269
    Format64bppPARGB = 1851406
    ''' <summary>
    ''' This member and those from Alpha down are single bits, so And can test them against the
    ''' formats above, e.g. Format8bppIndexed (198659) And Indexed (65536) is nonzero.
    ''' </summary>
    FormatGDI = 131072
    Format1bppIndexed = 196865
    Format4bppIndexed = 197634
    Format8bppIndexed = 198659
    Alpha = 262144
    Indexed = 65536
    FormatPAlpha = 524288
    FormatExtended = 1048576
    FormatCanonical = 2097152
End Enum

Public Enum FillMode
    Alternate = 0
    Winding = 1
End Enum
