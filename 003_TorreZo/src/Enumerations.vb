''' <summary>
''' Defines public enumerations that give names to integer codes, and holds no logic of its own, so
''' each value only matters where other code stores, passes or compares it. Every enum uses Integer
''' storage except BarcodeDataMatrixReaderScanMode, which uses Byte. Several enums reserve -1 for an
''' undefined, unknown, unsupported or none state, and several use power-of-two values so that
''' members can be combined with Or. Because a newly declared enum variable holds 0, the member with
''' value 0 is the default, and where no member has 0 the default has no name at all.
''' </summary>
Public Enum PdfEncryption
    ''' <summary>
    ''' The -1 sentinel sits outside the 0 to 4 range of real modes, and an uninitialised
    ''' PdfEncryption variable reads as PdfEncryptionNone, not Unknown.
    ''' </summary>
    PdfEncryptionUnknown = -1
    PdfEncryptionNone = 0
    PdfEncryption40BitRC4 = 1
    PdfEncryption128BitRC4 = 2
    PdfEncryption128BitAES = 3
    PdfEncryption256BitAES = 4
End Enum
''' <summary>
''' An uninitialised variable of this type is Portrait (0), so Undefined (-1) must be assigned
''' explicitly to mark "not set".
''' </summary>
Public Enum PdfPageOrientation
    PdfPageOrientationUndefined = -1
    PdfPageOrientationPortrait = 0
    PdfPageOrientationLandscape = 1
End Enum
''' <summary>
''' Apart from Undefined and CanView, every value is a distinct power of two, so rights combine with
''' Or and are tested with And: PdfRightCanPrint Or PdfRightCanCopy gives 4 Or 16 = 20, and 20 And
''' PdfRightCanModify gives 0, meaning modify is absent.
''' </summary>
Public Enum PdfRight
    PdfRightUndefined = -1
    ''' <summary>
    ''' Being 0, CanView adds no bit to a combination, and (x And PdfRightCanView) is 0 for any x,
    ''' so it can only be checked by equality.
    ''' </summary>
    PdfRightCanView = 0
    PdfRightCanPrint = 4
    PdfRightCanModify = 8
    PdfRightCanCopy = 16
    PdfRightCanAddNotes = 32
    PdfRightCanFillFields = 256
    PdfRightCanCopyAccess = 512
    PdfRightCanAssemble = 1024
    PdfRightCanPrintFull = 2048
End Enum
Public Enum PdfFillMode
    PdfFillModeWinding = 0
    PdfFillModeAlternate = 1
End Enum
Public Enum PdfTextMode
    PdfTextModeFilled = 0
    PdfTextModeOutline = 1
    PdfTextModeFillStroke = 2
    PdfTextModeInvisible = 3
End Enum
''' <summary>
''' Point (0) is the default unit for an unset variable.
''' </summary>
Public Enum PdfMeasurementUnit
    PdfMeasurementUnitPoint = 0
    PdfMeasurementUnitMillimeter = 1
    PdfMeasurementUnitCentimeter = 2
    PdfMeasurementUnitInch = 3
End Enum
Public Enum PdfLineCapStyle
    PdfLineCapStyleButt = 0
    PdfLineCapStyleRound = 1
    PdfLineCapStyleProjectingSquare = 2
End Enum
Public Enum PdfLineJoinStyle
    PdfLineJoinStyleMiter = 0
    PdfLineJoinStyleRound = 1
    PdfLineJoinStyleBevel = 2
End Enum
''' <summary>
''' None (0) is what an unset compression variable means.
''' </summary>
Public Enum PdfCompression
    PdfCompressionNone = 0
    PdfCompressionFlate = 1
    PdfCompressionCCITT4 = 2
    PdfCompressionJPEG = 3
End Enum
''' <summary>
''' Values run consecutively from 0 to 9, so OperatorAnd is the default.
''' </summary>
Public Enum Operators
    OperatorAnd = 0
    OperatorOr = 1
    OperatorXor = 2
    OperatorMin = 3
    OperatorMax = 4
    OperatorAbs = 5
    OperatorMultiply = 6
    OperatorDivide = 7
    OperatorPlus = 8
    OperatorLess = 9
