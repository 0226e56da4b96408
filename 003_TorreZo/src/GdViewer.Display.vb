Imports System.IO

''' <summary>
''' The viewer's construction, the background buffer and painting, resizing, scroll bars, timers,
''' mouse handling, the zoom, mouse-mode and quality settings, coordinate conversion and the
''' remaining display calls.
''' </summary>
Partial Public Class GdViewer

    ''' <summary>
    ''' Sets every display default; CreateBackgroundObjects and ReinitViewer run last, once the
    ''' scroll bars and fields above are set.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ' The control paints everything itself during WM_PAINT with double buffering, which keeps
        ' repaints from flickering; Selectable lets it take the focus.
        Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.Selectable, True)
        Me.UpdateStyles()

        ' Selection rectangle drawn and edited with the mouse; m_RectangleLink is a second
        ' rectangle with the same one-pixel border.
        m_Rectangle = New Rectangle
        m_Rectangle.BorderWidth = 1
        m_RectangleLink = New Rectangle
        m_RectangleLink.BorderWidth = 1
        m_Printer = New cPrinter

        m_Zoom = 1
        m_ZoomMode = ViewerZoomMode.ZoomMode100
        m_ZoomMax = DEFAULT_ZOOM_MAX
        ' ZoomIN and ZoomOUT change the zoom by this percentage of its current value.
        m_ZoomStep = 25
        m_ScrollBars = True
        m_EnableMenu = True
        m_ScrollSmallChange = 1
        ' SmallChange 1 and LargeChange 50 pixels, copied to both scroll bars below.
        m_ScrollLargeChange = 50
        m_MouseMode = ViewerMouseMode.MouseModeDefault
        m_MouseButtonForMouseMode = MouseButton.MouseButtonLeft
        m_DisplayQuality = DisplayQuality.DisplayQualityBilinear
        m_DisplayQualityAuto = True
        m_EnableMouseWheel = True
        m_Gamma = 1
        m_ResRatio = 1
        m_RectIsEditable = True
        m_PdfDisplayFormField = True
        m_PdfEnableLinks = True
        m_PDFShowDialogForPassword = True
        m_HttpBufferSize = 4096
        m_FtpPassiveMode = True
        m_DocumentNeverLoaded = True
        m_EditingRegion = -1
        m_MouseOverPdfLinkIdx = -1
        ' Temporary file name made from the process id and this control's hash code, so viewers in
        ' separate processes do not share it; the PDF path adds .pdf to it.
        m_TmpImageFilePath = Path.Combine(Path.GetTempPath(), "torrezo_" & Process.GetCurrentProcess.Id & "_" & Me.GetHashCode)
        m_TmpPDfFilePath = m_TmpImageFilePath & ".pdf"

        ' Both bars take the system's standard thickness, and the corner square fills the gap
        ' where they meet.
        oHScroll.Height = SystemInformation.HorizontalScrollBarHeight
        oVScroll.Width = SystemInformation.VerticalScrollBarWidth
        oVScroll.SmallChange = m_ScrollSmallChange
        oVScroll.LargeChange = m_ScrollLargeChange
        oHScroll.SmallChange = m_ScrollSmallChange
        oHScroll.LargeChange = m_ScrollLargeChange
        shCorner.Size = New System.Drawing.Size(oVScroll.Width, oHScroll.Height)

        AddHandler Me.Click, AddressOf GdViewer_Click
        AddHandler Me.DoubleClick, AddressOf GdViewer_DoubleClick
        AddHandler Me.MouseUp, AddressOf GdViewer_MouseUp
        AddHandler Me.MouseDown, AddressOf GdViewer_MouseDown

        ' If the control has no client area yet, no buffer is made here; OnResize creates it once
        ' the size is known.
        CreateBackgroundObjects()
        ReinitViewer(False, False, False, False, False, False, False, False)
    End Sub

    ''' <summary>
    ''' The timers stop before the document closes, since their ticks redraw the page; the buffer is
    ''' released after the document.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            TmQual.Enabled = False
            TmGifFire.Enabled = False
            CloseDocument(True)
            DisposeBackgroundObjects()
            If components IsNot Nothing Then components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

#Region "Background buffer, painting and layout"

    ''' <summary>
    ''' Allocated only for a non-empty client area, since a Bitmap cannot have a zero width or
    ''' height; OnPaint copies this buffer to the screen in one call.
    ''' </summary>
    Private Sub CreateBackgroundObjects()
        If Me.ClientRectangle.Width > 0 AndAlso Me.ClientRectangle.Height > 0 Then
            ' Same size as the client area, in premultiplied 32-bit ARGB, and cleared to BackColor
            ' so space outside the document shows the control's colour.
            m_bgBitmap = New Bitmap(Me.ClientRectangle.Width, Me.ClientRectangle.Height, Imaging.PixelFormat.Format32bppPArgb)
            m_bgGraphics = Graphics.FromImage(m_bgBitmap)
            m_bgGraphics.Clear(BackColor)
        End If
    End Sub

    ''' <summary>
    ''' Both fields are set to Nothing after disposal, so a second call and the Nothing checks
    ''' elsewhere see no buffer.
    ''' </summary>
    Private Sub DisposeBackgroundObjects()
        If m_bgGraphics IsNot Nothing Then m_bgGraphics.Dispose()
        If m_bgBitmap IsNot Nothing Then m_bgBitmap.Dispose()
        m_bgGraphics = Nothing
        m_bgBitmap = Nothing
    End Sub

    ''' <summary>
    ''' With a buffer the base background painting is skipped, because OnPaint covers the whole
    ''' client area with the buffer; erasing first would only add flicker.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        If m_bgBitmap Is Nothing Then MyBase.OnPaintBackground(e)
    End Sub

    ''' <summary>
    ''' Shows the background buffer that PaintImage draws, then the selection rectangle and the
    ''' regions of the current page on top of it.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        ' While locked, neither the buffer nor the overlays are drawn.
        If m_LockViewer Then Return
        If m_bgBitmap IsNot Nothing Then e.Graphics.DrawImageUnscaled(m_bgBitmap, 0, 0)
        ' The selection rectangle and the regions go on the screen graphics, not into the buffer,
        ' so moving them needs only the covered area repainted.
        If IsRect() AndAlso Not m_LockRect Then
            Using oPen As New Pen(Color.Red, Math.Max(1, m_Rectangle.BorderWidth))
                e.Graphics.DrawRectangle(oPen, CSng(m_Rectangle.Left), CSng(m_Rectangle.Top), CSng(m_Rectangle.Width), CSng(m_Rectangle.Height))
            End Using
        End If
        For n As Integer = 0 To m_RegionCount - 1
            ' Regions belong to one page; only those of the current page are drawn.
            If m_arRegion(n).Page = m_CurrentPage Then
                Dim nLeft, nTop, nWidth, nHeight As Integer
                ' Converts the region's stored coordinates into viewer pixels for this paint.
                RegionCoordsToViewerCoords(m_arRegion(n), nLeft, nTop, nWidth, nHeight, False)
                ' Alpha 96 of 255 lets the page show through the fill; a selected region uses its
                ' selected colour.
                Using oBrush As New SolidBrush(Color.FromArgb(96, If(m_arRegion(n).Selected, m_arRegion(n).BgColorSelected, m_arRegion(n).BgColor)))
                    e.Graphics.FillRectangle(oBrush, nLeft, nTop, nWidth, nHeight)
                End Using
                ' A zero border width draws no border at all.
                If m_arRegion(n).BorderWidth > 0 Then
                    Using oPen As New Pen(m_arRegion(n).BorderColor, m_arRegion(n).BorderWidth)
                        e.Graphics.DrawRectangle(oPen, nLeft, nTop, nWidth, nHeight)
                    End Using
                End If
            End If
        Next
        ' Base OnPaint runs last, so handlers of the Paint event draw on top of everything.
        MyBase.OnPaint(e)
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        ' A minimised window has a zero-sized client area; the old buffer and layout are then kept
        ' as they are.
        If Me.ClientRectangle.Width > 0 AndAlso Me.ClientRectangle.Height > 0 Then
            DisposeBackgroundObjects()
            CreateBackgroundObjects()
            ' Example for an 800 by 600 client and 17-pixel bars: the vertical bar sits at x 783
            ' with height 583, the horizontal bar at y 583 with width 783, and the corner square
            ' at (783, 583).
            oVScroll.SetBounds(Me.ClientRectangle.Width - oVScroll.Width, 0, oVScroll.Width, Me.ClientRectangle.Height - oHScroll.Height)
            oHScroll.SetBounds(0, Me.ClientRectangle.Height - oHScroll.Height, Me.ClientRectangle.Width - oVScroll.Width, oHScroll.Height)
            shCorner.Location = New Point(oVScroll.Left, oHScroll.Top)
            ' The zoom limit and the layout depend on the new size; they are recomputed only while
            ' an image is loaded.
            If m_NativeImage <> 0 Then
                CalcZoomMax()
                RefreshControl(0)
            End If
        End If
    End Sub

#End Region

#Region "Scroll bars, timers and printer events"

    ''' <summary>
    ''' Acts only when m_ManualScroll is set and this bar is visible.
    ''' </summary>
    Private Sub oHScroll_Scroll(ByVal sender As Object, ByVal e As ScrollEventArgs) Handles oHScroll.Scroll
        If m_ManualScroll AndAlso oHScroll.Visible Then
            m_NeverScrollH = False
            ' The display origin is the negated scroll position: scrolling right to 30 puts the
            ' page's left edge at -30.
            m_DisplayLeft = -e.NewValue
            DisplayImage(0, False)
            RaiseEvent ScrollViewer()
        End If
    End Sub

    ''' <summary>
    ''' Same as the horizontal handler, for the top edge.
    ''' </summary>
    Private Sub oVScroll_Scroll(ByVal sender As Object, ByVal e As ScrollEventArgs) Handles oVScroll.Scroll
        If m_ManualScroll AndAlso oVScroll.Visible Then
            m_NeverScrollV = False
            m_DisplayTop = -e.NewValue
            DisplayImage(0, False)
            RaiseEvent ScrollViewer()
        End If
    End Sub

    ''' <summary>
    ''' With automatic quality, redraws once in high quality after a pause in the changes.
    ''' </summary>
    Private Sub TmQual_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TmQual.Tick
        ' Disabled first so the timer fires once per pause; a later change must enable it again.
        TmQual.Enabled = False
        ' m_AskQualityHQ stays set after this pass, so a further tick runs no second high-quality
        ' redraw until it is cleared.
        If m_DisplayQualityAuto AndAlso Not m_AskQualityHQ Then
            m_AskQualityHQ = True
            DisplayImage(0, True)
        End If
    End Sub

    ''' <summary>
    ''' Plays an animated GIF: shows the next frame and waits that frame's delay, looping after
    ''' the last frame.
    ''' </summary>
    Private Sub TmGifFire_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TmGifFire.Tick
        If m_GifIsPlaying Then
            Dim bKeepPosition As Boolean = m_KeepDocumentPosition
            ' Forcing m_KeepDocumentPosition keeps the scroll position from one frame to the next;
            ' the caller's setting is restored afterwards.
            m_KeepDocumentPosition = True
            DisplayPage(m_GifNextFrame)
            m_KeepDocumentPosition = bKeepPosition
            ' Frame delays are stored from index 0 while pages count from 1; a frame without a
            ' delay entry keeps the previous interval.
            If m_arFramesDelay IsNot Nothing AndAlso m_CurrentPage >= 1 AndAlso m_CurrentPage <= m_arFramesDelay.Length Then
                ' At least 1 millisecond, since a zero delay is no usable timer interval.
                SetGifTimerInterval(Math.Max(1, m_arFramesDelay(m_CurrentPage - 1)))
            End If
            m_GifNextFrame += 1
            ' Wraps to the first frame: with 3 frames the order is 1, 2, 3, 1 and so on.
            If m_GifNextFrame > m_PageCount Then m_GifNextFrame = 1
        End If
    End Sub

    ''' <summary>
    ''' Prints every page of the shown document (a PDF through its plug-in handle) on the printer
    ''' at its own size; each page raises BeforePrintPage and AfterPrintPage.
    ''' </summary>
    Public Sub Print()
        ' PDF mode tells the printer that GetNativePdfOrImage hands it the plug-in handle.
        m_Printer.PDFMode = (m_DocumentType = DocumentType.DocumentTypePDF)
        ' Always the whole document, pages 1 to PageCount.
        m_Printer.SetFromToPage(1, m_PageCount)
        m_Printer.PrintImage(GetNativePdfOrImage(), False)
    End Sub

    ''' <summary>
    ''' Forwarded with ByRef arguments, so a handler that changes PageNo or PageLeft changes the
    ''' values that m_Printer passed in.
    ''' </summary>
    Private Sub m_Printer_BeforePrintPage(ByRef PageNo As Integer, ByRef PageLeft As Integer) Handles m_Printer.BeforePrintPage
        RaiseEvent BeforePrintPage(PageNo, PageLeft)
    End Sub

    Private Sub m_Printer_AfterPrintPage(ByRef PageNo As Integer, ByRef PageLeft As Integer) Handles m_Printer.AfterPrintPage
        RaiseEvent AfterPrintPage(PageNo, PageLeft)
    End Sub

