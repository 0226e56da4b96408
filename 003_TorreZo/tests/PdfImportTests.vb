Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Linq
Imports TorreZo

''' <summary>
''' PDF import (the PdfReader* calls of the imaging class) through the PDF plug-in, on a PDF the
''' test writes. PdfReaderLoadFromFile/Stream begin with the PDF reader licence check (a message
''' box when no key is set), so the document is opened behind it, with the plug-in calls those
''' loaders make; the PdfReader* calls on the open handle have no check of their own.
''' </summary>
Public Class PdfImportTests
    Implements IDisposable

    Private ReadOnly m_File As String = Path.Combine(Path.GetTempPath(), "pdfimport_" & Guid.NewGuid().ToString("N") & ".pdf")
    Private ReadOnly m_Imaging As New TorreZoImaging
    Private m_Pdf As Integer

    ''' <summary>
    ''' Two pages: a letter page with "Hello world PDF" in Helvetica 24 at (72, 700) and a 4 x 2
    ''' red image drawn over (100, 500)-(200, 600); a 300 x 200 point page turned by 90 degrees.
    ''' Title and author in the document information.
    ''' </summary>
    Private Shared Function MakePdf() As Byte()
        Dim content As String = "BT /F1 24 Tf 72 700 Td (Hello world PDF) Tj ET q 100 0 0 100 100 500 cm /Im1 Do Q"
        Dim objs() As String = {
            "<< /Type /Catalog /Pages 2 0 R >>",
            "<< /Type /Pages /Kids [3 0 R 6 0 R] /Count 2 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 612 792] /Contents 4 0 R /Resources << /Font << /F1 5 0 R >> /XObject << /Im1 8 0 R >> >> >>",
            "<< /Length " & content.Length & " >>" & vbLf & "stream" & vbLf & content & vbLf & "endstream",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 300 200] /Rotate 90 /Contents 7 0 R /Resources << >> >>",
            "<< /Length 0 >>" & vbLf & "stream" & vbLf & vbLf & "endstream",
            "<< /Type /XObject /Subtype /Image /Width 4 /Height 2 /ColorSpace /DeviceRGB /BitsPerComponent 8 /Filter /ASCIIHexDecode /Length 49 >>" & vbLf & "stream" & vbLf & String.Concat(Enumerable.Repeat("FF0000", 8)) & ">" & vbLf & "endstream",
            "<< /Title (Import title) /Author (PdfImportTests) >>"}
        Dim sb As New System.Text.StringBuilder("%PDF-1.4" & vbLf)
        Dim offsets As New List(Of Integer)
        For i As Integer = 0 To objs.Length - 1
            offsets.Add(sb.Length)
            sb.Append((i + 1) & " 0 obj" & vbLf & objs(i) & vbLf & "endobj" & vbLf)
        Next
        Dim xref As Integer = sb.Length
        sb.Append("xref" & vbLf & "0 " & (objs.Length + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For Each o As Integer In offsets
            sb.Append(o.ToString("0000000000") & " 00000 n " & vbLf)
        Next
        sb.Append("trailer" & vbLf & "<< /Size " & (objs.Length + 1) & " /Root 1 0 R /Info 9 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF")
        Return System.Text.Encoding.ASCII.GetBytes(sb.ToString())
    End Function

    Public Sub New()
        File.WriteAllBytes(m_File, MakePdf())
        ' What PdfReaderLoadFromFile does after its licence check.
        Assert.True(modgdpdfplug.EnableGdpdfPlug())
        modgdpdfplug.UnlockPdfPlug()
        m_Pdf = modgdpdfplug.GDPDFPLUGLoadFromFile(m_File).ToInt32()
        Assert.NotEqual(0, m_Pdf)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Pdf <> 0 Then m_Imaging.PdfReaderCloseDocument(m_Pdf)
        Try
            File.Delete(m_File)
        Catch
        End Try
    End Sub

    <Fact>
    Public Sub PdfReader_ReadsPagesTextAndInformation()
        Assert.False(m_Imaging.PdfReaderIsEncrypted(m_Pdf))
        Assert.Equal(2, m_Imaging.PdfReaderGetPageCount(m_Pdf))
        Assert.True(m_Imaging.PdfReaderSelectPage(m_Pdf, 1))
        Assert.Equal(1, m_Imaging.PdfReaderGetCurrentPage(m_Pdf))
        Assert.Equal(612.0, m_Imaging.PdfReaderGetPageWidth(m_Pdf), 1)
        Assert.Equal(792.0, m_Imaging.PdfReaderGetPageHeight(m_Pdf), 1)
        Assert.Contains("Hello world PDF", m_Imaging.PdfReaderGetPageText(m_Pdf))
        ' The area is in points from the top left: the text line lies about 92 points down.
        Assert.Contains("Hello", m_Imaging.PdfReaderGetPageTextArea(m_Pdf, 0, 60, 612, 60))
        Assert.DoesNotContain("Hello", m_Imaging.PdfReaderGetPageTextArea(m_Pdf, 0, 300, 612, 200))
        Assert.Equal("Import title", m_Imaging.PdfReaderGetTitle(m_Pdf))
        Assert.Equal("PdfImportTests", m_Imaging.PdfReaderGetAuthor(m_Pdf))
        Assert.True(m_Imaging.PdfReaderSelectPage(m_Pdf, 2))
        Assert.Equal(90, m_Imaging.PdfReaderGetPageRotation(m_Pdf))
        ' An unknown page is not selected.
        Assert.False(m_Imaging.PdfReaderSelectPage(m_Pdf, 3))
    End Sub

    <Fact>
    Public Sub PdfReader_RendersThePageAndExtractsItsImage()
        Assert.True(m_Imaging.PdfReaderSelectPage(m_Pdf, 1))
        Dim nPage As Integer = m_Imaging.PdfReaderRenderPageToGdPictureImage(m_Pdf, 36, False)
        Assert.Equal(TorreZoStatus.OK, m_Imaging.GetStat())
        Assert.NotEqual(0, nPage)
        Dim w, h As Integer
        modMain.GetWidth(nPage, w)
        modMain.GetHeight(nPage, h)
        Assert.Equal(306, w)
        Assert.Equal(396, h)
        Dim c As Color
        ' The red image covers (50, 96)-(100, 146) at 36 dpi; the corner is white paper.
        modMain.GetPixelColor(nPage, 75, 121, c)
        Assert.Equal(Color.Red.ToArgb(), c.ToArgb())
        modMain.GetPixelColor(nPage, 5, 5, c)
        Assert.Equal(Color.White.ToArgb(), c.ToArgb())
        modMain.DisposeImage(nPage)

        Assert.Equal(1, m_Imaging.PdfReaderGetImageCount(m_Pdf))
        Dim nImage As Integer = m_Imaging.PdfReaderExtractImage(m_Pdf, 1)
        Assert.NotEqual(0, nImage)
        modMain.GetWidth(nImage, w)
        modMain.GetHeight(nImage, h)
        Assert.Equal(4, w)
        Assert.Equal(2, h)
        modMain.GetPixelColor(nImage, 1, 1, c)
        Assert.Equal(Color.Red.ToArgb(), c.ToArgb())
        modMain.DisposeImage(nImage)
        ' Image numbers start at 1.
        Assert.Equal(0, m_Imaging.PdfReaderExtractImage(m_Pdf, 0))
    End Sub

    <Fact>
    Public Sub PdfReader_OpensTheDocumentFromAStream()
        Using ms As New MemoryStream(MakePdf())
            ' What PdfReaderLoadFromStream does after its licence check.
            Dim h As Integer = modgdpdfplug.GDPDFPLUGLoadFromStream(New IStreamAdapter(ms)).ToInt32()
            Assert.NotEqual(0, h)
            Assert.Equal(2, m_Imaging.PdfReaderGetPageCount(h))
            Assert.True(m_Imaging.PdfReaderCloseDocument(h))
        End Using
    End Sub

End Class