End Enum
''' <summary>
''' Undefined is 0 here rather than -1, so an unset variable already reads as Undefined.
''' </summary>
Public Enum PaletteType
    PaletteTypeUndefined = 0
    PaletteTypeHasAlpha = 1
    PaletteTypeGrayScale = 2
    PaletteTypeGrayScaleAlpha = 3
    PaletteTypeHalfTone = 4
    PaletteTypeHalfToneAlpha = 5
End Enum
Public Enum DisplayQuality
    DisplayQualityLow = 0
    DisplayQualityBilinear = 1
    DisplayQualityBicubic = 2
    DisplayQualityBilinearHQ = 3
    DisplayQualityBicubicHQ = 4
End Enum
''' <summary>
''' Values start at 13 and no member is 0, so a freshly declared variable holds a value that matches
''' none of these names.
''' </summary>
Public Enum JPEGTransformation
    JPEGTransformationotate90 = 13
    JPEGTransformationRotate180 = 14
    JPEGTransformationRotate270 = 15
    JPEGTransformationFlipHorizontal = 16
    JPEGTransformationFlipVertical = 17
End Enum
Public Enum ForegroundMixMode
    ''' <summary>
    ''' The named modes run consecutively from 1 to 16, -1 marks undefined, and 0 is left without a
    ''' name.
    ''' </summary>
    ForegroundMixModeUNDEFINED = -1
    ForegroundMixModeBLACK = 1
    ForegroundMixModeNOTMERGEPEN = 2
    ForegroundMixModeMASKNOTPEN = 3
    ForegroundMixModeNOTCOPYPEN = 4
    ForegroundMixModeMASKPENNOT = 5
    ForegroundMixModeNOT = 6
    ForegroundMixModeXORPEN = 7
    ForegroundMixModeNOTMASKPEN = 8
    ForegroundMixModeMASKPEN = 9
    ForegroundMixModeNOTXORPEN = 10
    ForegroundMixModeNOP = 11
    ForegroundMixModeMERGENOTPEN = 12
    ForegroundMixModeCOPYPEN = 13
    ForegroundMixModeMERGEPENNOT = 14
    ForegroundMixModeMERGEPEN = 15
    ForegroundMixModeWHITE = 16
End Enum
Public Enum BarcodeAlign
    BarcodeAlignLeft = 0
    BarcodeAlignCenter = 1
    BarcodeAlignRight = 2
End Enum
''' <summary>
''' Apart from Default (0), every value is a distinct power of two, so Or-ing members yields a
''' distinct integer for each combination, for example Zip Or Piz = 12.
''' </summary>
Public Enum ExrCompression
    ExrCompressionDefault = 0
    ExrCompressionFloat = 1
    ExrCompressionNone = 2
    ExrCompressionZip = 4
    ExrCompressionPiz = 8
    ExrCompressionPxr24 = 16
    ExrCompressionB44 = 32
    ExrCompressionLC = 64
End Enum
Public Enum ReferencePoint
    ReferencePointTopLeft = 0
    ReferencePointTopRight = 1
    ReferencePointBottomLeft = 2
    ReferencePointBottomRight = 3
End Enum
Public Enum IconSize
    IconSize16x16 = 0
    IconSize32x32 = 1
End Enum
''' <summary>
''' No member is 0, so an unset variable holds an unnamed value, and these members carry no type
''' prefix and are written as BitonalReduction.NearestColor.
''' </summary>
Public Enum BitonalReduction
    NearestColor = 1
    OrderedDither = 2
    Burke = 3
    Stucki = 4
    FloydSteinberg = 5
End Enum
''' <summary>
''' Values start at 1 with no 0 member, so an unset variable matches neither mode.
''' </summary>
Public Enum PrinterColorMode
    PrinterColorModeGray = 1
    PrinterColorModeColor = 2
