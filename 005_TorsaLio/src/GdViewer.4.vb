' Covers part of the viewer control: closing the interactive annotation text box, the web transfer
' callbacks, the context menu handlers, PDF link actions, mouse down and up handling, and
' magnifier refresh. Transfer callbacks may arrive off the UI thread and re-enter through Invoke
' before touching controls. Menu handlers call the matching viewer operation and then raise
' ClickMenu with their MenuID. MouseDown records the click point and starts one of: drawing a
' selection rectangle, moving the rectangle, editing a region, or panning. MouseUp ends that
' gesture, runs a pending PDF link action, and clears m_MouseWasDown, which MouseDown sets.
Imports TorsaLio.Internal.PDF
Partial Public Class GdViewer
    Inherits System.Windows.Forms.UserControl

#Region "Controls"
#End Region

#Region "Fields"



#End Region

#Region "PDF Specific"
    ''' <summary>
    ''' When True, and an annotation manager exists whose under layer forwards mouse events, MouseUp
    ''' skips the viewer's own handling. In that same case MouseDown first cancels the last
    ''' interactive annotation add.
    ''' </summary>
    Private m_RenderGdPictureAnnots As Boolean = True
#End Region

#Region "Web Upload Download"

#Region "Web Transfer"

#End Region
#End Region

#Region "Events"

#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Hide the interactive text edit box
    ''' </summary>
    ''' <param name="SaveText">If set to true, the text box content will be saved.
    ''' If set to false, the text box content is discarded.</param>
    ''' <returns>GdpictureStatus</returns>
    Public Function HideTextEditBox(ByVal SaveText As Boolean) As GdPictureStatus
        ' Resets the status before the checks, so the value returned reflects only this call.
        resetStatus()
        CheckLicenseAnnot(True)
        ' With no annotation manager, or no interactive text box in use, nothing is saved or
        ' cleared and Aborted is returned.
        If Not m_AnnotationManager Is Nothing AndAlso m_AnnotationManager.AnnotationUnderLayer.UsingInteractiveTextBox Then
            m_Stat = GdPictureStatus.OK
            ' SaveText picks between keeping the typed text and discarding it; in both cases the
            ' status stays OK.
            If SaveText Then
                m_AnnotationManager.AnnotationUnderLayer.SaveInteractiveTextBoxState()
            Else
                m_AnnotationManager.AnnotationUnderLayer.ClearIteractiveTextBox()
            End If
        Else
            m_Stat = GdPictureStatus.Aborted
        End If
        Return m_Stat
    End Function
#End Region

#Region "Webtransfer"

    ''' <summary>
    ''' Handles m_WebTransfer.Progress, which may be raised on a worker thread. Invoke reruns this
    ''' same handler on the UI thread through m_TransferProgressDelegate, and that second pass takes
    ''' the Else branch.
    ''' </summary>
    Private Sub TransferProgress(ByVal nPercentProgress As Integer, ByVal LeftToTransfer As Integer, ByVal TotalLength As Integer) Handles m_WebTransfer.Progress
        If Me.InvokeRequired Then
            Me.Invoke(m_TransferProgressDelegate, nPercentProgress, LeftToTransfer, TotalLength)
        Else
            ' m_Uploading tells the progress bar which direction the transfer is going; the raw
            ' counts go unchanged to DataReceived.
            SetProgressBarValue(nPercentProgress, m_Uploading)
            ' just update status/progress info
            RaiseEvent DataReceived(nPercentProgress, LeftToTransfer, TotalLength)
        End If
    End Sub

    ''' <summary>
    ''' Marshalled to the UI thread the same way as TransferProgress, so DisplayFromByteArray and
    ''' the progress bar are only touched from the control's own thread.
    ''' </summary>
    Private Sub TransferEndedCallBack(ByVal status As GdPictureStatus, ByVal Data As Byte(), ByVal Download As Boolean) Handles m_WebTransfer.EndTransfser
        If Me.InvokeRequired Then
            Me.Invoke(m_TransferEndedDelegate, status, Data, Download)
        Else

            ' Closes the transfer before displaying anything. The received bytes are shown only
            ' when the status is OK and Data is not Nothing; failures still hide the progress bar
            ' and raise TransferEnded.
            m_WebTransfer.Close()
            If status = GdPictureStatus.OK AndAlso Not Data Is Nothing Then
                DisplayFromByteArray(Data)
            End If
            HideProgressBar(False)
            RaiseEvent TransferEnded(status, Download)
        End If
    End Sub

