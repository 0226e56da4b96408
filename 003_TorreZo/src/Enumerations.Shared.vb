' The enumerations that both editions (TorreZo and TorsaLio) use.

''' <summary>
''' Status of a call. 0 to 21 are the GDI+ Status codes in GDI+ order, so a GDI+ result is cast
''' directly; the library's own codes follow from 22.
''' </summary>
Public Enum GdPictureStatus
    OK = 0
    GenericError = 1
    InvalidParameter = 2
    OutOfMemory = 3
    ObjectBusy = 4
    InsufficientBuffer = 5
    NotImplemented = 6
    Win32Error = 7
    WrongState = 8
    Aborted = 9
    FileNotFound = 10
    ValueOverflow = 11
    AccessDenied = 12
    UnknownImageFormat = 13
    FontFamilyNotFound = 14
    FontStyleNotFound = 15
    NotTrueTypeFont = 16
    UnsupportedGdiplusVersion = 17
    GdiplusNotInitialized = 18
    PropertyNotFound = 19
    PropertyNotSupported = 20
    ProfileNotFound = 21
    UnsupportedImageFormat = 22
    UnsupportedPixelFormat = 23
    NotIndexedPixelFormat = 24
    InvalidLicense = 25
    CanNotCreateFile = 26
    GdimgplugDllRequired = 27
    TemplateNotFound = 28
    BadTwainState = 29
    WrongGdTwainVersion = 30
    TwainError = 31
    TwainTransferError = 32
    TwainTransferCanceled = 33
    TwainInvalidTransferMode = 34
    TwainPdfMustBeCreatedFirst = 35
    InternetOpenError = 36
    InternetConnectError = 37
    InternetHttpOpenRequestError = 38
    InternetHttpSendRequestError = 39
    InternetHttpQueryError = 40
    InternetHttpInvalidFileLength = 41
    InternetHttpTransferError = 42
    InternetHTTPWriteFileError = 43
    InternetFtpGetFileError = 44
    InternetFtpWriteFileError = 45
    PdfGenericError = 46
    PdfCanNotOpenFile = 47
    PdfPasswordNeeded = 48
    PdfBadPassword = 49
    PdfDocumentMustBeUnencrypted = 50
    PdfErrorAddingImage = 51
    PdfInvalidContent = 52
    InvalidPDFHandle = 53
    PdfRasterizerPluginNotLoaded = 54
    PdfRasterizerCanNotOpenFile = 55
    PdfRasterizerRenderingPageError = 56
    PdfRenderingPageError = 57
    Barcode1DReaderPluginNotLoaded = 58
    Barcode1DReaderUnknownError = 59
    BarcodeDataMatrixReaderPluginNotLoaded = 60
    BarcodeDataMatrixReaderUnknownError = 61
    BarcodeQRCodeReaderPluginNotLoaded = 62
    BarcodePDF417ReaderPluginNotLoaded = 63
    OCRTesseractDllRequired = 64
    OCRDictionaryNotFound = 65
    CertificateWrongFormat = 66
    CertificateWrongPassword = 67
    CertificateWrongPrivateKey = 68
    WIAGenericError = 69
End Enum

''' <summary>
''' Image and document formats. 0 to 35 are the image plug-in (FreeImage) format numbers; the formats
''' that only GDI+ or the PDF and JBIG2 code read are numbered from 100.
''' </summary>
Public Enum DocumentFormat
    DocumentFormatUNKNOWN = -1
    DocumentFormatBMP = 0
    DocumentFormatICO = 1
    DocumentFormatJPEG = 2
    DocumentFormatJNG = 3
    DocumentFormatKOALA = 4
    DocumentFormatIFF = 5
    DocumentFormatMNG = 6
    DocumentFormatPBM = 7
    DocumentFormatPBMRAW = 8
    DocumentFormatPCD = 9
    DocumentFormatPCX = 10
    DocumentFormatPGM = 11
    DocumentFormatPGMRAW = 12
    DocumentFormatPNG = 13
    DocumentFormatPPM = 14
    DocumentFormatPPMRAW = 15
    DocumentFormatRAS = 16
    DocumentFormatTARGA = 17
    DocumentFormatTIFF = 18
    DocumentFormatWBMP = 19
    DocumentFormatPSD = 20
    DocumentFormatCUT = 21
    DocumentFormatXBM = 22
    DocumentFormatXPM = 23
    DocumentFormatDDS = 24
    DocumentFormatGIF = 25
    DocumentFormatHDR = 26
    DocumentFormatFAXG3 = 27
    DocumentFormatSGI = 28
    DocumentFormatEXR = 29
    DocumentFormatJ2K = 30
    DocumentFormatJP2 = 31
    DocumentFormatPFM = 32
    DocumentFormatPICT = 33
    DocumentFormatRAW = 34
    DocumentFormatJBIG = 35
    DocumentFormatEMF = 100
    DocumentFormatWMF = 101
    DocumentFormatEXIF = 102
    DocumentFormatMemoryBMP = 103
    DocumentFormatPDF = 104
    DocumentFormatJBIG2 = 105
