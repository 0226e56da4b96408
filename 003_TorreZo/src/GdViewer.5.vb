' Private routines of the viewer control that reset per-document state, keep scroll bars, menu
' check marks and cursors in step with the zoom mode, mouse mode, document type and page, and
' route context-menu clicks and mouse presses to the control's operations. SetScrollMaxValues
' derives the scroll ranges from the displayed size and the client area, and SetScrollDisplay then
' decides which bars show and how long they are. The menu handlers call an operation and then
' raise ClickMenu with their own entry. MouseDown starts a rectangle drawing, rectangle edit,
' region edit or pan, and MouseUp ends it, running ZoomRect when in area-zooming mode.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.IO

Partial Public Class GdViewer
   Inherits System.Windows.Forms.UserControl

#Region "private routines"
   ''' <summary>
   ''' Clears the state of the current document so a new one can be shown. Each Keep/Dont flag keeps
   ''' one group of state instead: page count, image and display geometry, document type, scroll
   ''' bars, current page, rotation, or the image-position bypass. NoClear is stored for the next
   ''' paint, which Invalidate requests at the end. The status always becomes OK and any pending
   ''' clear request is dropped.
   ''' </summary>
   Private Sub ReinitViewer(bKeepPageCount As Boolean, bKeepImageDim As Boolean, NoClear As Boolean, DontResetDocumentType As Boolean, DontResetScrollBars As Boolean, DontResetCurrentPage As Boolean, KeepRotation As Boolean, DontResetBypassKeepImagePosition As Boolean)
      Call RectValues(m_RectangleLink, 0, 0, 0, 0, True)
      If Not KeepRotation Then m_PageRotation = RotateFlipType.RotateNoneFlipNone
      Call CloseNativeImage()
      Call ClearRect()

      ' Both GIF menu entries end up disabled whether or not an animation was playing, because no
      ' image is loaded anymore.
      If m_GifIsPlaying Then
         GifStop()
         TmGifFire.Enabled = False
         mnstopgif.Enabled = False
         m_GifIsPlaying = False
      End If
      mnplaygif.Enabled = False
      mnstopgif.Enabled = False

      If Not bKeepImageDim Then
         m_PageHeight = 0
         m_PageWidth = 0

         m_HorizontalResolution = 0
         m_VerticalResolution = 0
         ' The resolution ratio goes back to 1, not 0, so it stays neutral if used as a factor
         ' before a new image sets it.
         m_ResRatio = 1

         m_DisplayTop = 0
         m_DisplayLeft = 0

         m_DisplayHeight = 0
         m_DisplayWidth = 0

         m_ImageSrcLeft = 0
         m_ImageSrcTop = 0
         m_ImageSrcWidth = 0
         m_ImageSrcHeight = 0
      End If
      If Not bKeepPageCount Then m_PageCount = 0
      ' Page 0 means no page. UpdateCurrentPage raises PageChanged if the previous page was not 0,
      ' and it disables the frame-navigation entries unless the page count is above 1.
      If Not DontResetCurrentPage Then Call UpdateCurrentPage(0)
      If Not DontResetBypassKeepImagePosition Then m_BypassKeepImagePosition = False
      If Not DontResetDocumentType Then m_DocumentType = DocumentType.DocumentTypeUnknown
      m_KeepRect = False

      m_MouseX = 0
      m_MouseY = 0

      m_ZoomMax = DEFAULT_ZOOM_MAX
      m_LastPdfZoom = 0
      If Not m_HasCustomCursor Then Me.Cursor = Cursors.Default
      ' While a PDF page is only being redrawn, the scroll state is left alone. m_ManualScroll
      ' stays False across these programmatic scroll changes and is set again afterwards, the same
      ' way SetScrollMaxValues does it.
      If Not m_RedrawPdfpage Then
         m_NeverScrollH = True
         m_NeverScrollV = True
         m_ManualScroll = False

         ' Positions are reset only when the document position is not being kept. The horizontal
         ' reset also needs m_KeepDocumentPositionH to be off.
         If Not m_KeepDocumentPosition And Not oVScroll.Value = 0 Then oVScroll.Value = 0
         If Not m_KeepDocumentPosition And Not oHScroll.Value = 0 And Not m_KeepDocumentPositionH Then oHScroll.Value = 0


         If Not DontResetScrollBars Then
            If Not m_KeepDocumentPosition And Not m_VscrollMax = 0 Then
               ' Maximum and the cached range are zeroed together, so the Enabled tests below read
               ' the new range.
               oVScroll.Maximum = 0
               m_VscrollMax = 0
            End If

            If Not m_KeepDocumentPosition And Not m_HscrollMax = 0 Then
               m_HscrollMax = 0
               oHScroll.Maximum = 0
            End If

            oVScroll.Enabled = m_VscrollMax > 0
            oHScroll.Enabled = m_HscrollMax > 0

            ' With no document loaded, the bars stay shown only when they are forced, and the
            ' corner filler is always hidden.
            oVScroll.Visible = m_ForceScrollBars
            oHScroll.Visible = m_ForceScrollBars
            shCorner.Visible = False
         End If

         m_ManualScroll = True
      End If
      m_IsAnimatedGif = False
      m_ExternalImage = False
      m_TagRotationApplyed = False


      m_ImageForPaintID = 0
      m_NoClear = NoClear
      Invalidate()
      m_Stat = TorreZoStatus.OK
      m_ClsRequest = False
   End Sub

   ''' <summary>
   ''' Takes a snapshot of the rectangle fields, records in m_KeepRect whether a selection exists,
   ''' and passes the fields to GetRectCoordinatesOnDocument. Comparing the fields with the snapshot
   ''' afterwards shows whether that call moved or resized them. DontInvalidate overrides
   ''' ForceInvalidate, so SaveRectState(True, True) never repaints.
   ''' </summary>
   Private Sub SaveRectState(ForceInvalidate As Boolean, DontInvalidate As Boolean)
      Dim pW As Double, pH As Double

      Dim pL As Double = m_RectLeft
      Dim PT As Double = m_RectTop
      pW = m_RectWidth
      pH = m_RectHeight
      m_KeepRect = IsRect()

      If m_KeepRect Then
         GetRectCoordinatesOnDocument(m_RectLeft, m_RectTop, m_RectWidth, m_RectHeight, True)
      End If

      If (Not pL = m_RectLeft Or Not PT = m_RectTop Or Not pW = m_RectWidth Or Not pH = m_RectHeight Or ForceInvalidate) AndAlso Not DontInvalidate Then
         Invalidate()
      End If
   End Sub

   ''' <summary>
   ''' Mirrors the current state in the context menu. The zoom and quality entries are checked by
   ''' equality with the current mode. The fixed-quality entries are disabled while automatic
   ''' quality is on, but they keep their check marks.
   ''' </summary>
   Private Sub UpdateMenuOptions()
      mnzoom100.Checked = m_ZoomMode = ViewerZoomMode.ZoomMode100
      mnzoomfit.Checked = m_ZoomMode = ViewerZoomMode.ZoomModeFitToViewer
      mnZoomwidth.Checked = m_ZoomMode = ViewerZoomMode.ZoomModeWidthViewer
      mnZoomheight.Checked = m_ZoomMode = ViewerZoomMode.ZoomModeHeightViewer
      mnzoomviewer.Checked = m_ZoomMode = ViewerZoomMode.ZoomModeToViewer

      mnautomatic.Checked = m_DisplayQualityAuto
      mnqualitylow.Enabled = Not m_DisplayQualityAuto
      mnqualitybilinear.Enabled = Not m_DisplayQualityAuto
      mnqualitybicubic.Enabled = Not m_DisplayQualityAuto
      mnqualitybilinearhq.Enabled = Not m_DisplayQualityAuto
      mnqualitybicubichq.Enabled = Not m_DisplayQualityAuto

      mnqualitylow.Checked = m_DisplayQuality = DisplayQuality.DisplayQualityLow
      mnqualitybilinear.Checked = m_DisplayQuality = DisplayQuality.DisplayQualityBilinear
      mnqualitybicubic.Checked = m_DisplayQuality = DisplayQuality.DisplayQualityBicubic
      mnqualitybilinearhq.Checked = m_DisplayQuality = DisplayQuality.DisplayQualityBilinearHQ
      mnqualitybicubichq.Checked = m_DisplayQuality = DisplayQuality.DisplayQualityBicubicHQ

      ' Each of the four mouse modes checks exactly one of the four mode entries. A mode not
      ' listed here leaves the check marks as they were.
      Select Case m_MouseMode
         Case ViewerMouseMode.MouseModeDefault
            mnautozoom.Checked = False
            mnhandcursor.Checked = False
            mnstandard.Checked = True
            mnareaselection.Checked = False
         Case ViewerMouseMode.MouseModeAreaSelection
            mnautozoom.Checked = False
            mnhandcursor.Checked = False
            mnstandard.Checked = False
            mnareaselection.Checked = True
         Case ViewerMouseMode.MouseModePan
            mnautozoom.Checked = False
            mnhandcursor.Checked = True
            mnstandard.Checked = False
            mnareaselection.Checked = False
         Case ViewerMouseMode.MouseModeAreaZooming
            mnautozoom.Checked = True
            mnhandcursor.Checked = False
            mnstandard.Checked = False
            mnareaselection.Checked = False
      End Select

      ' Bitmaps enable every flip entry and PDFs disable them. Metafiles and other types leave the
      ' flip entries as they were.
      Select Case m_DocumentType
         Case DocumentType.DocumentTypeBitmap
            mnRotation.Enabled = True
            mn180Flipx.Enabled = True
            mn270FlipX.Enabled = True
            mn90flipx.Enabled = True
            mnflipx.Enabled = True
         Case DocumentType.DocumentTypeMetaFile
            mnRotation.Enabled = False
         Case DocumentType.DocumentTypePDF
            mnRotation.Enabled = True
            mn180Flipx.Enabled = False
            mn270FlipX.Enabled = False
            mn90flipx.Enabled = False
            mnflipx.Enabled = False
      End Select
      ' This overrides the rotation setting from the Select above for every type. Only metafiles
      ' disable rotation, so an unknown document type also gets it enabled.
      mnRotation.Enabled = Not m_DocumentType = DocumentType.DocumentTypeMetaFile
      mnclipboard.Enabled = Not m_DocumentType = DocumentType.DocumentTypeMetaFile
   End Sub

   Private Sub SetGifTimerInterval(lInterval As Integer)
      TmGifFire.Interval = lInterval
   End Sub

   ''' <summary>
   ''' Shows the idle cursor for the current mouse mode unless the host set its own cursor. Pan mode
   ''' builds a new hand cursor from the embedded resource on every call.
   ''' </summary>
   Private Sub SetMousePointerNoAction()
      If Not m_HasCustomCursor Then
         Select Case m_MouseMode
            Case ViewerMouseMode.MouseModeDefault
               Me.Cursor = Cursors.Default
            Case ViewerMouseMode.MouseModeAreaSelection, ViewerMouseMode.MouseModeAreaZooming
               Me.Cursor = Cursors.Cross
            Case ViewerMouseMode.MouseModePan
               Me.Cursor = New Cursor(New MemoryStream(My.Resources.hand15_19))
         End Select
      End If
   End Sub

   ''' <summary>
   ''' Visibility rules: forced bars always show. Fit-to-viewer and to-viewer modes hide both bars
   ''' and mark both axes as never scrolling. Other modes show a bar only when its range is positive
   ''' and ScrollBars is on.
   ''' </summary>
   Private Sub SetScrollDisplay()

      mnscroll.Checked = ScrollBars
      If Not m_ForceScrollBars Then
         If Not m_ZoomMode = ViewerZoomMode.ZoomModeFitToViewer And Not m_ZoomMode = ViewerZoomMode.ZoomModeToViewer Then
            If m_HscrollMax > 0 Then
               oHScroll.Visible = ScrollBars
            Else
               oHScroll.Visible = False
            End If
            If m_VscrollMax > 0 Then
               oVScroll.Visible = ScrollBars
            Else
               oVScroll.Visible = False
            End If
         Else
            m_NeverScrollV = True
            m_NeverScrollH = True
            oVScroll.Visible = False
            oHScroll.Visible = False
         End If
      Else
         oVScroll.Visible = True
         oHScroll.Visible = True
      End If

      ' Each bar is shortened by the other bar's thickness when the other bar is visible, with a
      ' floor of 0. Example: a client height of 300 with a horizontal bar 17 high gives a vertical
      ' bar 283 high.
      If Not oHScroll.Visible Then
         oVScroll.Height = Me.ClientRectangle.Height
      Else
         oVScroll.Height = IIf(Me.ClientRectangle.Height - oHScroll.Height > 0, Me.ClientRectangle.Height - oHScroll.Height, 0)
      End If

      If Not oVScroll.Visible Then
         oHScroll.Width = Me.ClientRectangle.Width
      Else
         oHScroll.Width = IIf(Me.ClientRectangle.Width - oVScroll.Width > 0, Me.ClientRectangle.Width - oVScroll.Width, 0)
      End If
      shCorner.Visible = oHScroll.Visible And oVScroll.Visible
   End Sub

   ''' <summary>
   ''' Computes the scroll ranges in pixels of overflow. Example: display width 1000, client width
   ''' 800 and vertical bar width 17 give lHMax = 217. If the height fits, nVMax is 0, so no
   ''' vertical bar will appear, and without forced bars its width is taken back off: nHMax = 217 -
   ''' 17 = 200.
   ''' </summary>
   Private Sub SetScrollMaxValues()
      Dim nVMax As Integer, nHMax As Integer, lHMax As Integer
      m_ManualScroll = False

      If m_DisplayWidth > Me.ClientRectangle.Width Then
         lHMax = CInt(m_DisplayWidth) - Me.ClientRectangle.Width + oVScroll.Width
      Else
         If Not oHScroll.Value = 0 Then oHScroll.Value = 0
         lHMax = 0
      End If

      If m_DisplayHeight > Me.ClientRectangle.Height Then
         ' The horizontal bar's height is added only when a horizontal bar will appear, because it
         ' has a range or bars are forced, since only then does it cover the bottom of the client
         ' area.
         If lHMax > 0 Or m_ForceScrollBars Then
            nVMax = CInt(m_DisplayHeight) - Me.ClientRectangle.Height + oHScroll.Height
         Else
            nVMax = CInt(m_DisplayHeight) - Me.ClientRectangle.Height
         End If
      Else
         If Not oVScroll.Value = 0 Then oVScroll.Value = 0
         nVMax = 0
      End If

      If nVMax = 0 And lHMax > 0 Then
         nHMax = lHMax - CInt(IIf(m_ForceScrollBars, 0, oVScroll.Width))
      Else
         nHMax = lHMax
      End If


      ' Current positions are clamped to the new ranges before Maximum shrinks, so Value never
      ' lies above the range being set.
      If oHScroll.Value > nHMax Then oHScroll.Value = nHMax
      If oVScroll.Value > nVMax Then oVScroll.Value = nVMax

      m_VscrollMax = nVMax
      m_HscrollMax = nHMax

      ' A WinForms scroll bar can reach at most Maximum - LargeChange + 1. Adding LargeChange - 1
      ' makes the top reachable value equal the range. Example: range 200 with m_ScrollLargeChange
      ' 50 gives Maximum 249, so Value can reach 249 - 50 + 1 = 200.
      If nVMax > 0 Then nVMax = nVMax + m_ScrollLargeChange - 1
      If nHMax > 0 Then nHMax = nHMax + m_ScrollLargeChange - 1

      If Not oVScroll.Maximum = nVMax Then oVScroll.Maximum = nVMax
      If Not oHScroll.Maximum = nHMax Then oHScroll.Maximum = nHMax
      oVScroll.Enabled = m_VscrollMax > 0
      oHScroll.Enabled = m_HscrollMax > 0

      ' Padding only grows a positive value, so these tests are true only when the range is 0.
      If nVMax <= 0 Then m_NeverScrollV = True
      If nHMax <= 0 Then m_NeverScrollH = True
      m_ManualScroll = True
   End Sub

   ''' <summary>
   ''' PageChanged fires only when the page differs from the last one seen. At that point the page
   ''' rotation resets, and m_TagRotationApplyed becomes True only when leaving page 0 with a tag
   ''' rotation from 2 to 8. Example: page 1 of 3 enables next and last and disables previous and
   ''' first. A single page disables all four entries.
   ''' </summary>
   Private Sub UpdateCurrentPage(Page As Integer)
      m_CurrentPage = Page
      If Not m_CurrentPage = m_PreviousPage Then
         RaiseEvent PageChanged()
         m_TagRotationApplyed = (m_PreviousPage = 0 And m_TagRotation > 1 And m_TagRotation <= 8)
         m_PreviousPage = m_CurrentPage
         m_PageRotation = RotateFlipType.RotateNoneFlipNone
      End If
      If m_PageCount > 1 Then 'possible optimisation
         mnnextframe.Enabled = m_CurrentPage < m_PageCount
         mnpreviousframe.Enabled = m_CurrentPage > 1

         mnlastframe.Enabled = m_CurrentPage < m_PageCount
         mnfirstframe.Enabled = m_CurrentPage > 1
      Else
         mnpreviousframe.Enabled = False
         mnnextframe.Enabled = False

         mnlastframe.Enabled = False
         mnfirstframe.Enabled = False
      End If
   End Sub

   ''' <summary>
   ''' Keeps the zoom in the range (0, m_ZoomMax]. A value of 0 or less becomes 1/1000, so the zoom
   ''' is never zero or negative as a scale factor. A value at or above the maximum is clamped to
   ''' the maximum.
   ''' </summary>
   Private Sub UpdateZoom(NewZoom As Double)
      If NewZoom > 0 Then
         If NewZoom < m_ZoomMax Then
            m_Zoom = NewZoom
         Else
            m_Zoom = m_ZoomMax
         End If
      Else
         m_Zoom = 1 / 1000
      End If
   End Sub

   Private Sub inet_PacketReceieved(ByRef nPercentProgress As Integer, ByRef LeftToTransfer As Integer, ByRef nTotalLength As Integer) Handles m_inet.PacketReceieved
      ' The progress value is inverted before it is forwarded. Example: 30 arrives and
      ' DataReceived reports 70, while the two length values pass through unchanged.
      RaiseEvent DataReceived(100 - nPercentProgress, LeftToTransfer, nTotalLength)
   End Sub

   'Menus
   Private Sub mnscroll_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnscroll.Click
      ' The menu toggles its own check mark first, and that value drives the ScrollBars property.
      ' SetScrollDisplay then reapplies visibility and sizes at once.
      mnscroll.Checked = Not mnscroll.Checked
      ScrollBars = mnscroll.Checked
      SetScrollDisplay()
      RaiseEvent ClickMenu(ViewerMenuEntry.viewmnScroll)
   End Sub

   Private Sub mnZoom100_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnzoom100.Click
      ' Choosing the zoom mode that is already checked does not apply it again, but ClickMenu is
      ' still raised.
      If Not mnzoom100.Checked Then SetZoom100()
      RaiseEvent ClickMenu(ViewerMenuEntry.viewmnZOOM_100)
   End Sub

   Private Sub mnzoomfit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnzoomfit.Click
      If Not mnzoomfit.Checked Then SetZoomFitViewer()
      RaiseEvent ClickMenu(ViewerMenuEntry.viewmnZoomfit)
   End Sub
   Private Sub mnZoomin_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnZoomin.Click
      Call ZoomIN()
      RaiseEvent ClickMenu(ViewerMenuEntry.viewmnzoomin)
   End Sub

   Private Sub mnzoomout_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnzoomout.Click
      Call ZoomOUT()
      RaiseEvent ClickMenu(ViewerMenuEntry.viewmnzoomout)
   End Sub

   Private Sub mn180_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mn180.Click
      Call Rotate(RotateFlipType.Rotate180FlipNone)
      RaiseEvent ClickMenu(ViewerMenuEntry.viewmn180)
   End Sub

   Private Sub mn180Flipx_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mn180Flipx.Click
      Call Rotate(RotateFlipType.Rotate180FlipX)
      RaiseEvent ClickMenu(ViewerMenuEntry.viewmn180flipx)
   End Sub

   Private Sub mn270_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mn270.Click
      Call Rotate(RotateFlipType.Rotate270FlipNone)
      RaiseEvent ClickMenu(ViewerMenuEntry.viewmn270)

   End Sub

   Private Sub mn270FlipX_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mn270FlipX.Click
      Call Rotate(RotateFlipType.Rotate270FlipX)
      RaiseEvent ClickMenu(ViewerMenuEntry.viewmn270flipx)
   End Sub

   Private Sub mn90_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mn90.Click
      Call Rotate(RotateFlipType.Rotate90FlipNone)
      RaiseEvent ClickMenu(ViewerMenuEntry.viewmn90)
   End Sub

   Private Sub mn90flipx_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mn90flipx.Click
      Call Rotate(RotateFlipType.Rotate90FlipX)
      RaiseEvent ClickMenu(ViewerMenuEntry.viewmn90flipx)
   End Sub
   Private Sub mnareaselection_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnareaselection.Click
      MouseMode = ViewerMouseMode.MouseModeAreaSelection
      RaiseEvent ClickMenu(ViewerMenuEntry.mnareaselection)
   End Sub

   Private Sub mnautomatic_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnautomatic.Click
      ' Writes the field directly instead of going through the property, so RefreshControl(0) is
      ' needed to repaint with the new setting.
      m_DisplayQualityAuto = Not m_DisplayQualityAuto
      Call RefreshControl(0)
      RaiseEvent ClickMenu(ViewerMenuEntry.mnautomatic)
   End Sub

   Private Sub mnautozoom_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnautozoom.Click
      MouseMode = ViewerMouseMode.MouseModeAreaZooming
      RaiseEvent ClickMenu(ViewerMenuEntry.mnautozoom)
   End Sub

   Private Sub mnclipboard_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnclipboard.Click
      Dim lHeight As Integer, lLeft As Integer, lTop As Integer, lWidth As Integer
      ' With a selection present, only that area is copied, converted to document coordinates
      ' first. Without one, the whole image is copied.
      If IsRect() Then
         GetRectCoordinatesOnDocument(lLeft, lTop, lWidth, lHeight)
         CopyRegionToClipboard(lLeft, lTop, lWidth, lHeight)
      Else
         CopyToClipboard()
      End If
      RaiseEvent ClickMenu(ViewerMenuEntry.viewmnCopyToClipboard)
   End Sub

   Private Sub mnfirstframe_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnfirstframe.Click
      DisplayFirstPage()
      RaiseEvent ClickMenu(ViewerMenuEntry.viewmnFirstFrame)
   End Sub

   Private Sub mnflipx_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnflipx.Click
      Call Rotate(RotateFlipType.RotateNoneFlipX)
      RaiseEvent ClickMenu(ViewerMenuEntry.viewmnFlipX)
   End Sub

   Private Sub mnhandcursor_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnhandcursor.Click
      MouseMode = ViewerMouseMode.MouseModePan
      RaiseEvent ClickMenu(ViewerMenuEntry.mnhandcursor)
   End Sub

   Private Sub mnlastframe_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnlastframe.Click
      DisplayLastPage()
      RaiseEvent ClickMenu(ViewerMenuEntry.viewmnLastFrame)
   End Sub

   Private Sub mnnextframe_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnnextframe.Click
      DisplayNextPage()
      RaiseEvent ClickMenu(ViewerMenuEntry.viewmnNextFrame)
   End Sub
   Private Sub mnPlaygif_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnplaygif.Click
      GifPlay()
      RaiseEvent ClickMenu(ViewerMenuEntry.viewmnPlaygif)
   End Sub

   Private Sub mnpreviousframe_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnpreviousframe.Click
      DisplayPreviousPage()
      RaiseEvent ClickMenu(ViewerMenuEntry.viewmnPreviousFrame)
   End Sub

   Private Sub mnqualitybicubic_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnqualitybicubic.Click
      ' Automatic quality is turned off first so that the fixed quality chosen here takes effect.
      Me.DisplayQualityAuto = False
      Me.DisplayQuality = DisplayQuality.DisplayQualityBicubic
      RaiseEvent ClickMenu(ViewerMenuEntry.mnQualitycubic)
   End Sub

   Private Sub mnqualitybicubichq_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnqualitybicubichq.Click
      Me.DisplayQualityAuto = False
      Me.DisplayQuality = DisplayQuality.DisplayQualityBicubicHQ
      RaiseEvent ClickMenu(ViewerMenuEntry.mnQualityBicubicHQ)
   End Sub

   Private Sub mnqualitybilinear_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnqualitybilinear.Click
      Me.DisplayQualityAuto = False
      Me.DisplayQuality = DisplayQuality.DisplayQualityBilinear
      RaiseEvent ClickMenu(ViewerMenuEntry.mnQualityBilinear)
   End Sub


   Private Sub mnqualitybilinearhq_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnqualitybilinearhq.Click
      Me.DisplayQualityAuto = False
      Me.DisplayQuality = DisplayQuality.DisplayQualityBilinearHQ
      RaiseEvent ClickMenu(ViewerMenuEntry.mnQualityBilinearHQ)
   End Sub

   Private Sub mnqualitylow_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnqualitylow.Click
      Me.DisplayQualityAuto = False
      Me.DisplayQuality = DisplayQuality.DisplayQualityLow
      RaiseEvent ClickMenu(ViewerMenuEntry.mnQualityLow)
   End Sub

   Private Sub mnstandard_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnstandard.Click
      MouseMode = ViewerMouseMode.MouseModeDefault
      RaiseEvent ClickMenu(ViewerMenuEntry.mnstandard)
   End Sub

   Private Sub mnstopgif_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnstopgif.Click
      GifStop()
      RaiseEvent ClickMenu(ViewerMenuEntry.viewmnStopgif)
   End Sub

   Private Sub mnzoomrect_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnzoomrect.Click
      ZoomRect()
      RaiseEvent ClickMenu(ViewerMenuEntry.viewmnZoomrect)

   End Sub

   Private Sub mnzoomviewer_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnzoomviewer.Click
      If Not mnzoomviewer.Checked Then SetZoomViewer()
      RaiseEvent ClickMenu(ViewerMenuEntry.viewmnZoomViewer)
   End Sub

   Private Sub mnZoomwidth_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnZoomwidth.Click
      If Not mnZoomwidth.Checked Then SetZoomWidthViewer()
      RaiseEvent ClickMenu(ViewerMenuEntry.viewmnZoomwid)
   End Sub
   Private Sub mnZoomheight_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnZoomheight.Click
      If Not mnZoomheight.Checked Then SetZoomHeightViewer()
      RaiseEvent ClickMenu(ViewerMenuEntry.viewmnZoomheight)
   End Sub


   'events
   Private Sub GdViewer_Click(sender As Object, e As EventArgs)
   End Sub

   Private Sub GdViewer_DoubleClick(sender As Object, e As EventArgs)
   End Sub

   Private Sub GdViewer_MouseUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs)
      ' Integer division maps the MouseButtons flags to small codes: Left gives 1, Right gives 2,
      ' Middle gives 4. ModifierKeys maps the same way: Shift gives 1, Control 2, Alt 4.
      Dim Button As Integer = eventArgs.Button \ &H100000
      Dim Shift As Integer = System.Windows.Forms.Control.ModifierKeys \ &H10000
      Dim X As Integer = eventArgs.X
      Dim Y As Integer = eventArgs.Y

      ' m_NativeImage is 0 when no image is loaded. In that case only the auto-browsing lock below
      ' is released.
      If Not m_NativeImage = 0 Then
         If Not m_HasCustomCursor Then
            ' Ending a pan turns the grabbed cursor set in MouseDown back into the open hand.
            If m_MouseMode = ViewerMouseMode.MouseModePan Then Me.Cursor = New Cursor(New MemoryStream(My.Resources.hand15_19))
         End If
         CalcMousePos(X, Y)
         If m_MouseMode = ViewerMouseMode.MouseModeAreaZooming Then
            ' m_LockRect is held True while ZoomRect and ClearRect run, and released after, so
            ' those two calls run with the selection rectangle locked.
            m_LockRect = True
            ZoomRect()
            ClearRect()
            m_LockRect = False
         End If
         ' Every drag state ends on release, whichever one was active. m_EditingRegion goes back
         ' to -1, so the next press can pick a region again.
         m_PaningImage = False
         m_EditingRect = False
         m_EditingRegion = -1
         m_DrawingRect = False
      End If

      ' This runs even without an image, so the auto-browsing lock never stays set past a button
      ' release.
      m_LockAutoBrowsing = False
   End Sub

   Private Sub GdViewer_MouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs)
      Dim Button As Integer = eventArgs.Button \ &H100000
      Dim Shift As Integer = System.Windows.Forms.Control.ModifierKeys \ &H10000
      Dim X As Integer = eventArgs.X
      Dim Y As Integer = eventArgs.Y

      Dim RegionEdited As Boolean = False
      If Not m_NativeImage = 0 Then
         ' The click point is kept after CalcMousePos and later serves as the anchor of a new
         ' rectangle.
         CalcMousePos(X, Y)
         m_PtXClick = X
         m_PtYClick = Y
         ' A press over a PDF link does nothing else here, so links take priority over every mouse
         ' mode.
         If Not m_MouseOverPdfLinkIdx = -1 Then Exit Sub
         ' The right button opens the context menu, if enabled, unless the right button is the one
         ' bound to the mouse mode. Any other button acts only when it matches the bound button.
         If Button = 2 And Not m_MouseButtonForMouseMode = MouseButton.MouseButtonRight Then
            If EnableMenu Then Call GdViewerContextMenu.Show(Me, New Point(X, Y))
         ElseIf Button = m_MouseButtonForMouseMode Then
            'test region
            If m_RegionsAreEditable Then
               Dim RegionWasEdited As Boolean = False, nReg As Integer
               ' Only regions on the current page are tested. The first hit becomes the edited and
               ' selected region. Once m_EditingRegion is set, any later region on the page, even
               ' one under the pointer, is deselected, so at most one stays selected. The control
               ' repaints only if a selection actually changed.
               For nReg = 0 To m_RegionCount - 1
                  If m_arRegion(nReg).Page = m_CurrentPage Then
                     If m_EditingRegion = -1 AndAlso IsOnRegion(X, Y, m_arRegion(nReg)) Then
                        RegionEdited = True
                        If Not m_arRegion(nReg).Selected Then
                           m_arRegion(nReg).Selected = True
                           RegionWasEdited = True
                        End If
                        m_EditingRegion = nReg
                     ElseIf m_arRegion(nReg).Selected Then
                        m_arRegion(nReg).Selected = False
                        RegionWasEdited = True
                     End If
                  End If
               Next
               If RegionWasEdited Then Me.Invalidate()
            End If

            If Not RegionEdited Then
               If m_MouseMode = ViewerMouseMode.MouseModeAreaSelection Or m_MouseMode = ViewerMouseMode.MouseModeAreaZooming Then
                  ' A new rectangle starts unless an editable rectangle was hit, in which case the
                  ' existing one is edited. A coordinate is taken only when the click lies inside
                  ' the displayed image on that axis. Outside, the matching Outside flag is set
                  ' and that edge keeps its old value.
                  If Not m_RectIsEditable Or Not IsOnRect(X, Y) Then
                     If m_PtXClick >= m_DisplayLeft And m_PtXClick <= m_DisplayLeft + m_DisplayWidth Then
                        m_OutsideRectX = False
                        m_Rectangle.Left = m_PtXClick
                     Else
                        m_OutsideRectX = True
                     End If

                     If m_PtYClick >= m_DisplayTop And m_PtYClick <= m_DisplayTop + m_DisplayHeight Then
                        m_Rectangle.Top = m_PtYClick
                        m_OutsideRectY = False
                     Else
                        m_OutsideRectY = True
                     End If
                     m_Rectangle.Width = 1
                     m_Rectangle.Height = 1
                     ' The new 1x1 rectangle always differs from what is on screen, so the repaint
                     ' is forced.
                     Call SaveRectState(True, False)
                     m_DrawingRect = True
                  Else
                     m_EditingRect = True
                  End If
               ElseIf m_MouseMode = ViewerMouseMode.MouseModePan Then
                  If Not m_HasCustomCursor Then Me.Cursor = New Cursor(New MemoryStream(My.Resources.Grabbed15_19))
                  m_PaningImage = True
               End If
            End If
         End If
      Else
         ' Without an image, a press only clears any leftover selection.
         Call ClearRect()
      End If
   End Sub

#End Region

End Class
