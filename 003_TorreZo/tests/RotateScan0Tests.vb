Option Strict Off
Option Explicit On

Imports TorreZo

''' <summary>
''' Pages turned any number of times keep their pixels, and bytes written through the pointer
''' GetBits gives reach the image. The public calls run the core licence check, whose message is
''' answered as a user would.
''' </summary>
Public Class RotateScan0Tests
    Inherits StoreTest

    Private ReadOnly m_Imaging As New TorreZoImaging

    ''' <summary>The image CreateGdPictureImageFromDIB makes of the packed DIB in a global block.</summary>
    Private Function ImageFromDib(ByVal arDib() As Byte) As Integer
        Dim hDib As IntPtr = Runtime.InteropServices.Marshal.AllocHGlobal(arDib.Length)
        Runtime.InteropServices.Marshal.Copy(arDib, 0, hDib, arDib.Length)
        ImageFromDib = m_Imaging.CreateGdPictureImageFromDIB(hDib)
        Runtime.InteropServices.Marshal.FreeHGlobal(hDib)
    End Function

    ''' <summary>
    ''' Turns the image 90, 270, 180 and 180 degrees; after each turn its top-left red mark (of a
    ''' W x H image) stands in the corner it was turned to, and the opposite corner stays white.
    ''' </summary>
    Private Sub TurnAndCheck(ByVal nImage As Integer, ByVal W As Integer, ByVal H As Integer)
        For Each oStep As Object() In {New Object() {RotateFlipType.Rotate90FlipNone, H, W, H - 1, 0},
                                       New Object() {RotateFlipType.Rotate270FlipNone, W, H, 0, 0},
                                       New Object() {RotateFlipType.Rotate180FlipNone, W, H, W - 1, H - 1},
                                       New Object() {RotateFlipType.Rotate180FlipNone, W, H, 0, 0}}
            Assert.Equal(GdPictureStatus.OK, m_Imaging.Rotate(nImage, CType(oStep(0), RotateFlipType)))
            Dim nWidth, nHeight As Integer
            modMain.GetWidth(nImage, nWidth)
            modMain.GetHeight(nImage, nHeight)
            Assert.Equal(CInt(oStep(1)), nWidth)
            Assert.Equal(CInt(oStep(2)), nHeight)
            Dim x As Integer = CInt(oStep(3)), y As Integer = CInt(oStep(4))
            Assert.Equal(Color.Red.ToArgb, m_Imaging.PixelGetColor(nImage, x, y).ToArgb)
            Assert.Equal(Color.White.ToArgb, m_Imaging.PixelGetColor(nImage, nWidth - 1 - x, nHeight - 1 - y).ToArgb)
        Next
    End Sub

    <Fact>
    Public Sub PageDrawnInMemoryTurnsAllTheWayRound()
        Dim nImage As Integer = m_Imaging.CreateNewGdPictureImage(850, 1100, CShort(24), Color.White)
        Assert.NotEqual(0, nImage)
        Assert.Equal(GdPictureStatus.OK, m_Imaging.DrawFilledRectangle(nImage, 0, 0, 10, 10, Color.Red, False))
        TurnAndCheck(nImage, 850, 1100)
        m_Imaging.ReleaseGdPictureImage(nImage)
    End Sub

    <Fact>
    Public Sub LoadedPngTurnsAllTheWayRound()
        Dim sFile As String = Path.Combine(m_Dir, "page.png")
        Using bmp As New Bitmap(641, 480, Imaging.PixelFormat.Format24bppRgb)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.White)
            End Using
            bmp.SetPixel(0, 0, Color.Red)
            bmp.Save(sFile, Imaging.ImageFormat.Png)
        End Using
        Dim nImage As Integer = m_Imaging.CreateGdPictureImageFromFile(sFile)
        Assert.NotEqual(0, nImage)
        TurnAndCheck(nImage, 641, 480)
        m_Imaging.ReleaseGdPictureImage(nImage)
    End Sub

    ''' <summary>Page 2 of a 3-page 24 bpp TIFF (written by hand: libgdiplus writes no multipage file).</summary>
    <Fact>
    Public Sub SecondPageOfATiffTurnsAllTheWayRound()
        Const W As Integer = 850, H As Integer = 1100
        Dim sFile As String = Path.Combine(m_Dir, "pages.tif")
        Using oWriter As New BinaryWriter(File.Create(sFile))
            oWriter.Write(New Byte() {73, 73, 42, 0})
            oWriter.Write(8)
            For nPage As Integer = 0 To 2
                Dim nBits As Integer = CInt(oWriter.BaseStream.Position) + 2 + 10 * 12 + 4
                Dim nPixels As Integer = nBits + 8
                oWriter.Write(CShort(10))
                For Each arEntry As Integer() In {({256, 3, 1, W}), ({257, 3, 1, H}), ({258, 3, 3, nBits}), ({259, 3, 1, 1}), ({262, 3, 1, 2}), ({273, 4, 1, nPixels}), ({277, 3, 1, 3}), ({278, 3, 1, H}), ({279, 4, 1, W * H * 3}), ({284, 3, 1, 1})}
                    oWriter.Write(CShort(arEntry(0))) : oWriter.Write(CShort(arEntry(1))) : oWriter.Write(arEntry(2)) : oWriter.Write(arEntry(3))
                Next
                oWriter.Write(If(nPage = 2, 0, nPixels + W * H * 3))
                oWriter.Write(New Short() {8, 8, 8, 8}.SelectMany(Function(n) BitConverter.GetBytes(n)).ToArray())
                Dim arPixels(W * H * 3 - 1) As Byte
                For i As Integer = 0 To arPixels.Length - 1
                    arPixels(i) = 255
                Next
                ' Page 2 is marked red in its top-left corner, the others green.
                arPixels(1) = 0 : arPixels(2) = 0
                If nPage <> 1 Then arPixels(0) = 0 : arPixels(1) = 255
                oWriter.Write(arPixels)
            Next
        End Using
        Dim nImage As Integer = m_Imaging.CreateGdPictureImageFromFile(sFile)
        Assert.NotEqual(0, nImage)
        Assert.Equal(GdPictureStatus.OK, m_Imaging.TiffSelectPage(nImage, 2))
        TurnAndCheck(nImage, W, H)
        m_Imaging.ReleaseGdPictureImage(nImage)
    End Sub

    ''' <summary>A byte written through GetBits of a 641 x 480 24 bpp image is in the saved file.</summary>
    <Fact>
    Public Sub ByteWrittenThroughGetBitsIsSaved()
        Dim nImage As Integer = m_Imaging.CreateNewGdPictureImage(641, 480, CShort(24), Color.White)
        Assert.NotEqual(0, nImage)
        Dim pBits As IntPtr = m_Imaging.GetBits(nImage)
        Assert.Equal(GdPictureStatus.OK, m_Imaging.GetStat())
        Dim nStride As Integer = m_Imaging.GetStride(nImage)
        Assert.Equal(1924, nStride)
        ' Pixel (640, 479) is its row's last three bytes, blue green red: made pure blue.
        Dim nAt As Integer = 479 * nStride + 640 * 3
        Runtime.InteropServices.Marshal.WriteByte(pBits, nAt + 1, 0)
        Runtime.InteropServices.Marshal.WriteByte(pBits, nAt + 2, 0)
        Dim sFile As String = Path.Combine(m_Dir, "written.png")
        Assert.Equal(GdPictureStatus.OK, m_Imaging.SaveAsPNG(nImage, sFile))
        m_Imaging.ReleaseGdPictureImage(nImage)
        Using bmp As New Bitmap(sFile)
            Assert.Equal(Color.Blue.ToArgb, bmp.GetPixel(640, 479).ToArgb)
            Assert.Equal(Color.White.ToArgb, bmp.GetPixel(639, 479).ToArgb)
        End Using
    End Sub

    ''' <summary>A 641 x 480 24 bpp bitmap's pixels, copied in through the image's pointer, are in the saved file.</summary>
    <Fact>
    Public Sub ImageMadeFromABitmapIsSavedWithItsPixels()
        Dim nImage As Integer
        Using bmp As New Bitmap(641, 480, Imaging.PixelFormat.Format24bppRgb)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.White)
            End Using
            bmp.SetPixel(640, 479, Color.Blue)
            nImage = m_Imaging.CreateGdPictureImageFromBitmap(bmp)
        End Using
        Assert.NotEqual(0, nImage)
        Dim sFile As String = Path.Combine(m_Dir, "frombitmap.png")
        Assert.Equal(GdPictureStatus.OK, m_Imaging.SaveAsPNG(nImage, sFile))
        m_Imaging.ReleaseGdPictureImage(nImage)
        Using bmp As New Bitmap(sFile)
            Assert.Equal(Color.Blue.ToArgb, bmp.GetPixel(640, 479).ToArgb)
            Assert.Equal(Color.White.ToArgb, bmp.GetPixel(0, 0).ToArgb)
        End Using
    End Sub

    ''' <summary>Bytes read as a structure are left free to be collected afterwards.</summary>
    <Fact>
    Public Sub BytesReadAsAStructureCanBeCollectedAfterwards()
        Dim oWeak As WeakReference = Nothing
        Dim nValue As Integer
        ' On a thread of its own, so no stack slot of the test keeps the bytes alive.
        Dim oReader As New Threading.Thread(Sub()
                                                Dim arData() As Byte = {1, 2, 3, 4}
                                                oWeak = New WeakReference(arData)
                                                nValue = CInt(modHelper.DataToStruct(arData, GetType(Integer)))
                                            End Sub)
        oReader.Start()
        oReader.Join()
        Assert.Equal(&H4030201, nValue)
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        Assert.False(oWeak.IsAlive)
    End Sub

    ''' <summary>
    ''' A 4 x 2 8 bpp DIB whose header lists 2 colours (red, blue), not 256: its pixels are read from
    ''' right after those 2 palette entries.
    ''' </summary>
    <Fact>
    Public Sub DibWithAShortPaletteLoadsItsPixels()
        ' Rows bottom-up: the bottom row blue red red blue, the top row red blue blue red. The
        ' block runs on past the pixels with zeros, as far as a full palette would reach.
        Dim arDib(40 + 2 * 4 + 2 * 4 + 1100 - 1) As Byte
        For Each arField As Integer() In {({0, 40}), ({4, 4}), ({8, 2}), ({12, 1 Or 8 << 16}), ({20, 8}), ({32, 2})}
            BitConverter.GetBytes(arField(1)).CopyTo(arDib, arField(0))
        Next
        Array.Copy(New Byte() {0, 0, 255, 0, 255, 0, 0, 0}, 0, arDib, 40, 8)
        Array.Copy(New Byte() {1, 0, 0, 1, 0, 1, 1, 0}, 0, arDib, 48, 8)
        Dim nImage As Integer = ImageFromDib(arDib)
        Assert.NotEqual(0, nImage)
        Assert.Equal(Color.Red.ToArgb, PixelOf(nImage, 0, 0).ToArgb)
        Assert.Equal(Color.Blue.ToArgb, PixelOf(nImage, 1, 0).ToArgb)
        Assert.Equal(Color.Blue.ToArgb, PixelOf(nImage, 0, 1).ToArgb)
        Assert.Equal(Color.Red.ToArgb, PixelOf(nImage, 1, 1).ToArgb)
        m_Imaging.ReleaseGdPictureImage(nImage)
    End Sub

    ''' <summary>
    ''' SaveAsWMF of an image already released, which gives no device context to make the metafile
    ''' against (the metafile cannot be made), gives a status, not an exception.
    ''' </summary>
    <Fact>
    Public Sub SaveAsWmfOfAReleasedImageGivesAStatus()
        Dim nImage As Integer = m_Imaging.CreateNewGdPictureImage(20, 10, CShort(24), Color.White)
        Assert.NotEqual(0, nImage)
        m_Imaging.ReleaseGdPictureImage(nImage)
        Assert.Equal(GdPictureStatus.InvalidParameter, m_Imaging.SaveAsWMF(nImage, Path.Combine(m_Dir, "page.wmf")))
    End Sub

    ''' <summary>
    ''' A 2 x 1 32 bpp DIB with its three colour masks after the header (BI_BITFIELDS), red then blue:
    ''' its pixels are read from after the masks.
    ''' </summary>
    <Fact>
    Public Sub DibWithColourMasksLoadsItsPixels()
        Dim arDib(40 + 12 + 8 + 16 - 1) As Byte
        For Each arField As Integer() In {({0, 40}), ({4, 2}), ({8, 1}), ({12, 1 Or 32 << 16}), ({16, 3}), ({20, 8}), ({40, &HFF0000}), ({44, &HFF00}), ({48, &HFF})}
            BitConverter.GetBytes(arField(1)).CopyTo(arDib, arField(0))
        Next
        Array.Copy(New Byte() {0, 0, 255, 0, 255, 0, 0, 0}, 0, arDib, 52, 8)
        Dim nImage As Integer = ImageFromDib(arDib)
        Assert.NotEqual(0, nImage)
        Assert.Equal(Color.Red.ToArgb, PixelOf(nImage, 0, 0).ToArgb)
        Assert.Equal(Color.Blue.ToArgb, PixelOf(nImage, 1, 0).ToArgb)
        m_Imaging.ReleaseGdPictureImage(nImage)
    End Sub

End Class
