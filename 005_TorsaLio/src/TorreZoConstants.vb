''' <summary>
''' Specifies an alignment.
''' </summary>
Public Enum BarcodeAlign
    ''' <summary>Text will be aligned to left</summary>
    BarcodeAlignLeft = 0
    ''' <summary>Text will be centered</summary>
    BarcodeAlignCenter = 1
    ''' <summary>Text will be aligned to right</summary>
    BarcodeAlignRight = 2
End Enum

''' <summary>
''' Specifies scan mode.
''' </summary>
Public Enum Barcode1DReaderScanMode As Byte
    ''' <summary>Favor speed</summary>
    BestSpeed = 0
    ''' <summary>Favor quality</summary>
    BestQuality = 1
    ''' <summary>The mode the reader picks by itself (the default, favouring speed).</summary>
    Barcode1DReaderScanModeAutoDetect = BestSpeed
    ''' <summary>Flag added to the mode: barcodes whose checksum fails are reported too.</summary>
    ReturnCorruptedBarcodes = 2
End Enum

''' <summary>
''' Specifies scan mode.
''' </summary>
Public Enum BarcodePDF417ReaderScanMode As Byte
    ''' <summary>Favor speed</summary>
    BestSpeed = 0
    ''' <summary>Favor quality</summary>
    BestQuality = 1
End Enum

''' <summary>
''' Specifies scan mode.
''' </summary>
Public Enum BarcodeDataMatrixReaderScanMode As Byte
    ''' <summary>Favor speed</summary>
    BestSpeed = 0
    ''' <summary>Favor quality</summary>
    BestQuality = 1
    ''' <summary>The mode the reader picks by itself (the default, favouring speed).</summary>
    BarcodeDataMatrixReaderScanModeAuto = BestSpeed
End Enum

''' <summary>
''' Specifies scan mode.
''' </summary>
Public Enum BarcodeQRReaderScanMode As Byte
    ''' <summary>Favor speed</summary>
    BestSpeed = 0
    ''' <summary>Favor quality</summary>
    BestQuality = 1
End Enum


''' <summary>
''' Bitonal reduction method.
''' </summary>
Public Enum BitonalReduction
    ''' <summary>Nearest color scan method</summary>
    NearestColor = 1
    ''' <summary>Ordered dither method</summary>
    OrderedDither = 2
    ''' <summary>Burke dither method</summary>
    Burke = 3
    ''' <summary>Stucki dither method</summary>
    Stucki = 4
    ''' <summary>Floyd-Steinberg dither method</summary>
    FloydSteinberg = 5
End Enum

''' <summary>
''' Specifies a blob remove mode.
''' </summary>
Public Enum BlobRemoveMode As Byte
    ''' <summary>Favor quality meaning that results are as should be</summary>
    FavorQuality = 0
    ''' <summary>Favor speed meaning that results may vary slightly but the processing speed is as fast as possible</summary>
    FavorSpeed = 1
End Enum

''' <summary>
''' Specifies a color channel.
''' </summary>
Public Enum ColorKey
    ''' <summary>Specifies the blue color channel.</summary>
    ColorKeyBlue = 0
    ''' <summary>Specifies the green color channel.</summary>
    ColorKeyGreen = 1
    ''' <summary>Specifies the red color channel.</summary>
    ColorKeyRed = 2
End Enum

''' <summary>
''' Specifies a display quality.
''' </summary>
Public Enum DisplayQuality
    ''' <summary>Nearest Neighbor</summary>
    DisplayQualityLow = 0
    ''' <summary>Bilinear interpolation</summary>
    DisplayQualityBilinear = 1
    ''' <summary>Bicubic interpolation</summary>
    DisplayQualityBicubic = 2
    ''' <summary>Bilinear interpolation and duplicates pixels (stretch only)</summary>
    DisplayQualityBilinearHQ = 3
    ''' <summary>Bicubic interpolation and duplicates pixels (stretch only)</summary>
    DisplayQualityBicubicHQ = 4
End Enum

''' <summary>
''' Specifies a document type.
''' </summary>
Public Enum DocumentType
    ''' <summary>Document type is unknown</summary>
    DocumentTypeUnknown = 0
    ''' <summary>Document type is a bitmap</summary>
    DocumentTypeBitmap = 1
    ''' <summary>Document type is a vector</summary>
    DocumentTypeMetaFile = 2
    ''' <summary>Document type is a pdf</summary>
    DocumentTypePDF = 3
End Enum

''' <summary>
''' Specifies an exr compression.
''' </summary>
Public Enum ExrCompression
    ''' <summary>Default</summary>
    ExrCompressionDefault = 0
    ''' <summary>Float</summary>
    ExrCompressionFloat = 1
    ''' <summary>No compression</summary>
    ExrCompressionNone = 2
    ''' <summary>Zip compression</summary>
    ExrCompressionZip = 4
    ''' <summary>Piz compression</summary>
    ExrCompressionPiz = 8
    ''' <summary>Pxr24 compression</summary>
    ExrCompressionPxr24 = 16
    ''' <summary>B44 compression</summary>
    ExrCompressionB44 = 32
    ''' <summary>LC compression</summary>
    ExrCompressionLC = 64
