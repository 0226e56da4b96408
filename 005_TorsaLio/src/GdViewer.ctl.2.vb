' GdViewer is a user control that draws everything layered over the page image and keeps its
' scroll bars, background bitmap and progress bar in step with the control's size. OnPaint draws,
' in order, a magnifier, the selection and link rectangles, a watermark label, annotations, and
' the highlight regions of the current page. Resize rebuilds the background bitmap before it
' repositions the scroll bars and refreshes the display. Scroll handlers turn scroll-bar values
' into display offsets and redraw. Timers drive the delayed high-quality redraw and animated GIF
' playback. Dispose releases native images, child controls and the annotation manager once.
Partial Public Class GdViewer
    Inherits System.Windows.Forms.UserControl

#Region "GdViewer - Overridemethods"

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        ' While the viewer is locked, nothing is painted, not even the base class paint.
        If m_LockViewer Then Return

        ' The magnifier is drawn only in magnifier mouse mode, with an image loaded and a
        ' non-empty magnifier box.
        If m_MouseMode = ViewerMouseMode.MouseModeMagnifier AndAlso m_NativeImage <> 0 AndAlso m_Magnifier.Width > 0 AndAlso m_Magnifier.Height > 0 Then

            'we add more  visiblites by using the zoom of the viewer
            Dim RealMagWidth As Single = CSng(m_MagnifierWidth / m_MagnifierZoomX / GetCanvasZoom())
            ' The source area is the magnifier size divided by both the magnifier zoom and the
            ' canvas zoom. For example, a 200 px wide magnifier with zoom 2 on a canvas at zoom
            ' 0.5 samples 200 / 2 / 0.5 = 200 image pixels. Height is also scaled by m_ResRatio.
            Dim RealMagHeight As Single = CSng(m_MagnifierHeight / m_MagnifierZoomY / GetCanvasZoom() * m_ResRatio)
            ' The source rectangle is centred on the mouse position, which is in image
            ' coordinates.
            Dim LeftX As Single = m_MouseX - RealMagWidth / 2
            Dim TopY As Single = m_MouseY - RealMagHeight / 2
            Dim RightX As Single = m_MouseX + RealMagWidth / 2
            Dim BottomY As Single = m_MouseY + RealMagHeight / 2

            ' If the whole source area lies above or left of the image, nothing is drawn, not even
            ' the border.
            If RightX > 0 AndAlso BottomY > 0 Then
                ' The border is drawn outside the magnified area. It starts half a pen width
                ' before Left/Top and is a full pen width larger, so the centred stroke does not
                ' cover the image.
                Dim BoderW As Integer = Int(m_Magnifier.BorderWidth / 2)
                Using oPen As New Pen(m_Magnifier.BorderColor, m_Magnifier.BorderWidth)
                    e.Graphics.DrawRectangle(oPen, CSng(m_Magnifier.Left) - BoderW, _
                                                    CSng(m_Magnifier.Top) - BoderW, _
                                                    CSng(m_Magnifier.Width) + m_Magnifier.BorderWidth, _
                                                    CSng(m_Magnifier.Height) + m_Magnifier.BorderWidth)
                End Using

                ' Clamping at the left edge shifts the area instead of shrinking it. LeftX -10 and
                ' RightX 90 become 0 and 100, keeping the 100 px width.
                If LeftX < 0 Then
                    RightX -= LeftX
                    LeftX = 0
                End If

                If TopY < 0 Then
                    BottomY -= TopY
                    TopY = 0
                End If

                ' The bottom and right edges are clamped to the last pixel of the page. Together
                ' with the +1 below, this keeps the source rectangle inside the page.
                If BottomY >= m_PageHeight Then
                    BottomY = m_PageHeight - 1
                End If

                If RightX >= m_PageWidth Then
                    RightX = m_PageWidth - 1
                End If

                Dim hBMP As Bitmap = Globals.GdPictureBitmapManager.GetGdiplusBitmap(m_NativeImage)

                If Not hBMP Is Nothing Then
                    ' The clamped image area is stretched into the magnifier box at its full width
                    ' and height.
                    e.Graphics.DrawImage(hBMP, New RectangleF(CSng(m_Magnifier.Left), CSng(m_Magnifier.Top), CSng(m_MagnifierWidth), CSng(m_MagnifierHeight)), New RectangleF(LeftX, TopY, RightX - LeftX + 1, BottomY - TopY + 1), GraphicsUnit.Pixel)
                End If
            End If
        End If

        Dim BWidth, n As Integer
        ' Drawing is inset by half the border width because the pen is centred on the path. With
        ' Left 10, Width 100 and border 4, the rectangle runs 12 to 108 and the stroke covers
        ' exactly 10 to 110.
        If IsRect() AndAlso Not m_LockRect Then
            BWidth = Int(m_Rectangle.BorderWidth / 2)
            Using oPen As New Pen(m_Rectangle.BorderColor, m_Rectangle.BorderWidth)
                e.Graphics.DrawRectangle(oPen, CSng(m_Rectangle.Left + BWidth), _
                                                CSng(m_Rectangle.Top + BWidth), _
                                                CSng(m_Rectangle.Width - m_Rectangle.BorderWidth), _
                                                CSng(m_Rectangle.Height - m_Rectangle.BorderWidth))
            End Using
        End If

        ' The link rectangle is drawn whenever either dimension is non-zero, using the same
        ' half-pen inset.
        If m_RectangleLink.Width <> 0 Or m_RectangleLink.Height <> 0 Then
            n = Int(m_RectangleLink.BorderWidth / 2)
            Using oPen As New Pen(m_RectangleLink.BorderColor, m_RectangleLink.BorderWidth)
                e.Graphics.DrawRectangle(oPen, CSng(m_RectangleLink.Left + n), _
                                            CSng(m_RectangleLink.Top + n), _
                                            CSng(m_RectangleLink.Width - m_RectangleLink.BorderWidth), _
                                            CSng(m_RectangleLink.Height - m_RectangleLink.BorderWidth))
            End Using
        End If

        ' A semi-transparent red label is drawn at the top left once a paint image is set, unless
        ' the viewer is neither a beta build nor a non-commercial one.
        If m_ImageForPaintID <> 0 Then
            If isBETA() Then
                Using BackBrush As New SolidBrush(Color.FromArgb(150, 255, 0, 0))
                    e.Graphics.DrawString("BETA - for testing purpose", New Font("Times New Roman", 20, FontStyle.Bold, GraphicsUnit.Pixel), BackBrush, 10, 10)
                End Using
            ElseIf Not IsCommercialViewer() Then
                Using BackBrush As New SolidBrush(Color.FromArgb(150, 255, 0, 0))
                    e.Graphics.DrawString("DEMO - http://www.torrezo.example", New Font("Times New Roman", 20, FontStyle.Bold, GraphicsUnit.Pixel), BackBrush, 10, 10)
                End Using
            End If
        End If

        If m_RenderGdPictureAnnots AndAlso Not m_AnnotationManager Is Nothing Then
            ' The editor mode and quality flags are pushed to the annotation layer on every paint,
            ' so property changes take effect on the next repaint.
            m_AnnotationManager.AnnotationUnderLayer.EditorMode = m_AnnotationEditorMode
            m_AnnotationManager.AnnotationUnderLayer.HQRendering = m_HQAnnotationRendering
            ' Annotations are not rendered until the layer has a non-zero canvas resolution in
            ' both directions.
            If m_AnnotationManager.AnnotationUnderLayer.GetCanvasResX <> 0 AndAlso m_AnnotationManager.AnnotationUnderLayer.GetCanvasResY <> 0 Then
                m_AnnotationManager.AnnotationUnderLayer.Render(e.Graphics, False, True)
            End If
        End If

        If m_RegionCount > 0 Then
            Dim RLeft, RTop, RWidth, RHeight As Integer
            Dim hdc As IntPtr = IntPtr.Zero
            Try
                ' Regions are drawn with raw GDI on the Graphics' device context so that each
                ' region's ROP2 mix mode applies. The managed drawing below can only run after the
                ' Finally has released the DC.
                hdc = e.Graphics.GetHdc
                If hdc <> IntPtr.Zero Then
                    For n = 0 To m_RegionCount - 1
                        ' Only regions on the displayed page are drawn.
                        If m_arRegion(n).Page = Me.CurrentPage Then
                            RegionCoordsToViewerCoords(m_arRegion(n), RLeft, RTop, RWidth, RHeight, True)
                            modGdi32.SetROP2(hdc, m_arRegion(n).MixMode)
                            Dim lbPen As modTypes.LOGBRUSH
                            lbPen.lbStyle = 0
                            lbPen.lbHatch = 0
                            If m_arRegion(n).Selected Then
                                lbPen.lbColor = RGB(m_arRegion(n).BgColorSelected.R, m_arRegion(n).BgColorSelected.G, m_arRegion(n).BgColorSelected.B)
                            Else
                                lbPen.lbColor = RGB(m_arRegion(n).BgColor.R, m_arRegion(n).BgColor.G, m_arRegion(n).BgColor.B)
                            End If

                            ' The pen is as thick as the region is tall, so one horizontal line
                            ' from RLeft to RLeft + RWidth fills the whole region with the
                            ' mix-mode colour.
                            Dim hPen As IntPtr = modGdi32.ExtCreatePen(&H10200, RHeight, lbPen, 0, 0)
                            If hPen <> IntPtr.Zero Then
                                Dim hOldPen As IntPtr = modGdi32.SelectObject(hdc, hPen)
                                Dim OldPoint As modTypes.POINTAPI
                                modGdi32.MoveToEx(hdc, RLeft, RTop, OldPoint)
                                modGdi32.LineTo(hdc, RLeft + RWidth, RTop)
                                ' The previous pen is put back before the new one is deleted,
                                ' because a GDI object cannot be deleted while it is selected into
                                ' a DC.
                                modGdi32.SelectObject(hdc, hOldPen)
                                modGdi32.DeleteObject(hPen)
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception
                ' A failure in the GDI pass is written to the console and painting goes on, with
                ' the DC still released in Finally.
                Console.WriteLine("TorreZo.NET.GdVIewer exception: " & ex.Message)
            Finally
                If hdc <> IntPtr.Zero Then e.Graphics.ReleaseHdc(hdc)
            End Try

            ' Border and selection outlines are drawn with managed pens after the DC has been
            ' released, using the coordinates from the call with the last argument False.
            For n = 0 To m_RegionCount - 1
                If m_arRegion(n).Page <> Me.CurrentPage Then Continue For
                ' GDV 233
                If m_arRegion(n).BorderWidth <> 0 Then
                    RegionCoordsToViewerCoords(m_arRegion(n), RLeft, RTop, RWidth, RHeight, False)
                    Using BorderPen As New Pen(m_arRegion(n).BorderColor, m_arRegion(n).BorderWidth)
                        e.Graphics.DrawRectangle(BorderPen, RLeft, RTop, RWidth, RHeight)
                    End Using
                End If
                ' A selected region also gets a 1 px red outline over any border it has.
                If m_arRegion(n).Selected = True Then
                    RegionCoordsToViewerCoords(m_arRegion(n), RLeft, RTop, RWidth, RHeight, False)
                    Using Mypen As New Pen(Brushes.Red, 1)
                        e.Graphics.DrawRectangle(Mypen, RLeft, RTop, RWidth, RHeight)
                    End Using
                End If
            Next
        End If
        MyBase.OnPaint(e)
    End Sub