End Enum

''' <summary>
''' TIFF compression schemes, numbered like the TIFF Compression tag (259). AUTO lets the library
''' choose from the bit depth.
''' </summary>
Public Enum TiffCompression
    TiffCompressionAUTO = -1
    TiffCompressionNONE = 1
    TiffCompressionRLE = 2
    TiffCompressionCCITT3 = 3
    TiffCompressionCCITT4 = 4
    TiffCompressionLZW = 5
    TiffCompressionOJPEG = 6
    TiffCompressionJPEG = 7
    TiffCompressionADOBEDEFLATE = 8
    TiffCompressionNEXT = 32766
    TiffCompressionCCITTRLEW = 32771
    TiffCompressionPACKBITS = 32773
    TiffCompressionTHUNDERSCAN = 32809
    TiffCompressionDEFLATE = 32946
End Enum

''' <summary>
''' Units of measure, numbered like the GDI+ Unit values.
''' </summary>
Public Enum UnitMode
    UnitWorld = 0
    UnitDisplay = 1
    UnitPixel = 2
    UnitPoint = 3
    UnitInch = 4
    UnitDocument = 5
    UnitMillimeter = 6
End Enum

''' <summary>
''' Where the viewer aligns a document smaller than its client area. The default (0) centres it.
''' </summary>
Public Enum ViewerDocumentAlignment
    DocumentAlignmentMiddleCenter = 0
    DocumentAlignmentTopLeft = 1
    DocumentAlignmentTopCenter = 2
    DocumentAlignmentTopRight = 3
    DocumentAlignmentMiddleLeft = 4
    DocumentAlignmentMiddleRight = 5
    DocumentAlignmentBottomLeft = 6
    DocumentAlignmentBottomCenter = 7
    DocumentAlignmentBottomRight = 8
End Enum

''' <summary>
''' Where the viewer places a document larger than its client area. The default (0) centres it.
''' </summary>
Public Enum ViewerDocumentPosition
    DocumentPositionMiddleCenter = 0
    DocumentPositionTopLeft = 1
    DocumentPositionTopCenter = 2
    DocumentPositionTopRight = 3
    DocumentPositionMiddleLeft = 4
    DocumentPositionMiddleRight = 5
    DocumentPositionBottomLeft = 6
    DocumentPositionBottomCenter = 7
    DocumentPositionBottomRight = 8
End Enum

''' <summary>
''' 1D barcode symbologies, as flags. None asks the reader for every symbology and marks an undecoded result.
''' </summary>
Public Enum Barcode1DReaderType
    Barcode1DReaderNone = 0
    Barcode1DReaderIndustrial2of5 = 1
    Barcode1DReaderInverted2of5 = 2
    Barcode1DReaderInterleaved2of5 = 4
    Barcode1DReaderIata2of5 = 8
    Barcode1DReaderMatrix2of5 = 16
    Barcode1DReaderCode39 = 32
    Barcode1DReaderCodabar = 64
    Barcode1DReaderBcdMatrix = 128
    Barcode1DReaderDataLogic2of5 = 256
    Barcode1DReaderCode128 = 512
    Barcode1DReaderCode93 = 1024
    Barcode1DReaderEAN13 = 2048
    Barcode1DReaderUPCA = 4096
    Barcode1DReaderEAN8 = 8192
    Barcode1DReaderUPCE = 16384
End Enum