End Enum

''' <summary>
''' Specifies a foreground mix mode.
''' </summary>
Public Enum ForegroundMixMode
    ''' <summary>Undefined</summary>
    ForegroundMixModeUNDEFINED = -1
    ''' <summary>BLACK</summary>
    ForegroundMixModeBLACK = 1
    ''' <summary>NOTMERGEPEN</summary>
    ForegroundMixModeNOTMERGEPEN = 2
    ''' <summary>MASKNOTPEN</summary>
    ForegroundMixModeMASKNOTPEN = 3
    ''' <summary>NOTCOPYPEN</summary>
    ForegroundMixModeNOTCOPYPEN = 4
    ''' <summary>MASKPENNOT</summary>
    ForegroundMixModeMASKPENNOT = 5
    ''' <summary>NOT</summary>
    ForegroundMixModeNOT = 6
    ''' <summary>XORPEN</summary>
    ForegroundMixModeXORPEN = 7
    ''' <summary>NOTMASKPEN</summary>
    ForegroundMixModeNOTMASKPEN = 8
    ''' <summary>MASKPEN</summary>
    ForegroundMixModeMASKPEN = 9
    ''' <summary>NOTXORPEN</summary>
    ForegroundMixModeNOTXORPEN = 10
    ''' <summary>NOP</summary>
    ForegroundMixModeNOP = 11
    ''' <summary>MERGENOTPEN</summary>
    ForegroundMixModeMERGENOTPEN = 12
    ''' <summary>COPYPEN</summary>
    ForegroundMixModeCOPYPEN = 13
    ''' <summary>MERGEPENNOT</summary>
    ForegroundMixModeMERGEPENNOT = 14
    ''' <summary>MERGEPEN</summary>
    ForegroundMixModeMERGEPEN = 15
    ''' <summary>WHITE</summary>
    ForegroundMixModeWHITE = 16
End Enum

''' <summary>
''' Specifies an image color key.
''' </summary>
Public Enum ImageColorSpace
    ''' <summary>Unknown color space</summary>
    ImageColorSpaceUnknown = 0
    ''' <summary>RGB color space</summary>
    ImageColorSpaceRGB = 1
    ''' <summary>CMYK color space</summary>
    ImageColorSpaceCMYK = 2
    ''' <summary>Gray color space</summary>
    ImageColorSpaceGRAY = 3
    ''' <summary>YCbCr color space</summary>
    ImageColorSpaceYCBCR = 4
    ''' <summary>YCCK color space (CMYK JPEG color space)</summary>
    ImageColorSpaceYCCK = 5
End Enum

''' <summary>
''' Specifies a color key profile.
''' </summary>
Public Enum GdPictureOutputIntent
    ''' <summary>Intent is Unknown (no detection possible).</summary>
    IntentUnknown = -1
    ''' <summary>Black/White</summary>
    IntentBlackWhite = 0
    ''' <summary>Grayscale</summary>
    IntentGrayscale = 1
    ''' <summary>Color</summary>
    IntentColor = 2
End Enum