End Enum
Public Enum PrinterOrientation
    PrinterOrientationPortrait = 1
    PrinterOrientationLandscape = 2
    ''' <summary>
    ''' These two members share values with the two above, Vertical with Portrait as 1 and
    ''' Horizontal with Landscape as 2, so they compare equal and ToString on such a value may
    ''' return either name; compare values, never name text.
    ''' </summary>
    PrintOrientationVertical = 1
    PrintOrientationHorizontal = 2
End Enum
Public Enum PrintQuality
    ''' <summary>
    ''' Custom is 0 and the preset qualities use negative codes -1 to -4, so a positive value
    ''' matches no member.
    ''' </summary>
    PrintQualityCustom = 0
    PrintQualityDraft = -1
    PrintQualityLowResolution = -2
    PrintQualityMediumResolution = -3
    PrintQualityHightResolution = -4
End Enum
Public Enum PrintAlignment
    PrintAlignmentMiddleLeft = 0
    PrintAlignmentMiddleRight = 1
    PrintAlignmentMiddleCenter = 2
    ''' <summary>
    ''' Default is 3, not 0, so an unset variable reads as MiddleLeft rather than
    ''' PrintAlignmentDefault.
    ''' </summary>
    PrintAlignmentDefault = 3
    PrintAlignmentTopLeft = 4
    PrintAlignmentTopRight = 5
    PrintAlignmentTopCenter = 6
    PrintAlignmentBottomLeft = 7
    PrintAlignmentBottomRight = 8
    PrintAlignmentBottomCenter = 9
End Enum
Public Enum ImageColorSpace
    ''' <summary>
    ''' Unknown is 0 and is therefore what an unset variable reads as.
    ''' </summary>
    ImageColorSpaceUnknown = 0
    ImageColorSpaceRGB = 1
    ImageColorSpaceCMYK = 2
    ImageColorSpaceGRAY = 3
    ImageColorSpaceYCBCR = 4
    ImageColorSpaceYCCK = 5
End Enum
''' <summary>
''' Byte storage keeps each value in one byte, so any member added here must fit in 0 to 255.
''' </summary>
Public Enum BarcodeDataMatrixReaderScanMode As Byte
    BestSpeed = 0
    BestQuality = &H1
End Enum
Public Enum IPTCTags
    ''' <summary>
    ''' Members are not declared in numeric order (517 comes after 547, for example), so code should
    ''' depend on each value and never on declaration order.
    ''' </summary>
    IPTCTagRecordVersion = 512
    IPTCTagSupplementalCategories = 532
    IPTCTagKeywords = 537
    IPTCTagReleaseDate = 542
    IPTCTagReleaseTime = 547
    IPTCTagObjectName = 517
    IPTCTagUrgency = 522
    IPTCTagCategory = 527
    IPTCTagSpecialInstructions = 552
    IPTCTagDateCreated = 567
    IPTCTagTimeCreated = 572
    IPTCTagOriginatingProgram = 577
    IPTCTagByLine = 592
    IPTCTagByLineTitle = 597
    IPTCTagCredit = 622
    IPTCTagSource = 627
    IPTCTagCopyrightNotice = 628
    IPTCTagCaption = 632
    IPTCTagWriter = 634
    IPTCTagOriginalTransmissionReference = 615
    IPTCTagCity = 602
    IPTCTagProvinceOfState = 607
    IPTCTagCountryOfPrimaryLocation = 613
    IPTCTagHeadline = 617
End Enum
Public Enum TwainBitDepthReduction
    ''' <summary>
    ''' -1 marks a reduction method that is not available, while real methods start at 0.
    ''' </summary>
    TWBR_UNSUPPORTED = -1
    TWBR_THRESHOLD = 0
    TWBR_HALFTONES = 1
    TWBR_CUSTHALFTONE = 2
    TWBR_DIFFUSION = 3