''' <summary>
''' TWAIN capability ids (CAP_ and ICAP_ constants of the TWAIN specification).
''' </summary>
Public Enum TwainCapabilities
    CAP_XFERCOUNT = &H0001
    ICAP_COMPRESSION = &H0100
    ICAP_PIXELTYPE = &H0101
    ICAP_UNITS = &H0102
    ICAP_XFERMECH = &H0103
    CAP_AUTHOR = &H1000
    CAP_CAPTION = &H1001
    CAP_FEEDERENABLED = &H1002
    CAP_FEEDERLOADED = &H1003
    CAP_TIMEDATE = &H1004
    CAP_AUTOFEED = &H1007
    CAP_INDICATORS = &H100B
    CAP_DEVICEONLINE = &H100F
    CAP_AUTOSCAN = &H1010
    CAP_DUPLEX = &H1012
    CAP_DUPLEXENABLED = &H1013
    CAP_ENABLEDSUIONLY = &H1014
    CAP_ENDORSER = &H1016
    CAP_DEVICETIMEDATE = &H101F
    CAP_CAMERAPREVIEWUI = &H1021
    CAP_SERIALNUMBER = &H1024
    CAP_PRINTER = &H1026
    CAP_PRINTERENABLED = &H1027
    CAP_PRINTERINDEX = &H1028
    CAP_PRINTERMODE = &H1029
    CAP_PRINTERSTRING = &H102A
    CAP_PRINTERSUFFIX = &H102B
    ICAP_AUTOBRIGHT = &H1100
    ICAP_BRIGHTNESS = &H1101
    ICAP_CONTRAST = &H1103
    ICAP_GAMMA = &H1108
    ICAP_HALFTONES = &H1109
    ICAP_IMAGEFILEFORMAT = &H110C
    ICAP_ORIENTATION = &H1110
    ICAP_PHYSICALWIDTH = &H1111
    ICAP_PHYSICALHEIGHT = &H1112
    ICAP_XRESOLUTION = &H1118
    ICAP_YRESOLUTION = &H1119
    ICAP_PIXELFLAVOR = &H111F
    ICAP_PLANARCHUNKY = &H1120
    ICAP_ROTATION = &H1121
    ICAP_SUPPORTEDSIZES = &H1122
    ICAP_THRESHOLD = &H1123
    ICAP_XSCALING = &H1124
    ICAP_YSCALING = &H1125
    ICAP_BITDEPTH = &H112B
    ICAP_BITDEPTHREDUCTION = &H112C
    ICAP_AUTODISCARDBLANKPAGES = &H1134
    ICAP_BARCODEDETECTIONENABLED = &H1137
    ICAP_NOISEFILTER = &H1148
    ICAP_AUTOMATICBORDERDETECTION = &H1150
    ICAP_AUTOMATICDESKEW = &H1151
    ICAP_AUTOMATICROTATE = &H1152
    ICAP_AUTOSIZE = &H1156
    CAP_XFERMECH = ICAP_XFERMECH
End Enum

''' <summary>
''' TWAIN session states 1 to 7 of the TWAIN specification; TWAIN_ERROR when the TWAIN plug-in is not available.
''' </summary>
Public Enum TwainStatus
    TWAIN_ERROR = -1
    TWAIN_PRESESSION = 1
    TWAIN_SM_LOADED = 2
    TWAIN_SOURCE_MANAGER_OPEN = 3
    TWAIN_SOURCEMANAGEROPEN = 3
    TWAIN_SOURCE_OPEN = 4
    TWAIN_SOURCEOPEN = 4
    TWAIN_SOURCE_ENABLED = 5
    TWAIN_TRANSFER_READY = 6
    TWAIN_TRANSFERRING = 7
End Enum

''' <summary>
''' TWAIN session states 1 to 7 of the TWAIN specification.
''' </summary>
Public Enum TwainState
    GDTWS_PRESESSION = 1
    GDTWS_SMLOADED = 2
    GDTWS_SMOPEN = 3
    GDTWS_SOURCEOPEN = 4
    GDTWS_SOURCEENABLED = 5
    GDTWS_TRANSFERREADY = 6
    GDTWS_TRANSFERRING = 7
End Enum

''' <summary>
''' TWAIN transfer mechanisms (ICAP_XFERMECH values).
''' </summary>
Public Enum TwainTransferMode
    TWSX_NATIVE = 0
    TWSX_FILE = 1
    TWSX_MEMORY = 2
    TWSX_MEMFILE = 4
End Enum

''' <summary>
''' TWAIN transfer mechanisms (ICAP_XFERMECH values).
''' </summary>
Public Enum TwainTransferModes
    TWSX_NATIVE = 0
    TWSX_FILE = 1
    TWSX_MEMORY = 2
    TWSX_MEMFILE = 4
End Enum

''' <summary>
''' TWAIN transfer mechanisms (ICAP_XFERMECH values).
''' </summary>
Public Enum TwainXferMech
    TWSX_NATIVE = 0
    TWSX_FILE = 1
    TWSX_MEMORY = 2
    TWSX_MEMFILE = 4
End Enum