#End Region

#Region "Mouse"

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' Nothing to track while no image is loaded.
        If m_NativeImage = 0 Then Return
        CalcMousePos(e.X, e.Y)
        ' The rectangle drawn or edited follows the pointer kept within the shown image.
        Dim dRight As Double = m_DisplayLeft + m_DisplayWidth, dBottom As Double = m_DisplayTop + m_DisplayHeight
        ' Example: shown image from x 10 to 210; a pointer at 250 counts as 210 and one at -5 as
        ' 10.
        Dim dX As Double = Math.Min(Math.Max(e.X, m_DisplayLeft), dRight), dY As Double = Math.Min(Math.Max(e.Y, m_DisplayTop), dBottom)
        Dim dLeft As Double = m_Rectangle.Left, dTop As Double = m_Rectangle.Top, dWidth As Double = m_Rectangle.Width, dHeight As Double = m_Rectangle.Height
        ' One branch runs per move: drawing, moving, resizing, panning or hovering; only the first
        ' three reach the rectangle update at the end.
        If m_DrawingRect Then
            ' A press outside the shown image leaves the rectangle as it was.
            If m_OutsideRectX OrElse m_OutsideRectY Then Return
            ' The press point is one corner and the pointer the other, in either direction: press
            ' at 50 and pointer at 20 give left 20 and width 30.
            dLeft = Math.Min(m_PtXClick, dX) : dWidth = Math.Abs(dX - m_PtXClick)
            dTop = Math.Min(m_PtYClick, dY) : dHeight = Math.Abs(dY - m_PtYClick)
        ElseIf m_EditingRect AndAlso m_RectEditMode = 0 Then
            ' Moved within the image; the press point moves with it, so the pointer keeps its hold.
            dLeft = Math.Min(Math.Max(dLeft + e.X - m_PtXClick, m_DisplayLeft), dRight - dWidth)
            dTop = Math.Min(Math.Max(dTop + e.Y - m_PtYClick, m_DisplayTop), dBottom - dHeight)
            ' The press point advances by the distance the rectangle really moved: left 100, width
            ' 50, image from 10 to 210, pointer 80 to the right stops the left at 160 and moves
            ' the press point 60, so the overshoot of 20 is not carried into the next move.
            m_PtXClick += CInt(dLeft - m_Rectangle.Left)
            m_PtYClick += CInt(dTop - m_Rectangle.Top)
        ElseIf m_EditingRect Then
            ' m_RectEditMode bits are 1 left edge, 2 right, 4 top, 8 bottom; dragging the left
            ' edge keeps the right one fixed: right 150 and pointer at 120 give left 120 and width
            ' 30.
            If (m_RectEditMode And 1) <> 0 Then dLeft = dX : dWidth = m_Rectangle.Left + m_Rectangle.Width - dX
            If (m_RectEditMode And 2) <> 0 Then dWidth = dX - dLeft
            If (m_RectEditMode And 4) <> 0 Then dTop = dY : dHeight = m_Rectangle.Top + m_Rectangle.Height - dY
            If (m_RectEditMode And 8) <> 0 Then dHeight = dY - dTop
            ' A side dragged past the opposite one is refused.
            If dWidth <= 1 OrElse dHeight <= 1 Then Return
        ElseIf m_PaningImage Then
            ' Scrolls by the distance since the last event, then takes the pointer as the new
            ' reference; dragging 10 pixels right scrolls 10 left, so the page follows the hand.
            ScrollBy(m_PtXClick - e.X, m_PtYClick - e.Y)
            m_PtXClick = e.X
            m_PtYClick = e.Y
            Return
        Else
            ' Hovering the editable rectangle in area selection picks what a press on it drags.
            If m_RectIsEditable AndAlso m_MouseMode = ViewerMouseMode.MouseModeAreaSelection Then
                If Not IsOnRect(e.X, e.Y) Then
                    SetMousePointerNoAction()
                Else
                    ' A pointer within 4 pixels of an edge picks that edge, near two edges a
                    ' corner, elsewhere 0 moves the whole rectangle. Example: left 100, width 50,
                    ' pointer at x 148 on the top edge gives 2 Or 4 = 6, the top-right corner.
                    m_RectEditMode = If(Math.Abs(e.X - dLeft) <= 4, 1, If(Math.Abs(e.X - dLeft - dWidth) <= 4, 2, 0)) Or If(Math.Abs(e.Y - dTop) <= 4, 4, If(Math.Abs(e.Y - dTop - dHeight) <= 4, 8, 0))
                    If Not m_HasCustomCursor Then
                        ' Case Else takes 6 and 9, the top-right and bottom-left corners.
                        Select Case m_RectEditMode
                            Case 0 : Me.Cursor = Cursors.SizeAll
                            Case 1, 2 : Me.Cursor = Cursors.SizeWE
                            Case 4, 8 : Me.Cursor = Cursors.SizeNS
                            Case 5, 10 : Me.Cursor = Cursors.SizeNWSE
                            Case Else : Me.Cursor = Cursors.SizeNESW
                        End Select
                    End If
                End If
            End If
            Return
        End If
        ' The area to repaint is derived before SetBounds replaces the old bounds, which the
        ' derivation also needs.
        m_RegRectUpdate = CalcInvalidateRect(m_Rectangle.Left, m_Rectangle.Top, m_Rectangle.Width, m_Rectangle.Height, dLeft, dTop, dWidth, dHeight, m_Rectangle.BorderWidth)
        m_Rectangle.SetBounds(dLeft, dTop, dWidth, dHeight)
        SaveRectState(False, True)
        Invalidate(m_RegRectUpdate)
        ' Raised on every pointer move that reaches this point.
        RaiseEvent RectEditedByUser()
    End Sub

    Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        ' Ignored when the wheel is switched off or nothing is loaded.
        If Not m_EnableMouseWheel OrElse m_NativeImage = 0 Then Return
        Select Case m_MouseWheelMode
            Case ViewerMouseWheelMode.MouseWheelModeZoom
                ' A positive delta, the wheel turned away from the user, zooms in or goes back one
                ' page.
                If e.Delta > 0 Then ZoomIN() Else ZoomOUT()
            Case ViewerMouseWheelMode.MouseWheelModeVerticalScroll
                ' Scrolls by the wheel's own delta: one notch of 120 moves the page 120 pixels.
                ScrollBy(0, -e.Delta)
            Case ViewerMouseWheelMode.MouseWheelModePageChange
                If e.Delta > 0 Then DisplayPreviousPage() Else DisplayNextPage()
        End Select
    End Sub

    ''' <summary>
    ''' Moves the visible part of the document by dX, dY pixels within the scroll ranges.
    ''' </summary>
    Private Sub ScrollBy(ByVal dX As Integer, ByVal dY As Integer)
        Dim bMoved As Boolean = False
        ' Each axis moves only if it has a scroll range; the new position is clamped to 0 through
        ' max: value 90, max 100 and dX 30 give 100.
        If dX <> 0 AndAlso m_HscrollMax > 0 Then
            oHScroll.Value = Math.Max(0, Math.Min(m_HscrollMax, oHScroll.Value + dX))
            ' Keeps the display origin equal to the negated scroll position, as the scroll
            ' handlers do.
            m_DisplayLeft = -oHScroll.Value
            m_NeverScrollH = False
            bMoved = True
        End If
        If dY <> 0 AndAlso m_VscrollMax > 0 Then
            oVScroll.Value = Math.Max(0, Math.Min(m_VscrollMax, oVScroll.Value + dY))
            m_DisplayTop = -oVScroll.Value
            m_NeverScrollV = False
            bMoved = True
        End If
        ' Redraws and raises ScrollViewer only when at least one axis moved.
        If bMoved Then
            DisplayImage(0, False)
            RaiseEvent ScrollViewer()
        End If
    End Sub

#End Region

#Region "Properties"

    Public Property Zoom() As Double
        Get
            Return m_Zoom
        End Get
        Set(ByVal value As Double)
            ' Setting a number leaves the fit modes; the zoom stays fixed until ZoomMode is set
            ' again.
            m_ZoomMode = ViewerZoomMode.ZoomModeCustom
            UpdateZoom(value)
            RefreshControl(0)
        End Set
    End Property

    Public Property ZoomMode() As ViewerZoomMode
        Get
            Return m_ZoomMode
        End Get
        Set(ByVal value As ViewerZoomMode)
            m_ZoomMode = value
            RefreshControl(0)
        End Set
    End Property

    Public Property MouseMode() As ViewerMouseMode
        Get
            Return m_MouseMode
        End Get
        Set(ByVal value As ViewerMouseMode)
            ' Changing mode drops the current selection rectangle and restores the default
            ' pointer.
            m_MouseMode = value
            ClearRect()
            SetMousePointerNoAction()
            UpdateMenuOptions()
        End Set
    End Property

    Public Property MouseWheelMode() As ViewerMouseWheelMode
        Get
            Return m_MouseWheelMode
        End Get
        Set(ByVal value As ViewerMouseWheelMode)
            m_MouseWheelMode = value
        End Set
    End Property

    Public Property ScrollBars() As Boolean
        Get
            Return m_ScrollBars
        End Get
        Set(ByVal value As Boolean)
            m_ScrollBars = value
            RefreshControl(0)
        End Set
    End Property

    Public Property DisplayQuality() As DisplayQuality
        Get
            Return m_DisplayQuality
        End Get
        Set(ByVal value As DisplayQuality)
            m_DisplayQuality = value
            DisplayImage(0, False)
        End Set
    End Property

    Public Property DisplayQualityAuto() As Boolean
        Get
            Return m_DisplayQualityAuto
        End Get
        Set(ByVal value As Boolean)
            m_DisplayQualityAuto = value
            DisplayImage(0, False)
        End Set
    End Property

    Public Property EnableMenu() As Boolean
        Get
            Return m_EnableMenu
        End Get
        Set(ByVal value As Boolean)
            m_EnableMenu = value
        End Set
    End Property

    ''' <summary>
    ''' While True the viewer neither draws nor repaints; setting it back to False redraws.
    ''' </summary>
    Public Property LockViewer() As Boolean
        Get
            Return m_LockViewer
        End Get
        Set(ByVal value As Boolean)
            m_LockViewer = value
            ' Nothing is drawn while locked; unlocking refreshes once to show the changes made
            ' meanwhile.
            If Not value Then RefreshControl(0)
        End Set
    End Property

    Public ReadOnly Property PageCount() As Integer
        Get
            Return m_PageCount
        End Get
    End Property

    Public ReadOnly Property CurrentPage() As Integer
        Get
            Return m_CurrentPage
        End Get
    End Property

    Public ReadOnly Property PageWidth() As Integer
        Get
            Return m_PageWidth
        End Get
    End Property

    Public ReadOnly Property PageHeight() As Integer
        Get
            Return m_PageHeight
        End Get
    End Property

    Public ReadOnly Property MouseX() As Integer
        Get
            Return m_MouseX
        End Get
    End Property

    Public ReadOnly Property MouseY() As Integer
        Get
            Return m_MouseY
        End Get
    End Property

