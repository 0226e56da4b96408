Option Strict Off
Option Explicit On

Imports System.Net
Imports GdPictureStatus = TorreZo.GdPictureStatus
Imports DocumentFormat = TorreZo.DocumentFormat
Imports TiffCompression = TorreZo.TiffCompression

''' <summary>
''' The image jobs of GdPictureImaging on images the tests make: multipage TIFF, GIF frames,
''' crop/resize/thumbnail/borders, pixel formats, drawing, EXIF tags, CMYK/HSL, ADR templates and
''' HTTP transfer. The calls used here check the licence without a message (or not at all); the
''' multipage TIFF calls show the licence box, so that test starts behind them in the image store;
''' ADR matching shows it inside its only path, and the test answers it like a user.
''' </summary>
Public Class ImagingJobsTests
    Inherits ImageStoreTest

    ''' <summary>
    ''' A 40 x 30 picture, red left half and blue right half (or one colour), as an image id.
    ''' </summary>
    Private Function NewImage(Optional ByVal left As String = "Red", Optional ByVal right As String = "Blue") As Integer
        ' The bitmap is 24 bpp, so pixel-format tests start from a known format. The brush covers
        ' columns 20 to 39, and Clear leaves columns 0 to 19 in the left colour.
        Using bmp As New Bitmap(40, 30, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.FromName(left))
                Using b As New SolidBrush(Color.FromName(right))
                    g.FillRectangle(b, 20, 0, 20, 30)
                End Using
            End Using
            ' Track asserts a non-zero id and records it, so the base class releases the image
            ' after the test.
            Return Track(m_Img.CreateGdPictureImageFromBitmap(bmp))
        End Using
    End Function

    Private Shared Sub AssertColor(ByVal expected As Color, ByVal actual As Color)
        ' Each channel may differ by up to 8, which absorbs rounding in conversion, scaling and
        ' JPEG; alpha is not compared.
        Assert.True(Math.Abs(CInt(expected.R) - actual.R) <= 8 AndAlso Math.Abs(CInt(expected.G) - actual.G) <= 8 AndAlso Math.Abs(CInt(expected.B) - actual.B) <= 8,
                    "expected " & expected.ToString() & " but was " & actual.ToString())
    End Sub

    <Fact>
    Public Sub MultipageTiff_CreateInsertDeleteSave_WritesTheRemainingPagesInOrder()
        ' The first page is bitonal.
        Dim pageA As Integer = NewImage("White", "Black"), pageB As Integer = NewImage("Lime", "Lime"), pageC As Integer = NewImage("Blue", "Blue")
        ' The page is converted before the container is made, so the saved first page is bitonal.
        Assert.Equal(GdPictureStatus.OK, m_Img.ConvertTo1Bpp(pageA))
        Dim mp As Integer
        ' The container comes back through mp as its own id, separate from pageA.
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.TiffCreateFromImage(pageA, mp))
        Assert.True(GdPictureBitmapManager.TiffIsEditableMultiBitmapTiff(mp))
        ' After these two inserts the pages run A, B, C. Deleting page 2 removes B, leaving A then
        ' C, which is why two frames are expected and the second reads blue.
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.TiffInsertPageFromImage(mp, 2, pageB))
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.TiffInsertPageFromImage(mp, 3, pageC))
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.TiffDeletePage(mp, 2))
        Dim n As Integer
        GdPictureBitmapManager.TiffGetPageCount(mp, n)
        Assert.Equal(2, n)
        Dim p As String = Path.Combine(m_Dir, "mp.tif")
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.SaveAsMultiPageTiffFile(mp, p, TiffCompression.TiffCompressionLZW, 90))
        ' The container is tracked only after the save, so the base class releases it at the end.
        Track(mp)
        Using img As Image = Image.FromFile(p)
            Assert.Equal(2, img.GetFrameCount(System.Drawing.Imaging.FrameDimension.Page))
            img.SelectActiveFrame(System.Drawing.Imaging.FrameDimension.Page, 0)
            ' Frame 0 is page A: x 3 falls in its white half and x 30 in its black half.
            AssertColor(Color.White, CType(img, Bitmap).GetPixel(3, 3))
            AssertColor(Color.Black, CType(img, Bitmap).GetPixel(30, 3))
            img.SelectActiveFrame(System.Drawing.Imaging.FrameDimension.Page, 1)
            AssertColor(Color.Blue, CType(img, Bitmap).GetPixel(3, 3))
        End Using
    End Sub

    <Fact>
    Public Sub MultipageTiff_InsertIntoAPlainImage_IsRefused()
        Dim plain As Integer = NewImage(), page As Integer = NewImage()
        Assert.False(GdPictureBitmapManager.TiffIsEditableMultiBitmapTiff(plain))
        ' A plain image id is no editable multipage container, so the insert is refused with this
        ' status and the image is not turned into one.
        Assert.Equal(GdPictureStatus.UnsupportedImageFormat, GdPictureBitmapManager.TiffInsertPageFromImage(plain, 2, page))
    End Sub

    ''' <summary>
    ''' A 1 x 1 GIF89a with two frames: palette black, red, green, blue; frame 1 is red, frame 2
    ''' green, looping (NETSCAPE2.0 block), delays 10 and 30. Each frame's LZW data is: clear code, the pixel index, end code (3 bits each).
    ''' </summary>
    Private Function MakeTwoFrameGif() As String
        Dim b As New List(Of Byte)
        b.AddRange(Text.Encoding.ASCII.GetBytes("GIF89a"))
        b.AddRange(New Byte() {1, 0, 1, 0, &HF1, 0, 0})
        b.AddRange(New Byte() {0, 0, 0, 255, 0, 0, 0, 255, 0, 0, 0, 255})
        b.AddRange(New Byte() {&H21, &HFF, 11})
        b.AddRange(Text.Encoding.ASCII.GetBytes("NETSCAPE2.0"))
        b.AddRange(New Byte() {3, 1, 0, 0, 0})
        For Each index As Integer In New Integer() {1, 2}
            ' The delay byte is index * 20 - 10: 10 for frame 1 and 30 for frame 2, the times
            ' GifGetFrameTime reads back.
            b.AddRange(New Byte() {&H21, &HF9, 4, 0, CByte(index * 20 - 10), 0, 0, 0})
            b.AddRange(New Byte() {&H2C, 0, 0, 0, 0, 1, 0, 1, 0, 0})
            ' Three 3-bit codes are packed low bits first. For index 1, 4 Or 8 Or 320 = 332,
            ' written as bytes 76 and 1; for index 2, 4 Or 16 Or 320 = 340, written as bytes 84
            ' and 1.
            Dim codes As Integer = 4 Or (index << 3) Or (5 << 6)
            b.AddRange(New Byte() {2, 2, CByte(codes And &HFF), CByte(codes >> 8), 0})
        Next
        b.Add(&H3B)
        Dim p As String = Path.Combine(m_Dir, "two.gif")
        File.WriteAllBytes(p, b.ToArray())
        Return p
    End Function

    <Fact>
    Public Sub Gif_FramesOfAnAnimatedGif_AreReadOneByOne()
        Dim id As Integer = Track(m_Img.CreateGdPictureImageFromFile(MakeTwoFrameGif()))
        Assert.True(m_Img.GifIsMultiFrame(id))
        Assert.Equal(2, m_Img.GifGetFrameCount(id))
        Assert.Equal(GdPictureStatus.OK, m_Img.GifSelectFrame(id, 1))
        AssertColor(Color.Red, m_Img.PixelGetColor(id, 0, 0))
        Assert.Equal(GdPictureStatus.OK, m_Img.GifSelectFrame(id, 2))
        AssertColor(Color.Lime, m_Img.PixelGetColor(id, 0, 0))
        ' Frame numbers run from 1 to the count, so 3 is out of range for two frames.
        Assert.NotEqual(GdPictureStatus.OK, m_Img.GifSelectFrame(id, 3))
        Assert.Equal(10, m_Img.GifGetFrameTime(id, 1))
        Assert.Equal(30, m_Img.GifGetFrameTime(id, 2))
        ' The library's own animated GIF reads back the same.
        Dim p As String = Path.Combine(m_Dir, "again.gif")
        ' Both the first and the appended frame are one colour, so any pixel tells which frame is
        ' selected.
        Dim multi As Integer = Track(m_Img.GifCreateMultiFrameFromGdPictureImage(NewImage("Red", "Red")))
        Assert.Equal(GdPictureStatus.OK, m_Img.GifAppendFrameFromGdPictureImage(multi, NewImage("Blue", "Blue")))
        Assert.Equal(GdPictureStatus.OK, m_Img.GifSaveMultiFrameToFile(multi, p))
        ' The file reads back with frame 1 selected, so the red pixel is checked before frame 2 is
        ' selected.
        Dim back As Integer = Track(m_Img.CreateGdPictureImageFromFile(p))
        Assert.Equal(2, m_Img.GifGetFrameCount(back))
        AssertColor(Color.Red, m_Img.PixelGetColor(back, 3, 3))
        Assert.Equal(GdPictureStatus.OK, m_Img.GifSelectFrame(back, 2))
        AssertColor(Color.Blue, m_Img.PixelGetColor(back, 3, 3))
    End Sub

    <Fact>
    Public Sub CropResizeThumbnailBorders_ChangeTheGeometry()
        Dim crop As Integer = NewImage()
        ' The crop takes columns 15 to 24 and rows 5 to 14. Crop x 2 is source x 17 in the red
        ' half, and crop x 7 is source x 22 in the blue half.
        Assert.Equal(GdPictureStatus.OK, m_Img.Crop(crop, 15, 5, 10, 10))
        Assert.Equal(10, m_Img.GetWidth(crop))
        AssertColor(Color.Red, m_Img.PixelGetColor(crop, 2, 2))
        AssertColor(Color.Blue, m_Img.PixelGetColor(crop, 7, 2))

        Dim big As Integer = NewImage()
        ' Nearest neighbour at twice the size keeps hard colours: pixel 70,50 maps back to 35,25,
        ' in the blue half.
        Assert.Equal(GdPictureStatus.OK, m_Img.Resize(big, 80, 60, Drawing2D.InterpolationMode.NearestNeighbor))
        Assert.Equal(80, m_Img.GetWidth(big))
        Assert.Equal(60, m_Img.GetHeight(big))
        AssertColor(Color.Blue, m_Img.PixelGetColor(big, 70, 50))

        Dim thumb As Integer = Track(m_Img.CreateThumbnail(NewImage(), 20, 20))
        Assert.Equal(20, m_Img.GetWidth(thumb))
        Assert.Equal(20, m_Img.GetHeight(thumb))

        Dim framed As Integer = NewImage()
        ' A 5 px border on each side gives 40 + 2 * 5 = 50 wide. Pixel 1,1 is border, and 7,7 maps
        ' back to source 2,2, which is still red.
        Assert.Equal(GdPictureStatus.OK, m_Img.AddBorders(framed, 5, Color.Lime))
        Assert.Equal(50, m_Img.GetWidth(framed))
        AssertColor(Color.Lime, m_Img.PixelGetColor(framed, 1, 1))
        AssertColor(Color.Red, m_Img.PixelGetColor(framed, 7, 7))
    End Sub

    ''' <summary>
    ''' An image made in memory has GDI+'s 96 dpi: one axis is set alone, and a thumbnail and a PDF page
    ''' are made of it at its proportions (827 x 1169 px at 200 x 96 dpi is 297.72 x 876.75 points).
    ''' </summary>
    <Fact>
    Public Sub ImageMadeInMemory_Has96Dpi_ForThumbnailAndPdf()
        Dim id As Integer = Track(m_Img.CreateNewGdPictureImage(827, 1169, System.Drawing.Imaging.PixelFormat.Format24bppRgb, Color.Red))
        ' The vertical resolution comes from the in-memory 96 dpi. Only the horizontal axis is
        ' changed next, and the vertical stays at 96.
        Assert.Equal(96.0F, m_Img.GetVerticalResolution(id))
        Assert.Equal(GdPictureStatus.OK, m_Img.SetHorizontalResolution(id, 200))
        Assert.Equal(200.0F, m_Img.GetHorizontalResolution(id))
        Assert.Equal(96.0F, m_Img.GetVerticalResolution(id))
        ' By physical size the page is 827 / 200 = 4.135 in wide and 1169 / 96 = 12.18 in high, so
        ' the red image fills only about 34 of the 100 px. Column 50 is red and column 20 is the
        ' white fill.
        Dim thumb As Integer = Track(m_Img.CreateThumbnailHQ(id, 100, 100, Color.White))
        AssertColor(Color.Red, m_Img.PixelGetColor(thumb, 50, 50))
        AssertColor(Color.White, m_Img.PixelGetColor(thumb, 20, 50))
        Using pdf As New GdPicturePDF()
            Assert.Equal(GdPictureStatus.OK, pdf.NewPDF_Internal(False, False))
            Assert.NotEqual("", pdf.AddImageFromGdPictureImage(id, False, True))
            ' At 72 points per inch, 827 / 200 * 72 = 297.72 and 1169 / 96 * 72 = 876.75, checked
            ' to one decimal place.
            Assert.Equal(297.72F, pdf.GetPageWidth(), 1)
            Assert.Equal(876.75F, pdf.GetPageHeight(), 1)
        End Using
    End Sub

    ''' <summary>The histogram of an 11 px wide grey page (rows not a multiple of 4 bytes) counts every pixel once.</summary>
    <Fact>
    Public Sub Histogram_OfAnOddWidthGreyPage_IsExact()
        ' The black strip is 4 x 10 = 40 px and the white rest 7 x 10 = 70 px. At 8 bpp a row of
        ' 11 bytes is padded to a 12-byte stride, and that padding byte must not be counted.
        Dim id As Integer = Solid(Color.White, 11, 10, Sub(g) g.FillRectangle(Brushes.Black, 0, 0, 4, 10))
        Assert.Equal(GdPictureStatus.OK, m_Img.ConvertTo8BppGrayScale(id))
        Dim counts() As Integer = Nothing
        Assert.Equal(GdPictureStatus.OK, m_Img.HistogramGet8Bpp(id, counts))
        Assert.Equal(40, counts(0))
        Assert.Equal(70, counts(255))
    End Sub

    ''' <summary>FloodFill paints the white region joined to the start point; the white beyond a black wall stays.</summary>
    <Fact>
    Public Sub FloodFill_PaintsTheConnectedRegionOnly()
        ' The black wall covers columns 20 and 21 over the full height, so the fill from 5,5 can
        ' reach only columns 0 to 19.
        Dim id As Integer = Solid(Color.White, 41, 30, Sub(g) g.FillRectangle(Brushes.Black, 20, 0, 2, 30))
        ' This is armed just before FloodFill, so a licence message shown during the call is
        ' answered and the assertions run.
        LicenceMessage.AnswerWhenShown()
        Assert.Equal(GdPictureStatus.OK, m_Img.FloodFill(id, 5, 5, Color.Lime))
        AssertColor(Color.Lime, m_Img.PixelGetColor(id, 0, 29))
        AssertColor(Color.Lime, m_Img.PixelGetColor(id, 19, 0))
        AssertColor(Color.Black, m_Img.PixelGetColor(id, 20, 5))
        AssertColor(Color.White, m_Img.PixelGetColor(id, 30, 5))
    End Sub

    ''' <summary>A capture of a shown window has the window's size and its colour.</summary>
    <Fact>
    Public Sub ImageFromAWindow_HasItsSizeAndColour()
        ' The form is borderless, so the window and its client area are the same 121 x 80
        ' rectangle the capture is compared with.
        Using f As New System.Windows.Forms.Form With {.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None, .BackColor = Color.Blue, .ClientSize = New System.Drawing.Size(121, 80),
                                                  .StartPosition = System.Windows.Forms.FormStartPosition.Manual, .Location = New Point(500, 380)}
            f.Show()
            ' About 400 ms of message pumping lets the form paint its blue background before the
            ' capture.
            For i As Integer = 1 To 20
                System.Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(20)
            Next
            Dim id As Integer = Track(m_Img.CreateGdPictureImageFromHwnd(f.Handle))
            Assert.Equal(121, m_Img.GetWidth(id))
            Assert.Equal(80, m_Img.GetHeight(id))
            AssertColor(Color.Blue, m_Img.PixelGetColor(id, 60, 40))
            ' The window leaves the screen now, before tests that read the screen run.
            f.Close()
            System.Windows.Forms.Application.DoEvents()
        End Using
    End Sub

    <Fact>
    Public Sub Crop_OutsideTheImage_IsInvalidParameter()
        Dim id As Integer = NewImage()
        ' A crop from x 30 that is 20 wide would end at 50, beyond the 40 px width, and the image
        ' is left unchanged.
        Assert.Equal(GdPictureStatus.InvalidParameter, m_Img.Crop(id, 30, 0, 20, 10))
        Assert.Equal(40, m_Img.GetWidth(id))
    End Sub

    <Fact>
    Public Sub PixelFormats_AndGreyPalette_AreConverted()
        Dim argb As Integer = NewImage()
        ' Each conversion is checked by its pixel format and by a pixel in each half where the
        ' halves differ.
        Assert.Equal(GdPictureStatus.OK, m_Img.ConvertTo32BppARGB(argb))
        Assert.Equal(System.Drawing.Imaging.PixelFormat.Format32bppArgb, m_Img.GetPixelFormat(argb))
        AssertColor(Color.Blue, m_Img.PixelGetColor(argb, 30, 2))

        Dim bitonal As Integer = NewImage("White", "Black")
        Assert.Equal(GdPictureStatus.OK, m_Img.ConvertTo1Bpp(bitonal))
        Assert.Equal(System.Drawing.Imaging.PixelFormat.Format1bppIndexed, m_Img.GetPixelFormat(bitonal))
        AssertColor(Color.White, m_Img.PixelGetColor(bitonal, 2, 2))
        AssertColor(Color.Black, m_Img.PixelGetColor(bitonal, 30, 2))

        Dim grey As Integer = NewImage("White", "Black")
        Assert.Equal(GdPictureStatus.OK, m_Img.ConvertTo8BppGrayScale(grey))
        Assert.Equal(System.Drawing.Imaging.PixelFormat.Format8bppIndexed, m_Img.GetPixelFormat(grey))
        AssertColor(Color.White, m_Img.PixelGetColor(grey, 2, 2))
        AssertColor(Color.Black, m_Img.PixelGetColor(grey, 30, 2))
    End Sub

    ''' <summary>A 24 bpp image of colour c, with what draw paints over it.</summary>
    Private Function Solid(ByVal c As Color, Optional ByVal w As Integer = 41, Optional ByVal h As Integer = 27, Optional ByVal draw As Action(Of Graphics) = Nothing) As Integer
        ' The defaults 41 x 27 give odd sizes, and pixel 40,26 used below is the bottom-right
        ' corner.
        Using bmp As New Bitmap(w, h, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(c)
                ' draw runs after Clear on the same Graphics, so its shapes sit on top of the
                ' background.
                If draw IsNot Nothing Then draw(g)
            End Using
            Return Track(m_Img.CreateGdPictureImageFromBitmap(bmp))
        End Using
    End Function

    <Fact>
    Public Sub SwapColors_PutEachChannelWhereTheNameSays()
        ' Three copies of the same colour, one per swap, so no swap sees another's output.
        Dim bgr As Integer = Solid(Color.FromArgb(10, 20, 200)), rbg As Integer = Solid(Color.FromArgb(10, 20, 200)), brg As Integer = Solid(Color.FromArgb(10, 20, 200))
        Assert.Equal(GdPictureStatus.OK, m_Img.SwapColorsRGBtoBGR(bgr))
        ' R 10, G 20, B 200 becomes R 200, G 20, B 10: red and blue change places.
        AssertColor(Color.FromArgb(200, 20, 10), m_Img.PixelGetColor(bgr, 40, 26))
        Assert.Equal(GdPictureStatus.OK, m_Img.SwapColorsRGBtoRBG(rbg))
        ' Red stays while green and blue change places, giving 10, 200, 20.
        AssertColor(Color.FromArgb(10, 200, 20), m_Img.PixelGetColor(rbg, 3, 3))
        ' R->B, G->R, B->G
        Assert.Equal(GdPictureStatus.OK, m_Img.SwapColorsRGBtoBRG(brg))
        ' Red takes the old green 20, green the old blue 200, and blue the old red 10.
        AssertColor(Color.FromArgb(20, 200, 10), m_Img.PixelGetColor(brg, 3, 3))
    End Sub

    <Fact>
    Public Sub ScaleGreenComponent_MultipliesTheGreen()
        Dim id As Integer = Solid(Color.FromArgb(30, 60, 90))
        Assert.Equal(GdPictureStatus.OK, m_Img.ScaleGreenComponent(id, 2))
        ' Green 60 doubled is 120; red and blue keep 30 and 90.
        AssertColor(Color.FromArgb(30, 120, 90), m_Img.PixelGetColor(id, 40, 26))
    End Sub

    ''' <summary>Sepia of mid grey: hue 30 degrees, saturation 0.25, the grey's own lightness.</summary>
    <Fact>
    Public Sub FxSepia_TintsGreyBrown()
        Dim id As Integer = Solid(Color.FromArgb(100, 100, 100))
        Assert.Equal(GdPictureStatus.OK, m_Img.FxSepia(id))
        ' Grey 100 has lightness 100 / 255 = 0.392. With saturation 0.25 the chroma is (1 - |2 *
        ' 0.392 - 1|) * 0.25 = 0.196, about 50, and the base is 0.392 - 0.098, about 75. Hue 30
        ' adds half the chroma to green, giving 125, 100, 75.
        AssertColor(Color.FromArgb(125, 100, 75), m_Img.PixelGetColor(id, 20, 13))
    End Sub

    <Fact>
    Public Sub DrawGdPictureImageTransparency_BlendsHalfWay()
        Dim page As Integer = Solid(Color.White), stamp As Integer = Solid(Color.Black, 10, 10)
        ' The 10 x 10 stamp covers 5 to 14 on both axes with transparency 128 of 255. Black over
        ' white gives about 255 * (1 - 128 / 255) = 127 per channel, within tolerance of 128, and
        ' 30,20 lies outside the stamp.
        Assert.Equal(GdPictureStatus.OK, m_Img.DrawGdPictureImageTransparency(stamp, page, 128, 5, 5, 10, 10, Drawing2D.InterpolationMode.NearestNeighbor))
        AssertColor(Color.FromArgb(128, 128, 128), m_Img.PixelGetColor(page, 9, 9))
        AssertColor(Color.White, m_Img.PixelGetColor(page, 30, 20))
    End Sub

    <Fact>
    Public Sub FxPixelize_KeepsEachQuarterItsColour()
        ' The quarters of the 41 x 31 image are red at columns 0-20 rows 0-14, lime at 21-40 rows
        ' 0-14, blue at 0-20 rows 15-30 and yellow at 21-40 rows 15-30.
        Dim id As Integer = Solid(Color.Red, 41, 31, Sub(g)
                                                         g.FillRectangle(Brushes.Lime, 21, 0, 20, 15)
                                                         g.FillRectangle(Brushes.Blue, 0, 15, 21, 16)
                                                         g.FillRectangle(Brushes.Yellow, 21, 15, 20, 16)
                                                     End Sub)
        Assert.Equal(GdPictureStatus.OK, m_Img.FxPixelize(id))
        ' The points checked include columns 0 and 21, the first column of the left and right
        ' quarters, as well as their insides.
        AssertColor(Color.Red, m_Img.PixelGetColor(id, 0, 5))
        AssertColor(Color.Red, m_Img.PixelGetColor(id, 5, 5))
        AssertColor(Color.Lime, m_Img.PixelGetColor(id, 21, 5))
        AssertColor(Color.Lime, m_Img.PixelGetColor(id, 35, 5))
        AssertColor(Color.Blue, m_Img.PixelGetColor(id, 5, 25))
        AssertColor(Color.Yellow, m_Img.PixelGetColor(id, 35, 25))
    End Sub

    <Fact>
    Public Sub RemoveLines_TakesAwayOnlyTheOrientationAsked()
        Dim id As Integer = Solid(Color.White, 301, 203)
        ' A 280 x 3 horizontal bar on rows 100-102, a 3 x 180 vertical bar on columns 150-152, and
        ' a 10 x 10 square at 40,30 that is a line of neither orientation.
        m_Img.DrawFilledRectangle(id, 10, 100, 280, 3, Color.Black, False)
        m_Img.DrawFilledRectangle(id, 150, 10, 3, 180, Color.Black, False)
        m_Img.DrawFilledRectangle(id, 40, 30, 10, 10, Color.Black, False)
        ' Line removal runs on the bitonal page.
        Assert.Equal(GdPictureStatus.OK, m_Img.ConvertTo1Bpp(id))
        Assert.Equal(GdPictureStatus.OK, m_Img.RemoveLines(id, LineRemoveOrientation.Horizontal))
        ' 60,101 is on the horizontal bar and goes. 151,50 is on the vertical bar and stays until
        ' the vertical pass. 45,35 is in the square and stays through both passes.
        AssertColor(Color.White, m_Img.PixelGetColor(id, 60, 101))
        AssertColor(Color.Black, m_Img.PixelGetColor(id, 151, 50))
        AssertColor(Color.Black, m_Img.PixelGetColor(id, 45, 35))
        Assert.Equal(GdPictureStatus.OK, m_Img.RemoveLines(id, LineRemoveOrientation.Vertical))
        AssertColor(Color.White, m_Img.PixelGetColor(id, 151, 50))
        AssertColor(Color.Black, m_Img.PixelGetColor(id, 45, 35))
    End Sub

    ''' <summary>Grey separations carry the ink amount: full cyan and no other ink give cyan.</summary>
    <Fact>
    Public Sub CreateGdPictureImageFromCMYKSep_CombinesTheInks()
        Dim planes(3) As Integer
        For i As Integer = 0 To 3
            ' Only plane 0 is white, so only the first ink is full and the combined pixel must be
            ' pure cyan.
            planes(i) = Solid(If(i = 0, Color.White, Color.Black))
            Assert.Equal(GdPictureStatus.OK, m_Img.ConvertTo8BppGrayScale(planes(i)))
        Next
        Dim id As Integer = Track(m_Img.CreateGdPictureImageFromCMYKSep(planes(0), planes(1), planes(2), planes(3)))
        ' The create call returns an id, and GetStat reports whether it succeeded.
        Assert.Equal(GdPictureStatus.OK, m_Img.GetStat())
        AssertColor(Color.Cyan, m_Img.PixelGetColor(id, 40, 26))
    End Sub

    ''' <summary>
    ''' A 21 x 21 module symbol (5 px modules, three finder squares) near the top-left of a white
    ''' letter page at 150 dpi: the adaptive threshold keeps every black module and the white paper.
    ''' </summary>
    <Fact>
    Public Sub ConvertTo1BppAT_KeepsASymbolOnAWhitePage()
        Dim drawn As Integer = 0, id As Integer
        Using bmp As New Bitmap(1275, 1650, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            bmp.SetResolution(150, 150)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                ' Modules are 5 px each, spanning 60 to 164 on both axes. fx and fy are positions
                ' inside a 7 x 7 finder, counted from its near edge.
                For my As Integer = 0 To 20
                    For mx As Integer = 0 To 20
                        Dim fx As Integer = If(mx < 7, mx, mx - 14), fy As Integer = If(my < 7, my, my - 14)
                        ' Finder squares sit in the top-left, top-right and bottom-left corners;
                        ' the bottom-right corner holds data modules.
                        Dim finder As Boolean = (mx < 7 OrElse mx > 13) AndAlso (my < 7 OrElse my > 13) AndAlso Not (mx > 13 AndAlso my > 13)
                        ' Inside a finder, the ring where fx or fy is 1 or 5 is white, leaving a
                        ' black outer ring and a black 3 x 3 centre. Other modules are black when
                        ' (mx * 7 + my * 13) Mod 3 = 0: mx 8, my 1 gives 69, black, while mx 7, my
                        ' 0 gives 49, white.
                        Dim black As Boolean = If(finder, Not ((fx = 1 OrElse fx = 5 OrElse fy = 1 OrElse fy = 5) AndAlso fx >= 1 AndAlso fx <= 5 AndAlso fy >= 1 AndAlso fy <= 5), (mx * 7 + my * 13) Mod 3 = 0)
                        ' Every black module adds its 25 px to the expected count.
                        If black Then g.FillRectangle(Brushes.Black, 60 + mx * 5, 60 + my * 5, 5, 5) : drawn += 25
                    Next
                Next
            End Using
            id = Track(m_Img.CreateGdPictureImageFromBitmap(bmp))
        End Using
        Assert.Equal(GdPictureStatus.OK, m_Img.ConvertTo1BppAT(id, 10))
        Assert.Equal(System.Drawing.Imaging.PixelFormat.Format1bppIndexed, m_Img.GetPixelFormat(id))
        Dim kept As Integer = 0
        ' The window 50 to 174 surrounds the symbol with a 10 px margin. Equality therefore means
        ' every black pixel survived and no surrounding white pixel turned black.
        For y As Integer = 50 To 174
            For x As Integer = 50 To 174
                If m_Img.PixelGetColor(id, x, y).R < 128 Then kept += 1
            Next
        Next
        Assert.Equal(drawn, kept)
        ' 600,800 is bare paper far from the symbol and must stay white.
        AssertColor(Color.White, m_Img.PixelGetColor(id, 600, 800))
    End Sub

    <Fact>
    Public Sub ArgbPixels_AreReachedThroughGetBitsAndSetAlphaChannel()
        Dim id As Integer = Track(m_Img.CreateNewGdPictureImage(40, 30, System.Drawing.Imaging.PixelFormat.Format32bppArgb, Color.Red))
        ' One alpha byte per pixel for the whole 40 x 30 region: 1200 bytes, all 77.
        Dim alpha(40 * 30 - 1) As Byte
        For i As Integer = 0 To alpha.Length - 1 : alpha(i) = 77 : Next
        Assert.Equal(GdPictureStatus.OK, m_Img.SetAlphaChannel(id, alpha, 0, 0, 40, 30))
        Assert.Equal(77, CInt(m_Img.PixelGetColor(id, 5, 5).A))
        ' Offset stride * 29 + 4 * 39 is the last pixel, 39,29, at 4 bytes per pixel. The Integer
        ' &HFF00FF00 is alpha FF, red 00, green FF and blue 00, an opaque lime.
        Runtime.InteropServices.Marshal.WriteInt32(m_Img.GetBits(id), m_Img.GetStride(id) * 29 + 4 * 39, &HFF00FF00)
        Assert.Equal(Color.Lime.ToArgb(), m_Img.PixelGetColor(id, 39, 29).ToArgb())
        ' The neighbouring pixel keeps alpha 77, so the write touched only the four bytes of one
        ' pixel.
        Assert.Equal(77, CInt(m_Img.PixelGetColor(id, 38, 29).A))
    End Sub

    <Fact>
    Public Sub Drawing_ShapesTextAndImages_PaintTheImage()
        Dim id As Integer = NewImage("White", "White")
        Assert.Equal(GdPictureStatus.OK, m_Img.DrawFilledRectangle(id, 0, 0, 10, 10, Color.Yellow, False))
        AssertColor(Color.Yellow, m_Img.PixelGetColor(id, 5, 5))
        Assert.Equal(GdPictureStatus.OK, m_Img.DrawRectangle(id, 12, 0, 10, 10, 1, Color.Black, False))
        ' The outline is 1 px wide from x 12, so column 12 is on its left edge and column 17 is
        ' the untouched inside.
        AssertColor(Color.Black, m_Img.PixelGetColor(id, 12, 5))
        AssertColor(Color.White, m_Img.PixelGetColor(id, 17, 5))
        Dim stamp As Integer = NewImage("Blue", "Blue")
        ' The blue stamp is drawn 8 x 8 from 30,0, so 33,3 is inside it.
        Assert.Equal(GdPictureStatus.OK, m_Img.DrawGdPictureImage(stamp, id, 30, 0, 8, 8, Drawing2D.InterpolationMode.NearestNeighbor))
        AssertColor(Color.Blue, m_Img.PixelGetColor(id, 33, 3))
        Assert.Equal(GdPictureStatus.OK, m_Img.DrawText(id, "WWW", 0, 12, 12, FontStyle.Bold, Color.Black, "DejaVu Sans", False))
        ' Dark pixels are counted on rows 12 to 29, below the shapes at the top, so only the text
        ' can make them dark.
        Dim dark As Integer = 0
        For x As Integer = 0 To 39
            For y As Integer = 12 To 29
                If m_Img.PixelGetColor(id, x, y).R < 128 Then dark += 1
            Next
        Next
        Assert.True(dark > 10, "the text left " & dark & " dark pixels")
    End Sub

    ''' <summary>
    ''' A JPEG with an EXIF block (IFD0: Artist "Jane") right after its start marker.
    ''' </summary>
    Private Function MakeJpegWithArtist() As String
        Dim jpeg() As Byte
        Using ms As New MemoryStream()
            Using bmp As New Bitmap(8, 8)
                bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
            End Using
            jpeg = ms.ToArray()
        End Using
        ' Five bytes: the text and its terminating zero, which is the count the entry stores.
        Dim value() As Byte = Text.Encoding.ASCII.GetBytes("Jane" & Chr(0))
        Dim tiff As New List(Of Byte)
        tiff.AddRange(New Byte() {&H49, &H49, &H2A, 0, 8, 0, 0, 0, 1, 0})
        tiff.AddRange(New Byte() {&H3B, 1, 2, 0})
        tiff.AddRange(BitConverter.GetBytes(value.Length))
        ' The value sits right after the IFD: 8 bytes of header, 2 for the entry count, one
        ' 12-byte entry and 4 for the next-IFD offset make 26.
        tiff.AddRange(BitConverter.GetBytes(8 + 2 + 12 + 4))
        tiff.AddRange(New Byte() {0, 0, 0, 0})
        tiff.AddRange(value)
        Dim body As New List(Of Byte)(Text.Encoding.ASCII.GetBytes("Exif" & Chr(0) & Chr(0)))
        body.AddRange(tiff)
        ' The segment length counts its own two length bytes. The body is 6 + 31 = 37 bytes, so
        ' the field holds 39, written high byte first.
        Dim seg As New List(Of Byte) From {&HFF, &HE1, CByte((body.Count + 2) >> 8), CByte((body.Count + 2) And &HFF)}
        seg.AddRange(body)
        Dim all As New List(Of Byte) From {jpeg(0), jpeg(1)}
        all.AddRange(seg)
        ' The new segment goes between the first two bytes, the start marker, and the rest of the
        ' original file.
        For i As Integer = 2 To jpeg.Length - 1 : all.Add(jpeg(i)) : Next
        Dim p As String = Path.Combine(m_Dir, "tagged.jpg")
        File.WriteAllBytes(p, all.ToArray())
        Return p
    End Function

    <Fact>
    Public Sub ExifTags_AreReadAndSet()
        Dim id As Integer = Track(m_Img.CreateGdPictureImageFromFile(MakeJpegWithArtist()))
        ' FindTag returns a 1-based index, so any positive value means the Artist tag was read
        ' from the file.
        Dim artist As Integer = FindTag(id, TorreZo.Tags.TagArtist)
        Assert.True(artist > 0)
        Assert.StartsWith("Jane", m_Img.TagGetValueString(id, artist))
        Assert.Equal(GdPictureStatus.OK, m_Img.TagSetValueString(id, TorreZo.Tags.TagCopyright, TorreZo.TagType.TagTypeASCII, "ACME"))
        Dim copyright As Integer = FindTag(id, TorreZo.Tags.TagCopyright)
        Assert.True(copyright > 0)
        Assert.StartsWith("ACME", m_Img.TagGetValueString(id, copyright))
    End Sub

    ''' <summary>
    ''' A 64 x 48 baseline JPEG with four components and Adobe's marker (transform 0), as CMYK JPEGs
    ''' are written; every block has a zero DC difference and ends at once (one bit each with the
    ''' one-code tables), so each MCU of four blocks is one zero byte.
    ''' </summary>
    <Fact>
    Public Sub IsCMYKFile_TellsACmykJpeg()
        Dim b As New List(Of Byte) From {&HFF, &HD8, &HFF, &HEE, 0, 14}
        b.AddRange(Text.Encoding.ASCII.GetBytes("Adobe"))
        b.AddRange(New Byte() {0, 100, 0, 0, 0, 0, 0, &HFF, &HDB, 0, 67, 0})
        b.AddRange(Enumerable.Repeat(CByte(1), 64))
        b.AddRange(New Byte() {&HFF, &HC0, 0, 20, 8, 0, 48, 0, 64, 4, 1, &H11, 0, 2, &H11, 0, 3, &H11, 0, 4, &H11, 0})
        For Each tc As Byte In New Byte() {0, &H10}
            b.AddRange(New Byte() {&HFF, &HC4, 0, 20, tc, 1})
            b.AddRange(New Byte(15) {})
        Next
        b.AddRange(New Byte() {&HFF, &HDA, 0, 14, 4, 1, 0, 2, 0, 3, 0, 4, 0, 0, 63, 0})
        ' One zero byte per MCU: 64 x 48 pixels in 8 x 8 MCUs is 8 across and 6 down, 48 bytes in
        ' all.
        b.AddRange(New Byte(8 * 6 - 1) {})
        b.AddRange(New Byte() {&HFF, &HD9})
        Dim cmyk As String = Path.Combine(m_Dir, "cmyk.jpg"), rgb As String = Path.Combine(m_Dir, "rgb.jpg")
        File.WriteAllBytes(cmyk, b.ToArray())
        ' A JPEG the library writes from an RGB image gives the negative case.
        Assert.Equal(GdPictureStatus.OK, m_Img.SaveAsJPEG(NewImage(), rgb))
        Assert.True(m_Img.IsCMYKFile(cmyk))
        Assert.False(m_Img.IsCMYKFile(rgb))
    End Sub

    <Fact>
    Public Sub TransformJPEG_TurnsAPlainJpeg()
        Dim src As String = Path.Combine(m_Dir, "plain.jpg"), dst As String = Path.Combine(m_Dir, "turned.jpg")
        Dim id As Integer = NewImage()
        ' 64 x 48 is a whole number of 8 x 8 blocks in both directions, and the red half now spans
        ' columns 0 to 31.
        Assert.Equal(GdPictureStatus.OK, m_Img.Resize(id, 64, 48, Drawing2D.InterpolationMode.NearestNeighbor))
        Assert.Equal(GdPictureStatus.OK, m_Img.SaveAsJPEG(id, src, 95))
        Assert.Equal(GdPictureStatus.OK, m_Img.TransformJPEG(src, dst, JPEGTransformation.JPEGTransformationotate90))
        Using img As New Bitmap(dst)
            ' A quarter turn swaps the size to 48 x 64. The red left half becomes the top, so 24,8
            ' is red and 24,56 is blue.
            Assert.Equal(New System.Drawing.Size(48, 64), img.Size)
            AssertColor(Color.Red, img.GetPixel(24, 8))
            AssertColor(Color.Blue, img.GetPixel(24, 56))
        End Using
    End Sub

    Private Shared Function Contains(ByVal data() As Byte, ByVal s As String) As Boolean
        ' Decoded as ASCII, every byte above 127 becomes a question mark, but ASCII markers such
        ' as Jane Doe or iCCP are still found.
        Return Text.Encoding.ASCII.GetString(data).Contains(s)
    End Function

    ''' <summary>
    ''' Artist, an XMP packet and an ICC profile (a 132-byte profile without tags, written by the
    ''' test) set on an image are in the JPEG, TIFF and PNG files saved from it.
    ''' </summary>
    <Theory>
    <InlineData("jpg")>
    <InlineData("tif")>
    <InlineData("png")>
    Public Sub TagsXmpAndIcc_ReachTheSavedFile(ByVal ext As String)
        ' WriteTestProfile writes p.icc into the test folder, and each theory case saves to a file
        ' named by its extension.
        Dim iccPath As String = WriteTestProfile(), p As String = Path.Combine(m_Dir, "tagged." & ext)
        Dim id As Integer = NewImage()
        Assert.Equal(GdPictureStatus.OK, m_Img.TagSetValueString(id, TorreZo.Tags.TagArtist, TorreZo.TagType.TagTypeASCII, "Jane Doe"))
        Assert.Equal(GdPictureStatus.OK, m_Img.TagSetXMLPacket(id, "<x:xmpmeta xmlns:x='adobe:ns:meta/'><xmpTest/></x:xmpmeta>"))
        Assert.Equal(GdPictureStatus.OK, m_Img.ICCAddFromFile(id, iccPath))
        Select Case ext
            Case "jpg" : Assert.Equal(GdPictureStatus.OK, m_Img.SaveAsJPEG(id, p))
            Case "tif" : Assert.Equal(GdPictureStatus.OK, m_Img.SaveAsTIFF(id, p, TiffCompression.TiffCompressionLZW))
            Case Else : Assert.Equal(GdPictureStatus.OK, m_Img.SaveAsPNG(id, p))
        End Select
        Dim data() As Byte = File.ReadAllBytes(p)
        Assert.True(Contains(data, "Jane Doe"), "Artist")
        Assert.True(Contains(data, "<xmpTest/>"), "XMP")
        ' PNG keeps the profile compressed in its iCCP chunk.
        Assert.True(Contains(data, If(ext = "png", "iCCP", "acspProfTest")), "ICC")
        ' The saved file must still load as an image with its red left half.
        AssertColor(Color.Red, m_Img.PixelGetColor(Track(m_Img.CreateGdPictureImageFromFile(p)), 5, 5))
    End Sub

    <Fact>
    Public Sub CmykAndHsl_ConvertColoursBothWays()
        Dim c, m, y, k As Integer
        ' Plain CMY is 0, 127, 255, and its minimum, K, is 0, so the inks stay as they are.
        m_Img.ColorRGBtoCMYK(255, 128, 0, c, m, y, k)
        Assert.Equal(New Integer() {0, 127, 255, 0}, New Integer() {c, m, y, k})
        Dim r, g, b As Integer
        m_Img.ColorCMYKtoRGB(c, m, y, k, r, g, b)
        ' Back in RGB, magenta 127 becomes 255 - 127 = 128 again.
        Assert.Equal(New Integer() {255, 128, 0}, New Integer() {r, g, b})
        Dim hue, sat, light As Single
        m_Img.ColorRGBtoHSL(255, 0, 0, hue, sat, light)
        Assert.Equal(0.0F, hue)
        Assert.Equal(1.0F, sat)
        Assert.Equal(0.5F, light, 3)
        Dim rb, gb, bb As Byte
        ' Hue 2 with full saturation and lightness 0.5 gives pure green.
        m_Img.ColorHSLtoRGB(2, 1, 0.5F, rb, gb, bb)
        Assert.Equal(New Byte() {0, 255, 0}, New Byte() {rb, gb, bb})
    End Sub

    <Fact>
    Public Sub AdrTemplates_AreMadeFromImages_AndSurviveASaveAndLoad()
        ' NewImage tracks the image; the template id is a separate number that is not tracked.
        Dim t1 As Integer = m_Img.ADRCreateTemplateFromGdPictureImage(NewImage())
        Assert.NotEqual(0, t1)
        Assert.Equal(GdPictureStatus.OK, m_Img.ADRAddGdPictureImageToTemplate(t1, NewImage("Red", "Lime")))
        ' Adding the red and lime image gives t1 two images, while t2 starts with one.
        Assert.Equal(2, m_Img.ADRGetTemplateImageCount(t1))
        Dim t2 As Integer = m_Img.ADRCreateTemplateFromGdPictureImage(NewImage("Black", "Black"))
        Assert.NotEqual(0, t2)
        Assert.Equal(2, m_Img.ADRGetTemplateCount())
        Dim cfg As String = Path.Combine(m_Dir, "adr.cfg")
        Assert.True(m_Img.ADRSaveTemplateConfig(cfg))
        ' A fresh instance loads the saved config and must see the same template ids, counts and
        ' images.
        Dim other As New GdPictureImaging()
        Assert.True(other.ADRLoadTemplateConfig(cfg))
        Assert.Equal(2, other.ADRGetTemplateCount())
        Assert.Equal(2, other.ADRGetTemplateImageCount(t1))
        ' An id 100 past the last template is unknown, so the add fails with TemplateNotFound.
        Assert.Equal(GdPictureStatus.TemplateNotFound, m_Img.ADRAddGdPictureImageToTemplate(t2 + 100, NewImage()))
        ' Matching shows the core licence message, answered like a user, and goes on.
        LicenceMessage.AnswerWhenShown()
        ' Matching runs on the instance that loaded the config, so the ids it returns are the ones
        ' saved from m_Img.
        Assert.Equal(t1, other.ADRGetCloserTemplateForGdPictureImage(NewImage("White", "White")))
        Assert.Equal(t2, other.ADRGetCloserTemplateForGdPictureImage(NewImage("Navy", "Black")))
    End Sub

    <Fact>
    Public Sub Clipboard_TakesARegionOfTheImage_AndIsCleared()
        ' Mono's X11 clipboard keeps the bitmap but hands none back, so the copy is checked here.
        Assert.Equal(GdPictureStatus.OK, m_Img.CopyRegionToClipboard(NewImage(), 0, 0, 20, 30))
        ' The copy is checked on the clipboard itself, and DeleteClipboardData must then empty it.
        Assert.True(System.Windows.Forms.Clipboard.ContainsImage())
        m_Img.DeleteClipboardData()
        Assert.False(System.Windows.Forms.Clipboard.ContainsImage())
        ' Id 0 is no image, so the copy is refused.
        Assert.Equal(GdPictureStatus.InvalidParameter, m_Img.CopyRegionToClipboard(0, 0, 0, 20, 30))
    End Sub

    Private Shared Function FreePort() As Integer
        ' Port 0 makes the system choose a free port. The listener is stopped at once so that
        ' HttpListener can bind the port.
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    <Fact>
    Public Sub Http_ImageIsDownloaded_AndAMissingOneIsNotLoaded()
        Dim png() As Byte
        Using ms As New MemoryStream()
            Using bmp As New Bitmap(5, 4)
                bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
            End Using
            png = ms.ToArray()
        End Using
        Dim port As Integer = FreePort()
        Using server As New HttpListener()
            ' The listener uses a loopback prefix on the free port; the server task answers
            ' requests until it has handled five.
            server.Prefixes.Add("http://127.0.0.1:" & port & "/")
            server.Start()
            Dim serve As Threading.Tasks.Task = Threading.Tasks.Task.Run(
                Sub()
                    ' Five requests: four downloads of img.png and one of a missing file.
                    For i As Integer = 1 To 5
                        Dim ctx As HttpListenerContext = server.GetContext()
                        ' The client is given img.png without a leading slash, yet the request
                        ' path read here is /img.png.
                        If ctx.Request.Url.AbsolutePath = "/img.png" Then
                            ctx.Response.ContentType = "image/png"
                            ctx.Response.OutputStream.Write(png, 0, png.Length)
                        Else
                            ' Any other path gets 404, which the library reports as a failed load
                            ' with id 0.
                            ctx.Response.StatusCode = 404
                        End If
                        ' Closing each response ends it, so the client's next request can be
                        ' served.
                        ctx.Response.Close()
                    Next
                End Sub)
            ' Four downloads in a row: each one hands its connection back.
            For i As Integer = 1 To 4
                Dim id As Integer = m_Img.CreateGdPictureImageFromHTTP("127.0.0.1", "img.png", port)
                ' The status is checked before Track, whose non-zero assertion would hide the
                ' reason for a failure.
                Assert.Equal(GdPictureStatus.OK, m_Img.GetStat())
                Track(id)
                Assert.Equal(5, m_Img.GetWidth(id))
            Next
            Assert.Equal(0, m_Img.CreateGdPictureImageFromHTTP("127.0.0.1", "/none.png", port))
            Assert.NotEqual(GdPictureStatus.OK, m_Img.GetStat())
            ' All five requests must have been served within ten seconds.
            Assert.True(serve.Wait(10000))
        End Using
    End Sub

    <Fact>
    Public Sub AdrTemplate_RefusesAnEmptyTag_AndTakesAnImageAfterAFailedCall()
        Dim t1 As Integer = m_Img.ADRCreateTemplateFromGdPictureImage(NewImage())
        ' An empty tag is refused, while a non-empty tag is kept and read back.
        Assert.False(m_Img.ADRSetTemplateTag(t1, ""))
        Assert.True(m_Img.ADRSetTemplateTag(t1, "Invoice"))
        Assert.Equal("Invoice", m_Img.ADRGetTemplateTag(t1))
        ' A call on an unknown template fails; the next image is still added.
        Assert.Equal(GdPictureStatus.TemplateNotFound, m_Img.ADRAddGdPictureImageToTemplate(-1, NewImage()))
        ' The failed call leaves t1 able to take the next image, giving it two.
        Assert.Equal(GdPictureStatus.OK, m_Img.ADRAddGdPictureImageToTemplate(t1, NewImage("Red", "Lime")))
        Assert.Equal(2, m_Img.ADRGetTemplateImageCount(t1))
    End Sub

    <Fact>
    Public Sub TransparentColourMissingFromASmallPalette_IsAppended_AndTheImageKeepsItsColours()
        Dim id As Integer = NewImage("White", "Black")
        ' A 1 bpp image has a two-entry palette, white and black, before the transparent colour is
        ' set.
        Assert.Equal(GdPictureStatus.OK, m_Img.ConvertTo1Bpp(id))
        Dim before() As Color = Nothing, n As Integer
        Assert.Equal(GdPictureStatus.OK, m_Img.PaletteGet(id, before, n))
        Assert.Equal(2, n)
        ' Red is not in the palette, so it is appended as entry 2 with alpha 0, and entries 0 and
        ' 1 keep their colours.
        Assert.Equal(GdPictureStatus.OK, m_Img.PaletteSetTransparentColor(id, Color.Red))
        Dim after() As Color = Nothing
        Assert.Equal(GdPictureStatus.OK, m_Img.PaletteGet(id, after, n))
        Assert.Equal(3, n)
        Assert.Equal(before(0).ToArgb(), after(0).ToArgb())
        Assert.Equal(before(1).ToArgb(), after(1).ToArgb())
        Assert.Equal(Color.FromArgb(0, 255, 0, 0).ToArgb(), after(2).ToArgb())
        ' The pixels still index the first two entries, so the image looks the same.
        AssertColor(Color.White, m_Img.PixelGetColor(id, 3, 3))
        AssertColor(Color.Black, m_Img.PixelGetColor(id, 30, 3))
    End Sub

    <Fact>
    Public Sub Http_DownloadWithoutALength_GivesExactlyTheBytesSent()
        Dim sent() As Byte = {1, 2, 3, 4, 5, 6, 7, 8, 9, 10}
        Dim port As Integer = FreePort()
        Using server As New HttpListener()
            server.Prefixes.Add("http://127.0.0.1:" & port & "/")
            server.Start()
            Dim serve As Threading.Tasks.Task = Threading.Tasks.Task.Run(
                Sub()
                    Dim ctx As HttpListenerContext = server.GetContext()
                    ' Chunked sending means the response carries no Content-Length, so the client
                    ' must read to the end of the stream.
                    ctx.Response.SendChunked = True
                    ctx.Response.OutputStream.Write(sent, 0, sent.Length)
                    ctx.Response.Close()
                End Sub)
            Dim got() As Byte = Nothing
            Dim wt As New cWebTransfer()
            ' got must equal the ten bytes exactly, neither cut short nor padded.
            Assert.Equal(GdPictureStatus.OK, wt.HTTPDownload("http://127.0.0.1:" & port & "/data.bin", "", "", got))
            wt.Close()
            Assert.Equal(sent, got)
            Assert.True(serve.Wait(10000))
        End Using
    End Sub

    ''' <summary>The minus operator at an offset: a channel that would go below 0 stays 0, the rest is subtracted, and the page around the area is untouched.</summary>
    <Fact>
    Public Sub DrawGdPictureImageOP_Minus_StopsAtZero_AtAnOffset()
        ' Named Lime is 0, 255, 0 and Gray is 128, 128, 128.
        Dim page As Integer = NewImage("Lime", "Lime"), stamp As Integer = NewImage("Gray", "Gray")
        ' The stamp covers columns 25 to 34 and rows 10 to 19 of the page.
        Assert.Equal(GdPictureStatus.OK, m_Img.DrawGdPictureImageOP(stamp, page, 25, 10, 10, 10, TorsaLio.Operators.OperatorLess, Drawing2D.InterpolationMode.NearestNeighbor))
        ' Lime minus grey: red 0 - 128 stops at 0, green 255 - 128 = 127, and blue 0 - 128 stops
        ' at 0.
        AssertColor(Color.FromArgb(0, 127, 0), m_Img.PixelGetColor(page, 30, 15))
        ' 5,5 lies outside the drawn area and keeps lime.
        AssertColor(Color.Lime, m_Img.PixelGetColor(page, 5, 5))
    End Sub

    <Fact>
    Public Sub RgbToCmyk_GivesTheBlackComponent()
        ' k starts at -1, so the assertion proves the call wrote the black component.
        Dim c, m, y As Integer, k As Integer = -1
        ' R=100, G=150, B=200: plain CMY 155, 105, 55, so K = 55.
        m_Img.ColorRGBtoCMYK(100, 150, 200, c, m, y, k)
        ' C, M and Y are rescaled over 255 - K = 200: C = (155 - 55) * 255 / 200 = 127.5, rounded
        ' to 128; M = 50 * 255 / 200 = 63.75, rounded to 64; Y = 0.
        Assert.Equal(New Integer() {128, 64, 0, 55}, New Integer() {c, m, y, k})
    End Sub

    <Fact>
    Public Sub MultipageTiff_UpdatedWithNoPageSelected_TakesTheNewImage()
        ' Deleting the only page leaves the container with no page selected.
        Dim mp As Integer
        ' The container starts with its one 40 x 30 page.
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.TiffCreateFromImage(NewImage(), mp))
        Track(mp)
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.TiffDeletePage(mp, 1))
        Dim page As Integer = NewImage("Lime", "Lime")
        ' With no page selected, the update puts the whole lime image into the container, checked
        ' by width and colour.
        GdPictureBitmapManager.UpdateGdPictureImage(mp, page)
        Assert.Equal(40, m_Img.GetWidth(mp))
        AssertColor(Color.Lime, m_Img.PixelGetColor(mp, 5, 5))
    End Sub

    <Fact>
    Public Sub Http_NewAsyncDownloadWaitsForTheRunningOneToEnd()
        ' The first file comes in two parts a second apart; the second file at once.
        Dim port As Integer = FreePort()
        Using server As New HttpListener()
            server.Prefixes.Add("http://127.0.0.1:" & port & "/")
            server.Start()
            Dim serve As Threading.Tasks.Task = Threading.Tasks.Task.Run(
                Sub()
                    Dim handlers As New List(Of Threading.Tasks.Task)
                    For i As Integer = 1 To 2
                        Dim ctx As HttpListenerContext = server.GetContext()
                        ' Each request is handled in its own task, so the second can be served
                        ' while the first is still sleeping.
                        handlers.Add(Threading.Tasks.Task.Run(
                            Sub()
                                ' Only first.bin is slow: it sends 4096 bytes of 1, flushes, waits
                                ' a second and sends the other half. second.bin sends its 8192
                                ' bytes of 2 at once.
                                Dim slow As Boolean = ctx.Request.Url.AbsolutePath = "/first.bin"
                                Dim part(4095) As Byte
                                For k As Integer = 0 To part.Length - 1 : part(k) = If(slow, 1, 2) : Next
                                ' The full 8192-byte length is announced up front, so the client
                                ' waits for the second half.
                                ctx.Response.ContentLength64 = 2 * part.Length
                                ctx.Response.OutputStream.Write(part, 0, part.Length)
                                ctx.Response.OutputStream.Flush()
                                If slow Then Threading.Thread.Sleep(1000)
                                ctx.Response.OutputStream.Write(part, 0, part.Length)
                                ctx.Response.Close()
                            End Sub))
                    Next
                    Threading.Tasks.Task.WaitAll(handlers.ToArray())
                End Sub)
            Dim ends As New List(Of KeyValuePair(Of GdPictureStatus, Byte()))
            Dim wt As New cWebTransfer()
            ' The handler may run on a thread other than the test's, so additions to the list are
            ' locked.
            AddHandler wt.EndTransfser, Sub(status, data, download)
                                            SyncLock ends
                                                ends.Add(New KeyValuePair(Of GdPictureStatus, Byte())(status, data))
                                            End SyncLock
                                        End Sub
            Assert.Equal(GdPictureStatus.OK, wt.HTTPDownloadAsync("http://127.0.0.1:" & port & "/first.bin", "", ""))
            ' The 300 ms pause puts the first download into its one-second gap before the second
            ' one starts.
            Threading.Thread.Sleep(300)
            Assert.Equal(GdPictureStatus.OK, wt.HTTPDownloadAsync("http://127.0.0.1:" & port & "/second.bin", "", ""))
            ' The first download has ended, as cancelled, before the second one runs.
            SyncLock ends
                Assert.Equal(1, ends.Count)
                Assert.Equal(GdPictureStatus.Aborted, ends(0).Key)
            End SyncLock
            ' The second download gets up to ten seconds to report its end.
            Dim deadline As Date = Date.Now.AddSeconds(10)
            While Date.Now < deadline AndAlso ends.Count < 2
                Threading.Thread.Sleep(20)
            End While
            wt.Close()
            Assert.Equal(2, ends.Count)
            Assert.Equal(GdPictureStatus.OK, ends(1).Key)
            ' The second result is the 8192 bytes of value 2 from second.bin, with no data from
            ' the aborted first download.
            Assert.Equal(Enumerable.Repeat(CByte(2), 8192).ToArray(), ends(1).Value)
            Assert.True(serve.Wait(10000))
        End Using
    End Sub

End Class
