' Exposes PDF creation and OCR-to-PDF operations on a class that manages several PDF creator
' objects at once. Each creator is a cPDF kept in an array and addressed by a 1-based ID, which
' lets callers open, draw into and close several PDFs at the same time. Drawing calls check the
' ID, convert coordinates from the caller's chosen measurement unit into points, and forward to
' that object. The multipage TIFF and OCR routines run in two passes: first every page image, and
' its recognised characters, are added, and only then are pages built, with each image drawn under
' an invisible text layer. Status is reported through the shared m_Stat field rather than by
' exceptions.
Option Explicit On
Option Strict On
Imports System.Runtime.InteropServices

Partial Public Class GdPictureImaging

    ''' <summary>
    ''' Holds one creator per ID: ID N lives at index N-1. PdfEndPdf and PdfOCRStop set a slot to
    ''' Nothing, but the slot is never removed, so an ID is never handed out again.
    ''' </summary>
    Private m_arPDFCreator() As cPDF
    ''' <summary>
    ''' Filter settings passed to DerefTesseractChars each time native OCR results are copied into
    ''' managed character arrays.
    ''' </summary>
    Private m_TesseractCharFilters As modTesseractOCR.TESSERACTOCRPLUG_CHAR_FILTERS
    ''' <summary>
    ''' OCR engine wrapper shared by every OCR method here. It is declared WithEvents so that its
    ''' events can be handled by this class.
    ''' </summary>
    Private WithEvents m_TesseractOCR As cTesseractOCR

    ''' <summary>
    ''' Raised once per TIFF page during the first pass of PdfOCRCreateFromMultipageTIFF, with a
    ''' whole-number percentage from 1 to 100.
    ''' </summary>
    Public Event OCRTesseractProgress As OCRTesseractProgressEventHandler

    ''' <summary>
    ''' Passes two points to Curve1, each coordinate converted to points first. An out-of-range ID
    ''' is ignored silently, as in the other setters below.
    ''' </summary>
    Public Sub PdfAddCurveToPath1(ByVal PdfID As Integer, ByVal X1 As Single, ByVal Y1 As Single, ByVal X3 As Single, ByVal Y3 As Single)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).Curve1(PdfConvertNativeUnit2UNIT_PT(X1), PdfConvertNativeUnit2UNIT_PT(Y1), PdfConvertNativeUnit2UNIT_PT(X3), PdfConvertNativeUnit2UNIT_PT(Y3))
        End If
    End Sub

    ''' <summary>
    ''' Origin, width and height are all converted with the same unit factor. In millimetre mode,
    ''' for example, a 10 by 20 rectangle becomes about 28.35 by 56.69 points.
    ''' </summary>
    Public Sub PdfAddRectangleToPath(ByVal PdfID As Integer, ByVal DstX As Single, ByVal DstY As Single, ByVal Width As Single, ByVal Height As Single)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).Rectangle(PdfConvertNativeUnit2UNIT_PT(DstX), PdfConvertNativeUnit2UNIT_PT(DstY), PdfConvertNativeUnit2UNIT_PT(Width), PdfConvertNativeUnit2UNIT_PT(Height))
        End If
    End Sub

    ''' <summary>
    ''' The enum is passed on as its integer value. The OCR routines below call SetTextMode(3)
    ''' directly to get the same effect.
    ''' </summary>
    Public Sub PdfSetTextMode(ByVal PdfID As Integer, ByVal TextMode As PdfTextMode)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).SetTextMode(CInt(TextMode))
        End If
    End Sub

    Public Sub PdfSetFillColor(ByVal PdfID As Integer, ByVal FillColor As Color)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).SetColorFill(FillColor)
        End If
    End Sub

    Public Sub PdfSetFillMode(ByVal PdfID As Integer, ByVal FillMode As PdfFillMode)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).SetFillMode(FillMode)
        End If
    End Sub

    ''' <summary>
    ''' The alpha value is passed through unchanged and is not converted or range-checked here.
    ''' </summary>
    Public Sub PdfSetAlpha(ByVal PdfID As Integer, ByVal Alpha As Single)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).SetAlpha(Alpha)
        End If
    End Sub

    Public Sub PdfSetStrokeColor(ByVal PdfID As Integer, ByVal StrokeColor As Color)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).SetColorStroke(StrokeColor)
        End If
    End Sub

    ''' <summary>
    ''' Text is drawn in the fill colour, so the fill colour is set first. That colour stays set on
    ''' the creator afterwards and affects any later fill. Alignment is always left, and the
    ''' rotation is passed through.
    ''' </summary>
    Public Sub PdfDrawText(ByVal PdfID As Integer, ByVal DstX As Single, ByVal DstY As Single, ByVal Text As String, ByVal FontID As Integer, ByVal FontSize As Single, ByVal TextColor As Color, ByVal Rotation As Integer)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).SetColorFill(TextColor)
            m_arPDFCreator(PdfID - 1).DrawText(PdfConvertNativeUnit2UNIT_PT(DstX), PdfConvertNativeUnit2UNIT_PT(DstY), Text, FontID, FontSize, TextAlign.TextAlignLeft, Rotation)
        End If
    End Sub

    ''' <summary>
    ''' Measures in points and converts back to the caller's unit. For example, 144 pt in inch mode
    ''' returns 2. An invalid ID returns 0.
    ''' </summary>
    Public Function PdfGetTextWidth(ByVal PdfID As Integer, ByVal Text As String, ByVal FontID As Integer, ByVal FontSize As Single) As Single
        Dim TextWidth As Single = 0
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            TextWidth = PdfConvertUNIT_PT2NativeUnit(m_arPDFCreator(PdfID - 1).TextWidth(Text, FontID, FontSize))
        End If
        Return TextWidth
    End Function

    ''' <summary>
    ''' Same as PdfDrawText but with a caller-chosen alignment and no rotation. It also leaves the
    ''' fill colour changed.
    ''' </summary>
    Public Sub PdfDrawTextAlign(ByVal PdfID As Integer, ByVal DstX As Single, ByVal DstY As Single, ByVal Text As String, ByVal FontID As Integer, ByVal FontSize As Single, ByVal TextColor As Color, ByVal TextAlign As TextAlign)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).SetColorFill(TextColor)
            m_arPDFCreator(PdfID - 1).DrawText(PdfConvertNativeUnit2UNIT_PT(DstX), PdfConvertNativeUnit2UNIT_PT(DstY), Text, FontID, FontSize, TextAlign, 0)
        End If
    End Sub

    ''' <summary>
    ''' Returns the creator's Pages count, which is 0 both for a PDF with no pages yet and for an
    ''' invalid ID.
    ''' </summary>
    Public Function PdfGetCurrentPage(ByVal PdfID As Integer) As Integer
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            Return m_arPDFCreator(PdfID - 1).Pages
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' PageNo keeps its default of 0 when the ID is invalid. The sized overload below returns -1 in
    ''' that case instead.
    ''' </summary>
    Public Function PdfNewPage(ByVal PdfID As Integer) As Integer
        Dim PageNo As Integer
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            PageNo = m_arPDFCreator(PdfID - 1).BeginPage()
        End If
        Return PageNo
    End Function

    ''' <summary>
    ''' The page is begun first, and then the paper size is switched to user-defined and set in
    ''' points from the caller's unit. In inch mode, for example, 8.5 by 11 becomes 612 by 792 pt.
    ''' </summary>
    Public Function PdfNewPage(ByVal PdfID As Integer, ByVal Width As Single, ByVal Height As Single) As Integer
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            Dim PageNo As Integer = m_arPDFCreator(PdfID - 1).BeginPage()
            m_arPDFCreator(PdfID - 1).PaperSize = cPDF.pdfPaperSize.pdfUser
            m_arPDFCreator(PdfID - 1).PaperHeight = PdfConvertNativeUnit2UNIT_PT(Height)
            m_arPDFCreator(PdfID - 1).PaperWidth = PdfConvertNativeUnit2UNIT_PT(Width)
            Return PageNo
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Each public PdfNewPdf overload fills in defaults and calls the private worker: no PDF/A,
    ''' empty metadata, no encryption and undefined rights. File overloads pass Nothing for the
    ''' stream, and stream overloads pass an empty path.
    ''' </summary>
    Public Function PdfNewPdf(ByVal FilePath As String) As Integer
        Return PdfNewPdf(cPDF.PdfOutputMode.PdfOutputModeFile, Nothing, FilePath, False, "", "", "", "", "", PdfEncryption.PdfEncryptionNone, PdfRight.PdfRightUndefined, "", "")
    End Function

    Public Function PdfNewPdf(ByVal FilePath As String, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String) As Integer
        Return PdfNewPdf(cPDF.PdfOutputMode.PdfOutputModeFile, Nothing, FilePath, False, Title, Author, Subject, Keywords, Creator, PdfEncryption.PdfEncryptionNone, PdfRight.PdfRightUndefined, "", "")
    End Function

    Public Function PdfNewPdf(ByVal FilePath As String, ByVal PDFA As Boolean) As Integer
        Return PdfNewPdf(cPDF.PdfOutputMode.PdfOutputModeFile, Nothing, FilePath, PDFA, "", "", "", "", "", PdfEncryption.PdfEncryptionNone, PdfRight.PdfRightUndefined, "", "")
    End Function

    Public Function PdfNewPdf(ByVal FilePath As String, ByVal PDFA As Boolean, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String) As Integer
        Return PdfNewPdf(cPDF.PdfOutputMode.PdfOutputModeFile, Nothing, FilePath, PDFA, Title, Author, Subject, Keywords, Creator, PdfEncryption.PdfEncryptionNone, PdfRight.PdfRightUndefined, "", "")
    End Function

    Public Function PdfNewPdf(ByVal FilePath As String, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String, ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As Integer
        Return PdfNewPdf(cPDF.PdfOutputMode.PdfOutputModeFile, Nothing, FilePath, False, Title, Author, Subject, Keywords, Creator, Encryption, Rights, UserPassword, OwnerPassword)
    End Function

    Public Function PdfNewPdf(ByRef PDFStream As System.IO.Stream) As Integer
        Return PdfNewPdf(cPDF.PdfOutputMode.PdfOutputModeStream, PDFStream, "", False, "", "", "", "", "", PdfEncryption.PdfEncryptionNone, PdfRight.PdfRightUndefined, "", "")
    End Function

    Public Function PdfNewPdf(ByRef PDFStream As System.IO.Stream, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String) As Integer
        Return PdfNewPdf(cPDF.PdfOutputMode.PdfOutputModeStream, PDFStream, "", False, Title, Author, Subject, Keywords, Creator, PdfEncryption.PdfEncryptionNone, PdfRight.PdfRightUndefined, "", "")
    End Function

    Public Function PdfNewPdf(ByRef PDFStream As System.IO.Stream, ByVal PDFA As Boolean) As Integer
        Return PdfNewPdf(cPDF.PdfOutputMode.PdfOutputModeStream, PDFStream, "", PDFA, "", "", "", "", "", PdfEncryption.PdfEncryptionNone, PdfRight.PdfRightUndefined, "", "")
    End Function

    Public Function PdfNewPdf(ByRef PDFStream As System.IO.Stream, ByVal PDFA As Boolean, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String) As Integer
        Return PdfNewPdf(cPDF.PdfOutputMode.PdfOutputModeStream, PDFStream, "", PDFA, Title, Author, Subject, Keywords, Creator, PdfEncryption.PdfEncryptionNone, PdfRight.PdfRightUndefined, "", "")
    End Function

    Public Function PdfNewPdf(ByRef PDFStream As System.IO.Stream, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String, ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As Integer
        Return PdfNewPdf(cPDF.PdfOutputMode.PdfOutputModeStream, PDFStream, "", False, Title, Author, Subject, Keywords, Creator, Encryption, Rights, UserPassword, OwnerPassword)
    End Function

    ''' <summary>
    ''' Allocates the next ID before the file is opened. ReDim Preserve sets the upper bound to the
    ''' new count, so the array always has at least count+1 slots. New creators default to A4
    ''' portrait with JPEG quality 75. If NewPdfFile fails, the slot is cleared, the counter is
    ''' rolled back so the next call reuses that ID, and 0 is returned while the failure code is
    ''' kept in m_Stat.
    ''' </summary>
    Private Function PdfNewPdf(ByVal OutputMode As cPDF.PdfOutputMode, ByRef StreamOut As System.IO.Stream, ByVal FilePath As String, ByVal PDFA As Boolean, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String, ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As Integer
        m_PDFCreatorObjects += 1
        Dim PdfID As Integer = m_PDFCreatorObjects
        ReDim Preserve m_arPDFCreator(m_PDFCreatorObjects)
        m_arPDFCreator(m_PDFCreatorObjects - 1) = New cPDF
        m_arPDFCreator(PdfID - 1).PaperSize = cPDF.pdfPaperSize.pdfA4
        m_arPDFCreator(PdfID - 1).Orientation = PdfPageOrientation.PdfPageOrientationPortrait
        m_arPDFCreator(PdfID - 1).JpegQuality = 75
        ' The passwords are handed to NewPdfFile owner first, then user, which is the opposite of
        ' the order in this method's parameter list.
        m_Stat = m_arPDFCreator(PdfID - 1).NewPdfFile(OutputMode, StreamOut, FilePath, Title, Author, Subject, Keywords, Creator, PDFA, Encryption, Rights, OwnerPassword, UserPassword)
        If m_Stat <> TorreZoStatus.OK Then
            PdfID = 0
            m_arPDFCreator(m_PDFCreatorObjects - 1) = Nothing
            m_PDFCreatorObjects -= 1
        End If
        Return PdfID
    End Function

    ''' <summary>
    ''' Metadata can be set only while the PDF header has not yet been written and the document is
    ''' not PDF/A. Otherwise it returns False and leaves XMP untouched.
    ''' </summary>
    Public Function PdfSetMetadata(ByVal PdfID As Integer, ByVal XMP As String) As Boolean
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects AndAlso Not m_arPDFCreator(PdfID - 1).PdfHeaderDone AndAlso Not m_arPDFCreator(PdfID - 1).PDFA Then
            m_arPDFCreator(PdfID - 1).XMP = XMP
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Both public overloads route into the private worker. The encrypted overload always turns
    ''' PDF/A off.
    ''' </summary>
    Public Function PdfCreateFromMultipageTIFF(ByVal ImageID As Integer, ByVal PdfFileDest As String, ByVal PDFA As Boolean, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String) As TorreZoStatus
        Return PdfCreateFromMultipageTIFF(ImageID, PdfFileDest, PDFA, Title, Author, Subject, Keywords, Creator, PdfEncryption.PdfEncryptionNone, PdfRight.PdfRightUndefined, "", "")
    End Function

    Public Function PdfCreateFromMultipageTIFF(ByVal ImageID As Integer, ByVal PdfFileDest As String, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String, ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As TorreZoStatus
        Return PdfCreateFromMultipageTIFF(ImageID, PdfFileDest, False, Title, Author, Subject, Keywords, Creator, Encryption, Rights, UserPassword, OwnerPassword)
    End Function

    ''' <summary>
    ''' Works in two passes. The first adds every TIFF page as an image, stopping at the first
    ''' failure, because each iteration checks m_Stat. The second pass runs only if every image was
    ''' added; it relies on images added in page order to a fresh creator, so that image N is page
    ''' N. The file is closed once it has been opened, even if adding images failed. A zero ImageID
    ''' gives InvalidParameter, and a single-page TIFF gives UnsupportedImageFormat.
    ''' </summary>
    Private Function PdfCreateFromMultipageTIFF(ByVal ImageID As Integer, ByVal PdfFileDest As String, ByVal PDFA As Boolean, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String, ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As TorreZoStatus
        Dim PageID As Integer
        Dim newPDF As New cPDF

        If ImageID <> 0 Then
            If TiffIsMultiPage(ImageID) Then
                newPDF.Orientation = PdfPageOrientation.PdfPageOrientationPortrait
                newPDF.JpegQuality = 75
                m_Stat = newPDF.NewPdfFile(cPDF.PdfOutputMode.PdfOutputModeFile, Nothing, PdfFileDest, Title, Author, Subject, Keywords, Creator, PDFA, Encryption, Rights, OwnerPassword, UserPassword)
                If m_Stat = TorreZoStatus.OK Then
                    'Add all the images in the PDF stream
                    For PageID = 1 To TiffGetPageCount(ImageID)
                        If m_Stat = TorreZoStatus.OK Then
                            If TiffSelectPage(ImageID, PageID) = TorreZoStatus.OK Then
                                If newPDF.PdfAddImage(ImageID, 2, False) = 0 Then m_Stat = TorreZoStatus.PdfErrorAddingImage
                            Else
                                m_Stat = TorreZoStatus.PdfErrorAddingImage
                            End If
                        End If
                    Next
                    If m_Stat = TorreZoStatus.OK Then
                        For PageID = 1 To TiffGetPageCount(ImageID)
                            'Add the page
                            newPDF.BeginPage()
                            ' Page size in points is pixels × 72 / dpi, using integer division.
                            ' For example, 2480 px at 300 dpi gives 178560 \ 300 = 595, and 3508
                            ' px gives 841 (841.92 truncated). The image then fills the whole page
                            ' from the origin.
                            newPDF.PaperWidth = (newPDF.ImageWidth(PageID) * 72) \ newPDF.ImageResX(PageID)
                            newPDF.PaperHeight = (newPDF.ImageHeight(PageID) * 72) \ newPDF.ImageResY(PageID)
                            'Draw the page image
                            newPDF.DrawImg(PageID, 0, 0, newPDF.PaperWidth, newPDF.PaperHeight)
                        Next
                    End If
                    'Close the PDF File
                    newPDF.ClosePDFFile()
                End If
            Else
                m_Stat = TorreZoStatus.UnsupportedImageFormat
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <SUMMARY>
    ''' This method is used in restricted scenarios and is provided 
    ''' only for migration and compatibility purposes with the previous version of TorreZo.
    ''' 
    ''' Supplied image must be created with CreateTorreZoImageStream(). 
    ''' Requires licensekey and unlockinstantengine to work with TesseractOCR module.
    ''' 
    ''' This method uses Courier New TrueType font to avoid the mandatory ownership of 
    ''' a license key and simplify application deployment.
    ''' </SUMMARY>
    Public Function PdfAddTorreZoImageToPdfOCR(ByVal PdfID As Integer, ByVal ImageID As Integer, ByVal Dictionary As TesseractDictionary, ByVal DictionaryPath As String, ByVal CharWhiteList As String) As String


        ' Adds one image as a new page to an existing PDF, OCRs it, and lays an invisible text
        ' layer over it. The recognised text is returned. On any early failure, an empty string is
        ' returned with the reason in m_Stat. If OCR finds nothing or fails, the image page is
        ' still in the PDF and the result is an empty string.
        Dim ImgID As Integer
        Dim CharCount As Integer
        Dim mychar As ARRAY_TESSERACTOCRPLUG_CHAR
        Dim ptARR_CHAR As IntPtr
        Dim strOCR As String

        ' The function-name variable is preset so that every Exit Function path returns an empty
        ' string rather than Nothing.
        PdfAddTorreZoImageToPdfOCR = ""
        'Check the image
        If ImageID = 0 Then
            m_Stat = TorreZoStatus.InvalidParameter
            Exit Function
        End If

        'Check the pdfID
        If PdfID <= 0 OrElse PdfID > m_PDFCreatorObjects OrElse m_arPDFCreator(PdfID - 1) Is Nothing Then
            m_Stat = TorreZoStatus.InvalidParameter
            Exit Function
        End If

        ' Always called before m_TesseractOCR is used. PdfOCRStop and the multipage OCR routine
        ' follow the same order.
        CheckTesseractObject()

        'Default Font
        If m_arPDFCreator(PdfID - 1).Pages = 0 Then m_arPDFCreator(PdfID - 1).LoadTTFont("Courier New", False, False)

        'Add the page image to the pdf stream
        ImgID = m_arPDFCreator(PdfID - 1).PdfAddImage(ImageID, 2, False)
        If ImgID <> 0 Then
            m_Stat = TorreZoStatus.OK
        Else
            m_Stat = TorreZoStatus.PdfErrorAddingImage
            Exit Function
        End If

        'Add the page
        m_arPDFCreator(PdfID - 1).BeginPage()

        'Set the page dimensions
        m_arPDFCreator(PdfID - 1).PaperWidth = (m_arPDFCreator(PdfID - 1).ImageWidth(ImgID) * 72) \ m_arPDFCreator(PdfID - 1).ImageResX(ImgID)
        m_arPDFCreator(PdfID - 1).PaperHeight = (m_arPDFCreator(PdfID - 1).ImageHeight(ImgID) * 72) \ m_arPDFCreator(PdfID - 1).ImageResY(ImgID)
        'Draw the page image
        m_arPDFCreator(PdfID - 1).DrawImg(ImgID, 0, 0, m_arPDFCreator(PdfID - 1).PaperWidth, m_arPDFCreator(PdfID - 1).PaperHeight)

        'Tesseract OCR begin
        m_TesseractOCR.TesseractOCRDisposeEngine()

        ' The region covers the full image, using the size of the most recently added image, which
        ' is the one just added. Results come back as a native pointer and a count through ByRef
        ' arguments.
        m_Stat = m_TesseractOCR.TesseractOCR(ImageID, 0, 0, m_arPDFCreator(PdfID - 1).ImageWidth(m_arPDFCreator(PdfID - 1).ImageCount), m_arPDFCreator(PdfID - 1).ImageHeight(m_arPDFCreator(PdfID - 1).ImageCount), Dictionary, DictionaryPath, CharWhiteList, ptARR_CHAR, CharCount, m_TesseractOCRPassCount)

        mychar.CharCount = CharCount
        If CharCount > 0 Then
            If m_Stat = TorreZoStatus.OK Then
                ' The native characters are copied into the managed array, filtered, and only then
                ' cleared. Clearing first would leave nothing to copy.
                m_TesseractOCR.DerefTesseractChars(ptARR_CHAR, CharCount, mychar.TESSERACTOCRPLUG_CHARACTER, m_TesseractCharFilters)
                m_TesseractOCR.TesseractOCRClear()
                strOCR = m_TesseractOCR.GetFormatedText(mychar.TESSERACTOCRPLUG_CHARACTER, mychar.CharCount)
                'Draw the text layer mode to none
                m_arPDFCreator(PdfID - 1).SetTextMode(3)
                m_TesseractOCR.DrawPDFOCR(mychar.TESSERACTOCRPLUG_CHARACTER, mychar.CharCount, m_arPDFCreator(PdfID - 1), ImgID)
                PdfAddTorreZoImageToPdfOCR = strOCR
                Exit Function
            End If
        End If

    End Function

    ''' <summary>
    ''' Closes a PDF opened for OCR and clears its slot. If no image was ever added, the output file
    ''' is deleted, and any error from the deletion is swallowed. An invalid or already-closed ID
    ''' returns TwainPdfMustBeCreatedFirst without touching anything.
    ''' </summary>
    Public Function PdfOCRStop(ByVal PdfID As Integer) As TorreZoStatus
        Dim ImageCount As Integer
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects AndAlso m_arPDFCreator(PdfID - 1) IsNot Nothing Then
            CheckTesseractObject()
            ' ImageCount and the path are read before ClosePDFFile, because the slot is cleared
            ' immediately afterwards.
            ImageCount = m_arPDFCreator(PdfID - 1).ImageCount
            Dim PdfPath As String = m_arPDFCreator(PdfID - 1).PDFGetPath()
            m_Stat = m_arPDFCreator(PdfID - 1).ClosePDFFile()
            m_arPDFCreator(PdfID - 1) = Nothing
            If ImageCount = 0 Then
                Try
                    Kill(PdfPath)
                Catch ex As Exception
                End Try
            End If
        Else
            m_Stat = TorreZoStatus.TwainPdfMustBeCreatedFirst
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' These overloads and the stream overloads below fill in the same defaults as PdfNewPdf and
    ''' forward to PdfOCRStart with either the file or the stream output mode. The encrypted
    ''' overloads always turn PDF/A off.
    ''' </summary>
    Public Function PdfOCRStart(ByVal FilePath As String, ByVal PDFA As Boolean, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String) As Integer
        Return PdfOCRStart(cPDF.PdfOutputMode.PdfOutputModeFile, Nothing, FilePath, PDFA, Title, Author, Subject, Keywords, Creator, PdfEncryption.PdfEncryptionNone, PdfRight.PdfRightUndefined, "", "")
    End Function

    Public Function PdfOCRStart(ByVal FilePath As String, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String, ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As Integer
        Return PdfOCRStart(cPDF.PdfOutputMode.PdfOutputModeFile, Nothing, FilePath, False, Title, Author, Subject, Keywords, Creator, Encryption, Rights, UserPassword, OwnerPassword)
    End Function

    Public Function PdfOCRStartStream(ByRef PDFStream As System.IO.Stream, ByVal PDFA As Boolean, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String) As Integer
        Return PdfOCRStart(cPDF.PdfOutputMode.PdfOutputModeStream, PDFStream, "", PDFA, Title, Author, Subject, Keywords, Creator, PdfEncryption.PdfEncryptionNone, PdfRight.PdfRightUndefined, "", "")
    End Function

    Public Function PdfOCRStartStream(ByRef PDFStream As System.IO.Stream, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String, ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As Integer
        Return PdfOCRStart(cPDF.PdfOutputMode.PdfOutputModeStream, PDFStream, "", False, Title, Author, Subject, Keywords, Creator, Encryption, Rights, UserPassword, OwnerPassword)
    End Function

    ''' <SUMMARY>
    ''' This method is used in restricted scenarios and is provided 
    ''' only for migration and compatibility purposes with the previous version of TorreZo.
    ''' 
    ''' Consult the RibbonApplication sample for a demo of this function.
    ''' 
    ''' Supplied image must be created with CreateTorreZoImageStream(). 
    ''' Requires licensekey and unlockinstantengine to work with TesseractOCR module.
    ''' </SUMMARY>
    Public Function PdfOCRCreateFromMultipageTIFF(ByVal ImageID As Integer, ByVal Dictionary As TesseractDictionary, ByVal DictionaryPath As String, ByVal CharWhiteList As String, ByVal FilePath As String, ByVal PDFA As Boolean, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String) As String
        ' Forwards to the private worker with no encryption and undefined rights.
        Return PdfOCRCreateFromMultipageTIFF(ImageID, Dictionary, DictionaryPath, CharWhiteList, FilePath, PDFA, Title, Author, Subject, Keywords, Creator, PdfEncryption.PdfEncryptionNone, PdfRight.PdfRightUndefined, "", "")
    End Function

    'In v5, the following method has been completly rewritten
    'In order to simply porting of older code, this stub maps to the v5 method.
    ''' <SUMMARY>
    ''' This method is used in restricted scenarios and is provided 
    ''' only for migration and compatibility purposes with the previous version of TorreZo.
    ''' 
    ''' Consult the RibbonApplication sample for a demo of this function.
    ''' 
    ''' Supplied image must be created with CreateTorreZoImageStream(). 
    ''' Requires licensekey and unlockinstantengine to work with TesseractOCR module.
    ''' </SUMMARY>
    Public Function PdfOCRCreateFromMultipageTIFF(ByVal ImageID As Integer, ByVal Dictionary As TesseractDictionary, ByVal DictionaryPath As String, ByVal CharWhiteList As String, ByVal FilePath As String, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String, ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As String
        ' Forwards to the private worker with PDF/A turned off, so encryption can be applied.
        Return PdfOCRCreateFromMultipageTIFF(ImageID, Dictionary, DictionaryPath, CharWhiteList, FilePath, False, Title, Author, Subject, Keywords, Creator, Encryption, Rights, UserPassword, OwnerPassword)
    End Function

    'In v5, the following method has been completly rewritten
    'In order to simply porting of older code, this stub maps to the v5 method.
    ''' <SUMMARY>
    ''' This method is used in restricted scenarios and is provided 
    ''' only for migration and compatibility purposes with the previous version of TorreZo.
    ''' 
    ''' Consult the RibbonApplication sample for a demo of this function.
    ''' 
    ''' Supplied image must be created with CreateTorreZoImageStream(). 
    ''' Requires licensekey and unlockinstantengine to work with TesseractOCR module.
    ''' </SUMMARY>
    Private Function PdfOCRCreateFromMultipageTIFF(ByVal ImageID As Integer, ByVal Dictionary As TesseractDictionary, ByVal DictionaryPath As String, ByVal CharWhiteList As String, ByVal FilePath As String, ByVal PDFA As Boolean, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String, ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As String

        ' Holds one OCR result per TIFF page, at index page-1. A page where OCR found nothing has
        ' CharCount 0.
        Dim arOcrChar() As ARRAY_TESSERACTOCRPLUG_CHAR

        ' In the first pass, each page's image is added and then OCRed at its full size, and the
        ' characters are copied into arOcrChar. In the second pass, the Courier New font is loaded
        ' and each page is built with its image and an invisible OCR layer. The text returned by
        ' DrawPDFOCR for each page is concatenated into the result. Failure codes are left in
        ' m_Stat, and the return value is then empty or partial.
        Dim PageID As Integer
        Dim intPageCount As Integer

        Dim newPDF As New cPDF
        Dim strOCR As String
        Dim CharCount As Integer
        Dim ptARR_CHAR As IntPtr

        strOCR = ""

        'Check the image
        If ImageID = 0 Then
            m_Stat = TorreZoStatus.InvalidParameter
            PdfOCRCreateFromMultipageTIFF = ""
            Exit Function
        End If

        CheckTesseractObject()

        If TiffIsMultiPage(ImageID) Then
            'Create the destination PDF file
            m_Stat = TorreZoStatus.OK
            newPDF.Orientation = PdfPageOrientation.PdfPageOrientationPortrait
            newPDF.JpegQuality = 75

            ' The page count is taken before the file is created, so both passes and the array
            ' size agree.
            intPageCount = TiffGetPageCount(ImageID)
            m_Stat = newPDF.NewPdfFile(cPDF.PdfOutputMode.PdfOutputModeFile, Nothing, FilePath, Title, Author, Subject, Keywords, Creator, PDFA, Encryption, Rights, OwnerPassword, UserPassword)

            If m_Stat = TorreZoStatus.OK Then
                'Add all the images in the PDF stream
                ReDim arOcrChar(intPageCount - 1)
                For PageID = 1 To intPageCount
                    If m_Stat = TorreZoStatus.OK Then
                        If TiffSelectPage(ImageID, PageID) = TorreZoStatus.OK Then
                            If newPDF.PdfAddImage(ImageID, 2, False) = 0 Then
                                m_Stat = TorreZoStatus.PdfErrorAddingImage
                            Else
                                'Tesseract OCR begin
                                m_TesseractOCR.TesseractOCRDisposeEngine()
                                ' OCR uses the page's own image index, PageID, which matches
                                ' because images are added to a new creator in page order.
                                m_Stat = m_TesseractOCR.TesseractOCR(ImageID, 0, 0, newPDF.ImageWidth(PageID), newPDF.ImageHeight(PageID), Dictionary, DictionaryPath, CharWhiteList, ptARR_CHAR, CharCount, m_TesseractOCRPassCount)
                                If m_Stat = TorreZoStatus.OK Then
                                    arOcrChar(PageID - 1).CharCount = CharCount
                                    If CharCount > 0 Then
                                        m_TesseractOCR.DerefTesseractChars(ptARR_CHAR, CharCount, arOcrChar(PageID - 1).TESSERACTOCRPLUG_CHARACTER, m_TesseractCharFilters)
                                        m_TesseractOCR.TesseractOCRClear()
                                    End If
                                End If
                            End If
                        Else
                            m_Stat = TorreZoStatus.PdfErrorAddingImage
                        End If
                    End If

                    ' The progress event fires for every page, even after a failure, so listeners
                    ' always reach 100. With 3 pages, the values are 33, 67 and 100.
                    RaiseEvent OCRTesseractProgress(CInt((PageID / intPageCount) * 100))
                Next

                If m_Stat = TorreZoStatus.OK Then
                    newPDF.LoadTTFont("Courier New", False, False) 'Default Font
                    'add Image + OCR to document 
                    For PageID = 1 To intPageCount
                        'Add the page
                        newPDF.BeginPage()
                        newPDF.PaperWidth = (newPDF.ImageWidth(PageID) * 72) \ newPDF.ImageResX(PageID)
                        newPDF.PaperHeight = (newPDF.ImageHeight(PageID) * 72) \ newPDF.ImageResY(PageID)
                        'Draw the page image
                        newPDF.SetTextMode(3)
                        newPDF.DrawImg(PageID, 0, 0, newPDF.PaperWidth, newPDF.PaperHeight)
                        strOCR += m_TesseractOCR.DrawPDFOCR(arOcrChar(PageID - 1).TESSERACTOCRPLUG_CHARACTER, arOcrChar(PageID - 1).CharCount, newPDF, PageID)
                    Next PageID
                End If

                'Close the PDF File
                newPDF.ClosePDFFile()

            End If
        Else
            m_Stat = TorreZoStatus.UnsupportedImageFormat
        End If

        ' The local creator and the OCR arrays are released only after ClosePDFFile.
        newPDF = Nothing
        arOcrChar = Nothing

        Return strOCR
    End Function

    ''' <summary>
    ''' The Is Nothing check makes a second call with the same ID do nothing.
    ''' </summary>
    Public Sub PdfEndPdf(ByVal PdfID As Integer)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects AndAlso m_arPDFCreator(PdfID - 1) IsNot Nothing Then
            m_arPDFCreator(PdfID - 1).ClosePDFFile()
            m_arPDFCreator(PdfID - 1) = Nothing
        End If
    End Sub

    Public Sub PdfSetCharSpacing(ByVal PdfID As Integer, ByVal CharSpacing As Single)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).SetCharSpacing(CharSpacing)
        End If
    End Sub

    ''' <summary>
    ''' Values outside 0 to 100 are ignored silently, as are invalid IDs. A creator starts at 75.
    ''' </summary>
    Public Sub PdfSetJpegQuality(ByVal PdfID As Integer, ByVal Quality As Integer)
        If Quality >= 0 And Quality <= 100 AndAlso PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).JpegQuality = Quality
        End If
    End Sub

    Public Sub PdfSetCompressionForBitonalImage(ByVal PdfID As Integer, ByVal Compression As PdfCompression)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).CompressionForBitonalImage = Compression
        End If
    End Sub

    Public Sub PdfSetCompressionForColorImage(ByVal PdfID As Integer, ByVal Compression As PdfCompression)
        ' CCITT4 is a bitonal-only scheme, so it is refused silently for colour images and the
        ' previous setting is kept.
        If Compression <> PdfCompression.PdfCompressionCCITT4 AndAlso PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).CompressionForColorImage = Compression
        End If
    End Sub

    ''' <summary>
    ''' The unit applies to every open PDF. Values are read only when a call converts them, so
    ''' changing the unit between calls changes how later coordinates are read. Only values 0 to 3
    ''' are accepted.
    ''' </summary>
    Public Sub PdfSetMeasurementUnit(ByVal UnitMode As PdfMeasurementUnit)
        If UnitMode >= 0 And UnitMode <= 3 Then
            m_PdfMeasureUnit = UnitMode
        End If
    End Sub

    Public Sub PdfSetPageOrientation(ByVal PdfID As Integer, ByVal Orientation As PdfPageOrientation)
        ' The ID check is inside Not(...) so that it rejects the same IDs as the other setters.
        ' Orientations other than portrait or landscape are ignored.
        If Not (PdfID <= 0 OrElse PdfID > m_PDFCreatorObjects) And (Orientation = PdfPageOrientation.PdfPageOrientationPortrait Or Orientation = PdfPageOrientation.PdfPageOrientationLandscape) Then
            m_arPDFCreator(PdfID - 1).Orientation = Orientation
        End If
    End Sub

    ''' <summary>
    ''' Like the sized PdfNewPage, this switches to a user-defined paper size in points. It does not
    ''' begin a page.
    ''' </summary>
    Public Sub PdfSetPageDimensions(ByVal PdfID As Integer, ByVal Width As Single, ByVal Height As Single)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).PaperSize = cPDF.pdfPaperSize.pdfUser
            m_arPDFCreator(PdfID - 1).PaperHeight = PdfConvertNativeUnit2UNIT_PT(Height)
            m_arPDFCreator(PdfID - 1).PaperWidth = PdfConvertNativeUnit2UNIT_PT(Width)
        End If
    End Sub

    ''' <summary>
    ''' One margin value is converted and applied. There are no per-side margins here.
    ''' </summary>
    Public Sub PdfSetPageMargins(ByVal PdfID As Integer, ByVal Margin As Single)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).Margin = PdfConvertNativeUnit2UNIT_PT(Margin)
        End If
    End Sub

    Public Sub PdfSetTextHorizontalScaling(ByVal PdfID As Integer, ByVal TextHScaling As Single)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).SetTextHorizontalScaling(TextHScaling)
        End If
    End Sub

    Public Sub PdfSetWordSpacing(ByVal PdfID As Integer, ByVal WordSpacing As Single)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).SetWordSpacing(WordSpacing)
        End If
    End Sub

    ''' <summary>
    ''' Unit to points: mm × 72/25.4 (about 2.8346), cm × 72/2.54, and inch × 72. For example, 10 mm
    ''' gives about 28.35 pt. Unknown units are passed through as points.
    ''' </summary>
    Private Function PdfConvertNativeUnit2UNIT_PT(ByVal CurrentValue As Single) As Single
        Dim PtValue As Single
        Select Case m_PdfMeasureUnit
            Case PdfMeasurementUnit.PdfMeasurementUnitPoint
                PtValue = CurrentValue
            Case PdfMeasurementUnit.PdfMeasurementUnitMillimeter
                PtValue = CSng(CurrentValue * 2.834645669291339)
            Case PdfMeasurementUnit.PdfMeasurementUnitCentimeter
                PtValue = CSng(CurrentValue * 28.346456692913385)
            Case PdfMeasurementUnit.PdfMeasurementUnitInch
                PtValue = CurrentValue * 72
            Case Else
                PtValue = CurrentValue
        End Select
        Return PtValue
    End Function

    ''' <summary>
    ''' The exact inverse of the conversion above. For example, 72 pt gives 1 in inch mode and 25.4
    ''' in millimetre mode.
    ''' </summary>
    Private Function PdfConvertUNIT_PT2NativeUnit(ByVal UnitValue As Single) As Single
        Dim NativeValue As Single
        Select Case m_PdfMeasureUnit
            Case PdfMeasurementUnit.PdfMeasurementUnitPoint
                NativeValue = UnitValue
            Case PdfMeasurementUnit.PdfMeasurementUnitMillimeter
                NativeValue = CSng(UnitValue / 2.834645669291339)
            Case PdfMeasurementUnit.PdfMeasurementUnitCentimeter
                NativeValue = CSng(UnitValue / 28.346456692913385)
            Case PdfMeasurementUnit.PdfMeasurementUnitInch
                NativeValue = UnitValue / 72
            Case Else
                NativeValue = UnitValue
        End Select
        Return NativeValue
    End Function

    ''' <summary>
    ''' Converts a pixel count at Res dpi into the current unit. For example, 300 px at 300 dpi
    ''' gives 72 pt, 25.4 mm, 2.54 cm or 1 in. In the mm, cm and inch cases, a Res of zero or less
    ''' leaves the result at 0.
    ''' </summary>
    Private Function PdfConvertPixelToNativeUnit(ByVal CurrentValue As Double, ByVal Res As Integer) As Single
        Dim NativeValue As Single
        Select Case m_PdfMeasureUnit
            Case PdfMeasurementUnit.PdfMeasurementUnitPoint
                NativeValue = CSng(CurrentValue / (Res / 72))
            Case PdfMeasurementUnit.PdfMeasurementUnitMillimeter
                If Res > 0 Then
                    NativeValue = CSng(CurrentValue / Res * 25.4)
                End If
            Case PdfMeasurementUnit.PdfMeasurementUnitCentimeter
                If Res > 0 Then
                    NativeValue = CSng(CurrentValue / Res * 2.54)
                End If
            Case PdfMeasurementUnit.PdfMeasurementUnitInch
                If Res > 0 Then
                    NativeValue = CSng(CurrentValue / Res)
                End If
            Case Else
                NativeValue = CSng(CurrentValue)
        End Select
        Return NativeValue
    End Function

    ''' <summary>
    ''' Forwards to the two-argument overload with the fixed byte value 180.
    ''' </summary>
    Public Function ConvertTo1Bpp(ByVal ImageID As Integer) As TorreZoStatus
        Return ConvertTo1Bpp(ImageID, CByte(180))
    End Function

End Class
