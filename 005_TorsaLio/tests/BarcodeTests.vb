Option Strict Off
Option Explicit On

Imports GdPictureStatus = TorreZo.GdPictureStatus
Imports System.Linq
Imports ZXing
Imports TorsaLio.Barcode1DReaderImports.modBarcode1DReader
Imports TorsaLio.BarcodeDMReaderImports.modBarcodeDMReader
Imports TorsaLio.BarcodeQRReaderImports.modBarcodeQRReader
Imports TorsaLio.BarcodePDF417ReaderImports.modBarcodePDF417Reader

''' <summary>
''' Barcode reading (1D, DataMatrix, QR, PDF417) on pages the tests draw. The reader classes begin
''' with the plug-in licence check, which shows a message box and refuses when no key is set, so the
''' tests start behind it: what the readers do after the check, the page made bitonal and handed to
''' the declared native reader.
''' </summary>
Public Class BarcodeTests
    Implements IDisposable

    ''' <summary>
    ''' Every image id that PageWith or Bitonal creates is recorded here so that Dispose frees it. A
    ''' page that is already bitonal comes back from Bitonal under its own id, so it is recorded
    ''' only once.
    ''' </summary>
    Private ReadOnly m_Images As New List(Of Integer)
    ''' <summary>
    ''' Holds one free action for each native scanner, capturing that scanner's handle. Scanners
    ''' stay alive until Dispose because the tests read results from the handles that Scan1D and
    ''' Scan2D return.
    ''' </summary>
    Private ReadOnly m_Scanners As New List(Of Action)

    ''' <summary>
    ''' Chooses which native reader family Values reads. Scan2D creates a DataMatrix or QR scanner
    ''' for those two values and a PDF417 scanner for any other value, so Linear pages go through
    ''' Scan1D.
    ''' </summary>
    Private Enum Reader
        Linear
        DataMatrix
        QR
        PDF417
    End Enum

    ''' <summary>
    ''' Frees every recorded image and then every recorded scanner, each once.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each id As Integer In m_Images
            GdPictureBitmapManager.DisposeImage(id)
        Next
        For Each free As Action In m_Scanners
            free()
        Next
    End Sub

    ''' <summary>
    ''' A white page of the given size with the symbol drawn at (x, y): 24bpp, or bitonal (1bpp,
    ''' the form of a scanned document, which the readers take as it is).
    ''' </summary>
    Private Function PageWith(ByVal symbol As Bitmap, ByVal x As Integer, ByVal y As Integer, Optional ByVal w As Integer = 420, Optional ByVal h As Integer = 320, Optional ByVal bitonal As Boolean = False) As Integer
        ' The page is always built as 24bpp at 200 dpi. These are the resolutions that Scan1D
        ' later reads back and hands to the 1D scanner.
        Using page As New Bitmap(w, h, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            page.SetResolution(200, 200)
            Using g As Graphics = Graphics.FromImage(page)
                g.Clear(Color.White)
                ' A symbol of Nothing leaves the page plain white, which is how the blank-page
                ' test gets its page.
                If symbol IsNot Nothing Then g.DrawImageUnscaled(symbol, x, y)
            End Using
            Dim id As Integer
            ' When bitonal is set, the page is thresholded here. Bitonal then sees 1 bpp and hands
            ' this id to the readers unchanged, skipping the library's own threshold.
            If bitonal Then
                Using bw As Bitmap = ToBitonal(page)
                    Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.LoadFromBitmap(id, bw, False))
                End Using
            Else
                Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.LoadFromBitmap(id, page, False))
            End If
            ' The id, filled in by LoadFromBitmap, is recorded before it is returned, so Dispose
            ' frees it even if a later assertion fails.
            m_Images.Add(id)
            Return id
        End Using
    End Function

    ''' <summary>
    ''' Sets a pixel's bit to 1 when its red channel is 128 or more. In the default 1bpp palette
    ''' that is the white entry, so dark modules stay 0. Bits go most significant first, for example
    ''' x = 10 lands in byte 1 under mask &amp;H20.
    ''' </summary>
    Private Shared Function ToBitonal(ByVal page As Bitmap) As Bitmap
        Dim bw As New Bitmap(page.Width, page.Height, System.Drawing.Imaging.PixelFormat.Format1bppIndexed)
        bw.SetResolution(page.HorizontalResolution, page.VerticalResolution)
        Dim bd As System.Drawing.Imaging.BitmapData = bw.LockBits(New Rectangle(0, 0, bw.Width, bw.Height), System.Drawing.Imaging.ImageLockMode.WriteOnly, System.Drawing.Imaging.PixelFormat.Format1bppIndexed)
        ' One row buffer of the full stride is used, since the stride is padded past the pixel
        ' bytes. Clearing it keeps the padding bytes zero.
        Dim row(bd.Stride - 1) As Byte
        For y As Integer = 0 To page.Height - 1
            ' The bits are only ever ORed in, so without this clear each row would carry the white
            ' bits of the row before it.
            Array.Clear(row, 0, row.Length)
            For x As Integer = 0 To page.Width - 1
                If page.GetPixel(x, y).R >= 128 Then row(x \ 8) = row(x \ 8) Or CByte(&H80 >> (x And 7))
            Next
            ' Each row is copied to Scan0 plus y times the stride. The address is worked out in 64
            ' bits so large pages cannot overflow it.
            System.Runtime.InteropServices.Marshal.Copy(row, 0, New IntPtr(bd.Scan0.ToInt64() + CLng(y) * bd.Stride), row.Length)
        Next
        ' The bits must be unlocked before the bitmap is returned, or LoadFromBitmap could not use
        ' it.
        bw.UnlockBits(bd)
        Return bw
    End Function

    ''' <summary>The symbol's modules (no quiet zone) drawn moduleSize pixels each, black on white.</summary>
    Private Shared Function DrawSymbol(ByVal format As BarcodeFormat, ByVal text As String, ByVal moduleSize As Integer) As Bitmap
        ' A margin of 0 gives the bare modules. The white page around the symbol then serves as
        ' its quiet zone.
        Dim hints As New Dictionary(Of EncodeHintType, Object) From {{EncodeHintType.MARGIN, 0}}
        ' A square DataMatrix has equal rows and columns, which the DataMatrix test relies on when
        ' it divides the one side length by 6 for both.
        If format = BarcodeFormat.DATA_MATRIX Then hints(EncodeHintType.DATA_MATRIX_SHAPE) = Datamatrix.Encoder.SymbolShapeHint.FORCE_SQUARE
        Dim m As Common.BitMatrix = New MultiFormatWriter().encode(text, format, 1, 1, hints)
        ' Each matrix bit becomes a square of moduleSize pixels. For example, a 25-module QR
        ' matrix at 5 px gives a 125 px bitmap.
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

    ''' <summary>
    ''' The page as the readers hand it on after their licence check: a page that is not bitonal is
    ''' copied to 24bpp and thresholded (adaptively above 8 bpp, at 128 below).
    ''' </summary>
    Private Function Bitonal(ByVal id As Integer) As Integer
        Dim bpp As Integer
        GdPictureBitmapManager.GetBitDepth(id, bpp)
        ' A 1 bpp page is passed on as it is, neither copied nor recorded a second time.
        If bpp = 1 Then Return id
        Dim img As Integer
        ' The original page is left untouched. The thresholded 24bpp copy is a new image, so it is
        ' recorded for Dispose.
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.ConvertPixelFormat(id, System.Drawing.Imaging.PixelFormat.Format24bppRgb, True, img, True, False))
        m_Images.Add(img)
        Dim imaging As New GdPictureImaging()
        ' The copy is always 24bpp, so the choice between thresholds follows the depth of the
        ' source page. An adaptive threshold is used above 8 bpp and a fixed threshold of 128 at 8
        ' bpp or below.
        Assert.Equal(GdPictureStatus.OK, If(bpp > 8, imaging.ConvertTo1BppAT(img), imaging.ConvertTo1Bpp(img, 128)))
        Return img
    End Function

    ''' <summary>
    ''' What the 1D reader does after its check on a whole page: the bitonal rows (1 = BlackIsZero)
    ''' handed over with the scan mode and the type mask, then scanned.
    ''' </summary>
    Private Function Scan1D(ByVal id As Integer, ByVal mode As TorsaLio.Barcode1DReaderScanMode, Optional ByVal types As Barcode1DReaderType = Barcode1DReaderType.Barcode1DReaderNone) As IntPtr
        ' From here the scanner reads the pixels straight from this image's memory through Scan0.
        ' That image is recorded in m_Images, so it outlives the scan.
        id = Bitonal(id)
        Dim scan0 As IntPtr, stride, w, h As Integer, hres, vres As Single
        GdPictureBitmapManager.GetScan0(id, scan0, True)
        GdPictureBitmapManager.GetImageStride(id, stride)
        GdPictureBitmapManager.GetHorizontalResolution(id, hres)
        GdPictureBitmapManager.GetVerticalResolution(id, vres)
        GdPictureBitmapManager.GetWidth(id, w)
        GdPictureBitmapManager.GetHeight(id, h)
        Dim s As IntPtr = GDBARCODE1DREADER_NewBarScanner(39238, 434356, 324535)
        ' The free action is registered right after creation, so the scanner is released even if a
        ' later assertion throws.
        m_Scanners.Add(Sub() GDBARCODE1DREADER_FreeBarScanner(s))
        GDBARCODE1DREADER_SetPerformance(s, mode)
        ' The 1 describes bits that are 1 for white, which matches the pages ToBitonal writes and
        ' the bitonal copies the threshold calls produce.
        GDBARCODE1DREADER_SetDibSource(s, scan0, stride, w, h, 1, hres, vres)
        ' With the default mask, the first test finds Code 128. An EAN-13 mask finds nothing on
        ' the same page.
        GDBARCODE1DREADER_SetBarcodeTypes(s, CInt(types))
        GDBARCODE1DREADER_ScanBar(s, 0)
        Return s
    End Function

    ''' <summary>
    ''' What the DataMatrix, QR and PDF417 readers do after their check on a whole page: the bitonal
    ''' page handed over as a DIB, scanned, the DIB freed.
    ''' </summary>
    Private Function Scan2D(ByVal kind As Reader, ByVal id As Integer) As IntPtr
        Dim dib As IntPtr
        ' The bitonal page is turned into a new DIB. Every reader kind takes that same DIB, and it
        ' is freed after the scan.
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.DibFromGdPictureImage(Bitonal(id), dib))
        Dim s As IntPtr
        Select Case kind
            Case Reader.DataMatrix
                s = GDBARCODEDMREADER_NewBarScanner(39238, 434356, 324536)
                m_Scanners.Add(Sub() GDBARCODEDMREADER_FreeBarScanner(s))
                GDBARCODEDMREADER_SetDibSource(s, dib)
                GDBARCODEDMREADER_ScanBar(s)
            Case Reader.QR
                s = GDBARCODEQRREADER_NewBarScanner(&H9946, &H6A0B4, &H4F3B8)
                m_Scanners.Add(Sub() GDBARCODEQRREADER_FreeQRScanner(s))
                GDBARCODEQRREADER_SetDibSource(s, dib)
                GDBARCODEQRREADER_ScanQR(s)
            Case Else
                s = GDBARCODEPDF417READER_NewBarScanner(12345, 54128, 215697)
                m_Scanners.Add(Sub() GDBARCODEPDF417READER_FreeBarScanner(s))
                GDBARCODEPDF417READER_SetDibSource(s, dib)
                GDBARCODEPDF417READER_ScanBar(s)
        End Select
        ' The DIB is freed once the scan has run. Results are read afterwards from the scanner
        ' handle alone.
        WinApiInvokes.modWinapi.GlobalFree(dib)
        Return s
    End Function

    ''' <summary>The values a scanner found, in its order.</summary>
    Private Shared Function Values(ByVal kind As Reader, ByVal s As IntPtr) As String()
        ' Each reader is asked for its count and then for each barcode by index, and every native
        ' value string is converted. Order is left as the scanner reports it, so tests that find
        ' several codes sort the values first.
        Dim found As New List(Of String)
        Select Case kind
            Case Reader.Linear
                For i As Integer = 0 To GDBARCODE1DREADER_GetBarcodeCount(s) - 1
                    found.Add(modHelper.PtrToStr(GDBARCODE1DREADER_GetBarcodeValue(GDBARCODE1DREADER_GetBarcode(s, i))))
                Next
            Case Reader.DataMatrix
                For i As Integer = 0 To GDBARCODEDMREADER_GetBarcodeCount(s) - 1
                    found.Add(modHelper.PtrToStr(GDBARCODEDMREADER_GetBarcodeValue(GDBARCODEDMREADER_GetBarcode(s, i))))
                Next
            Case Reader.QR
                For i As Integer = 0 To GDBARCODEQRREADER_GetBarcodeCount(s) - 1
                    found.Add(modHelper.PtrToStr(GDBARCODEQRREADER_GetBarcodeValue(GDBARCODEQRREADER_GetBarcode(s, i))))
                Next
            Case Else
                For i As Integer = 0 To GDBARCODEPDF417READER_GetBarcodeCount(s) - 1
                    found.Add(modHelper.PtrToStr(GDBARCODEPDF417READER_GetBarcodeValue(GDBARCODEPDF417READER_GetBarcode(s, i))))
                Next
        End Select
        Return found.ToArray()
    End Function

    Private Shared Sub Near(ByVal expected As Integer, ByVal actual As Integer, Optional ByVal tolerance As Integer = 3)
        ' The range is inclusive, so with the default tolerance an expected 100 accepts 97 to 103.
        Assert.InRange(actual, expected - tolerance, expected + tolerance)
    End Sub

    ''' <summary>The corners' smallest and largest x and y are those of the symbol drawn at (x, y).</summary>
    Private Shared Sub Covers(ByVal xs() As Integer, ByVal ys() As Integer, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        ' The four corners may come back in any order, so only their extremes are compared, each
        ' within 4 pixels. For example, a 120 px symbol at x = 80 needs a smallest x of 76 to 84
        ' and a largest x of 196 to 204.
        Near(x, xs.Min(), 4) : Near(x + w, xs.Max(), 4)
        Near(y, ys.Min(), 4) : Near(y + h, ys.Max(), 4)
    End Sub

    ''' <summary>A Code 128 symbol of the data as the 1D writer draws it, 2 pixels a module, 60 high.</summary>
    Private Shared Function Code128(ByVal data As String) As Bitmap
        ' The writer's width in modules is doubled so that each module gets 2 pixels.
        Dim width As Integer = TorsaLio.Internal.Barcode.Writer1D.Barcode.BarcodeWidth(Barcode1DWriterType.Barcode1DWriterCode128, data, "") * 2
        Return CType(TorsaLio.Internal.Barcode.Writer1D.Barcode.BarcodeCreator(Barcode1DWriterType.Barcode1DWriterCode128, data, False, Color.Black, Color.White, width, 60, "", "Arial", 10, 1), Bitmap)
    End Function

    <Fact>
    Public Sub Barcode1D_FindsTheCode128ItsWriterDrew()
        Dim data As String = "TORSA-128"
        Dim left As Integer, right As Integer
        Dim id As Integer
        Using symbol As Bitmap = Code128(data)
            ' Where the bars begin and end on the page.
            left = -1
            For x As Integer = 0 To symbol.Width - 1
                If symbol.GetPixel(x, 30).R < 128 Then
                    If left < 0 Then left = x
                    right = x
                End If
            Next
            ' The symbol sits at (60, 100) on a bitonal page, so reader coordinates are the
            ' symbol's own offset by 60 and 100.
            id = PageWith(symbol, 60, 100, bitonal:=True)
        End Using
        Dim s As IntPtr = Scan1D(id, TorsaLio.Barcode1DReaderScanMode.BestSpeed)
        Assert.Equal(New String() {data}, Values(Reader.Linear, s))
        Dim b As IntPtr = GDBARCODE1DREADER_GetBarcode(s, 0)
        Assert.Equal(CInt(Barcode1DReaderType.Barcode1DReaderCode128), GDBARCODE1DREADER_GetBarcodeType(b))
        Assert.Equal(1, GDBARCODE1DREADER_HasCheckSum(b))
        ' The symbol is drawn unrotated, so the skew is expected to be exactly 0.
        Assert.Equal(0.0, GDBARCODE1DREADER_GetSkewAngle(b))
        Near(60 + left, GDBARCODE1DREADER_GetBarcodeX1(b))
        ' X2 is expected one pixel past the last dark column.
        Near(60 + right + 1, GDBARCODE1DREADER_GetBarcodeX2(b))
        Near(100, GDBARCODE1DREADER_GetBarcodeY1(b))
        ' Y4 is the bottom edge: 100 plus the symbol's 60-pixel height.
        Near(160, GDBARCODE1DREADER_GetBarcodeY4(b))
        ' A type mask that leaves Code 128 out finds nothing.
        Assert.Empty(Values(Reader.Linear, Scan1D(id, TorsaLio.Barcode1DReaderScanMode.BestSpeed, Barcode1DReaderType.Barcode1DReaderEAN13)))
    End Sub

    <Fact>
    Public Sub DataMatrix_IsFoundWithValueSizeAndCorners()
        Dim id As Integer
        Dim side As Integer
        ' At 6 px a module, side \ 6 is the module count of each side. For example, a 96 px side
        ' means 16 rows and 16 columns.
        Using symbol As Bitmap = DrawSymbol(BarcodeFormat.DATA_MATRIX, "DM 005 test", 6)
            side = symbol.Width
            id = PageWith(symbol, 80, 50, bitonal:=True)
        End Using
        Dim s As IntPtr = Scan2D(Reader.DataMatrix, id)
        Assert.Equal(New String() {"DM 005 test"}, Values(Reader.DataMatrix, s))
        Dim b As IntPtr = GDBARCODEDMREADER_GetBarcode(s, 0)
        Assert.Equal(side \ 6, GDBARCODEDMREADER_GetBarcodeRows(b))
        Assert.Equal(side \ 6, GDBARCODEDMREADER_GetBarcodeColumns(b))
        Covers({GDBARCODEDMREADER_GetBarcodeX1(b), GDBARCODEDMREADER_GetBarcodeX2(b), GDBARCODEDMREADER_GetBarcodeX3(b), GDBARCODEDMREADER_GetBarcodeX4(b)},
               {GDBARCODEDMREADER_GetBarcodeY1(b), GDBARCODEDMREADER_GetBarcodeY2(b), GDBARCODEDMREADER_GetBarcodeY3(b), GDBARCODEDMREADER_GetBarcodeY4(b)}, 80, 50, side, side)
    End Sub

    <Fact>
    Public Sub QRCode_IsFoundWithValueVersionAndCorners()
        Dim id As Integer
        Dim side As Integer
        Using symbol As Bitmap = DrawSymbol(BarcodeFormat.QR_CODE, "https://127.0.0.1/qr", 5)
            side = symbol.Width
            ' This page is not bitonal, so it goes through the adaptive threshold in Bitonal
            ' before the QR reader sees it.
            id = PageWith(symbol, 120, 70)
        End Using
        Dim s As IntPtr = Scan2D(Reader.QR, id)
        Assert.Equal(New String() {"https://127.0.0.1/qr"}, Values(Reader.QR, s))
        Dim b As IntPtr = GDBARCODEQRREADER_GetBarcode(s, 0)
        ' The module count is side \ 5, and the version is (modules − 17) \ 4. For example, a 125
        ' px side gives 25 modules, which is version 2.
        Assert.Equal((side \ 5 - 17) \ 4, GDBARCODEQRREADER_GetBarcodeVersion(b))
        ' Corner 1 is the top left of the symbol, corner 3 its bottom right.
        Near(120, GDBARCODEQRREADER_GetBarcodeX1(b)) : Near(70, GDBARCODEQRREADER_GetBarcodeY1(b))
        ' The far corner gets 6 pixels of tolerance, against the default 3 for the first corner.
        Near(120 + side, GDBARCODEQRREADER_GetBarcodeX3(b), 6) : Near(70 + side, GDBARCODEQRREADER_GetBarcodeY3(b), 6)
    End Sub

    <Fact>
    Public Sub PDF417_IsFoundWithValueAndPlace()
        Dim id As Integer
        Dim sw As Integer, sh As Integer
        Using symbol As Bitmap = DrawSymbol(BarcodeFormat.PDF_417, "PDF417 from the test", 2)
            sw = symbol.Width : sh = symbol.Height
            ' The page is sized so the symbol at (30, 90) keeps 30 px of white at each side and 90
            ' px above and below.
            id = PageWith(symbol, 30, 90, sw + 60, sh + 180, True)
        End Using
        Dim s As IntPtr = Scan2D(Reader.PDF417, id)
        Assert.Equal(New String() {"PDF417 from the test"}, Values(Reader.PDF417, s))
        Dim b As IntPtr = GDBARCODEPDF417READER_GetBarcode(s, 0)
        Covers({GDBARCODEPDF417READER_GetBarcodeX1(b), GDBARCODEPDF417READER_GetBarcodeX2(b), GDBARCODEPDF417READER_GetBarcodeX3(b), GDBARCODEPDF417READER_GetBarcodeX4(b)},
               {GDBARCODEPDF417READER_GetBarcodeY1(b), GDBARCODEPDF417READER_GetBarcodeY2(b), GDBARCODEPDF417READER_GetBarcodeY3(b), GDBARCODEPDF417READER_GetBarcodeY4(b)}, 30, 90, sw, sh)
    End Sub

    <Fact>
    Public Sub BlankPage_GivesNoBarcodeToAnyReader()
        ' A plain 420 x 320 24bpp page, so every reader goes through the threshold in Bitonal.
        Dim id As Integer = PageWith(Nothing, 0, 0)
        Assert.Empty(Values(Reader.Linear, Scan1D(id, TorsaLio.Barcode1DReaderScanMode.BestSpeed)))
        ' Each kind gets its own new scanner on the same page.
        For Each kind As Reader In {Reader.DataMatrix, Reader.QR, Reader.PDF417}
            Assert.Empty(Values(kind, Scan2D(kind, id)))
        Next
    End Sub

    ''' <summary>A letter page at 100 dpi (850 x 1100) with three Code 128 symbols down its middle.</summary>
    Private Function ThreeCodePage(ByVal bitonal As Boolean) As Integer
        ' The three symbols go at x = 250 and y = 150, 500 and 850, each 350 px below the one
        ' before.
        Using page As New Bitmap(850, 1100, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(page)
                g.Clear(Color.White)
                For i As Integer = 0 To 2
                    Using symbol As Bitmap = Code128("CODE-" & (i + 1))
                        g.DrawImageUnscaled(symbol, 250, 150 + i * 350)
                    End Using
                Next
            End Using
            ' The whole page is passed as the symbol at (0, 0) with the same size. PageWith copies
            ' it onto its own page and thresholds it when bitonal is set.
            Return PageWith(page, 0, 0, 850, 1100, bitonal)
        End Using
    End Function

    <Fact>
    Public Sub Barcode1D_EveryScanModeFindsTheThreeCodesOfAPage()
        Dim id As Integer = ThreeCodePage(True)
        For Each mode As TorsaLio.Barcode1DReaderScanMode In {TorsaLio.Barcode1DReaderScanMode.BestSpeed, TorsaLio.Barcode1DReaderScanMode.BestQuality}
            ' Only which codes are found is checked, not their order, so the values are sorted
            ' before they are compared.
            Assert.Equal({"CODE-1", "CODE-2", "CODE-3"}, Values(Reader.Linear, Scan1D(id, mode)).OrderBy(Function(v) v).ToArray())
        Next
    End Sub

    <Fact>
    Public Sub ColourPage_GivesTheCodesOfItsBitonalCopy()
        ' A letter page at 150 dpi with a QR code at its top left, a DataMatrix and three Code 128
        ' symbols: the 24bpp page goes through the readers' threshold, its bitonal copy as it is.
        Dim pages(1) As Integer
        ' Page 0 stays 24bpp and page 1 is thresholded by ToBitonal. Both are built from identical
        ' drawings.
        For p As Integer = 0 To 1
            Using page As New Bitmap(1275, 1650, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
                Using g As Graphics = Graphics.FromImage(page)
                    g.Clear(Color.White)
                    For i As Integer = 0 To 2
                        Using symbol As Bitmap = Code128("CODE-" & (i + 1))
                            ' The Code 128 symbols land at y = 500, 850 and 1200.
                            g.DrawImageUnscaled(symbol, 400, 500 + i * 350)
                        End Using
                    Next
                    ' The QR code goes at the top left (40, 40) and the DataMatrix near the bottom
                    ' right (900, 1300), both at 8 px a module.
                    Using dm As Bitmap = DrawSymbol(BarcodeFormat.DATA_MATRIX, "DM on the page", 8), qr As Bitmap = DrawSymbol(BarcodeFormat.QR_CODE, "QR on the page", 8)
                        g.DrawImageUnscaled(qr, 40, 40)
                        g.DrawImageUnscaled(dm, 900, 1300)
                    End Using
                End Using
                pages(p) = PageWith(page, 0, 0, 1275, 1650, p = 1)
            End Using
        Next
        ' Each page is read by three readers: the 24bpp page through the adaptive threshold and
        ' the bitonal page as it is. Both must give the same values.
        For Each id As Integer In pages
            Assert.Equal({"CODE-1", "CODE-2", "CODE-3"}, Values(Reader.Linear, Scan1D(id, TorsaLio.Barcode1DReaderScanMode.BestSpeed)).OrderBy(Function(v) v).ToArray())
            Assert.Equal({"DM on the page"}, Values(Reader.DataMatrix, Scan2D(Reader.DataMatrix, id)))
            Assert.Equal({"QR on the page"}, Values(Reader.QR, Scan2D(Reader.QR, id)))
        Next
    End Sub

End Class