''' <summary>
''' Specifies a holepunch margins.
''' </summary>
Public Enum HolePunchMargins
    ''' <summary> The Left side.</summary>
    MarginLeft = 1
    ''' <summary>The Right side.</summary>
    MarginRight = 2
    ''' <summary>The Top side.</summary>
    MarginTop = 4
    ''' <summary>The Bottom side.</summary>
    MarginBottom = 8
End Enum

''' <summary>
''' Each record pairs a tag with its raw bytes. Because this is a structure, assigning it to another
''' variable copies the fields, but both copies still point to the same ValueB array. A change made
''' to the bytes through one copy shows up in the other.
''' </summary>
Friend Structure IPTC
    ''' <summary>
    ''' An enum field can still hold a number that has no named member, so a tag missing from
    ''' IPTCTags can be stored here. Every named value has high byte 2, and the low byte picks the
    ''' tag. For example, &amp;H278 splits into &amp;H02 and &amp;H78 (120).
    ''' </summary>
    Friend ID As IPTCTags
    Friend Length As Int32
    ''' <summary>
    ''' This field is a plain Int16 rather than TagType, so any 16-bit value is accepted and nothing
    ''' limits it to the TagType range.
    ''' </summary>
    Friend type As Int16
    ''' <summary>
    ''' In a new or default record this array is Nothing, not empty, so check it before reading its
    ''' Length.
    ''' </summary>
    Friend ValueB() As Byte
    Friend Count As Int32
End Structure

''' <summary>
''' Specifies an IPTCTag
''' </summary>
Public Enum IPTCTags
    ''' <summary>Record version</summary>
    IPTCTagRecordVersion = &H200
    ''' <summary>Caption</summary>
    IPTCTagCaption = &H278
    ''' <summary>Writer</summary>
    IPTCTagWriter = &H27A
    ''' <summary>Headline</summary>
    IPTCTagHeadline = &H269
    ''' <summary>Special instructions</summary>
    IPTCTagSpecialInstructions = &H228
    ''' <summary>BYLINE</summary>
    IPTCTagByLine = &H250
    ''' <summary>BYLINETITLE</summary>
    IPTCTagByLineTitle = &H255
    ''' <summary>Credit</summary>
    IPTCTagCredit = &H26E
    ''' <summary>Source</summary>
    IPTCTagSource = &H273
    ''' <summary>Object name</summary>
    IPTCTagObjectName = &H205
    ''' <summary>Date created</summary>
    IPTCTagDateCreated = &H237
    ''' <summary>City</summary>
    IPTCTagCity = &H25A
    ''' <summary>Province of state</summary>
    IPTCTagProvinceOfState = &H25F
    ''' <summary>Country of primary location</summary>
    IPTCTagCountryOfPrimaryLocation = &H265
    ''' <summary>Original transmission reference</summary>
    IPTCTagOriginalTransmissionReference = &H267
    ''' <summary>Category</summary>
    IPTCTagCategory = &H20F
    ''' <summary>Supplemental categories</summary>
    IPTCTagSupplementalCategories = &H214
    ''' <summary>Urgency</summary>
    IPTCTagUrgency = &H20A
    ''' <summary>Keywords</summary>
    IPTCTagKeywords = &H219
    ''' <summary>Copyright notice</summary>
    IPTCTagCopyrightNotice = &H274
    ''' <summary>Release date</summary>
    IPTCTagReleaseDate = &H21E
    ''' <summary>Release time</summary>
    IPTCTagReleaseTime = &H223
    ''' <summary>Time created</summary>
    IPTCTagTimeCreated = &H23C
    ''' <summary>Originating program</summary>
    IPTCTagOriginatingProgram = &H241
End Enum

''' <summary>
''' Specifies an icon size.
''' </summary>
Public Enum IconSize
    ''' <summary>Icon is 16x16 pixels</summary>
    IconSize16x16 = 0
    ''' <summary>Icon is 32x32 pixels</summary>
    IconSize32x32 = 1
End Enum

''' <summary>
''' Specifies a Jpeg transformation.
''' </summary>
Public Enum JPEGTransformation
    ''' <summary>90 degrees clockwise rotation</summary>
    JPEGTransformationotate90 = &HD
    ''' <summary>180 degrees clockwise rotation</summary>
    JPEGTransformationRotate180 = &HE
    ''' <summary>270 degrees clockwise rotation</summary>
    JPEGTransformationRotate270 = &HF
    ''' <summary>Horizontal flip</summary>
    JPEGTransformationFlipHorizontal = &H10
    ''' <summary>Vertical flip</summary>
    JPEGTransformationFlipVertical = &H11
End Enum

''' <summary>
''' Specifies a lines orientation.
''' </summary>
Public Enum LineRemoveOrientation
    ''' <summary>Horizontal</summary>
    Horizontal = 1
    ''' <summary>Vertical</summary>
    Vertical = 2
End Enum

''' <summary>
''' Specifies a mouse button.
''' </summary>
Public Enum MouseButton
    ''' <summary>No button is pushed down</summary>
    MouseButtonNone = 0
    ''' <summary>The left mouse button is pushed down</summary>
    MouseButtonLeft = 1
    ''' <summary>The right mouse button is pushed down</summary>
    MouseButtonRight = 2
    ''' <summary>The center mouse button is pushed down</summary>
    MouseButtonMiddle = 4
    ''' <summary>The first X button is pushed down</summary>
    MouseButtonXButton1 = 8
    ''' <summary>The second X button is pushed down</summary>
    MouseButtonXButton2 = 16
End Enum

''' <summary>
''' Specifies tag type.
''' </summary>
Public Enum TagType
    ''' <summary>Byte</summary>
    TagTypeByte = 1
    ''' <summary>ASCII</summary>
    TagTypeASCII = 2
    ''' <summary>Short</summary>
    TagTypeShort = 3
    ''' <summary>Long</summary>
    TagTypeLong = 4
    ''' <summary>Rational</summary>
    TagTypeRational = 5
    ''' <summary>SByte</summary>
    TagTypeSByte = 6
    ''' <summary>Undefined</summary>
    TagTypeUndefined = 7
    ''' <summary>SShort</summary>
    TagTypeSShort = 8
    ''' <summary>SLong</summary>
    TagTypeSLong = 9
    ''' <summary>SRational</summary>
    TagTypeSRational = 10
    ''' <summary>Float</summary>
    TagTypeFloat = 11
    ''' <summary>Double</summary>
    TagTypeDouble = 12
End Enum

