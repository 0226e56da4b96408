Option Strict Off
Option Explicit On

' The enums of the PDF engine (Internal.PDF). Where GdPicturePDF converts an engine enum to its
' public twin by value (viewer modes, rights, destinations, form field types, mask types,
' annotation flags), the numeric values here follow that public enum member for member.
Namespace Internal.PDF

    ''' <summary>How the engine compresses content streams and images when saving.</summary>
    Public Enum PdfCompressionOption
        PdfCompressionNone = 0
        PdfCompressionBestSpeed = 1
        PdfCompressionBestCompression = 2
        PdfLosslessBestResult = 3
    End Enum

    ''' <summary>Image compression; the values match the public PdfCompression enum.</summary>
    Public Enum ImageCompression
        ImageCompressionNone = 0
        ImageCompressionFlate = 1
        Image_CCITT_G4 = 2
        ImageCompressionJPEG = 3
        Image_CCITT_JBIG2 = 4
        ImageCompressionJBig2 = 4
    End Enum

    ''' <summary>Measurement unit of the engine; the values match the public PdfMeasurementUnit.</summary>
    Public Enum PdfUnitMode
        PdfUnitPoint = 0
        PdfUnitMillimeter = 1
        PdfUnitCentimeter = 2
        PdfUnitInch = 3
    End Enum

    ''' <summary>Origin of the engine's coordinates; the values match the public PdfOrigin.</summary>
    Public Enum PdfOrigin
        PdfOriginBottomLeft = 0
        PdfOriginTopLeft = 1
        PdfOriginTopRight = 2
        PdfOriginBottomRight = 3
    End Enum

    Public Enum PdfRight
        PdfRightUndefined = -1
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

    Public Enum PdfViewerPageMode
        PdfViewerPageModeUseNone = 0
        PdfViewerPageModeUseOutlines = 1
        PdfViewerPageModeUseThumbs = 2
        PdfViewerPageModeFullScreen = 3
        PdfViewerPageModeUseOC = 4
        PdfViewerPageModeUseAttachments = 5
    End Enum

    Public Enum PdfViewerNonFullScreenPageMode
        PdfViewerNonFullScreenPageModeUseNone = 0
        PdfViewerNonFullScreenPageModeUseOutlines = 1
        PdfViewerNonFullScreenPageModeUseThumbs = 2
        PdfViewerNonFullScreenPageModeUseOC = 3
    End Enum

    Public Enum PdfViewerLayoutMode
        PdfViewerLayoutModeSinglePage = 0
        PdfViewerLayoutModeOneColumn = 1
        PdfViewerLayoutModeTwoColumnLeft = 2
        PdfViewerLayoutModeTwoColumnRight = 3
        PdfViewerLayoutModeTwoPageLeft = 4
        PdfViewerLayoutModeTwoPageRight = 5
    End Enum

    ''' <summary>Action types; the values match the public PdfActionType.</summary>
    Public Enum ActionType
        ActionTypeUnknown = -1
        ActionTypeGoTo = 0
        ActionTypeGoToR = 1
        ActionTypeGoToE = 2
        ActionTypeLaunch = 3
        ActionTypeThread = 4
        ActionTypeURI = 5
        ActionTypeSound = 6
        ActionTypeMovie = 7
        ActionTypeHide = 8
        ActionTypeNamed = 9
        ActionTypeSubmitForm = 10
        ActionTypeResetForm = 11
        ActionTypeImportData = 12
        ActionTypeJavaScript = 13
        ActionTypeSetOCGState = 14
        ActionTypeRendition = 15
        ActionTypeTrans = 16
        ActionTypeGoTo3DView = 17
    End Enum

    ''' <summary>Explicit destination kinds in the order of the public PdfDestinationType:
    ''' XYZ, Fit, FitH, FitV, FitR, FitB, FitBH, FitBV.</summary>
    Public Enum DestinationType
        Undefined = -1
        Zero = 0
        One = 1
        Two = 2
        Three = 3
        Four = 4
        Five = 5
        Six = 6
        Seven = 7
    End Enum

    Public Enum FormFieldType
        FormFieldTypeUnknown = 0
        FormFieldTypePushButton = 1
        FormFieldTypeCheckBoxButton = 2
        FormFieldTypeRadioButton = 3
        FormFieldTypeText = 4
        FormFieldTypeChoice = 5
        FormFieldTypeSignature = 6
    End Enum

    Public Enum PdfImageMaskType
        MaskTypeNone = 0
        MaskTypeStencil = 1
        MaskTypeExplicit = 2
        MaskTypeSoft = 3
        MaskTypeColorKey = 4
    End Enum

    <Flags>
    Public Enum AnnotationFlags
        AnnotationFlagDefault = 0
        AnnotationFlagInvisible = 1
        AnnotationFlagHidden = 4
        AnnotationFlagPrint = 8
        AnnotationFlagNoZoom = 16
        AnnotationFlagNoRotate = 32
        AnnotationFlagNoView = 64
        AnnotationFlagReadOnly = 128
        AnnotationFlagLocked = 256
        AnnotationFlagToggleNoView = 512
        AnnotationFlagLockedContents = 1024
    End Enum

    Public Enum SignatureType
        SignatureTypeUnknown = 0
        SignatureTypePKCS7Detached = 1
        SignatureTypePKCS7SHA1 = 2
        SignatureTypeX509RSASHA1 = 3
    End Enum

    Public Enum PDFTextUnderlineStyle
        TextUnderlineNone = 0
        TextUnderlineSingle = 1
    End Enum

    ''' <summary>Windows character sets (the LOGFONT lfCharSet values).</summary>
    Public Enum FontCharSet
        ANSI_CHARSET = 0
        DEFAULT_CHARSET = 1
        SYMBOL_CHARSET = 2
        MAC_CHARSET = 77
        SHIFTJIS_CHARSET = 128
        HANGUL_CHARSET = 129
        JOHAB_CHARSET = 130
        GB2312_CHARSET = 134
        CHINESEBIG5_CHARSET = 136
        GREEK_CHARSET = 161
        TURKISH_CHARSET = 162
        VIETNAMESE_CHARSET = 163
        HEBREW_CHARSET = 177
        ARABIC_CHARSET = 178
        BALTIC_CHARSET = 186
        RUSSIAN_CHARSET = 204
        THAI_CHARSET = 222
        EASTEUROPE_CHARSET = 238
        OEM_CHARSET = 255
    End Enum

    ''' <summary>The 14 standard PDF fonts.</summary>
    Public Enum PdfStandardFont
        PdfStandardFontCourier = 0
        PdfStandardFontCourierBold = 1
        PdfStandardFontCourierBoldOblique = 2
        PdfStandardFontCourierOblique = 3
        PdfStandardFontHelvetica = 4
        PdfStandardFontHelveticaBold = 5
        PdfStandardFontHelveticaBoldOblique = 6
        PdfStandardFontHelveticaOblique = 7
        PdfStandardFontSymbol = 8
        PdfStandardFontTimesBold = 9
        PdfStandardFontTimesBoldItalic = 10
        PdfStandardFontTimesItalic = 11
        PdfStandardFontTimesRoman = 12
        PdfStandardFontZapfDingbats = 13
    End Enum

    ''' <summary>Error codes of the engine, mapped to public statuses by GdPicturePDF.</summary>
    Public Enum GDP_PDFError
        GDP_PDF_OK = 0
        GDP_PDF_ERROR = 1
        GDP_INVALIDARGER = 2
        GDP_OUTOFMEM = 3
        GDP_PDF_ABORT = 4
        GDP_FILENOTFOUND = 5
        GDPDF_RENDER_PASSWORDREQUIRED = 6
        GDP_CERTIFICATE_WRONGPWD = 7
        GDP_CERTIFICATE_WRONGFORMAT = 8
        GDP_CERTIFICATE_WRONGPRIVATEKEY = 9
        GDP_PDF_CRYPTEDNOTSUPPORTED = 10
        GDP_ACCESSDENIED = 11
    End Enum

End Namespace
