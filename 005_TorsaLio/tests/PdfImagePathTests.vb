Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.IO
Imports TorsaLio
Imports Xunit
Imports GdPictureStatus = TorreZo.GdPictureStatus
Imports DocumentFormat = TorreZo.DocumentFormat
Imports TiffCompression = TorreZo.TiffCompression

''' <summary>
''' PDF paths that pass through the image store: a PDF from a multipage TIFF, a page rendered to
''' 24 bpp, a page's single image extracted, an annotated picture saved as PDF. The public calls
''' begin with licence checks that show a message box with no key, so the tests start behind them.
''' </summary>
Public Class PdfImagePathTests
    Inherits ImageStoreTest

    ''' <summary>A 144 x 72 picture at 72 dpi in one colour, as an image id.</summary>
    Private Shared Function NewImage(ByVal c As Color) As Integer
        Using bmp As New Bitmap(144, 72, Imaging.PixelFormat.Format24bppRgb)
            bmp.SetResolution(72, 72)
            Using g = Graphics.FromImage(bmp)
                g.Clear(c)
            End Using
            Dim id As Integer = New GdPictureImaging().CreateGdPictureImageFromBitmap(bmp)
            Assert.NotEqual(0, id)
            Return id
        End Using
    End Function

    Private Shared Sub AssertColor(ByVal expected As Color, ByVal actual As Color)
        Assert.True(Math.Abs(CInt(expected.R) - actual.R) <= 12 AndAlso Math.Abs(CInt(expected.G) - actual.G) <= 12 AndAlso Math.Abs(CInt(expected.B) - actual.B) <= 12,
                    "expected " & expected.ToString() & " but was " & actual.ToString())
    End Sub

    ''' <summary>A one-page PDF whose page is the given picture, on disk.</summary>
    Private Function MakeImagePdf(ByVal c As Color) As String
        Dim file As String = Path.Combine(m_Dir, "img" & c.Name & ".pdf")
        Using pdf As New GdPicturePDF()
            Assert.Equal(GdPictureStatus.OK, pdf.NewPDF_Internal(False, False))
            Using bmp As New Bitmap(144, 72, Imaging.PixelFormat.Format24bppRgb)
                bmp.SetResolution(72, 72)
                Using g = Graphics.FromImage(bmp)
                    g.Clear(c)
                End Using
                Assert.NotEqual("", pdf.AddImageFromBitmap(bmp, False, True))
            End Using
            Assert.Equal(GdPictureStatus.OK, pdf.SaveToFile_Internal(file, False, False))
        End Using
        Return file
    End Function

    ''' <summary>
    ''' What PdfCreateFromMultipageTIFF does after its licence check, on a two-page TIFF the test
    ''' writes: one PDF page per TIFF page, in order.
    ''' </summary>
    <Fact>
    Public Sub MultipageTiffBecomesOnePdfPagePerTiffPage()
        Dim red As Integer = NewImage(Color.Red), blue As Integer = NewImage(Color.Blue), mp As Integer
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.TiffCreateFromImage(red, mp))
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.TiffInsertPageFromImage(mp, 2, blue))
        Dim tif As String = Path.Combine(m_Dir, "two.tif")
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.SaveAsMultiPageTiffFile(mp, tif, TiffCompression.TiffCompressionLZW, 90))
        For Each id In {red, blue, mp}
            GdPictureBitmapManager.DisposeImage(id)
        Next

        Dim img As Integer
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.LoadFromFile(img, tif, False, True, True, True, False, DocumentFormat.DocumentFormatUNKNOWN, False, False))
        Dim oImaging As New GdPictureImaging()
        Assert.True(oImaging.TiffIsMultiPage(img))
        Dim file As String = Path.Combine(m_Dir, "fromtiff.pdf")
        Using pdf As New GdPicturePDF()
            Assert.Equal(GdPictureStatus.OK, pdf.NewPDF_Internal(False, False))
            pdf.SetJpegQuality(90)
            For page As Integer = 1 To oImaging.TiffGetPageCount(img)
                Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.TiffSelectPage(img, page - 1))
                Assert.NotEqual("", pdf.AddImageFromGdPictureImage(img, False, True))
            Next
            Assert.Equal(GdPictureStatus.OK, pdf.SaveToFile_Internal(file, TorsaLio.PdfEncryption.PdfEncryptionNone, "", "", False, False, False, False, False, False, False, False, False, False))
        End Using
        GdPictureBitmapManager.DisposeImage(img)

        Using pdf As New GdPicturePDF()
            Assert.Equal(GdPictureStatus.OK, pdf.LoadFromFile_internal(file, False))
            Assert.Equal(2, pdf.GetPageCount())
            For Each pair In {Tuple.Create(1, Color.Red), Tuple.Create(2, Color.Blue)}
                Assert.Equal(GdPictureStatus.OK, pdf.SelectPage(pair.Item1))
                Assert.Equal(144.0F, pdf.GetPageWidth(), 1)
                Dim id As Integer = pdf.RenderPageToGdPictureImage_Internal(72, False, Imaging.PixelFormat.Format32bppArgb, False)
                Assert.NotEqual(0, id)
                AssertColor(pair.Item2, GdPictureBitmapManager.GetGdiplusBitmap(id).GetPixel(70, 36))
                GdPictureBitmapManager.DisposeImage(id)
            Next
        End Using
    End Sub

    ''' <summary>A page rendered to 24 bpp (rendered at 32 bpp, then converted).</summary>
    <Fact>
    Public Sub PageIsRenderedTo24Bpp()
        Using pdf As New GdPicturePDF()
            Assert.Equal(GdPictureStatus.OK, pdf.LoadFromFile_internal(MakeImagePdf(Color.Lime), False))
            Dim id As Integer = pdf.RenderPageToGdPictureImage_Internal(72, False, Imaging.PixelFormat.Format24bppRgb, False)
            Assert.NotEqual(0, id)
            Dim bmp As Bitmap = GdPictureBitmapManager.GetGdiplusBitmap(id)
            Assert.Equal(Imaging.PixelFormat.Format24bppRgb, bmp.PixelFormat)
            Assert.Equal(144, bmp.Width)
            AssertColor(Color.Lime, bmp.GetPixel(70, 36))
            GdPictureBitmapManager.DisposeImage(id)
        End Using
    End Sub

    ''' <summary>The one image of a page comes back as an image of the store, with its pixels and resolution.</summary>
    <Fact>
    Public Sub SingleImageOfAPageIsExtracted()
        Using pdf As New GdPicturePDF()
            Assert.Equal(GdPictureStatus.OK, pdf.LoadFromFile_internal(MakeImagePdf(Color.Blue), False))
            Assert.Equal(1, pdf.GetPageImageCount())
            Dim id As Integer = pdf.ExtractPageImage(1)
            Assert.NotEqual(0, id)
            Dim bmp As Bitmap = GdPictureBitmapManager.GetGdiplusBitmap(id)
            Assert.Equal(144, bmp.Width)
            Assert.Equal(72, bmp.Height)
            AssertColor(Color.Blue, bmp.GetPixel(10, 10))
            Assert.Equal(72.0F, bmp.HorizontalResolution, 1)
            GdPictureBitmapManager.DisposeImage(id)
            Assert.Equal(0, pdf.ExtractPageImage(2))
            ' RenderPageToGdPictureImageEx behind its check: a page that is one image gives that image.
            id = 0
            Assert.Equal(GdPictureStatus.OK, pdf.GDPDFPLUGRenderPageToGdPictureImageEx(id, False, 1, 72, True, False, RotateFlipType.RotateNoneFlipNone, TorsaLio.TorreZoPDFGlobals.PdfRasterDestinationDev.PRDScreen, 0, 0, Imaging.PixelFormat.Format32bppPArgb, False))
            Assert.NotEqual(0, id)
            Assert.Equal(144, GdPictureBitmapManager.GetGdiplusBitmap(id).Width)
            AssertColor(Color.Blue, GdPictureBitmapManager.GetGdiplusBitmap(id).GetPixel(100, 50))
            GdPictureBitmapManager.DisposeImage(id)
        End Using
    End Sub

    ''' <summary>
    ''' Bitonal scans (1 bpp, 1001 x 603 px at 200 dpi: two black blocks and a checkerboard of
    ''' 8 px squares, its phase given) added as CCITT G4 and as JBIG2, each on a page of its own.
    ''' The JBIG2 choice is made behind its plug-in check, which refuses with no key. Each page's
    ''' image is stored with the asked filter and renders back to the scan's pixels.
    ''' </summary>
    <Fact>
    Public Sub BitonalImagesAreStoredAsCcittG4AndJbig2()
        Dim black = Function(x As Integer, y As Integer, phase As Integer) (x >= 100 AndAlso x < 400 AndAlso y >= 100 AndAlso y < 300) OrElse
                                                                           (x >= 600 AndAlso x < 950 AndAlso y >= 350 AndAlso y < 580) OrElse
                                                                           (x >= 450 AndAlso x < 594 AndAlso y >= 40 AndAlso y < 248 AndAlso ((x \ 8) + (y \ 8)) Mod 2 = phase)
        Dim file As String = Path.Combine(m_Dir, "bitonal.pdf")
        Using pdf As New GdPicturePDF()
            Assert.Equal(GdPictureStatus.OK, pdf.NewPDF_Internal(False, False))
            For phase As Integer = 0 To 1
                Using scan As New Bitmap(1001, 603, Imaging.PixelFormat.Format1bppIndexed)
                    scan.SetResolution(200, 200)
                    Dim data = scan.LockBits(New Rectangle(0, 0, scan.Width, scan.Height), Imaging.ImageLockMode.WriteOnly, scan.PixelFormat)
                    Dim bits(data.Stride * scan.Height - 1) As Byte
                    For y As Integer = 0 To scan.Height - 1
                        For x As Integer = 0 To scan.Width - 1
                            ' Palette index 1 is white.
                            If Not black(x, y, phase) Then bits(y * data.Stride + x \ 8) = bits(y * data.Stride + x \ 8) Or CByte(&H80 >> (x Mod 8))
                        Next
                    Next
                    Runtime.InteropServices.Marshal.Copy(bits, 0, data.Scan0, bits.Length)
                    scan.UnlockBits(data)
                    If phase = 0 Then
                        pdf.SetCompressionForBitonalImage(TorsaLio.PdfCompression.PdfCompressionCCITT4)
                    Else
                        pdf.GetNativePDF().BitonalImageCompression = TorsaLio.Internal.PDF.ImageCompression.ImageCompressionJBig2
                    End If
                    Assert.NotEqual("", pdf.AddImageFromBitmap(scan, False, True))
                End Using
            Next
            Assert.Equal(GdPictureStatus.OK, pdf.SaveToFile_Internal(file, False, False))
        End Using
        Dim doc = PdfSharp.Pdf.IO.PdfReader.Open(file, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
        Using pdf As New GdPicturePDF()
            Assert.Equal(GdPictureStatus.OK, pdf.LoadFromFile_internal(file, False))
            For Each phase In {0, 1}
                Dim xobjects = doc.Pages(phase).Resources.Elements.GetDictionary("/XObject")
                Dim image = CType(CType(xobjects.Elements.Values.Single(), PdfSharp.Pdf.Advanced.PdfReference).Value, PdfSharp.Pdf.PdfDictionary)
                Assert.Equal(If(phase = 0, "/CCITTFaxDecode", "/JBIG2Decode"), image.Elements.GetName("/Filter"))
                Assert.Equal(GdPictureStatus.OK, pdf.SelectPage(phase + 1))
                Dim id As Integer = pdf.RenderPageToGdPictureImage_Internal(200, False, Imaging.PixelFormat.Format32bppArgb, False)
                Dim page As Bitmap = GdPictureBitmapManager.GetGdiplusBitmap(id)
                Assert.Equal(1001, page.Width, 1)
                For y As Integer = 4 To 600 Step 8
                    For x As Integer = 4 To 1000 Step 8
                        Assert.True(black(x, y, phase) = (page.GetPixel(x, y).GetBrightness() < 0.5F), "page " & (phase + 1) & " pixel " & x & "," & y)
                    Next
                Next
                GdPictureBitmapManager.DisposeImage(id)
            Next
        End Using
    End Sub
End Class