''' <summary>
''' Specifies an image context.
''' </summary>
Public Enum ImagingContext
    ''' <summary>Imaging context is a document</summary>
    ContextDocument = 0
    ''' <summary>Imaging context is a photo</summary>
    ContextPhoto = 1
End Enum

''' <summary>
''' Specifies a palette type.
''' </summary>
Public Enum PaletteType
    ''' <summary>Palette type is unknown</summary>
    PaletteTypeUndefined = 0
    ''' <summary>Palette type has alpha channel</summary>
    PaletteTypeHasAlpha = 1
    ''' <summary>Palette type is grayscale</summary>
    PaletteTypeGrayScale = 2
    ''' <summary>Palette type is grayscale and has an alpha channel</summary>
    PaletteTypeGrayScaleAlpha = 3
    ''' <summary>Palette type is halftone</summary>
    PaletteTypeHalfTone = 4
    ''' <summary>Palette type is halftone and has an alpha channel</summary>
    PaletteTypeHalfToneAlpha = 5
End Enum

''' <summary>
''' Specifies a PDF action type.
''' </summary>
Public Enum PdfActionType
    ''' <summary>Type unknown</summary>
    ActionTypeUnknown = -1
    ''' <summary>Go to</summary>
    ActionTypeGoTo = 0
    ''' <summary>Go to remote</summary>
    ActionTypeGoToR = 1
    ''' <summary>Go to embedded</summary>
    ActionTypeGoToE = 2
    ''' <summary>Launch</summary>
    ActionTypeLaunch = 3
    ''' <summary>Thread</summary>
    ActionTypeThread = 4
    ''' <summary>URI</summary>
    ActionTypeURI = 5
    ''' <summary>Sound</summary>
    ActionTypeSound = 6
    ''' <summary>Movie</summary>
    ActionTypeMovie = 7
    ''' <summary>Hide</summary>
    ActionTypeHide = 8
    ''' <summary>Named</summary>
    ActionTypeNamed = 9
    ''' <summary>Submit form</summary>
    ActionTypeSubmitForm = 10
    ''' <summary>Reset form</summary>
    ActionTypeResetForm = 11
    ''' <summary>Import data</summary>
    ActionTypeImportData = 12
    ''' <summary>JavaScript</summary>
    ActionTypeJavaScript = 13
    ''' <summary>Set OCG State</summary>
    ActionTypeSetOCGState = 14
    ''' <summary>Rendition</summary>
    ActionTypeRendition = 15
    ''' <summary>Trans</summary>
    ActionTypeTrans = 16
    ''' <summary>GoTo3dView</summary>
    ActionTypeGoTo3DView = 17
End Enum

''' <summary>
''' Specifies a PDF annotation border style.
''' </summary>
Public Enum PdfAnnotationBorderStyle
    ''' <summary>Border style is solid</summary>
    PdfAnnotationBorderStyleSolid = 0
    ''' <summary>Border style is dashed</summary>
    PdfAnnotationBorderStyleDashed = 1
    ''' <summary>Border style is beveled</summary>
    PdfAnnotationBorderStyleBeveled = 2
    ''' <summary>Border style is inset</summary>
    PdfAnnotationBorderStyleInset = 3
    ''' <summary>Border style is underline</summary>
    PdfAnnotationBorderStyleUnderline = 4
End Enum

''' <summary>
''' Specifies a PDF annotation flag.
''' </summary>
Public Enum PdfAnnotationFlag
    ''' <summary>No flag</summary>
    PdfAnnotationFlagDefault = 0
    ''' <summary>Invisible flag</summary>
    PdfAnnotationFlagInvisible = 1
    ''' <summary>Hidden flag</summary>
    PdfAnnotationFlagHidden = 4
    ''' <summary>Print flag</summary>
    PdfAnnotationFlagPrint = 8
    ''' <summary>No zoom flag</summary>
    PdfAnnotationFlagNoZoom = 16
    ''' <summary>No rotate flag</summary>
    PdfAnnotationFlagNoRotate = 32
    ''' <summary>No view flag</summary>
    AnnotationFlagNoView = 64
    ''' <summary>Read-only flag</summary>
    PdfAnnotationFlagReadOnly = 128
    ''' <summary>Locked flag</summary>
    PdfAnnotationFlagLocked = 256
    ''' <summary>Toggle no view flag</summary>
    PdfAnnotationFlagToggleNoView = 512
    ''' <summary>Lock content flag</summary>
    PdfAnnotationFlagLockedContents = 1024
End Enum

