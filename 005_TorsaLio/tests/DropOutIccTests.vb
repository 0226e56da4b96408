Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports GdPictureStatus = TorreZo.GdPictureStatus
Imports PixelFormat = System.Drawing.Imaging.PixelFormat
Imports TiffCompression = TorreZo.TiffCompression

''' <summary>
''' Form drop-out on a colour page, and an ICC profile taken out of a TIFF the library wrote
''' itself. FormDropOut shows the core licence message first, answered like a user; the ICC calls
''' check the licence without a message.
''' </summary>
Public Class DropOutIccTests
    Inherits ImageStoreTest

    ''' <summary>An 850 x 1100 white 24 bpp page with what draw puts on it, in black.</summary>
    Private Shared Function Page(ByVal draw As Action(Of Graphics)) As Bitmap
        Dim bmp As New Bitmap(850, 1100, PixelFormat.Format24bppRgb)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit
            draw(g)
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' A 24 bpp form with three field boxes, filled in with text inside them: the boxes go, the
    ''' text stays, and the page stays 24 bpp.
    ''' </summary>
    <Fact>
    Public Sub FormDropOut_ColourPage_LosesTheBoxes_KeepsTheText()
        Dim boxes As Action(Of Graphics) = Sub(g)
                                               Using p As New Pen(Color.Black, 2)
                                                   For i As Integer = 0 To 2
                                                       g.DrawRectangle(p, 100, 200 + i * 200, 620, 90)
                                                   Next
                                               End Using
                                           End Sub
        Dim text As Action(Of Graphics) = Sub(g)
                                              Using f As New Font(FontFamily.GenericSansSerif, 36, FontStyle.Bold, GraphicsUnit.Pixel)
                                                  For i As Integer = 0 To 2
                                                      g.DrawString({"Jane Doe", "12 Harbour Road", "0612 345 789"}(i), f, Brushes.Black, 130, 225 + i * 200)
                                                  Next
                                              End Using
                                          End Sub
        Dim template, filled As Integer
        Using form As Bitmap = Page(boxes), full As Bitmap = Page(Sub(g)
                                                                      boxes(g)
                                                                      text(g)
                                                                  End Sub)
            template = Track(m_Img.CreateGdPictureImageFromBitmap(form))
            filled = Track(m_Img.CreateGdPictureImageFromBitmap(full))
        End Using
        LicenceMessage.AnswerWhenShown()
        Assert.Equal(GdPictureStatus.OK, m_Img.FormDropOut(filled, template, False))
        Assert.Equal(24, m_Img.GetBitDepth(filled))
        Dim stride As Integer = m_Img.GetStride(filled)
        Dim bits(stride * 1100 - 1) As Byte
        Marshal.Copy(m_Img.GetBits(filled), bits, 0, bits.Length)
        Dim boxLeft, textKept, textAll As Integer
        Using boxOnly As Bitmap = Page(boxes), textOnly As Bitmap = Page(text)
            For y As Integer = 0 To 1099
                For x As Integer = 0 To 849
                    Dim dark As Boolean = bits(y * stride + x * 3 + 1) < 128
                    If boxOnly.GetPixel(x, y).G < 128 AndAlso dark Then boxLeft += 1
                    If textOnly.GetPixel(x, y).G < 128 Then
                        textAll += 1
                        If dark Then textKept += 1
                    End If
                Next
            Next
        End Using
        Assert.Equal(0, boxLeft)
        Assert.True(textAll > 3000 AndAlso textKept >= textAll * 95 \ 100, textKept & " of " & textAll & " text pixels kept")
    End Sub

    ''' <summary>
    ''' A JPEG carrying an ICC profile (a 132-byte profile without tags, written by the test) is
    ''' loaded and saved as an LZW TIFF; the profile is then taken out of that TIFF file.
    ''' </summary>
    <Fact>
    Public Sub IccRemoveProfileOfFile_TiffSavedByTheLibrary_LosesItsProfile()
        Dim iccPath As String = WriteTestProfile(), jpg As String = Path.Combine(m_Dir, "p.jpg"), tif As String = Path.Combine(m_Dir, "p.tif")
        Dim id As Integer
        Using bmp As New Bitmap(64, 48, PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.Red)
            End Using
            id = Track(m_Img.CreateGdPictureImageFromBitmap(bmp))
        End Using
        Assert.Equal(GdPictureStatus.OK, m_Img.ICCAddFromFile(id, iccPath))
        Assert.Equal(GdPictureStatus.OK, m_Img.SaveAsJPEG(id, jpg, 90))
        Dim fromJpeg As Integer = Track(m_Img.CreateGdPictureImageFromFile(jpg))
        Assert.Equal(GdPictureStatus.OK, m_Img.SaveAsTIFF(fromJpeg, tif, TiffCompression.TiffCompressionLZW))
        Assert.True(m_Img.ICCImageHasProfile(Track(m_Img.CreateGdPictureImageFromFile(tif))))
        Assert.Equal(GdPictureStatus.OK, m_Img.ICCRemoveProfileOfFile(tif))
        Assert.DoesNotContain("acspProfTest", Text.Encoding.ASCII.GetString(File.ReadAllBytes(tif)))
        Dim back As Integer = Track(m_Img.CreateGdPictureImageFromFile(tif))
        Assert.False(m_Img.ICCImageHasProfile(back))
        Assert.Equal(64, m_Img.GetWidth(back))
        Assert.Equal(48, m_Img.GetHeight(back))
        Dim c As Color = m_Img.PixelGetColor(back, 30, 20)
        Assert.True(c.R > 230 AndAlso c.G < 30 AndAlso c.B < 30, c.ToString())
    End Sub

    ''' <summary>A profile file that cannot be embedded is reported, and the image file stays as it was.</summary>
    <Fact>
    Public Sub IccAddProfileToFile_ProfileThatCannotBeEmbedded_IsReported()
        Dim png As String = Path.Combine(m_Dir, "p.png"), iccPath As String = Path.Combine(m_Dir, "empty.icc")
        Using bmp As New Bitmap(64, 48, PixelFormat.Format24bppRgb)
            Assert.Equal(GdPictureStatus.OK, m_Img.SaveAsPNG(Track(m_Img.CreateGdPictureImageFromBitmap(bmp)), png))
        End Using
        File.WriteAllBytes(iccPath, New Byte() {})
        Dim before As Byte() = File.ReadAllBytes(png)
        Assert.Equal(GdPictureStatus.InvalidParameter, m_Img.ICCAddProfileToFile(png, iccPath))
        Assert.Equal(before, File.ReadAllBytes(png))
    End Sub

    ''' <summary>
    ''' An image's profile exported over an existing longer file leaves the file holding the
    ''' profile alone, with nothing of the old file after it.
    ''' </summary>
    <Fact>
    Public Sub IccExportToFile_OverALongerFile_WritesOnlyTheProfile()
        Dim iccPath As String = WriteTestProfile(), outPath As String = Path.Combine(m_Dir, "out.icc")
        Dim id As Integer
        Using bmp As New Bitmap(16, 16, PixelFormat.Format24bppRgb)
            id = Track(m_Img.CreateGdPictureImageFromBitmap(bmp))
        End Using
        Assert.Equal(GdPictureStatus.OK, m_Img.ICCAddFromFile(id, iccPath))
        File.WriteAllBytes(outPath, Enumerable.Repeat(CByte(&HAA), 1000).ToArray())
        Assert.Equal(GdPictureStatus.OK, m_Img.ICCExportToFile(id, outPath))
        Assert.Equal(File.ReadAllBytes(iccPath), File.ReadAllBytes(outPath))
    End Sub
End Class
