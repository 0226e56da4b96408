Option Strict Off
Option Explicit On

Imports System.Diagnostics
Imports System.Drawing
Imports System.IO
Imports System.Linq
Imports TorsaLio
Imports Xunit
Imports GdPictureStatus = TorreZo.GdPictureStatus
Imports Eng = TorsaLio.Internal.PDF

''' <summary>
''' The PDF jobs of GdPicturePDF and its engine, on PDFs the tests make. Licence-checked public
''' calls are reached behind the checks (the Friend *_Internal members, or the engine through
''' GetNativePDF), since with no key the checks show a message box.
''' </summary>
Public Class PdfTests
    Inherits ImageStoreTest

    ''' <summary>
    ''' Joins the name to m_Dir, the scratch directory inherited from ImageStoreTest, with no
    ''' uniqueness added. Two calls with the same name in one test give the same path, so a later
    ''' write replaces the earlier file. MakeTextPdf, MakeFormPdf and TestCertificate rely on this
    ''' when they are called more than once.
    ''' </summary>
    Private Function TempFile(ByVal name As String) As String
        Return Path.Combine(m_Dir, name)
    End Function

    ''' <summary>
    ''' Starts an empty document through the Friend member, which skips the licence check. The first
    ''' argument is False, so the document is not PDF/A; PdfADocumentIsDrawnOnAndSaved passes True
    ''' and gets a part 1, conformance A packet. The caller owns the returned object and disposes it
    ''' with Using.
    ''' </summary>
    Private Shared Function NewDoc() As GdPicturePDF
        Dim pdf As New GdPicturePDF()
        Assert.Equal(GdPictureStatus.OK, pdf.NewPDF_Internal(False, False))
        Return pdf
    End Function

    ''' <summary>A document of Count pages of 300 x 400 points, "Page n" written on each.</summary>
    Private Function MakeTextPdf(ByVal count As Integer) As String
        ' The name depends only on the page count, so MakeTextPdf(1) called twice in one test
        ' rewrites the same file.
        Dim file As String = TempFile("text" & count & ".pdf")
        Using pdf = NewDoc()
            ' One standard font resource is added before the loop and reused on every page;
            ' DrawText takes the resource name it returns.
            Dim font As String = pdf.AddStandardFont(Eng.PdfStandardFont.PdfStandardFontHelvetica)
            For i As Integer = 1 To count
                pdf.NewPage(300, 400)
                pdf.SetTextSize(18)
                ' The text's baseline is at y = 300, counted up from the bottom. On the 400-point
                ' page that is about 100 points from the top, which TextIsExtractedAndSearched
                ' checks. Each page reads "Page n hello", so later tests search for either "Page
                ' n" or "hello".
                Assert.Equal(GdPictureStatus.OK, pdf.DrawText(font, 30, 300, "Page " & i & " hello"))
            Next
            Assert.Equal(GdPictureStatus.OK, pdf.SaveToFile_Internal(file, False, False))
        End Using
        Return file
    End Function

    ''' <summary>
    ''' Opens a file through the Friend loader, past the licence check, and fails the test at once
    ''' on any status other than OK. The caller disposes the document.
    ''' </summary>
    Private Shared Function Load(ByVal file As String) As GdPicturePDF
        Dim pdf As New GdPicturePDF()
        Assert.Equal(GdPictureStatus.OK, pdf.LoadFromFile_internal(file, False))
        Return pdf
    End Function

    <Fact>
    Public Sub NewPdfWithTextAndImageIsSavedAndReadBack()
        ' The test writes a page with text, a drawn image and two info fields, then reads every
        ' one of them back from a fresh load of the saved file.
        Dim file As String = TempFile("new.pdf")
        Using pdf = NewDoc()
            Assert.Equal(GdPictureStatus.OK, pdf.NewPage(300, 400))
            Dim font As String = pdf.AddStandardFont(Eng.PdfStandardFont.PdfStandardFontTimesRoman)
            pdf.SetTextSize(20)
            Assert.Equal(GdPictureStatus.OK, pdf.DrawText(font, 20, 350, "Quarterly report"))
            ' With no pixel format given, the bitmap is 32 bpp ARGB.
            Using bmp As New Bitmap(40, 20)
                Using g = Graphics.FromImage(bmp)
                    g.Clear(Color.Blue)
                End Using
                ' The third argument False only registers the image as a resource; it gets no page
                ' of its own and is placed by DrawImage. The tests that pass True get a new page
                ' sized from the image.
                Dim img As String = pdf.AddImageFromBitmap(bmp, False, False)
                Assert.NotEqual("", img)
                ' The 40 x 20 pixel image is stretched into an 80 x 40 point box whose corner is
                ' at (100, 100). It is the one image that GetPageImageCount reports after the
                ' reload.
                Assert.Equal(GdPictureStatus.OK, pdf.DrawImage(img, 100, 100, 80, 40))
            End Using
            pdf.SetTitle("Report")
            pdf.SetAuthor("Tester")
            Assert.Equal(GdPictureStatus.OK, pdf.SaveToFile_Internal(file, False, False))
        End Using
        Using pdf = Load(file)
            Assert.Equal(1, pdf.GetPageCount())
            Assert.Equal(300.0F, pdf.GetPageWidth())
            Assert.Equal(400.0F, pdf.GetPageHeight())
            Assert.Contains("Quarterly report", pdf.GetPageText())
            Assert.Equal(1, pdf.GetPageImageCount())
            Assert.Equal("Report", pdf.GetTitle())
            Assert.Equal("Tester", pdf.GetAuthor())
            Assert.False(pdf.IsEncrypted())
            Assert.Equal(0, pdf.GetPageRotation())
        End Using
    End Sub

    <Fact>
    Public Sub ImageAddedAsPageGetsThePageSizeOfTheImage()
        ' No NewPage is called here. The page counted below comes from AddImageFromBitmap with
        ' True as its third argument.
        Using pdf = NewDoc()
            ' 144 x 72 pixels at 72 dpi: a page of 2 x 1 inches.
            Using bmp As New Bitmap(144, 72)
                bmp.SetResolution(72, 72)
                Using g = Graphics.FromImage(bmp)
                    g.Clear(Color.Red)
                End Using
                Assert.NotEqual("", pdf.AddImageFromBitmap(bmp, False, True))
            End Using
            Assert.Equal(1, pdf.GetPageCount())
            Assert.Equal(144.0F, pdf.GetPageWidth(), 1)
            Assert.Equal(72.0F, pdf.GetPageHeight(), 1)
            ' At 72 dpi one point is one pixel, so the 144-point page renders 144 pixels wide, and
            ' (70, 36) lies near its centre.
            Dim id As Integer = pdf.RenderPageToGdPictureImage_Internal(72, False, Imaging.PixelFormat.Format32bppArgb, False)
            Assert.NotEqual(0, id)
            Dim rendered As Bitmap = Globals.GdPictureBitmapManager.GetGdiplusBitmap(id)
            Assert.Equal(144, rendered.Width)
            Dim px = rendered.GetPixel(70, 36)
            ' The colour is checked within bounds instead of exactly, so small shifts from image
            ' compression or rendering still pass.
            Assert.True(px.R > 200 AndAlso px.G < 60 AndAlso px.B < 60)
            Globals.GdPictureBitmapManager.DisposeImage(id)
        End Using
    End Sub

    ''' <summary>
    ''' The imaging class's PDF export (SaveAsPDF) behind its licence check: an image of the image
    ''' store becomes a page of its own size, written to a stream with the asked encryption.
    ''' </summary>
    <Fact>
    Public Sub ImageOfTheStoreIsExportedAsAPdfPage()
        ' The store image is filled by drawing a GDI+ bitmap into the Bitmap that GetGdiplusBitmap
        ' returns for the id. After that step the source bitmap is no longer needed.
        Dim id As Integer
        Using source As New Bitmap(200, 100)
            Using g = Graphics.FromImage(source)
                g.Clear(Color.Green)
            End Using
            Assert.Equal(GdPictureStatus.OK, Globals.GdPictureBitmapManager.CreateBitmapFromScan0(200, 100, 0, Imaging.PixelFormat.Format32bppArgb, IntPtr.Zero, id))
            Using g = Graphics.FromImage(Globals.GdPictureBitmapManager.GetGdiplusBitmap(id))
                g.DrawImageUnscaled(source, 0, 0)
            End Using
        End Using
        ' The resolution alone sets the page size. 200 pixels at 100 dpi is 2 inches, or 144
        ' points, and 100 pixels is 72 points.
        Globals.GdPictureBitmapManager.SetResolution(id, 100, 100)
        Dim ms As New MemoryStream()
        Using pdf = NewDoc()
            ' The JPEG quality is set before the image is added, since the image is encoded when
            ' it is added.
            pdf.SetJpegQuality(90)
            Assert.NotEqual("", pdf.AddImageFromGdPictureImage(id, False, True))
            ' The stream is encrypted with 128-bit RC4, user password "u" and owner password "o".
            ' All eight permission flags are True.
            Assert.Equal(GdPictureStatus.OK, pdf.SaveToStream_Internal(ms, TorsaLio.PdfEncryption.PdfEncryption128BitRC4, "u", "o", True, True, True, True, True, True, True, True, False))
        End Using
        ' The store image is released only after the PDF is saved, because the PDF was built from
        ' it.
        Globals.GdPictureBitmapManager.DisposeImage(id)
        ' Writing leaves the MemoryStream positioned at its end. Without this rewind the load
        ' would start reading at the end of the data.
        ms.Position = 0
        Using pdf As New GdPicturePDF()
            Assert.Equal(GdPictureStatus.OK, pdf.LoadFromStream_Internal(ms))
            ' An encrypted document stays locked until the user password is given. Before this
            ' call the page queries below would see no pages.
            Assert.True(pdf.SetPassword("u"))
            Assert.Equal(TorsaLio.PdfEncryption.PdfEncryption128BitRC4, pdf.GetEncryptionScheme())
            ' 200 x 100 pixels at 100 dpi: 144 x 72 points.
            Assert.Equal(144.0F, pdf.GetPageWidth(), 1)
            Assert.Equal(72.0F, pdf.GetPageHeight(), 1)
            Assert.Equal(1, pdf.GetPageImageCount())
        End Using
    End Sub

    ''' <summary>A page that is one full-page image: its place and its own pixels are read back.</summary>
    <Fact>
    Public Sub FullPageImageIsFoundWithItsPlaceAndPixels()
        Using pdf = NewDoc()
            Using bmp As New Bitmap(100, 50, Imaging.PixelFormat.Format24bppRgb)
                ' 100 x 50 pixels at 50 dpi is 2 x 1 inches, so the page is 144 x 72 points.
                bmp.SetResolution(50, 50)
                Using g = Graphics.FromImage(bmp)
                    g.Clear(Color.Yellow)
                End Using
                Assert.NotEqual("", pdf.AddImageFromBitmap(bmp, False, True))
            End Using
            Assert.Equal(1, pdf.GetPageImageCount())
            ' The page holds only the image, so the engine finds no text on it.
            Assert.False(pdf.GetNativePDF().HasText())
            Dim x0, y0, x1, y1, x2, y2 As Single
            ' The coordinates returned are three corners of the image in page points: the origin
            ' (0, 0), the end of its width at (144, 0) and the end of its height at (0, 72).
            Assert.True(pdf.GetNativePDF().GetImageCoordinates(0, x0, y0, x1, y1, x2, y2))
            Assert.Equal(New Single() {0, 0, 144, 0, 0, 72}, New Single() {x0, y0, x1, y1, x2, y2})
            Dim pf As Imaging.PixelFormat, bits As Byte() = Nothing, w, h, stride, colors As Integer, pal As Byte() = Nothing
            ' GetImage returns the stored pixels at the image's own size, 100 x 50. The page size
            ' of 144 x 72 points plays no part.
            Assert.Equal(GdPictureStatus.OK, pdf.GetNativePDF().GetImage(0, pf, bits, w, h, stride, colors, pal))
            Assert.Equal(100, w)
            Assert.Equal(50, h)
            ' Yellow in BGRx order.
            Assert.Equal(New Byte() {0, 255, 255}, New Byte() {bits(0), bits(1), bits(2)})
        End Using
    End Sub

    ''' <summary>A Letter page (612 x 792 points) with a blue rectangle from (100, 100) to (300, 400),
    ''' written by hand as another tool would; pageKeys go into the page dictionary, info is the
    ''' document information dictionary.</summary>
    Private Function WriteLetterPdf(ByVal name As String, ByVal pageKeys As String, ByVal info As String) As String
        ' These content operators set the fill colour to blue (0 0 1 rg) and fill (f) the
        ' rectangle (re) with corner (100, 100), 200 wide and 300 high, in bottom-up points. The
        ' rectangle therefore spans x 100 to 300 and y 100 to 400.
        Dim c As String = "0 0 1 rg 100 100 200 300 re f"
        ' The five objects are numbered 1 to 5 in array order: catalog, page tree, page, content
        ' stream and the info dictionary. The page's /Resources is empty because the content uses
        ' only path operators.
        Dim objects As String() = {"<< /Type /Catalog /Pages 2 0 R >>", "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 612 792] " & pageKeys & " /Contents 4 0 R /Resources << >> >>",
            "<< /Length " & c.Length & " >>" & vbLf & "stream" & vbLf & c & vbLf & "endstream", info}
        Dim sb As New System.Text.StringBuilder("%PDF-1.4" & vbLf)
        Dim xref As New System.Text.StringBuilder()
        ' Each cross-reference entry records the byte offset of its object before the object is
        ' appended. Character counts equal byte counts only because all the text is ASCII and
        ' WriteAllText writes UTF-8, so pageKeys and info must stay ASCII.
        For i As Integer = 0 To objects.Length - 1
            ' D10 pads the offset to ten digits. Each entry is then the fixed 20 bytes the format
            ' needs: 10 digits, a space, 5 digits, a space, "n", a space and LF.
            xref.Append(sb.Length.ToString("D10") & " 00000 n " & vbLf)
            sb.Append(i + 1 & " 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
        Next
        Dim at As Integer = sb.Length
        ' The "0 6" subsection covers object 0, which is the free list head, plus the five
        ' objects. It has to agree with /Size 6 in the trailer.
        sb.Append("xref" & vbLf & "0 6" & vbLf & "0000000000 65535 f " & vbLf & xref.ToString())
        ' startxref holds the offset of the "xref" keyword, which was taken before the table was
        ' appended.
        sb.Append("trailer" & vbLf & "<< /Size 6 /Root 1 0 R /Info 5 0 R >>" & vbLf & "startxref" & vbLf & at & vbLf & "%%EOF" & vbLf)
        Dim file As String = TempFile(name)
        IO.File.WriteAllText(file, sb.ToString())
        Return file
    End Function

    <Fact>
    Public Sub RotatedPageIsRenderedWholeInItsTurnedSize()
        ' The empty info dictionary keeps object 5 present, because the trailer's /Info always
        ' points to it.
        Using pdf = Load(WriteLetterPdf("rotated.pdf", "/Rotate 90", "<< >>"))
            Assert.Equal(90, pdf.GetPageRotation())
            ' /Rotate 90 turns the page clockwise. The rendered bitmap is therefore 792 wide and
            ' 612 high, and a page point (x, y) in bottom-up coordinates lands at pixel (y, x).
            ' The rectangle, x 100 to 300 and y 100 to 400 on the page, covers pixels x 100 to 400
            ' and y 100 to 300.
            Dim id As Integer = pdf.RenderPageToGdPictureImage_Internal(72, False, Imaging.PixelFormat.Format32bppArgb, False)
            Dim bmp As Bitmap = Globals.GdPictureBitmapManager.GetGdiplusBitmap(id)
            ' Turned a quarter clockwise, the page is 792 x 612 and the rectangle lies at x 100-400, y 100-300.
            Assert.Equal(New System.Drawing.Size(792, 612), bmp.Size)
            ' The two pixels are compared for exact ARGB equality. They sit well away from the
            ' rectangle's edges, where antialiasing could blend colours.
            Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(380, 280).ToArgb())
            Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(500, 200).ToArgb())
            Globals.GdPictureBitmapManager.DisposeImage(id)
        End Using
    End Sub

    <Fact>
    Public Sub ModificationDateIsTheFilesOwn()
        ' The date strings in the info dictionary come back exactly as written, with no parsing or
        ' reformatting.
        Using pdf = Load(WriteLetterPdf("dated.pdf", "", "<< /CreationDate (D:20190101000000Z) /ModDate (D:20200102030405Z) >>"))
            Assert.Equal("D:20190101000000Z", pdf.GetCreationDate())
            Assert.Equal("D:20200102030405Z", pdf.GetModificationDate())
        End Using
    End Sub

    <Fact>
    Public Sub PieIsDrawn()
        Using pdf = NewDoc()
            pdf.NewPage(300, 400)
            ' The pie is filled with the colour set here.
            pdf.SetFillColor(255, 0, 0)
            ' The quarter from 0 to 90 degrees (counter-clockwise, y up) of the circle around (150, 200).
            Assert.Equal(GdPictureStatus.OK, pdf.DrawPie(150, 200, 100, 0, 90, True, False))
            ' At 72 dpi on a 400-point page, a page point (x, y) becomes pixel (x, 400 - y). The
            ' quarter covers page x 150 to 250 and y 200 to 300, which is pixels x 150 to 250 and
            ' y 100 to 200. Pixel (200, 150) is page (200, 250), about 71 points from the centre
            ' and inside the quarter. Pixel (100, 150) lies left of the centre, and pixel (200,
            ' 250) lies below it.
            Dim id As Integer = pdf.RenderPageToGdPictureImage_Internal(72, False, Imaging.PixelFormat.Format32bppArgb, False)
            Dim bmp As Bitmap = Globals.GdPictureBitmapManager.GetGdiplusBitmap(id)
            Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(200, 150).ToArgb())
            Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(100, 150).ToArgb())
            Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(200, 250).ToArgb())
            Globals.GdPictureBitmapManager.DisposeImage(id)
        End Using
    End Sub

    <Fact>
    Public Sub PdfADocumentIsDrawnOnAndSaved()
        Dim file As String = TempFile("pdfa.pdf")
        Using pdf As New GdPicturePDF()
            ' True as the first argument makes a PDF/A document. The packet checked below names
            ' part 1, conformance A.
            Assert.Equal(GdPictureStatus.OK, pdf.NewPDF_Internal(True, False))
            pdf.NewPage(300, 400)
            Dim font As String = pdf.AddStandardFont(Eng.PdfStandardFont.PdfStandardFontHelvetica)
            Assert.Equal(GdPictureStatus.OK, pdf.DrawText(font, 30, 300, "Archived text"))
            Assert.Equal(GdPictureStatus.OK, pdf.DrawRectangle(30, 30, 50, 50, True, False))
            Using bmp As New Bitmap(40, 20)
                ' The bitmap is never cleared, so its pixels stay transparent black. It still
                ' counts as the page's one image after the reload.
                Assert.Equal(GdPictureStatus.OK, pdf.DrawImage(pdf.AddImageFromBitmap(bmp, False, False), 100, 100, 80, 40))
            End Using
            Assert.Contains("Archived", pdf.GetPageText())
            ' Drawn after the read: the document is written a second time.
            Assert.Equal(GdPictureStatus.OK, pdf.DrawText(font, 30, 200, "Second write"))
            Assert.Equal(GdPictureStatus.OK, pdf.SaveToFile_Internal(file, False, False))
        End Using
        ' LastXmp reads the final packet in the file, which is the one a reader takes after more
        ' than one write.
        Dim xmp As String = LastXmp(file)
        Assert.Contains("<pdfaid:part>1</pdfaid:part>", xmp)
        Assert.Contains("<pdfaid:conformance>A</pdfaid:conformance>", xmp)
        Using pdf = Load(file)
            ' GetPDFAConformance reports the part number, 1, read from the saved metadata.
            Assert.Equal(1, pdf.GetPDFAConformance())
            Assert.Contains("Archived text", pdf.GetPageText())
            Assert.Contains("Second write", pdf.GetPageText())
            Assert.Equal(1, pdf.GetPageImageCount())
        End Using
    End Sub

    <Fact>
    Public Sub LoadedPdfAEditedAndSavedKeepsItsPdfAId()
        Dim source As String = TempFile("pdfa2b.pdf"), file As String = TempFile("pdfa2b_edited.pdf")
        Using pdf As New GdPicturePDF()
            Assert.Equal(GdPictureStatus.OK, pdf.NewPDF_Internal(True, False))
            pdf.NewPage(612, 792)
            ' The metadata gives the PDF/A id in attribute form, as pdfaid:part="2" and
            ' pdfaid:conformance="B".
            Assert.Equal(GdPictureStatus.OK, pdf.SetMetadata("<x:xmpmeta xmlns:x=""adobe:ns:meta/""><rdf:RDF xmlns:rdf=""http://www.w3.org/1999/02/22-rdf-syntax-ns#""><rdf:Description rdf:about="""" xmlns:pdfaid=""http://www.aiim.org/pdfa/ns/id/"" pdfaid:part=""2"" pdfaid:conformance=""B""/></rdf:RDF></x:xmpmeta>"))
            Assert.Equal(GdPictureStatus.OK, pdf.SaveToFile_Internal(source, False, False))
        End Using
        Using pdf = Load(source)
            ' The part is read from the attribute form in the loaded file.
            Assert.Equal(2, pdf.GetPDFAConformance())
            pdf.SetTitle("Edited archive")
            ' A loaded PDF/A document is saved again after a title change. The asserts below
            ' require the new packet to carry the id as elements (<pdfaid:part>2</pdfaid:part>)
            ' together with the new title, so the packet is rebuilt and not copied unchanged.
            Assert.Equal(GdPictureStatus.OK, pdf.SaveToFile_Internal(file, False, False))
        End Using
        Dim xmp As String = LastXmp(file)
        Assert.Contains("<pdfaid:part>2</pdfaid:part>", xmp)
        Assert.Contains("<pdfaid:conformance>B</pdfaid:conformance>", xmp)
        Assert.Contains("Edited archive", xmp)
        Using pdf = Load(file)
            Assert.Equal(2, pdf.GetPDFAConformance())
        End Using
    End Sub

    ''' <summary>The XMP packet written last in a file: the one its catalog names after an update.</summary>
    Private Shared Function LastXmp(ByVal file As String) As String
        ' The whole file is decoded as UTF-8 so the ASCII packet markers can be found. Binary
        ' streams may decode to replacement characters, but that does not move the markers
        ' relative to one another in the string.
        Dim text As String = System.Text.Encoding.UTF8.GetString(IO.File.ReadAllBytes(file))
        Dim at As Integer = text.LastIndexOf("<x:xmpmeta")
        Assert.True(at >= 0)
        ' The substring runs from the opening tag up to the closing tag, without the closing tag
        ' itself. If no closing tag follows, IndexOf returns -1, the length goes negative and
        ' Substring throws.
        Return text.Substring(at, text.IndexOf("</x:xmpmeta>", at) - at)
    End Function

    <Fact>
    Public Sub PageIsRenderedAtTheAskedResolution()
        Dim file As String = TempFile("shape.pdf")
        Using pdf = NewDoc()
            pdf.NewPage(200, 100)
            pdf.SetFillColor(0, 128, 0)
            ' The return statuses of this draw and this save are not checked. A failure would only
            ' show up later, in the pixel asserts.
            pdf.DrawRectangle(0, 0, 100, 100, True, False)
            pdf.SaveToFile_Internal(file, False, False)
        End Using
        Using pdf = Load(file)
            ' 144 dpi is two pixels per point, so the 200 x 100 point page renders as 400 x 200
            ' pixels and the 100-point square fills the left half.
            Dim id As Integer = pdf.RenderPageToGdPictureImage_Internal(144, False, Imaging.PixelFormat.Format32bppArgb, False)
            Assert.NotEqual(0, id)
            Dim bmp As Bitmap = Globals.GdPictureBitmapManager.GetGdiplusBitmap(id)
            ' 200 x 100 points at 144 dpi is 400 x 200 pixels: left half green, right half white.
            Assert.Equal(400, bmp.Width)
            Assert.Equal(200, bmp.Height)
            ' The green is compared exactly, as ARGB (255, 0, 128, 0), at a pixel well inside the
            ' square.
            Assert.Equal(Color.FromArgb(255, 0, 128, 0).ToArgb(), bmp.GetPixel(50, 100).ToArgb())
            Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(350, 100).ToArgb())
            Globals.GdPictureBitmapManager.DisposeImage(id)
        End Using
    End Sub

    <Fact>
    Public Sub EncryptedSaveNeedsThePasswordAndKeepsTheRights()
        Dim src As String = MakeTextPdf(1)
        Dim file As String = TempFile("enc.pdf")
        Using pdf = Load(src)
            ' AES 128 with user password "user" and owner password "owner". Only the first
            ' permission flag is True, and after the reload print is granted and copy is not.
            Assert.Equal(GdPictureStatus.OK, pdf.SaveToFile_Internal(file, TorsaLio.PdfEncryption.PdfEncryption128BitAES, "user", "owner", True, False, False, False, False, False, False, False, False, False))
        End Using
        Using pdf = Load(file)
            Assert.True(pdf.IsEncrypted())
            ' While locked the page count reads as none and the status says why.
            Assert.Equal(0, pdf.GetPageCount())
            Assert.Equal(GdPictureStatus.PdfDocumentMustBeUnencrypted, pdf.GetStat())
            ' A wrong password returns False and leaves the document locked. The right one then
            ' unlocks it on the same object.
            Assert.False(pdf.SetPassword("wrong"))
            Assert.True(pdf.SetPassword("user"))
            Assert.Equal(TorsaLio.PdfEncryption.PdfEncryption128BitAES, pdf.GetEncryptionScheme())
            Assert.True(pdf.GetRight(TorsaLio.PdfRight.PdfRightCanPrint))
            Assert.False(pdf.GetRight(TorsaLio.PdfRight.PdfRightCanCopy))
            Assert.Contains("Page 1", pdf.GetPageText())
        End Using
    End Sub

    <Fact>
    Public Sub FortyBitRc4IsReportedAsFortyBit()
        Dim ms As New MemoryStream()
        Using pdf = Load(MakeTextPdf(1))
            ' 40-bit RC4 is written here. GetEncryptionScheme has to tell it apart from the
            ' 128-bit RC4 used in ImageOfTheStoreIsExportedAsAPdfPage.
            Assert.Equal(GdPictureStatus.OK, pdf.SaveToStream_Internal(ms, TorsaLio.PdfEncryption.PdfEncryption40BitRC4, "u", "o", True, True, True, True, True, True, True, True, False))
        End Using
        ms.Position = 0
        Using pdf As New GdPicturePDF()
            Assert.Equal(GdPictureStatus.OK, pdf.LoadFromStream_Internal(ms))
            Assert.True(pdf.SetPassword("u"))
            Assert.Equal(TorsaLio.PdfEncryption.PdfEncryption40BitRC4, pdf.GetEncryptionScheme())
        End Using
    End Sub

    ''' <summary>A loaded encrypted file saved again stays encrypted with its rights; a file with an
    ''' owner password only is encrypted and takes no wrong password.</summary>
    <Fact>
    Public Sub EncryptedDocumentSavedAgainKeepsItsEncryption()
        Dim locked As String = TempFile("locked.pdf"), ownerOnly As String = TempFile("owner.pdf")
        Dim again As String = TempFile("again.pdf"), ownerAgain As String = TempFile("owneragain.pdf")
        Using pdf = Load(MakeTextPdf(1))
            Assert.Equal(GdPictureStatus.OK, pdf.SaveToFile_Internal(locked, TorsaLio.PdfEncryption.PdfEncryption128BitAES, "user", "owner", True, False, False, False, False, False, False, False, False, False))
            ' The user password is empty, so only the owner password is set; the rights are the
            ' same as for the locked file.
            Assert.Equal(GdPictureStatus.OK, pdf.SaveToFile_Internal(ownerOnly, TorsaLio.PdfEncryption.PdfEncryption128BitAES, "", "owner", True, False, False, False, False, False, False, False, False, False))
        End Using
        Using pdf = Load(locked)
            Assert.True(pdf.SetPassword("user"))
            pdf.SetTitle("Edited")
            ' The save passes no encryption arguments, yet the reload below finds the same AES
            ' scheme, the same user password and the same rights. Saving an unlocked encrypted
            ' document keeps its encryption.
            Assert.Equal(GdPictureStatus.OK, pdf.SaveToFile_Internal(again, False, False))
        End Using
        Using pdf = Load(ownerOnly)
            Assert.True(pdf.IsEncrypted())
            Assert.Equal(TorsaLio.PdfEncryption.PdfEncryption128BitAES, pdf.GetEncryptionScheme())
            Assert.False(pdf.SetPassword("wrong"))
            ' With an owner password alone, the owner password is accepted and a wrong one is
            ' refused.
            Assert.True(pdf.SetPassword("owner"))
            Assert.Equal(GdPictureStatus.OK, pdf.SaveToFile_Internal(ownerAgain, False, False))
        End Using
        Using pdf = Load(again)
            ' The page count reads 0 until the password is given, just as in the first encrypted
            ' save.
            Assert.Equal(0, pdf.GetPageCount())
            Assert.True(pdf.SetPassword("user"))
            Assert.Equal(TorsaLio.PdfEncryption.PdfEncryption128BitAES, pdf.GetEncryptionScheme())
            Assert.Equal("Edited", pdf.GetTitle())
            Assert.True(pdf.GetRight(TorsaLio.PdfRight.PdfRightCanPrint))
            Assert.False(pdf.GetRight(TorsaLio.PdfRight.PdfRightCanCopy))
        End Using
        Using pdf = Load(ownerAgain)
            Assert.True(pdf.IsEncrypted())
            ' With an empty user password the pages are readable without SetPassword. The document
            ' still reports encryption and still denies copying.
            Assert.Equal(1, pdf.GetPageCount())
            Assert.False(pdf.GetRight(TorsaLio.PdfRight.PdfRightCanCopy))
        End Using
    End Sub

    <Fact>
    Public Sub IncrementalSaveKeepsTheChanges()
        Dim file As String = MakeTextPdf(1)
        Dim outFile As String = TempFile("inc.pdf")
        Using pdf = Load(file)
            pdf.SetSubject("Changed")
            ' The incremental save writes to a different file. The reload shows both the changed
            ' subject and the page text that was already there.
            Assert.Equal(GdPictureStatus.OK, pdf.SaveToFileInc_Internal(outFile))
        End Using
        Using pdf = Load(outFile)
            Assert.Equal("Changed", pdf.GetSubject())
            Assert.Contains("Page 1", pdf.GetPageText())
        End Using
    End Sub

    <Fact>
    Public Sub PageBoxesRotationAndMetadataAreRead()
        Using pdf = Load(MakeTextPdf(1))
            ' The four values come back from GetPageBox in the order they were given: left 10, top
            ' 390, right 290, bottom 10, on the 300 x 400 page.
            Assert.Equal(GdPictureStatus.OK, pdf.SetPageBox(TorsaLio.PdfPageBox.PdfPageBoxCropBox, 10, 390, 290, 10))
            Dim l, t, r, b As Single
            Assert.Equal(GdPictureStatus.OK, pdf.GetPageBox(TorsaLio.PdfPageBox.PdfPageBoxCropBox, l, t, r, b))
            Assert.Equal(New Single() {10, 390, 290, 10}, New Single() {l, t, r, b})
            Assert.Equal(GdPictureStatus.OK, pdf.RotatePage(90))
            Assert.Equal(90, pdf.GetPageRotation())
            ' The private tag key takes the leading slash of a PDF name, and GetPagePrivateTag
            ' looks it up by the same key.
            Assert.Equal(GdPictureStatus.OK, pdf.SetPagePrivateTag("/Stamp", "approved"))
            Assert.Equal("approved", pdf.GetPagePrivateTag("/Stamp"))
            Assert.Equal(GdPictureStatus.OK, pdf.SetMetadata("<x:xmpmeta xmlns:x=""adobe:ns:meta/""/>"))
            Assert.Contains("xmpmeta", pdf.GetMetadata())
            Assert.StartsWith("1.", pdf.GetVersion())
        End Using
    End Sub

    <Fact>
    Public Sub XmpGivenToTheDocumentIsSaved()
        Dim file As String = TempFile("xmp.pdf")
        Dim xmp As String = "<x:xmpmeta xmlns:x=""adobe:ns:meta/""><rdf:RDF xmlns:rdf=""http://www.w3.org/1999/02/22-rdf-syntax-ns#""><rdf:Description rdf:about="""" xmlns:dc=""http://purl.org/dc/elements/1.1/""><dc:source>Scanner 7</dc:source></rdf:Description></rdf:RDF></x:xmpmeta>"
        Using pdf = Load(MakeTextPdf(2))
            ' The XMP packet is set before the title changes.
            Assert.Equal(GdPictureStatus.OK, pdf.SetMetadata(xmp))
            pdf.SetTitle("Changed after")
            Assert.Equal(GdPictureStatus.OK, pdf.SaveToFile_Internal(file, False, False))
        End Using
        Using pdf = Load(file)
            ' The saved packet must equal the given string exactly, even though the title changed
            ' after it was set. For this non-PDF/A document the packet is saved unchanged. In
            ' LoadedPdfAEditedAndSavedKeepsItsPdfAId, by contrast, the title ends up inside the
            ' packet.
            Assert.Equal(xmp, pdf.GetMetadata())
            Assert.Equal("Changed after", pdf.GetTitle())
            Assert.Equal(2, pdf.GetPageCount())
        End Using
    End Sub

    <Fact>
    Public Sub TextIsExtractedAndSearched()
        Using pdf = Load(MakeTextPdf(2))
            Assert.Equal(GdPictureStatus.OK, pdf.SelectPage(2))
            Assert.Contains("Page 2 hello", pdf.GetPageText())
            Dim l, t, w, h As Single, index As Integer
            ' The second argument is case sensitivity. With True, "HELLO" is not found, and with
            ' False it is.
            Assert.True(pdf.FindTextW("hello", True, False, l, t, w, h, 1, index))
            ' Found on the baseline at y = 300 from the bottom, i.e. about 100 points from the top.
            Assert.InRange(t, 80.0F, 100.0F)
            ' The left edge starts at x = 30, where the line begins. The range up to 120 allows
            ' for "hello" following "Page 2 " on the same line.
            Assert.InRange(l, 30.0F, 120.0F)
            Assert.False(pdf.FindTextW("HELLO", True, False, l, t, w, h, 1, index))
            Assert.True(pdf.FindTextW("HELLO", False, False, l, t, w, h, 1, index))
            ' An area around the text, in inches from the top-left corner.
            Assert.Contains("hello", pdf.GetPageTextArea(0, 1, 4.1F, 0.5F))
            ' This area runs from 4 to 5 inches down, which is 288 to 360 points from the top. No
            ' text was drawn there.
            Assert.Equal("", pdf.GetPageTextArea(0, 4, 4, 1).Trim())
        End Using
    End Sub

    <Fact>
    Public Sub BookmarksAreBuiltAndRead()
        Dim file As String = TempFile("bm.pdf")
        Using pdf = Load(MakeTextPdf(2))
            Dim native = pdf.GetNativePDF()
            Dim top As String = "", child As String = ""
            ' An empty parent id makes a top-level bookmark. The new bookmark's id comes back in
            ' the last argument, and passing it as the parent nests the next one.
            Assert.Equal(GdPictureStatus.OK, native.NewBookMark("", "Chapter", top))
            Assert.Equal(GdPictureStatus.OK, native.NewBookMark(top, "Section", child))
            ' The reload shows that DestinationType.Zero gives an XYZ destination on page 2, with
            ' the top, 300, in the seventh argument.
            Assert.Equal(GdPictureStatus.OK, native.SetBookMarkPageLink(child, Eng.DestinationType.Zero, 2, 0, 0, 0, 300, 0))
            Assert.Equal(GdPictureStatus.OK, native.SetBookMarkURI(top, "http://127.0.0.1/doc"))
            Dim fit As String = ""
            Assert.Equal(GdPictureStatus.OK, native.NewBookMark("", "Whole page", fit))
            ' DestinationType.One reads back as a Fit destination on page 1.
            Assert.Equal(GdPictureStatus.OK, native.SetBookMarkPageLink(fit, Eng.DestinationType.One, 1, 0, 0, 0, 0, 0))
            pdf.SaveToFile_Internal(file, False, False)
        End Using
        Using pdf = Load(file)
            ' The count includes the nested "Section" as well as the two top-level bookmarks.
            Assert.Equal(3, pdf.GetBookMarkCount())
            Dim root As Integer = pdf.GetBookMarkRootID_Internal()
            Assert.Equal("Chapter", pdf.GetBookMarkTitle(root))
            Assert.Equal(TorsaLio.PdfActionType.ActionTypeURI, pdf.GetActionType(pdf.GetBookMarkActionID(root)))
            Assert.Equal("http://127.0.0.1/doc", pdf.GetActionURI(pdf.GetBookMarkActionID(root)))
            Dim kid As Integer = pdf.GetBookMarkFirstChildID(root)
            Assert.Equal("Section", pdf.GetBookMarkTitle(kid))
            ' A next id of 0 means "Section" has no sibling.
            Assert.Equal(0, pdf.GetBookMarkNextID(kid))
            Dim dest As TorsaLio.PdfDestinationType, page As Integer, l, b, r, t, z As Single
            Assert.Equal(GdPictureStatus.OK, pdf.GetActionPageDestination(pdf.GetBookMarkActionID(kid), dest, page, l, b, r, t, z))
            Assert.Equal(TorsaLio.PdfDestinationType.DestinationTypeXYZ, dest)
            Assert.Equal(2, page)
            Assert.Equal(300.0F, t)
            ' A /Fit destination has no coordinates.
            Dim fit As Integer = pdf.GetBookMarkNextID(root)
            Assert.Equal(GdPictureStatus.OK, pdf.GetActionPageDestination(pdf.GetBookMarkActionID(fit), dest, page, l, b, r, t, z))
            Assert.Equal(TorsaLio.PdfDestinationType.DestinationTypeFit, dest)
            Assert.Equal(1, page)
        End Using
    End Sub

    <Fact>
    Public Sub BookmarkIdsKeepNamingTheirBookmarks()
        Dim file As String = TempFile("ids.pdf")
        Using pdf = Load(MakeTextPdf(1))
            Dim id As String = ""
            ' The four chapters are top-level bookmarks chained in creation order, so the root and
            ' three GetBookMarkNextID calls reach all of them.
            For i As Integer = 1 To 4
                Assert.Equal(GdPictureStatus.OK, pdf.GetNativePDF().NewBookMark("", "Chapter " & i, id))
            Next
            Dim ch1 As Integer = pdf.GetBookMarkRootID_Internal()
            Dim ch2 As Integer = pdf.GetBookMarkNextID(ch1), ch3 As Integer = pdf.GetBookMarkNextID(ch2), ch4 As Integer = pdf.GetBookMarkNextID(ch3)
            ' Reading the text writes the document and reopens it; the IDs go on naming the same bookmarks.
            Assert.Contains("Page 1", pdf.GetPageText())
            Assert.Equal(GdPictureStatus.OK, CType(pdf.RemoveBookMark(ch1), GdPictureStatus))
            ' Once Chapter 1 is removed, moving Chapter 4 up puts it in front of Chapter 3. The
            ' order becomes 2, 4, 3.
            Assert.Equal(GdPictureStatus.OK, pdf.MoveBookMarkUp(ch4))
            Assert.Equal("Chapter 2", pdf.GetBookMarkTitle(ch2))
            Assert.Equal(GdPictureStatus.OK, pdf.SetBookMarkTitle(ch2, "Renamed"))
            Assert.Equal("Chapter 3", pdf.GetBookMarkTitle(ch3))
            ' Chapter 3 is now the sibling after Chapter 4, which confirms the move.
            Assert.Equal("Chapter 3", pdf.GetBookMarkTitle(pdf.GetBookMarkNextID(ch4)))
            pdf.SaveToFile_Internal(file, False, False)
        End Using
        Using pdf = Load(file)
            Dim titles As New List(Of String)
            Dim bm As Integer = pdf.GetBookMarkRootID_Internal()
            ' The walk ends when GetBookMarkNextID returns 0 after the last top-level bookmark.
            While bm <> 0
                titles.Add(pdf.GetBookMarkTitle(bm))
                bm = pdf.GetBookMarkNextID(bm)
            End While
            Assert.Equal({"Renamed", "Chapter 4", "Chapter 3"}, titles)
        End Using
    End Sub

    ''' <summary>A page with a text field "name" = "John" and an unchecked check box "agree".</summary>
    Private Function MakeFormPdf(Optional ByVal withChoice As Boolean = False) As String
        ' The form is written with PdfSharp, so the engine has to read one written by another
        ' library. The fixed name means each call replaces the previous form.pdf.
        Dim file As String = TempFile("form.pdf")
        Dim doc As New PdfSharp.Pdf.PdfDocument()
        Dim page = doc.AddPage()
        page.MediaBox = New PdfSharp.Pdf.PdfRectangle(New PdfSharp.Drawing.XPoint(0, 0), New PdfSharp.Drawing.XPoint(300, 400))
        Dim fields As New PdfSharp.Pdf.PdfArray(doc)
        Dim annots As New PdfSharp.Pdf.PdfArray(doc)
        ' Each field dictionary is also its widget annotation. The same object is listed in the
        ' AcroForm's /Fields and in the page's /Annots.
        Dim text As New PdfSharp.Pdf.PdfDictionary(doc)
        text.Elements.SetName("/Type", "/Annot")
        text.Elements.SetName("/Subtype", "/Widget")
        text.Elements.SetName("/FT", "/Tx")
        text.Elements.SetString("/T", "name")
        text.Elements.SetString("/V", "John")
        ' The default appearance names font Helv at size 11 in black. FormFieldsAreReadAndFilled
        ' reads these back as the font name and size.
        text.Elements.SetString("/DA", "/Helv 11 Tf 0 g")
        text.Elements.SetValue("/Rect", New PdfSharp.Pdf.PdfRectangle(New PdfSharp.Drawing.XPoint(20, 300), New PdfSharp.Drawing.XPoint(200, 320)))
        doc.Internals.AddObject(text)
        Dim box As New PdfSharp.Pdf.PdfDictionary(doc)
        box.Elements.SetName("/Type", "/Annot")
        box.Elements.SetName("/Subtype", "/Widget")
        box.Elements.SetName("/FT", "/Btn")
        box.Elements.SetString("/T", "agree")
        ' The check box starts unchecked: both its value and its appearance state are /Off.
        box.Elements.SetName("/V", "/Off")
        box.Elements.SetName("/AS", "/Off")
        box.Elements.SetValue("/Rect", New PdfSharp.Pdf.PdfRectangle(New PdfSharp.Drawing.XPoint(20, 250), New PdfSharp.Drawing.XPoint(35, 265)))
        ' The appearance streams must be indirect objects before SetReference can point to them,
        ' so each one is added to the document first.
        Dim onAp As New PdfSharp.Pdf.PdfDictionary(doc)
        onAp.CreateStream(System.Text.Encoding.ASCII.GetBytes("0 0 15 15 re f"))
        doc.Internals.AddObject(onAp)
        Dim offAp As New PdfSharp.Pdf.PdfDictionary(doc)
        offAp.CreateStream(New Byte() {})
        doc.Internals.AddObject(offAp)
        ' The normal appearance has two states. /Yes draws a filled 15 x 15 square, and /Off is an
        ' empty stream, so the "on" state's name is Yes.
        Dim n As New PdfSharp.Pdf.PdfDictionary(doc)
        n.Elements.SetReference("/Yes", onAp)
        n.Elements.SetReference("/Off", offAp)
        Dim ap As New PdfSharp.Pdf.PdfDictionary(doc)
        ap.Elements.SetValue("/N", n)
        box.Elements.SetValue("/AP", ap)
        doc.Internals.AddObject(box)
        Dim fieldList As New List(Of PdfSharp.Pdf.PdfDictionary) From {text, box}
        If withChoice Then
            ' A combo box "color" (red, green, blue) showing red, selected by index too.
            Dim choice As New PdfSharp.Pdf.PdfDictionary(doc)
            choice.Elements.SetName("/Type", "/Annot")
            choice.Elements.SetName("/Subtype", "/Widget")
            choice.Elements.SetName("/FT", "/Ch")
            ' 131072 is 2^17, bit 18 of the field flags, which the PDF standard defines as Combo.
            choice.Elements.SetInteger("/Ff", 131072)
            choice.Elements.SetString("/T", "color")
            choice.Elements.SetString("/V", "red")
            choice.Elements.SetString("/DA", "/Helv 11 Tf 0 g")
            Dim opts As New PdfSharp.Pdf.PdfArray(doc)
            For Each o In {"red", "green", "blue"}
                opts.Elements.Add(New PdfSharp.Pdf.PdfString(o))
            Next
            choice.Elements.SetValue("/Opt", opts)
            ' /I holds the selected option indices; [0] points to "red", matching /V.
            choice.Elements.SetValue("/I", New PdfSharp.Pdf.PdfArray(doc, New PdfSharp.Pdf.PdfInteger(0)))
            choice.Elements.SetValue("/Rect", New PdfSharp.Pdf.PdfRectangle(New PdfSharp.Drawing.XPoint(20, 200), New PdfSharp.Drawing.XPoint(120, 220)))
            doc.Internals.AddObject(choice)
            fieldList.Add(choice)
        End If
        ' Every field was added with AddObject, so its Reference exists by now. /P ties each
        ' widget to the single page.
        For Each f In fieldList
            f.Elements.SetReference("/P", page)
            fields.Elements.Add(f.Reference)
            annots.Elements.Add(f.Reference)
        Next
        page.Elements.SetValue("/Annots", annots)
        Dim form As New PdfSharp.Pdf.PdfDictionary(doc)
        form.Elements.SetValue("/Fields", fields)
        doc.Internals.Catalog.Elements.SetValue("/AcroForm", form)
        doc.Save(file)
        Return file
    End Function

    <Fact>
    Public Sub FormFieldsAreReadAndFilled()
        Dim saved As String = TempFile("filled.pdf")
        Using pdf = Load(MakeFormPdf())
            Dim native = pdf.GetNativePDF()
            Dim count As Integer
            ' The count is 2 because the choice field is left out when withChoice is False.
            Assert.Equal(GdPictureStatus.OK, native.GetFormFieldCount(count))
            Assert.Equal(2, count)
            Dim nameId As Object = Nothing, boxId As Object = Nothing
            ' The ids follow the order of /Fields, so index 0 is "name" and index 1 is "agree".
            native.GetFormFieldIdByIndex(0, nameId)
            native.GetFormFieldIdByIndex(1, boxId)
            Dim value As String = "", fontName As String = "", type As Eng.FormFieldType, size As Single, checkedNow As Boolean
            native.GetFormFieldValue(nameId, value)
            native.GetFormFieldFontName(nameId, fontName)
            native.GetFormFieldFontSize(nameId, size)
            native.GetFormFieldType(boxId, type)
            Assert.Equal("John", value)
            Assert.Equal("Helv", fontName)
            Assert.Equal(11.0F, size)
            Assert.Equal(Eng.FormFieldType.FormFieldTypeCheckBoxButton, type)
            Assert.Equal(GdPictureStatus.OK, native.SetFormFieldValue(nameId, "Jane"))
            Assert.Equal(GdPictureStatus.OK, native.SetFormFieldChecked(boxId, True))
            pdf.SaveToFile_Internal(saved, False, False)
        End Using
        Using pdf = Load(saved)
            Dim native = pdf.GetNativePDF()
            Dim value As String = "", checkedNow As Boolean, page As Integer
            ' The field name is passed where an id was used before; the engine takes either.
            native.GetFormFieldValue("name", value)
            native.GetFormFieldChecked("agree", checkedNow)
            native.GetFormFieldPage("agree", page)
            Assert.Equal("Jane", value)
            Assert.True(checkedNow)
            Assert.Equal(1, page)
            ' An unknown field name gives InvalidParameter and no exception.
            Assert.Equal(GdPictureStatus.InvalidParameter, native.GetFormFieldValue("missing", value))
            ' Flattening removes every field, so the count drops to 0. The filled value "Jane"
            ' stays on the page as text.
            Assert.Equal(GdPictureStatus.OK, pdf.GetNativePDF().FlattenFormFields())
            Dim count As Integer
            native.GetFormFieldCount(count)
            Assert.Equal(0, count)
            Assert.Contains("Jane", pdf.GetPageText())
        End Using
    End Sub

    ''' <summary>The filled text field "name" (box 20,300 - 200,320 on the 300 x 400 page) is drawn
    ''' when form fields are rendered, and the box stays white when they are not.</summary>
    <Fact>
    Public Sub FilledTextFieldIsDrawnOnlyWithFormFields()
        Using pdf = Load(MakeFormPdf())
            Dim dark As New List(Of Integer)
            For Each fields In {True, False}
                ' At 100 dpi the page is 417 x 556 pixels and the box x 28..277, y 112..138.
                Dim id As Integer = pdf.RenderPageToGdPictureImage_Internal(100, fields, Imaging.PixelFormat.Format32bppArgb, False)
                Dim bmp As Bitmap = Globals.GdPictureBitmapManager.GetGdiplusBitmap(id)
                Assert.Equal(417, bmp.Width)
                Dim n As Integer = 0
                For y As Integer = 112 To 138
                    For x As Integer = 28 To 277
                        ' A pixel counts as dark when its brightness is under 0.5, which catches
                        ' the black glyphs of "John" but not the white background.
                        If bmp.GetPixel(x, y).GetBrightness() < 0.5F Then n += 1
                    Next
                Next
                Globals.GdPictureBitmapManager.DisposeImage(id)
                dark.Add(n)
            Next
            ' "More than 50" only asks that some glyphs were drawn inside the box; the exact count
            ' depends on the font rasterizer.
            Assert.True(dark(0) > 50, dark(0) & " dark pixels in the field with form fields")
            Assert.Equal(0, dark(1))
        End Using
    End Sub

    <Fact>
    Public Sub ChoiceFieldFilledSelectsTheNewOption()
        Dim saved As String = TempFile("choice.pdf")
        Using pdf = Load(MakeFormPdf(True))
            ' The field is found by its name "color", and the new value "blue" is one of its
            ' options.
            Assert.Equal(GdPictureStatus.OK, pdf.GetNativePDF().SetFormFieldValue("color", "blue"))
            Assert.Equal(GdPictureStatus.OK, pdf.SaveToFile_Internal(saved, False, False))
        End Using
        ' The saved file is read back with PdfSharp to inspect the raw field dictionary, not the
        ' engine's view of it.
        Dim doc = PdfSharp.Pdf.IO.PdfReader.Open(saved, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
        Dim fields = doc.Internals.Catalog.Elements.GetDictionary("/AcroForm").Elements.GetArray("/Fields")
        ' Single fails the test unless exactly one field in /Fields is named "color".
        Dim choice = fields.Elements.OfType(Of PdfSharp.Pdf.Advanced.PdfReference)().Select(Function(r) CType(r.Value, PdfSharp.Pdf.PdfDictionary)).Single(Function(f) f.Elements.GetString("/T") = "color")
        Assert.Equal("blue", choice.Elements.GetString("/V"))
        ' The selected indices, when kept, name blue (2) and no longer red (0).
        Dim sel = choice.Elements.GetArray("/I")
        ' Two outcomes pass: /I is dropped, or it holds only index 2, which is "blue" in the
        ' option list red, green, blue.
        Assert.True(sel Is Nothing OrElse (sel.Elements.Count = 1 AndAlso sel.Elements.GetInteger(0) = 2))
    End Sub

    <Fact>
    Public Sub OnlyButtonsAnswerChecked()
        Using pdf = Load(MakeFormPdf(True))
            Dim native = pdf.GetNativePDF()
            Assert.Equal(GdPictureStatus.OK, native.SetFormFieldChecked("agree", True))
            Dim isChecked As Boolean
            For Each name In {"name", "color"}
                ' On a text field and on a combo box, the checked query still returns OK, with
                ' False, and not an error status.
                Assert.Equal(GdPictureStatus.OK, native.GetFormFieldChecked(name, isChecked))
                Assert.False(isChecked)
            Next
            native.GetFormFieldChecked("agree", isChecked)
            Assert.True(isChecked)
        End Using
    End Sub

    <Fact>
    Public Sub AnnotationsAreAddedAndChanged()
        Dim file As String = TempFile("annots.pdf")
        Using pdf = Load(MakeTextPdf(1))
            Dim native = pdf.GetNativePDF()
            ' The return value is the index of the new annotation, 0 on a page that had none. The
            ' same index then addresses it in the calls below.
            Assert.Equal(0, native.AddSquareAnnotation(20, 200, 120, 150, "Reviewer", "Look here", 2, 0, 0, 0, 1, 1, 0, 0))
            Assert.Equal(1, pdf.GetAnnotationCount_Internal())
            Assert.Equal(GdPictureStatus.OK, pdf.SetAnnotationTitle(0, "Boss"))
            ' The colour round-trips exactly: the reload compares full ARGB values.
            Assert.Equal(GdPictureStatus.OK, pdf.SetAnnotationColor(0, Color.Blue))
            pdf.SaveToFile_Internal(file, False, False)
        End Using
        Using pdf = Load(file)
            Assert.Equal(1, pdf.GetAnnotationCount_Internal())
            Assert.Equal("Boss", pdf.GetAnnotationTitle(0))
            Dim native = pdf.GetNativePDF()
            Dim kind As String = "", contents As String = "", c As Color
            native.GetAnnotationSubType(0, kind)
            native.GetAnnotationContents(0, contents)
            native.GetAnnotationColor(0, c)
            Assert.Equal("Square", kind)
            Assert.Equal("Look here", contents)
            Assert.Equal(Color.Blue.ToArgb(), c.ToArgb())
            ' Removal takes the same index that was used to add and read the annotation.
            Assert.Equal(GdPictureStatus.OK, pdf.RemoveAnnotation_Internal(0))
            Assert.Equal(0, pdf.GetAnnotationCount_Internal())
        End Using
    End Sub

    <Fact>
    Public Sub AnnotationFlagsAreThePdfFlags()
        Dim file As String = TempFile("flags.pdf")
        Using pdf = Load(MakeTextPdf(1))
            Dim native = pdf.GetNativePDF()
            Assert.Equal(0, native.AddSquareAnnotation(20, 200, 120, 150, "Reviewer", "Look here", 2, 0, 0, 0, 1, 1, 0, 0))
            ' Added second, the circle gets index 1. It is also element 1 of the page's /Annots
            ' after the save.
            Assert.Equal(1, native.AddCircleAnnotation(20, 300, 120, 250, "Reviewer", "And here", 2, 0, 0, 0, 1, 0, 0, 1))
            ' A new annotation is printed, and nothing else.
            Assert.Equal(TorsaLio.PdfAnnotationFlag.PdfAnnotationFlagPrint, pdf.GetAnnotationFlags(0))
            ' The engine's flag values are written unchanged into the PDF's /F entry, where Print
            ' is 4 and NoZoom is 8.
            Assert.True(native.SetAnnotationFlags(1, TorsaLio.PdfAnnotationFlag.PdfAnnotationFlagPrint Or TorsaLio.PdfAnnotationFlag.PdfAnnotationFlagNoZoom))
            Assert.Equal(GdPictureStatus.OK, pdf.SaveToFile_Internal(file, False, False))
        End Using
        ' PDF's own bits: Print 4, NoZoom 8.
        Dim page = PdfSharp.Pdf.IO.PdfReader.Open(file, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import).Pages(0)
        Dim circle = CType(CType(page.Elements.GetArray("/Annots").Elements(1), PdfSharp.Pdf.Advanced.PdfReference).Value, PdfSharp.Pdf.PdfDictionary)
        ' 12 = 4 + 8, so both flags reach the file and nothing else is set.
        Assert.Equal(12, circle.Elements.GetInteger("/F"))
        Using pdf = Load(file)
            Assert.Equal(TorsaLio.PdfAnnotationFlag.PdfAnnotationFlagPrint Or TorsaLio.PdfAnnotationFlag.PdfAnnotationFlagNoZoom, pdf.GetAnnotationFlags(1))
        End Using
    End Sub

    <Fact>
    Public Sub EmbeddedFilesAreAttachedAndExtracted()
        Dim attachment As String = TempFile("notes.txt")
        ' "attached notes" is 14 ASCII characters. WriteAllText writes UTF-8 with no byte order
        ' mark, so the file is 14 bytes, the size asserted below.
        IO.File.WriteAllText(attachment, "attached notes")
        Dim file As String = TempFile("attach.pdf")
        Using pdf = Load(MakeTextPdf(1))
            Assert.Equal(GdPictureStatus.OK, pdf.GetNativePDF().EmbedFile(attachment, "Notes", "meeting notes"))
            pdf.SaveToFile_Internal(file, False, False)
        End Using
        Using pdf = Load(file)
            Assert.Equal(1, pdf.GetEmbeddedFileCount())
            ' The embedded name is the file's own name without its directory. The title and
            ' description are kept as they were given.
            Assert.Equal("notes.txt", pdf.GetEmbeddedFileName(0))
            Assert.Equal("Notes", pdf.GetEmbeddedFileTitle(0))
            Assert.Equal("meeting notes", pdf.GetEmbeddedFileDescription(0))
            Assert.Equal(14, pdf.GetEmbeddedFileSize(0))
            Dim data As Byte() = Nothing
            Assert.Equal(GdPictureStatus.OK, pdf.ExtractEmbeddedFile(0, data))
            Assert.Equal("attached notes", System.Text.Encoding.ASCII.GetString(data))
            ' Deleting takes the data buffer as well as the index; afterwards the count is 0.
            Assert.Equal(GdPictureStatus.OK, pdf.DeleteEmbeddedFile(0, data))
            Assert.Equal(0, pdf.GetEmbeddedFileCount())
        End Using
    End Sub

    <Fact>
    Public Sub TrueTypeFontAddedNotEmbeddedIsNotEmbedded()
        Dim file As String = TempFile("fonts.pdf")
        Using pdf = NewDoc()
            pdf.NewPage(300, 400)
            ' The fourth argument is the only one that differs between the two calls. Only the
            ' font added with True gets an embedded font file in the saved PDF.
            Dim loose As String = pdf.GetNativePDF().AddTrueTypeFontA("DejaVu Sans", False, False, False, Eng.FontCharSet.ANSI_CHARSET)
            Dim kept As String = pdf.GetNativePDF().AddTrueTypeFontA("DejaVu Serif", False, False, True, Eng.FontCharSet.ANSI_CHARSET)
            pdf.SetTextSize(14)
            Assert.Equal(GdPictureStatus.OK, pdf.DrawText(loose, 20, 300, "Not embedded"))
            Assert.Equal(GdPictureStatus.OK, pdf.DrawText(kept, 20, 200, "Kept inside"))
            Assert.Equal(GdPictureStatus.OK, pdf.SaveToFile_Internal(file, False, False))
        End Using
        ' One font file, DejaVu Serif's; DejaVu Sans is named by its PostScript name.
        Dim raw As String = System.Text.Encoding.GetEncoding(28591).GetString(IO.File.ReadAllBytes(file))
        ' Exactly one /FontFile2 means one TrueType program is embedded: DejaVu Serif's.
        Assert.Equal(1, System.Text.RegularExpressions.Regex.Matches(raw, "/FontFile2").Count)
        ' The font that is not embedded is named by its PostScript name, with no subset prefix,
        ' since no subset is written.
        Assert.Matches("/BaseFont\s*/DejaVuSans\b", raw)
        Using pdf = Load(file)
            Assert.Contains("Not embedded", pdf.GetPageText())
            Assert.Contains("Kept inside", pdf.GetPageText())
        End Using
    End Sub

    ''' <summary>Every PDFium build that TorsaLio.dll.config maps, x86-64 and Arm (armv8), is the
    ''' build for that machine and is copied beside the assembly.</summary>
    <Fact>
    Public Sub PdfiumIsMappedForX64AndArm64()
        ' The config file and the mapped libraries are looked up beside the assembly that defines
        ' GdPicturePDF.
        Dim dir As String = Path.GetDirectoryName(GetType(GdPicturePDF).Assembly.Location)
        Dim config = Xml.Linq.XDocument.Load(Path.Combine(dir, "TorsaLio.dll.config"))
        ' Only the dllmap entries whose dll attribute is "pdfium" are taken.
        Dim maps = config.Root.Elements("dllmap").Where(Function(m) CStr(m.Attribute("dll")) = "pdfium").ToList()
        ' The numbers are ELF e_machine values, as the dictionary pairs them: 62 for x86-64 and
        ' 183 for armv8.
        Dim machines As New Dictionary(Of String, Integer) From {{"x86-64", 62}, {"armv8", 183}}
        ' Both lists are sorted and compared whole. A missing mapping, an extra one or a duplicate
        ' cpu value all fail the test.
        Assert.Equal(machines.Keys.OrderBy(Function(k) k), maps.Select(Function(m) CStr(m.Attribute("cpu"))).OrderBy(Function(k) k))
        For Each m In maps
            Dim elf As Byte() = IO.File.ReadAllBytes(Path.Combine(dir, CStr(m.Attribute("target"))))
            ' Offset 18 of an ELF header is the 16-bit e_machine field. BitConverter reads it in
            ' the host's byte order, which matches little-endian ELF files on these machines.
            Assert.Equal(machines(CStr(m.Attribute("cpu"))), CInt(BitConverter.ToUInt16(elf, 18)))
        Next
    End Sub

    <Fact>
    Public Sub PagesAreMergedClonedSwappedDeletedRotatedAndResized()
        Dim a As String = MakeTextPdf(2)
        Using pdf = Load(a)
            Using other = Load(MakeTextPdf(1))
                ' The page is copied from a second document, which is disposed right after. The
                ' copy stays in the first document, making 3 pages.
                Assert.Equal(GdPictureStatus.OK, pdf.GetNativePDF().ClonePage(other.GetNativePDF(), 1))
            End Using
            Assert.Equal(3, pdf.GetPageCount())
            ' After the swap, page 1 holds "Page 2". Deleting page 1 then leaves the original page
            ' 1 and the copied page, so 2 pages remain and the first reads "Page 1".
            Assert.Equal(GdPictureStatus.OK, pdf.GetNativePDF().SwapPages(1, 2))
            pdf.SelectPage(1)
            Assert.Contains("Page 2", pdf.GetPageText())
            Assert.Equal(GdPictureStatus.OK, pdf.DeletePage(1))
            Assert.Equal(2, pdf.GetPageCount())
            pdf.SelectPage(1)
            Assert.Contains("Page 1", pdf.GetPageText())
            ' RotatePages turns every page, and GetPageRotation reports the selected one, page 1.
            Assert.Equal(GdPictureStatus.OK, pdf.RotatePages(180))
            Assert.Equal(180, pdf.GetPageRotation())
            Assert.Equal(GdPictureStatus.OK, pdf.ResizePage(500, 600))
            Assert.Equal(500.0F, pdf.GetPageWidth())
            ' Scaling by 0.5 halves the width just set, from 500 to 250 points.
            Assert.Equal(GdPictureStatus.OK, pdf.ScalePage(0.5F, 0.5F))
            Assert.Equal(250.0F, pdf.GetPageWidth())
        End Using
    End Sub

    <Fact>
    Public Sub DocumentIsSignedWithACertificateTheTestMakes()
        ' The certificate is made fresh with OpenSSL on every run, so no key file has to be
        ' stored.
        Dim pfx As String = TestCertificate()
        Dim signed As String = TempFile("signed.pdf")
        Using pdf = Load(MakeTextPdf(1))
            ' A wrong certificate password gives CertificateWrongPassword. The same document
            ' object then signs successfully, so the failed attempt leaves it usable.
            Assert.Equal(GdPictureStatus.CertificateWrongPassword, pdf.GetNativePDF().SignAndCLoseToFile(signed, pfx, "bad", "", "", "", "", 0, 0, 0, 0, "", "", False, False))
            ' The box is left 20, top 100, width 120, height 40, in bottom-up points, given as
            ' upper-left corner and size.
            Assert.Equal(GdPictureStatus.OK, pdf.GetNativePDF().SignAndCLoseToFile(signed, pfx, "secret", "Tester", "Approved", "Lab", "t@127.0.0.1", 20, 100, 120, 40, "", "", True, True))
        End Using
        Using pdf = Load(signed)
            Dim count As Integer
            pdf.GetNativePDF().GetSignatureCount(count)
            Assert.Equal(1, count)
            ' GetSignatureInfos fills every one of these by reference. Only some of them are
            ' asserted.
            Dim name = "", reason = "", loc = "", contact = "", sdate = "", friendly = "", issuer = "", subject = ""
            Dim l, t, w, h As Single, page, version As Integer, docValid, certValid As Boolean, nb, na, st As Date
            Dim kind As Eng.SignatureType
            Assert.Equal(GdPictureStatus.OK, pdf.GetNativePDF().GetSignatureInfos(0, name, reason, loc, contact, sdate, l, t, w, h, page, kind, docValid, certValid, friendly, issuer, nb, na, subject, version, st))
            Assert.Equal("Tester", name)
            Assert.Equal("Approved", reason)
            Assert.Equal("Lab", loc)
            Assert.Equal("t@127.0.0.1", contact)
            Assert.True(docValid)
            ' A self-signed certificate that no trusted authority issued.
            Assert.False(certValid)
            Assert.Contains("PdfTestSigner", subject)
            ' In the bottom-left origin (20, 100) is the upper left corner: the box runs down to y 60.
            Assert.Equal(20.0F, l, 1)
            Assert.Equal(100.0F, t, 1)
            Assert.Equal(40.0F, h, 1)
            ' The signing time is converted to UTC and must fall within five minutes of now. This
            ' proves it is the signing time and not a fixed value.
            Assert.InRange(st.ToUniversalTime(), Date.UtcNow.AddMinutes(-5), Date.UtcNow.AddMinutes(5))
        End Using
        ' The widget's /Rect is [left bottom right top]. From left 20, top 100, width 120 and
        ' height 40 that is [20 60 140 100]. The pattern accepts integers or decimals with
        ' trailing zeros.
        Assert.Matches("/Rect\s*\[\s*20(\.0+)?\s+60(\.0+)?\s+140(\.0+)?\s+100(\.0+)?\s*\]", System.Text.Encoding.GetEncoding(28591).GetString(File.ReadAllBytes(signed)))
    End Sub

    <Fact>
    Public Sub DocumentIsSignedInvisibly()
        Dim pfx As String = TestCertificate()
        Dim signed As String = TempFile("invisible.pdf")
        Using pdf = Load(MakeTextPdf(2))
            ' The signature goes on the selected page, 2, and the reload reports page 2.
            pdf.SelectPage(2)
            ' A zero-size box makes the signature invisible: width and height read back as 0.
            Assert.Equal(GdPictureStatus.OK, pdf.GetNativePDF().SignAndCLoseToFile(signed, pfx, "secret", "", "Approved", "Lab", "", 0, 0, 0, 0, "", "", False, False))
        End Using
        Using pdf = Load(signed)
            Dim name = "", reason = "", loc = "", contact = "", sdate = "", friendly = "", issuer = "", subject = ""
            Dim l, t, w, h As Single, page, version As Integer, docValid, certValid As Boolean, nb, na, st As Date
            Dim kind As Eng.SignatureType
            Assert.Equal(GdPictureStatus.OK, pdf.GetNativePDF().GetSignatureInfos(0, name, reason, loc, contact, sdate, l, t, w, h, page, kind, docValid, certValid, friendly, issuer, nb, na, subject, version, st))
            Assert.True(docValid)
            Assert.Equal(2, page)
            Assert.Equal(0.0F, w)
            Assert.Equal(0.0F, h)
            ' With no signer name given, the name reported is the certificate's common name.
            Assert.Equal("PdfTestSigner", name)
        End Using
    End Sub

    ''' <summary>A stamp without signer information (as DigiSignWithStamp passes ShowInformation False)
    ''' is still visible: its red image fills the 220 x 70 box from (60, 130) down and nothing red is outside it.</summary>
    <Fact>
    Public Sub StampWithoutInformationFillsItsBox()
        Dim pfx As String = TestCertificate()
        Dim signed As String = TempFile("stamp.pdf")
        Using pdf = Load(MakeTextPdf(1))
            Dim img As String
            ' The bitmap is one pixel larger than the 220 x 70 box in each direction. The count
            ' below then needs at least 95 percent red inside the box and no red outside it.
            Using bmp As New Bitmap(221, 71)
                Using g = Graphics.FromImage(bmp)
                    g.Clear(Color.Red)
                End Using
                img = pdf.AddImageFromBitmap(bmp, False, False)
            End Using
            ' The image resource's name is passed as the stamp image. The four numbers are left
            ' 60, top 130, width 220, height 70.
            Assert.Equal(GdPictureStatus.OK, pdf.GetNativePDF().SignAndCLoseToFile(signed, pfx, "secret", "Tester", "", "", "", 60, 130, 220, 70, img, "", False, False))
        End Using
        Using pdf = Load(signed)
            Dim name = "", reason = "", loc = "", contact = "", sdate = "", friendly = "", issuer = "", subject = ""
            Dim l, t, w, h As Single, page, version As Integer, docValid, certValid As Boolean, nb, na, st As Date
            Dim kind As Eng.SignatureType
            Assert.Equal(GdPictureStatus.OK, pdf.GetNativePDF().GetSignatureInfos(0, name, reason, loc, contact, sdate, l, t, w, h, page, kind, docValid, certValid, friendly, issuer, nb, na, subject, version, st))
            Assert.True(docValid)
            Assert.Equal(220.0F, w, 1)
            Assert.Equal(70.0F, h, 1)
        End Using
        Using pdf = Load(signed)
            ' The page is 300 x 400 points: at 72 dpi the box is pixels x 60..280, y 270..340.
            Dim id As Integer = pdf.RenderPageToGdPictureImage_Internal(72, True, Imaging.PixelFormat.Format32bppArgb, False)
            Dim bmp As Bitmap = Globals.GdPictureBitmapManager.GetGdiplusBitmap(id)
            Dim inside As Integer = 0, outside As Integer = 0
            For y As Integer = 0 To bmp.Height - 1
                For x As Integer = 0 To bmp.Width - 1
                    Dim px = bmp.GetPixel(x, y)
                    If px.R > 200 AndAlso px.G < 60 AndAlso px.B < 60 Then
                        If x >= 60 AndAlso x < 280 AndAlso y >= 270 AndAlso y < 340 Then inside += 1 Else outside += 1
                    End If
                Next
            Next
            Globals.GdPictureBitmapManager.DisposeImage(id)
            Assert.Equal(0, outside)
            ' 220 * 70 * 95 \ 100 = 14630, which is 95 percent of the box's pixels.
            Assert.True(inside > 220 * 70 * 95 \ 100, inside & " red pixels in the box")
        End Using
    End Sub

    ''' <summary>A self-signed PKCS#12 certificate for CN=PdfTestSigner, password "secret".</summary>
    Private Function TestCertificate() As String
        ' Fixed names in m_Dir mean each call replaces the key, certificate and PKCS#12 file of
        ' the previous one.
        Dim key As String = TempFile("k.pem"), cert As String = TempFile("c.pem"), pfx As String = TempFile("t.pfx")
        ' -x509 makes a self-signed certificate directly. -nodes leaves the key file unencrypted,
        ' so the second command can read it with no passphrase.
        RunOpenSsl("req -x509 -newkey rsa:2048 -keyout """ & key & """ -out """ & cert & """ -days 30 -nodes -subj /CN=PdfTestSigner")
        ' PBE-SHA1-3DES for key and certificate with a SHA-1 MAC replaces OpenSSL 3's default of
        ' AES-256 with PBKDF2, giving the older PKCS#12 form. The password "secret" is what the
        ' signing tests pass.
        RunOpenSsl("pkcs12 -export -inkey """ & key & """ -in """ & cert & """ -out """ & pfx & """ -passout pass:secret -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1")
        Return pfx
    End Function

    Private Shared Sub RunOpenSsl(ByVal args As String)
        ' Redirecting output needs UseShellExecute False. openssl is found on the PATH.
        Dim psi As New ProcessStartInfo("openssl", args) With {.UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True}
        Using p = Process.Start(psi)
            ' Standard error is read to its end before the wait, so the process can finish writing
            ' it. A non-zero exit code then fails the test.
            p.StandardError.ReadToEnd()
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub ErrorPathsGiveTheirStatus()
        Using pdf As New GdPicturePDF()
            ' The same missing file gives PdfCanNotOpenFile through GdPicturePDF and FileNotFound
            ' from the engine, so the wrapper maps the engine's status to its own.
            Assert.Equal(GdPictureStatus.PdfCanNotOpenFile, pdf.LoadFromFile_internal(TempFile("missing.pdf"), False))
            Assert.Equal(GdPictureStatus.FileNotFound, pdf.GetNativePDF().LoadFromFile(TempFile("missing.pdf"), False))
        End Using
        Using pdf = Load(MakeTextPdf(2))
            ' Pages are numbered from 1. Page 3 of a 2-page document and page 0 are both refused,
            ' and the current page stays 1.
            Assert.Equal(GdPictureStatus.InvalidParameter, pdf.SelectPage(3))
            Assert.Equal(GdPictureStatus.InvalidParameter, pdf.DeletePage(0))
            Assert.Equal(1, pdf.GetCurrentPage())
        End Using
    End Sub

    <Fact>
    Public Sub EncryptedSaveWithAnUnknownSchemeFailsAndWritesNothing()
        Dim file As String = TempFile("unknown.pdf")
        Using pdf = Load(MakeTextPdf(1))
            ' An unknown scheme is refused with InvalidParameter before anything is written, so no
            ' file exists afterwards.
            Assert.Equal(GdPictureStatus.InvalidParameter, pdf.SaveToFile_Internal(file, TorsaLio.PdfEncryption.PdfEncryptionUnknown, "user", "owner", True, False, False, False, False, False, False, False, False, False))
        End Using
        Assert.False(IO.File.Exists(file))
    End Sub

    ''' <summary>Bookmark calls with no document report GenericError, not the status kept for an encrypted one.</summary>
    <Fact>
    Public Sub BookmarkCallsWithNoDocument_AreGenericError()
        Using pdf As New GdPicturePDF()
            ' With no document loaded the root id is 0, and GetStat shows the call failed with
            ' GenericError.
            Assert.Equal(0, pdf.GetBookMarkRootID_Internal())
            Assert.Equal(GdPictureStatus.GenericError, pdf.GetStat())
            Assert.Equal(GdPictureStatus.GenericError, pdf.MoveBookMarkUp(1))
        End Using
    End Sub

    ''' <summary>A signature field is told apart from a combo or list box.</summary>
    <Fact>
    Public Sub SignatureFieldIsNotReportedAsAChoice()
        Dim file As String = TempFile("sig.pdf")
        ' The file is written with PdfSharp and holds one field of type /Sig, both widget and
        ' field, listed in /Annots and /Fields.
        Dim doc As New PdfSharp.Pdf.PdfDocument()
        Dim page = doc.AddPage()
        Dim sig As New PdfSharp.Pdf.PdfDictionary(doc)
        sig.Elements.SetName("/Type", "/Annot")
        sig.Elements.SetName("/Subtype", "/Widget")
        sig.Elements.SetName("/FT", "/Sig")
        sig.Elements.SetString("/T", "signature")
        sig.Elements.SetValue("/Rect", New PdfSharp.Pdf.PdfRectangle(New PdfSharp.Drawing.XPoint(20, 20), New PdfSharp.Drawing.XPoint(200, 60)))
        doc.Internals.AddObject(sig)
        sig.Elements.SetReference("/P", page)
        page.Elements.SetValue("/Annots", New PdfSharp.Pdf.PdfArray(doc, sig.Reference))
        Dim form As New PdfSharp.Pdf.PdfDictionary(doc)
        form.Elements.SetValue("/Fields", New PdfSharp.Pdf.PdfArray(doc, sig.Reference))
        doc.Internals.Catalog.Elements.SetValue("/AcroForm", form)
        doc.Save(file)
        Using pdf = Load(file)
            Dim id As Object = Nothing, type As Eng.FormFieldType
            Assert.Equal(GdPictureStatus.OK, pdf.GetNativePDF().GetFormFieldIdByIndex(0, id))
            Assert.Equal(GdPictureStatus.OK, pdf.GetNativePDF().GetFormFieldType(id, type))
            ' GetFormFieldType hands the engine's value on as the public type.
            Assert.NotEqual(PdfFormFieldType.PdfFormFieldTypeChoice, CType(type, PdfFormFieldType))
            Assert.Equal(PdfFormFieldType.PdfFormFieldTypeSignature, CType(type, PdfFormFieldType))
        End Using
    End Sub

    <Fact>
    Public Sub RenderingAPageThatFails_IsReportedAsFailed()
        ' A text page at resolution 0 cannot be rasterized.
        Using pdf = Load(MakeTextPdf(1))
            Dim id As Integer
            ' The fourth argument is the resolution; 72 is passed there in
            ' SingleImageOfAPageIsExtracted. At 0 the call returns InvalidParameter and the id
            ' stays 0, as Dim left it.
            Assert.Equal(GdPictureStatus.InvalidParameter, pdf.GDPDFPLUGRenderPageToGdPictureImageEx(id, False, 1, 0, True, False, RotateFlipType.RotateNoneFlipNone, TorreZoPDFGlobals.PdfRasterDestinationDev.PRDScreen, 0, 0, Imaging.PixelFormat.Format32bppPArgb, False))
            Assert.Equal(0, id)
        End Using
    End Sub
End Class

''' <summary>
''' Pages printed on the printer stand-in (a CUPS queue recording each job as a PDF file), the way
''' cPrinter prints a PDF after its licence check: each page drawn into the printer's Graphics by
''' GDPDFPLUGRenderPageToGraphics at the printer's resolution. The queue names its files itself and
''' other worktrees print too, so the job is the new file of three pages.
''' </summary>
<Collection("Print jobs")>
Public Class PdfPrintTests

    <Fact>
    Public Sub DocumentIsPrinted()
        ' The queue's output directory comes from an environment variable and falls back to a
        ' fixed path when it is unset.
        Dim outDir As String = If(Environment.GetEnvironmentVariable("TORSALIO_PRINTER_OUT"), "/tmp/torsalio-printer")
        ' Files already in the directory are recorded first, so only a file that appears after
        ' printing counts as this job.
        Dim before As New HashSet(Of String)(If(Directory.Exists(outDir), Directory.GetFiles(outDir), New String() {}))
        Dim file As String = Path.Combine(Path.GetTempPath(), "pdfprint_" & Guid.NewGuid().ToString("N") & ".pdf")
        ' The printer's resolution is captured inside the page handler, so the final check can
        ' compare it with the printed image.
        Dim dpi As Single = 0
        Using pdf As New GdPicturePDF()
            Assert.Equal(GdPictureStatus.OK, pdf.NewPDF_Internal(False, False))
            Dim font As String = pdf.AddStandardFont(Eng.PdfStandardFont.PdfStandardFontHelvetica)
            For i As Integer = 1 To 3
                pdf.NewPage(288, 216)
                pdf.DrawText(font, 30, 100, "Printed page " & i)
            Next
            Using job As New Printing.PrintDocument()
                job.PrinterSettings.PrinterName = If(Environment.GetEnvironmentVariable("TORSALIO_PRINTER_QUEUE"), "TorsaLioPDF")
                ' IsValid is False when no printer has the name, so a missing queue fails here,
                ' before anything prints.
                Assert.True(job.PrinterSettings.IsValid)
                ' StandardPrintController prints with no progress dialog.
                job.PrintController = New Printing.StandardPrintController()
                Dim page As Integer = 0
                Dim stat As GdPictureStatus = GdPictureStatus.OK
                ' PrintPage runs once for each page. The counter selects pages 1, 2 and 3 in turn,
                ' and HasMorePages goes False after the last one, so the job has exactly three
                ' pages.
                AddHandler job.PrintPage, Sub(sender, e)
                                              page += 1
                                              pdf.SelectPage(page)
                                              dpi = e.Graphics.DpiX
                                              ' The page is drawn into the printer's Graphics at
                                              ' that Graphics' own horizontal resolution, with the
                                              ' printer as the raster destination.
                                              Dim st = pdf.GDPDFPLUGRenderPageToGraphics(e.Graphics, 1, dpi, True, False, RotateFlipType.RotateNoneFlipNone, TorreZoPDFGlobals.PdfRasterDestinationDev.PRDPrinter, 0, 0)
                                              ' Any status other than OK is remembered after the
                                              ' handler returns. If several pages fail, the last
                                              ' failure is kept.
                                              If st <> GdPictureStatus.OK Then stat = st
                                              e.HasMorePages = page < pdf.GetPageCount()
                                          End Sub
                job.Print()
                Assert.Equal(3, page)
                Assert.Equal(GdPictureStatus.OK, stat)
                ' A printer Graphics reports its device resolution, above the 96 dpi typical of
                ' screens.
                Assert.True(dpi > 100)
            End Using
        End Using
        ' The queue writes the job asynchronously.
        Dim printed As String = Nothing
        ' The file is polled for up to 150 × 200 ms, which is 30 seconds.
        For i As Integer = 1 To 150
            ' A candidate must be new, fully written (ending in %%EOF) and hold exactly three page
            ' objects. "[^s]" keeps /Type /Pages out of the count. Another job with a different
            ' page count is passed over.
            If Directory.Exists(outDir) Then printed = Directory.GetFiles(outDir, "*.pdf").FirstOrDefault(Function(f) Not before.Contains(f) AndAlso IO.File.ReadAllText(f).TrimEnd().EndsWith("%%EOF") AndAlso System.Text.RegularExpressions.Regex.Matches(IO.File.ReadAllText(f), "/Type\s*/Page[^s]").Count = 3)
            If printed IsNot Nothing Then Exit For
            Threading.Thread.Sleep(200)
        Next
        Assert.NotNull(printed)
        Using copy As New GdPicturePDF()
            Assert.Equal(GdPictureStatus.OK, copy.LoadFromFile_internal(printed, False))
            ' Each page is one image at its own size: as many pixels an inch as the printer has dots.
            Dim h, v As Single
            ' The image on the first page has as many pixels per inch as the printer's resolution,
            ' compared after rounding to whole numbers.
            Assert.Equal(GdPictureStatus.OK, copy.GetPageImageResolution(0, h, v))
            Assert.Equal(CDbl(dpi), h, 0)
        End Using
    End Sub

End Class