''' <summary>
''' Specifies a PDF annotation line ending style.
''' </summary>
Public Enum PdfAnnotationLineEndingStyle
    ''' <summary>Style is square</summary>
    PdfAnnotationLineEndingStyleSquare = 0
    ''' <summary>Style is circle</summary>
    PdfAnnotationLineEndingStyleCircle = 1
    ''' <summary>Style is diamond</summary>
    PdfAnnotationLineEndingStyleDiamond = 2
    ''' <summary>Style is open arrow</summary>
    PdfAnnotationLineEndingStyleOpenArrow = 3
    ''' <summary>Style is closed arrow</summary>
    PdfAnnotationLineEndingStyleClosedArrow = 4
    ''' <summary>Style is none</summary>
    PdfAnnotationLineEndingStyleNone = 5
    ''' <summary>Style is butt</summary>
    PdfAnnotationLineEndingStyleButt = 6
    ''' <summary>Style is open arrow</summary>
    PdfAnnotationLineEndingStyleROpenArrow = 7
    ''' <summary>Style is closed arrow</summary>
    PdfAnnotationLineEndingStyleRClosedArrow = 8
    ''' <summary>Style is slash.</summary>
    PdfAnnotationLineEndingStyleSlash = 9
End Enum

''' <summary>
''' Specifies a PDF blend mode.
''' </summary>
Public Enum PdfBlendMode
    ''' <summary>Blend mode is 'normal'</summary>
    PdfBlendModeNormal = 0
    ''' <summary>Blend mode is 'multiply'</summary>
    PdfBlendModeMultiply = 1
    ''' <summary>Blend mode is 'screen'</summary>
    PdfBlendModeScreen = 2
    ''' <summary>Blend mode is 'overlay'</summary>
    PdfBlendModeOverLay = 3
    ''' <summary>Blend mode is 'darken'</summary>
    PdfBlendModeDarken = 4
    ''' <summary>Blend mode is 'lighten'</summary>
    PdfBlendModeLighten = 5
    ''' <summary>Blend mode is 'color dodge'</summary>
    PdfBlendModeColorDodge = 6
    ''' <summary>Blend mode is 'color burn'</summary>
    PdfBlendModeColorBurn = 7
    ''' <summary>Blend mode is 'hard light'</summary>
    PdfBlendModeHardLight = 8
    ''' <summary>Blend mode is 'soft light'</summary>
    PdfBlendModeSoftLight = 9
    ''' <summary>Blend mode is 'difference'</summary>
    PdfBlendModeDifference = 10
    ''' <summary>Blend mode is 'exclusion'</summary>
    PdfBlendModeExclusion = 11
    ''' <summary>Blend mode is 'hue'</summary>
    PdfBlendModeHue = 12
    ''' <summary>Blend mode is 'saturation'</summary>
    PdfBlendModeSaturation = 13
    ''' <summary>Blend mode is 'color'</summary>
    PdfBlendModeColor = 14
    ''' <summary>Blend mode is 'luminosity'</summary>
    PdfBlendModeLuminosity = 15
End Enum

''' <summary>
''' Specifies a PDF image compression type.
''' </summary>
Public Enum PdfCompression
    ''' <summary>No compression</summary>
    PdfCompressionNone = 0
    ''' <summary>ZIP</summary>
    PdfCompressionFlate = 1
    ''' <summary>CCITT4</summary>
    PdfCompressionCCITT4 = 2
    ''' <summary>JPG</summary>
    PdfCompressionJPEG = 3
    ''' <summary>Jbig2</summary>
    PdfCompressionJBIG2 = 4
End Enum

''' <summary>
''' Specifies a PDF destination type.
''' </summary>
Public Enum PdfDestinationType
    ''' <summary>Undefined</summary>
    DestinationTypeUndefined = -1
    ''' <summary>XYZ</summary>
    DestinationTypeXYZ = 0
    ''' <summary>Fit</summary>
    DestinationTypeFit = 1
    ''' <summary>FitH</summary>
    DestinationTypeFitH = 2
    ''' <summary>FitV</summary>
    DestinationTypeFitV = 3
    ''' <summary>FitBox</summary>
    DestinationTypeFitR = 4
    ''' <summary>FitB</summary>
    DestinationTypeFitB = 5
    ''' <summary>FitBH</summary>
    DestinationTypeFitBH = 6
    ''' <summary>FitBV</summary>
    DestinationTypeFitBV = 7
End Enum

''' <summary>
''' Specifies a PDF encryption method.
''' </summary>
Public Enum PdfEncryption
    ''' <summary>Encryption is unknown</summary>
    PdfEncryptionUnknown = -1
    ''' <summary>No encryption</summary>
    PdfEncryptionNone = 0
    ''' <summary>RC4 with 40 bit encryption key</summary>
    PdfEncryption40BitRC4 = 1
    ''' <summary>RC4 with 128 bit encryption key</summary>
    PdfEncryption128BitRC4 = 2
    ''' <summary>AES with 128 bit encryption key</summary>
    PdfEncryption128BitAES = 3
    ''' <summary>AES with 256 bit encryption key</summary>
    PdfEncryption256BitAES = 4
End Enum

''' <summary>
''' Specifies a PDF fill mode.
''' </summary>
Public Enum PdfFillMode
    ''' <summary>Non zero winding - the region is filled if the sum of the clockwise and counterclockwise edges is non-zero.</summary>
    PdfFillModeWinding = 0
    ''' <summary>Even-odd Rule - the region is filled if the number of edges is odd.</summary>
    PdfFillModeAlternate = 1
