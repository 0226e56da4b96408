' Enumerations of TorsaLio's public calls: text alignment, OCR context, 1D barcode writer types, WIA sources, intents, page sizes, formats and statuses, and menu ids.

''' <summary>
''' Text alignment inside a box. The values are those of System.Drawing.StringAlignment, to which
''' the thumbnail control hands them on.
''' </summary>
Public Enum TextAlignment
    TextAlignmentNear = 0
    TextAlignmentCenter = 1
    TextAlignmentFar = 2
End Enum

''' <summary>
''' How the OCR engine segments the page (cTesseractOCR maps each onto a Tesseract page segmentation mode).
''' </summary>
Public Enum OCRContext
    OCRContextDocument = 0
    OCRContextSingleColumn = 1
    OCRContextSingleBlock = 2
    OCRContextSingleBlockVertical = 3
    OCRContextSingleLine = 4
    OCRContextSingleWord = 5
    OCRContextSingleWordCircle = 6
    OCRContextSingleChar = 7
End Enum

''' <summary>
''' The 1D symbologies that Internal.Barcode.Writer1D encodes.
''' </summary>
Public Enum Barcode1DWriterType
    Barcode1DWriterCode39 = 0
    Barcode1DWriterCode128 = 1
    Barcode1DWriterEAN13 = 2
    Barcode1DWriterEAN8 = 3
    Barcode1DWriterUPCA = 4
    Barcode1DWriterInterleaved2of5 = 5
End Enum

''' <summary>
''' WIA source kinds. cWIADevice casts them straight to Internal.WIA.WiaDeviceType, so the values are the same.
''' </summary>
Public Enum WiaSourceType
    WiaSourceUnspecified = 0
    WiaSourceScanner = 1
    WiaSourceCamera = 2
    WiaSourceVideo = 3
End Enum

''' <summary>
''' Values of the WIA current intent property (6146).
''' </summary>
Public Enum WiaImageIntent
    WiaImageIntentNone = 0
    WiaImageIntentColor = 1
    WiaImageIntentGrayscale = 2
    WiaImageIntentText = 4
    WiaImageIntentMinimizeSize = &H10000
    WiaImageIntentMaximizeQuality = &H20000
End Enum

''' <summary>
''' Values of the WIA page size property; Unknown when it cannot be read.
''' </summary>
Public Enum WiaPageSize
    WiaPageSizeUnknown = -1
    WiaPageSizeA4 = 0
    WiaPageSizeLetter = 1
    WiaPageSizeCustom = 2
    WiaPageSizeUSLegal = 3
    WiaPageSizeAuto = 100
End Enum

''' <summary>
''' File formats a WIA acquisition can be written in (modWIA maps each to its WIA format GUID).
''' </summary>
Public Enum WiaImageFormat
    WiaImageFormatBMP = 0
    WiaImageFormatGIF = 1
    WiaImageFormatJPEG = 2
    WiaImageFormatPNG = 3
    WiaImageFormatTIFF = 4
End Enum

''' <summary>
''' Outcome of the last WIA operation. 1 to 15 are the low 16 bits of the WIA_ERROR_* HRESULTs
''' (modWIA.HResult2WiaStatus passes them through); the codes it maps by hand lie outside that range.
''' </summary>
Public Enum WiaStatus
    WIA_OK = 0
    WIA_GENERIC_ERROR = 1
    WIA_ERROR_PAPER_JAM = 2
    WIA_ERROR_PAPER_EMPTY = 3
    WIA_ERROR_PAPER_PROBLEM = 4
    WIA_ERROR_OFFLINE = 5
    WIA_ERROR_BUSY = 6
    WIA_ERROR_WARMING_UP = 7
    WIA_ERROR_USER_INTERVENTION = 8
    WIA_ERROR_ITEM_DELETED = 9
    WIA_ERROR_DEVICE_COMMUNICATION = 10
    WIA_ERROR_INVALID_COMMAND = 11
    WIA_ERROR_INCORRECT_HARDWARE_SETTING = 12
    WIA_ERROR_DEVICE_LOCKED = 13
    WIA_ERROR_EXCEPTION_IN_DRIVER = 14
    WIA_ERROR_INVALID_DRIVER_RESPONSE = 15
    WIA_SCANNER_NOT_AVAILABLE = 100
    WIA_OPERATION_CANCELLED = 101
    WIA_OUTPUT_FILE_EXISTS = 102
    WIA_OPEN_SOURCE_FIRST = 103
End Enum

''' <summary>
''' The items of the viewer's context menu, as its ClickMenu event reports them.
''' </summary>
Public Enum MenuID
    MenuScroll = 1
    MenuZoom100 = 2
    MenuZoomFit = 3
    MenuZoomIn = 4
    MenuZoomOut = 5
    Menu180 = 6
    Menu180flipx = 7
    Menu270 = 8
    Menu270flipx = 9
    Menu90 = 10
    Menu90flipx = 11
    MenuAreaSelection = 12
    MenuAutomatic = 13
    MenuAreaZoom = 14
    MenuMagnifier = 15
    MenuSelectClipboard = 16
    MenuFistFrame = 17
    MenuHandCursor = 18
    MenuLastFrame = 19
    MenuNextFrame = 20
    MenuPlayGif = 21
    MenuPreviousFrame = 22
    MenuBicubic = 23
    MenuBicubicHQ = 24
    MenuBilinear = 25
    MenuBilinearHQ = 26
    MenuLow = 27
    MenuStandard = 28
    MenuStopGif = 29
    MenuZoomRect = 30
    MenuZoomViewer = 31
    MenuZoomWidth = 32
    MenuZoomHeight = 33
    MenuFlipX = 34
End Enum