#End Region

    ''' <summary>
    ''' Printer page events are re-raised as the viewer's own events with the same ByRef arguments.
    ''' </summary>
    Private Sub Printer_BeforePrintPage(ByRef Page As Integer, ByRef PageLeft As Integer) Handles m_Printer.BeforePrintPage
        RaiseEvent BeforePrintPage(Page, PageLeft)
    End Sub

    Private Sub Printer_AfterPrintPage(ByRef Page As Integer, ByRef PageLeft As Integer) Handles m_Printer.AfterPrintPage
        RaiseEvent AfterPrintPage(Page, PageLeft)
    End Sub

    ''' <summary>
    ''' The Graphics is disposed before the bitmap it draws on. When called from a resize,
    ''' BackgroundImage is cleared first so the control never keeps a disposed bitmap.
    ''' </summary>
    Private Sub DisposeBackgroundObjects(ByVal disposing As Boolean)
        If Not m_bgGraphics Is Nothing Then
            m_bgGraphics.Dispose()
            m_bgGraphics = Nothing
        End If
        If Not m_bgBitmap Is Nothing Then
            If disposing = False Then MyBase.BackgroundImage = Nothing
            m_bgBitmap.Dispose()
            m_bgBitmap = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The background is a premultiplied ARGB bitmap the size of the client area. It is exposed as
    ''' BackgroundImage and drawn into through m_bgGraphics.
    ''' </summary>
    Private Sub CreateBackgroundObjects()
        'never recreate a 0 size image because this raise an exception
        'expcially when gdviewer resize to minimal height/width
        If Me.ClientRectangle.Height > 0 AndAlso Me.ClientRectangle.Width > 0 Then
            ' GDV 313
            m_bgBitmap = New Bitmap(Me.ClientRectangle.Width, Me.ClientRectangle.Height, Imaging.PixelFormat.Format32bppPArgb)
            m_bgGraphics = Graphics.FromImage(m_bgBitmap)
            MyBase.BackgroundImage = m_bgBitmap
        End If
    End Sub

    ''' <summary>
    ''' A zero-size client area is ignored completely, so the old background and layout stay until
    ''' the control has a real size again.
    ''' </summary>
    Private Sub GdViewer_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Resize
        If Me.ClientRectangle.Height > 0 AndAlso Me.ClientRectangle.Width > 0 Then
            Me.SuspendLayout()
            ' The progress bar is centred across half the width. For a 400 px client, it sits from
            ' x = 100 with width 200, halfway down vertically.
            m_ProgressBar.SetBounds(Me.ClientRectangle.Width / 4, (Me.ClientRectangle.Height - m_ProgressBar.Height) / 2, Me.ClientRectangle.Width / 2, m_ProgressBar.Height)

            ' A PDF document drops out of any fit mode into custom zoom on resize, so the current
            ' zoom value is kept.
            If m_DocumentType = DocumentType.DocumentTypePDF Then
                m_ZoomMode = ViewerZoomMode.ZoomModeCustom
            End If

            ' The background must be rebuilt before the scroll bars are placed and the control is
            ' refreshed, because the refresh draws into the new bitmap.
            DisposeBackgroundObjects(False)
            CreateBackgroundObjects()

            Me.SetupScrollPos()
            Me.RefreshControl(0)
            Me.CalcZoomRanges()
            Me.ResumeLayout(False)
        End If
    End Sub

    ''' <summary>
    ''' The vertical bar is docked on the right above the horizontal bar, and the horizontal bar
    ''' along the bottom. Each is only resized when the remaining length is positive.
    ''' </summary>
    Private Sub SetupScrollPos()
        'GDV332
        If Me.ClientRectangle.Height - m_HScroll.Height > 0 Then
            m_VScroll.Left = Me.ClientRectangle.Width - m_VScroll.Width
            m_VScroll.Height = Me.ClientRectangle.Height - m_HScroll.Height
            m_HScroll.SetBounds(0, Me.ClientRectangle.Height - m_HScroll.Height, 0, 0, BoundsSpecified.Location)
        End If

        If Me.ClientRectangle.Width - m_VScroll.Width > 0 Then
            m_HScroll.Width = Me.ClientRectangle.Width - m_VScroll.Width
        End If
        ' The corner square fills the gap where the two scroll bars meet.
        shCorner.SetBounds(m_VScroll.Left, m_HScroll.Top, 0, 0, BoundsSpecified.Location)
    End Sub

    Private Sub oHScroll_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles m_HScroll.LostFocus
        ' During a zoom change, focus that leaves a scroll bar is taken back by the viewer.
        If m_OnZoomChange Then
            Me.Focus()
        End If
    End Sub

    Private Sub oHScroll_ScrollEx(ByVal newValue As Integer) Handles m_HScroll.ScrollEx
        oHScroll_Change()
    End Sub

    Private Sub oHScroll_Scroll(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.ScrollEventArgs) Handles m_HScroll.Scroll
        oHScroll_Change()
    End Sub

    Private Sub oVScroll_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles m_VScroll.LostFocus
        If m_OnZoomChange Then
            Me.Focus()
        End If
    End Sub

    Private Sub oVScroll_ScrollEx(ByVal newValue As Integer) Handles m_VScroll.ScrollEx
        oVScroll_Change()
    End Sub

    Private Sub oVScroll_Scroll(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.ScrollEventArgs) Handles m_VScroll.Scroll
        oVScroll_Change()
    End Sub

    ''' <summary>
    ''' Scroll changes are ignored while m_LockScrollEvents is set or the bar is hidden.
    ''' </summary>
    Private Sub oVScroll_Change()
        If Not m_LockScrollEvents Then
            If m_VScroll.Visible = True Then
                m_NeverScrollV = False
                ' The display offset is the negated scroll value. Scrolling to 120 sets
                ' m_DisplayTop to -120, moving the page up.
                m_DisplayTop = -m_VScroll.ValueEx
                DisplayImage(0, False)
                RaiseEvent ScrollViewer()
            End If
        End If
    End Sub

    Private Sub oHScroll_Change()
        If Not m_LockScrollEvents Then
            If m_HScroll.Visible = True Then
                m_NeverScrollH = False
                m_DisplayLeft = -m_HScroll.ValueEx
                DisplayImage(0, False)
                RaiseEvent ScrollViewer()
            End If
        End If
    End Sub

    'used to set the HQ quality display when display quality auto
    Private Sub TmQual_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles TmQual.Tick
        ' The flag is set before redrawing in high quality, so later ticks do nothing until
        ' m_AskQualityHQ is cleared elsewhere.
        If m_DisplayQualityAuto AndAlso Not m_AskQualityHQ Then
            m_AskQualityHQ = True
            DisplayImage(0, True)
        End If
    End Sub

    'used to play animated gif
    Private Sub TmGifFire_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TmGifFire.Tick
        If m_GifIsPlaying Then

            ' A cloned image is closed and the original's properties reloaded before the next
            ' frame is shown.
            If m_ClonedNativeImage <> 0 Then
                CloseClonedNativeImage()
                LoadImageProperties(0, False)
                Me.RefreshControl(m_NativeImage)
            End If

            ' Scroll state and the keep-position setting are saved and forced around DisplayPage,
            ' so changing frames does not move or reset the view.
            Dim KeepImageDocPos As Boolean = m_KeepDocumentPosition
            Dim Tv1 = m_NeverScrollH
            Dim Tv2 = m_NeverScrollV

            m_KeepDocumentPosition = True
            DisplayPage(m_GifNextFrame)
            m_KeepDocumentPosition = KeepImageDocPos

            m_NeverScrollH = Tv1
            m_NeverScrollV = Tv2

            ' The timer delay comes from the frame now on screen; the delay array is zero-based
            ' while pages start at 1.
            SetGifTimerInterval(m_arFramesDelay(CurrentPage - 1))
            m_GifNextFrame += 1
            ' Frames loop back to 1 after the last one. With 3 pages, playback runs 1, 2, 3, 1 and
            ' so on.
            If m_GifNextFrame > Me.PageCount Then m_GifNextFrame = 1
        End If
    End Sub

