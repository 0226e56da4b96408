Option Strict Off
Option Explicit On

Imports GdPictureStatus = TorreZo.GdPictureStatus
Imports System.Linq
Imports ZXing

''' <summary>
''' Barcode reading (1D, DataMatrix, QR, PDF417) on pages the tests draw. The public
''' Barcode*ReaderDoScan calls begin with the plug-in licence check, which shows a message box and
''' refuses when no key is set, so the tests start behind it: the reader classes those calls hand
''' on to.
''' </summary>
Public Class BarcodeTests
    Implements IDisposable

    Private ReadOnly m_Images As New List(Of Integer)

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each id As Integer In m_Images
            GdPictureBitmapManager.DisposeImage(id)
        Next
    End Sub

    ''' <summary>
    ''' A white page of the given size with the symbol drawn at (x, y): 24bpp, or bitonal (1bpp,
    ''' the form of a scanned document, which the readers take as it is).
    ''' </summary>
    Private Function PageWith(ByVal symbol As Bitmap, ByVal x As Integer, ByVal y As Integer, Optional ByVal w As Integer = 420, Optional ByVal h As Integer = 320, Optional ByVal bitonal As Boolean = False) As Integer
        Using page As New Bitmap(w, h, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            page.SetResolution(200, 200)
            Using g As Graphics = Graphics.FromImage(page)
                g.Clear(Color.White)
                If symbol IsNot Nothing Then g.DrawImageUnscaled(symbol, x, y)
            End Using
            Dim id As Integer
            If bitonal Then
                Using bw As Bitmap = ToBitonal(page)
                    Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.LoadFromBitmap(id, bw, False))
                End Using
            Else
                Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.LoadFromBitmap(id, page, False))
            End If
            m_Images.Add(id)
            Return id
        End Using
    End Function

    Private Shared Function ToBitonal(ByVal page As Bitmap) As Bitmap
        Dim bw As New Bitmap(page.Width, page.Height, System.Drawing.Imaging.PixelFormat.Format1bppIndexed)
        bw.SetResolution(page.HorizontalResolution, page.VerticalResolution)
        Dim bd As System.Drawing.Imaging.BitmapData = bw.LockBits(New Rectangle(0, 0, bw.Width, bw.Height), System.Drawing.Imaging.ImageLockMode.WriteOnly, System.Drawing.Imaging.PixelFormat.Format1bppIndexed)
        Dim row(bd.Stride - 1) As Byte
        For y As Integer = 0 To page.Height - 1
            Array.Clear(row, 0, row.Length)
            For x As Integer = 0 To page.Width - 1
                If page.GetPixel(x, y).R >= 128 Then row(x \ 8) = row(x \ 8) Or CByte(&H80 >> (x And 7))
            Next
            System.Runtime.InteropServices.Marshal.Copy(row, 0, New IntPtr(bd.Scan0.ToInt64() + CLng(y) * bd.Stride), row.Length)
        Next
        bw.UnlockBits(bd)
        Return bw
    End Function

    ''' <summary>The symbol's modules (no quiet zone) drawn moduleSize pixels each, black on white.</summary>
    Private Shared Function DrawSymbol(ByVal format As BarcodeFormat, ByVal text As String, ByVal moduleSize As Integer) As Bitmap
        Dim hints As New Dictionary(Of EncodeHintType, Object) From {{EncodeHintType.MARGIN, 0}}
        If format = BarcodeFormat.DATA_MATRIX Then hints(EncodeHintType.DATA_MATRIX_SHAPE) = Datamatrix.Encoder.SymbolShapeHint.FORCE_SQUARE
        Dim m As Common.BitMatrix = New MultiFormatWriter().encode(text, format, 1, 1, hints)
        Dim bmp As New Bitmap(m.Width * moduleSize, m.Height * moduleSize, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            For y As Integer = 0 To m.Height - 1
                For x As Integer = 0 To m.Width - 1
                    If m(x, y) Then g.FillRectangle(Brushes.Black, x * moduleSize, y * moduleSize, moduleSize, moduleSize)
                Next
            Next
        End Using
        Return bmp
    End Function

    Private Shared Function Whole(ByVal id As Integer) As TorsaLio.modTypes.RECT
        Dim r As TorsaLio.modTypes.RECT
        GdPictureBitmapManager.GetWidth(id, r.RightRect)
        GdPictureBitmapManager.GetHeight(id, r.Bottom)
        Return r
    End Function

    Private Shared Sub Near(ByVal expected As Integer, ByVal actual As Integer, Optional ByVal tolerance As Integer = 3)
        Assert.InRange(actual, expected - tolerance, expected + tolerance)
    End Sub

    <Fact>
    Public Sub Barcode1D_FindsTheCode128ItsWriterDrew()
        Dim data As String = "TORSA-128"
        Dim width As Integer = TorsaLio.Internal.Barcode.Writer1D.Barcode.BarcodeWidth(Barcode1DWriterType.Barcode1DWriterCode128, data, "") * 2
        Dim left As Integer, right As Integer
        Dim id As Integer
        Using symbol As Bitmap = CType(TorsaLio.Internal.Barcode.Writer1D.Barcode.BarcodeCreator(Barcode1DWriterType.Barcode1DWriterCode128, data, False, Color.Black, Color.White, width, 60, "", "Arial", 10, 1), Bitmap)
            ' Where the bars begin and end on the page.
            left = -1
            For x As Integer = 0 To symbol.Width - 1
                If symbol.GetPixel(x, 30).R < 128 Then
                    If left < 0 Then left = x
                    right = x
                End If
            Next
            id = PageWith(symbol, 60, 100, bitonal:=True)
        End Using
        Dim reader As New cBarcode1DReader()
        Assert.Equal(GdPictureStatus.OK, reader.ReadBarcodes(id, Whole(id), TorsaLio.Barcode1DReaderScanMode.BestSpeed, False, Barcode1DReaderType.Barcode1DReaderNone, False, False, 0, 1))
        Assert.Equal(1, reader.GetBarcodeCount())
        Assert.Equal(Barcode1DReaderType.Barcode1DReaderCode128, reader.GetBarcodeType(1))
        Assert.Equal(data, reader.GetBarcodeValue(1))
        Assert.True(reader.HasCheckSum(1))
        Assert.Equal(0.0, reader.GetBarcodeSkewAngle(1))
        Near(60 + left, reader.GetBarcodeX1(1))
        Near(60 + right + 1, reader.GetBarcodeX2(1))
        Near(100, reader.GetBarcodeY1(1))
        Near(160, reader.GetBarcodeY4(1))
        ' A type mask that leaves Code 128 out finds nothing.
        Assert.Equal(GdPictureStatus.OK, reader.ReadBarcodes(id, Whole(id), TorsaLio.Barcode1DReaderScanMode.BestSpeed, False, Barcode1DReaderType.Barcode1DReaderEAN13, False, False, 0, 1))
        Assert.Equal(0, reader.GetBarcodeCount())
        reader.ClearScanner()
    End Sub

    <Fact>
    Public Sub DataMatrix_IsFoundWithValueSizeAndCorners()
        Dim id As Integer
        Dim side As Integer
        Using symbol As Bitmap = DrawSymbol(BarcodeFormat.DATA_MATRIX, "DM 005 test", 6)
            side = symbol.Width
            id = PageWith(symbol, 80, 50, bitonal:=True)
        End Using
        Dim reader As New cBarcodeDMReader()
        Assert.Equal(GdPictureStatus.OK, reader.ReadBarcodes(id, Whole(id), TorsaLio.BarcodeDataMatrixReaderScanMode.BestSpeed, False, False, 1))
        Assert.Equal(1, reader.GetBarcodeCount())
        Assert.Equal("DM 005 test", reader.GetBarcodeValue(1))
        Assert.Equal(side \ 6, reader.GetBarcodeRows(1))
        Assert.Equal(side \ 6, reader.GetBarcodeColumns(1))
        Dim xs() As Integer = {reader.GetBarcodeX1(1), reader.GetBarcodeX2(1), reader.GetBarcodeX3(1), reader.GetBarcodeX4(1)}
        Dim ys() As Integer = {reader.GetBarcodeY1(1), reader.GetBarcodeY2(1), reader.GetBarcodeY3(1), reader.GetBarcodeY4(1)}
        Near(80, xs.Min(), 4) : Near(80 + side, xs.Max(), 4)
        Near(50, ys.Min(), 4) : Near(50 + side, ys.Max(), 4)
        reader.ClearScanner()
    End Sub

    <Fact>
    Public Sub QRCode_IsFoundWithValueVersionAndCorners()
        Dim id As Integer
        Dim side As Integer
        Using symbol As Bitmap = DrawSymbol(BarcodeFormat.QR_CODE, "https://127.0.0.1/qr", 5)
            side = symbol.Width
            id = PageWith(symbol, 120, 70)
        End Using
        Dim reader As New cBarcodeQRReader()
        Assert.Equal(GdPictureStatus.OK, reader.ReadBarcodes(id, Whole(id), TorsaLio.BarcodeQRReaderScanMode.BestSpeed, False, False, 1))
        Assert.Equal(1, reader.GetBarcodeCount())
        Assert.Equal("https://127.0.0.1/qr", reader.GetBarcodeValue(1))
        Assert.Equal((side \ 5 - 17) \ 4, reader.GetBarcodeVersion(1))
        ' Corner 1 is the top left of the symbol, corner 3 its bottom right.
        Near(120, reader.GetBarcodeX1(1)) : Near(70, reader.GetBarcodeY1(1))
        Near(120 + side, reader.GetBarcodeX3(1), 6) : Near(70 + side, reader.GetBarcodeY3(1), 6)
        reader.ClearScanner()
    End Sub

    <Fact>
    Public Sub PDF417_IsFoundWithValueAndPlace()
        Dim id As Integer
        Dim sw As Integer, sh As Integer
        Using symbol As Bitmap = DrawSymbol(BarcodeFormat.PDF_417, "PDF417 from the test", 2)
            sw = symbol.Width : sh = symbol.Height
            id = PageWith(symbol, 30, 90, sw + 60, sh + 180, True)
        End Using
        Dim reader As New cBarcodePDF417Reader()
        Assert.Equal(GdPictureStatus.OK, reader.ReadBarcodes(id, Whole(id), TorsaLio.BarcodePDF417ReaderScanMode.BestSpeed, False, False, 1))
        Assert.Equal(1, reader.GetBarcodeCount())
        Assert.Equal("PDF417 from the test", reader.GetBarcodeValue(1))
        Dim xs() As Integer = {reader.GetBarcodeX1(1), reader.GetBarcodeX2(1), reader.GetBarcodeX3(1), reader.GetBarcodeX4(1)}
        Dim ys() As Integer = {reader.GetBarcodeY1(1), reader.GetBarcodeY2(1), reader.GetBarcodeY3(1), reader.GetBarcodeY4(1)}
        Near(30, xs.Min(), 4) : Near(30 + sw, xs.Max(), 4)
        Near(90, ys.Min(), 4) : Near(90 + sh, ys.Max(), 4)
        reader.ClearScanner()
    End Sub

    <Fact>
    Public Sub BlankPage_GivesNoBarcodeToAnyReader()
        Dim id As Integer = PageWith(Nothing, 0, 0)
        Dim r1 As New cBarcode1DReader()
        Assert.Equal(GdPictureStatus.OK, r1.ReadBarcodes(id, Whole(id), TorsaLio.Barcode1DReaderScanMode.BestSpeed, False, Barcode1DReaderType.Barcode1DReaderNone, False, False, 0, 1))
        Assert.Equal(0, r1.GetBarcodeCount())
        Assert.Equal("", r1.GetBarcodeValue(1))
        Dim r2 As New cBarcodeDMReader()
        Assert.Equal(GdPictureStatus.OK, r2.ReadBarcodes(id, Whole(id), TorsaLio.BarcodeDataMatrixReaderScanMode.BestSpeed, False, False, 1))
        Assert.Equal(0, r2.GetBarcodeCount())
        Dim r3 As New cBarcodeQRReader()
        Assert.Equal(GdPictureStatus.OK, r3.ReadBarcodes(id, Whole(id), TorsaLio.BarcodeQRReaderScanMode.BestSpeed, False, False, 1))
        Assert.Equal(0, r3.GetBarcodeCount())
        Dim r4 As New cBarcodePDF417Reader()
        Assert.Equal(GdPictureStatus.OK, r4.ReadBarcodes(id, Whole(id), TorsaLio.BarcodePDF417ReaderScanMode.BestSpeed, False, False, 1))
        Assert.Equal(0, r4.GetBarcodeCount())
        r1.ClearScanner() : r2.ClearScanner() : r3.ClearScanner() : r4.ClearScanner()
    End Sub

    <Fact>
    Public Sub InvalidImage_IsRefusedByTheReader()
        Dim r As New cBarcodeQRReader()
        Dim roi As TorsaLio.modTypes.RECT
        Assert.Equal(GdPictureStatus.InvalidParameter, r.ReadBarcodes(987654, roi, TorsaLio.BarcodeQRReaderScanMode.BestSpeed, False, False, 1))
        r.ClearScanner()
    End Sub

End Class
