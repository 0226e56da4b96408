Option Strict Off
Option Explicit On

Imports System.Drawing.Imaging
Imports TorreZo

''' <summary>
''' The filters add and subtract channel values as whole numbers (sums of three channels against
''' 380 or 765, sums of neighbours divided by their count), and a new indexed image keeps the depth
''' it was asked for. Pages are 641 x 480, an odd row width.
''' </summary>
Public Class FilterArithmeticTests
    Inherits StoreTest

    Private Shared Function PixelFormatOf(ByVal nImage As Integer) As PixelFormat
        Dim nFormat As PixelFormat
        Assert.Equal(GdPictureStatus.OK, modMain.GetImagePixelFormat(nImage, nFormat))
        Return nFormat
    End Function

    ''' <summary>The dark pixels (red below 128) of the image, read back from its PNG file.</summary>
    Private Function DarkPixels(ByVal nImage As Integer) As List(Of Point)
        Dim sFile As String = Path.Combine(m_Dir, Guid.NewGuid().ToString("N") & ".png")
        Assert.Equal(GdPictureStatus.OK, modMain.SaveAsPNG(nImage, sFile))
        Dim arDark As New List(Of Point)
        Using bmp As New Bitmap(sFile), argb As New Bitmap(bmp.Width, bmp.Height, PixelFormat.Format32bppArgb)
            Using g = Graphics.FromImage(argb)
                g.DrawImage(bmp, 0, 0, bmp.Width, bmp.Height)
            End Using
            Dim bd As System.Drawing.Imaging.BitmapData = argb.LockBits(New Rectangle(0, 0, argb.Width, argb.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            Dim arPixels(bd.Stride * bd.Height - 1) As Byte
            Runtime.InteropServices.Marshal.Copy(bd.Scan0, arPixels, 0, arPixels.Length)
            argb.UnlockBits(bd)
            For y As Integer = 0 To argb.Height - 1
                For x As Integer = 0 To argb.Width - 1
                    If arPixels(y * bd.Stride + x * 4 + 2) < 128 Then arDark.Add(New Point(x, y))
                Next
            Next
        End Using
        Return arDark
    End Function

    ''' <summary>
    ''' A white 641 x 480 bitonal page with a 20 x 20 black square at (300, 200) and, if asked, one
    ''' isolated black dot at (100, 100) and a one-pixel horizontal line from (50, 400) to (589, 400).
    ''' </summary>
    Private Function BitonalPage(ByVal oImaging As TorreZoImaging, ByVal bMarks As Boolean) As Integer
        Dim nImage As Integer = oImaging.CreateNewGdPictureImage(641, 480, CShort(24), Color.White)
        If bMarks Then
            Dim oFill As Action(Of Integer, Integer, Integer, Integer) =
                Sub(x0, y0, w, h)
                    For y As Integer = y0 To y0 + h - 1
                        For x As Integer = x0 To x0 + w - 1
                            Assert.Equal(GdPictureStatus.OK, modMain.SetPixelColor(nImage, x, y, Color.Black))
                        Next
                    Next
                End Sub
            oFill(300, 200, 20, 20)
            oFill(100, 100, 1, 1)
            oFill(50, 400, 540, 1)
        End If
        Assert.Equal(GdPictureStatus.OK, oImaging.ConvertTo1Bpp(nImage))
        Assert.Equal(PixelFormat.Format1bppIndexed, PixelFormatOf(nImage))
        Return nImage
    End Function

    <Fact>
    Public Sub FlatGreyKeepsItsValueThroughGrayscaleAndBlur()
        Dim oImaging As New TorreZoImaging
        Dim cGrey As Color = Color.FromArgb(128, 128, 128)
        Dim nGrey As Integer = oImaging.CreateNewGdPictureImage(641, 480, CShort(24), cGrey)
        Assert.Equal(GdPictureStatus.OK, oImaging.FxGrayscale(nGrey))
        Assert.Equal(cGrey.ToArgb, PixelOf(nGrey, 320, 240).ToArgb)
        Assert.Equal(cGrey.ToArgb, PixelOf(nGrey, 640, 479).ToArgb)
        ' Each channel of a bluish grey becomes the mean of the three: (90 + 120 + 210) / 3 = 140.
        Dim nBluish As Integer = oImaging.CreateNewGdPictureImage(641, 480, CShort(24), Color.FromArgb(90, 120, 210))
        Assert.Equal(GdPictureStatus.OK, oImaging.FxGrayscale(nBluish))
        Assert.Equal(Color.FromArgb(140, 140, 140).ToArgb, PixelOf(nBluish, 320, 240).ToArgb)

        Dim nBlurred As Integer = oImaging.CreateNewGdPictureImage(641, 480, CShort(24), Color.FromArgb(200, 160, 100))
        Assert.Equal(GdPictureStatus.OK, oImaging.FxBlur(nBlurred))
        Assert.Equal(Color.FromArgb(200, 160, 100).ToArgb, PixelOf(nBlurred, 320, 240).ToArgb)
        Assert.Equal(Color.FromArgb(200, 160, 100).ToArgb, PixelOf(nBlurred, 639, 478).ToArgb)
        modMain.DisposeImage(nGrey)
        modMain.DisposeImage(nBluish)
        modMain.DisposeImage(nBlurred)
    End Sub

    <Fact>
    Public Sub BitonalPageIsBitonalAndItsFiltersKeepTheWhite()
        Dim oImaging As New TorreZoImaging
        Dim nBlank As Integer = BitonalPage(oImaging, False)
        Assert.True(oImaging.IsBitonal(nBlank))
        Assert.Equal(GdPictureStatus.OK, oImaging.FxBitonaRemoveLinesH(nBlank))
        Assert.Equal(GdPictureStatus.OK, oImaging.FxBitonalRemoveIsolatedDots8(nBlank))
        Assert.Equal(PixelFormat.Format1bppIndexed, PixelFormatOf(nBlank))
        Assert.Empty(DarkPixels(nBlank))
        modMain.DisposeImage(nBlank)
    End Sub

    <Fact>
    Public Sub BitonalFiltersRemoveTheDotAndTheLineOnly()
        Dim oImaging As New TorreZoImaging
        Dim nPage As Integer = BitonalPage(oImaging, True)
        Assert.True(oImaging.IsBitonal(nPage))
        Assert.Equal(400 + 1 + 540, DarkPixels(nPage).Count)
        Assert.Equal(GdPictureStatus.OK, oImaging.FxBitonalRemoveIsolatedDots8(nPage))
        Assert.Equal(GdPictureStatus.OK, oImaging.FxBitonaRemoveLinesH(nPage))
        Assert.Equal(PixelFormat.Format1bppIndexed, PixelFormatOf(nPage))
        Dim arDark As List(Of Point) = DarkPixels(nPage)
        Assert.Equal(400, arDark.Count)
        Assert.All(arDark, Sub(p) Assert.True(p.X >= 300 AndAlso p.X < 320 AndAlso p.Y >= 200 AndAlso p.Y < 220, p.ToString()))
        modMain.DisposeImage(nPage)
    End Sub

    <Fact>
    Public Sub NewIndexedImageHasTheAskedDepth()
        Dim oImaging As New TorreZoImaging
        For Each nFormat As PixelFormat In {PixelFormat.Format1bppIndexed, PixelFormat.Format4bppIndexed, PixelFormat.Format8bppIndexed}
            Dim nImage As Integer = oImaging.CreateNewGdPictureImage(641, 480, CShort(Image.GetPixelFormatSize(nFormat)), Color.White)
            Assert.Equal(GdPictureStatus.OK, oImaging.GetStat())
            Assert.Equal(nFormat, PixelFormatOf(nImage))
            Dim nWidth As Integer
            modMain.GetWidth(nImage, nWidth)
            Assert.Equal(641, nWidth)
            modMain.DisposeImage(nImage)
        Next
    End Sub

    <Fact>
    Public Sub ResizedIndexedImageKeepsItsDepth()
        Dim oImaging As New TorreZoImaging
        Dim nImage As Integer = oImaging.CreateNewGdPictureImage(641, 480, CShort(8), Color.White)
        Assert.Equal(GdPictureStatus.OK, oImaging.Resize(nImage, 321, 240, Drawing2D.InterpolationMode.Bilinear))
        Assert.Equal(PixelFormat.Format8bppIndexed, PixelFormatOf(nImage))
        Dim nWidth As Integer
        modMain.GetWidth(nImage, nWidth)
        Assert.Equal(321, nWidth)
        modMain.DisposeImage(nImage)
    End Sub

    ''' <summary>Subtracting a brighter source leaves the destination channel black (0), not white.</summary>
    <Fact>
    Public Sub SubtractingABrighterSourceClampsAtBlack()
        Dim oImaging As New TorreZoImaging
        Dim nDst As Integer = oImaging.CreateNewGdPictureImage(8, 8, CShort(24), Color.FromArgb(100, 100, 100))
        Dim nSrc As Integer = oImaging.CreateNewGdPictureImage(8, 8, CShort(24), Color.FromArgb(200, 50, 200))
        Assert.Equal(GdPictureStatus.OK, oImaging.DrawTorreZoImageOPRect(nSrc, nDst, 0, 0, 8, 8, 0, 0, 8, 8, Operators.OperatorLess, Drawing2D.InterpolationMode.NearestNeighbor))
        Assert.Equal(Color.FromArgb(0, 50, 0).ToArgb, PixelOf(nDst, 4, 4).ToArgb)
        modMain.DisposeImage(nSrc)
        modMain.DisposeImage(nDst)
    End Sub

    ''' <summary>
    ''' Pixelize averages 3 x 3 blocks from the left edge: on a white 7 x 3 image with one black pixel
    ''' at (0, 0), the first block turns to 8 x 255 / 9 = 226 and the others stay white.
    ''' </summary>
    <Fact>
    Public Sub PixelizeAveragesTheBlocksFromTheLeftEdge()
        Dim oImaging As New TorreZoImaging
        Dim nImage As Integer = oImaging.CreateNewGdPictureImage(7, 3, CShort(24), Color.White)
        Assert.Equal(GdPictureStatus.OK, modMain.SetPixelColor(nImage, 0, 0, Color.Black))
        Assert.Equal(GdPictureStatus.OK, oImaging.FxPixelize(nImage))
        For y As Integer = 0 To 2
            For x As Integer = 0 To 6
                Assert.Equal(If(x < 3, Color.FromArgb(226, 226, 226), Color.White).ToArgb, PixelOf(nImage, x, y).ToArgb)
            Next
        Next
        modMain.DisposeImage(nImage)
    End Sub

    ''' <summary>
    ''' Twirl (factor 1) on an 8 x 6 image of coloured columns: the centre (3, 2) keeps its own
    ''' colour, and (7, 4), whose source is the last pixel (7, 5), takes the last column's.
    ''' </summary>
    <Fact>
    Public Sub TwirlReadsItsSourceColumn()
        Dim oImaging As New TorreZoImaging
        Dim nImage As Integer = oImaging.CreateNewGdPictureImage(8, 6, CShort(24), Color.White)
        For y As Integer = 0 To 5
            For x As Integer = 0 To 7
                Assert.Equal(GdPictureStatus.OK, modMain.SetPixelColor(nImage, x, y, Color.FromArgb(x * 30, 0, 0)))
            Next
        Next
        Assert.Equal(GdPictureStatus.OK, oImaging.FxTwirl(nImage, 1))
        Assert.Equal(Color.FromArgb(90, 0, 0).ToArgb, PixelOf(nImage, 3, 2).ToArgb)
        Assert.Equal(Color.FromArgb(210, 0, 0).ToArgb, PixelOf(nImage, 7, 4).ToArgb)
        modMain.DisposeImage(nImage)
    End Sub

    ''' <summary>
    ''' Swirl (factor 1) on a 20 x 20 image whose pixel (x, y) is (10x, 10y, 100): (12, 0), right of the
    ''' centre, turns by the same angle as its neighbours on its own side and takes the colour of (17, 4),
    ''' not (2, 3) or (1, 4).
    ''' </summary>
    <Fact>
    Public Sub SwirlTurnsEveryPixelByItsPolarAngle()
        Dim oImaging As New TorreZoImaging
        Dim nImage As Integer = oImaging.CreateNewGdPictureImage(20, 20, CShort(24), Color.White)
        For y As Integer = 0 To 19
            For x As Integer = 0 To 19
                Assert.Equal(GdPictureStatus.OK, modMain.SetPixelColor(nImage, x, y, Color.FromArgb(x * 10, y * 10, 100)))
            Next
        Next
        Assert.Equal(GdPictureStatus.OK, oImaging.FxSwirl(nImage, 1))
        Assert.Equal(Color.FromArgb(170, 40, 100).ToArgb, PixelOf(nImage, 12, 0).ToArgb)
        modMain.DisposeImage(nImage)
    End Sub

    ''' <summary>
    ''' A pattern that turns a black 3 x 3 block into (0, 200, 200), on a black 4 x 3 image: the
    ''' windows centred on (1, 1) and (2, 1) overlap and both match the source, so (3, 1) turns too.
    ''' </summary>
    <Fact>
    Public Sub MatrixFilterFindsOverlappingMatchesInTheSource()
        Dim oImaging As New TorreZoImaging
        Dim nImage As Integer = oImaging.CreateNewGdPictureImage(4, 3, CShort(24), Color.Black)
        Dim oPattern As New modTypes.Matrix3x3xFilter()
        oPattern.Matrix3x3xIN.Initialize()
        oPattern.Matrix3x3xOUT.Initialize()
        For i As Integer = 0 To 8
            oPattern.Matrix3x3xOUT.n3xPixelsMatrix(i).Green = 200
            oPattern.Matrix3x3xOUT.n3xPixelsMatrix(i).Blue = 200
        Next
        Dim oFilters As New cFilters()
        oFilters.CheckLicense = False
        Dim rect As New modTypes.RECT() With {.Bottom = 3, .RightRect = 4}
        Assert.Equal(GdPictureStatus.OK, oFilters.ApplyFilter(cFilters.GdPictureFilter.fMATRIX, nImage, 0, rect, oPattern))
        Assert.Equal(Color.FromArgb(0, 200, 200).ToArgb, PixelOf(nImage, 3, 1).ToArgb)
        modMain.DisposeImage(nImage)
    End Sub

End Class
