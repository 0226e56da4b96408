Option Strict Off
Option Explicit On

Imports TorreZo

''' <summary>
''' One test a job of the library, each entering behind its licence check (the Friend code the
''' public calls reach after the check).
''' </summary>
Public Class TorreZoTests
    Implements IDisposable

    Private ReadOnly m_Dir As String = Path.Combine(Path.GetTempPath(), "torrezo_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(m_Dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(m_Dir, True)
        Catch
        End Try
    End Sub

    ''' <summary>A 40 x 30 white image of the store with one red pixel at (0, 0), loaded from a file.</summary>
    Private Function MarkedImage() As Integer
        Dim sFile As String = Path.Combine(m_Dir, Guid.NewGuid().ToString("N") & ".png")
        Using bmp As New Bitmap(40, 30, Imaging.PixelFormat.Format24bppRgb)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.White)
            End Using
            bmp.SetPixel(0, 0, Color.Red)
            bmp.Save(sFile, Imaging.ImageFormat.Png)
        End Using
        Dim nImage As Integer
        Assert.Equal(GdPictureStatus.OK, modMain.LoadFromFile(nImage, sFile, False, False, True, Nothing, True))
        Return nImage
    End Function

    Private Shared Function PixelOf(ByVal nImage As Integer, ByVal x As Integer, ByVal y As Integer) As Color
        Dim c As Color
        Assert.Equal(GdPictureStatus.OK, modMain.GetPixelColor(nImage, x, y, c))
        Return c
    End Function

    <Fact>
    Public Sub SavedPngLoadsBackWithItsPixels()
        Dim nImage As Integer = MarkedImage()
        Dim sFile As String = Path.Combine(m_Dir, "marked.png")
        Assert.Equal(GdPictureStatus.OK, modMain.SaveAsPNG(nImage, sFile))
        modMain.DisposeImage(nImage)

        Dim nLoaded As Integer
        Assert.Equal(GdPictureStatus.OK, modMain.LoadFromFile(nLoaded, sFile, False, False, True, Nothing, True))
        Dim nWidth, nHeight As Integer
        modMain.GetWidth(nLoaded, nWidth)
        modMain.GetHeight(nLoaded, nHeight)
        Assert.Equal(40, nWidth)
        Assert.Equal(30, nHeight)
        Assert.Equal(Color.Red.ToArgb, PixelOf(nLoaded, 0, 0).ToArgb)
        Assert.Equal(Color.White.ToArgb, PixelOf(nLoaded, 1, 0).ToArgb)
        modMain.DisposeImage(nLoaded)
    End Sub

    <Fact>
    Public Sub RotationBy90TurnsTheImageClockwise()
        Dim nImage As Integer = MarkedImage()
        Assert.Equal(GdPictureStatus.OK, modMain.Rotate(nImage, RotateFlipType.Rotate90FlipNone))
        Dim nWidth, nHeight As Integer
        modMain.GetWidth(nImage, nWidth)
        modMain.GetHeight(nImage, nHeight)
        Assert.Equal(30, nWidth)
        Assert.Equal(40, nHeight)
        Assert.Equal(Color.Red.ToArgb, PixelOf(nImage, 29, 0).ToArgb)
        modMain.DisposeImage(nImage)
    End Sub

    <Fact>
    Public Sub RotationBy180AboutTheCentreKeepsTheContent()
        Dim nImage As Integer = MarkedImage()
        Dim oImaging As New TorreZoImaging
        ' The graphics of the new image is taken behind the core licence check, answered like a user.
        LicenceMessage.AnswerWhenShown()
        Assert.Equal(GdPictureStatus.OK, oImaging.RotateAnglePreserveDimensionsCenter(nImage, 180))
        Assert.Equal(Color.Red.ToArgb, PixelOf(nImage, 39, 29).ToArgb)
        Assert.Equal(Color.White.ToArgb, PixelOf(nImage, 0, 0).ToArgb)
        modMain.DisposeImage(nImage)
    End Sub

    ''' <summary>Text turned 90 degrees starts at the given point and runs down, its letters left of it.</summary>
    <Fact>
    Public Sub RotatedTextIsDrawnFromItsPoint()
        Dim nImage As Integer = MarkedImage()
        Dim oImaging As New TorreZoImaging
        LicenceMessage.AnswerWhenShown()
        Assert.Equal(GdPictureStatus.OK, oImaging.DrawRotatedText(nImage, 90, "IIII", 30, 2, 12, FontStyle.Bold, Color.Black, "DejaVu Sans", False))
        Dim nDark As Integer
        For x As Integer = 0 To 39
            For y As Integer = 0 To 29
                If PixelOf(nImage, x, y).R < 100 AndAlso PixelOf(nImage, x, y).G < 100 Then
                    nDark += 1
                    Assert.InRange(x, 10, 31)
                End If
            Next
        Next
        Assert.True(nDark > 10, nDark & " dark pixels")
        modMain.DisposeImage(nImage)
    End Sub

    <Fact>
    Public Sub FloodFillPaintsTheWhiteAroundTheRedPixel()
        Dim nImage As Integer = MarkedImage()
        Dim oImaging As New TorreZoImaging
        LicenceMessage.AnswerWhenShown()
        Assert.Equal(GdPictureStatus.OK, oImaging.FloodFill(nImage, 20, 15, Color.Blue))
        Assert.Equal(Color.Blue.ToArgb, PixelOf(nImage, 39, 29).ToArgb)
        Assert.Equal(Color.Blue.ToArgb, PixelOf(nImage, 1, 0).ToArgb)
        Assert.Equal(Color.Red.ToArgb, PixelOf(nImage, 0, 0).ToArgb)
        modMain.DisposeImage(nImage)
    End Sub

    ''' <summary>A colour profile is applied: sRGB red turns into the profile's (Adobe RGB) red, white stays white.</summary>
    <Fact>
    Public Sub IccProfileTurnsTheColoursIntoIt()
        Dim nImage As Integer = MarkedImage()
        Dim oImaging As New TorreZoImaging
        LicenceMessage.AnswerWhenShown()
        Assert.Equal(GdPictureStatus.OK, oImaging.ICCSetRGBProfile(nImage, "/usr/share/color/icc/ghostscript/a98.icc"))
        Dim cRed As Color = PixelOf(nImage, 0, 0)
        Assert.InRange(CInt(cRed.R), 200, 235)
        Assert.InRange(CInt(cRed.G) + cRed.B, 0, 30)
        Assert.Equal(Color.White.ToArgb, PixelOf(nImage, 20, 15).ToArgb)
        modMain.DisposeImage(nImage)
    End Sub

    <Fact>
    Public Sub FilledEllipseIsDrawnIntoTheImage()
        Dim nImage As Integer = MarkedImage()
        Dim hGraphics, hBrush As IntPtr
        Assert.Equal(GdPictureStatus.OK, modMain.GetImageGraphicsContext(nImage, hGraphics, , True))
        Assert.Equal(GdPictureStatus.OK, modMain.CreateSolidFill(Color.Blue, hBrush))
        Assert.Equal(GdPictureStatus.OK, modMain.FillEllipseI(hGraphics, hBrush, 10, 5, 20, 20))
        modMain.DeleteBrush(hBrush)
        modMain.DeleteGraphics(hGraphics)
        Assert.Equal(Color.Blue.ToArgb, PixelOf(nImage, 20, 15).ToArgb)
        Assert.Equal(Color.White.ToArgb, PixelOf(nImage, 2, 28).ToArgb)
        modMain.DisposeImage(nImage)
    End Sub

    <Fact>
    Public Sub ViewerShowsTheImageFile()
        Dim sFile As String = Path.Combine(m_Dir, "green.png")
        Using bmp As New Bitmap(64, 48)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.Lime)
            End Using
            bmp.Save(sFile, Imaging.ImageFormat.Png)
        End Using
        Using oForm As New System.Windows.Forms.Form With {.ClientSize = New System.Drawing.Size(200, 150)}
            Dim oViewer As New GdViewer With {.Dock = System.Windows.Forms.DockStyle.Fill}
            oForm.Controls.Add(oViewer)
            oForm.Show()
            oViewer.ZoomMode = ViewerZoomMode.ZoomModeFitToViewer
            ' DisplayFromFile runs the viewer licence check, then this routine.
            GetType(GdViewer).GetMethod("DisplayFromImageFile", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oViewer, New Object() {sFile, False})
            System.Windows.Forms.Application.DoEvents()
            Assert.Equal(1, oViewer.PageCount)
            Assert.Equal(64, oViewer.PageWidth)
            Using oShot As New Bitmap(oViewer.Width, oViewer.Height)
                oViewer.DrawToBitmap(oShot, New System.Drawing.Rectangle(0, 0, oShot.Width, oShot.Height))
                Assert.Equal(Color.Lime.ToArgb, oShot.GetPixel(oShot.Width \ 2, oShot.Height \ 2).ToArgb)
            End Using
            oViewer.CloseDocument()
        End Using
    End Sub

    <Fact>
    Public Sub BlacklistedKeyUnlocksNothing()
        modUnlock.Unlock("4118459918758727573272040")
        Assert.False(modUnlock.IsCommercialViewer())
        Assert.False(modUnlock.CheckLicensePdfViewer())
    End Sub

End Class