''' <summary>
''' TWAIN item types (TWTY_ constants); TWTY_INVALID when the type cannot be read.
''' </summary>
Public Enum TwainItemTypes
    TWTY_INVALID = -1
    TWTY_INT8 = 0
    TWTY_INT16 = 1
    TWTY_INT32 = 2
    TWTY_UINT8 = 3
    TWTY_UINT16 = 4
    TWTY_UINT32 = 5
    TWTY_BOOL = 6
    TWTY_FIX32 = 7
    TWTY_FRAME = 8
    TWTY_STR32 = 9
    TWTY_STR64 = 10
    TWTY_STR128 = 11
    TWTY_STR255 = 12
    TWTY_HANDLE = 15
End Enum

''' <summary>
''' TWAIN return codes (TWRC_ constants).
''' </summary>
Public Enum TwainResultCode
    TWRC_SUCCESS = 0
    TWRC_FAILURE = 1
    TWRC_CHECKSTATUS = 2
    TWRC_CANCEL = 3
    TWRC_DSEVENT = 4
    TWRC_NOTDSEVENT = 5
    TWRC_XFERDONE = 6
    TWRC_ENDOFLIST = 7
    TWRC_INFONOTSUPPORTED = 8
    TWRC_DATANOTAVAILABLE = 9
    TWRC_BUSY = 10
    TWRC_SCANNERLOCKED = 11
End Enum

''' <summary>
''' TWAIN condition codes (TWCC_ constants).
''' </summary>
Public Enum TwainConditionCode
    TWCC_SUCCESS = 0
    TWCC_BUMMER = 1
    TWCC_LOWMEMORY = 2
    TWCC_NODS = 3
    TWCC_MAXCONNECTIONS = 4
    TWCC_OPERATIONERROR = 5
    TWCC_BADCAP = 6
    TWCC_BADPROTOCOL = 9
    TWCC_BADVALUE = 10
    TWCC_SEQERROR = 11
    TWCC_BADDEST = 12
    TWCC_CAPUNSUPPORTED = 13
    TWCC_CAPBADOPERATION = 14
    TWCC_CAPSEQERROR = 15
    TWCC_DENIED = 16
    TWCC_FILEEXISTS = 17
    TWCC_FILENOTFOUND = 18
    TWCC_NOTEMPTY = 19
    TWCC_PAPERJAM = 20
    TWCC_PAPERDOUBLEFEED = 21
    TWCC_FILEWRITEERROR = 22
    TWCC_CHECKDEVICEONLINE = 23
End Enum

''' <summary>
''' TWAIN pixel types (ICAP_PIXELTYPE values).
''' </summary>
Public Enum TwainPixelType
    TWPT_BW = 0
    TWPT_GRAY = 1
    TWPT_RGB = 2
    TWPT_PALETTE = 3
    TWPT_CMY = 4
    TWPT_CMYK = 5
    TWPT_YUV = 6
    TWPT_YUVK = 7
    TWPT_CIEXYZ = 8
    TWPT_LAB = 9
    TWPT_SRGB = 10
    TWPT_SCRGB = 11
    TWPT_INFRARED = 16
End Enum

''' <summary>
''' TWAIN pixel flavors (ICAP_PIXELFLAVOR values); Undefined when the flavor cannot be read.
''' </summary>
Public Enum TwainPixelFlavor
    TwainPixelFlavorUndefined = -1
    TwainPixelFlavorChocolate = 0
    TwainPixelFlavorVanilla = 1
End Enum

''' <summary>
''' TWAIN compression schemes (ICAP_COMPRESSION values); UNSUPPORTED when the value cannot be read.
''' </summary>
Public Enum TwainCompression
    TWCP_UNSUPPORTED = -1
    TWCP_NONE = 0
    TWCP_PACKBITS = 1
    TWCP_GROUP31D = 2
    TWCP_GROUP31DEOL = 3
    TWCP_GROUP32D = 4
    TWCP_GROUP4 = 5
    TWCP_JPEG = 6
    TWCP_LZW = 7
    TWCP_JBIG = 8
    TWCP_PNG = 9
    TWCP_RLE4 = 10
    TWCP_RLE8 = 11
    TWCP_BITFIELDS = 12
    TWCP_ZIP = 13
    TWCP_JPEG2000 = 14
End Enum