#End Region

#Region "Menu"

    Private Sub mnscroll_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnscroll.Click
        ' Flips the menu check mark first, then copies it to ScrollBars, so the property and the
        ' menu stay in step.
        mnscroll.Checked = Not mnscroll.Checked
        Me.ScrollBars = mnscroll.Checked
        SetScrollDisplay()
        RaiseEvent ClickMenu(MenuID.MenuScroll)
    End Sub
    Private Sub mnZoom100_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnzoom100.Click
        ' Re-selecting the zoom mode that is already checked skips the zoom call, but ClickMenu is
        ' still raised. The same pattern applies to the other zoom-mode items below.
        If mnzoom100.Checked = False Then
            SetZoom100()
        End If
        RaiseEvent ClickMenu(MenuID.MenuZoom100)
    End Sub

    Private Sub mnzoomfit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnzoomfit.Click
        If mnzoomfit.Checked = False Then
            SetZoomFitViewer()
        End If
        RaiseEvent ClickMenu(MenuID.MenuZoomFit)
    End Sub

    Private Sub mnZoomin_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnZoomin.Click
        ZoomIN()
        RaiseEvent ClickMenu(MenuID.MenuZoomIn)
    End Sub

    Private Sub mnzoomout_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnzoomout.Click
        ZoomOUT()
        RaiseEvent ClickMenu(MenuID.MenuZoomOut)
    End Sub

    Private Sub mn180_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mn180.Click
        Rotate(System.Drawing.RotateFlipType.Rotate180FlipNone)
        RaiseEvent ClickMenu(MenuID.Menu180)
    End Sub

    Private Sub mn180Flipx_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mn180Flipx.Click
        Rotate(System.Drawing.RotateFlipType.Rotate180FlipX)
        RaiseEvent ClickMenu(MenuID.Menu180flipx)
    End Sub

    Private Sub mn270_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mn270.Click
        Rotate(System.Drawing.RotateFlipType.Rotate270FlipNone)
        RaiseEvent ClickMenu(MenuID.Menu270)
    End Sub

    Private Sub mn270FlipX_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mn270FlipX.Click
        Rotate(System.Drawing.RotateFlipType.Rotate270FlipX)
        RaiseEvent ClickMenu(MenuID.Menu270flipx)
    End Sub

    Private Sub mn90_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mn90.Click
        Rotate(System.Drawing.RotateFlipType.Rotate90FlipNone)
        RaiseEvent ClickMenu(MenuID.Menu90)
    End Sub
    Private Sub mn90flipx_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mn90flipx.Click
        Rotate(System.Drawing.RotateFlipType.Rotate90FlipX)
        RaiseEvent ClickMenu(MenuID.Menu90flipx)
    End Sub

    Private Sub mnareaselection_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnareaselection.Click
        ' Mouse-mode items only set MouseMode; the MouseDown and MouseUp handlers read that mode
        ' to decide what a drag does.
        Me.MouseMode = ViewerMouseMode.MouseModeAreaSelection
        RaiseEvent ClickMenu(MenuID.MenuAreaSelection)
    End Sub
    Private Sub mnautomatic_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnautomatic.Click
        ' Toggles automatic display quality directly on the field, then calls RefreshControl(0) so
        ' the view repaints with the new setting.
        m_DisplayQualityAuto = Not m_DisplayQualityAuto
        RefreshControl(0)
        RaiseEvent ClickMenu(MenuID.MenuAutomatic)
    End Sub

    Private Sub mnautozoom_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnautozoom.Click
        Me.MouseMode = ViewerMouseMode.MouseModeAreaZooming
        RaiseEvent ClickMenu(MenuID.MenuAreaZoom)
    End Sub

    Private Sub mnmagnifier_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnMagnifier.Click
        Me.MouseMode = ViewerMouseMode.MouseModeMagnifier
        RaiseEvent ClickMenu(MenuID.MenuMagnifier)
    End Sub

    Private Sub mnclipboard_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnclipboard.Click
        Dim Top As Integer, Left As Integer, Height As Integer, Width As Integer
        ' With a selection rectangle present, only that area is copied, using the rectangle's
        ' coordinates on the document; otherwise the whole image is copied.
        If IsRect() Then
            GetRectCoordinatesOnDocument(Left, Top, Width, Height)
            CopyRegionToClipboard(Left, Top, Width, Height)
        Else
            CopyToClipboard()
        End If
        RaiseEvent ClickMenu(MenuID.MenuSelectClipboard)
    End Sub

    Private Sub mnfirstframe_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnfirstframe.Click
        DisplayFirstPage()
        RaiseEvent ClickMenu(MenuID.MenuFistFrame)
    End Sub

    Private Sub mnflipx_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnflipx.Click
        Rotate(System.Drawing.RotateFlipType.RotateNoneFlipX)
        RaiseEvent ClickMenu(MenuID.MenuFlipX)
    End Sub

    Private Sub mnhandcursor_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnhandcursor.Click
        Me.MouseMode = ViewerMouseMode.MouseModePan
        RaiseEvent ClickMenu(MenuID.MenuHandCursor)
    End Sub

    Private Sub mnlastframe_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnlastframe.Click
        DisplayLastPage()
        RaiseEvent ClickMenu(MenuID.MenuLastFrame)
    End Sub

    Private Sub mnnextframe_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnnextframe.Click
        DisplayNextPage()
        RaiseEvent ClickMenu(MenuID.MenuNextFrame)
    End Sub
    Private Sub mnPlaygif_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnplaygif.Click
        GifPlay()
        RaiseEvent ClickMenu(MenuID.MenuPlayGif)
    End Sub

    Private Sub mnpreviousframe_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnpreviousframe.Click
        DisplayPreviousPage()
        RaiseEvent ClickMenu(MenuID.MenuPreviousFrame)
    End Sub
    ''' <summary>
    ''' Each explicit quality item switches automatic quality off and then sets the chosen
    ''' interpolation mode.
    ''' </summary>
    Private Sub mnqualitybicubic_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnqualitybicubic.Click
        DisplayQualityAuto = False
        DisplayQuality = DisplayQuality.DisplayQualityBicubic
        RaiseEvent ClickMenu(MenuID.MenuBicubic)
    End Sub


    Private Sub mnqualitybicubichq_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnqualitybicubichq.Click
        DisplayQualityAuto = False
        DisplayQuality = DisplayQuality.DisplayQualityBicubicHQ
        RaiseEvent ClickMenu(MenuID.MenuBicubicHQ)
    End Sub

    Private Sub mnqualitybilinear_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnqualitybilinear.Click
        DisplayQualityAuto = False
        DisplayQuality = DisplayQuality.DisplayQualityBilinear
        RaiseEvent ClickMenu(MenuID.MenuBilinear)
    End Sub

    Private Sub mnqualitybilinearhq_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnqualitybilinearhq.Click
        DisplayQualityAuto = False
        DisplayQuality = DisplayQuality.DisplayQualityBilinearHQ
        RaiseEvent ClickMenu(MenuID.MenuBilinearHQ)
    End Sub

    Private Sub mnqualitylow_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnqualitylow.Click
        DisplayQualityAuto = False
        DisplayQuality = DisplayQuality.DisplayQualityLow
        RaiseEvent ClickMenu(MenuID.MenuLow)
    End Sub

    Private Sub mnstandard_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnstandard.Click
        Me.MouseMode = ViewerMouseMode.MouseModeDefault
        RaiseEvent ClickMenu(MenuID.MenuStandard)
    End Sub

    Private Sub mnstopgif_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnstopgif.Click
        GifStop()
        RaiseEvent ClickMenu(MenuID.MenuStopGif)
    End Sub

    Private Sub mnzoomrect_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnzoomrect.Click
        ZoomRect()
        RaiseEvent ClickMenu(MenuID.MenuZoomRect)
    End Sub

    Private Sub mnzoomviewer_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnzoomviewer.Click
        If mnzoomviewer.Checked = False Then
            SetZoomViewer()
        End If
        RaiseEvent ClickMenu(MenuID.MenuZoomViewer)
    End Sub

    Private Sub mnZoomwidth_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnZoomwidth.Click
        If mnZoomwidth.Checked = False Then
            SetZoomWidthViewer()
        End If
        RaiseEvent ClickMenu(MenuID.MenuZoomWidth)
    End Sub
    Private Sub mnZoomheight_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnZoomheight.Click
        If mnZoomheight.Checked = False Then
            SetZoomHeightViewer()
        End If
        RaiseEvent ClickMenu(MenuID.MenuZoomHeight)
    End Sub