End Enum
Public Enum TwainBarCodeRotation
    ''' <summary>
    ''' ROT0 is 0 and therefore the default, and ROTX (4) follows the four quarter-turn values.
    ''' </summary>
    TWBCOR_ROT0 = 0
    TWBCOR_ROT90 = 1
    TWBCOR_ROT180 = 2
    TWBCOR_ROT270 = 3
    TWBCOR_ROTX = 4
End Enum
Public Enum TwainBarCodeType
    ''' <summary>
    ''' Values run consecutively from 0 to 19 with no sentinel, so an unset variable already reads
    ''' as TWBT_3OF9.
    ''' </summary>
    TWBT_3OF9 = 0
    TWBT_2OF5INTERLEAVED = 1
    TWBT_2OF5NONINTERLEAVED = 2
    TWBT_CODE93 = 3
    TWBT_CODE128 = 4
    TWBT_UCC128 = 5
    TWBT_CODABAR = 6
    TWBT_UPCA = 7
    TWBT_UPCE = 8
    TWBT_EAN8 = 9
    TWBT_EAN13 = 10
    TWBT_POSTNET = 11
    TWBT_PDF417 = 12
    TWBT_2OF5INDUSTRIAL = 13
    TWBT_2OF5MATRIX = 14
    TWBT_2OF5DATALOGIC = 15
    TWBT_2OF5IATA = 16
    TWBT_3OF9FULLASCII = 17
    TWBT_CODABARWITHSTARTSTOP = 18
    TWBT_MAXICODE = 19
End Enum
Public Enum TextAlign
    TextAlignLeft = 0
    TextAlignCenter = 1
    TextAlignRight = 2
End Enum
Public Enum TesseractDictionary
    ''' <summary>
    ''' None is -1, so an unset variable reads as German (0); built-in entries stop at 10, and the
    ''' custom slots jump to 1001 through 1005.
    ''' </summary>
    TesseractDictionaryNone = -1
    TesseractDictionaryGerman = 0
    TesseractDictionaryFraktur = 1
    TesseractDictionaryEnglish = 2
    TesseractDictionaryFrench = 3
    TesseractDictionaryItalian = 4
    TesseractDictionaryDutch = 5
    TesseractDictionaryPortuguese = 6
    TesseractDictionarySpanish = 7
    TesseractDictionaryVietnamese = 8
    TesseractDictionaryPolish = 9
    TesseractDictionaryBasque = 10
    TesseractDictionaryCustom1 = 1001
    TesseractDictionaryCustom2 = 1002
    TesseractDictionaryCustom3 = 1003
    TesseractDictionaryCustom4 = 1004
    TesseractDictionaryCustom5 = 1005
End Enum
Public Enum DocumentType
    ''' <summary>
    ''' Unknown (0) is the default for an unset variable.
    ''' </summary>
    DocumentTypeUnknown = 0
    DocumentTypeBitmap = 1
    DocumentTypeMetaFile = 2
    DocumentTypePDF = 3
End Enum
Public Enum MouseButton
    ''' <summary>
    ''' Each button is its own power-of-two bit, so pressed buttons combine with Or, for example
    ''' Left Or Middle = 5, and each one is tested with And.
    ''' </summary>
    MouseButtonLeft = 1
    MouseButtonRight = 2
    MouseButtonMiddle = 4