#Region "GdViewer - Progressbar"

    ''' <summary>
    ''' The progress bar calls do nothing unless it is enabled. In lock mode, the whole control is
    ''' disabled until HideProgressBar re-enables it.
    ''' </summary>
    Friend Sub ActivateProgressBar(ByVal maxVal As Integer, ByVal LockControlMode As Boolean)
        If m_EnabledProgressBar Then
            If LockControlMode Then
                Me.Enabled = False
            End If

            ' Value is reset before Maximum changes, so it is not out of range for the new
            ' maximum.
            m_ProgressBar.Value = 0
            m_ProgressBar.Maximum = maxVal
            m_ProgressBar.Visible = True
        End If
    End Sub

    Friend Sub SetProgressBarValue(ByVal value As Integer, ByVal LockControlMode As Boolean)
        If m_EnabledProgressBar Then
            ' Unchanged values are skipped. In lock mode, DoEvents lets the bar repaint while the
            ' caller keeps the UI thread busy.
            If m_ProgressBar.Value <> value Then
                m_ProgressBar.Value = value
                If LockControlMode Then
                    System.Windows.Forms.Application.DoEvents()
                End If
            End If
        End If
    End Sub

    Friend Sub HideProgressBar(ByVal LockControlMode As Boolean)
        If m_EnabledProgressBar Then
            If LockControlMode Then
                Me.Enabled = True
            End If

            m_ProgressBar.Visible = False
        End If
    End Sub

