Option Strict Off
Option Explicit On

Imports System.Text.RegularExpressions
Imports System.Threading
Imports TorreZo

''' <summary>
''' Print jobs all land in the one stand-in printer queue, so they never run side by side.
''' </summary>
<CollectionDefinition("TorreZo print jobs", DisableParallelization:=True)>
Public Class TorreZoPrintJobsCollection
End Class

''' <summary>
''' The library's printing and tag jobs (the imaging class's print and tag calls and the viewer's
''' printer run no licence check of their own). Printing goes to the stand-in printer: a CUPS
''' queue (stubs/printer/setup.sh) that records every job as a PDF file in TORSALIO_PRINTER_OUT
''' (default /tmp/torsalio-printer).
''' </summary>
<Collection("TorreZo print jobs")>
Public Class TorreZoJobsTests
    Implements IDisposable

    Private Shared ReadOnly PrinterOut As String = If(Environment.GetEnvironmentVariable("TORSALIO_PRINTER_OUT"), "/tmp/torsalio-printer")
    Private Shared ReadOnly PrinterQueue As String = If(Environment.GetEnvironmentVariable("TORSALIO_PRINTER_QUEUE"), "TorsaLioPDF")
    Private ReadOnly m_Dir As String = Path.Combine(Path.GetTempPath(), "torrezo_jobs_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_Before As New HashSet(Of String)(Directory.GetFiles(PrinterOut, "*.pdf"))

    Public Sub New()
        Directory.CreateDirectory(m_Dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(m_Dir, True)
        Catch
        End Try
    End Sub

    ''' <summary>A 40 x 30 white image of the store with a red square at (0, 0)-(9, 9), loaded from a file.</summary>
    Private Function MarkedImage() As Integer
        Dim sFile As String = Path.Combine(m_Dir, Guid.NewGuid().ToString("N") & ".png")
        Using bmp As New Bitmap(40, 30, Imaging.PixelFormat.Format24bppRgb)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                g.FillRectangle(Brushes.Red, 0, 0, 10, 10)
            End Using
            bmp.Save(sFile, Imaging.ImageFormat.Png)
        End Using
        Dim nImage As Integer
        Assert.Equal(TorreZoStatus.OK, modMain.LoadFromFile(nImage, sFile, False, False, True, Nothing, True))
        Return nImage
    End Function

    ''' <summary>
    ''' Waits for the printer stand-in to record the job on paper of the given size in points (the
    ''' queue names every job "Untitled", so the paper tells the test's job apart) and gives its PDF text.
    ''' </summary>
    Private Function PrintedJob(ByVal nWidthPt As Integer, ByVal nHeightPt As Integer) As String
        Dim limit As Date = Date.Now.AddSeconds(60)
        Do
            For Each sFile As String In Directory.GetFiles(PrinterOut, "*.pdf")
                If m_Before.Contains(sFile) Then Continue For
                Dim sContent As String = Text.Encoding.GetEncoding(28591).GetString(File.ReadAllBytes(sFile))
                If sContent.Contains("/MediaBox [0 0 " & nWidthPt & " " & nHeightPt & "]") AndAlso sContent.TrimEnd().EndsWith("%%EOF") Then Return sContent
            Next
            Thread.Sleep(200)
        Loop While Date.Now < limit
        Return ""
    End Function

    Private Shared Function PageCount(ByVal sPdf As String) As Integer
        Return Regex.Matches(sPdf, "/Type\s*/Page[^s]").Count
    End Function

    <Fact>
    Public Sub ImagingPrintsAnImageToThePrinter()
        Dim nImage As Integer = MarkedImage()
        Dim oImaging As New TorreZoImaging
        oImaging.PrintSetShowPrintingProgress(False)
        Assert.True(oImaging.PrintSetActivePrinter(PrinterQueue))
        oImaging.PrintSetUserPaperSize(3.1, 2.1)
        oImaging.PrintFit(nImage)
        Assert.Equal(TorreZoStatus.OK, oImaging.PrintGetStat())
        Dim sPdf As String = PrintedJob(223, 151)
        Assert.Equal(1, PageCount(sPdf))
        ' The page carries a colour image (the queue writes it inline).
        Assert.Contains("/ImageC", sPdf)
        modMain.DisposeImage(nImage)
    End Sub

    <Fact>
    Public Sub ViewerPrintsEachPageOfTheShownDocument()
        ' A 2-page TIFF (libgdiplus writes no multipage file): 40 x 30 pixels of 8-bit grey, one
        ' strip each, shaded from left to right.
        Dim sFile As String = Path.Combine(m_Dir, "viewer.tif")
        Using oWriter As New BinaryWriter(File.Create(sFile))
            oWriter.Write(New Byte() {73, 73, 42, 0})
            oWriter.Write(8)
            For nPage As Integer = 0 To 1
                Dim nPixels As Integer = CInt(oWriter.BaseStream.Position) + 2 + 8 * 12 + 4
                oWriter.Write(CShort(8))
                For Each arEntry As Integer() In {({256, 3, 40}), ({257, 3, 30}), ({258, 3, 8}), ({259, 3, 1}), ({262, 3, 1}), ({273, 4, nPixels}), ({278, 3, 30}), ({279, 4, 1200})}
                    oWriter.Write(CShort(arEntry(0))) : oWriter.Write(CShort(arEntry(1))) : oWriter.Write(1) : oWriter.Write(arEntry(2))
                Next
                oWriter.Write(If(nPage = 0, nPixels + 1200, 0))
                oWriter.Write(Enumerable.Range(0, 1200).Select(Function(i) CByte(i Mod 40 * 6 + nPage)).ToArray())
            Next
        End Using
        Dim arEvents As New List(Of String)
        Using oForm As New System.Windows.Forms.Form With {.ClientSize = New System.Drawing.Size(200, 150)}
            Dim oViewer As New GdViewer With {.Dock = System.Windows.Forms.DockStyle.Fill}
            oForm.Controls.Add(oViewer)
            oForm.Show()
            AddHandler oViewer.BeforePrintPage, Sub(nPage As Integer, nLeft As Integer) arEvents.Add("before, left " & nLeft)
            AddHandler oViewer.AfterPrintPage, Sub(nPage As Integer, nLeft As Integer) arEvents.Add("after " & nPage & "/" & nLeft)
            Dim nFlags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
            ' DisplayFromFile runs the viewer licence check, then this routine.
            GetType(GdViewer).GetMethod("DisplayFromImageFile", nFlags).Invoke(oViewer, New Object() {sFile, False})
            Assert.Equal(2, oViewer.PageCount)
            ' The viewer prints on the default printer, the stand-in queue, here on paper of a size
            ' no other job uses and without a progress window.
            Dim oPrinter As cPrinter = CType(GetType(GdViewer).GetProperty("m_Printer", nFlags).GetValue(oViewer), cPrinter)
            oPrinter.HidePrintProgress = True
            oPrinter.SetUserPaperSize(4.4, 3.3)
            oViewer.Print()
            oViewer.CloseDocument()
        End Using
        Assert.Equal(2, PageCount(PrintedJob(316, 237)))
        Assert.Equal({"before, left 2", "after 1/1", "before, left 1", "after 2/0"}, arEvents)
    End Sub

    ''' <summary>The tags of an image by ID, their values as the library gives them as text.</summary>
    Private Shared Function TagsOf(ByVal oImaging As TorreZoImaging, ByVal nImage As Integer) As Dictionary(Of Tags, String)
        Dim arFound As New Dictionary(Of Tags, String)
        For nTag As Integer = 1 To oImaging.TagCount(nImage)
            arFound(oImaging.TagGetID(nImage, nTag)) = oImaging.TagGetValueString(nImage, nTag).Trim(" "c, ChrW(0))
        Next
        Return arFound
    End Function

    <Fact>
    Public Sub TagsAreWrittenAndReadBack()
        Dim nImage As Integer = MarkedImage()
        Dim oImaging As New TorreZoImaging
        Assert.Equal(TorreZoStatus.OK, oImaging.TagSetValueString(nImage, Tags.TagArtist, TagType.TagTypeASCII, "Jane Roe"))
        Assert.Equal(TorreZoStatus.OK, oImaging.TagSetValueString(nImage, Tags.TagOrientation, TagType.TagTypeShort, "6"))
        Assert.Equal(TorreZoStatus.OK, oImaging.TagSetValueString(nImage, Tags.TagXResolution, TagType.TagTypeRational, "300/1"))
        Dim arTags As Dictionary(Of Tags, String) = TagsOf(oImaging, nImage)
        Assert.Equal("Jane Roe", arTags(Tags.TagArtist))
        Assert.Equal("6", arTags(Tags.TagOrientation))
        Assert.Equal("300", arTags(Tags.TagXResolution))
        ' Each tag keeps the type it was given.
        For nTag As Integer = 1 To oImaging.TagCount(nImage)
            If oImaging.TagGetID(nImage, nTag) = Tags.TagXResolution Then Assert.Equal(TagType.TagTypeRational, oImaging.TagGetType(nImage, nTag))
            If oImaging.TagGetID(nImage, nTag) = Tags.TagOrientation Then Assert.Equal(TagType.TagTypeShort, oImaging.TagGetType(nImage, nTag))
        Next

        ' The ASCII tag goes into the file with the image.
        Dim sFile As String = Path.Combine(m_Dir, "tagged.tif")
        Assert.Equal(TorreZoStatus.OK, modMain.SaveAsTIFFGdip(nImage, sFile, modGdiPlus.GdipTiffCompression.GdipTiffCompressionNone))
        modMain.DisposeImage(nImage)
        Dim nLoaded As Integer
        Assert.Equal(TorreZoStatus.OK, modMain.LoadFromFile(nLoaded, sFile, False, False, True, Nothing, True))
        Assert.Equal("Jane Roe", TagsOf(oImaging, nLoaded)(Tags.TagArtist))

        Dim nArtist As Integer = 1
        While oImaging.TagGetID(nLoaded, nArtist) <> Tags.TagArtist
            nArtist += 1
        End While
        Assert.Equal(TagType.TagTypeASCII, oImaging.TagGetType(nLoaded, nArtist))
        Dim nCount As Integer = oImaging.TagCount(nLoaded)
        Assert.Equal(TorreZoStatus.OK, oImaging.TagDelete(nLoaded, nArtist))
        Assert.Equal(nCount - 1, oImaging.TagCount(nLoaded))
        Assert.False(TagsOf(oImaging, nLoaded).ContainsKey(Tags.TagArtist))
        modMain.DisposeImage(nLoaded)
    End Sub

    ''' <summary>A rational written without a denominator (as 300 for 300/1) is read back as that value.</summary>
    <Fact>
    Public Sub RationalWithoutDenominatorIsReadBack()
        Dim nImage As Integer = MarkedImage()
        Dim oImaging As New TorreZoImaging
        Assert.Equal(TorreZoStatus.OK, oImaging.TagSetValueString(nImage, Tags.TagYResolution, TagType.TagTypeRational, "300"))
        Assert.Equal("300", TagsOf(oImaging, nImage)(Tags.TagYResolution))
        modMain.DisposeImage(nImage)
    End Sub

    ''' <summary>A profile that cannot be embedded is reported and leaves the file as it was.</summary>
    <Fact>
    Public Sub ProfileThatCannotBeEmbeddedIsReported()
        LicenceMessage.AnswerWhenShown()
        Dim nImage As Integer = MarkedImage()
        Dim sFile As String = Path.Combine(m_Dir, "profiled.png"), sProfile As String = Path.Combine(m_Dir, "empty.icc")
        Assert.Equal(TorreZoStatus.OK, modMain.SaveAsPNG(nImage, sFile))
        modMain.DisposeImage(nImage)
        File.WriteAllBytes(sProfile, New Byte() {})
        Dim arBefore As Byte() = File.ReadAllBytes(sFile)
        Assert.Equal(TorreZoStatus.GenericError, New TorreZoImaging().ICCAddProfileToFile(sFile, sProfile))
        Assert.Equal(arBefore, File.ReadAllBytes(sFile))
    End Sub

    ''' <summary>The closer template of an image file is found through the ICM lookup as through the plain one.</summary>
    <Fact>
    Public Sub CloserTemplateOfAFileIsFoundWithIcm()
        LicenceMessage.AnswerWhenShown()
        Dim nImage As Integer = MarkedImage()
        Dim oImaging As New TorreZoImaging
        Dim nTemplate As Integer = oImaging.ADRCreateTemplateFromGdPictureImage(nImage)
        Dim sFile As String = Path.Combine(m_Dir, "adr.png")
        Assert.Equal(TorreZoStatus.OK, modMain.SaveAsPNG(nImage, sFile))
        modMain.DisposeImage(nImage)
        Assert.Equal(nTemplate, oImaging.ADRGetCloserTemplateForFile(sFile))
        Assert.Equal(nTemplate, oImaging.ADRGetCloserTemplateForFileICM(sFile))
    End Sub

    ''' <summary>Releasing all images ends also when an image keeps its GDI+ image on release.</summary>
    <Fact>
    Public Sub DisposeAllImagesEndsWithAKeptImage()
        Dim nImage As Integer = MarkedImage()
        modMain.ForceKeepGdipFlateImageSrc(nImage, True)
        Dim oRelease As New Thread(AddressOf modMain.DisposeAllImages) With {.IsBackground = True}
        oRelease.Start()
        Assert.True(oRelease.Join(20000))
        Assert.Equal(TorreZoStatus.InvalidParameter, modMain.DisposeImage(nImage))
    End Sub

    ''' <summary>A multi-page TIFF whose only page was deleted, so no page is selected, takes a new image whole.</summary>
    <Fact>
    Public Sub MultiPageTiffWithNoPageSelectedIsUpdatedWhole()
        Dim nTiff As Integer, oColour As Color
        Assert.Equal(TorreZoStatus.OK, modMain.TiffCreateFromImage(MarkedImage(), nTiff))
        Assert.Equal(TorreZoStatus.OK, modMain.TiffDeletePage(nTiff, 1))
        Assert.Equal(nTiff, modMain.UpdateGdPictureImage(nTiff, MarkedImage()))
        Assert.Equal(TorreZoStatus.OK, modMain.GetPixelColor(nTiff, 5, 5, oColour))
        Assert.Equal(Color.Red.ToArgb, oColour.ToArgb)
        modMain.DisposeImage(nTiff)
    End Sub

    ''' <summary>
    ''' A JPEG whose APP13 (Photoshop 8BIM resource 0x0404) holds an IPTC caption: the caption's
    ''' bytes are handed back in the caller's array.
    ''' </summary>
    <Fact>
    Public Sub IptcBytesOfACaptionFillTheCallersArray()
        Dim arJpeg() As Byte
        Using oStream As New MemoryStream(), bmp As New Bitmap(8, 8)
            bmp.Save(oStream, Imaging.ImageFormat.Jpeg)
            arJpeg = oStream.ToArray()
        End Using
        Dim arCaption() As Byte = Text.Encoding.ASCII.GetBytes("Harbour at dawn")
        Dim arIptc As New List(Of Byte) From {&H1C, 2, &H78, 0, CByte(arCaption.Length)}
        arIptc.AddRange(arCaption)
        If arIptc.Count Mod 2 = 1 Then arIptc.Add(0)
        Dim arBody As New List(Of Byte)(Text.Encoding.ASCII.GetBytes("Photoshop 3.0" & Chr(0) & "8BIM"))
        arBody.AddRange(New Byte() {4, 4, 0, 0, 0, 0, 0, CByte(arIptc.Count)})
        arBody.AddRange(arIptc)
        Dim arFile As New List(Of Byte) From {arJpeg(0), arJpeg(1), &HFF, &HED, 0, CByte(arBody.Count + 2)}
        arFile.AddRange(arBody)
        arFile.AddRange(arJpeg.Skip(2))
        Dim sFile As String = Path.Combine(m_Dir, "iptc.jpg")
        File.WriteAllBytes(sFile, arFile.ToArray())
        Dim nImage As Integer
        Assert.Equal(TorreZoStatus.OK, modMain.LoadFromFile(nImage, sFile, False, False, True, Nothing, True))
        Dim oImaging As New TorreZoImaging
        Dim arData() As Byte = Nothing
        oImaging.IPTCGetValueBytes(nImage, 1, arData)
        Assert.Equal(TorreZoStatus.OK, oImaging.GetStat())
        Assert.NotNull(arData)
        Assert.Equal("Harbour at dawn", Text.Encoding.ASCII.GetString(arData).TrimEnd(Chr(0)))
        modMain.DisposeImage(nImage)
    End Sub

    ''' <summary>
    ''' An image's profile exported over an existing longer file leaves the file holding the
    ''' profile alone, with nothing of the old file after it.
    ''' </summary>
    <Fact>
    Public Sub IccProfileExportedOverALongerFileIsAloneInIt()
        LicenceMessage.AnswerWhenShown()
        Dim nImage As Integer = MarkedImage()
        Dim arProfile(131) As Byte
        arProfile(3) = 132 : arProfile(8) = 2 : arProfile(9) = &H10
        Array.Copy(Text.Encoding.ASCII.GetBytes("mntrRGB XYZ acsp"), 0, arProfile, 12, 16)
        Dim sProfile As String = Path.Combine(m_Dir, "p.icc"), sOut As String = Path.Combine(m_Dir, "out.icc")
        File.WriteAllBytes(sProfile, arProfile)
        Dim oImaging As New TorreZoImaging
        Assert.Equal(TorreZoStatus.OK, oImaging.ICCAddFromFile(nImage, sProfile))
        File.WriteAllBytes(sOut, Enumerable.Repeat(CByte(&HAA), 1000).ToArray())
        Assert.Equal(TorreZoStatus.OK, oImaging.ICCExportToFile(nImage, sOut))
        Assert.Equal(arProfile, File.ReadAllBytes(sOut))
        modMain.DisposeImage(nImage)
    End Sub
End Class