End Enum
Public Enum TagType
    ''' <summary>
    ''' Values run consecutively from 1 to 12, and 0 has no member.
    ''' </summary>
    TagTypeByte = 1
    TagTypeASCII = 2
    TagTypeShort = 3
    TagTypeLong = 4
    TagTypeRational = 5
    TagTypeSByte = 6
    TagTypeUndefined = 7
    TagTypeSShort = 8
    TagTypeSLong = 9
    TagTypeSRational = 10
    TagTypeFloat = 11
    TagTypeDouble = 12
End Enum
''' <summary>
''' Members are listed roughly alphabetically by name, not by value, so a lookup has to go by
''' numeric value; each value in this enum is distinct.
''' </summary>
Public Enum Tags
    TagArtist = 315
    TagBitsPerSample = 258
    TagCellHeight = 265
    TagCellWidth = 264
    TagChrominanceTable = 20625
    TagColorMap = 320
    TagColorTransferFunction = 20506
    TagCompression = 259
    TagContrast = 41992
    TagCopyright = 33432
    TagCustomRendered = 41985
    TagDateTime = 306
    TagDeviceSettingDescription = 41995
    TagDigitalZoomRatio = 41988
    TagDocumentName = 269
    TagDotRange = 336
    TagEquipMake = 271
    TagEquipModel = 272
    TagExifAperture = 37378
    TagExifAttributeInformation = 225
    TagExifBrightness = 37379
    TagExifCfaPattern = 41730
    TagExifColorSpace = 40961
    TagExifCompBPP = 37122
    TagExifCompConfig = 37121
    TagExifDTDigitized = 36868
    TagExifDTDigSS = 37522
    TagExifDTOrig = 36867
    TagExifDTOrigSS = 37521
    TagExifDTSubsec = 37520
    TagExifExposureBias = 37380
    TagExifExposureIndex = 41493
    TagExifExposureProg = 34850
    TagExifExposureTime = 33434
    TagExifExtendedData = 226
    TagExifFileSource = 41728
    TagExifFlash = 37385
    TagExifFlashEnergy = 41483
    TagExifFNumber = 33437
    TagExifFocalLength = 37386
    TagExifFocalResUnit = 41488
    TagExifFocalXRes = 41486
    TagExifFocalYRes = 41487
    TagExifFPXVer = 40960
    TagExifIFD = 34665
    TagExifInterop = 40965
    TagExifISOSpeed = 34855
    TagExifLightSource = 37384
    TagExifMakerNote = 37500
    TagExifMaxAperture = 37381
    TagExifMeteringMode = 37383
    TagExifOECF = 34856
    TagExifPixXDim = 40962
    TagExifPixYDim = 40963
    TagExifRelatedWav = 40964
    TagExifSceneType = 41729
    TagExifSensingMethod = 41495
    TagExifShutterSpeed = 37377
    TagExifSpatialFR = 41484
    TagExifSpectralSense = 34852
    TagExifSubjectDist = 37382
    TagExifSubjectLoc = 41492
    TagExifUserComment = 37510
    TagExifVer = 36864
    TagExposureMode = 41986
    TagExtraSamples = 338
    TagFillOrder = 266
    TagFocalLengthIn35mmFilm = 41989
    TagFrameDelay = 20736
    TagFreeByteCounts = 289
    TagFreeOffset = 288
    TagGainControl = 41991
    TagGamma = 769
    ''' <summary>
    ''' The Gps members use small values from 0 to 30, and every other member here is 225 or more,
    ''' so the two groups never collide inside this enum.
    ''' </summary>
    TagGpsAltitude = 6
    TagGpsAltitudeRef = 5
    TagGpsAreaInformation = 28
    TagGpsDateStamp = 29
    TagGpsDestBear = 24
    TagGpsDestBearRef = 23
    TagGpsDestDist = 26
    TagGpsDestDistRef = 25
    TagGpsDestLat = 20
    TagGpsDestLatRef = 19
    TagGpsDestLong = 22
    TagGpsDestLongRef = 21
    TagGpsDifferential = 30
    TagGpsGpsDop = 11
    TagGpsGpsMeasureMode = 10
    TagGpsGpsSatellites = 8
    TagGpsGpsStatus = 9
    TagGpsGpsTime = 7
    TagGpsIFD = 34853
    TagGpsImgDir = 17
    TagGpsImgDirRef = 16
    TagGpsLatitude = 2
    TagGpsLatitudeRef = 1
    TagGpsLongitude = 4
    TagGpsLongitudeRef = 3
    TagGpsMapDatum = 18
    TagGpsProcessingMethod = 27
    TagGpsSpeed = 13
    TagGpsSpeedRef = 12
    TagGpsTrack = 15
    TagGpsTrackRef = 14
    ''' <summary>
    ''' TagGpsVer is 0, so an unset Tags variable compares equal to it rather than to "no tag".
    ''' </summary>
    TagGpsVer = 0
    TagGrayResponseCurve = 291
    TagGrayResponseUnit = 290
    TagGridSize = 20497
    TagHalftoneDegree = 20492
    TagHalftoneHints = 321
    TagHalftoneLPI = 20490
    TagHalftoneLPIUnit = 20491
    TagHalftoneMisc = 20494
    TagHalftoneScreen = 20495
    TagHalftoneShape = 20493
    TagHostComputer = 316
    TagICCProfile = 34675
    TagICCProfileDescriptor = 770
    TagImageDescription = 270
    TagImageHeight = 257
    TagImageTitle = 800
    TagImageWidth = 256
    TagInkNames = 333
    TagInkSet = 332
    TagJPEGACTables = 521
    TagJPEGDCTables = 520
    TagJPEGInterFormat = 513
    TagJPEGInterLength = 514
    TagJPEGLosslessPredictors = 517
    TagJPEGPointTransforms = 518
    TagJPEGProc = 512
    TagJPEGQTables = 519
    TagJPEGQuality = 20496
    TagJPEGRestartInterval = 515
    TagLoopCount = 20737
    TagLuminanceTable = 20624
    TagMaxSampleValue = 281
    TagMinSampleValue = 280
    TagNewSubfileType = 254
    TagNumberOfInks = 334
    TagOrientation = 274
    TagPageName = 285
    TagPageNumber = 297
    TagPaletteHistogram = 20755
    TagPhotometricInterp = 262
    TagPhotoshopSettings = 34377
    TagPixelPerUnitX = 20753
    TagPixelPerUnitY = 20754
    TagPixelUnit = 20752
    TagPlanarConfig = 284
    TagPredictor = 317
    TagPrimaryChromaticities = 319
    TagPrintFlags = 20485
    TagPrintFlagsBleedWidth = 20488
    TagPrintFlagsBleedWidthScale = 20489
    TagPrintFlagsCrop = 20487
    TagPrintFlagsVersion = 20486
    TagPrintIMData = 50341
    ''' <summary>
    ''' TagREFBlackWhite uses 532, lying just above the TagYCbCr members at 529 to 531, and a new
    ''' value must avoid all existing numbers because duplicates would make the names aliases.
    ''' </summary>
    TagREFBlackWhite = 532
    TagResolutionUnit = 296
    TagResolutionXLengthUnit = 20483
    TagResolutionXUnit = 20481
    TagResolutionYLengthUnit = 20484
    TagResolutionYUnit = 20482
    TagRowsPerStrip = 278
    TagSampleFormat = 339
    TagSamplesPerPixel = 277
    TagSaturation = 41993
    TagSceneCaptureType = 41990
    TagSharpness = 41994
    TagSMaxSampleValue = 341
    TagSMinSampleValue = 340
    TagSoftwareUsed = 305
    TagSRGBRenderingIntent = 771
    TagStripBytesCount = 279
    TagStripOffsets = 273
    TagSubfileType = 255
    TagSubjectArea = 37396
    TagSubjectDistanceRange = 41996
    TagT4Option = 292
    TagT6Option = 293
    TagTargetPrinter = 337
    TagThreshHolding = 263
    TagThumbnailArtist = 20532
    TagThumbnailBitsPerSample = 20514
    TagThumbnailColorDepth = 20501
    TagThumbnailCompressedSize = 20505
    TagThumbnailCompression = 20515
    TagThumbnailCopyRight = 20539
    TagThumbnailData = 20507
    TagThumbnailDateTime = 20531
    TagThumbnailEquipMake = 20518
    TagThumbnailEquipModel = 20519
    TagThumbnailFormat = 20498
    TagThumbnailHeight = 20500
    TagThumbnailImageDescription = 20517
    TagThumbnailImageHeight = 20513
    TagThumbnailImageWidth = 20512
    TagThumbnailOrientation = 20521
    TagThumbnailPhotometricInterp = 20516
    TagThumbnailPlanarConfig = 20527
    TagThumbnailPlanes = 20502
    TagThumbnailPrimaryChromaticities = 20534
    TagThumbnailRawBytes = 20503
    TagThumbnailRefBlackWhite = 20538
    TagThumbnailResolutionUnit = 20528
    TagThumbnailResolutionX = 20525
    TagThumbnailResolutionY = 20526
    TagThumbnailRowsPerStrip = 20523
    TagThumbnailSamplesPerPixel = 20522
    TagThumbnailSize = 20504
    TagThumbnailSoftwareUsed = 20530
    TagThumbnailStripBytesCount = 20524
    TagThumbnailStripOffsets = 20520
    TagThumbnailTransferFunction = 20529
    TagThumbnailWhitePoint = 20533
    TagThumbnailWidth = 20499
    TagThumbnailYCbCrCoefficients = 20535
    TagThumbnailYCbCrPositioning = 20537
    TagThumbnailYCbCrSubsampling = 20536
    TagTileByteCounts = 325
    TagTileLength = 323
    TagTileOffset = 324
    TagTileWidth = 322
    TagTimeZoneOffset = 34858
    TagTransferFuncition = 301
    TagTransferRange = 342
    TagWangAnnotations = 32932
    TagWhiteBalance = 41987
    TagWhitePoint = 318
    TagXMLPackets = 700
    TagXPosition = 286
    ''' <summary>
    ''' The lower-case spelling does not matter, because Visual Basic names are case-insensitive and
    ''' references written as TagXResolution resolve to this member.
    ''' </summary>
    tagXResolution = 282
    TagYCbCrCoefficients = 529
    TagYCbCrPositioning = 531
    TagYCbCrSubsampling = 530
    TagYPosition = 287
    TagYResolution = 283
End Enum