#End Region

#Region "Mouse"
    Private Sub GdViewer_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
        If m_RenderGdPictureAnnots AndAlso Not m_AnnotationManager Is Nothing AndAlso m_AnnotationManager.AnnotationUnderLayer.ForwardMouseEvents Then

        End If

    End Sub

    Private Sub GdViewer_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles Me.DoubleClick
        If m_RenderGdPictureAnnots AndAlso Not m_AnnotationManager Is Nothing AndAlso m_AnnotationManager.AnnotationUnderLayer.ForwardMouseEvents Then

        End If
    End Sub
    ''' <summary>
    ''' Runs a PDF link's action. GoTo moves to the destination page; URI may open the target
    ''' externally. Other action types do nothing.
    ''' </summary>
    Private Sub runAction(ByVal actionID As Integer, ByVal actionType As PdfActionType, ByVal followZoom As Boolean)
        Select Case actionType

            Case PdfActionType.ActionTypeGoTo
                Dim zoom As Single
                Dim dType As DestinationType
                Dim pageNumber As Integer
                Dim Left As Single
                Dim Right As Single
                Dim Bottom As Single
                Dim Top As Single
                ' Fills the destination page, zoom and bounds for the action. Only the page number
                ' is used here; the fitting is left to PdfFitScreenToDestination.
                m_NativePdf.GetNativePDF.GetActionPageDestination(actionID, dType, pageNumber, zoom, Left, Top, Right, Bottom, False)

                ' Changes page only for a positive page number that differs from the current one.
                ' For example, a link on page 3 pointing to page 3 skips DisplayPage and only
                ' refits the view.
                If pageNumber > 0 AndAlso pageNumber <> Me.CurrentPage Then

                    DisplayPage(pageNumber)
                End If
                PdfFitScreenToDestination(Me.m_NativePdf, actionID, followZoom)

            Case PdfActionType.ActionTypeURI

                Dim actionUri As String = m_NativePdf.GetActionURI(actionID)
                Try
                    Dim target As Uri = Nothing
                    ' Only absolute http, https or mailto URIs are passed to Process.Start.
                    ' Anything else, or a string that does not parse, is ignored.
                    If Uri.TryCreate(actionUri, UriKind.Absolute, target) AndAlso (target.Scheme = Uri.UriSchemeHttp OrElse target.Scheme = Uri.UriSchemeHttps OrElse target.Scheme = Uri.UriSchemeMailto) Then
                        System.Diagnostics.Process.Start(actionUri)
                    End If
                Catch
                End Try

        End Select

    End Sub

    ''' <summary>
    ''' Ends the gesture started in MouseDown. Nothing happens unless m_MouseWasDown was set by a
    ''' MouseDown on this control.
    ''' </summary>
    Private Sub GdViewer_MouseUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If m_RenderGdPictureAnnots AndAlso Not m_AnnotationManager Is Nothing AndAlso m_AnnotationManager.AnnotationUnderLayer.ForwardMouseEvents Then
        Else
            If m_MouseWasDown Then
                ' Scales the WinForms MouseButtons value down to small codes: Left (&H100000)
                ' becomes 1, Right (&H200000) becomes 2, Middle (&H400000) becomes 4.
                Dim Button As Integer = eventArgs.Button \ &H100000
                ' Same scaling for modifier keys: Shift becomes 1, Control 2, Alt 4. Shift plus
                ' Control (&H30000) becomes 3.
                Dim Shift As Integer = System.Windows.Forms.Control.ModifierKeys \ &H10000
                Dim X As Integer = eventArgs.X
                Dim Y As Integer = eventArgs.Y


                If m_NativeImage Then

                    ' A left-button release over a valid link index runs the link. The hover
                    ' rectangle and the link index are cleared first, then runAction is called
                    ' with followZoom True.
                    If Button = MouseButton.MouseButtonLeft AndAlso Not m_MouseOverPdfLinkIdx = -1 AndAlso m_MouseOverPdfLinkIdx < m_arPDFLinks.Length Then

                        Dim actionID As Integer = m_arPDFLinks(m_MouseOverPdfLinkIdx).ActionID
                        Dim actionType As PdfActionType = m_NativePdf.GetActionType(actionID)

                        RectValues( _
                            m_RectangleLink, _
                            0, _
                            0, _
                            0, _
                            0, _
                            True)
                        m_MouseOverPdfLinkIdx = -1
                        runAction(actionID, actionType, True)
                    End If
                    ' Still over a link here, for example after a non-left release, so the locks
                    ' are released and pan or rectangle cleanup is skipped.
                    If Not m_MouseOverPdfLinkIdx = -1 Then
                        m_LockAutoBrowsing = False
                        m_MouseWasDown = False
                        Exit Sub
                    End If

                    ' Restores the open-hand pan cursor that MouseDown swapped for m_PanCursor2,
                    ' unless a custom cursor is set.
                    If Not m_HasCustomCursor AndAlso m_MouseMode = ViewerMouseMode.MouseModePan Then
                        Me.Cursor = Me.m_PanCursor
                    End If

                    CalcMousePos(X, Y)
                    ' In area zoom mode, the drawn rectangle is turned into a zoom and then
                    ' cleared. m_LockRect is held True only for those two calls.
                    If m_MouseMode = ViewerMouseMode.MouseModeAreaZooming Then
                        m_LockRect = True
                        ZoomRect()
                        ClearRect()
                        m_LockRect = False
                    End If

                    ' Clears every drag state MouseDown may have started, so the next MouseMove
                    ' does not keep dragging.
                    m_PaningImage = False
                    m_EditingRect = False
                    m_EditingRegion = -1
                    m_DrawingRect = False
                End If
                m_LockAutoBrowsing = False
            End If
            m_MouseWasDown = False
        End If
    End Sub

    Private Sub GdViewer_MouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        ' Set before the annotation check, so MouseUp still sees the press even when annotations
        ' handle the event.
        m_MouseWasDown = True
        If m_RenderGdPictureAnnots AndAlso Not m_AnnotationManager Is Nothing AndAlso m_AnnotationManager.AnnotationUnderLayer.ForwardMouseEvents Then
            ' When CheckLicenseAnnot(False) returns True, the handler stops before any viewer
            ' handling. Otherwise the pending interactive add is cancelled and normal handling
            ' continues below.
            If CheckLicenseAnnot(False) Then Exit Sub
            m_AnnotationManager.AnnotationUnderLayer.CancelLastInteractiveAdd()
        End If

        Dim editingRectRegion As Boolean
        Dim Button As Integer = eventArgs.Button \ &H100000
        Dim Shift As Integer = System.Windows.Forms.Control.ModifierKeys \ &H10000
        Dim X As Integer = eventArgs.X
        Dim Y As Integer = eventArgs.Y

        editingRectRegion = False


        If m_NativeImage Then
            CalcMousePos(X, Y)
            ' The click point is stored for the rectangle logic below and for later mouse
            ' handlers.
            m_PtXClick = X
            m_PtYClick = Y

            ' A press over a PDF link starts nothing; the link's action runs on MouseUp.
            If Not m_MouseOverPdfLinkIdx = -1 Then Exit Sub


            ' The context menu opens on a right press only when the right button is not the
            ' mouse-mode button and EnableMenu is set.
            If (Button = MouseButton.MouseButtonRight And m_MouseButtonForMouseMode <> MouseButton.MouseButtonRight) Then
                If Me.EnableMenu Then

                    Me.GdViewerContextMenu.Show(Me, New System.Drawing.Point(X, Y))
                End If

            ElseIf Button = m_MouseButtonForMouseMode Then
                Dim redrawNeeded As Boolean
                Dim hregion As Integer

                If m_RegionsAreEditable Then
                    redrawNeeded = False
                    ' Only regions on the current page are considered. The first one under the
                    ' pointer, while no region is being edited, becomes the edited and selected
                    ' region. Every other region on the page is deselected, including overlapping
                    ' ones: if regions 0 and 1 both contain the point, 0 is picked and 1 is
                    ' deselected.
                    For hregion = 0 To m_RegionCount - 1
                        If m_arRegion(hregion).Page = CurrentPage Then
                            If m_EditingRegion = -1 AndAlso Me.IsOnRegion(X, Y, m_arRegion(hregion)) Then
                                editingRectRegion = True
                                If Not m_arRegion(hregion).Selected Then
                                    m_arRegion(hregion).Selected = True
                                    redrawNeeded = True
                                End If
                                m_EditingRegion = hregion
                                ' RegionSelectedByUser reports the region's ID, not its array
                                ' index.
                                RaiseEvent RegionSelectedByUser(m_arRegion(m_EditingRegion).ID)

                            Else
                                If m_arRegion(hregion).Selected Then
                                    m_arRegion(hregion).Selected = False
                                    redrawNeeded = True
                                End If

                            End If
                        End If
                    Next

                    ' Repaints only when some selection flag actually changed and the viewer is
                    ' not locked.
                    If redrawNeeded And Not m_LockViewer Then
                        Invalidate()
                    End If
                End If

                If Not editingRectRegion Then
                    If (m_MouseMode = ViewerMouseMode.MouseModeAreaSelection) Or (m_MouseMode = ViewerMouseMode.MouseModeAreaZooming) Then
                        ' A new rectangle is started when the rectangle is not editable or the
                        ' press is outside it. Otherwise the existing rectangle is moved.
                        If Not m_RectIsEditable Or Not IsOnRect(X, Y) Then
                            ' Left is taken from the click only when the click falls inside the
                            ' displayed image horizontally. Outside it, m_OutsideRectX is set and
                            ' the previous Left is kept. Top follows the same rule vertically.
                            If (m_PtXClick >= m_DisplayLeft) And (m_PtXClick <= m_DisplayLeft + m_DisplayWidth) Then
                                m_OutsideRectX = False
                                m_Rectangle.Left = m_PtXClick
                            Else
                                m_OutsideRectX = True
                            End If

                            If (m_PtYClick >= m_DisplayTop) And (m_PtYClick <= m_DisplayTop + m_DisplayHeight) Then
                                m_Rectangle.Top = m_PtYClick
                                m_OutsideRectY = False
                            Else
                                m_OutsideRectY = True
                            End If
                            ' The new rectangle starts at 1 by 1 and is grown by later mouse
                            ' movement while m_DrawingRect is True.
                            m_Rectangle.Width = 1
                            m_Rectangle.Height = 1

                            SaveRectState(True, False)
                            m_DrawingRect = True
                        Else
                            ' Stores the offset from the click to the rectangle's corner so a move
                            ' keeps the grab point. For example, Left 100 and a click at 130 give
                            ' m_RectDX = -30.
                            m_RectDX = m_Rectangle.Left - m_PtXClick
                            m_RectDY = m_Rectangle.Top - m_PtYClick
                            m_EditingRect = True
                        End If

                    ElseIf m_MouseMode = ViewerMouseMode.MouseModePan Then
                        ' Switches to the closed-hand cursor while panning, unless a custom cursor
                        ' is set; MouseUp switches back.
                        If Not m_HasCustomCursor AndAlso Not Me.Cursor Is m_PanCursor2 Then
                            Me.Cursor = Me.m_PanCursor2
                        End If
                        m_PaningImage = True
                    End If

                End If
            End If
        Else

            ' For images that are not native, a press just clears any selection rectangle.
            ClearRect()

        End If

    End Sub
    Private Sub RefreshMagnifier()


        Dim OldWidth As Double
        Dim OldHeight As Double
        Dim OldTop As Double
        Dim oldleft As Double

        ' Does nothing outside magnifier mode or while the magnifier has no positive size.
        If m_MouseMode <> ViewerMouseMode.MouseModeMagnifier OrElse m_Magnifier.Width <= 0 OrElse m_Magnifier.Height <= 0 Then Exit Sub

        oldleft = m_Magnifier.Left
        OldTop = m_Magnifier.Top
        OldWidth = m_Magnifier.Width
        OldHeight = m_Magnifier.Height
        ' Keeps the magnifier's position and applies the configured width and height.
        m_Magnifier.SetBounds(
            m_Magnifier.Left,
            m_Magnifier.Top,
            m_MagnifierWidth,
            m_MagnifierHeight)

        ' The repaint area is built from the old and new bounds, padded by the border width plus
        ' one, so the edges of the previous frame are covered too.
        m_RegRectUpdate = CalcInvalidateRect(oldleft, OldTop, OldWidth, OldHeight, m_Magnifier.Left, m_Magnifier.Top, m_Magnifier.Width, m_Magnifier.Height, m_Magnifier.BorderWidth + 1)

        ' m_CursorHidden makes the system cursor hidden only once; WinForms Cursor.Hide calls need
        ' matching Show calls.
        If Not m_CursorHidden Then
            System.Windows.Forms.Cursor.Hide()
            m_CursorHidden = True
        End If

        If Not m_LockViewer Then Invalidate(m_RegRectUpdate)
    End Sub
#End Region

End Class
