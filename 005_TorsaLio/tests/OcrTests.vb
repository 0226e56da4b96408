Option Strict Off
Option Explicit On

Imports GdPictureStatus = TorreZo.GdPictureStatus
Imports TorsaLio.Tesseract3

''' <summary>
''' OCR of a page the test draws. The OCR class begins with the OCR plug-in licence check (which
''' shows a message box and refuses with no key), so the tests start behind it: the declared engine
''' and the class's own code after the check.
''' The English dictionary is Debian's tesseract-ocr-eng; the path is handed over with forward
''' slashes, which the class turns into backslashes (MONO_IOMAP=all maps them back).
''' </summary>
Public Class OcrTests
    Implements IDisposable

    Private ReadOnly m_Images As New List(Of Integer)
    Private ReadOnly m_Ocr As New cTesseractOCR()
    Private ReadOnly m_Engine As IntPtr = GdPictureTesseract3Invokes.NewEngine()

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each id As Integer In m_Images
            GdPictureBitmapManager.DisposeImage(id)
        Next
        m_Ocr.Dispose()
        GdPictureTesseract3Invokes.DeleteEngine(m_Engine)
    End Sub

    Private Shared Function DictionaryPath() As String
        For Each d As String In Directory.GetDirectories("/usr/share/tesseract-ocr")
            If File.Exists(Path.Combine(d, "tessdata", "eng.traineddata")) Then Return Path.Combine(d, "tessdata")
        Next
        Return "/usr/share/tesseract-ocr/tessdata"
    End Function

    ''' <summary>A white 300 dpi page with lines of black text (by default two), the first at (40, 30).</summary>
    Private Function TextPage(Optional ByVal width As Integer = 900, Optional ByVal height As Integer = 260, Optional ByVal lines() As String = Nothing) As Integer
        If lines Is Nothing Then lines = {"QUICK BROWN FOX", "jumps over 42 dogs"}
        Using page As New Bitmap(width, height, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            page.SetResolution(300, 300)
            Using g As Graphics = Graphics.FromImage(page), f As New Font(FontFamily.GenericSansSerif, 48, FontStyle.Regular, GraphicsUnit.Pixel)
                g.Clear(Color.White)
                g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
                For i As Integer = 0 To lines.Length - 1
                    g.DrawString(lines(i), f, Brushes.Black, 40, 30 + 110 * i)
                Next
            End Using
            Dim id As Integer
            Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.LoadFromBitmap(id, page, False))
            m_Images.Add(id)
            Return id
        End Using
    End Function

    ''' <summary>
    ''' What cTesseractOCR.TesseractOCR does after its licence check, on a page of at most 400 dpi:
    ''' a 24bpp copy of the page handed as rows to the declared engine, the characters read back.
    ''' </summary>
    Private Function Recognise(ByVal id As Integer, ByRef chars() As GdPictureTesseract3Invokes.TESSERACTOCRPLUG_CHAR, ByRef count As Integer, Optional ByVal charlist As String = "") As Integer
        Dim copy, w, h, stride, err As Integer, res As Single, bits, pChars As IntPtr
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.ConvertPixelFormat(id, System.Drawing.Imaging.PixelFormat.Format24bppRgb, True, copy, True, False))
        m_Images.Add(copy)
        GdPictureBitmapManager.GetWidth(copy, w)
        GdPictureBitmapManager.GetHeight(copy, h)
        GdPictureBitmapManager.GetHorizontalResolution(copy, res)
        GdPictureBitmapManager.GetScan0(copy, bits, True)
        GdPictureBitmapManager.GetImageStride(copy, stride)
        Assert.Equal(0, GdPictureTesseract3Invokes.DoOCR(m_Engine, "eng", DictionaryPath(), WinApiInvokes.modWinapi.UTF8Encode(charlist), pChars, err, w, h, bits, 24, stride, count, 0, 0, 0, 0, CInt(res), CInt(res), 0, 0, 0, 0, 0, 0))
        If count > 0 Then m_Ocr.DerefTesseractChars(pChars, count, chars, New GdPictureTesseract3Invokes.TESSERACTOCRPLUG_CHAR_FILTERS(), w)
        Return err
    End Function

    <Fact>
    Public Sub OCR_ReadsTheTextOfADrawnPageWithItsPlace()
        Dim id As Integer = TextPage()
        Dim chars() As GdPictureTesseract3Invokes.TESSERACTOCRPLUG_CHAR = Nothing
        Dim count As Integer
        Assert.Equal(0, Recognise(id, chars, count))
        Dim text As String = m_Ocr.GetFormatedText(chars, count)
        Dim lines() As String = text.Split(New String() {vbNewLine}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(2, lines.Length)
        Assert.Equal("QUICK BROWN FOX", lines(0).Trim())
        Assert.Equal("jumps over 42 dogs", lines(1).Trim())
        ' The first character, Q, starts where the text was drawn.
        Assert.Equal(AscW("Q"c), chars(0).char_code)
        Assert.InRange(CInt(chars(0).Left), 38, 52)
        Assert.InRange(CInt(chars(0).Top), 30, 50)
        Assert.True(chars(0).confidence > 50)
        Assert.True(GdPictureTesseract3Invokes.MeanTextConf(m_Engine) > 50)
    End Sub

    ''' <summary>
    ''' A digits-only character list, UTF-8 encoded as the OCR class hands it on, is honoured on a
    ''' page whose rows are not a multiple of 4 bytes (827 px at 24 bpp): the words of letters go,
    ''' every digit stays (the first after the letters too), each in its own box.
    ''' </summary>
    <Fact>
    Public Sub OCR_WithADigitsList_OnAnOddWidthPage_GivesOnlyTheNumbers()
        Dim id As Integer = TextPage(827, 130, {"Invoice 4217 total 6053"})
        Dim chars() As GdPictureTesseract3Invokes.TESSERACTOCRPLUG_CHAR = Nothing
        Dim count As Integer
        Assert.Equal(0, Recognise(id, chars, count, "0123456789"))
        Assert.Equal("4217 6053", m_Ocr.GetFormatedText(chars, count))
        For i As Integer = 1 To count - 1
            Assert.True(chars(i).Left >= chars(i - 1).Right, "boxes overlap at " & i)
        Next
    End Sub

    <Fact>
    Public Sub OCR_OfABlankPageGivesNoText()
        Dim id As Integer
        Using page As New Bitmap(300, 200, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(page)
                g.Clear(Color.White)
            End Using
            Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.LoadFromBitmap(id, page, False))
            m_Images.Add(id)
        End Using
        Dim chars() As GdPictureTesseract3Invokes.TESSERACTOCRPLUG_CHAR = Nothing
        Dim count As Integer
        Assert.Equal(0, Recognise(id, chars, count))
        Assert.Equal(0, count)
    End Sub

    <Fact>
    Public Sub OCR_MakesASearchablePdfOfThePage()
        ' What SaveAsPDFOCR does around the OCR class: the page image, then the recognised words
        ' as invisible text over it.
        Dim id As Integer = TextPage()
        Dim pdfFile As String = Path.Combine(Path.GetTempPath(), "ocr_" & Guid.NewGuid().ToString("N") & ".pdf")
        Try
            Dim ocrPdf As GdPictureTesseract3Invokes.TesseractPdfOCR
            ocrPdf.PDF = New GdPicturePDF()
            Assert.Equal(GdPictureStatus.OK, ocrPdf.PDF.NewPDF_Internal(False, False))
            Assert.NotEqual("", ocrPdf.PDF.AddImageFromGdPictureImage(id, False, True))
            Dim chars() As GdPictureTesseract3Invokes.TESSERACTOCRPLUG_CHAR = Nothing
            Dim count As Integer
            Assert.Equal(0, Recognise(id, chars, count))
            Dim pageText As String = m_Ocr.DrawPDFOCR(chars, count, ocrPdf, 300, 300)
            Assert.Equal("QUICK BROWN FOX jumps over 42 dogs", String.Join(" ", pageText.Split(New Char() {" "c, ChrW(13), ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)))
            Assert.Equal(GdPictureStatus.OK, ocrPdf.PDF.SaveToFile_Internal(pdfFile, PdfEncryption.PdfEncryptionNone, "", "", True, True, True, True, True, True, True, True, False, False))
            ocrPdf.PDF.CloseDocument()
            Using pdf As New GdPicturePDF()
                Assert.Equal(GdPictureStatus.OK, pdf.LoadFromFile_internal(pdfFile, False))
                Assert.Equal(1, pdf.GetPageCount())
                ' 900 x 260 pixels at 300 dpi is 216 x 62.4 points.
                Assert.Equal(216.0, pdf.GetPageWidth(), 0)
                Dim found As String = pdf.GetPageText()
                Assert.Contains("QUICK", found)
                Assert.Contains("dogs", found)
            End Using
        Finally
            If File.Exists(pdfFile) Then File.Delete(pdfFile)
        End Try
    End Sub

    <Fact>
    Public Sub OCR_OfAMultipageTiffReportsProgressPerPage()
        ' The searchable PDF of a two-page TIFF, as the public call does after its plug-in licence
        ' check. The OCR class's own check (no key) and the core check of the page selection show
        ' their messages, answered like a user; progress is reported for every page, read or not.
        LicenceMessage.AnswerWhenShown()
        Dim mp As Integer
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.TiffCreateFromImage(TextPage(), mp))
        m_Images.Add(mp)
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.TiffInsertPageFromImage(mp, 2, TextPage()))
        Dim img As New GdPictureImaging()
        Dim progress As New List(Of Integer)
        AddHandler img.OCRTesseractProgress, Sub(p As Integer) progress.Add(p)
        Dim pdfFile As String = Path.Combine(Path.GetTempPath(), "ocrtiff_" & Guid.NewGuid().ToString("N") & ".pdf")
        Try
            Dim create As Reflection.MethodInfo = GetType(GdPictureImaging).GetMethods(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Single(Function(m) m.Name = "PdfOCRCreateFromMultipageTIFF")
            create.Invoke(img, New Object() {mp, "eng", DictionaryPath(), "", pdfFile, False, "", "", "", "", "", PdfEncryption.PdfEncryptionNone, PdfRight.PdfRightUndefined, "", ""})
            Assert.Equal(New Integer() {50, 100}, progress.ToArray())
        Finally
            If File.Exists(pdfFile) Then File.Delete(pdfFile)
        End Try
    End Sub

    <Fact>
    Public Sub OCR_PageTextOfASearchablePdfHasOneSpaceBetweenWords()
        Dim id As Integer = TextPage(900, 130, {"QUICK BROWN FOX"})
        Dim ocrPdf As GdPictureTesseract3Invokes.TesseractPdfOCR
        ocrPdf.PDF = New GdPicturePDF()
        Try
            Assert.Equal(GdPictureStatus.OK, ocrPdf.PDF.NewPDF_Internal(False, False))
            Dim chars() As GdPictureTesseract3Invokes.TESSERACTOCRPLUG_CHAR = Nothing
            Dim count As Integer
            Assert.Equal(0, Recognise(id, chars, count))
            Assert.Equal("QUICK BROWN FOX", m_Ocr.DrawPDFOCR(chars, count, ocrPdf, 300, 300))
        Finally
            ocrPdf.PDF.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' An OCR PDF handle that was stopped refuses a second stop and a new page instead of throwing.
    ''' </summary>
    <Fact>
    Public Sub OCR_StoppedPdfRefusesASecondStopAndAPage()
        LicenceMessage.AnswerWhenShown()
        Dim img As New GdPictureImaging()
        Dim nPdf As Integer = img.PdfOCRStart(New MemoryStream(), False, "", "", "", "", "")
        Assert.NotEqual(0, nPdf)
        ' The first stop releases the document; its save status is not tested here.
        img.PdfOCRStop(nPdf)
        Assert.Equal(GdPictureStatus.InvalidPDFHandle, img.PdfOCRStop(nPdf))
        Assert.Equal("", img.PdfAddGdPictureImageToPdfOCR(nPdf, TextPage(), "eng", DictionaryPath(), ""))
        Assert.Equal(GdPictureStatus.InvalidParameter, img.GetStat())
        Assert.Equal("", img.PdfAddGdPictureImageToPdfOCR(nPdf, TextPage(), "eng", DictionaryPath(), "", 10000))
        Assert.Equal(GdPictureStatus.PdfErrorAddingImage, img.GetStat())
    End Sub

End Class