#End Region

#Region "Zoom"

    ''' <summary>
    ''' Each of these returns m_Stat as it stands after the ZoomMode setter; the setter itself
    ''' assigns none.
    ''' </summary>
    Public Function SetZoom100() As TorreZoStatus
        ZoomMode = ViewerZoomMode.ZoomMode100
        Return m_Stat
    End Function

    Public Function SetZoomFitViewer() As TorreZoStatus
        ZoomMode = ViewerZoomMode.ZoomModeFitToViewer
        Return m_Stat
    End Function

    Public Function SetZoomViewer() As TorreZoStatus
        ZoomMode = ViewerZoomMode.ZoomModeToViewer
        Return m_Stat
    End Function

    Public Function SetZoomWidthViewer() As TorreZoStatus
        ZoomMode = ViewerZoomMode.ZoomModeWidthViewer
        Return m_Stat
    End Function

    Public Function SetZoomHeightViewer() As TorreZoStatus
        ZoomMode = ViewerZoomMode.ZoomModeHeightViewer
        Return m_Stat
    End Function

    ''' <summary>
    ''' Zooms in by ZoomStep percent of the current zoom.
    ''' </summary>
    Public Function ZoomIN() As TorreZoStatus
        ' From 1 with step 25 this gives 1.25.
        Zoom = m_Zoom + m_Zoom * m_ZoomStep / 100
        Return m_Stat
    End Function

    ''' <summary>
    ''' Zooms out by ZoomStep percent of the current zoom.
    ''' </summary>
    Public Function ZoomOUT() As TorreZoStatus
        ' From 1.25 with step 25 this gives 0.9375, so ZoomOUT does not exactly undo ZoomIN.
        Zoom = m_Zoom - m_Zoom * m_ZoomStep / 100
        Return m_Stat
    End Function

    ''' <summary>
    ''' Zooms on the area of the selection rectangle.
    ''' </summary>
    Public Function ZoomRect() As TorreZoStatus
        ' Without a selection rectangle nothing changes.
        If IsRect() Then
            Dim nLeft, nTop, nWidth, nHeight As Integer
            ' The area is kept in document pixels for the refresh to zoom on.
            GetRectCoordinatesOnDocument(nLeft, nTop, nWidth, nHeight)
            m_CustomAreaZoomLeft = nLeft
            m_CustomAreaZoomTop = nTop
            m_CustomAreaZoomWidth = nWidth
            m_CustomAreaZoomHeight = nHeight
            m_ZoomOnArea = True
            ' Assigned to the field, not the property, so the refresh below runs once instead of
            ' twice.
            m_ZoomMode = CType(99999, ViewerZoomMode)
            RefreshControl(0)
        End If
        Return m_Stat
    End Function

    Public Sub ClearRect()
        ' Does nothing before the rectangle exists.
        If m_Rectangle Is Nothing Then Return
        m_Rectangle.SetBounds(0, 0, 0, 0)
        SaveRectState(True, False)
        m_PtXClick = 0
        m_PtYClick = 0
        ' Marking the press as outside the image stops OnMouseMove from drawing a rectangle until
        ' these flags are cleared again.
        m_OutsideRectX = True
        m_OutsideRectY = True
        m_KeepRect = False
    End Sub

    ''' <summary>
    ''' Clears the viewer area (the document stays loaded).
    ''' </summary>
    Public Sub Clear()
        ' Only the buffer is blanked; a locked viewer or one without a buffer is left unchanged.
        If Not m_LockViewer AndAlso m_bgGraphics IsNot Nothing Then
            m_bgGraphics.Clear(BackColor)
            ClearRect()
            Invalidate()
        End If
    End Sub