End Enum

''' <summary>
''' Specifies a form field type.
''' </summary>
Public Enum PdfFormFieldType
    ''' <summary>Type is unknown</summary>
    PdfFormFieldTypeUnknown = 0
    ''' <summary>Form field is a push buttom</summary>
    PdfFormFieldTypePushButton = 1
    ''' <summary>Form field is a checkbox</summary>
    PdfFormFieldTypeCheckBoxButton = 2
    ''' <summary>Form field is a radio button</summary>
    PdfFormFieldTypeRadioButton = 3
    ''' <summary>Form field is a text box</summary>
    PdfFormFieldTypeText = 4
    ''' <summary>Form field is a combo or list box</summary>
    PdfFormFieldTypeChoice = 5
    ''' <summary>Form field is a signature</summary>
    PdfFormFieldTypeSignature = 6
End Enum

''' <summary>
''' Specifies the type of mask used to render an image.
''' </summary>
Public Enum PdfImageMaskType
    ''' <summary>No mask</summary>
    MaskTypeNone = 0
    ''' <summary>1bpp stencil mask</summary>
    MaskTypeStencil = 1
    ''' <summary>Explicit (image) mask</summary>
    MaskTypeExplicit = 2
    ''' <summary>Smooth (grayscale) mask</summary>
    MaskTypeSoft = 3
    ''' <summary>Color key mask</summary>
    MaskTypeColorKey = 4
End Enum

''' <summary>
''' Specifies a PDF line cap style.
''' </summary>
Public Enum PdfLineCapStyle
    ''' <summary>Line cap style is butt</summary>
    PdfLineCapStyleButt = 0
    ''' <summary>Line cap style is round</summary>
    PdfLineCapStyleRound = 1
    ''' <summary>Line cap style is projecting</summary>
    PdfLineCapStyleProjectingSquare = 2
End Enum

''' <summary>
''' Specifies a PDF line join style.
''' </summary>
Public Enum PdfLineJoinStyle
    ''' <summary>Line join style is iter</summary>
    PdfLineJoinStyleMiter = 0
    ''' <summary>Line join style is round</summary>
    PdfLineJoinStyleRound = 1
    ''' <summary>Line join style is bevel</summary>
    PdfLineJoinStyleBevel = 2
End Enum

''' <summary>
''' Specifies a PDF measurement unit.
''' </summary>
Public Enum PdfMeasurementUnit
    ''' <summary>Point</summary>
    PdfMeasurementUnitPoint = 0
    ''' <summary>Millimeter</summary>
    PdfMeasurementUnitMillimeter = 1
    ''' <summary>Centimeter</summary>
    PdfMeasurementUnitCentimeter = 2
    ''' <summary>Inch</summary>
    PdfMeasurementUnitInch = 3
End Enum

''' <summary>
''' Specifies a PDF origin.
''' </summary>
Public Enum PdfOrigin
    ''' <summary>Bottom left origin</summary>
    PdfOriginBottomLeft = 0
    ''' <summary>Top left origin</summary>
    PdfOriginTopLeft = 1
    ''' <summary>Top/right origin</summary>
    PdfOriginTopRight = 2
    ''' <summary>Bottom right origin</summary>
    PdfOriginBottomRight = 3
End Enum

''' <summary>
''' Specifies a PDF page box.
''' </summary>
Public Enum PdfPageBox
    ''' <summary>Page box is a MediaBox</summary>
    PdfPageBoxMediaBox = 0
    ''' <summary>Page box is a CropBox</summary>
    PdfPageBoxCropBox = 1
    ''' <summary>Page box is a BleedBox</summary>
    PdfPageBoxBleedBox = 2
    ''' <summary>Page box is a TrimBox</summary>
    PdfPageBoxTrimBox = 3
    ''' <summary>Page box is an ArtBox</summary>
    PdfPageBoxArtBox = 4
End Enum

''' <summary>
''' Specifies a PDF page orientation.
''' </summary>
Public Enum PdfPageOrientation
    ''' <summary>Undefined</summary>
    PdfPageOrientationUndefined = -1
    ''' <summary>Portrait</summary>
    PdfPageOrientationPortrait = 0
    ''' <summary>Landscape</summary>
    PdfPageOrientationLandscape = 1
End Enum

