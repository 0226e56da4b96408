Option Strict Off
Option Explicit On

Imports TorreZo

''' <summary>
''' One test a job of the library, each entering behind its licence check (the Friend code the
''' public calls reach after the check) or, where the check stands in the only path, answering its
''' message as a user would.
''' </summary>
Public Class TorreZoTests
    Inherits StoreTest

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

    ''' <summary>
    ''' The selection rectangle drawn, moved and widened through the viewer's own mouse handlers, on a
    ''' 600 x 400 image shown at 100 % in the middle of a 700 x 500 viewer (50 pixels in from each side).
    ''' </summary>
    <Fact>
    Public Sub SelectionRectangleIsDrawnMovedAndResizedWithinTheImage()
        Dim sFile As String = Path.Combine(m_Dir, "page.png")
        Using bmp As New Bitmap(600, 400)
            bmp.Save(sFile, Imaging.ImageFormat.Png)
        End Using
        Using oForm As New System.Windows.Forms.Form With {.ClientSize = New System.Drawing.Size(700, 500)}
            Dim oViewer As New GdViewer With {.Dock = System.Windows.Forms.DockStyle.Fill}
            oForm.Controls.Add(oViewer)
            oForm.Show()
            Dim nFlags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
            GetType(GdViewer).GetMethod("DisplayFromImageFile", nFlags).Invoke(oViewer, New Object() {sFile, False})
            oViewer.MouseMode = ViewerMouseMode.MouseModeAreaSelection
            Dim nEdits As Integer
            AddHandler oViewer.RectEditedByUser, Sub() nEdits += 1
            Dim Send = Sub(sHandler As String, eButton As System.Windows.Forms.MouseButtons, x As Integer, y As Integer) GetType(GdViewer).GetMethod(sHandler, nFlags).Invoke(oViewer, {New System.Windows.Forms.MouseEventArgs(eButton, 1, x, y, 0)})
            ' The pointer comes to the press point and drags in ten moves; gives the rectangle on the document.
            Dim Drag = Function(x0 As Integer, y0 As Integer, x1 As Integer, y1 As Integer) As Integer()
                           nEdits = 0
                           Send("OnMouseMove", System.Windows.Forms.MouseButtons.None, x0, y0)
                           Send("OnMouseDown", System.Windows.Forms.MouseButtons.Left, x0, y0)
                           For n As Integer = 1 To 10
                               Send("OnMouseMove", System.Windows.Forms.MouseButtons.Left, x0 + (x1 - x0) * n \ 10, y0 + (y1 - y0) * n \ 10)
                           Next
                           Send("OnMouseUp", System.Windows.Forms.MouseButtons.Left, x1, y1)
                           Dim arRect(3) As Integer
                           oViewer.GetRectCoordinatesOnDocument(arRect(0), arRect(1), arRect(2), arRect(3))
                           Return arRect
                       End Function
            Assert.Equal({100, 100, 150, 100}, Drag(150, 150, 300, 250))
            Assert.Equal(10, nEdits)
            ' From inside it moves; from its right edge (now at 360) it widens.
            Assert.Equal({160, 140, 150, 100}, Drag(220, 200, 280, 240))
            Assert.Equal(10, nEdits)
            Assert.Equal({160, 140, 210, 100}, Drag(360, 240, 420, 240))
            Assert.Equal(10, nEdits)
            ' Drawn past the image's corner (650, 450), it keeps to the image, shown as on the document.
            Assert.Equal({500, 300, 100, 100}, Drag(550, 350, 740, 530))
            Assert.Equal(10, nEdits)
            Dim nLeft, nTop, nWidth, nHeight As Integer
            oViewer.GetRectCoordinatesOnViewer(nLeft, nTop, nWidth, nHeight)
            Assert.Equal({550, 350, 100, 100}, {nLeft, nTop, nWidth, nHeight})
            oViewer.CloseDocument()
        End Using
    End Sub

    <Fact>
    Public Sub BlacklistedKeyUnlocksNothing()
        modUnlock.Unlock("4118459918758727573272040")
        Assert.False(modUnlock.IsCommercialViewer())
        Assert.False(modUnlock.CheckLicensePdfViewer())
    End Sub

    ''' <summary>
    ''' A 41 x 30 JPEG, red top half and blue bottom half, with an Exif APP1 whose IFD0 points to an
    ''' Exif sub-IFD (tag 34665) holding ExifVersion (tag 36864).
    ''' </summary>
    <Fact>
    Public Sub JpegWithExifLoadsUprightThroughThePlugIn()
        Dim arJpeg() As Byte
        Using bmp As New Bitmap(41, 30, Imaging.PixelFormat.Format24bppRgb), ms As New MemoryStream()
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.Red)
                g.FillRectangle(Brushes.Blue, 0, 15, 41, 15)
            End Using
            bmp.Save(ms, Imaging.ImageFormat.Jpeg)
            arJpeg = ms.ToArray()
        End Using
        Dim arApp1() As Byte = {&HFF, &HE1, 0, 52, &H45, &H78, &H69, &H66, 0, 0, &H49, &H49, 42, 0, 8, 0, 0, 0,
                                1, 0, &H69, &H87, 4, 0, 1, 0, 0, 0, 26, 0, 0, 0, 0, 0, 0, 0,
                                1, 0, 0, &H90, 7, 0, 4, 0, 0, 0, &H30, &H32, &H33, &H30, 0, 0, 0, 0}
        Dim sFile As String = Path.Combine(m_Dir, "halves.jpg")
        File.WriteAllBytes(sFile, arJpeg.Take(2).Concat(arApp1).Concat(arJpeg.Skip(2)).ToArray())
        Dim nImage As Integer
        Assert.Equal(GdPictureStatus.OK, modMain.LoadFromFile(nImage, sFile, False, False, True, Nothing, True))
        Dim cTop As Color = PixelOf(nImage, 20, 3), cBottom As Color = PixelOf(nImage, 20, 26)
        Assert.True(cTop.R > 200 AndAlso cTop.B < 60, cTop.ToString())
        Assert.True(cBottom.B > 200 AndAlso cBottom.R < 60, cBottom.ToString())
        modMain.DisposeImage(nImage)
    End Sub

    <Fact>
    Public Sub GreyImageIsFiltered()
        Dim oImaging As New TorreZoImaging
        Dim nImage As Integer = oImaging.CreateNewGdPictureImage(41, 30, CShort(24), Color.FromArgb(128, 128, 128))
        Assert.Equal(GdPictureStatus.OK, oImaging.FxGrayscale(nImage))
        Dim c As Color = PixelOf(nImage, 20, 15)
        Assert.True(c.R = c.G AndAlso c.G = c.B, c.ToString())
        modMain.DisposeImage(nImage)
    End Sub

    <Fact>
    Public Sub RedHistogramCountsEveryPixel()
        Dim oImaging As New TorreZoImaging
        Dim nImage As Integer = oImaging.CreateNewGdPictureImage(41, 30, CShort(24), Color.FromArgb(200, 10, 10))
        Dim arRed() As Integer = Nothing
        Assert.Equal(GdPictureStatus.OK, oImaging.HistogramGetRed(nImage, arRed))
        Assert.Equal(41 * 30, arRed(200))
        modMain.DisposeImage(nImage)
    End Sub

    <Fact>
    Public Sub TwoColourImageIsSavedAsXpmOfTwoColours()
        Dim nImage As Integer = MarkedImage()
        Dim sFile As String = Path.Combine(m_Dir, "marked.xpm")
        Assert.Equal(GdPictureStatus.OK, New TorreZoImaging().SaveAsXPM(nImage, sFile))
        ' The values line: width, height, colours, characters a pixel.
        Assert.Contains("""40 30 2 ", File.ReadAllText(sFile))
        modMain.DisposeImage(nImage)
    End Sub

    ''' <summary>The compression (tag 259) of each page of a little-endian TIFF file, read from its IFDs.</summary>
    Private Shared Function TiffPageCompressions(ByVal sFile As String) As List(Of Integer)
        Dim arFile() As Byte = File.ReadAllBytes(sFile)
        Dim arPages As New List(Of Integer)
        Dim nIfd As Integer = BitConverter.ToInt32(arFile, 4)
        While nIfd <> 0
            For i As Integer = 0 To BitConverter.ToUInt16(arFile, nIfd) - 1
                If BitConverter.ToUInt16(arFile, nIfd + 2 + i * 12) = 259 Then arPages.Add(BitConverter.ToUInt16(arFile, nIfd + 2 + i * 12 + 8))
            Next
            nIfd = BitConverter.ToInt32(arFile, nIfd + 2 + BitConverter.ToUInt16(arFile, nIfd) * 12)
        End While
        Return arPages
    End Function

    <Fact>
    Public Sub TiffIsSavedWithLzw()
        Dim nImage As Integer = MarkedImage()
        Dim sFile As String = Path.Combine(m_Dir, "marked.tif")
        Assert.Equal(GdPictureStatus.OK, New TorreZoImaging().SaveAsTIFF(nImage, sFile, TiffCompression.TiffCompressionLZW))
        Assert.Equal({5}, TiffPageCompressions(sFile))
        Using bmp As New Bitmap(sFile)
            Assert.Equal(Color.Red.ToArgb, bmp.GetPixel(0, 0).ToArgb)
            Assert.Equal(Color.White.ToArgb, bmp.GetPixel(39, 29).ToArgb)
        End Using
        modMain.DisposeImage(nImage)
    End Sub

    <Fact>
    Public Sub MultipageTiffGetsEveryPage()
        Dim oImaging As New TorreZoImaging
        Dim nFirst As Integer = MarkedImage(), nSecond As Integer = oImaging.CreateNewGdPictureImage(40, 30, CShort(24), Color.Blue)
        Dim sFile As String = Path.Combine(m_Dir, "pages.tif")
        Assert.Equal(GdPictureStatus.OK, oImaging.TiffSaveAsMultiPageFile(nFirst, sFile, TiffCompression.TiffCompressionLZW))
        Assert.Equal(GdPictureStatus.OK, oImaging.TiffAddToMultiPageFile(nFirst, nSecond))
        Assert.Equal(GdPictureStatus.OK, oImaging.TiffCloseMultiPageFile(nFirst))
        Assert.Equal({5, 5}, TiffPageCompressions(sFile))
        Using bmp As New Bitmap(sFile)
            bmp.SelectActiveFrame(Imaging.FrameDimension.Page, 1)
            Assert.Equal(Color.Blue.ToArgb, bmp.GetPixel(39, 29).ToArgb)
        End Using
        modMain.DisposeImage(nFirst)
        modMain.DisposeImage(nSecond)
    End Sub

    ''' <summary>A 3-page TIFF opened for editing, page 2 marked and turned, is saved with all its pages (and refused into a missing folder).</summary>
    <Fact>
    Public Sub EditedMultipageTiffIsSavedWithEveryPage()
        Dim oImaging As New TorreZoImaging
        Dim arColours() As Color = {Color.Red, Color.Lime, Color.Blue}, arPages(2) As Integer
        For i As Integer = 0 To 2
            arPages(i) = oImaging.CreateNewGdPictureImage(641, 480, CShort(24), arColours(i))
        Next
        Dim sFile As String = Path.Combine(m_Dir, "pages.tif"), sSaved As String = Path.Combine(m_Dir, "saved.tif")
        Assert.Equal(GdPictureStatus.OK, oImaging.TiffSaveAsMultiPageFile(arPages(0), sFile, TiffCompression.TiffCompressionNONE))
        Assert.Equal(GdPictureStatus.OK, oImaging.TiffAddToMultiPageFile(arPages(0), arPages(1)))
        Assert.Equal(GdPictureStatus.OK, oImaging.TiffAddToMultiPageFile(arPages(0), arPages(2)))
        Assert.Equal(GdPictureStatus.OK, oImaging.TiffCloseMultiPageFile(arPages(0)))
        Dim nImage As Integer = oImaging.TiffCreateMultiPageFromFile(sFile)
        Assert.Equal(GdPictureStatus.OK, oImaging.TiffSelectPage(nImage, 2))
        Assert.Equal(GdPictureStatus.OK, oImaging.DrawFilledRectangle(nImage, 0, 0, 10, 10, Color.White, False))
        Assert.Equal(GdPictureStatus.OK, oImaging.Rotate(nImage, RotateFlipType.Rotate90FlipNone))
        ' Into a folder that does not exist nothing is written, and the call and GetStat say so.
        Dim sMissing As String = Path.Combine(m_Dir, "no_such_folder", "s3.tif")
        Dim nStatus As GdPictureStatus = oImaging.TiffSaveMultiPageToFile(nImage, sMissing, TiffCompression.TiffCompressionLZW)
        Assert.NotEqual(GdPictureStatus.OK, nStatus)
        Assert.Equal(nStatus, oImaging.GetStat())
        Assert.False(File.Exists(sMissing))
        Assert.Equal(GdPictureStatus.OK, oImaging.TiffSaveMultiPageToFile(nImage, sSaved, TiffCompression.TiffCompressionLZW))
        Assert.Equal({5, 5, 5}, TiffPageCompressions(sSaved))
        Using bmp As New Bitmap(sSaved)
            Assert.Equal(3, bmp.GetFrameCount(Imaging.FrameDimension.Page))
            For i As Integer = 0 To 2
                bmp.SelectActiveFrame(Imaging.FrameDimension.Page, i)
                Assert.Equal(If(i = 1, 480, 641), bmp.Width)
                Assert.Equal(arColours(i).ToArgb, bmp.GetPixel(0, bmp.Height - 1).ToArgb)
                ' The white mark drawn at page 2's top left stands at its top right after the turn.
                Assert.Equal(If(i = 1, Color.White, arColours(i)).ToArgb, bmp.GetPixel(bmp.Width - 1, 0).ToArgb)
            Next
        End Using
        For Each n As Integer In arPages.Concat({nImage})
            modMain.DisposeImage(n)
        Next
    End Sub

    <Fact>
    Public Sub RegionCopiedToTheClipboardOutlivesTheImage()
        Dim nImage As Integer = MarkedImage()
        Assert.Equal(GdPictureStatus.OK, New TorreZoImaging().CopyRegionToClipboard(nImage, 0, 0, 20, 10))
        modMain.DisposeImage(nImage)
        ' Under Mono this asks the clipboard's owner over X, as a paste by another program does.
        Assert.True(System.Windows.Forms.Clipboard.ContainsImage())
    End Sub

    <Fact>
    Public Sub ImageSavedAsAStringLoadsBack()
        Dim nImage As Integer = MarkedImage()
        Dim oImaging As New TorreZoImaging
        Dim nLoaded As Integer = oImaging.CreateGdPictureImageFromString(oImaging.SaveAsString(nImage, DocumentFormat.DocumentFormatPNG, 0))
        Assert.Equal(GdPictureStatus.OK, oImaging.GetStat())
        Assert.Equal(Color.Red.ToArgb, PixelOf(nLoaded, 0, 0).ToArgb)
        Assert.Equal(Color.White.ToArgb, PixelOf(nLoaded, 39, 29).ToArgb)
        modMain.DisposeImage(nImage)
        modMain.DisposeImage(nLoaded)
    End Sub

    ''' <summary>Frames are counted from 1: frame 0 of a GIF has no time, and asking for it throws nothing.</summary>
    <Fact>
    Public Sub GifFrameZeroHasNoTime()
        Dim sFile As String = Path.Combine(m_Dir, "one.gif")
        Using bmp As New Bitmap(8, 8)
            bmp.Save(sFile, Imaging.ImageFormat.Gif)
        End Using
        Dim nImage As Integer
        Assert.Equal(GdPictureStatus.OK, modMain.LoadFromFile(nImage, sFile, False, False, True, Nothing, True))
        Dim oImaging As New TorreZoImaging
        LicenceMessage.AnswerWhenShown()
        Assert.Equal(0, oImaging.GifGetFrameTime(nImage, 0))
        modMain.DisposeImage(nImage)
    End Sub

    ''' <summary>A wide image thumbnailed into a square on black: the bands above and below it are opaque black.</summary>
    <Fact>
    Public Sub ThumbnailBandsTakeTheBlackBackground()
        Dim nImage As Integer = MarkedImage()
        Dim oImaging As New TorreZoImaging
        Dim nThumb As Integer = oImaging.CreateThumbnailHQ(nImage, 20, 20, Color.Black)
        Assert.Equal(GdPictureStatus.OK, oImaging.GetStat())
        Assert.Equal(Color.Black.ToArgb, PixelOf(nThumb, 10, 0).ToArgb)
        Assert.Equal(Color.Black.ToArgb, PixelOf(nThumb, 10, 19).ToArgb)
        Assert.Equal(Color.White.ToArgb, PixelOf(nThumb, 10, 10).ToArgb)
        modMain.DisposeImage(nImage)
        modMain.DisposeImage(nThumb)
    End Sub

    <Fact>
    Public Sub JpegTransformWritesTheImageToTheOutputFile()
        Dim sFile As String = Path.Combine(m_Dir, "wide.jpg"), sTurned As String = Path.Combine(m_Dir, "turned.jpg")
        Using bmp As New Bitmap(48, 32)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.White)
            End Using
            bmp.Save(sFile, Imaging.ImageFormat.Jpeg)
        End Using
        Assert.Equal(GdPictureStatus.OK, New TorreZoImaging().TransformJPEG(sFile, sTurned, JPEGTransformation.JPEGTransformationotate90))
        Using bmp As New Bitmap(sTurned)
            ' libgdiplus's encoder leaves the turn out, so only the size of the side is checked.
            Assert.Equal(48, Math.Max(bmp.Width, bmp.Height))
        End Using
    End Sub

    ''' <summary>Template tags shorter than their 256-byte slot are saved with the configuration and read back from it.</summary>
    <Fact>
    Public Sub AdrTemplateTagsAreSavedAndLoadedBack()
        Dim nImage As Integer = MarkedImage()
        Dim oImaging As New TorreZoImaging
        Dim arTemplates() As Integer = {oImaging.ADRCreateTemplateFromGdPictureImage(nImage), oImaging.ADRCreateTemplateFromGdPictureImage(nImage)}
        Assert.False(oImaging.ADRSetTemplateTag(arTemplates(0), ""))
        Assert.True(oImaging.ADRSetTemplateTag(arTemplates(0), "Invoice"))
        Assert.True(oImaging.ADRSetTemplateTag(arTemplates(1), "Order"))
        Dim sFile As String = Path.Combine(m_Dir, "adr.cfg")
        Assert.True(oImaging.ADRSaveTemplateConfig(sFile))
        Dim oOther As New TorreZoImaging
        Assert.True(oOther.ADRLoadTemplateConfig(sFile))
        Assert.Equal(arTemplates, {oOther.ADRGetTemplateID(1), oOther.ADRGetTemplateID(2)})
        Assert.Equal({"Invoice", "Order"}, {oOther.ADRGetTemplateTag(arTemplates(0)), oOther.ADRGetTemplateTag(arTemplates(1))})
        modMain.DisposeImage(nImage)
    End Sub

    ''' <summary>An image that can no longer be read makes no template, also after one made from a good image.</summary>
    <Fact>
    Public Sub AdrTemplateIsNotMadeFromAnUnreadableImage()
        Dim nImage As Integer = MarkedImage()
        Dim oImaging As New TorreZoImaging
        Assert.NotEqual(0, oImaging.ADRCreateTemplateFromGdPictureImage(nImage))
        modMain.DisposeImage(nImage)
        Assert.Equal(0, oImaging.ADRCreateTemplateFromGdPictureImage(nImage))
        Assert.Equal(1, oImaging.ADRGetTemplateCount())
    End Sub

    ''' <summary>A template trained on 300 pages of 10,000,000 pixels keeps its mean size when a small page is added.</summary>
    <Fact>
    Public Sub AdrTemplateMeanOfManyLargePagesStaysRight()
        Dim sFile As String = Path.Combine(m_Dir, "trained.cfg"), sSaved As String = Path.Combine(m_Dir, "saved.cfg")
        ' One template: ID, 512 histogram counts, PixelCount, BlackPixel, BlackPixelTop, ImageCount, 256 tag bytes.
        Using oWriter As New BinaryWriter(File.Create(sFile))
            oWriter.Write(1) : oWriter.Write(7) : oWriter.Write(New Byte(2047) {})
            oWriter.Write(10000000) : oWriter.Write(0) : oWriter.Write(0) : oWriter.Write(300) : oWriter.Write(New Byte(255) {})
        End Using
        Dim nImage As Integer = MarkedImage()
        Dim oImaging As New TorreZoImaging
        Assert.True(oImaging.ADRLoadTemplateConfig(sFile))
        Assert.Equal(GdPictureStatus.OK, oImaging.ADRAddGdPictureImageToTemplate(7, nImage))
        Assert.True(oImaging.ADRSaveTemplateConfig(sSaved))
        ' (10,000,000 * 300 + 40 * 30) / 301
        Assert.Equal(9966781, BitConverter.ToInt32(File.ReadAllBytes(sSaved), 8 + 2048))
        modMain.DisposeImage(nImage)
    End Sub

    ''' <summary>A 16-bit colour Targa image loads with its colours.</summary>
    <Fact>
    Public Sub SixteenBitColourTargaLoadsWithItsColours()
        Dim sFile As String = Path.Combine(m_Dir, "rgb555.tga")
        ' Uncompressed true-colour, 4 x 2, 16 bits a pixel (5-5-5), top row first: red, then white.
        Using oWriter As New BinaryWriter(File.Create(sFile))
            oWriter.Write(New Byte() {0, 0, 2, 0, 0, 0, 0, 0, 0, 0, 0, 0, 4, 0, 2, 0, 16, &H20})
            oWriter.Write(CShort(&H7C00))
            For i As Integer = 1 To 7
                oWriter.Write(CShort(&H7FFF))
            Next
        End Using
        Using New Bitmap(1, 1) ' starts GDI+ (System.Drawing does on first use)
        End Using
        Dim nImage As Integer
        Assert.Equal(GdPictureStatus.OK, modMain.LoadFromFile(nImage, sFile, False, False, True, Nothing, True))
        Assert.Equal(Color.Red.ToArgb, PixelOf(nImage, 0, 0).ToArgb)
        Assert.Equal(Color.White.ToArgb, PixelOf(nImage, 3, 1).ToArgb)
        modMain.DisposeImage(nImage)
    End Sub

    ''' <summary>A multipage TIFF of one page is saved to a stream and reads back.</summary>
    <Fact>
    Public Sub MultipageTiffIsSavedToAStream()
        Dim nImage As Integer = MarkedImage()
        Dim oImaging As New TorreZoImaging
        Dim nMulti As Integer = oImaging.TiffCreateMultiPageFromGdPictureImage(nImage)
        Dim oStream As Stream = Nothing
        Assert.Equal(GdPictureStatus.OK, oImaging.SaveAsStream(nMulti, oStream, DocumentFormat.DocumentFormatTIFF, 0))
        Using bmp As New Bitmap(oStream)
            Assert.Equal(40, bmp.Width)
        End Using
        modMain.DisposeImage(nImage)
        modMain.DisposeImage(nMulti)
    End Sub

    ''' <summary>
    ''' Base64 of 1 to 7 characters and of 31 (one line break after 40 characters) is the standard one,
    ''' padded with "=" to a multiple of four.
    ''' </summary>
    <Fact>
    Public Sub Encode64GivesTheStandardBase64WithItsPadding()
        For Each nLength As Integer In {1, 2, 3, 4, 5, 6, 7, 31}
            Dim sText As String = "The quick brown fox jumps over the lazy dog".Substring(0, nLength)
            Dim sExpected As String = Convert.ToBase64String(Text.Encoding.ASCII.GetBytes(sText))
            If sExpected.Length > 40 Then sExpected = sExpected.Insert(40, vbCrLf)
            Assert.Equal(sExpected, modHelper.Encode64(sText))
        Next
    End Sub

    ''' <summary>Each character shifts the hash left by 3; past 24 bits the top byte folds back in.</summary>
    <Fact>
    Public Sub LongStringsAreHashed()
        Assert.Equal("0000024A", modHelper.hash_string("AB"))
        Assert.Equal("0004A725", modHelper.hash_string("ABCDE"))
        Assert.Equal("039782DC", modHelper.hash_string("ABCDEFGHIJ"))
    End Sub

    ''' <summary>
    ''' A 600 x 600 image at 100 % in a 200 x 150 viewer needs both bars; closing it leaves neither a
    ''' range nor an enabled bar.
    ''' </summary>
    <Fact>
    Public Sub ClosedDocumentLeavesNoScrollRange()
        Dim sFile As String = Path.Combine(m_Dir, "large.png")
        Using bmp As New Bitmap(600, 600)
            bmp.Save(sFile, Imaging.ImageFormat.Png)
        End Using
        Using oForm As New System.Windows.Forms.Form With {.ClientSize = New System.Drawing.Size(200, 150)}
            Dim oViewer As New GdViewer With {.Dock = System.Windows.Forms.DockStyle.Fill, .ZoomMode = ViewerZoomMode.ZoomMode100}
            oForm.Controls.Add(oViewer)
            oForm.Show()
            GetType(GdViewer).GetMethod("DisplayFromImageFile", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oViewer, New Object() {sFile, False})
            Assert.True(oViewer.oVScroll.Enabled AndAlso oViewer.oHScroll.Enabled)
            oViewer.CloseDocument()
            Assert.False(oViewer.oVScroll.Enabled OrElse oViewer.oHScroll.Enabled)
            Assert.Equal({0, 0}, {oViewer.oVScroll.Maximum, oViewer.oHScroll.Maximum})
        End Using
    End Sub

    Private Declare Function GdipGetPathGradientSurroundColorCount Lib "gdiplus.dll" (ByVal brush As IntPtr, ByRef count As Integer) As Integer
    Private Declare Function GdipGetPathGradientSurroundColorsWithCount Lib "gdiplus.dll" (ByVal brush As IntPtr, ByVal argb() As Integer, ByRef count As Integer) As Integer

    ''' <summary>Three surround colours set on the path gradient brush of a triangle are the three read back.</summary>
    <Fact>
    Public Sub PathGradientTakesAllItsSurroundColours()
        ' GDI+ starts with System.Drawing's first image, as in a program that has made one.
        Dim oStarted As New Bitmap(1, 1)
        Dim nPath, nBrush As IntPtr
        Dim arPoints() As Point = {New Point(0, 0), New Point(10, 0), New Point(10, 10)}
        Dim arColours() As Color = {Color.Red, Color.Lime, Color.Blue}
        Assert.Equal(TorreZoStatus.OK, modMain.CreatePath(0, nPath))
        Assert.Equal(TorreZoStatus.OK, modMain.AddPathPolygonI(nPath, arPoints(0), 3))
        Assert.Equal(TorreZoStatus.OK, modMain.CreatePathGradientFromPath(nPath, nBrush))
        Assert.Equal(TorreZoStatus.OK, modMain.SetPathGradientSurroundColorsWithCount(nBrush, arColours, 3))
        Dim nCount As Integer
        GdipGetPathGradientSurroundColorCount(nBrush, nCount)
        Dim arBack(nCount - 1) As Integer
        Assert.Equal(0, GdipGetPathGradientSurroundColorsWithCount(nBrush, arBack, nCount))
        Assert.Equal(arColours.Select(Function(c) c.ToArgb()).ToArray(), arBack.Take(3).ToArray())
        modMain.DeleteBrush(nBrush)
        modMain.DeletePath(nPath)
    End Sub
End Class