#End Region

#Region "Coordinates"

    Public Sub CoordViewerToDocument(ByVal ViewerLeft As Integer, ByVal ViewerTop As Integer, ByRef ImageLeft As Integer, ByRef ImageTop As Integer)
        Dim dLeft, dTop As Double
        CoordViewerToDocument(CDbl(ViewerLeft), CDbl(ViewerTop), dLeft, dTop)
        ' CInt rounds to the nearest integer, halves to even: 74.5 gives 74.
        ImageLeft = CInt(dLeft)
        ImageTop = CInt(dTop)
    End Sub

    Private Sub CoordViewerToDocument(ByVal ViewerLeft As Double, ByVal ViewerTop As Double, ByRef ImageLeft As Integer, ByRef ImageTop As Integer)
        Dim dLeft, dTop As Double
        CoordViewerToDocument(ViewerLeft, ViewerTop, dLeft, dTop)
        ImageLeft = CInt(dLeft)
        ImageTop = CInt(dTop)
    End Sub

    Private Sub CoordViewerToDocument(ByVal ViewerLeft As Double, ByVal ViewerTop As Double, ByRef ImageLeft As Single, ByRef ImageTop As Single)
        Dim dLeft, dTop As Double
        CoordViewerToDocument(ViewerLeft, ViewerTop, dLeft, dTop)
        ImageLeft = CSng(dLeft)
        ImageTop = CSng(dTop)
    End Sub

    ''' <summary>
    ''' Viewer pixel to document pixel: undoes the display offset, the zoom and the resolution
    ''' ratio. A zero zoom leaves the outputs unchanged.
    ''' </summary>
    Private Sub CoordViewerToDocument(ByVal ViewerLeft As Double, ByVal ViewerTop As Double, ByRef ImageLeft As Double, ByRef ImageTop As Double)
        ' With zero zoom the outputs keep their values; the Integer and Single overloads then
        ' return 0.
        If GetCanvasZoom() <> 0 Then
            ' Example: zoom 2, display left -100 and viewer x 50 give document x 75.
            ImageLeft = (ViewerLeft - m_DisplayLeft) / GetCanvasZoom()
            ' Only the vertical axis is scaled by m_ResRatio: zoom 2, ratio 2, display top 0 and
            ' viewer y 50 give document y 50.
            ImageTop = (ViewerTop - m_DisplayTop) / GetCanvasZoom() * m_ResRatio
        End If
    End Sub

    Public Sub CoordDocumentToViewer(ByVal ImageLeft As Integer, ByVal ImageTop As Integer, ByRef ViewerLeft As Integer, ByRef ViewerTop As Integer)
        Dim dLeft, dTop As Double
        ' IgnoreRotation is True here, so this overload inverts CoordViewerToDocument exactly:
        ' document (75, 50) with the values above maps back to viewer (50, 50).
        CoordDocumentToViewer(CDbl(ImageLeft), CDbl(ImageTop), dLeft, dTop, True)
        ViewerLeft = CInt(dLeft)
        ViewerTop = CInt(dTop)
    End Sub

    ''' <summary>
    ''' Document pixel to viewer pixel; unless IgnoreRotation, the page rotation is applied (the
    ''' rotated page is measured from the matching display edge).
    ''' </summary>
    Private Sub CoordDocumentToViewer(ByVal ImageLeft As Double, ByVal ImageTop As Double, ByRef ViewerLeft As Double, ByRef ViewerTop As Double, ByVal IgnoreRotation As Boolean)
        ' A zero ratio would divide by zero below, so the outputs are left unchanged.
        If m_ResRatio = 0 Then Return
        Dim dTemp As Double
        Dim dOriginLeft As Double = m_DisplayLeft, dOriginTop As Double = m_DisplayTop
        If Not IgnoreRotation Then
            ' For a turned page the axes swap or reverse, and the origin moves to the display's
            ' right or bottom edge matching the turn.
            Select Case m_PageRotation
                Case RotateFlipType.Rotate90FlipNone
                    dTemp = m_ImageSrcWidth - ImageTop
                    ImageTop = ImageLeft
                    ImageLeft = dTemp
                    dOriginLeft = m_DisplayRight
                Case RotateFlipType.Rotate180FlipNone
                    ImageLeft = m_ImageSrcWidth - ImageLeft
                    ImageTop = m_ImageSrcHeight - ImageTop
                    dOriginLeft = m_DisplayRight
                    dOriginTop = m_DisplayBottom
                Case RotateFlipType.Rotate270FlipNone
                    dTemp = m_ImageSrcHeight - ImageLeft
                    ImageLeft = ImageTop
                    ImageTop = dTemp
                    dOriginTop = m_DisplayBottom
            End Select
        End If
        ' Dividing by m_ResRatio undoes the multiplication in CoordViewerToDocument.
        ViewerTop = ImageTop * GetCanvasZoom() / m_ResRatio + dOriginTop
        ViewerLeft = ImageLeft * GetCanvasZoom() + dOriginLeft
    End Sub

#End Region

#Region "Display, rotation, clipboard and regions"

    Public Function DisplayFromFileICM(ByVal FilePath As String) As TorreZoStatus
        Return DisplayFromFile(FilePath, "", True)
    End Function

    Private Sub DisplayFromMetaFile(ByVal FilePath As String)
        ' The metafile is loaded into m_NativeImage and shown as a single page.
        m_Stat = modMain.LoadFromMetaFile(m_NativeImage, FilePath)
        If m_Stat = TorreZoStatus.OK Then
            m_DocumentType = DocumentType.DocumentTypeMetaFile
            LoadImageProperties(0)
            UpdateCurrentPage(1)
            RefreshControl(0)
        End If
    End Sub

    ''' <summary>
    ''' Opens a PDF through the PDF plug-in and shows its first page. A password is asked through
    ''' PdfPasswordRequest when the document needs one and none was given. bSilent keeps the
    ''' error boxes closed (used when the file is only tried as a PDF).
    ''' </summary>
    Private Sub DisplayFromPdfFile(ByVal FilePath As String, ByVal PassWord As String, ByVal bSilent As Boolean)
        ' Each failure below leaves its reason in m_Stat and returns without showing anything.
        If Not CheckLicensePdfViewer() Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return
        End If
        Try
            ' Enabling the plug-in and opening the file share the Try, so an exception from either
            ' becomes PdfRasterizerPluginNotLoaded instead of leaving the viewer.
            modgdpdfplug.EnableGdpdfPlug()
            m_NativePdf = modgdpdfplug.GDPDFPLUGLoadFromFile(FilePath)
        Catch ex As Exception
            m_NativePdf = IntPtr.Zero
            ' bSilent suppresses the message when the file is only being tried as a PDF;
            ' m_SilentMode suppresses it in every case.
            If Not bSilent AndAlso Not m_SilentMode Then MsgBox(ex.Message, MsgBoxStyle.Critical)
            m_Stat = TorreZoStatus.PdfRasterizerPluginNotLoaded
            Return
        End Try
        OpenNativePdf(PassWord, bSilent)
    End Sub

    Private Sub DisplayFromPdfStream(ByVal Stream As IO.Stream, ByVal PassWord As String, ByVal bSilent As Boolean)
        If Not CheckLicensePdfViewer() Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return
        End If
        Try
            modgdpdfplug.EnableGdpdfPlug()
            ' The plug-in reads the managed stream through a COM IStream wrapper.
            Dim oStream As System.Runtime.InteropServices.ComTypes.IStream = New IStreamAdapter(Stream)
            m_NativePdf = modgdpdfplug.GDPDFPLUGLoadFromStream(oStream)
        Catch ex As Exception
            m_NativePdf = IntPtr.Zero
            If Not bSilent AndAlso Not m_SilentMode Then MsgBox(ex.Message, MsgBoxStyle.Critical)
            m_Stat = TorreZoStatus.PdfRasterizerPluginNotLoaded
            Return
        End Try
        OpenNativePdf(PassWord, bSilent)
    End Sub

    Private Sub OpenNativePdf(ByVal PassWord As String, ByVal bSilent As Boolean)
        ' A zero handle means the plug-in could not open the data.
        If m_NativePdf = IntPtr.Zero Then
            m_Stat = TorreZoStatus.PdfRasterizerCanNotOpenFile
            Return
        End If
        If modgdpdfplug.GDPDFPLUG_HasEncryption(m_NativePdf) <> 0 Then
            ' The event's ByRef argument lets a handler supply a password; with the dialog option
            ' off, the empty password is tried as it is.
            If PassWord = "" AndAlso m_PDFShowDialogForPassword Then RaiseEvent PdfPasswordRequest(PassWord)
            ' Success is 1; any other result closes the handle, so no half-opened document stays
            ' behind.
            If modgdpdfplug.GDPDFPLUG_SetPasswordW(m_NativePdf, PassWord) <> 1 Then
                PdfCloseNativePdf()
                m_Stat = TorreZoStatus.PdfBadPassword
                Return
            End If
        End If
        m_PageCount = modgdpdfplug.GDPDFPLUG_PageCount(m_NativePdf)
        ' A document without pages is closed and reported as unreadable.
        If m_PageCount <= 0 Then
            PdfCloseNativePdf()
            m_Stat = TorreZoStatus.PdfRasterizerCanNotOpenFile
            Return
        End If
        m_DocumentType = DocumentType.DocumentTypePDF
        m_Stat = DisplayPage(1, True)
    End Sub

    ''' <summary>
    ''' Rotates or flips the displayed page. A bitmap is turned through a clone, so the loaded
    ''' image keeps its orientation; a PDF page is rendered again with the new rotation.
    ''' </summary>
    Public Function Rotate(ByVal Rotation As RotateFlipType) As TorreZoStatus
        Return Rotate(Rotation, False)
    End Function

    ''' <summary>
    ''' With FromTagRotation (the orientation tag applied while the page is laid out) only the clone
    ''' is turned: the caller goes on with the layout and no Rotation event is raised.
    ''' </summary>
    Private Function Rotate(ByVal Rotation As RotateFlipType, ByVal FromTagRotation As Boolean) As TorreZoStatus
        Select Case m_DocumentType
            Case DocumentType.DocumentTypeBitmap
                ' The clone is made once and turned again on each call, so rotations accumulate:
                ' two 90-degree calls leave it at 180.
                If m_ClonedNativeImage = 0 Then m_Stat = CloneNativeImage() Else m_Stat = TorreZoStatus.OK
                If m_Stat = TorreZoStatus.OK Then m_Stat = modMain.Rotate(m_ClonedNativeImage, Rotation)
                ' During layout the properties and the refresh are left to the caller, and no
                ' Rotation event is raised.
                If FromTagRotation Then Return m_Stat
                If m_Stat = TorreZoStatus.OK Then
                    LoadImageProperties(m_ClonedNativeImage)
                    RefreshControl(0)
                End If
            Case DocumentType.DocumentTypePDF
                ' Rotations add up as quarter turns by list position: 270 plus 180 gives (3 + 2 +
                ' 8) Mod 4 = 1, that is 90; the + 8 keeps the sum non-negative when IndexOf finds
                ' no match and returns -1.
                Dim arTurns() As RotateFlipType = {RotateFlipType.RotateNoneFlipNone, RotateFlipType.Rotate90FlipNone, RotateFlipType.Rotate180FlipNone, RotateFlipType.Rotate270FlipNone}
                m_PageRotation = arTurns((Array.IndexOf(arTurns, m_PageRotation) + Array.IndexOf(arTurns, Rotation) + 8) Mod 4)
                ' The page is rendered again with the new turn.
                m_Stat = DisplayPage(m_CurrentPage, True, True)
            Case Else
                m_Stat = TorreZoStatus.GenericError
        End Select
        ' Raised after a successful turn of a bitmap or a PDF page alike.
        If m_Stat = TorreZoStatus.OK Then RaiseEvent Rotation(Rotation)
        Return m_Stat
    End Function

    ''' <summary>
    ''' Copies the displayed page to the clipboard.
    ''' </summary>
    Public Function CopyToClipboard() As TorreZoStatus
        m_Stat = modMain.CopyToClipboard(GetDisplayedImage())
        Return m_Stat
    End Function

    ''' <summary>
    ''' Copies an area of the displayed page (document pixels) to the clipboard.
    ''' </summary>
    Public Function CopyRegionToClipboard(ByVal SrcLeft As Integer, ByVal SrcTop As Integer, ByVal Width As Integer, ByVal Height As Integer) As TorreZoStatus
        Dim nArea As Integer
        ' The area is cloned in the displayed image's own pixel format, then copied and released;
        ' when cloning fails there is nothing to dispose.
        m_Stat = modMain.CloneBitmapAreaI(SrcLeft, SrcTop, Width, Height, CInt(modMain.GetImagePixelFormat2(GetDisplayedImage())), GetDisplayedImage(), nArea)
        If m_Stat = TorreZoStatus.OK Then
            m_Stat = modMain.CopyToClipboard(nArea)
            modMain.DisposeImage(nArea)
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Removes the region with the given identifier.
    ''' </summary>
    ''' <returns>True if a region was removed.</returns>
    Public Function RemoveRegionByID(ByVal RegionID As Integer) As Boolean
        ' Removal moves the last region into the freed slot, so order is not kept: removing the
        ' first of A, B, C leaves C, B.
        For c As Integer = 0 To m_RegionCount - 1
            If m_arRegion(c).ID = RegionID Then
                m_RegionCount -= 1
                If m_RegionCount > 0 Then
                    If c <> m_RegionCount Then m_arRegion(c) = m_arRegion(m_RegionCount)
                    ReDim Preserve m_arRegion(m_RegionCount - 1)
                Else
                    ' Removing the only region leaves the array Nothing and the count 0.
                    m_arRegion = Nothing
                End If
                ' A locked viewer is not repainted.
                If Not m_LockViewer Then Invalidate()
                Return True
            End If
        Next
        Return False
    End Function

#End Region

End Class
