Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Xunit
Imports TorsaLio

''' <summary>
''' Print jobs all land in the one stand-in printer queue, so they never run side by side.
''' </summary>
<CollectionDefinition("Print jobs", DisableParallelization:=True)>
Public Class PrintJobsCollection
End Class

''' <summary>
''' Printing through cPrinter to the stand-in printer: a CUPS queue (stubs/printer/setup.sh) that
''' records every job as a PDF file in TORSALIO_PRINTER_OUT (default /tmp/torsalio-printer).
''' </summary>
<Collection("Print jobs")>
Public Class PrintTests
    Implements IDisposable

    ''' <summary>
    ''' The output folder comes from the environment when it is set, and it must already exist: the
    ''' m_Before initializer lists it, and Directory.GetFiles throws on a missing folder.
    ''' </summary>
    Private Shared ReadOnly OutDir As String = If(Environment.GetEnvironmentVariable("TORSALIO_PRINTER_OUT"), "/tmp/torsalio-printer")
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own scratch folder, which
    ''' Dispose deletes.
    ''' </summary>
    Private ReadOnly m_Dir As String = Path.Combine(Path.GetTempPath(), "print-tests-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' This is a snapshot of the PDFs present when the instance is built. PrintedPages and
    ''' DarkCornerOfPrintedPage skip these files, so they only see jobs printed by the current test.
    ''' </summary>
    Private ReadOnly m_Before As New HashSet(Of String)(Directory.GetFiles(OutDir, "*.pdf"))
    Private ReadOnly m_Printer As New TorsaLio.cPrinter()

    Public Sub New()
        Directory.CreateDirectory(m_Dir)
        ' The progress display is switched off on every printer before a test uses it.
        m_Printer.HidePrintProgress = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The printer is released first, then the scratch folder is deleted recursively with
        ' everything the test wrote into it.
        m_Printer.Dispose()
        Directory.Delete(m_Dir, True)
    End Sub

    ''' <summary>Waits for the job printed since the test began and gives its page count.</summary>
    Private Function PrintedPages() As Integer
        ' The job file may appear only after the print call returns, so this polls every 250 ms
        ' for up to 60 s. It returns -1 if no finished new job shows up, which makes the
        ' page-count assertion fail with a visible value.
        Dim limit As Date = Date.Now.AddSeconds(60)
        Do
            For Each f As String In Directory.GetFiles(OutDir, "*.pdf")
                If m_Before.Contains(f) Then Continue For
                ' The file's bytes are read as text so PDF markers can be searched with string
                ' functions.
                Dim content As String = System.Text.Encoding.GetEncoding(28591).GetString(File.ReadAllBytes(f))
                ' A file counts only once it ends in %%EOF, so a half-written job is skipped and
                ' retried next round. The pattern counts page objects, and the [^s] keeps the
                ' /Pages tree node out of the count.
                If content.TrimEnd().EndsWith("%%EOF") Then Return Regex.Matches(content, "/Type\s*/Page[^s]").Count
            Next
            Thread.Sleep(250)
        Loop While Date.Now < limit
        Return -1
    End Function

    ''' <summary>
    ''' Draws a white picture at 100 dpi with a navy block from pixel (10,10), half its width by
    ''' half its height; for example, 400 x 300 gives a 200 x 150 block. It is loaded as JPEG bytes
    ''' into the bitmap manager, and the caller must dispose the returned id.
    ''' </summary>
    Private Shared Function NewImage(width As Integer, height As Integer) As Integer
        Dim bytes As Byte()
        Using bmp As New Bitmap(width, height), ms As New MemoryStream()
            bmp.SetResolution(100, 100)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                g.FillRectangle(Brushes.Navy, 10, 10, width \ 2, height \ 2)
            End Using
            bmp.Save(ms, Imaging.ImageFormat.Jpeg)
            bytes = ms.ToArray()
        End Using
        Dim id As Integer
        ' The assertion stops the test here if loading fails, instead of passing an unset id on to
        ' the printer.
        Assert.Equal(GdPictureStatus.OK, Globals.GdPictureBitmapManager.LoadFromByteArray(id, bytes, False, True, True, False, False, DocumentFormat.DocumentFormatUNKNOWN))
        Return id
    End Function

    ''' <summary>An uncompressed multipage TIFF of gray pages, written by hand (libgdiplus writes no multipage TIFF).</summary>
    Private Shared Function GrayTiff(pages As Integer, w As Integer, h As Integer) As Byte()
        ' The layout is an 8-byte header, then for each page an entry directory followed directly
        ' by that page's pixel bytes.
        Using ms As New MemoryStream(), bw As New BinaryWriter(ms)
            bw.Write(New Byte() {&H49, &H49, 42, 0})
            ' This Int32 is the offset of the first directory: 8, right after the four header
            ' bytes and this value.
            bw.Write(8)
            For p As Integer = 0 To pages - 1
                ' Pixel data starts after the directory, which holds a 2-byte entry count, nine
                ' 12-byte entries and a 4-byte next-directory offset. For the first page that
                ' gives 8 + 2 + 108 + 4 = 122.
                Dim dataAt As Integer = CInt(ms.Position + 2 + 9 * 12 + 4)
                ' Each row is a tag, a field type and a value, and every entry is written with a
                ' count of 1.
                Dim tags As Integer(,) = {{256, 4, w}, {257, 4, h}, {258, 3, 8}, {259, 3, 1}, {262, 3, 1}, {273, 4, dataAt}, {277, 3, 1}, {278, 4, h}, {279, 4, w * h}}
                bw.Write(CShort(9))
                For t As Integer = 0 To 8
                    bw.Write(CShort(tags(t, 0)))
                    bw.Write(CShort(tags(t, 1)))
                    bw.Write(1)
                    ' A type-3 value is written as a short plus a zero short, so every entry stays
                    ' 12 bytes (2 + 2 + 4 + 4).
                    If tags(t, 1) = 3 Then
                        bw.Write(CShort(tags(t, 2)))
                        bw.Write(CShort(0))
                    Else
                        bw.Write(tags(t, 2))
                    End If
                Next
                ' The next directory starts right after this page's pixels, and 0 ends the chain.
                ' For a 64 x 48 page, the first page's link is 122 + 3072 = 3194.
                bw.Write(If(p = pages - 1, 0, dataAt + w * h))
                For i As Integer = 0 To w * h - 1
                    ' Each pixel is one byte. The p * 80 offset makes the pages differ, and values
                    ' wrap at 256.
                    bw.Write(CByte((p * 80 + i) Mod 256))
                Next
            Next
            Return ms.ToArray()
        End Using
    End Function

    <Fact>
    Public Sub PrintsAnImageToThePrinter()
        Dim id As Integer = NewImage(400, 300)
        Try
            m_Printer.SetNativeImage(id)
            m_Printer.PrintImage(True, False)
            Assert.Equal(GdPictureStatus.OK, m_Printer.GetPrinterStat())
            Assert.Equal(1, PrintedPages())
        Finally
            Globals.GdPictureBitmapManager.DisposeImage(id)
        End Try
    End Sub

    <Fact>
    Public Sub PrintsAPageRangeOfAMultipageTiffWithPageEvents()
        Dim file As String = Path.Combine(m_Dir, "three.tif")
        IO.File.WriteAllBytes(file, GrayTiff(3, 64, 48))
        Dim id As Integer
        Assert.Equal(GdPictureStatus.OK, Globals.GdPictureBitmapManager.LoadFromFile(id, file, False, False, False, False, False, DocumentFormat.DocumentFormatTIFF, True, False))
        Dim before As New List(Of String)
        Dim after As New List(Of String)
        ' The lambdas take ByRef parameters to match the event signatures. Before each page they
        ' record the count still left, and after each page they record the page number and that
        ' count.
        AddHandler m_Printer.BeforePrintPage, Sub(ByRef page As Integer, ByRef left As Integer) before.Add("left " & left)
        AddHandler m_Printer.AfterPrintPage, Sub(ByRef page As Integer, ByRef left As Integer) after.Add(page & "/" & left)
        Try
            m_Printer.SetNativeImage(id)
            ' Pages 2 to 3 of three give two printed pages. Before page 2 two pages remain, and
            ' before page 3 one remains. After page 2 the events give 2/1, and after page 3 they
            ' give 3/0.
            m_Printer.SetFromToPage(2, 3)
            m_Printer.PrintImage(False, False)
            Assert.Equal(GdPictureStatus.OK, m_Printer.GetPrinterStat())
            Assert.Equal(2, PrintedPages())
            Assert.Equal({"left 2", "left 1"}, before)
            Assert.Equal({"2/1", "3/0"}, after)
        Finally
            Globals.GdPictureBitmapManager.DisposeImage(id)
        End Try
    End Sub

    <Fact>
    Public Sub PrintsAPdfDocument()
        ' What GdPicturePDF.Print does, without the annotation layer (its licence check).
        Using pdf As New GdPicturePDF()
            Assert.Equal(GdPictureStatus.OK, pdf.NewPDF_Internal(False, False))
            Dim font As String = pdf.AddStandardFont(TorsaLio.Internal.PDF.PdfStandardFont.PdfStandardFontHelvetica)
            ' Each 300 x 400 page carries its own text, so the job should come out as exactly two
            ' pages.
            For i As Integer = 1 To 2
                Assert.Equal(GdPictureStatus.OK, pdf.NewPage(300, 400))
                pdf.SetTextSize(18)
                Assert.Equal(GdPictureStatus.OK, pdf.DrawText(font, 30, 300, "Printed page " & i))
            Next
            m_Printer.PDFMode = True
            m_Printer.RenderFormFields = True
            m_Printer.SetNativePDF(pdf)
            m_Printer.SetFromToPage(1, 2)
            m_Printer.PrintImage(False, False)
            Assert.Equal(GdPictureStatus.OK, m_Printer.GetPrinterStat())
            Assert.Equal(2, PrintedPages())
        End Using
    End Sub

    <Fact>
    Public Sub AnUnknownPrinterIsNotUsed()
        Dim id As Integer = NewImage(100, 100)
        Try
            m_Printer.SetNativeImage(id)
            ' An unknown printer name makes PrintImage2Printer return False. The next line checks
            ' that the default printer was not switched to that name.
            Assert.False(m_Printer.PrintImage2Printer("No such printer", True, False))
            Assert.NotEqual("No such printer", m_Printer.GetDefaultPrinter())
        Finally
            Globals.GdPictureBitmapManager.DisposeImage(id)
        End Try
    End Sub

    ''' <summary>
    ''' Waits for the job printed since the test began on paper of the given size in points, renders its
    ''' page at 72 dpi and gives the top-left corner of its dark pixels.
    ''' </summary>
    Private Function DarkCornerOfPrintedPage(ByVal widthPt As Integer, ByVal heightPt As Integer) As Point
        ' This uses the same 60 s polling with 250 ms pauses as PrintedPages.
        Dim limit As Date = Date.Now.AddSeconds(60)
        Do
            For Each f As String In Directory.GetFiles(OutDir, "*.pdf")
                If m_Before.Contains(f) Then Continue For
                Dim content As String = System.Text.Encoding.GetEncoding(28591).GetString(File.ReadAllBytes(f))
                ' A file is taken only if it is complete and its MediaBox text matches the given
                ' paper exactly, spacing included. Jobs on other paper sizes from the same test
                ' are ignored.
                If Not content.Contains("/MediaBox [0 0 " & widthPt & " " & heightPt & "]") OrElse Not content.TrimEnd().EndsWith("%%EOF") Then Continue For
                Using pdf As New GdPicturePDF()
                    Assert.Equal(GdPictureStatus.OK, pdf.LoadFromFile_internal(f, False))
                    ' Rendering at 72 dpi makes one pixel one point, so callers can compare
                    ' against inches times 72.
                    Dim id As Integer = pdf.RenderPageToGdPictureImage_Internal(72, False, Imaging.PixelFormat.Format32bppArgb, False)
                    Dim page As Bitmap = Globals.GdPictureBitmapManager.GetGdiplusBitmap(id)
                    ' The corner starts at the page size, so a page with no dark pixel returns
                    ' (Width, Height) and fails the callers' range checks.
                    Dim corner As New Point(page.Width, page.Height)
                    For y As Integer = 0 To page.Height - 1
                        For x As Integer = 0 To page.Width - 1
                            ' A brightness below 0.3 picks up the navy block but not the white
                            ' background.
                            If page.GetPixel(x, y).GetBrightness() < 0.3 Then corner = New Point(Math.Min(corner.X, x), Math.Min(corner.Y, y))
                        Next
                    Next
                    Globals.GdPictureBitmapManager.DisposeImage(id)
                    ' Only the first matching finished file is rendered.
                    Return corner
                End Using
            Next
            Thread.Sleep(250)
        Loop While Date.Now < limit
        Return Point.Empty
    End Function

    ''' <summary>
    ''' Printing by size at the default alignment puts the image where the caller asks: 1 in from the
    ''' left and 0.5 in from the top, 2 in square, so its navy block (0.1 in into the image) starts at
    ''' 1.1 in x 0.6 in, 79 x 43 pixels at 72 dpi. Both libraries' printers, on paper of sizes no other
    ''' job uses.
    ''' </summary>
    <Fact>
    Public Sub PrintingBySizeAtTheDefaultAlignmentKeepsTheGivenPlace()
        Dim id As Integer = NewImage(200, 200)
        Try
            m_Printer.SetNativeImage(id)
            ' Paper of 4.1 x 3.1 in is 295.2 x 223.2 pt, which is looked for as 295 x 223.
            m_Printer.SetUserPaperSize(4.1, 3.1)
            m_Printer.PrintImageBySize(1, 0.5, 2, 2, False)
            Assert.Equal(GdPictureStatus.OK, m_Printer.GetPrinterStat())
            Dim corner As Point = DarkCornerOfPrintedPage(295, 223)
            ' The expected corner is 1.1 x 72 = 79.2 and 0.6 x 72 = 43.2; each range allows one
            ' pixel either side.
            Assert.InRange(corner.X, 78, 80)
            Assert.InRange(corner.Y, 42, 44)
        Finally
            Globals.GdPictureBitmapManager.DisposeImage(id)
        End Try
        ' This is the same picture as NewImage(200, 200), saved to a file and loaded through
        ' TorreZo.modMain for the second printer.
        Dim file As String = Path.Combine(m_Dir, "page.jpg")
        Using bmp As New Bitmap(200, 200)
            bmp.SetResolution(100, 100)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                g.FillRectangle(Brushes.Navy, 10, 10, 100, 100)
            End Using
            bmp.Save(file, Imaging.ImageFormat.Jpeg)
        End Using
        Dim nImage As Integer
        Assert.Equal(GdPictureStatus.OK, TorreZo.modMain.LoadFromFile(nImage, file, False, False, True, Nothing, True))
        Dim oPrinter As New TorreZo.cPrinter()
        oPrinter.HidePrintProgress = True
        ' A width of 4.2 in is 302.4 pt, looked for as 302, so this job is told apart from the
        ' first one at 295.
        oPrinter.SetUserPaperSize(4.2, 3.1)
        oPrinter.PrintImageBySize(nImage, 1, 0.5, 2, 2)
        Assert.Equal(GdPictureStatus.OK, oPrinter.GetPrinterStat())
        TorreZo.modMain.DisposeImage(nImage)
        Dim corner003 As Point = DarkCornerOfPrintedPage(302, 223)
        Assert.InRange(corner003.X, 78, 80)
        Assert.InRange(corner003.Y, 42, 44)
    End Sub
End Class