''' <summary>
''' Specifies a PDF right for a PDF encryption.
''' </summary>
Public Enum PdfRight
    ''' <summary>Upknown</summary>
    PdfRightUndefined = -1
    ''' <summary>Can view</summary>
    PdfRightCanView = 0
    ''' <summary>Can print</summary>
    PdfRightCanPrint = 4
    ''' <summary>Can modify</summary>
    PdfRightCanModify = 8
    ''' <summary>Can copy</summary>
    PdfRightCanCopy = 16
    ''' <summary>Can modify notes</summary>
    PdfRightCanAddNotes = 32
    ''' <summary>Can Fill + Sign form</summary>
    PdfRightCanFillFields = 256
    ''' <summary>Can copy for accessibility</summary>
    PdfRightCanCopyAccess = 512
    ''' <summary>Can copy for Assemble</summary>
    PdfRightCanAssemble = 1024
    ''' <summary>Can print (full resolution)</summary>
    PdfRightCanPrintFull = 2048
End Enum

''' <summary>
''' Specifies an icon of a rubber stamp.
''' </summary>
Public Enum PdfRubberStampAnnotationIcon
    ''' <summary>Specifies an icon of Approved type</summary>
    Approved = 0
    ''' <summary>Specifies an icon of Not approved type</summary>
    NotApproved = 1
    ''' <summary>Specifies an icon of NotForPublicRelease type</summary>
    NotForPublicRelease = 2
    ''' <summary>Specifies an icon of Confidential type</summary>
    Confidential = 3
    ''' <summary>Specifies an icon of Final type</summary>
    [Final] = 4
    ''' <summary>Specifies an icon of ForComment type</summary>
    ForComment = 5
    ''' <summary>Specifies an icon of Draft type</summary>
    Draft = 6
    ''' <summary>Specifies an icon of ForPublicRelease type</summary>
    ForPublicRelease = 7
End Enum

''' <summary>
''' Specifies an icon of a sticky note.
''' </summary>
Public Enum PdfStickyNoteAnnotationIcon
    ''' <summary>Specifies an icon of Comment type</summary>
    PdfAnnotationIconComment = 0
    ''' <summary>Specifies an icon of Key type</summary>
    PdfAnnotationIconKey = 1
    ''' <summary>Specifies an icon of Note type</summary>
    PdfAnnotationIconNote = 2
    ''' <summary>Specifies an icon of Help type</summary>
    PdfAnnotationIconHelp = 3
    ''' <summary>Specifies an icon of NewParagraph type</summary>
    PdfAnnotationIconNewParagraph = 4
    ''' <summary>Specifies an icon of Paragraph type</summary>
    PdfAnnotationIconParagraph = 5
    ''' <summary>Specifies an icon of Insert type</summary>
    PdfAnnotationIconInsert = 6
End Enum

''' <summary>
''' Specifies a PDF text mode.
''' </summary>
Public Enum PdfTextMode
    ''' <summary>Text will be filled</summary>
    PdfTextModeFill = 0
    ''' <summary>Text will be stroked</summary>
    PdfTextModeStroke = 1
    ''' <summary>Text will be filled and stroked</summary>
    PdfTextModeFillStroke = 2
    ''' <summary>Text will be invisible</summary>
    PdfTextModeInvisible = 3
    ''' <summary>Text will be filled and added to clipping path</summary>
    PdfTextModeFillPath = 4
    ''' <summary>Text will be stroked and added to clipping path</summary>
    PdfTextModeOutlinePath = 5
    ''' <summary>Text will be filled, stroked and added to clipping path</summary>
    PdfTextModeFillStrokePath = 6
    ''' <summary>Text wil not be filled or stroked but added to clipping path</summary>
    PdfTextClipPath = 7
End Enum

''' <summary>
''' Specifies a PDF viewer layout mode.
''' </summary>
Public Enum PdfViewerLayoutMode
    ''' <summary>Page mode is 'single page'</summary>
    PdfViewerLayoutModeSinglePage = 0
    ''' <summary>Page mode is 'one column'</summary>
    PdfViewerLayoutModeOneColumn = 1
    ''' <summary>Page mode is 'two columns - left to right'</summary>
    PdfViewerLayoutModeTwoColumnLeft = 2
    ''' <summary>Page mode is 'two columns - right to left'</summary>
    PdfViewerLayoutModeTwoColumnRight = 3
    ''' <summary>Page mode is 'two pages display - left odd page'</summary>
    PdfViewerLayoutModeTwoPageLeft = 4
    ''' <summary>Page mode is 'two pages display - right odd page'</summary>
    PdfViewerLayoutModeTwoPageRight = 5
End Enum

