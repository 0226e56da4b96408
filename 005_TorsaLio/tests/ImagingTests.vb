Option Strict Off
Option Explicit On

Imports GdPictureStatus = TorreZo.GdPictureStatus
Imports DocumentFormat = TorreZo.DocumentFormat

''' <summary>
''' The image jobs of the library on images the tests make. The public GdPictureImaging calls
''' begin with a licence check that shows a message box when no key is set, so the tests start
''' behind it: the image store (GdPictureBitmapManager) and the barcode writer the public calls
''' hand on to.
''' </summary>
Public Class ImagingTests
    Inherits ImageStoreTest

    ''' <summary>
    ''' An 8 x 6 picture: red left half, blue right half, saved in the given format.
    ''' </summary>
    Private Function MakeImageFile(ByVal name As String, ByVal format As ImageFormat) As String
        Dim p As String = Path.Combine(m_Dir, name)
        Using bmp As New Bitmap(8, 6, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.Red)
                g.FillRectangle(Brushes.Blue, 4, 0, 4, 6)
            End Using
            bmp.Save(p, format)
        End Using
        Return p
    End Function

    Private Shared Function WidthOf(ByVal id As Integer) As Integer
        Dim w As Integer
        GdPictureBitmapManager.GetWidth(id, w)
        Return w
    End Function

    Private Shared Function PixelOf(ByVal id As Integer, ByVal x As Integer, ByVal y As Integer) As Color
        Dim c As Color
        GdPictureBitmapManager.GetPixelColor(id, x, y, c)
        Return c
    End Function

    <Fact>
    Public Sub LoadFromFile_ReadsThePixels()
        Dim p As String = MakeImageFile("a.png", ImageFormat.Png)
        Dim id As Integer
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.LoadFromFile(id, p, False, True, True, True, False, DocumentFormat.DocumentFormatUNKNOWN, False, False))
        Track(id)
        Assert.True(GdPictureBitmapManager.IsValidGdPictureImage(id))
        Assert.Equal(8, WidthOf(id))
        Assert.Equal(255, PixelOf(id, 1, 1).R)
        Assert.Equal(255, PixelOf(id, 6, 1).B)
    End Sub

    <Fact>
    Public Sub LoadFromStreamBytesAndBitmap_GiveTheSameImage()
        Dim p As String = MakeImageFile("b.bmp", ImageFormat.Bmp)
        Dim fromStream, fromBytes, fromBitmap As Integer
        Using fs As New FileStream(p, FileMode.Open, FileAccess.Read)
            Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.LoadFromStream(fromStream, fs, False, True, True, False, DocumentFormat.DocumentFormatUNKNOWN))
        End Using
        Track(fromStream)
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.LoadFromByteArray(fromBytes, File.ReadAllBytes(p), False, True, True, False, False, DocumentFormat.DocumentFormatUNKNOWN))
        Track(fromBytes)
        Using bmp As New Bitmap(p)
            Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.LoadFromBitmap(fromBitmap, bmp, False))
        End Using
        Track(fromBitmap)
        For Each id As Integer In New Integer() {fromStream, fromBytes, fromBitmap}
            Assert.Equal(8, WidthOf(id))
            Assert.Equal(255, PixelOf(id, 7, 5).B)
        Next
    End Sub

    <Theory>
    <InlineData(DocumentFormat.DocumentFormatBMP)>
    <InlineData(DocumentFormat.DocumentFormatPNG)>
    <InlineData(DocumentFormat.DocumentFormatJPEG)>
    <InlineData(DocumentFormat.DocumentFormatGIF)>
    <InlineData(DocumentFormat.DocumentFormatTIFF)>
    Public Sub SaveAsByteArray_WritesAReadableImage(ByVal format As DocumentFormat)
        Dim id As Integer
        Dim p As String = MakeImageFile("c.png", ImageFormat.Png)
        GdPictureBitmapManager.LoadFromFile(id, p, False, True, True, True, False, DocumentFormat.DocumentFormatUNKNOWN, False, False)
        Track(id)
        Dim n As Integer
        Dim data() As Byte = Nothing
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.SaveAsByteArray(id, n, data, format))
        Assert.True(n > 0)
        Using ms As New MemoryStream(data, 0, n)
            Using back As New Bitmap(ms)
                Assert.Equal(8, back.Width)
                Assert.Equal(6, back.Height)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Rotate_TurnsTheImage()
        Dim id As Integer
        Dim p As String = MakeImageFile("d.png", ImageFormat.Png)
        GdPictureBitmapManager.LoadFromFile(id, p, False, True, True, True, False, DocumentFormat.DocumentFormatUNKNOWN, False, False)
        Track(id)
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.Rotate(id, RotateFlipType.Rotate90FlipNone))
        Assert.Equal(6, WidthOf(id))
        ' After a quarter turn clockwise, the red left half is on top.
        Assert.Equal(255, PixelOf(id, 2, 1).R)
        Assert.Equal(255, PixelOf(id, 2, 6).B)
    End Sub

    <Fact>
    Public Sub LoadFromFile_MissingFile_IsFileNotFound()
        Dim id As Integer
        Dim p As String = Path.Combine(m_Dir, "none.png")
        Assert.Equal(GdPictureStatus.FileNotFound, GdPictureBitmapManager.LoadFromFile(id, p, False, True, True, True, False, DocumentFormat.DocumentFormatUNKNOWN, False, False))
    End Sub

    <Fact>
    Public Sub BadImageId_IsRefused()
        Assert.False(GdPictureBitmapManager.IsValidGdPictureImage(987654))
        Dim w As Integer
        Assert.NotEqual(GdPictureStatus.OK, GdPictureBitmapManager.Rotate(987654, RotateFlipType.Rotate90FlipNone))
    End Sub

    <Fact>
    Public Sub LoadFromByteArray_UnknownFormat_IsNotLoaded()
        Dim id As Integer
        Dim junk(63) As Byte
        For i As Integer = 0 To junk.Length - 1
            junk(i) = CByte((i * 37) Mod 251)
        Next
        Assert.NotEqual(GdPictureStatus.OK, GdPictureBitmapManager.LoadFromByteArray(id, junk, False, True, True, False, False, DocumentFormat.DocumentFormatUNKNOWN))
        Assert.False(GdPictureBitmapManager.IsValidGdPictureImage(id))
    End Sub

    <Theory>
    <InlineData(Barcode1DWriterType.Barcode1DWriterCode39, "HELLO-39", ZXing.BarcodeFormat.CODE_39)>
    <InlineData(Barcode1DWriterType.Barcode1DWriterCode128, "Torsa 128", ZXing.BarcodeFormat.CODE_128)>
    <InlineData(Barcode1DWriterType.Barcode1DWriterEAN13, "4006381333931", ZXing.BarcodeFormat.EAN_13)>
    <InlineData(Barcode1DWriterType.Barcode1DWriterEAN8, "96385074", ZXing.BarcodeFormat.EAN_8)>
    <InlineData(Barcode1DWriterType.Barcode1DWriterUPCA, "036000291452", ZXing.BarcodeFormat.UPC_A)>
    <InlineData(Barcode1DWriterType.Barcode1DWriterInterleaved2of5, "123456", ZXing.BarcodeFormat.ITF)>
    Public Sub Barcode1DWriter_DrawsABarcodeThatReadsBack(ByVal type As Barcode1DWriterType, ByVal data As String, ByVal format As ZXing.BarcodeFormat)
        Dim width As Integer = TorsaLio.Internal.Barcode.Writer1D.Barcode.BarcodeWidth(type, data, "") * 3 + 60
        Using img As Bitmap = CType(TorsaLio.Internal.Barcode.Writer1D.Barcode.BarcodeCreator(type, data, False, Color.Black, Color.White, width, 80, "", "Arial", 10, 1), Bitmap)
            Dim reader As New ZXing.BarcodeReader()
            reader.Options.PossibleFormats = New List(Of ZXing.BarcodeFormat) From {format}
            reader.Options.TryHarder = True
            Dim result As ZXing.Result = reader.Decode(img)
            Assert.NotNull(result)
            Assert.Equal(data, result.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Barcode1DWriter_DataItCannotEncode_ThrowsItsErrorNumber()
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() TorsaLio.Internal.Barcode.Writer1D.Barcode.BarcodeEncodedValue(Barcode1DWriterType.Barcode1DWriterEAN13, "ABC", ""))
        Assert.Equal("1", ex.Message)
    End Sub

    <Fact>
    Public Sub LoadFromFile_Jbig2AskedForAPng_IsNotLoaded()
        Dim id As Integer
        Dim p As String = MakeImageFile("a.png", ImageFormat.Png)
        Assert.Equal(GdPictureStatus.UnknownImageFormat, GdPictureBitmapManager.LoadFromFile(id, p, False, False, True, True, False, DocumentFormat.DocumentFormatJBIG2, False, False))
        Assert.False(GdPictureBitmapManager.IsValidGdPictureImage(id))
    End Sub

    Private Declare Function GdipGetPathGradientSurroundColorCount Lib "gdiplus.dll" (ByVal brush As IntPtr, ByRef count As Integer) As Integer
    Private Declare Function GdipGetPathGradientSurroundColorsWithCount Lib "gdiplus.dll" (ByVal brush As IntPtr, ByVal argb() As Integer, ByRef count As Integer) As Integer

    ''' <summary>Three surround colours set on the path gradient brush of a triangle are the three read back.</summary>
    <Fact>
    Public Sub PathGradient_ThreeSurroundColours_AreAllSet()
        Dim path, brush As IntPtr, n As Integer
        Dim pts() As Point = {New Point(0, 0), New Point(10, 0), New Point(10, 10)}
        Dim colours() As Color = {Color.Red, Color.Lime, Color.Blue}
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.CreatePath(0, path))
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.AddPathPolygonI(path, pts(0), 3))
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.CreatePathGradientFromPath(path, brush))
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.SetPathGradientSurroundColorsWithCount(brush, colours, 3))
        GdipGetPathGradientSurroundColorCount(brush, n)
        Dim back(n - 1) As Integer
        Assert.Equal(0, GdipGetPathGradientSurroundColorsWithCount(brush, back, n))
        Assert.Equal(colours.Select(Function(c) c.ToArgb()).ToArray(), back.Take(3).ToArray())
        GdPictureBitmapManager.DeleteBrush(brush)
        GdPictureBitmapManager.DeletePath(path)
    End Sub

End Class
