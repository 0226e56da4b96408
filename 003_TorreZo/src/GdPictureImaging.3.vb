' Merges image files into one multipage TIFF, writes single-image PDFs with or without an OCR text
' layer, and exposes drawing calls on open PDF creators. The merge runs in three passes. It checks
' every path, then extracts each source page to a temporary file while tracking the highest bit
' depth, then appends the pages to the output and deletes the temporary files. The PDF save paths
' size the page in points from the image's pixel size and resolution, open a cPDF, add and draw
' the image, and close the file. The merge and save members record their outcome in the shared
' m_Stat field, and the vector members reach creators in m_arPDFCreator through a 1-based PdfID.
Option Explicit On
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Security.Permissions

Partial Public Class GdPictureImaging

    ''' <summary>
    ''' Open PDF creators. A PdfID is the 1-based index into this array, so PdfID n uses element n -
    ''' 1.
    ''' </summary>
    ''' <summary>
    ''' Upper bound for a valid PdfID. Every vector and layout member accepts only 1 to this count
    ''' and ignores any other ID.
    ''' </summary>

    ''' <summary>
    ''' Passed unchanged to each TesseractOCR call in SaveAsPDFOCR.
    ''' </summary>
    ''' <summary>
    ''' Applied when the native OCR result is copied into managed characters.
    ''' </summary>

