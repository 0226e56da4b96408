' Builds PDFs from GdPicture images, optionally with a Tesseract OCR text layer, and binarizes
' images. The one-shot paths (SaveAsPDFOCR and the multipage-TIFF creators) create a GdPicturePDF,
' set its metadata, add each page image, run Tesseract on it, draw the recognized characters into
' the PDF and save it with the requested encryption and rights. Incremental creation uses a handle
' table: PdfOCRStart allocates a slot in m_arTesseractPdfOCRCreator and returns its 1-based ID,
' PdfAddGdPictureImageToPdfOCR adds pages, the PdfSet* setters tune the document, and PdfOCRStop
' saves and releases it, so Start must come first and Stop last. The methods report their outcome
' through the shared m_Stat field, and the OCR calls share m_TesseractOCR. The ConvertTo1BppAT
' paths hand raw pixel buffers to a native thresholding filter and produce a 1bpp image.
Option Strict Off
Option Explicit On

Imports TorsaLio.FiltersLibImports
Imports TorsaLio.Tesseract3

Partial Public NotInheritable Class GdPictureImaging
    Implements IDisposable

#Region "Tesseract OCR 3.x functions"


    ''' <summary>
    ''' Produces a single-page PDF with an OCR text layer and returns the recognized text, with the
    ''' outcome left in m_Stat. Output goes to StreamOut when it is given, otherwise to FilePath. An
    ''' invalid ImageID returns an empty string with InvalidParameter, and a failed licence check
    ''' returns an empty string with InvalidLicense before any PDF work.
    ''' </summary>
    Private Function SaveAsPDFOCR(ByVal ImageID As Integer, ByVal StreamOut As IO.Stream, ByVal FilePath As String, ByVal Dictionary As String, ByVal DictionaryPath As String, ByVal CharWhiteList As String, ByVal PDFA As Boolean, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String, ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As String
        resetStatus()
        If Not modUnlock.CheckLicensePdfExport() Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return ""
        End If
        Dim arChars() As GdPictureTesseract3Invokes.TESSERACTOCRPLUG_CHAR
        Dim nCharCount As Integer
        Dim pChars As IntPtr
        Dim PdfOCR As GdPictureTesseract3Invokes.TesseractPdfOCR
        PdfOCR.PDF = New GdPicturePDF()
        Dim sText As String = ""
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            ' With neither a stream nor a path, the user is asked for a destination through a save
            ' dialog.
            If StreamOut Is Nothing And FilePath = "" Then
                FilePath = modHelper.SaveOneFileOpenDialog(Nothing, "PDF|*.pdf")
            End If
            m_LastPath = FilePath
            CheckTesseractObject()
            m_Stat = PdfOCR.PDF.NewPDF_Internal(PDFA, False)
            If m_Stat = GdPictureStatus.OK Then
                PdfOCR.PDF.SetJpegQuality(90)
                PdfOCR.PDF.SetTitle(Title)
                PdfOCR.PDF.SetAuthor(Author)
                PdfOCR.PDF.SetSubject(Subject)
                PdfOCR.PDF.SetKeyWords(Keywords)
                PdfOCR.PDF.SetCreator(Creator)
                If PdfOCR.PDF.AddImageFromGdPictureImage(ImageID, False, True) <> "" Then
                    ' Gives arChars one element so that DrawPDFOCR receives an allocated array
                    ' even when Tesseract finds no characters.
                    ReDim arChars(0)
                    ' The adaptive classifier is cleared before and after recognition, so results
                    ' from earlier images do not influence this one and this one does not
                    ' influence later calls.
                    m_TesseractOCR.TesseractOCRClearAdaptiveClassifier()
                    ' Recognition covers the whole image, from (0,0) to its full width and height.
                    ' The native result comes back as a pointer and a count in pChars and
                    ' nCharCount, and m_TesseractOCRPassCount sets the number of passes.
                    m_Stat = m_TesseractOCR.TesseractOCR(ImageID, 0, 0, GetWidth(ImageID), GetHeight(ImageID), Dictionary, DictionaryPath, CharWhiteList, pChars, nCharCount, m_TesseractOCRPassCount, 0)
                    If m_Stat = GdPictureStatus.OK Then
                        If nCharCount > 0 Then
                            ' Copies the native characters into the managed array, applying
                            ' m_TesseractCharFilters. This runs only when there is something to
                            ' copy.
                            m_TesseractOCR.DerefTesseractChars(pChars, nCharCount, arChars, m_TesseractCharFilters, GetWidth(ImageID))
                        End If
                        ' Here the returned text comes from DrawPDFOCR itself. The image
                        ' resolutions let it place the characters in the page's coordinate space.
                        sText = m_TesseractOCR.DrawPDFOCR(arChars, nCharCount, PdfOCR, GetHorizontalResolution(ImageID), GetVerticalResolution(ImageID))
                    End If
                    m_TesseractOCR.TesseractOCRClearAdaptiveClassifier()
                Else
                    m_Stat = GdPictureStatus.PdfErrorAddingImage
                End If
                ' The document is written only when both the image and the OCR steps succeeded. It
                ' is closed in either case.
                If m_Stat = GdPictureStatus.OK Then
                    If StreamOut IsNot Nothing Then
                        ' Each PdfRight bit is tested separately to produce the Boolean permission
                        ' arguments. For example, Rights = PdfRightCanPrint Or PdfRightCanCopy
                        ' sets only the first two flags to True. Unlike the file save, the stream
                        ' save takes one Boolean argument fewer at the end.
                        m_Stat = PdfOCR.PDF.SaveToStream_Internal(StreamOut, Encryption, UserPassword, OwnerPassword, (Rights And PdfRight.PdfRightCanPrint) <> 0, (Rights And PdfRight.PdfRightCanCopy) <> 0, (Rights And PdfRight.PdfRightCanModify) <> 0, (Rights And PdfRight.PdfRightCanAddNotes) <> 0, (Rights And PdfRight.PdfRightCanFillFields) <> 0, (Rights And PdfRight.PdfRightCanCopyAccess) <> 0, (Rights And PdfRight.PdfRightCanAssemble) <> 0, (Rights And PdfRight.PdfRightCanPrintFull) <> 0, False)
                    Else
                        m_Stat = PdfOCR.PDF.SaveToFile_Internal(FilePath, Encryption, UserPassword, OwnerPassword, (Rights And PdfRight.PdfRightCanPrint) <> 0, (Rights And PdfRight.PdfRightCanCopy) <> 0, (Rights And PdfRight.PdfRightCanModify) <> 0, (Rights And PdfRight.PdfRightCanAddNotes) <> 0, (Rights And PdfRight.PdfRightCanFillFields) <> 0, (Rights And PdfRight.PdfRightCanCopyAccess) <> 0, (Rights And PdfRight.PdfRightCanAssemble) <> 0, (Rights And PdfRight.PdfRightCanPrintFull) <> 0, False, False)
                    End If
                End If
                PdfOCR.PDF.CloseDocument()
            End If
            ' Releases the Tesseract state once the OCR work for this call is finished, whether or
            ' not it succeeded.
            m_TesseractOCR.TesseractOCRClear()
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return sText
    End Function

    ''' <summary>
    ''' Builds a PDF without encryption and with no rights set.
    ''' </summary>
    Public Function PdfCreateFromMultipageTIFF(ByVal ImageID As Integer, ByVal PdfFileDest As String, ByVal PDFA As Boolean, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String) As GdPictureStatus
        resetStatus()
        Return PdfCreateFromMultipageTIFF(ImageID, PdfFileDest, PDFA, Title, Author, Subject, Keywords, Creator, PdfEncryption.PdfEncryptionNone, PdfRight.PdfRightUndefined, "", "")
    End Function

    ''' <summary>
    ''' Uses the encryption and rights that are passed in. PDF/A is always off here, so these public
    ''' overloads never combine PDF/A with encryption.
    ''' </summary>
    Public Function PdfCreateFromMultipageTIFF(ByVal ImageID As Integer, ByVal PdfFileDest As String, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String, ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As GdPictureStatus
        resetStatus()
        Return PdfCreateFromMultipageTIFF(ImageID, PdfFileDest, False, Title, Author, Subject, Keywords, Creator, Encryption, Rights, UserPassword, OwnerPassword)
    End Function

    ''' <summary>
    ''' Adds every TIFF page as one PDF page, with no OCR. The Using block disposes the PDF whether
    ''' or not saving succeeds.
    ''' </summary>
    Private Function PdfCreateFromMultipageTIFF(ByVal ImageID As Integer, ByVal PdfFileDest As String, ByVal PDFA As Boolean, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String, ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As GdPictureStatus
        If Not modUnlock.CheckLicensePdfExport() Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            ' A single-page image is not treated as an error. It is delegated to SaveAsPDF, which
            ' writes it without encryption.
            If TiffIsMultiPage(ImageID) Then
                Using oPdf As New GdPicturePDF()
                    m_Stat = oPdf.NewPDF_Internal(PDFA, False)
                    If m_Stat = GdPictureStatus.OK Then
                        oPdf.SetJpegQuality(90)
                        oPdf.SetTitle(Title)
                        oPdf.SetAuthor(Author)
                        oPdf.SetSubject(Subject)
                        oPdf.SetKeyWords(Keywords)
                        oPdf.SetCreator(Creator)
                        ' Pages are 1-based. After the first failure, the remaining iterations do
                        ' nothing because every step is gated on m_Stat being OK.
                        For nPage As Integer = 1 To TiffGetPageCount(ImageID)
                            If m_Stat = GdPictureStatus.OK Then
                                If TiffSelectPage(ImageID, nPage) = GdPictureStatus.OK Then
                                    If oPdf.AddImageFromGdPictureImage(ImageID, False, True) = "" Then
                                        m_Stat = GdPictureStatus.PdfErrorAddingImage
                                    End If
                                Else
                                    m_Stat = GdPictureStatus.PdfErrorAddingImage
                                End If
                            End If
                        Next
                        ' The save takes the same Boolean rights expansion as SaveAsPDFOCR.
                        m_Stat = oPdf.SaveToFile_Internal(PdfFileDest, Encryption, UserPassword, OwnerPassword, (Rights And PdfRight.PdfRightCanPrint) <> 0, (Rights And PdfRight.PdfRightCanCopy) <> 0, (Rights And PdfRight.PdfRightCanModify) <> 0, (Rights And PdfRight.PdfRightCanAddNotes) <> 0, (Rights And PdfRight.PdfRightCanFillFields) <> 0, (Rights And PdfRight.PdfRightCanCopyAccess) <> 0, (Rights And PdfRight.PdfRightCanAssemble) <> 0, (Rights And PdfRight.PdfRightCanPrintFull) <> 0, False, False)
                        oPdf.CloseDocument()
                    End If
                End Using
            Else
                m_Stat = SaveAsPDF(ImageID, PdfFileDest, PDFA, Title, Author, Subject, Keywords, Creator)
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Adds the image as a new page of the PDF behind handle PdfID, draws its OCR layer, and
    ''' returns the text produced by GetFormatedText. The handle is 1-based and maps to slot PdfID -
    ''' 1. An out-of-range handle, a stopped handle or an invalid image yields InvalidParameter.
    ''' </summary>
    Public Function PdfAddGdPictureImageToPdfOCR(ByVal PdfID As Integer, ByVal ImageID As Integer, ByVal Dictionary As String, ByVal DictionaryPath As String, ByVal CharWhiteList As String) As String
        resetStatus()
        Dim nCharCount As Integer
        Dim pChars As IntPtr
        Dim sText As String
        Dim arChars As GdPictureTesseract3Invokes.ARRAY_TESSERACTOCRPLUG_CHAR
        sText = ""
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) AndAlso PdfID > 0 AndAlso PdfID <= m_TesseractPdfOCRCreatorCount AndAlso m_arTesseractPdfOCRCreator(PdfID - 1).PDF IsNot Nothing Then
            CheckTesseractObject()
            If m_arTesseractPdfOCRCreator(PdfID - 1).PDF.AddImageFromGdPictureImage(ImageID, False, True) <> "" Then
                m_TesseractOCR.TesseractOCRClearAdaptiveClassifier()
                m_Stat = m_TesseractOCR.TesseractOCR(ImageID, 0, 0, GetWidth(ImageID), GetHeight(ImageID), Dictionary, DictionaryPath, CharWhiteList, pChars, nCharCount, m_TesseractOCRPassCount, 0)
                ' The count is stored even when OCR failed. Dereferencing and drawing still only
                ' happen when the status is OK and the count is positive.
                arChars.CharCount = nCharCount
                If nCharCount > 0 AndAlso m_Stat = GdPictureStatus.OK Then
                    m_TesseractOCR.DerefTesseractChars(pChars, arChars.CharCount, arChars.TESSERACTOCRPLUG_CHARACTER, m_TesseractCharFilters, GetWidth(ImageID))
                    sText = m_TesseractOCR.GetFormatedText(arChars.TESSERACTOCRPLUG_CHARACTER, arChars.CharCount)
                    ' The return value of DrawPDFOCR is discarded here, because the text already
                    ' came from GetFormatedText. The whole handle entry is passed in so the
                    ' drawing reaches that handle's PDF.
                    m_TesseractOCR.DrawPDFOCR(arChars.TESSERACTOCRPLUG_CHARACTER, arChars.CharCount, m_arTesseractPdfOCRCreator(PdfID - 1), GetHorizontalResolution(ImageID), GetVerticalResolution(ImageID))
                End If
                m_TesseractOCR.TesseractOCRClearAdaptiveClassifier()
                m_TesseractOCR.TesseractOCRClear()
            Else
                m_Stat = GdPictureStatus.PdfErrorAddingImage
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return sText
    End Function

    ''' <summary>
    ''' Variant that routes recognition through OCRTesseractDoOCR so a Timeout can be applied. Any
    ''' bad handle or bad image is reported as PdfErrorAddingImage.
    ''' </summary>
    Public Function PdfAddGdPictureImageToPdfOCR(ByVal PdfID As Integer, ByVal ImageID As Integer, ByVal Dictionary As String, ByVal DictionaryPath As String, ByVal CharWhiteList As String, ByVal Timeout As Integer) As String
        resetStatus()
        Dim sText As String = ""
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) AndAlso PdfID > 0 AndAlso PdfID <= m_TesseractPdfOCRCreatorCount AndAlso m_arTesseractPdfOCRCreator(PdfID - 1).PDF IsNot Nothing Then
            CheckTesseractObject()
            If m_arTesseractPdfOCRCreator(PdfID - 1).PDF.AddImageFromGdPictureImage(ImageID, False, True) <> "" Then
                ' Clears any region of interest so that OCRTesseractDoOCR reads the whole page
                ' that was just added.
                ResetROI()
                m_TesseractOCR.TesseractOCRClearAdaptiveClassifier()
                sText = OCRTesseractDoOCR(ImageID, Dictionary, DictionaryPath, CharWhiteList, Timeout)
                If m_Stat = GdPictureStatus.OK And m_TesseractCharCount > 0 Then
                    ' Drawing reads the class fields m_TesseractChar and m_TesseractCharCount
                    ' rather than a local result. It therefore depends on their state after
                    ' OCRTesseractDoOCR returns, and they must not be changed between the two
                    ' calls.
                    m_TesseractOCR.DrawPDFOCR(m_TesseractChar, m_TesseractCharCount, m_arTesseractPdfOCRCreator(PdfID - 1), GetHorizontalResolution(ImageID), GetVerticalResolution(ImageID))
                End If
            Else
                m_Stat = GdPictureStatus.PdfErrorAddingImage
            End If
            m_TesseractOCR.TesseractOCRClearAdaptiveClassifier()
            m_TesseractOCR.TesseractOCRClear()
        Else
            m_Stat = GdPictureStatus.PdfErrorAddingImage
        End If
        Return sText
    End Function

    ''' <summary>
    ''' Finishes the handle. It saves the PDF to the stream or path recorded by PdfOCRStart, using
    ''' the encryption, passwords and rights stored there, and then disposes the PDF. The stream
    ''' itself is not closed here and remains owned by the caller.
    ''' </summary>
    Public Function PdfOCRStop(ByVal PdfID As Integer) As GdPictureStatus
        resetStatus()
        If PdfID > 0 AndAlso PdfID <= m_TesseractPdfOCRCreatorCount AndAlso m_arTesseractPdfOCRCreator(PdfID - 1).PDF IsNot Nothing Then
            CheckTesseractObject()
            Dim Rights As PdfRight = m_arTesseractPdfOCRCreator(PdfID - 1).Rights
            ' A stored stream takes precedence, and FileDest is used only when no stream was
            ' given.
            If m_arTesseractPdfOCRCreator(PdfID - 1).Stream IsNot Nothing Then
                m_Stat = m_arTesseractPdfOCRCreator(PdfID - 1).PDF.SaveToStream_Internal(m_arTesseractPdfOCRCreator(PdfID - 1).Stream, m_arTesseractPdfOCRCreator(PdfID - 1).Encryption, m_arTesseractPdfOCRCreator(PdfID - 1).UserPassword, m_arTesseractPdfOCRCreator(PdfID - 1).OwnerPassword, (Rights And PdfRight.PdfRightCanPrint) <> 0, (Rights And PdfRight.PdfRightCanCopy) <> 0, (Rights And PdfRight.PdfRightCanModify) <> 0, (Rights And PdfRight.PdfRightCanAddNotes) <> 0, (Rights And PdfRight.PdfRightCanFillFields) <> 0, (Rights And PdfRight.PdfRightCanCopyAccess) <> 0, (Rights And PdfRight.PdfRightCanAssemble) <> 0, (Rights And PdfRight.PdfRightCanPrintFull) <> 0, False)
            Else
                m_Stat = m_arTesseractPdfOCRCreator(PdfID - 1).PDF.SaveToFile_Internal(m_arTesseractPdfOCRCreator(PdfID - 1).FileDest, m_arTesseractPdfOCRCreator(PdfID - 1).Encryption, m_arTesseractPdfOCRCreator(PdfID - 1).UserPassword, m_arTesseractPdfOCRCreator(PdfID - 1).OwnerPassword, (Rights And PdfRight.PdfRightCanPrint) <> 0, (Rights And PdfRight.PdfRightCanCopy) <> 0, (Rights And PdfRight.PdfRightCanModify) <> 0, (Rights And PdfRight.PdfRightCanAddNotes) <> 0, (Rights And PdfRight.PdfRightCanFillFields) <> 0, (Rights And PdfRight.PdfRightCanCopyAccess) <> 0, (Rights And PdfRight.PdfRightCanAssemble) <> 0, (Rights And PdfRight.PdfRightCanPrintFull) <> 0, False, False)
            End If
            ' The PDF is disposed even if saving failed, so a failed save cannot be retried on
            ' this handle.
            m_arTesseractPdfOCRCreator(PdfID - 1).PDF.Dispose()
            ' Only the slot is cleared; the count is unchanged, so a later stop or page of this
            ' handle finds the empty slot and is refused.
            m_arTesseractPdfOCRCreator(PdfID - 1) = Nothing
        Else
            m_Stat = GdPictureStatus.InvalidPDFHandle
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Starts a file-backed OCR PDF handle without encryption. It returns the new handle, or 0 when
    ''' the document could not be created.
    ''' </summary>
    Public Function PdfOCRStart(ByVal FilePath As String, ByVal PDFA As Boolean, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String) As Integer
        resetStatus()
        Return PdfOCRStart(Nothing, FilePath, PDFA, Title, Author, Subject, Keywords, Creator, PdfEncryption.PdfEncryptionNone, PdfRight.PdfRightUndefined, "", "")
    End Function

    ''' <summary>
    ''' Starts a file-backed handle with encryption and rights, with PDF/A off.
    ''' </summary>
    Public Function PdfOCRStart(ByVal FilePath As String, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String, ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As Integer
        resetStatus()
        Return PdfOCRStart(Nothing, FilePath, False, Title, Author, Subject, Keywords, Creator, Encryption, Rights, UserPassword, OwnerPassword)
    End Function

    ''' <summary>
    ''' Starts a stream-backed handle without encryption. The stream must stay open until PdfOCRStop
    ''' writes to it.
    ''' </summary>
    Public Function PdfOCRStart(ByVal PDFStream As IO.Stream, ByVal PDFA As Boolean, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String) As Integer
        resetStatus()
        Return PdfOCRStart(PDFStream, "", PDFA, Title, Author, Subject, Keywords, Creator, PdfEncryption.PdfEncryptionNone, PdfRight.PdfRightUndefined, "", "")
    End Function

    ''' <summary>
    ''' Starts a stream-backed handle with encryption and rights, with PDF/A off.
    ''' </summary>
    Public Function PdfOCRStart(ByVal PDFStream As IO.Stream, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String, ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As Integer
        resetStatus()
        Return PdfOCRStart(PDFStream, "", False, Title, Author, Subject, Keywords, Creator, Encryption, Rights, UserPassword, OwnerPassword)
    End Function

    ''' <summary>
    ''' Allocates the next handle slot and stores everything PdfOCRStop will need later. The content
    ''' is saved only at stop time, so the stream, path and passwords are kept until then.
    ''' </summary>
    Private Function PdfOCRStart(ByVal StreamOut As IO.Stream, ByVal FilePath As String, ByVal PDFA As Boolean, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String, ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As Integer
        If Not modUnlock.CheckLicensePdfExport() Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If
        ' Handles are 1-based and grow monotonically. The first start returns 1 and uses slot 0.
        ' Stopped handles are never reused, because the count only drops when a start fails.
        m_TesseractPdfOCRCreatorCount += 1
        Dim nPdfID As Integer = m_TesseractPdfOCRCreatorCount
        ' ReDim with an upper bound of the count keeps one more element than there are handles.
        ' For example, with count 3 the slots are 0..3, and handle 3 lives in slot 2.
        ReDim Preserve m_arTesseractPdfOCRCreator(m_TesseractPdfOCRCreatorCount)
        m_arTesseractPdfOCRCreator(m_TesseractPdfOCRCreatorCount - 1).PDF = New GdPicturePDF()
        m_Stat = m_arTesseractPdfOCRCreator(nPdfID - 1).PDF.NewPDF_Internal(PDFA, False)
        ' On failure, the new slot is released and the count is rolled back, so the next start
        ' reuses the same ID. The array is not shrunk.
        If m_Stat <> GdPictureStatus.OK Then
            nPdfID = 0
            m_arTesseractPdfOCRCreator(m_TesseractPdfOCRCreatorCount - 1).PDF.Dispose()
            m_arTesseractPdfOCRCreator(m_TesseractPdfOCRCreatorCount - 1) = Nothing
            m_TesseractPdfOCRCreatorCount -= 1
            m_Stat = GdPictureStatus.CanNotCreateFile
        Else
            With m_arTesseractPdfOCRCreator(nPdfID - 1)
                .Stream = StreamOut
                .FileDest = FilePath
                .UserPassword = UserPassword
                .OwnerPassword = OwnerPassword
                .Encryption = Encryption
                .Rights = Rights
                .PDF.SetJpegQuality(90)
                .PDF.SetTitle(Title)
                .PDF.SetAuthor(Author)
                .PDF.SetSubject(Subject)
                .PDF.SetKeyWords(Keywords)
                .PDF.SetCreator(Creator)
            End With
        End If
        Return nPdfID
    End Function

    ''' <summary>
    ''' Multipage-TIFF to OCR PDF without encryption. It returns the concatenated text of all pages.
    ''' </summary>
    Public Function PdfOCRCreateFromMultipageTIFF(ByVal ImageID As Integer, ByVal Dictionary As String, ByVal DictionaryPath As String, ByVal CharWhiteList As String, ByVal FilePath As String, ByVal PDFA As Boolean, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String) As String
        resetStatus()
        Return PdfOCRCreateFromMultipageTIFF(ImageID, Dictionary, DictionaryPath, CharWhiteList, FilePath, PDFA, Title, Author, Subject, Keywords, Creator, PdfEncryption.PdfEncryptionNone, PdfRight.PdfRightUndefined, "", "")
    End Function

    ''' <summary>
    ''' Multipage-TIFF to OCR PDF with encryption and rights, with PDF/A off.
    ''' </summary>
    Public Function PdfOCRCreateFromMultipageTIFF(ByVal ImageID As Integer, ByVal Dictionary As String, ByVal DictionaryPath As String, ByVal CharWhiteList As String, ByVal FilePath As String, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String, ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As String
        resetStatus()
        Return PdfOCRCreateFromMultipageTIFF(ImageID, Dictionary, DictionaryPath, CharWhiteList, FilePath, False, Title, Author, Subject, Keywords, Creator, Encryption, Rights, UserPassword, OwnerPassword)
    End Function

    ''' <summary>
    ''' For each TIFF page, selects it, adds it as a PDF page, runs OCR and draws the text layer,
    ''' then saves the result to FilePath. Unlike PdfCreateFromMultipageTIFF, a single-page image is
    ''' rejected with UnsupportedImageFormat rather than delegated. The PDF is disposed at the end
    ''' on every path.
    ''' </summary>
    Private Function PdfOCRCreateFromMultipageTIFF(ByVal ImageID As Integer, ByVal Dictionary As String, ByVal DictionaryPath As String, ByVal CharWhiteList As String, ByVal FilePath As String, ByVal PDFA As Boolean, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String, ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As String
        resetStatus()
        Dim nPage As Integer, nCharCount As Integer
        Dim pChars As IntPtr
        Dim PdfOCR As GdPictureTesseract3Invokes.TesseractPdfOCR
        PdfOCR.PDF = New GdPicturePDF()
        Dim nPageCount As Integer
        Dim sText As String = ""
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            CheckTesseractObject()
            ' Clearing the classifier once before the loop and again after each page keeps every
            ' page's recognition independent of earlier pages.
            m_TesseractOCR.TesseractOCRClearAdaptiveClassifier()
            If TiffIsMultiPage(ImageID) Then
                nPageCount = TiffGetPageCount(ImageID)
                m_Stat = PdfOCR.PDF.NewPDF_Internal(PDFA, False)
                If m_Stat = GdPictureStatus.OK Then
                    PdfOCR.PDF.SetJpegQuality(90)
                    PdfOCR.PDF.SetTitle(Title)
                    PdfOCR.PDF.SetAuthor(Author)
                    PdfOCR.PDF.SetSubject(Subject)
                    PdfOCR.PDF.SetKeyWords(Keywords)
                    PdfOCR.PDF.SetCreator(Creator)
                    Dim arChars() As GdPictureTesseract3Invokes.TESSERACTOCRPLUG_CHAR
                    Dim sPageText As String
                    For nPage = 1 To nPageCount
                        If m_Stat = GdPictureStatus.OK Then
                            If TiffSelectPage(ImageID, nPage) = GdPictureStatus.OK Then
                                If PdfOCR.PDF.AddImageFromGdPictureImage(ImageID, False, True) = "" Then
                                    m_Stat = GdPictureStatus.PdfErrorAddingImage
                                Else
                                    m_Stat = m_TesseractOCR.TesseractOCR(ImageID, 0, 0, GetWidth(ImageID), GetHeight(ImageID), Dictionary, DictionaryPath, CharWhiteList, pChars, nCharCount, m_TesseractOCRPassCount, 0)
                                    If m_Stat = GdPictureStatus.OK Then
                                        ' Resets the character buffer for each page so that
                                        ' characters from the previous page are never drawn again.
                                        ReDim arChars(0)
                                        If nCharCount > 0 Then
                                            m_TesseractOCR.DerefTesseractChars(pChars, nCharCount, arChars, m_TesseractCharFilters, GetWidth(ImageID))
                                            sPageText = m_TesseractOCR.DrawPDFOCR(arChars, nCharCount, PdfOCR, GetHorizontalResolution(ImageID), GetVerticalResolution(ImageID))
                                            ' Page texts are appended with no separator. A page
                                            ' where no characters were found adds nothing.
                                            sText &= sPageText
                                        End If
                                    End If
                                    m_TesseractOCR.TesseractOCRClearAdaptiveClassifier()
                                End If
                            Else
                                m_Stat = GdPictureStatus.PdfErrorAddingImage
                            End If
                        End If
                        ' Progress is raised on every iteration, including pages skipped after a
                        ' failure, so it always reaches 100. With 3 pages, CInt gives 33, 67 and
                        ' then 100.
                        RaiseEvent OCRTesseractProgress(CInt(nPage / nPageCount * 100))
                    Next
                    m_Stat = PdfOCR.PDF.SaveToFile_Internal(FilePath, Encryption, UserPassword, OwnerPassword, (Rights And PdfRight.PdfRightCanPrint) <> 0, (Rights And PdfRight.PdfRightCanCopy) <> 0, (Rights And PdfRight.PdfRightCanModify) <> 0, (Rights And PdfRight.PdfRightCanAddNotes) <> 0, (Rights And PdfRight.PdfRightCanFillFields) <> 0, (Rights And PdfRight.PdfRightCanCopyAccess) <> 0, (Rights And PdfRight.PdfRightCanAssemble) <> 0, (Rights And PdfRight.PdfRightCanPrintFull) <> 0, False, False)
                End If
            Else
                m_Stat = GdPictureStatus.UnsupportedImageFormat
            End If
            m_TesseractOCR.TesseractOCRClear()
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        PdfOCR.PDF.Dispose()
        Return sText
    End Function

    ''' <summary>
    ''' Sets the JPEG quality of an open handle's PDF. A quality outside 0..100 gives
    ''' InvalidParameter.
    ''' </summary>
    Public Sub PdfSetJpegQuality(ByVal PdfID As Integer, ByVal Quality As Integer)
        resetStatus()
        If Quality >= 0 And Quality <= 100 Then
            ' An out-of-range handle is ignored here, and the status is left as resetStatus set
            ' it.
            If PdfID > 0 AndAlso PdfID <= m_TesseractPdfOCRCreatorCount Then
                m_arTesseractPdfOCRCreator(PdfID - 1).PDF.SetJpegQuality(Quality)
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
    End Sub

    ''' <summary>
    ''' Applies the bitonal compression to an open handle's PDF. A handle outside 1..count gives
    ''' InvalidParameter.
    ''' </summary>
    Public Sub PdfSetCompressionForBitonalImage(ByVal PdfID As Integer, ByVal Compression As PdfCompression)
        resetStatus()
        If PdfID > 0 AndAlso PdfID <= m_TesseractPdfOCRCreatorCount Then
            m_arTesseractPdfOCRCreator(PdfID - 1).PDF.SetCompressionForBitonalImage(Compression)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
    End Sub

    Public Sub PdfSetCompressionForColorImage(ByVal PdfID As Integer, ByVal Compression As PdfCompression)
        resetStatus()
        ' CCITT4 is a bilevel-only scheme, so it is refused for color images together with bad
        ' handles.
        If Compression <> PdfCompression.PdfCompressionCCITT4 AndAlso PdfID > 0 AndAlso PdfID <= m_TesseractPdfOCRCreatorCount Then
            m_arTesseractPdfOCRCreator(PdfID - 1).PDF.SetCompressionForColorImage(Compression)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Adaptive-threshold binarization using the default Threshold of 10, which reaches the filter
    ''' as 0.10.
    ''' </summary>
    Public Function ConvertTo1BppAT(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        Return ConvertTo1BppAT(ImageID, 10)
    End Function

    ''' <summary>
    ''' Replaces the image in place with a 1bpp result from the native adaptive-threshold filter. A
    ''' 1bpp input is left as it is. A failed licence check sets InvalidLicense and skips all work.
    ''' </summary>
    Public Function ConvertTo1BppAT(ByVal ImageID As Integer, ByVal Threshold As Integer) As GdPictureStatus
        resetStatus()
        If Not modUnlock.CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
        End If
        If m_Stat = GdPictureStatus.OK AndAlso Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            Dim nBitDepth As Integer = GetBitDepth(ImageID)
            If nBitDepth <> 1 Then
                ' An 8bpp image without a 256-level gray palette is turned into 24bpp RGB. A gray
                ' 8bpp image goes to the filter unchanged.
                If nBitDepth = 8 AndAlso Not Globals.GdPictureBitmapManager.HasGrayPalette256(ImageID) Then
                    m_Stat = ConvertTo24BppRGB(ImageID)
                    If m_Stat = GdPictureStatus.OK Then
                        nBitDepth = 24
                    End If
                End If
                ' Any remaining depth other than 32, 24 or 8 is turned into 24bpp. For example, a
                ' 4bpp image reaches the filter as 24bpp. These conversions change ImageID itself
                ' and stay in effect even if a later step fails.
                If m_Stat = GdPictureStatus.OK And (nBitDepth <> 32 And nBitDepth <> 24 And nBitDepth <> 8) Then
                    m_Stat = ConvertTo24BppRGB(ImageID)
                    nBitDepth = 24
                End If
                If m_Stat = GdPictureStatus.OK Then
                    ' The destination is a 1bpp image of the same size, created filled with black.
                    ' The filter writes into its buffer.
                    Dim NewImage As Integer = CreateNewGdPictureImage(GetWidth(ImageID), GetHeight(ImageID), 1S, Color.Black)
                    If NewImage <> 0 Then
                        Dim pSrcBits As IntPtr
                        Dim pDstBits As IntPtr
                        Dim nSrcStride As Integer = 0
                        Dim nDstStride As Integer = 0
                        ' Clamps Threshold to 1..99. For example, 150 becomes 99 and is passed as
                        ' 0.99, and -5 becomes 1 and is passed as 0.01.
                        If Threshold >= 100 Then
                            Threshold = 99
                        End If
                        If Threshold <= 0 Then
                            Threshold = 1
                        End If
                        m_Stat = Globals.GdPictureBitmapManager.GetScan0(ImageID, pSrcBits, True)
                        If m_Stat = GdPictureStatus.OK AndAlso m_Stat = GdPictureStatus.OK Then
                            m_Stat = Globals.GdPictureBitmapManager.GetScan0(NewImage, pDstBits, False)
                            If m_Stat = GdPictureStatus.OK Then
                                m_Stat = Globals.GdPictureBitmapManager.GetImageStride(ImageID, nSrcStride)
                                If m_Stat = GdPictureStatus.OK Then
                                    m_Stat = Globals.GdPictureBitmapManager.GetImageStride(NewImage, nDstStride)
                                    If m_Stat = GdPictureStatus.OK Then
                                        ' The penultimate argument grows with horizontal
                                        ' resolution. For example, 300 dpi gives Ceiling(3.0)*2 =
                                        ' 6, and 96 dpi gives Ceiling(0.96)*2 = 2.
                                        modFiltersDll.GDPICTUREFILTERS_ThresholdAT(pSrcBits, nBitDepth, nSrcStride, pDstBits, nDstStride, GetWidth(ImageID), GetHeight(ImageID), CInt(Math.Ceiling(GetHorizontalResolution(ImageID) / 100.0F)) * 2, Threshold / 100)
                                        ' The source's properties, filtered by m_PreserveTags, are
                                        ' copied onto the new bitmap before it takes the place of
                                        ' ImageID.
                                        Dim Properties As BitmapProperties = ImageMGRGlobals.GetBitmapProperties(ImageID, m_PreserveTags)
                                        ImageMGRGlobals.SetBitmapProperties(NewImage, Properties)
                                        ' From this point ImageID refers to the 1bpp result, and
                                        ' the new image's content now belongs to it.
                                        Globals.GdPictureBitmapManager.UpdateGdPictureImage(ImageID, NewImage)
                                    End If
                                End If
                            End If
                        End If
                        ' On any failure, the unused destination image is disposed so it does not
                        ' leak.
                        If m_Stat <> GdPictureStatus.OK Then
                            Globals.GdPictureBitmapManager.DisposeImage(NewImage)
                        End If
                    Else
                        m_Stat = GdPictureStatus.OutOfMemory
                    End If
                End If
            End If
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Helper that writes a 1bpp adaptive-threshold copy into NewBitmap and leaves ImageID
    ''' unchanged. The caller owns NewBitmap. It does no licence check, and for a 1bpp or invalid
    ''' input NewBitmap is not assigned.
    ''' </summary>
    Private Function Get1BppATInternal(ByVal ImageID As Integer, ByRef NewBitmap As Integer, ByVal Threshold As Integer) As GdPictureStatus
        resetStatus()
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            Dim nBitDepth As Integer
            Dim TempImage As Integer = 0
            nBitDepth = GetBitDepth(ImageID)
            If nBitDepth <> 1 Then
                ' Unlike ConvertTo1BppAT, every depth other than 32 or 24, gray 8bpp included, is
                ' converted. The conversion goes into a temporary copy, and ImageID is switched to
                ' that copy for the rest of the method.
                If nBitDepth <> 32 And nBitDepth <> 24 Then
                    m_Stat = Globals.GdPictureBitmapManager.ConvertPixelFormat(ImageID, System.Drawing.Imaging.PixelFormat.Format24bppRgb, True, TempImage, False, False)
                    nBitDepth = 24
                    ImageID = TempImage
                End If
                If m_Stat = GdPictureStatus.OK Then
                    ' Width and height are read from the temporary copy when one exists, and they
                    ' match the original.
                    NewBitmap = CreateNewGdPictureImage(GetWidth(ImageID), GetHeight(ImageID), 1S, Color.Black)
                    If NewBitmap <> 0 Then
                        Dim pSrcBits As IntPtr
                        Dim pDstBits As IntPtr
                        Dim nSrcStride As Integer = 0
                        Dim nDstStride As Integer = 0
                        Globals.GdPictureBitmapManager.GetScan0(ImageID, pSrcBits, True)
                        Globals.GdPictureBitmapManager.GetScan0(NewBitmap, pDstBits, False)
                        Globals.GdPictureBitmapManager.GetImageStride(ImageID, nSrcStride)
                        Globals.GdPictureBitmapManager.GetImageStride(NewBitmap, nDstStride)
                        ' Applies the same 1..99 clamp and resolution-derived argument as
                        ' ConvertTo1BppAT.
                        If Threshold >= 100 Then
                            Threshold = 99
                        End If
                        If Threshold <= 0 Then
                            Threshold = 1
                        End If
                        modFiltersDll.GDPICTUREFILTERS_ThresholdAT(pSrcBits, nBitDepth, nSrcStride, pDstBits, nDstStride, GetWidth(ImageID), GetHeight(ImageID), CInt(Math.Ceiling(GetHorizontalResolution(ImageID) / 100.0F)) * 2, Threshold / 100)
                    Else
                        m_Stat = GdPictureStatus.OutOfMemory
                    End If
                End If
                ' Disposes the temporary 24bpp copy whenever one was made, after the filter has
                ' finished reading it.
                If TempImage <> 0 Then
                    Globals.GdPictureBitmapManager.DisposeImage(TempImage)
                End If
            End If
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Fixed-threshold binarization with a default threshold of 160, passed as a Byte.
    ''' </summary>
    Public Function ConvertTo1Bpp(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        Return ConvertTo1Bpp(ImageID, CByte(160))
    End Function
End Class
