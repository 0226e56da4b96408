Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports GdPictureStatus = TorreZo.GdPictureStatus
Imports ViewerZoomMode = TorreZo.ViewerZoomMode
Imports ViewerMouseMode = TorreZo.ViewerMouseMode

''' <summary>
''' The GdViewer jobs in a window under Xvfb. The public Display* calls begin with the viewer
''' licence check (a message box with no key), so documents are opened through the code behind it
''' (DisplayFromFile_Internal); everything after the opening is the viewer's public surface.
''' A 3-page PDF page is 612 x 792 pt, 816 x 1056 px at zoom 1.
''' </summary>
<Collection("Viewer")>
Public Class ViewerTests
    Implements IDisposable

    Private ReadOnly m_Host As New ViewerHost()

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Host.Dispose()
    End Sub

    Private ReadOnly Property V As TestViewer
        Get
            Return m_Host.Viewer
        End Get
    End Property

    <Fact>
    Public Sub MultipageTiffShowsEachPage()
        m_Host.Open(m_Host.MakeTiff("three.tif", Color.Red, Color.Lime, Color.Blue))
        Assert.Equal(3, V.PageCount)
        Assert.Equal(Color.Red.ToArgb(), m_Host.ShownPixel(200, 300).ToArgb())
        Assert.Equal(GdPictureStatus.OK, V.DisplayPage(3))
        Assert.Equal(Color.Blue.ToArgb(), m_Host.ShownPixel(200, 300).ToArgb())
        Assert.Equal(Color.Black.ToArgb(), m_Host.ShownPixel(10, 10).ToArgb())
    End Sub

    <Fact>
    Public Sub PdfPagesAreNavigated()
        Dim changes As Integer
        AddHandler V.PageChanged, Sub() changes += 1
        m_Host.Open(m_Host.MakePdf("nav.pdf", 3))
        Assert.Equal(3, V.PageCount)
        Assert.Equal(1, V.CurrentPage)
        ' Page 1 has a 100 pt blue bar from x = 72 pt: at x = 300 px (225 pt) it is white, page 3's
        ' bar (300 pt) covers it.
        Assert.Equal(Color.White.ToArgb(), m_Host.ShownPixel(300, 500).ToArgb())
        Assert.Equal(GdPictureStatus.OK, V.DisplayNextPage())
        Assert.Equal(2, V.CurrentPage)
        Assert.Equal(GdPictureStatus.OK, V.DisplayLastPage())
        Assert.Equal(3, V.CurrentPage)
        Assert.Equal(Color.Blue.ToArgb(), m_Host.ShownPixel(300, 500).ToArgb())
        V.DisplayNextPage()
        Assert.Equal(3, V.CurrentPage)
        Assert.Equal(GdPictureStatus.OK, V.DisplayPreviousPage())
        Assert.Equal(GdPictureStatus.OK, V.DisplayFirstPage())
        Assert.Equal(1, V.CurrentPage)
        Assert.True(changes >= 5)
    End Sub

    <Fact>
    Public Sub ZoomModesAndZoomSteps()
        m_Host.Open(m_Host.MakePdf("zoom.pdf", 1))
        Dim afterZoom As Integer
        AddHandler V.AfterZoomChange, Sub() afterZoom += 1
        Assert.Equal(1.0, V.Zoom, 3)
        Assert.Equal(GdPictureStatus.OK, V.SetZoomFitViewer())
        ' The whole 1056 px page height fits the 400 px high viewer.
        Assert.InRange(V.Zoom * 1056, 370, 400)
        Dim fit As Double = V.Zoom
        Assert.Equal(GdPictureStatus.OK, V.ZoomIN())
        Assert.Equal(fit * 1.25, V.Zoom, 3)
        Assert.Equal(GdPictureStatus.OK, V.ZoomOUT())
        Assert.Equal(fit * 1.25 * 0.75, V.Zoom, 3)
        Assert.Equal(GdPictureStatus.OK, V.SetZoomWidthViewer())
        Assert.Equal(ViewerZoomMode.ZoomModeWidthViewer, V.ZoomMode)
        Assert.True(V.Zoom * 816 <= 500 AndAlso V.Zoom * 816 > 450)
        V.ZoomMode = ViewerZoomMode.ZoomMode100
        Assert.Equal(1.0, V.Zoom, 3)
        V.Zoom = 2
        Assert.Equal(ViewerZoomMode.ZoomModeCustom, V.ZoomMode)
        Assert.Equal(2.0, V.Zoom, 3)
        Assert.True(afterZoom >= 5)
    End Sub

    <Fact>
    Public Sub ScrollBarsAndPanMoveTheView()
        m_Host.Open(m_Host.MakePdf("scroll.pdf", 1))
        Assert.True(V.HScrollVisible AndAlso V.VScrollVisible)
        Assert.True(V.GetVScrollBarMaxPosition() > 0)
        Dim scrolls As Integer
        AddHandler V.ScrollViewer, Sub() scrolls += 1
        V.SetHVScrollBarPosition(0, 0)
        Assert.Equal(0, V.GetVScrollBarPosition())
        V.SetVScrollBarPosition(100)
        Assert.Equal(100, V.GetVScrollBarPosition())
        Assert.True(scrolls > 0)
        ' Dragging the page up-left by (40, 60) in pan mode scrolls the view by as much.
        V.MouseMode = ViewerMouseMode.MouseModePan
        V.Drag(MouseButtons.Left, 200, 200, 160, 140)
        Assert.Equal(40, V.GetHScrollBarPosition())
        Assert.Equal(160, V.GetVScrollBarPosition())
    End Sub

    <Fact>
    Public Sub TrackClickScrollsByAPageAndTheThumbShowsTheVisiblePart()
        m_Host.Open(m_Host.MakePdf("track.pdf", 1))
        Dim bar As VScrollBar = V.Controls.OfType(Of VScrollBar)().First()
        Dim visible As Integer = V.ClientSize.Height - V.Controls.OfType(Of HScrollBar)().First().Height
        ' The thumb covers the part of the 1056 px high page that the viewer shows.
        Assert.Equal(visible / 1056, bar.LargeChange / (bar.Maximum - bar.Minimum + 1), 2)
        ' From the top, a press in the track below the thumb, at the bottom of the bar, pages down.
        V.SetVScrollBarPosition(0)
        Dim press As Reflection.MethodInfo = GetType(Control).GetMethod("OnMouseDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim release As Reflection.MethodInfo = GetType(Control).GetMethod("OnMouseUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        For i As Integer = 1 To 2
            Dim e As New MouseEventArgs(MouseButtons.Left, 1, bar.Width \ 2, bar.Height - 25, 0)
            press.Invoke(bar, {e})
            release.Invoke(bar, {e})
            Application.DoEvents()
            Assert.Equal(i * V.ScrollLargeChange, V.GetVScrollBarPosition())
        Next
    End Sub

    <Fact>
    Public Sub AreaSelectionDrawsTheRectangle()
        m_Host.Open(m_Host.MakeImageFile("rect.png", Color.White, ImageFormat.Png))
        V.Zoom = 0.5
        V.MouseMode = ViewerMouseMode.MouseModeAreaSelection
        Dim edited As Integer
        AddHandler V.RectEditedByUser, Sub() edited += 1
        V.Drag(MouseButtons.Left, 200, 100, 260, 180)
        Assert.True(V.IsRect())
        Dim l, t, w, h As Integer
        V.GetRectCoordinatesOnViewer(l, t, w, h)
        Assert.Equal(New Rectangle(200, 100, 60, 80), New Rectangle(l, t, w, h))
        Assert.True(edited > 0)
        ' On the picture shown at half size the rectangle is twice as large.
        Assert.Equal(120, V.GetRectWidthOnDocument())
        Assert.Equal(160, V.GetRectHeightOnDocument())
        V.MouseMode = ViewerMouseMode.MouseModeDefault
        Assert.False(V.IsRect())
    End Sub

    <Fact>
    Public Sub AreaZoomingZoomsOnTheDraggedArea()
        m_Host.Open(m_Host.MakePdf("zoomarea.pdf", 1))
        V.SetZoomFitViewer()
        Dim fit As Double = V.Zoom
        V.MouseMode = ViewerMouseMode.MouseModeAreaZooming
        V.Drag(MouseButtons.Left, 200, 100, 250, 140)
        Assert.True(V.Zoom > fit * 4)
        Assert.Equal(ViewerZoomMode.ZoomModeCustom, V.ZoomMode)
    End Sub

    <Fact>
    Public Sub MagnifierFollowsThePointer()
        m_Host.Open(m_Host.MakePdf("magnifier.pdf", 1))
        V.SetZoomFitViewer()
        V.MouseMode = ViewerMouseMode.MouseModeMagnifier
        V.MouseMoveTo(MouseButtons.None, 250, 200)
        V.Refresh()
        Application.DoEvents()
        ' The 200 x 150 magnifier is framed by a 2 px black border around the pointer.
        Using shot As New Bitmap(V.Width, V.Height)
            Using g As Graphics = Graphics.FromImage(shot)
                g.CopyFromScreen(V.PointToScreen(Point.Empty), Point.Empty, V.Size)
            End Using
            Assert.Equal(Color.Black.ToArgb(), shot.GetPixel(250 - 101, 200).ToArgb())
            Assert.Equal(Color.Black.ToArgb(), shot.GetPixel(250, 200 - 76).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub RectangleAndRegionsAreKeptOnTheDocument()
        m_Host.Open(m_Host.MakePdf("regions.pdf", 1))
        V.SetRectCoordinatesOnDocument(10, 20, 100, 50)
        Dim l, t, w, h As Integer
        V.GetRectCoordinatesOnDocument(l, t, w, h)
        Assert.Equal(New Rectangle(10, 20, 100, 50), New Rectangle(l, t, w, h))
        V.ClearRect()
        Assert.False(V.IsRect())

        Dim id As Integer = V.AddRegion("first", 30, 40, 50, 60, ForegroundMixMode.ForegroundMixModeMASKPENNOT, Color.Yellow)
        Dim id2 As Integer = V.AddRegion("second", 100, 100, 20, 20, ForegroundMixMode.ForegroundMixModeMASKPENNOT, Color.Lime)
        Assert.Equal(2, V.RegionCount())
        Assert.Equal("first", V.GetRegionName(id))
        Assert.Equal(30, V.GetRegionLeftPixels(id))
        Assert.Equal(60, V.GetRegionHeightPixels(id))
        Assert.True(V.SetRegionSelected(id2, True))
        Assert.True(V.GetRegionSelected(id2))
        Assert.True(V.RemoveRegionByName("first"))
        Assert.Equal(1, V.RegionCount())
        Assert.Equal(id2, V.GetRegionID(1))
    End Sub

    <Fact>
    Public Sub RotateViewTurnsThePage()
        m_Host.Open(m_Host.MakePdf("rotate.pdf", 1))
        Dim rotated As RotateFlipType = RotateFlipType.RotateNoneFlipNone
        AddHandler V.Rotation, Sub(r) rotated = r
        Assert.Equal(816, V.PageWidth)
        Assert.Equal(GdPictureStatus.OK, V.Rotate(RotateFlipType.Rotate90FlipNone))
        Assert.Equal(1056, V.PageWidth)
        Assert.Equal(816, V.PageHeight)
        Assert.Equal(RotateFlipType.Rotate90FlipNone, rotated)
    End Sub

    <Fact>
    Public Sub MultipageTiffPageTurnsAndTurnsBack()
        m_Host.Open(m_Host.MakeTiff("turn.tif", Color.Red, Color.Lime, Color.Blue))
        V.DisplayPage(2)
        ' Turned from the menu 90 then 270 (back) and 270 then 90 (back), then once more by the call.
        For Each item In {V.mn90, V.mn270, V.mn270, V.mn90}
            item.PerformClick()
            Application.DoEvents()
        Next
        Assert.Equal(GdPictureStatus.OK, V.Rotate(RotateFlipType.Rotate90FlipNone))
        V.Refresh()
        Application.DoEvents()
        ' Turned once, the 300 x 400 page lies on its side (400 x 300, centred at zoom 1 from
        ' (50, 50)) with its black corner at the top right.
        Assert.Equal({400, 300}, {V.PageWidth, V.PageHeight})
        Using shot As New Bitmap(V.Width, V.Height)
            Using g As Graphics = Graphics.FromImage(shot)
                g.CopyFromScreen(V.PointToScreen(Point.Empty), Point.Empty, V.Size)
            End Using
            Assert.Equal(Color.Black.ToArgb(), shot.GetPixel(50 + 390, 50 + 10).ToArgb())
            Assert.Equal(Color.Lime.ToArgb(), shot.GetPixel(50 + 10, 50 + 10).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub ContextMenuOpensAndItsItemsRaiseClickMenu()
        m_Host.Open(m_Host.MakePdf("menu.pdf", 1))
        Dim clicked As New List(Of Integer)
        AddHandler V.ClickMenu, Sub(m) clicked.Add(m)
        V.Mouse(True, MouseButtons.Right, 100, 100)
        Assert.True(V.GdViewerContextMenu.Visible)
        V.GdViewerContextMenu.Close()
        V.mnzoomfit.PerformClick()
        Assert.Equal(ViewerZoomMode.ZoomModeFitToViewer, V.ZoomMode)
        V.mnareaselection.PerformClick()
        Assert.Equal(ViewerMouseMode.MouseModeAreaSelection, V.MouseMode)
        Assert.Equal(New Integer() {MenuID.MenuZoomFit, MenuID.MenuAreaSelection}, clicked.ToArray())
    End Sub

    <Fact>
    Public Sub PrintSendsTheDocumentToThePrinter()
        m_Host.Open(m_Host.MakePdf("print.pdf", 2))
        Assert.True(V.PrintGetPrintersCount() > 0, "no printer: run stubs/printer/setup.sh")
        Dim outDir As String = If(Environment.GetEnvironmentVariable("TORSALIO_PRINTER_OUT"), "/tmp/torsalio-printer")
        Dim before As Integer = If(Directory.Exists(outDir), Directory.GetFiles(outDir, "*.pdf").Length, 0)
        Dim pages As New List(Of Integer)
        AddHandler V.AfterPrintPage, Sub(p, left) pages.Add(p)
        V.PrintSetFromToPage(1, 2)
        V.Print()
        Assert.Equal(GdPictureStatus.OK, V.PrintGetStat())
        Assert.Equal(New Integer() {1, 2}, pages.ToArray())
        ' The stand-in printer records the job as a PDF file.
        Dim deadline As Date = Date.Now.AddSeconds(30)
        While Date.Now < deadline AndAlso Directory.GetFiles(outDir, "*.pdf").Length <= before
            Threading.Thread.Sleep(200)
        End While
        Assert.True(Directory.GetFiles(outDir, "*.pdf").Length > before)
    End Sub

    <Fact>
    Public Sub ZoomToViewer_FitsATallPdfPageByItsHeight()
        m_Host.Open(m_Host.MakePdf("toviewer.pdf", 1))
        Assert.Equal(GdPictureStatus.OK, V.SetZoomViewer())
        Assert.Equal(ViewerZoomMode.ZoomModeToViewer, V.ZoomMode)
        ' The page is narrower than the viewer's proportions, so its 1056 px height fits the 400 px.
        Assert.InRange(V.Zoom * 1056, 370, 400)
    End Sub

    <Fact>
    Public Sub FlipMenuItemRaisesClickMenuForTheFlip()
        m_Host.Open(m_Host.MakeTiff("flip.tif", Color.Red))
        Dim clicked As New List(Of Integer)
        AddHandler V.ClickMenu, Sub(m) clicked.Add(m)
        V.mnflipx.PerformClick()
        Assert.Equal(New Integer() {MenuID.MenuFlipX}, clicked.ToArray())
    End Sub

    <Fact>
    Public Sub PdfFitVDestinationScrollsAcrossToItsLeft()
        ' A /FitV destination (the page's height, from left 200) moves the horizontal bar only.
        Dim file As String = m_Host.MakePdf("fitv.pdf", 1)
        IO.File.WriteAllText(file, IO.File.ReadAllText(file).Replace("/XYZ 0 792 0", "/FitV 200   "))
        m_Host.Open(file)
        Dim pdf As GdPicturePDF = V.GetNativePDF()
        V.SetHVScrollBarPosition(0, 0)
        V.PdfFitScreenToDestination(pdf, pdf.GetBookMarkActionID(pdf.GetBookMarkRootID_Internal()), False)
        Assert.Equal(200, V.GetHScrollBarPosition())
        Assert.Equal(0, V.GetVScrollBarPosition())
    End Sub

    <Fact>
    Public Sub PageThumbnailAsBitmapKeepsNoImageInTheStore()
        m_Host.Open(m_Host.MakeTiff("thumbbitmap.tif", Color.Red, Color.Lime))
        ' Image ids grow by one, so the ids taken between two thumbnails are those of the bitmap call.
        Dim first As Integer = V.GetPageThumbnail(30, 40, 2, Color.White)
        GdPictureBitmapManager.DisposeImage(first)
        Using bmp As Bitmap = V.GetPageThumbnailAsBitmap(30, 40, 2, Color.White)
            Assert.Equal(Color.Lime.ToArgb(), bmp.GetPixel(20, 30).ToArgb())
        End Using
        Dim last As Integer = V.GetPageThumbnail(30, 40, 2, Color.White)
        GdPictureBitmapManager.DisposeImage(last)
        Assert.True(last > first + 1)
        For id As Integer = first + 1 To last - 1
            Assert.False(GdPictureBitmapManager.IsValidGdPictureImage(id), "image " & id & " is still held")
        Next
    End Sub

    <Fact>
    Public Sub ByteArrayIcmLoadsAPictureTheWayFileIcmDoes()
        ' libgdiplus converts no colours, so a run shows the ICM load by its decoder: GDI+'s ICM
        ' load for a JPEG, where the plain load takes the plug-in.
        Dim jpg As String = m_Host.MakeImageFile("icm.jpg", Color.Red, ImageFormat.Jpeg)
        m_Host.Open(jpg)
        Dim plain As PixelSource = GdPictureBitmapManager.oImgManager.GetGdPictureImage(V.GetNativeImage()).PixelSource
        Assert.Equal(GdPictureStatus.OK, V.DisplayFromFile_Internal(jpg, "", True))
        Dim fromFile As PixelSource = GdPictureBitmapManager.oImgManager.GetGdPictureImage(V.GetNativeImage()).PixelSource
        Assert.NotEqual(plain, fromFile)
        Assert.Equal(GdPictureStatus.OK, V.DisplayFromByteArrayICM(File.ReadAllBytes(jpg)))
        Assert.Equal(fromFile, GdPictureBitmapManager.oImgManager.GetGdPictureImage(V.GetNativeImage()).PixelSource)
        ' A PDF is shown as DisplayFromByteArray shows it.
        Assert.Equal(GdPictureStatus.OK, V.DisplayFromByteArrayICM(File.ReadAllBytes(m_Host.MakePdf("icm.pdf", 2))))
        Assert.Equal(2, V.PageCount)
    End Sub
End Class