#Region "Multipage TIFF"

    ''' <summary>
    ''' Requires a valid image-processing license and otherwise returns InvalidLicense without
    ''' touching the image. An ID of 0 is rejected as InvalidParameter. Any other ID goes to
    ''' CloseMultiTiff, whose status is kept in m_Stat and returned.
    ''' </summary>
    Public Function TiffCloseMultiPageFile(ByVal ImageID As Integer) As GdPictureStatus
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return m_Stat
        If ImageID = 0 Then
            m_Stat = GdPictureStatus.InvalidParameter
        Else
            m_Stat = modMain.CloseMultiTiff(ImageID)
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' arStr(2) has three slots, indices 0 to 2, and the third stays Nothing. Trim of Nothing has
    ''' length 0, so the validation loop in TiffMergeFiles cuts the list to the two given files at
    ''' that slot.
    ''' </summary>
    Public Function TiffMerge2Files(ByVal FilePath1 As String, ByVal FilePath2 As String, ByVal FileDest As String, ByVal Compression As TiffCompression) As GdPictureStatus
        Dim arStr(2) As String
        arStr(0) = FilePath1 : arStr(1) = FilePath2
        Return TiffMergeFiles(arStr, FileDest, Compression)
    End Function

    ''' <summary>
    ''' FilePath may have any lower bound, and entries are read from LBound onward. Single-page
    ''' sources become temporary PNG files, and each page of a multipage source becomes a temporary
    ''' LZW TIFF. This lets the final pass load every page as an ordinary image and append it.
    ''' Returns the status of the first step that failed, or OK.
    ''' </summary>
    Public Function TiffMergeFiles(ByRef FilePath() As String, ByVal FileDest As String, ByVal Compression As TiffCompression) As GdPictureStatus
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return m_Stat
        Dim arPagesPath(0) As String
        Dim arImgPath(0) As String
        Dim PagesCount As Integer = 0
        Dim i As Integer, h As Integer
        Dim ImgID As Integer
        Dim FileFrom As String
        Dim nbPages As Integer
        Dim nbTmp As Integer
        Dim MaxBPP As Integer
        Dim Bpp As Integer
        Dim MultiTiffID As Integer
        Dim pcOK As Integer
        Dim ERR As Exception
        nbTmp = 0
        ' h is the element count of the array. An empty array gives FileNotFound, and both later
        ' passes are skipped.
        h = UBound(FilePath, 1) - LBound(FilePath, 1) + 1
        If h > 0 Then m_Stat = GdPictureStatus.OK Else m_Stat = GdPictureStatus.FileNotFound
        ' Validation pass. It stops at the first missing file with FileNotFound, or at the first
        ' blank entry, where h shrinks to the entries before it. For example {"a.tif", "",
        ' "b.tif"} gives h = 1, and b.tif is ignored.
        For i = 1 To h
            If Len(Trim(FilePath(LBound(FilePath, 1) + i - 1))) > 0 Then
                ' The existence check uses the GoodPath form of the entry, while LoadFromFile
                ' below receives the entry as given.
                If IO.File.Exists(GoodPath(FilePath(LBound(FilePath, 1) + i - 1))) Then
                Else
                    m_Stat = GdPictureStatus.FileNotFound
                    Exit For
                End If
            Else
                h = i - 1
                Exit For
            End If
        Next
        If m_Stat = GdPictureStatus.OK Then
            ' Extraction pass. Every page of every file becomes one temporary file. PagesCount
            ' counts pages, while nbTmp counts the temporary files actually written.
            For i = 1 To h
                If m_Stat <> GdPictureStatus.OK Then
                    Exit For
                End If
                ImgID = 0
                m_Stat = modMain.LoadFromFile(ImgID, FilePath(LBound(FilePath, 1) + i - 1), False, False, True, Nothing, False, True)
                If m_Stat <> GdPictureStatus.OK Then
                    Exit For
                End If
                nbPages = 0
                modMain.TiffGetPageCount(ImgID, nbPages)
                ' A source reporting fewer than one page is treated as a single page, which sends
                ' it down the PNG branch.
                If nbPages < 1 Then
                    nbPages = 1
                End If
                For pcOK = 1 To nbPages
                    PagesCount += 1
                    ' arPagesPath grows by one slot per page even when that page later fails, so
                    ' its length always matches PagesCount.
                    ReDim Preserve arPagesPath(PagesCount - 1)
                    ' After a failure inside a multipage file, the remaining pages are skipped by
                    ' this guard rather than by Exit For. The outer loop then exits on the failed
                    ' status.
                    If m_Stat = GdPictureStatus.OK Then
                        ' Single-page sources are saved whole as PNG, and their depth is read with
                        ' GetBitDepth. Multipage sources are exported page by page as LZW TIFF,
                        ' with the depth read per page.
                        If nbPages = 1 Then
                            arPagesPath(PagesCount - 1) = GetNewTmpFile()
                            m_Stat = modMain.SaveAsPNG(ImgID, arPagesPath(PagesCount - 1), False)
                            If m_Stat <> GdPictureStatus.OK Then
                                Exit For
                            End If
                            nbTmp += 1
                            ReDim Preserve arImgPath(nbTmp - 1)
                            arImgPath(nbTmp - 1) = arPagesPath(PagesCount - 1)
                            modMain.GetBitDepth(ImgID, Bpp)
                        Else
                            ' TiffSelectPage takes the 1-based page number here, while
                            ' TiffGetBppPage below takes the 0-based index pcOK - 1.
                            m_Stat = TiffSelectPage(ImgID, pcOK)
                            If m_Stat = GdPictureStatus.OK Then
                                FileFrom = GetNewTmpFile()
                                m_Stat = SaveAsTIFF(ImgID, FileFrom, TiffCompression.TiffCompressionLZW)
                                If m_Stat = GdPictureStatus.OK Then
                                    Bpp = modMain.TiffGetBppPage(ImgID, pcOK - 1)
                                    arPagesPath(PagesCount - 1) = FileFrom
                                    nbTmp += 1
                                    ReDim Preserve arImgPath(nbTmp - 1)
                                    arImgPath(nbTmp - 1) = FileFrom
                                End If
                            End If
                        End If
                        ' MaxBPP starts at 0 and ends as the highest depth of any extracted page.
                        ' For example, a 1-bit page plus an 8-bit page gives 8.
                        If Bpp > MaxBPP Then
                            MaxBPP = Bpp
                        End If
                    End If
                Next
                modMain.DisposeImage(ImgID)
            Next
        End If
        ' Assembly pass. The first temporary page starts the output file, and every later one is
        ' appended in input order.
        If m_Stat = GdPictureStatus.OK Then
            m_Stat = modMain.LoadFromFile(ImgID, arPagesPath(0), False, False, True, Nothing, False, True)
            If m_Stat = GdPictureStatus.OK Then
                ' A page deeper than 1 bit replaces the RLE and CCITT compressions with LZW. For
                ' example, merging a 1-bit page and a 24-bit page with CCITT4 writes LZW, while an
                ' all 1-bit merge keeps the requested compression.
                If MaxBPP > 1 And (Compression = TiffCompression.TiffCompressionRLE Or Compression = TiffCompression.TiffCompressionCCITT4 Or Compression = TiffCompression.TiffCompressionCCITT3) Then
                    Compression = TiffCompression.TiffCompressionLZW
                End If
                ' MultiTiffID keeps the handle of the first page, which becomes the open multipage
                ' output, because ImgID is reused for each page appended below.
                MultiTiffID = ImgID
                m_Stat = modMain.SaveAsMultiPageTiff(ImgID, FileDest, Compression, 75)
                If m_Stat = GdPictureStatus.OK Then
                    ' Indexes 1 to PagesCount - 1 are the remaining pages. Each is disposed right
                    ' after it is appended, and the first failure stops further loads.
                    For i = 1 To PagesCount - 1
                        If m_Stat = GdPictureStatus.OK Then
                            m_Stat = modMain.LoadFromFile(ImgID, arPagesPath(i), False, False, True, Nothing, False, True)
                            If m_Stat = GdPictureStatus.OK Then
                                m_Stat = modMain.AddImageToMultiTiff(MultiTiffID, ImgID)
                                modMain.DisposeImage(ImgID)
                            End If
                        End If
                    Next
                End If
                ' The output is closed even when an append failed, and the status CloseMultiTiff
                ' returns is not kept.
                modMain.CloseMultiTiff(MultiTiffID)
                modMain.DisposeImage(MultiTiffID)
            End If
        End If
        ' Cleanup runs on every path that reaches here and deletes only the files listed in
        ' arImgPath. Any exception from a delete is swallowed, so a file that cannot be removed
        ' does not change the returned status.
        For i = 1 To nbTmp
            Try
                If IO.File.Exists(arImgPath(i - 1)) = True Then
                    Kill(arImgPath(i - 1))
                End If
            Catch ERR
            End Try
        Next
        arPagesPath = Nothing
        arImgPath = Nothing
        Return m_Stat
    End Function

    ''' <summary>
    ''' Splits on commas without trimming, so spaces around a name stay part of that path for the
    ''' existence check. The status TiffMergeFiles produces is also left in m_Stat, which is what
    ''' this method returns.
    ''' </summary>
    Public Function TiffMergeFileList(ByVal FilesList As String, ByVal FileDest As String, ByVal Compression As TiffCompression) As GdPictureStatus
        Dim arFilesPath() As String
        arFilesPath = Split(FilesList, ",")
        TiffMergeFiles(arFilesPath, FileDest, Compression)
        Return m_Stat
    End Function

#End Region


#Region "PDF creation"

    ''' <summary>
    ''' Every result includes PdfRightCanView, and each True flag ORs in one more right. For
    ''' example, CanPrint and CanCopy True with the rest False yields CanView Or CanPrint Or
    ''' CanCopy.
    ''' </summary>
    Public Function PdfCreateRights(ByVal CanPrint As Boolean, ByVal CanModify As Boolean, ByVal CanCopy As Boolean, ByVal CanAddNotes As Boolean,
                                    ByVal CanFillFields As Boolean, ByVal CanCopyAccess As Boolean, ByVal CanAssemble As Boolean, ByVal CanPrintFull As Boolean) As PdfRight
        Dim Rights As PdfRight
        Rights = PdfRight.PdfRightCanView
        If CanPrint = True Then Rights = Rights Or PdfRight.PdfRightCanPrint
        If CanModify = True Then Rights = Rights Or PdfRight.PdfRightCanModify
        If CanCopy = True Then Rights = Rights Or PdfRight.PdfRightCanCopy
        If CanAddNotes = True Then Rights = Rights Or PdfRight.PdfRightCanAddNotes
        If CanFillFields = True Then Rights = Rights Or PdfRight.PdfRightCanFillFields
        If CanCopyAccess = True Then Rights = Rights Or PdfRight.PdfRightCanCopyAccess
        If CanAssemble = True Then Rights = Rights Or PdfRight.PdfRightCanAssemble
        If CanPrintFull = True Then Rights = Rights Or PdfRight.PdfRightCanPrintFull
        Return Rights
    End Function

    ''' <summary>
    ''' File output without encryption, passing PdfRightUndefined and empty passwords together with
    ''' PdfEncryptionNone.
    ''' </summary>
    Public Function SaveAsPDF(ByVal ImageID As Integer, ByVal FilePath As String, ByVal PDFA As Boolean, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String) As GdPictureStatus
        Return SaveAsPDF(ImageID, cPDF.PdfOutputMode.PdfOutputModeFile, Nothing, FilePath, PDFA, Title, Author, Subject, Keywords, Creator, PdfEncryption.PdfEncryptionNone, PdfRight.PdfRightUndefined, "", "")
    End Function

    ''' <summary>
    ''' Same as the file overload but writes to PDFStream and passes an empty file path.
    ''' </summary>
    Public Function SaveAsPDFStream(ByVal ImageID As Integer, ByRef PDFStream As System.IO.Stream, ByVal PDFA As Boolean, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String) As GdPictureStatus
        Return SaveAsPDF(ImageID, cPDF.PdfOutputMode.PdfOutputModeStream, PDFStream, "", PDFA, Title, Author, Subject, Keywords, Creator, PdfEncryption.PdfEncryptionNone, PdfRight.PdfRightUndefined, "", "")
    End Function

    ''' <summary>
    ''' The encrypted overloads always pass PDFA as False.
    ''' </summary>
    Public Function SaveAsPDF(ByVal ImageID As Integer, ByVal FilePath As String, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String,
                              ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As GdPictureStatus
        Return SaveAsPDF(ImageID, cPDF.PdfOutputMode.PdfOutputModeFile, Nothing, FilePath, False, Title, Author, Subject, Keywords, Creator, Encryption, Rights, UserPassword, OwnerPassword)
    End Function

    Public Function SaveAsPDFStream(ByVal ImageID As Integer, ByRef PDFStream As System.IO.Stream, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String,
                          ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As GdPictureStatus
        Return SaveAsPDF(ImageID, cPDF.PdfOutputMode.PdfOutputModeStream, PDFStream, "", False, Title, Author, Subject, Keywords, Creator, Encryption, Rights, UserPassword, OwnerPassword)
    End Function

    ''' <summary>
    ''' Shared implementation of the four public overloads, where OutputMode selects between
    ''' FilePath and StreamOut. The page size in points is pixels divided by resolution times 72.
    ''' For example, a 2480 by 3508 pixel image at 300 dpi gives about 595.2 by 841.9 points, so the
    ''' page matches the image's physical size.
    ''' </summary>
    Private Function SaveAsPDF(ByVal ImageID As Integer, ByVal OutputMode As cPDF.PdfOutputMode, ByRef StreamOut As System.IO.Stream, ByVal FilePath As String, ByVal PDFA As Boolean, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String,
                               ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As GdPictureStatus
        Dim objPdfCreator As New cPDF
        Dim PageWidth As Single
        Dim PageHeight As Single
        If ImageID <> 0 Then
            PageWidth = (GetWidth(ImageID) / GetHorizontalResolution(ImageID)) * 72
            PageHeight = (GetHeight(ImageID) / GetVerticalResolution(ImageID)) * 72
            objPdfCreator.Orientation = PdfPageOrientation.PdfPageOrientationPortrait
            objPdfCreator.JpegQuality = 75
            ' The passwords reach NewPdfFile owner first and user second, the reverse of this
            ' method's parameter order.
            m_Stat = objPdfCreator.NewPdfFile(OutputMode, StreamOut, FilePath, Title, Author, Subject, Keywords, Creator, PDFA, Encryption, Rights, OwnerPassword, UserPassword)
            If m_Stat = GdPictureStatus.OK Then
                ' A positive return means the image was added. It is the only image placed in this
                ' document, so DrawImg refers to it as number 1.
                If objPdfCreator.PdfAddImage(ImageID, 2, False) > 0 Then
                    ' The page is begun before its size is set. The image is then drawn from 0,0
                    ' at exactly the page width and height.
                    objPdfCreator.BeginPage()
                    objPdfCreator.PaperHeight = PageHeight
                    objPdfCreator.PaperWidth = PageWidth
                    objPdfCreator.DrawImg(1, 0, 0, PageWidth, PageHeight)
                Else
                    m_Stat = GdPictureStatus.PdfErrorAddingImage
                End If
                ' ClosePDFFile runs whenever NewPdfFile succeeded, including when the image could
                ' not be added.
                objPdfCreator.ClosePDFFile()
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

#End Region

#Region "PDF-OCR creation"

    ''' <summary>
    ''' Stream overloads pass an empty file path, and the file overloads below pass Nothing as the
    ''' stream. The PDF/A variants use no encryption, and the encrypted variants pass PDFA as False.
    ''' All of them return the string DrawPDFOCR produced, and the status must be read from m_Stat.
    ''' </summary>
    Public Function SaveAsPDFOCRStream(ByVal ImageID As Integer, ByRef PDFStream As System.IO.Stream, ByVal Dictionary As TesseractDictionary, ByVal DictionaryPath As String, ByVal CharWhiteList As String, ByVal PDFA As Boolean, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String) As String
        Return SaveAsPDFOCR(ImageID, cPDF.PdfOutputMode.PdfOutputModeStream, PDFStream, "", Dictionary, DictionaryPath, CharWhiteList, PDFA, Title, Author, Subject, Keywords, Creator, PdfEncryption.PdfEncryptionNone, PdfRight.PdfRightUndefined, "", "")
    End Function

    Public Function SaveAsPDFOCRStream(ByVal ImageID As Integer, ByRef PDFStream As System.IO.Stream, ByVal Dictionary As TesseractDictionary, ByVal DictionaryPath As String, ByVal CharWhiteList As String, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String, ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As String
        Return SaveAsPDFOCR(ImageID, cPDF.PdfOutputMode.PdfOutputModeStream, PDFStream, "", Dictionary, DictionaryPath, CharWhiteList, False, Title, Author, Subject, Keywords, Creator, Encryption, Rights, UserPassword, OwnerPassword)
    End Function

    Public Function SaveAsPDFOCR(ByVal ImageID As Integer, ByVal FilePath As String, ByVal Dictionary As TesseractDictionary, ByVal DictionaryPath As String, ByVal CharWhiteList As String, ByVal PDFA As Boolean, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String) As String
        Return SaveAsPDFOCR(ImageID, cPDF.PdfOutputMode.PdfOutputModeFile, Nothing, FilePath, Dictionary, DictionaryPath, CharWhiteList, PDFA, Title, Author, Subject, Keywords, Creator, PdfEncryption.PdfEncryptionNone, PdfRight.PdfRightUndefined, "", "")
    End Function

    Public Function SaveAsPDFOCR(ByVal ImageID As Integer, ByVal FilePath As String, ByVal Dictionary As TesseractDictionary, ByVal DictionaryPath As String, ByVal CharWhiteList As String, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String, ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As String
        Return SaveAsPDFOCR(ImageID, cPDF.PdfOutputMode.PdfOutputModeFile, Nothing, FilePath, Dictionary, DictionaryPath, CharWhiteList, False, Title, Author, Subject, Keywords, Creator, Encryption, Rights, UserPassword, OwnerPassword)
    End Function

    ''' <summary>
    ''' Builds the page as SaveAsPDF does, then adds the OCR result with DrawPDFOCR. Returns an
    ''' empty string when ImageID is 0, when NewPdfFile fails or when the image cannot be added.
    ''' </summary>
    Private Function SaveAsPDFOCR(ByVal ImageID As Integer, ByVal OutputMode As cPDF.PdfOutputMode, ByRef StreamOut As System.IO.Stream, ByVal FilePath As String, ByVal Dictionary As TesseractDictionary, ByVal DictionaryPath As String, ByVal CharWhiteList As String, ByVal PDFA As Boolean, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String, ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As String
        Dim objPdf As New cPDF()
        Dim PageWidth As Single
        Dim PageHeight As Single
        Dim arTesseractChars() As modTesseractOCR.TESSERACTOCRPLUG_CHAR
        Dim nbChar As Integer
        Dim arTesseractCharsPtr As IntPtr
        Dim EmbededFont As String = ""
        If ImageID <> 0 Then
            ' CheckTesseractObject runs before m_TesseractOCR is used below.
            CheckTesseractObject()
            m_Stat = GdPictureStatus.OK
            PageWidth = (GetWidth(ImageID) / GetHorizontalResolution(ImageID)) * 72
            PageHeight = (GetHeight(ImageID) / GetVerticalResolution(ImageID)) * 72
            objPdf.Orientation = PdfPageOrientation.PdfPageOrientationPortrait
            objPdf.JpegQuality = 75
            m_Stat = objPdf.NewPdfFile(OutputMode, StreamOut, FilePath, Title, Author, Subject, Keywords, Creator, PDFA, Encryption, Rights, OwnerPassword, UserPassword)
            If m_Stat = GdPictureStatus.OK Then
                ' The font named here is loaded before the image is added, and the return value of
                ' LoadTTFont is not kept.
                objPdf.LoadTTFont("Courier New", False, False)
                If objPdf.PdfAddImage(ImageID, 2, False) > 0 Then

                    ' A one-element array, so DrawPDFOCR receives an array rather than Nothing
                    ' even when no characters are copied.
                    ReDim arTesseractChars(0)

                    ' The engine is disposed before the run. The whole image, from 0,0 to its full
                    ' width and height, is then recognized with the caller's dictionary, path and
                    ' whitelist.
                    m_TesseractOCR.TesseractOCRDisposeEngine()
                    m_Stat = m_TesseractOCR.TesseractOCR(ImageID, 0, 0, GetWidth(ImageID), GetHeight(ImageID), Dictionary, DictionaryPath, CharWhiteList, arTesseractCharsPtr, nbChar, m_TesseractOCRPassCount)
                    ' Characters are copied to managed memory, and the native result cleared, only
                    ' on OK with at least one character. On OCR failure the page is still drawn
                    ' and the file closed, with the failed status left in m_Stat.
                    If m_Stat = GdPictureStatus.OK AndAlso nbChar > 0 Then
                        m_TesseractOCR.DerefTesseractChars(arTesseractCharsPtr, nbChar, arTesseractChars, m_TesseractCharFilters)
                        m_TesseractOCR.TesseractOCRClear()
                    End If

                    objPdf.BeginPage()
                    objPdf.PaperHeight = PageHeight
                    objPdf.PaperWidth = PageWidth
                    ' The text mode is set after the page size and before both the image and the
                    ' OCR text are drawn.
                    objPdf.SetTextMode(3)
                    objPdf.DrawImg(1, 0, 0, PageWidth, PageHeight)

                    ' DrawPDFOCR receives the character array, nbChar and this document, and its
                    ' string result becomes the return value.
                    EmbededFont = m_TesseractOCR.DrawPDFOCR(arTesseractChars, nbChar, objPdf, 1)

                Else
                    m_Stat = GdPictureStatus.PdfErrorAddingImage
                End If
                objPdf.ClosePDFFile()
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        ' References are dropped before returning, and the PDF was already closed above.
        objPdf = Nothing
        arTesseractChars = Nothing
        Return EmbededFont
    End Function

#End Region


#Region "PDF Vectors & Layout"

    ''' <summary>
    ''' Every vector and layout member checks PdfID against 1 to m_PDFCreatorObjects and uses
    ''' element PdfID - 1, so PdfID 3 uses m_arPDFCreator(2). Returns the result of LoadTTFont, or 0
    ''' for an ID out of range.
    ''' </summary>
    Public Function PdfAddTrueTypeFont(ByVal PdfID As Integer, ByVal FontName As String, ByVal Bold As Boolean, ByVal Italic As Boolean) As Integer
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            PdfAddTrueTypeFont = m_arPDFCreator(PdfID - 1).LoadTTFont(FontName, Bold, Italic)
        Else
            PdfAddTrueTypeFont = 0
        End If
    End Function

    ''' <summary>
    ''' Delegates with ImageMask set to False.
    ''' </summary>
    Public Function PdfAddImageFromFile(ByVal PdfID As Integer, ByVal ImagePath As String) As Integer
        Return PdfAddImageFromFile(PdfID, ImagePath, False)
    End Function

    ''' <summary>
    ''' Returns the image number from PdfAddImage, which PdfDrawImage and the size getters take as
    ''' PdfImageNo. An out-of-range PdfID gives 0.
    ''' </summary>
    Public Function PdfAddImageFromFile(ByVal PdfID As Integer, ByVal ImagePath As String, ByVal ImageMask As Boolean) As Integer
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            PdfAddImageFromFile = m_arPDFCreator(PdfID - 1).PdfAddImage(ImagePath, cPDF.PdfAddImageFrom.PdfAddImageFromFile, ImageMask)
        Else
            PdfAddImageFromFile = 0
        End If
    End Function

    Public Function PdfAddImageFromGdPictureImage(ByVal PdfID As Integer, ByVal ImageID As Integer) As Integer
        Return PdfAddImageFromGdPictureImage(PdfID, ImageID, False)
    End Function

    ''' <summary>
    ''' Same as the file variant, but reads an image already loaded under ImageID.
    ''' </summary>
    Public Function PdfAddImageFromGdPictureImage(ByVal PdfID As Integer, ByVal ImageID As Integer, ByVal ImageMask As Boolean) As Integer
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            PdfAddImageFromGdPictureImage = m_arPDFCreator(PdfID - 1).PdfAddImage(ImageID, cPDF.PdfAddImageFrom.PdfAddImageFromGdPictureImage, ImageMask)
        Else
            PdfAddImageFromGdPictureImage = 0
        End If
    End Function

    ''' <summary>
    ''' Both dash lengths are converted from the native unit to points.
    ''' </summary>
    Public Sub PdfSetLineDash(ByVal PdfID As Integer, ByVal DashOn As Single, ByVal DashOff As Single)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).SetDash(PdfConvertNativeUnit2UNIT_PT(DashOn), PdfConvertNativeUnit2UNIT_PT(DashOff))
        End If
    End Sub

    ''' <summary>
    ''' Converts the width to points. The shape members below pass their BorderWidth to SetLineWidth
    ''' without this conversion.
    ''' </summary>
    Public Sub PdfSetLineWidth(ByVal PdfID As Integer, ByVal LineWidth As Single)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).SetLineWidth(PdfConvertNativeUnit2UNIT_PT(LineWidth))
        End If
    End Sub

    ''' <summary>
    ''' The join style is passed through as given, as is the cap style in PdfSetLineCap.
    ''' </summary>
    Public Sub PdfSetLineJoin(ByVal PdfID As Integer, ByVal JoinType As PdfLineJoinStyle)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).SetLineJoin(JoinType)
        End If
    End Sub

    Public Sub PdfSetLineCap(ByVal PdfID As Integer, ByVal CapType As PdfLineCapStyle)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).SetLineCap(CapType)
        End If
    End Sub

    ''' <summary>
    ''' Sets the stroke color and the raw line width, then strokes an arc whose center and radius
    ''' are converted to points. The angles and Ratio are passed as given, along with the fixed 0
    ''' and 1 arguments.
    ''' </summary>
    Public Sub PdfDrawArc(ByVal PdfID As Integer, ByVal DstX As Single, ByVal DstY As Single, ByVal Ray As Single,
                                  ByVal BorderWidth As Single, ByVal PenColor As Color, ByVal StartAngle As Single,
                                  ByVal EndAngle As Single, ByVal Ratio As Single, ByVal Pie As Boolean)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).SetColorStroke(PenColor)
            m_arPDFCreator(PdfID - 1).SetLineWidth(BorderWidth)
            m_arPDFCreator(PdfID - 1).Arc(PdfConvertNativeUnit2UNIT_PT(DstX), PdfConvertNativeUnit2UNIT_PT(DstY), PdfConvertNativeUnit2UNIT_PT(Ray), StartAngle, EndAngle, Ratio, Pie, 0, 1, cPDF.pdfPathOptions.Stroked)
        End If
    End Sub

    ''' <summary>
    ''' Draws image number PdfImageNo with its position and size converted to points. Out-of-range
    ''' IDs do nothing.
    ''' </summary>
    Public Sub PdfDrawImage(ByVal PdfID As Integer, ByVal PdfImageNo As Integer, ByVal DstX As Single, ByVal DstY As Single, ByVal Width As Single, ByVal Height As Single)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).DrawImg(PdfImageNo, PdfConvertNativeUnit2UNIT_PT(DstX), PdfConvertNativeUnit2UNIT_PT(DstY), PdfConvertNativeUnit2UNIT_PT(Width), PdfConvertNativeUnit2UNIT_PT(Height))
        End If
    End Sub

    ''' <summary>
    ''' Converts the pixel height with PdfConvertPixelToNativeUnit, using the vertical resolution
    ''' rounded to an Integer by CInt, so 299.6 dpi is used as 300. Returns 0 for an invalid PdfID.
    ''' </summary>
    Public Function PdfGetImageHeight(ByVal PdfID As Integer, ByVal PdfImageNo As Integer) As Single
        PdfGetImageHeight = 0
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            PdfGetImageHeight = PdfConvertPixelToNativeUnit(m_arPDFCreator(PdfID - 1).ImageHeight(PdfImageNo), CInt(m_arPDFCreator(PdfID - 1).ImageResY(PdfImageNo)))
        End If
    End Function

    ''' <summary>
    ''' Width counterpart of PdfGetImageHeight, using the horizontal resolution.
    ''' </summary>
    Public Function PdfGetImageWidth(ByVal PdfID As Integer, ByVal PdfImageNo As Integer) As Single
        PdfGetImageWidth = 0
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            PdfGetImageWidth = PdfConvertPixelToNativeUnit(m_arPDFCreator(PdfID - 1).ImageWidth(PdfImageNo), CInt(m_arPDFCreator(PdfID - 1).ImageResX(PdfImageNo)))
        End If
    End Function

    ''' <summary>
    ''' Fill only: sets the fill color and draws a filled rectangle. RectAngle goes through the same
    ''' point conversion as the lengths.
    ''' </summary>
    Public Sub PdfDrawFilledRectangle(ByVal PdfID As Integer, ByVal DstX As Single, ByVal DstY As Single, ByVal Width As Single, ByVal Height As Single,
                                     ByVal FillColor As Color, ByVal RectAngle As Single)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).SetColorFill(FillColor)
            m_arPDFCreator(PdfID - 1).Rectangle(PdfConvertNativeUnit2UNIT_PT(DstX), PdfConvertNativeUnit2UNIT_PT(DstY), PdfConvertNativeUnit2UNIT_PT(Width), PdfConvertNativeUnit2UNIT_PT(Height), cPDF.pdfPathOptions.Filled, PdfConvertNativeUnit2UNIT_PT(RectAngle))
        End If
    End Sub

    ''' <summary>
    ''' Fill color, then the line width as given, then the stroke color, all before one Rectangle
    ''' call with stroked_and_filled.
    ''' </summary>
    Public Sub PdfDrawFilledRectangle(ByVal PdfID As Integer, ByVal DstX As Single, ByVal DstY As Single, ByVal Width As Single, ByVal Height As Single,
                                      ByVal FillColor As Color, ByVal BorderWidth As Single, ByVal BorderColor As Color, ByVal RectAngle As Single)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).SetColorFill(FillColor)
            m_arPDFCreator(PdfID - 1).SetLineWidth(BorderWidth)
            m_arPDFCreator(PdfID - 1).SetColorStroke(BorderColor)
            m_arPDFCreator(PdfID - 1).Rectangle(PdfConvertNativeUnit2UNIT_PT(DstX), PdfConvertNativeUnit2UNIT_PT(DstY), PdfConvertNativeUnit2UNIT_PT(Width), PdfConvertNativeUnit2UNIT_PT(Height), cPDF.pdfPathOptions.stroked_and_filled, PdfConvertNativeUnit2UNIT_PT(RectAngle))
        End If
    End Sub

    ''' <summary>
    ''' Outline circle: sets the stroke color and raw line width, then strokes a circle around the
    ''' converted center and radius.
    ''' </summary>
    Public Sub PdfDrawCircle(ByVal PdfID As Integer, ByVal DstX As Single, ByVal DstY As Single, ByVal Ray As Single,
                                      ByVal BorderWidth As Single, ByVal PenColor As Color)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).SetColorStroke(PenColor)
            m_arPDFCreator(PdfID - 1).SetLineWidth(BorderWidth)
            m_arPDFCreator(PdfID - 1).DrawCircle(PdfConvertNativeUnit2UNIT_PT(DstX), PdfConvertNativeUnit2UNIT_PT(DstY), PdfConvertNativeUnit2UNIT_PT(Ray), cPDF.pdfPathOptions.Stroked)
        End If
    End Sub

    ''' <summary>
    ''' Filled circle without a border, so the line width and stroke color are not set here.
    ''' </summary>
    Public Sub PdfDrawFilledCircle(ByVal PdfID As Integer, ByVal DstX As Single, ByVal DstY As Single, ByVal Ray As Single, ByVal FillColor As Color)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).SetColorFill(FillColor)
            m_arPDFCreator(PdfID - 1).DrawCircle(PdfConvertNativeUnit2UNIT_PT(DstX), PdfConvertNativeUnit2UNIT_PT(DstY), PdfConvertNativeUnit2UNIT_PT(Ray), cPDF.pdfPathOptions.Filled)
        End If
    End Sub

    ''' <summary>
    ''' Sets fill, line width and stroke before one DrawCircle call with stroked_and_filled.
    ''' </summary>
    Public Sub PdfDrawFilledCircle(ByVal PdfID As Integer, ByVal DstX As Single, ByVal DstY As Single, ByVal Ray As Single, ByVal FillColor As Color, ByVal BorderWidth As Single, ByVal BorderColor As Color)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).SetColorFill(FillColor)
            m_arPDFCreator(PdfID - 1).SetLineWidth(BorderWidth)
            m_arPDFCreator(PdfID - 1).SetColorStroke(BorderColor)
            m_arPDFCreator(PdfID - 1).DrawCircle(PdfConvertNativeUnit2UNIT_PT(DstX), PdfConvertNativeUnit2UNIT_PT(DstY), PdfConvertNativeUnit2UNIT_PT(Ray), cPDF.pdfPathOptions.stroked_and_filled)
        End If
    End Sub

    ''' <summary>
    ''' Moves to the first point, then passes that same point with the other two to Curve3 with the
    ''' stroked option.
    ''' </summary>
    Public Sub PdfDrawCurve(ByVal PdfID As Integer, ByVal DstX1 As Single, ByVal DstY1 As Single, ByVal DstX2 As Single, ByVal DstY2 As Single,
                            ByVal DstX3 As Single, ByVal DstY3 As Single, ByVal BorderWidth As Single, ByVal PenColor As Color)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).SetColorStroke(PenColor)
            m_arPDFCreator(PdfID - 1).SetLineWidth(BorderWidth)
            m_arPDFCreator(PdfID - 1).MoveTo(PdfConvertNativeUnit2UNIT_PT(DstX1), PdfConvertNativeUnit2UNIT_PT(DstY1))
            m_arPDFCreator(PdfID - 1).Curve3(PdfConvertNativeUnit2UNIT_PT(DstX1), PdfConvertNativeUnit2UNIT_PT(DstY1),
                                             PdfConvertNativeUnit2UNIT_PT(DstX2), PdfConvertNativeUnit2UNIT_PT(DstY2),
                                             PdfConvertNativeUnit2UNIT_PT(DstX3), PdfConvertNativeUnit2UNIT_PT(DstY3), cPDF.pdfPathOptions.Stroked)
        End If
    End Sub

    ''' <summary>
    ''' Draws a stroked segment with MoveTo then LineTo, after setting the stroke color and the raw
    ''' line width.
    ''' </summary>
    Public Sub PdfDrawLine(ByVal PdfID As Integer, ByVal DstX1 As Single, ByVal DstY1 As Single, ByVal DstX2 As Single, ByVal DstY2 As Single, ByVal BorderWidth As Single, ByVal PenColor As Color)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).SetColorStroke(PenColor)
            m_arPDFCreator(PdfID - 1).SetLineWidth(BorderWidth)
            m_arPDFCreator(PdfID - 1).MoveTo(PdfConvertNativeUnit2UNIT_PT(DstX1), PdfConvertNativeUnit2UNIT_PT(DstY1))
            m_arPDFCreator(PdfID - 1).LineTo(PdfConvertNativeUnit2UNIT_PT(DstX2), PdfConvertNativeUnit2UNIT_PT(DstY2), cPDF.pdfPathOptions.Stroked)
        End If
    End Sub

    ''' <summary>
    ''' Outline rectangle: the stroke color and raw line width are set before Rectangle with the
    ''' stroked option.
    ''' </summary>
    Public Sub PdfDrawRectangle(ByVal PdfID As Integer, ByVal DstX As Single, ByVal DstY As Single, ByVal Width As Single, ByVal Height As Single,
                                     ByVal BorderWidth As Single, ByVal PenColor As Color, ByVal RectAngle As Single)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).SetColorStroke(PenColor)
            m_arPDFCreator(PdfID - 1).SetLineWidth(BorderWidth)
            m_arPDFCreator(PdfID - 1).Rectangle(PdfConvertNativeUnit2UNIT_PT(DstX), PdfConvertNativeUnit2UNIT_PT(DstY), PdfConvertNativeUnit2UNIT_PT(Width), PdfConvertNativeUnit2UNIT_PT(Height), cPDF.pdfPathOptions.Stroked, PdfConvertNativeUnit2UNIT_PT(RectAngle))
        End If
    End Sub

    ''' <summary>
    ''' Starts a path at the converted point. Add segments with PdfAddLineToPath or the curve
    ''' members, then finish with one of the path members below.
    ''' </summary>
    Public Sub PdfBeginPath(ByVal PdfID As Integer, ByVal DstX As Single, ByVal DstY As Single)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).MoveTo(PdfConvertNativeUnit2UNIT_PT(DstX), PdfConvertNativeUnit2UNIT_PT(DstY))
        End If
    End Sub

    ''' <summary>
    ''' The path members from here through PdfCloseAndStrokePath take no coordinates and forward to
    ''' the cPDF method of the same name.
    ''' </summary>
    Public Sub PdfClosePath(ByVal PdfID As Integer)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).ClosePath()
        End If
    End Sub

    Public Sub PdfEndPath(ByVal PdfID As Integer)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).EndPath()
        End If
    End Sub

    Public Sub PdfStrokePath(ByVal PdfID As Integer)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).StrokePath()
        End If
    End Sub

    Public Sub PdfCloseAndFillAndStrokePath(ByVal PdfID As Integer)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).CloseAndFillAndStrokePath()
        End If
    End Sub

    Public Sub PdfCloseAndFillAndStrokePathOdd(ByVal PdfID As Integer)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).CloseAndFillAndStrokePathOdd()
        End If
    End Sub

    Public Sub PdfFillAndStrokePath(ByVal PdfID As Integer)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).FillAndStrokePath()
        End If
    End Sub

    Public Sub PdfFillAndStrokePathOdd(ByVal PdfID As Integer)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).FillAndStrokePathOdd()
        End If
    End Sub

    Public Sub PdfFillPath(ByVal PdfID As Integer)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).FillPath()
        End If
    End Sub

    Public Sub PdfFillPathOdd(ByVal PdfID As Integer)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).FillPathOdd()
        End If
    End Sub

    Public Sub PdfCloseAndStrokePath(ByVal PdfID As Integer)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).CloseAndStrokePath()
        End If
    End Sub

    ''' <summary>
    ''' No path option is passed here, unlike PdfDrawLine, so painting is left to the path members
    ''' above.
    ''' </summary>
    Public Sub PdfAddLineToPath(ByVal PdfID As Integer, ByVal DstX As Single, ByVal DstY As Single)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).LineTo(PdfConvertNativeUnit2UNIT_PT(DstX), PdfConvertNativeUnit2UNIT_PT(DstY))
        End If
    End Sub

    ''' <summary>
    ''' Takes three points, all converted to points, and passes them to Curve3 with no path option.
    ''' </summary>
    Public Sub PdfAddCurveToPath3(ByVal PdfID As Integer, ByVal X1 As Single, ByVal Y1 As Single, ByVal X2 As Single, ByVal Y2 As Single,
                                 ByVal X3 As Single, ByVal Y3 As Single)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).Curve3(PdfConvertNativeUnit2UNIT_PT(X1), PdfConvertNativeUnit2UNIT_PT(Y1),
                                             PdfConvertNativeUnit2UNIT_PT(X2), PdfConvertNativeUnit2UNIT_PT(Y2),
                                             PdfConvertNativeUnit2UNIT_PT(X3), PdfConvertNativeUnit2UNIT_PT(Y3))
        End If
    End Sub

    ''' <summary>
    ''' Takes two points, named X2,Y2 and X3,Y3, converts them to points and passes them to Curve2
    ''' with no path option.
    ''' </summary>
    Public Sub PdfAddCurveToPath2(ByVal PdfID As Integer, ByVal X2 As Single, ByVal Y2 As Single, ByVal X3 As Single, ByVal Y3 As Single)
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects Then
            m_arPDFCreator(PdfID - 1).Curve2(PdfConvertNativeUnit2UNIT_PT(X2), PdfConvertNativeUnit2UNIT_PT(Y2),
                                             PdfConvertNativeUnit2UNIT_PT(X3), PdfConvertNativeUnit2UNIT_PT(Y3))
        End If
    End Sub

#End Region


End Class