#End Region

#Region "GdViewer - Windows form designer generated code "

    Public Sub New()
        MyBase.New()
        System.Windows.Forms.Application.EnableVisualStyles()

        Me.TabStop = True
        Me.TabIndex = 0 ' This information is really important to prevent Mouse events within a userControl loaded as active-X from a webBrowser component !!! 
        InitializeComponent()

        ' User painting, optimized double buffering and painting only in WM_PAINT together let
        ' OnPaint draw over the background without flicker.
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(System.Windows.Forms.ControlStyles.ContainerControl, True)
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        Me.SetStyle(System.Windows.Forms.ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.Selectable, True)

        Me.UpdateStyles()

        ' The progress bar starts hidden with a fixed 10 px height; Resize later positions it.
        m_ProgressBar.Visible = False
        m_ProgressBar.Height = 10
        Me.Controls.Add(m_ProgressBar)

        m_VScroll.TabStop = False
        m_VScroll.Cursor = System.Windows.Forms.Cursors.Arrow
        m_VScroll.LargeChangeEx = m_ScrollLargeChange
        m_VScroll.SmallChangeEx = m_ScrollSmallChange
        m_VScroll.Location = New System.Drawing.Point(0, 0)
        ' Both scroll bars start at size zero with a zero maximum; SetupScrollPos and later
        ' document loads size them.
        m_VScroll.MaximumEx = 0
        m_VScroll.Name = "oVScroll"
        m_VScroll.Size = New System.Drawing.Size(0, 0)
        m_VScroll.TabIndex = 9999

        m_HScroll.Cursor = System.Windows.Forms.Cursors.Arrow
        m_HScroll.LargeChangeEx = m_ScrollLargeChange
        m_HScroll.SmallChangeEx = m_ScrollSmallChange
        m_HScroll.Location = New System.Drawing.Point(0, 0)
        m_HScroll.MaximumEx = 0
        m_HScroll.Name = "oHScroll"
        m_HScroll.RightToLeft = System.Windows.Forms.RightToLeft.No
        m_HScroll.Size = New System.Drawing.Size(0, 0)

        m_VScroll.TabStop = False
        m_HScroll.TabIndex = 9998

        Me.Controls.Add(m_HScroll)
        Me.Controls.Add(m_VScroll)

        Me.ReinitViewer(False, False, False, False, False, False, False)

        ' Temporary file paths are made unique per control from the absolute window-handle value;
        ' reading Handle also creates the window.
        m_TmpImageFilePath = GetTmpPath() & Trim(Str(Math.Abs(Me.Handle.ToInt32)))
        m_TmpPDfFilePath = GetTmpPath() & Trim(Str(Math.Abs(Me.Handle.ToInt32))) & ".pdf"

        m_RectangleLink.BorderWidth = 1
        m_RectangleLink.BorderColor = System.Drawing.Color.Red

        m_Magnifier.BorderWidth = 2
        m_Magnifier.BorderColor = System.Drawing.Color.Black
        m_MouseOverPdfLinkIdx = -1

        m_HQAnnotationRendering = True
        m_AnnotationEditorMode = True
        Dim Img = New Bitmap(1, 1)
        Try
        Finally
            If Not Img Is Nothing Then
                Img.Dispose()
            End If
        End Try

        Try
            ' Scroll-bar thicknesses come from the system metrics, falling back to 16 px if
            ' reading them fails.
            m_HScroll.Height = System.Windows.Forms.SystemInformation.HorizontalScrollBarHeight
            m_VScroll.Width = System.Windows.Forms.SystemInformation.VerticalScrollBarWidth
        Catch ex As Exception
            '2015 GDV 347 - workaround to null width ScrollBar
            m_HScroll.Height = 16
            m_VScroll.Width = 16
        End Try

        ' The corner square matches the scroll-bar thickness so it exactly fills the gap between
        ' them.
        shCorner.Width = m_VScroll.Width
        shCorner.Height = m_HScroll.Height

        m_AnnotationManager = New AnnotationManager

    End Sub

    Public Overloads Sub Dispose()
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' m_disposed makes repeated Dispose calls do nothing after the first one.
        If m_disposed = False Then
            Try
                If disposing AndAlso components IsNot Nothing Then
                    ' Native PDF and image handles are closed only on an explicit dispose that has
                    ' a components container.
                    PdfCloseNativePdf()
                    CloseNativeImage()
                    components.Dispose()
                End If

                ' GDV 313
                ' Not perfect because sometimes NativeImage still remain but it reduce memory leak
                DisposeBackgroundObjects(True)
                ' ImageForPaint is another pointer to bgBitmap or pdfBitmap
                m_ImageForPaintBITMAP = Nothing
                m_Rectangle = Nothing
                m_RectangleLink = Nothing
                m_WebTransfer = Nothing

                If Not m_AnnotationManager Is Nothing Then
                    m_AnnotationManager.Dispose()
                    m_AnnotationManager = Nothing
                End If

                If Not m_VScroll Is Nothing Then
                    m_VScroll.Dispose()
                    m_VScroll = Nothing
                End If
                If Not m_HScroll Is Nothing Then
                    m_HScroll.Dispose()
                    m_HScroll = Nothing
                End If
                If Not m_Printer Is Nothing Then
                    m_Printer.Dispose()
                    m_Printer = Nothing
                End If
            Catch
            Finally
                ' The base Dispose and the disposed flag always run, even when cleanup above
                ' throws, since exceptions are swallowed.
                MyBase.Dispose(disposing)
                m_disposed = True
            End Try
        End If
    End Sub

#End Region

#Region "GdViewer - Upload events"

    ''' <summary>
    ''' Saving progress reported by the saving code is re-raised as the viewer's SavingProgress
    ''' event.
    ''' </summary>
    Friend Sub onSavingProgress(ByVal PageNo As Integer, ByVal PageCount As Integer)

        RaiseEvent SavingProgress(PageNo, PageCount)

    End Sub

#End Region

#Region "GdViewer - Annotation Events"

#End Region

End Class
