Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.IO
Imports TorreZo
Imports Xunit

''' <summary>
''' PDF export of the imaging class through cPDF, as SaveAsPDF and the Pdf* calls drive it
''' (behind their licence check; cPDF's own PDF creation check shows its message, which is answered).
''' The written files are read back with PDFsharp.
''' </summary>
Public Class PdfExportTests
    Inherits StoreTest

    ''' <summary>An image of the imaging class's store: 200 x 100 pixels, red.</summary>
    Private Function RedImage() As Integer
        ' Each call writes a new 200 x 100 red PNG over red.png and loads it into the store; the
        ' returned id is what PdfAddImage takes with PdfAddImageFromGdPictureImage.
        Dim png As String = Path.Combine(m_Dir, "red.png")
        Using bmp As New Bitmap(200, 100, Imaging.PixelFormat.Format24bppRgb)
            bmp.SetResolution(100, 100)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.Red)
            End Using
            bmp.Save(png, Imaging.ImageFormat.Png)
        End Using
        Dim id As Integer
        Assert.Equal(GdPictureStatus.OK, modMain.CreateBitmapFromFile(png, id))
        Return id
    End Function

    ''' <summary>
    ''' Import mode opens the document only for reading; a password selects the overload that
    ''' decrypts, and a wrong one makes Open throw, which EncryptedExportNeedsTheUserPassword relies
    ''' on.
    ''' </summary>
    Private Shared Function ReadBack(ByVal file As String, Optional ByVal password As String = Nothing) As PdfSharp.Pdf.PdfDocument
        If password Is Nothing Then Return PdfSharp.Pdf.IO.PdfReader.Open(file, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
        Return PdfSharp.Pdf.IO.PdfReader.Open(file, password, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
    End Function

    <Fact>
    Public Sub ImageIsExportedAsAPageOfItsSize()
        Dim file As String = Path.Combine(m_Dir, "image.pdf")
        Dim pdf As New cPDF()
        ' The count of answered licence messages is taken before NewPdfFile, so the next assert
        ' proves cPDF's creation check showed its message during this call.
        Dim nAnswered As Integer = LicenceMessage.Answered
        Assert.Equal(GdPictureStatus.OK, pdf.NewPdfFile(cPDF.PdfOutputMode.PdfOutputModeFile, Nothing, file, "Title", "Author", "Subject", "Keys", "Creator", False, PdfEncryption.PdfEncryptionNone, PdfRight.PdfRightUndefined, "", ""))
        Assert.True(LicenceMessage.Answered > nAnswered)
        ' PdfAddImage gives the image's number in this PDF, 1 for the first image; 0 means nothing
        ' was added, as UnwritablePathIsRefused shows.
        Dim n As Integer = pdf.PdfAddImage(RedImage(), cPDF.PdfAddImageFrom.PdfAddImageFromGdPictureImage, False)
        Assert.Equal(1, n)
        Assert.Equal(200, pdf.ImageWidth(n))
        Assert.Equal(100, pdf.ImageHeight(n))
        ' The resolution is read back rather than assumed, so the width check uses the same value
        ' the page was sized with.
        Dim res As Integer = pdf.ImageResX(n)
        pdf.BeginPage()
        ' The page takes the image's size: pixels * 72 \ dpi points.
        pdf.PaperWidth = (pdf.ImageWidth(n) * 72) \ pdf.ImageResX(n)
        pdf.PaperHeight = (pdf.ImageHeight(n) * 72) \ pdf.ImageResY(n)
        ' The image is drawn from the page corner over the whole page, so its pixels and dpi alone
        ' decide the page size.
        pdf.DrawImg(n, 0, 0, pdf.PaperWidth, pdf.PaperHeight)
        Assert.Equal(GdPictureStatus.OK, pdf.ClosePDFFile())
        Dim doc = ReadBack(file)
        Assert.Equal(1, doc.PageCount)
        ' The expected width repeats the integer division; at 100 dpi, 200 * 72 \ 100 = 144
        ' points.
        Assert.Equal(CDbl((200 * 72) \ res), doc.Pages(0).Width.Point, 1)
        Assert.Equal(CDbl((100 * 72) \ pdf.ImageResY(n)), doc.Pages(0).Height.Point, 1)
        Assert.Equal("Title", doc.Info.Title)
        ' A single entry under /XObject shows the image was embedded once on the page.
        Dim xobj = doc.Pages(0).Resources.Elements.GetDictionary("/XObject")
        Assert.NotNull(xobj)
        Assert.Equal(1, xobj.Elements.Count)
    End Sub

    <Fact>
    Public Sub NewImageIsSavedAsAPage()
        Dim file As String = Path.Combine(m_Dir, "new.pdf")
        Dim oImaging As New GdPictureImaging()
        Dim id As Integer = oImaging.CreateNewGdPictureImage(300, 150, CShort(24), Color.Blue)
        Assert.Equal(GdPictureStatus.OK, oImaging.SaveAsPDF(id, file, False, "", "", "", "", ""))
        ' The image is released only after SaveAsPDF has read it by its id.
        modMain.DisposeImage(id)
        ' A new image has 96 dpi: 300 pixels are 225 points.
        Assert.Equal(225.0, ReadBack(file).Pages(0).Width.Point, 1)
    End Sub

    <Fact>
    Public Sub TextAndShapesAreWrittenToAStream()
        Dim ms As New MemoryStream()
        Dim pdf As New cPDF()
        ' In stream mode the PDF is written into ms, so no file name is given.
        Assert.Equal(GdPictureStatus.OK, pdf.NewPdfFile(cPDF.PdfOutputMode.PdfOutputModeStream, ms, "", "", "", "", "", "", False, PdfEncryption.PdfEncryptionNone, PdfRight.PdfRightUndefined, "", ""))
        ' LoadTTFont gives the font's number in this PDF, 1 for the first font loaded.
        Dim font As Integer = pdf.LoadTTFont("Courier New", False, False)
        Assert.Equal(1, font)
        Assert.Equal(1, pdf.BeginPage())
        pdf.SetColorFill(Color.Blue)
        ' A filled rectangle is written as a closed, filled path, which the " h f" check below
        ' finds in the page content.
        pdf.Rectangle(10, 10, 100, 50, cPDF.pdfPathOptions.Filled)
        pdf.DrawText(20, 700, "Hello export", font, 14)
        Assert.True(pdf.TextWidth("Hello export", font, 14) > 50)
        Assert.Equal(GdPictureStatus.OK, pdf.ClosePDFFile())
        ' Writing leaves the stream positioned at its end, so it is rewound before PDFsharp reads
        ' it.
        ms.Position = 0
        Dim doc = PdfSharp.Pdf.IO.PdfReader.Open(ms, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
        Assert.Equal(1, doc.PageCount)
        ' No paper size was set, so the page keeps its default width, 595 points, compared to
        ' whole points.
        Assert.Equal(595.0, doc.Pages(0).Width.Point, 0)
        Dim fonts = doc.Pages(0).Resources.Elements.GetDictionary("/Font")
        Assert.NotNull(fonts)
        ' ContentReader parses the page's content stream into operators; Tj is the text operator
        ' that DrawText's string produces.
        Dim ops As String = PdfSharp.Pdf.Content.ContentReader.ReadContent(doc.Pages(0)).ToString()
        Assert.Contains("Tj", ops)
        Assert.Contains(" h f", ops)
    End Sub

    <Fact>
    Public Sub EncryptedExportNeedsTheUserPassword()
        Dim file As String = Path.Combine(m_Dir, "secret.pdf")
        Dim pdf As New cPDF()
        ' The owner and user passwords differ, and opening the file for reading needs the user
        ' one.
        Assert.Equal(GdPictureStatus.OK, pdf.NewPdfFile(cPDF.PdfOutputMode.PdfOutputModeFile, Nothing, file, "", "", "", "", "", False, PdfEncryption.PdfEncryption128BitAES, PdfRight.PdfRightCanPrint, "owner", "user"))
        pdf.PdfAddImage(RedImage(), cPDF.PdfAddImageFrom.PdfAddImageFromGdPictureImage, False)
        pdf.BeginPage()
        pdf.DrawImg(1, 0, 0, 100, 50)
        Assert.Equal(GdPictureStatus.OK, pdf.ClosePDFFile())
        ' PdfReader.Open throws on the wrong password, so any exception passes.
        Assert.ThrowsAny(Of Exception)(Function() ReadBack(file, "wrong"))
        Assert.Equal(1, ReadBack(file, "user").PageCount)
    End Sub

    <Fact>
    Public Sub UnwritablePathIsRefused()
        Dim pdf As New cPDF()
        ' Missing folders are not created, so the call reports CanNotCreateFile; the same cPDF
        ' then starts stream output, so a failed NewPdfFile leaves it able to begin again.
        Assert.Equal(GdPictureStatus.CanNotCreateFile, pdf.NewPdfFile(cPDF.PdfOutputMode.PdfOutputModeFile, Nothing, Path.Combine(m_Dir, "no", "such", "dir.pdf"), "", "", "", "", "", False, PdfEncryption.PdfEncryptionNone, PdfRight.PdfRightUndefined, "", ""))
        Dim ms As New MemoryStream()
        Assert.Equal(GdPictureStatus.OK, pdf.NewPdfFile(cPDF.PdfOutputMode.PdfOutputModeStream, ms, "", "", "", "", "", "", False, PdfEncryption.PdfEncryptionNone, PdfRight.PdfRightUndefined, "", ""))
        ' A missing file gives 0 instead of an image number.
        Assert.Equal(0, pdf.PdfAddImage(Path.Combine(m_Dir, "missing.png"), cPDF.PdfAddImageFrom.PdfAddImageFromFile, False))
    End Sub

    ''' <summary>
    ''' The width of an image in a PDF of the imaging class follows its horizontal resolution, and
    ''' the rights asked for include modifying.
    ''' </summary>
    <Fact>
    Public Sub PdfImageWidthFollowsTheHorizontalResolution()
        Dim oImaging As New GdPictureImaging()
        Dim id As Integer = oImaging.CreateNewGdPictureImage(200, 100, CShort(24), Color.Red)
        ' 100 dpi across and 50 dpi down, so each side of the page works out to a different
        ' pixel-to-point ratio.
        Assert.Equal(GdPictureStatus.OK, modMain.SetResolution(id, 100, 50, False))
        Dim nPdf As Integer = oImaging.PdfNewPdf(New MemoryStream())
        Dim n As Integer = oImaging.PdfAddImageFromGdPictureImage(nPdf, id)
        ' 200 pixels at 100 dpi are 144 points; 100 pixels at 50 dpi are 144 points too.
        Assert.Equal(144.0F, oImaging.PdfGetImageWidth(nPdf, n), 1)
        Assert.Equal(144.0F, oImaging.PdfGetImageHeight(nPdf, n), 1)
        ' With only the second of the eight flags True, the rights come back as view plus modify.
        Assert.Equal(PdfRight.PdfRightCanView Or PdfRight.PdfRightCanModify, oImaging.PdfCreateRights(False, True, False, False, False, False, False, False))
        oImaging.PdfEndPdf(nPdf)
        modMain.DisposeImage(id)
    End Sub

    ''' <summary>
    ''' Stopping a PDF reports its own close after an earlier failed call, and a second stop of the
    ''' same PdfID, or an image added to it, is refused.
    ''' </summary>
    <Fact>
    Public Sub StoppedPdfReportsItsCloseAndRefusesASecondStop()
        Dim oImaging As New GdPictureImaging()
        Dim nPdf As Integer = oImaging.PdfNewPdf(New MemoryStream())
        ' Image id 0 is refused with InvalidParameter, yet the PDF stays open: the stop right
        ' after still returns OK.
        Assert.Equal(GdPictureStatus.InvalidParameter, oImaging.TwainAddTorreZoImageToPdf(nPdf, 0))
        Assert.Equal(GdPictureStatus.OK, oImaging.TwainPdfStop(nPdf))
        ' Once stopped, the PdfID names no PDF, so a second stop gets TwainPdfMustBeCreatedFirst
        ' and even a real image is refused.
        Assert.Equal(GdPictureStatus.TwainPdfMustBeCreatedFirst, oImaging.TwainPdfStop(nPdf))
        Assert.Equal(GdPictureStatus.InvalidParameter, oImaging.TwainAddTorreZoImageToPdf(nPdf, RedImage()))
    End Sub

End Class