''' <summary>
''' TWAIN file formats (ICAP_IMAGEFILEFORMAT values); UNSUPPORTED when the value cannot be read.
''' </summary>
Public Enum TwainImageFileFormats
    TWFF_UNSUPPORTED = -1
    TWFF_TIFF = 0
    TWFF_PICT = 1
    TWFF_BMP = 2
    TWFF_XBM = 3
    TWFF_JFIF = 4
    TWFF_FPX = 5
    TWFF_TIFFMULTI = 6
    TWFF_PNG = 7
    TWFF_SPIFF = 8
    TWFF_EXIF = 9
    TWFF_PDF = 10
    TWFF_JP2 = 11
    TWFF_JPX = 13
    TWFF_DEJAVU = 14
    TWFF_PDFA = 15
    TWFF_PDFA2 = 16
End Enum

''' <summary>
''' TWAIN orientations (ICAP_ORIENTATION values).
''' </summary>
Public Enum TwainOrientation
    TWOR_ROT0 = 0
    TWOR_ROT90 = 1
    TWOR_ROT180 = 2
    TWOR_ROT270 = 3
    TWOR_PORTRAIT = 0
    TWOR_LANDSCAPE = 3
    TWOR_AUTO = 4
    TWOR_AUTOTEXT = 5
    TWOR_AUTOPICTURE = 6
End Enum

''' <summary>
''' TWAIN noise filters (ICAP_NOISEFILTER values).
''' </summary>
Public Enum TwainNoiseFilterMode
    TWNF_NONE = 0
    TWNF_AUTO = 1
    TWNF_LONEPIXEL = 2
    TWNF_MAJORITYRULE = 3
End Enum

''' <summary>
''' TWAIN imprinters and endorsers (CAP_PRINTER values); UNSUPPORTED when the value cannot be read.
''' </summary>
Public Enum TwainPrinterMode
    TWPR_UNSUPPORTED = -1
    TWPR_IMPRINTERTOPBEFORE = 0
    TWPR_IMPRINTERTOPAFTER = 1
    TWPR_IMPRINTERBOTTOMBEFORE = 2
    TWPR_IMPRINTERBOTTOMAFTER = 3
    TWPR_ENDORSERTOPBEFORE = 4
    TWPR_ENDORSERTOPAFTER = 5
    TWPR_ENDORSERBOTTOMBEFORE = 6
    TWPR_ENDORSERBOTTOMAFTER = 7
End Enum

''' <summary>
''' TWAIN paper sizes (ICAP_SUPPORTEDSIZES values).
''' </summary>
Public Enum TwainPaperSize
    NONE = 0
    A4 = 1
    JISB5 = 2
    USLETTER = 3
    USLEGAL = 4
    A5 = 5
    ISOB4 = 6
    ISOB6 = 7
    USLEDGER = 9
    USEXECUTIVE = 10
    A3 = 11
    ISOB3 = 12
    A6 = 13
    C4 = 14
    C5 = 15
    C6 = 16
    A0 = 19
    A1 = 20
    A2 = 21
    A7 = 22
    A8 = 23
    A9 = 24
    A10 = 25
    USSTATEMENT = 52
    BUSINESSCARD = 53
    MAXSIZE = 54
End Enum

''' <summary>
''' TWAIN language codes (TWLG_ constants); NA_LANGUAGE is the user locale, used when no language is given.
''' </summary>
Public Enum TwainLanguage
    NA_LANGUAGE = -1
    DANISH = 0
    DUTCH = 1
    ENGLISH = 2
    FRENCH_CANADIAN = 3
    FINNISH = 4
    FRENCH = 5
    GERMAN = 6
    ICELANDIC = 7
    ITALIAN = 8
    NORWEGIAN = 9
    PORTUGUESE = 10
    SPANISH = 11
    SWEDISH = 12
    ENGLISH_USA = 13
    ENGLISH_UK = 52
    JAPANESE = 68
    KOREAN = 69
    POLISH = 75
    RUSSIAN = 78
    CHINESE = 37
End Enum

''' <summary>
''' TWAIN country codes (TWCY_ constants). USA_V2 is the same code as USA.
''' </summary>
Public Enum TwainCountry
    USA = 1
    USA_V2 = 1
    CANADA = 2
    MEXICO = 3
    BRITAIN = 6
    RUSSIA = 7
    NETHERLANDS = 31
    BELGIUM = 32
    FRANCE = 33
    SPAIN = 34
    ITALY = 39
    SWITZERLAND = 41
    AUSTRIA = 43
    UNITEDKINGDOM = 44
    DENMARK = 45
    SWEDEN = 46
    NORWAY = 47
    POLAND = 48
    GERMANY = 49
    BRAZIL = 55
    AUSTRALIA = 61
    JAPAN = 81
    KOREA = 82
    CHINA = 86
    INDIA = 91
End Enum
