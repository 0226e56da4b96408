Option Strict Off
Option Explicit On

Imports GdPictureStatus = TorreZo.GdPictureStatus
Imports TiffCompression = TorreZo.TiffCompression

''' <summary>
''' Bitonal pages in multipage TIFF files, and tags with ids above 0x7FFF read back from saved
''' files. The multipage TIFF calls show the licence box, so those tests start behind them in the
''' image store, as ImagingJobsTests does.
''' </summary>
Public Class TiffTagTests
    Inherits ImageStoreTest

    ''' <summary>
    ''' A 641 x 850 page of one colour with a black box at x, y (100 x 100), as an image id; 1 bpp
    ''' when bitonal.
    ''' </summary>
    Private Function NewPage(ByVal back As Color, ByVal x As Integer, ByVal y As Integer, ByVal bitonal As Boolean) As Integer
        ' The page is drawn at 24 bpp in GDI+ and only then handed to the imaging class, so each
        ' page starts in colour and becomes bitonal only by conversion.
        Using bmp As New Bitmap(641, 850, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(back)
                ' The box covers x to x + 99 and y to y + 99; the farthest box used, at 530, 740,
                ' ends at 630 and 840, inside 641 x 850.
                g.FillRectangle(Brushes.Black, x, y, 100, 100)
            End Using
            Dim id As Integer = Track(m_Img.CreateGdPictureImageFromBitmap(bmp))
            If bitonal Then
                Assert.Equal(GdPictureStatus.OK, m_Img.ConvertTo1Bpp(id))
                Assert.Equal(1, m_Img.GetBitDepth(id))
            End If
            Return id
        End Using
    End Function

    Private Sub Append(ByVal mp As Integer, ByVal page As Integer)
        Dim n As Integer
        GdPictureBitmapManager.TiffGetPageCount(mp, n)
        ' Inserting at count + 1 appends: with two pages in the document the new one goes in at
        ' position 3.
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.TiffInsertPageFromImage(mp, n + 1, page))
    End Sub

    ''' <summary>What tiffinfo says of a file, one line per field.</summary>
    Private Shared Function TiffInfo(ByVal file As String) As String
        ' The path is quoted so a temp path with spaces stays one argument; shell execution is off
        ' so the output can be redirected.
        Dim psi As New ProcessStartInfo("tiffinfo", """" & file & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(psi)
            ' The output is read to its end before waiting, so the child never blocks on a full
            ' pipe while this side waits for it to exit.
            Dim s As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return s
        End Using
    End Function

    ''' <summary>
    ''' Samples one row, y + 50, at three points: 5 pixels left of the box, inside it, and 5 pixels
    ''' right of it; for x = 10 those are 5, 60 and 115.
    ''' </summary>
    Private Shared Sub AssertPage(ByVal img As Image, ByVal page As Integer, ByVal back As Color, ByVal x As Integer, ByVal y As Integer)
        ' SelectActiveFrame switches the same Image object to that page, so the cast Bitmap reads
        ' that page's pixels.
        img.SelectActiveFrame(FrameDimension.Page, page)
        Dim bmp As Bitmap = CType(img, Bitmap)
        Assert.Equal(New System.Drawing.Size(641, 850), bmp.Size)
        Assert.Equal(back.ToArgb(), bmp.GetPixel(x - 5, y + 50).ToArgb())
        Assert.Equal(Color.Black.ToArgb(), bmp.GetPixel(x + 50, y + 50).ToArgb())
        Assert.Equal(back.ToArgb(), bmp.GetPixel(x + 105, y + 50).ToArgb())
    End Sub

    <Fact>
    Public Sub MultipageTiff_OfThreeBitonalPages_IsSavedAsG4WithEveryPage()
        Dim mp As Integer
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.TiffCreateFromImage(NewPage(Color.White, 10, 10, True), mp))
        Track(mp)
        Append(mp, NewPage(Color.White, 300, 400, True))
        Append(mp, NewPage(Color.White, 530, 740, True))
        Dim p As String = Path.Combine(m_Dir, "g4.tif")
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.SaveAsMultiPageTiffFile(mp, p, TiffCompression.TiffCompressionCCITT4, 90))
        GdPictureBitmapManager.DisposeImage(mp)
        Dim info As String = TiffInfo(p)
        ' Splitting on a phrase gives one more part than it has matches, so 4 parts mean three
        ' pages described as Group 4.
        Assert.Equal(3, info.Split(New String() {"CCITT Group 4"}, StringSplitOptions.None).Length - 1)
        Assert.Equal(3, info.Split(New String() {"Bits/Sample: 1"}, StringSplitOptions.None).Length - 1)
        Using img As Image = Image.FromFile(p)
            Assert.Equal(3, img.GetFrameCount(FrameDimension.Page))
            AssertPage(img, 0, Color.White, 10, 10)
            AssertPage(img, 1, Color.White, 300, 400)
            AssertPage(img, 2, Color.White, 530, 740)
        End Using
    End Sub

    <Fact>
    Public Sub MultipageTiff_BitonalPageAppendedToAColourOne_IsSaved()
        Dim mp As Integer
        ' The first page is not converted, so a bitonal page is appended to a colour one; LZW is
        ' lossless, so AssertPage can compare exact ARGB values.
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.TiffCreateFromImage(NewPage(Color.Red, 10, 10, False), mp))
        Track(mp)
        Append(mp, NewPage(Color.White, 300, 400, True))
        Dim p As String = Path.Combine(m_Dir, "mixed.tif")
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.SaveAsMultiPageTiffFile(mp, p, TiffCompression.TiffCompressionLZW, 90))
        Using img As Image = Image.FromFile(p)
            Assert.Equal(2, img.GetFrameCount(FrameDimension.Page))
            AssertPage(img, 0, Color.Red, 10, 10)
            AssertPage(img, 1, Color.White, 300, 400)
        End Using
    End Sub

    <Fact>
    Public Sub MultipageTiff_WrittenPageByPage_KeepsEachPageUpright()
        Dim first As Integer = NewPage(Color.White, 10, 10, True), p As String = Path.Combine(m_Dir, "bypage.tif")
        ' The first page's id names the open file in the calls that follow, and the file is read
        ' only after CloseMultiTiff.
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.SaveAsMultiPageTiff(first, p, TiffCompression.TiffCompressionCCITT4, 90))
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.AddImageToMultiTiff(first, NewPage(Color.White, 530, 740, True)))
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.CloseMultiTiff(first))
        Using img As Image = Image.FromFile(p)
            Assert.Equal(2, img.GetFrameCount(FrameDimension.Page))
            AssertPage(img, 0, Color.White, 10, 10)
            AssertPage(img, 1, Color.White, 530, 740)
        End Using
    End Sub

    ''' <summary>An image id that was never created is refused by append, insert and create alike.</summary>
    <Fact>
    Public Sub MultipageTiff_PageOfAnUnknownId_IsRefused()
        Dim mp As Integer, p As String = Path.Combine(m_Dir, "three.tif")
        ' A three-page file with a colour page between two bitonal ones is written first, so the
        ' refused calls below have a real document to leave untouched.
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.TiffCreateFromImage(NewPage(Color.White, 10, 10, True), mp))
        Track(mp)
        Append(mp, NewPage(Color.Red, 300, 400, False))
        Append(mp, NewPage(Color.White, 530, 740, True))
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.SaveAsMultiPageTiffFile(mp, p, TiffCompression.TiffCompressionLZW, 90))
        GdPictureBitmapManager.DisposeImage(mp)
        ' The bytes are kept so the end of the test can show that no refused call changed the
        ' file.
        Dim before As Byte() = File.ReadAllBytes(p)
        LicenceMessage.AnswerWhenShown()
        ' 999999 is an id that no call in this test has created.
        Dim opened As Integer = Track(m_Img.TiffCreateMultiPageFromFile(p, True)), unknown As Integer = 999999
        Assert.Equal(GdPictureStatus.InvalidParameter, m_Img.TiffAppendPageFromGdPictureImage(opened, unknown))
        Assert.Equal(GdPictureStatus.InvalidParameter, m_Img.TiffInsertPageFromGdPictureImage(opened, 2, unknown))
        ' The create call returns an id rather than a status, so its failure shows as 0 and its
        ' status is read through GetStat.
        Assert.Equal(0, m_Img.TiffCreateMultiPageFromGdPictureImage(unknown))
        Assert.Equal(GdPictureStatus.InvalidParameter, m_Img.GetStat())
        Assert.Equal(3, m_Img.TiffGetPageCount(opened))
        Assert.Equal(before, File.ReadAllBytes(p))
    End Sub

    ''' <summary>
    ''' A three-page TIFF or GIF saved into a folder that does not exist gives CanNotCreateFile and no
    ''' file, and the process goes on: the same TIFF then saves where the folder exists.
    ''' </summary>
    <Fact>
    Public Sub MultipageSave_IntoAMissingFolder_ReturnsCanNotCreateFile()
        LicenceMessage.AnswerWhenShown()
        ' Each document starts from one page and gets Lime then Blue in the loop, so each holds
        ' three pages and the last is Blue.
        Dim tif As Integer = Track(m_Img.TiffCreateMultiPageFromGdPictureImage(NewPage(Color.White, 10, 10, True)))
        Dim gif As Integer = Track(m_Img.GifCreateMultiFrameFromGdPictureImage(NewPage(Color.Red, 10, 10, False)))
        For Each back As Color In {Color.Lime, Color.Blue}
            Assert.Equal(GdPictureStatus.OK, m_Img.TiffAppendPageFromGdPictureImage(tif, NewPage(back, 530, 740, False)))
            Assert.Equal(GdPictureStatus.OK, m_Img.GifAppendFrameFromGdPictureImage(gif, NewPage(back, 530, 740, False)))
        Next
        Dim missing As String = Path.Combine(m_Dir, "no_such_folder"), p As String = Path.Combine(m_Dir, "s3.tif")
        Assert.Equal(GdPictureStatus.CanNotCreateFile, m_Img.TiffSaveMultiPageToFile(tif, Path.Combine(missing, "s3.tif"), TiffCompression.TiffCompressionLZW))
        ' GetStat holds the same status as the failed save returned.
        Assert.Equal(GdPictureStatus.CanNotCreateFile, m_Img.GetStat())
        Assert.Equal(GdPictureStatus.CanNotCreateFile, m_Img.GifSaveMultiFrameToFile(gif, Path.Combine(missing, "s3.gif")))
        Assert.Equal(GdPictureStatus.CanNotCreateFile, m_Img.GetStat())
        ' The failing saves do not create the missing folder.
        Assert.False(Directory.Exists(missing))
        ' The same TIFF id still saves after both failures, so a failed save leaves the document
        ' usable.
        Assert.Equal(GdPictureStatus.OK, m_Img.TiffSaveMultiPageToFile(tif, p, TiffCompression.TiffCompressionLZW))
        Using img As Image = Image.FromFile(p)
            Assert.Equal(3, img.GetFrameCount(FrameDimension.Page))
            ' Page index 2 is the third page, the Blue one appended last.
            AssertPage(img, 2, Color.Blue, 530, 740)
        End Using
    End Sub

    ''' <summary>Copyright (tag 33432) set on an image is found by its id in the file saved from it.</summary>
    <Theory>
    <InlineData("jpg")>
    <InlineData("tif")>
    Public Sub Copyright_OfALoadedFile_IsFoundByItsId(ByVal ext As String)
        ' The page is left in colour, so the same page can be saved both as JPEG and as LZW TIFF.
        Dim id As Integer = NewPage(Color.Red, 10, 10, False), p As String = Path.Combine(m_Dir, "c." & ext)
        Assert.Equal(GdPictureStatus.OK, m_Img.TagSetValueString(id, TorreZo.Tags.TagCopyright, TorreZo.TagType.TagTypeASCII, "ACME 2026"))
        If ext = "jpg" Then
            Assert.Equal(GdPictureStatus.OK, m_Img.SaveAsJPEG(id, p))
        Else
            Assert.Equal(GdPictureStatus.OK, m_Img.SaveAsTIFF(id, p, TiffCompression.TiffCompressionLZW))
        End If
        Dim loaded As Integer = Track(m_Img.CreateGdPictureImageFromFile(p))
        ' The tag is looked up by its id in the loaded image rather than assumed at a position; a
        ' positive result means it was found.
        Dim copyright As Integer = FindTag(loaded, TorreZo.Tags.TagCopyright)
        Assert.True(copyright > 0)
        ' Only the start is compared, so anything the format keeps after the text does not fail
        ' the test.
        Assert.StartsWith("ACME 2026", m_Img.TagGetValueString(loaded, copyright))
    End Sub

    ''' <summary>A Rational and a Long tag need a buffer the size of their data, which their length gives in bytes.</summary>
    <Fact>
    Public Sub RationalAndLongTags_BufferSizeIsTheirDataSize()
        Dim id As Integer = NewPage(Color.White, 10, 10, False)
        ' Eight bytes for the Rational and four from BitConverter for the Long; these lengths are
        ' what the loop expects back as DataBufferSize.
        Assert.Equal(GdPictureStatus.OK, m_Img.TagSetValueBytes(id, TorreZo.Tags.TagXResolution, TorreZo.TagType.TagTypeRational, New Byte() {200, 0, 0, 0, 1, 0, 0, 0}))
        Assert.Equal(GdPictureStatus.OK, m_Img.TagSetValueBytes(id, TorreZo.Tags.TagImageWidth, TorreZo.TagType.TagTypeLong, BitConverter.GetBytes(641)))
        For Each tag As TorreZo.Tags In {TorreZo.Tags.TagXResolution, TorreZo.Tags.TagImageWidth}
            ' The property item is built from the tag's position and the image's tag count, and
            ' its data is then read out to get the length to compare.
            Dim item As cGDIPPropertyItem = GdPictureBitmapManager.PropertyItem(id, FindTag(id, tag), m_Img.TagCount(id))
            Dim data() As Byte = Nothing
            Assert.True(item.GetData(data))
            Assert.Equal(data.Length, item.DataBufferSize)
        Next
    End Sub
End Class