''' <summary>
''' Specifies the PDF page mode when the document is not in full screen mode.
''' </summary>
Public Enum PdfViewerNonFullScreenPageMode
    ''' <summary>Page mode is 'use none'</summary>
    PdfViewerNonFullScreenPageModeUseNone = 0
    ''' <summary>Page mode is 'use outlines'</summary>
    PdfViewerNonFullScreenPageModeUseOutlines = 1
    ''' <summary>Page mode is 'use thumbnails'</summary>
    PdfViewerNonFullScreenPageModeUseThumbs = 2
    ''' <summary>Page mode is 'use attachments'</summary>
    PdfViewerNonFullScreenPageModeUseOC = 3
End Enum

''' <summary>
''' Specifies the PDF page mode.
''' </summary>
Public Enum PdfViewerPageMode
    ''' <summary>Page mode is 'use none'</summary>
    PdfViewerPageModeUseNone = 0
    ''' <summary>Page mode is 'use outlines'</summary>
    PdfViewerPageModeUseOutlines = 1
    ''' <summary>Page mode is 'use thumbnails'</summary>
    PdfViewerPageModeUseThumbs = 2
    ''' <summary>Page mode is 'full screen'</summary>
    PdfViewerPageModeFullScreen = 3
    ''' <summary>Page mode is Optional Content</summary>
    PdfViewerPageModeUseOC = 4
    ''' <summary>Page mode is 'use attachments'</summary>
    PdfViewerPageModeUseAttachments = 5
End Enum

''' <summary>
''' Specifies the PDF viewer preferences.
''' </summary>
Public Enum PdfViewerPreference
    ''' <summary>Hide toolbar until user interaction.</summary>
    PdfViewerPreferenceHideToolbar = 0
    ''' <summary>Hide menubar until user interaction.</summary>
    PdfViewerPreferenceHideMenubar = 1
    ''' <summary>Hide UI elements until user interaction.</summary>
    PdfViewerPreferenceHideWindowUI = 2
    ''' <summary>Fit window to document.</summary>
    PdfViewerPreferenceFitWindow = 3
    ''' <summary>Center window on screen.</summary>
    PdfViewerPreferenceCenterWindow = 4
    ''' <summary>Display document title instead of filename.</summary>
    PdfViewerPreferenceDisplayDocTitle = 5
End Enum

''' <summary>
''' Specifies a print alignment.
''' </summary>
Public Enum PrintAlignment
    ''' <summary>Place the image on the middle left of the page.</summary>
    PrintAlignmentMiddleLeft = 0
    ''' <summary>Place the image on the middle right of the page.</summary>
    PrintAlignmentMiddleRight = 1
    ''' <summary>Place the image on the center of the page.</summary>
    PrintAlignmentMiddleCenter = 2
    ''' <summary>Place the image on the center of the page.</summary>
    PrintAlignmentDefault = 3
    ''' <summary>Place the image on the top left of the page.</summary>
    PrintAlignmentTopLeft = 4
    ''' <summary>Place the image on the top right of the page.</summary>
    PrintAlignmentTopRight = 5
    ''' <summary>Place the image on the top center of the page.</summary>
    PrintAlignmentTopCenter = 6
    ''' <summary>Place the image on the bottom left of the page.</summary>
    PrintAlignmentBottomLeft = 7
    ''' <summary>Place the image on the bottom right of the page.</summary>
    PrintAlignmentBottomRight = 8
    ''' <summary>Place the image on the bottom center of the page.</summary>
    PrintAlignmentBottomCenter = 9
End Enum

''' <summary>
''' Specifies a print quality.
''' </summary>
Public Enum PrintQuality
    ''' <summary>Custom - will not be updated when using printer's standard settings.</summary>
    PrintQualityCustom = 0
    ''' <summary>Draft resolution.</summary>
    PrintQualityDraft = -1
    ''' <summary>Low resolution.</summary>
    PrintQualityLowResolution = -2
    ''' <summary>Medium resolution.</summary>
    PrintQualityMediumResolution = -3
    ''' <summary>High resolution.</summary>
    PrintQualityHighResolution = -4
End Enum

''' <summary>
''' Specifies a printer color mode.
''' </summary>
Public Enum PrinterColorMode
    ''' <summary>Unknown</summary>
    PrinterColorModeUnknown = 0
    ''' <summary>Gray</summary>
    PrinterColorModeGray = 1
    ''' <summary>Color</summary>
    PrinterColorModeColor = 2
End Enum

''' <summary>
''' Specifies a printer orientation.
''' </summary>
Public Enum PrinterOrientation
    ''' <summary>Printer orientation is set to portrait.</summary>
    PrinterOrientationPortrait = 1
    ''' <summary>Printer orientation is set to landscape.</summary>
    PrinterOrientationLandscape = 2
End Enum

''' <summary>
''' Specifies a reference enumeration.
''' </summary>
Public Enum ReferencePoint
    ''' <summary>Top left of the document</summary>
    ReferencePointTopLeft = 0
    ''' <summary>Top right of the document</summary>
    ReferencePointTopRight = 1
    ''' <summary>Bottom left of the document</summary>
    ReferencePointBottomLeft = 2
    ''' <summary>Bottom right of the document</summary>
    ReferencePointBottomRight = 3
End Enum

''' <summary>
''' Specifies a search direction hint.
''' </summary>
Public Enum SearchDirectionHint
    ''' <summary>Up</summary>
    Up = 38
    ''' <summary>Down</summary>
    Down = 40
    ''' <summary>Left</summary>
    Left = 37
    ''' <summary>Right</summary>
    Right = 39
End Enum
