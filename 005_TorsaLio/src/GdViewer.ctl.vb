' Handles the viewer control's scrolling, layout, reset and menu state, and exposes its annotation
' API. RefreshControl is the central pass. It clamps the zoom with UpdateZoom and sizes the
' displayed image. It captures scroll fractions, rebuilds the ranges with SetScrollMaxValues,
' places the image, draws it and then syncs the menus. ReinitViewer clears per-image state and
' sets m_NeverScrollH/V, m_LastPdfZoom and m_BypassKeepImagePosition, which the next
' RefreshControl reads to decide alignment and PDF re-rendering. The public annotation members
' check for m_AnnotationManager and delegate to it or its AnnotationUnderLayer, and several of
' them report through m_Stat.
Option Strict Off
Option Explicit On

Partial Public Class GdViewer
    Inherits System.Windows.Forms.UserControl

#Region "Events"

#End Region

#Region "Misc."

    ''' <summary>
    ''' Redims the scrollbars and relatives properties, depending on the DisplayWidth and DisplayHeight properties
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetScrollMaxValues()

        ' Stays set through every ValueEx and MaximumEx write below and is lowered only at the end
        ' of this method.
        m_LockScrollEvents = True

        Dim nHScrollMax As Integer
        Dim nVScrollMax As Integer
        Dim nWMax As Integer

        ' if the displayed image is wider than the client area
        If m_DisplayWidth > ClientRectangle.Width Then
            ' Horizontal range is the overflow plus room for the vertical bar when bars are shown
            ' or forced. Example: display 1200, client 1000, vertical bar 17 gives 217.
            nWMax = CInt(m_DisplayWidth) - ClientRectangle.Width + CInt(IIf(m_ScrollBars Or m_ForceScrollBars, m_VScroll.Width, 0))
        Else
            ' The image fits horizontally, so the scroll position goes back to 0; it is written
            ' only when it differs.
            If m_HScroll.ValueEx <> 0 Then m_HScroll.ValueEx = 0
            nWMax = 0
        End If

        ' if the displayed image is higher than the client area
        If m_DisplayHeight > ClientRectangle.Height Then
            ' The horizontal bar's height is added only when a horizontal range exists or bars are
            ' forced. Example: display 900, client 800, bar 17 gives 117 when nWMax > 0, otherwise
            ' 100.
            If nWMax > 0 Or m_ForceScrollBars Then
                nVScrollMax = CInt(m_DisplayHeight) - ClientRectangle.Height + CInt(IIf(m_ScrollBars Or m_ForceScrollBars, m_HScroll.Height, 0))
            Else
                nVScrollMax = CInt(m_DisplayHeight) - ClientRectangle.Height
            End If
        Else
            If m_VScroll.ValueEx <> 0 Then m_VScroll.ValueEx = 0
            nVScrollMax = 0
        End If

        ' With no vertical range and no forced bars, the vertical bar's width is taken off the
        ' horizontal range. Example: 217 - 17 = 200.
        If nVScrollMax = 0 And nWMax > 0 Then
            nHScrollMax = nWMax - CInt(IIf(m_ForceScrollBars, 0, m_VScroll.Width))
        Else
            nHScrollMax = nWMax
        End If

        ' The visible part (the page less its scroll range) sizes each thumb.
        m_VScroll.ViewableEx = CInt(m_DisplayHeight) - nVScrollMax
        ' Example: display width 1200 with range 200 leaves 1000 viewable, the client width.
        m_HScroll.ViewableEx = CInt(m_DisplayWidth) - nHScrollMax
        ' sets viewer current scroll max value
        m_VScroll.MaximumEx = nVScrollMax
        ' verify if Scrollbar max value has successfully been taken in account
        If m_VScroll.MaximumEx <> nVScrollMax Then
            ' When the read-back differs, ValueEx is first brought down into the new range and
            ' MaximumEx is then written a second time.
            If m_VScroll.ValueEx > nVScrollMax Then m_VScroll.ValueEx = nVScrollMax
            m_VScroll.MaximumEx = nVScrollMax
        End If

        m_HScroll.MaximumEx = nHScrollMax
        ' verify if Scrollbar max value has successfully been taken in account
        If m_HScroll.MaximumEx <> nHScrollMax Then
            If m_HScroll.ValueEx > nHScrollMax Then m_HScroll.ValueEx = nHScrollMax
            m_HScroll.MaximumEx = nHScrollMax
        End If

        ' These flags are only ever set here; RefreshControl reads them to decide whether
        ' alignment percentages replace the captured scroll fractions.
        If nVScrollMax <= 0 Then m_NeverScrollV = True
        If nHScrollMax <= 0 Then m_NeverScrollH = True

        m_LockScrollEvents = False

    End Sub

    ''' <summary>
    ''' Picks the cursor for m_MouseMode, but leaves a custom cursor in place unless force is True.
    ''' The reference checks avoid reassigning an identical cursor, and the magnifier mode clears
    ''' the cursor entirely.
    ''' </summary>
    Friend Sub SetMousePointerNoAction(ByVal [force] As Boolean)

        If m_HasCustomCursor And [force] = False Then Exit Sub
        Select Case m_MouseMode

            Case ViewerMouseMode.MouseModeDefault
                If Cursor IsNot Cursors.Default Then Cursor = Cursors.Default

            Case ViewerMouseMode.MouseModeAreaSelection, ViewerMouseMode.MouseModeAreaZooming
                If Cursor IsNot Cursors.Cross Then Cursor = Cursors.Cross

            Case ViewerMouseMode.MouseModeMagnifier
                Cursor = Nothing

            Case ViewerMouseMode.MouseModePan
                If Cursor IsNot m_PanCursor Then Cursor = m_PanCursor

        End Select

    End Sub

    ''' <summary>
    ''' Reinits the viewer
    ''' <param name="bKeepImageDim">Whether image should keep its original dimensions</param>
    ''' <param name="NoClear">Whether image should not be cleared</param>
    ''' <param name="DontResetDocumentType">Whether reset of document type should be skipped</param>
    ''' <param name="DontResetScrollBars">If True, scrollbars max positions are not resetted</param>
    ''' <param name="DontResetCurrentPage">If True, current page value is preserved</param>
    ''' <param name="KeepRotation">If True, the current rotation value is preserved</param>
    ''' <remarks></remarks>
    Private Sub ReinitViewer(ByVal bKeepImageDim As Boolean, ByVal NoClear As Boolean, ByVal DontResetDocumentType As Boolean, ByVal DontResetScrollBars As Boolean, ByVal DontResetCurrentPage As Boolean, ByVal KeepRotation As Boolean, ByVal DontResetBypassKeepImagePosition As Boolean)

        ' Everything tied to the current image is torn down before any geometry is zeroed: pending
        ' HTTP display, link rectangles, the native image, the magnifier and the selection
        ' rectangle.
        DisplayFromHTTPStop()
        ' reinit HTTP image links array
        RectValues(m_RectangleLink, 0, 0, 0, 0, True)

        ' Rotation goes back to none unless the caller asked to keep it.
        If Not KeepRotation Then m_PageRotation = RotateFlipType.RotateNoneFlipNone

        CloseNativeImage()

        ' clear magnifier
        ClearMagnifier()

        ClearRect()

        ' A playing GIF is stopped and its timer disabled; both GIF menu items are then disabled
        ' regardless, and m_IsAnimatedGif is cleared further down.
        If m_GifIsPlaying Then
            GifStop()
            TmGifFire.Enabled = False
            mnstopgif.Enabled = False
            m_GifIsPlaying = False

        End If

        mnplaygif.Enabled = False
        mnstopgif.Enabled = False

        ' Page size, resolution, display rectangle and source rectangle are zeroed together so
        ' that no later layout mixes old and new image sizes; m_ResRatio returns to 1 rather than
        ' 0.
        If Not bKeepImageDim Then
            m_PageHeight = 0
            m_PageWidth = 0
            m_HorizontalResolution = 0
            m_VerticalResolution = 0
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

        ' Before must run first: it compares CurrentPage with m_PreviousPage, which
        ' AfterPageChanged then updates, raising PageChanged only when the page actually differs.
        If Not DontResetCurrentPage Then
            BeforePageChanged(0)
            AfterPageChanged(0)
        End If

        ' Setting this to False lets the next RefreshControl honour m_KeepDocumentPosition once;
        ' RefreshControl sets it back to True at its end.
        If Not DontResetBypassKeepImagePosition Then m_BypassKeepImagePosition = False

        If Not DontResetDocumentType Then
            m_DocumentType = DocumentType.DocumentTypeUnknown
        End If

        ' cancel keep rect
        m_KeepRect = False
        m_MouseX = 0
        m_MouseY = 0

        ' UpdateZoom clamps every new zoom between these two bounds, so each reinit restores the
        ' default range.
        m_ZoomMax = DEFAULT_ZOOM_MAX
        m_ZoomMin = DEFAULT_ZOOM_MIN

        ' A zero last PDF zoom makes the next RefreshControl treat any PDF zoom as changed and
        ' re-render. It also skips rescaling the custom zoom area, because that rescale divides by
        ' this value.
        m_LastPdfZoom = 0

        If Not m_HasCustomCursor Then Cursor = Cursors.Default

        ' RefreshControl sets m_RedrawPdfpage just before calling DisplayPage for a PDF zoom
        ' change; while it is set, scroll positions, ranges and flags are left untouched.
        If Not m_RedrawPdfpage Then
            ' Marking both axes as never scrolled makes the next RefreshControl apply
            ' m_DocumentAlignment when the image overflows.
            m_NeverScrollH = True
            m_NeverScrollV = True

            m_LockScrollEvents = True

            ' Scroll positions survive when the document position is kept; the horizontal one is
            ' also kept by m_KeepDocumentPositionH.
            If Not m_KeepDocumentPosition And m_VScroll.ValueEx <> 0 Then m_VScroll.ValueEx = 0

            If Not m_KeepDocumentPosition And m_HScroll.ValueEx <> 0 And Not m_KeepDocumentPositionH Then m_HScroll.ValueEx = 0

            ' Both ranges are zeroed whenever either one is nonzero and the position is not kept;
            ' bar visibility then falls back to the forced setting.
            If Not DontResetScrollBars Then
                If Not m_KeepDocumentPosition And m_VScroll.MaximumEx <> 0 Then
                    m_VScroll.MaximumEx = 0
                    m_HScroll.MaximumEx = 0
                End If
                If Not m_KeepDocumentPosition And m_HScroll.MaximumEx <> 0 Then
                    m_VScroll.MaximumEx = 0
                    m_HScroll.MaximumEx = 0

                End If
                m_VScroll.Visible = m_ForceScrollBars
                m_HScroll.Visible = m_ForceScrollBars

                SetupScrollPos()

                shCorner.Visible = False
            End If

            m_LockScrollEvents = False
        End If

        m_IsAnimatedGif = False
        m_ExternalImage = False
        m_ImageForPaintID = 0

        ' With NoClear the current content is only repainted, and not at all while the viewer is
        ' locked; otherwise Clear runs.
        If NoClear Then
            If Not m_LockViewer Then Invalidate()
        Else
            Clear()
        End If
        resetStatus()

        ' The cast to Object makes this a reference comparison, so the background is reassigned
        ' only when another image is in place.
        If DirectCast(BackgroundImage, Object) IsNot m_bgBitmap Then BackgroundImage = m_bgBitmap

    End Sub

    ''' <summary>
    ''' Records whether a selection rectangle exists and, if so, rewrites the rect fields through
    ''' GetRectCoordinatesOnDocument. It repaints when those fields changed or ForceInvalidate is
    ''' set, never while locked or when DontInvalidate is set.
    ''' </summary>
    Private Sub SaveRectState(ByVal ForceInvalidate As Boolean, ByVal DontInvalidate As Boolean)
        ' The four locals hold the rectangle as it was before the call, for the comparison below.
        Dim ll As Double = m_RectLeft
        Dim lt As Double = m_RectTop
        Dim lw As Double = m_RectWidth
        Dim lh As Double = m_RectHeight

        m_KeepRect = IsRect()

        If m_KeepRect Then
            GetRectCoordinatesOnDocument(m_RectLeft, m_RectTop, m_RectWidth, m_RectHeight, True)
        End If

        If (ll <> m_RectLeft Or lt <> m_RectTop Or lw <> m_RectWidth Or lh <> m_RectHeight Or ForceInvalidate) AndAlso (Not m_LockViewer And Not DontInvalidate) Then
            Invalidate()
        End If

    End Sub

    Private Sub SetGifTimerInterval(ByVal lInterval As Integer)
        TmGifFire.Interval = lInterval
    End Sub

    ''' <summary>
    ''' Syncs the scroll menu check with ScrollBars, then decides which bars are visible and how
    ''' long each one is.
    ''' </summary>
    Private Sub SetScrollDisplay()
        mnscroll.Checked = ScrollBars

        If Not m_ForceScrollBars Then
            ' Not binds looser than =, so this reads as: zoom mode is neither FitToViewer nor
            ' ToViewer. Only those two modes hide the bars outright.
            If Not m_ZoomMode = ViewerZoomMode.ZoomModeFitToViewer And m_ZoomMode <> ViewerZoomMode.ZoomModeToViewer Then
                ' if the horizontal scrollbar is needed
                If m_HScroll.MaximumEx > 0 Then
                    m_HScroll.Visible = ScrollBars
                Else
                    m_HScroll.Visible = False
                End If

                If m_VScroll.MaximumEx > 0 Then
                    m_VScroll.Visible = ScrollBars
                Else

                    m_VScroll.Visible = False

                End If

            Else
                ' Non scrollable Zoom and FitToViewer
                ' Scrollbars are always hidden
                m_NeverScrollV = True
                m_NeverScrollH = True

                m_VScroll.Visible = False
                m_HScroll.Visible = False

            End If
        Else
            ' Forced scrollbars
            ' Scrollbars are always visible
            m_VScroll.Visible = True
            m_HScroll.Visible = True

        End If
        ' Forcing scrollbars dimensions
        If Not m_HScroll.Visible Then
            ' Each bar spans the client edge, less the other bar's thickness when that one is
            ' visible, floored at 0. Example: client height 600, horizontal bar 17 gives 583.
            m_VScroll.Height = ClientRectangle.Height
        Else
            m_VScroll.Height = IIf(ClientRectangle.Height - m_HScroll.Height > 0, ClientRectangle.Height - m_HScroll.Height, 0)
        End If

        If Not m_VScroll.Visible Then
            m_HScroll.Width = ClientRectangle.Width
        Else
            m_HScroll.Width = IIf(ClientRectangle.Width - m_VScroll.Width > 0, ClientRectangle.Width - m_VScroll.Width, 0)
        End If

        ' The corner filler appears only when both bars meet.
        shCorner.Visible = m_HScroll.Visible And m_VScroll.Visible

    End Sub

    ''' <summary>
    ''' On a real page change, rotation is reset and annotations are reloaded for the new page
    ''' before m_PreviousPage is updated. Navigation items are then enabled from CurrentPage.
    ''' Example: page 1 of 5 enables next and last but disables previous and first.
    ''' </summary>
    Private Sub BeforePageChanged(ByVal Page As Integer)
        If CurrentPage <> m_PreviousPage Then
            m_PageRotation = RotateFlipType.RotateNoneFlipNone
            ReloadAnnotations_Internal()
        End If


        If PageCount > 1 Then
            mnnextframe.Enabled = (CurrentPage < PageCount)
            mnpreviousframe.Enabled = (CurrentPage > 1)
            mnlastframe.Enabled = (CurrentPage < PageCount)
            mnfirstframe.Enabled = (CurrentPage > 1)
        Else
            mnpreviousframe.Enabled = False
            mnnextframe.Enabled = False
            mnlastframe.Enabled = False
            mnfirstframe.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Records the new page and raises PageChanged once per actual change; the navigation menu gets
    ''' the same enablement as in BeforePageChanged.
    ''' </summary>
    Private Sub AfterPageChanged(ByVal Page As Integer)
        If CurrentPage <> m_PreviousPage Then
            m_PreviousPage = CurrentPage
            RaiseEvent PageChanged()
        End If


        If PageCount > 1 Then
            mnnextframe.Enabled = (CurrentPage < PageCount)
            mnpreviousframe.Enabled = (CurrentPage > 1)
            mnlastframe.Enabled = (CurrentPage < PageCount)
            mnfirstframe.Enabled = (CurrentPage > 1)
        Else
            mnpreviousframe.Enabled = False
            mnnextframe.Enabled = False
            mnlastframe.Enabled = False
            mnfirstframe.Enabled = False
        End If

    End Sub

    Private Sub UpdateZoom(ByVal NewZoom As Double)
        ' Clamps into [m_ZoomMin, m_ZoomMax]. Example: with bounds 0.5 and 4, a request of 10
        ' becomes 4 and 0.1 becomes 0.5.
        m_Zoom = Math.Max(Math.Min(NewZoom, m_ZoomMax), m_ZoomMin)
    End Sub

    ''' <summary>
    ''' Mirrors the current zoom mode, display quality, mouse mode and document type onto the
    ''' context menu's checked and enabled states.
    ''' </summary>
    Private Sub UpdateMenuOptions()


        mnzoom100.Checked = (m_ZoomMode = ViewerZoomMode.ZoomMode100)
        mnzoomfit.Checked = (m_ZoomMode = ViewerZoomMode.ZoomModeFitToViewer)
        mnZoomwidth.Checked = (m_ZoomMode = ViewerZoomMode.ZoomModeWidthViewer)
        mnZoomheight.Checked = (m_ZoomMode = ViewerZoomMode.ZoomModeHeightViewer)
        mnzoomviewer.Checked = (m_ZoomMode = ViewerZoomMode.ZoomModeToViewer)
        mnautomatic.Checked = m_DisplayQualityAuto

        ' Manual quality choices are disabled while automatic quality is on, but their checks
        ' still show m_DisplayQuality.
        mnqualitylow.Enabled = Not (m_DisplayQualityAuto)
        mnqualitybilinear.Enabled = Not (m_DisplayQualityAuto)
        mnqualitybicubic.Enabled = Not (m_DisplayQualityAuto)
        mnqualitybilinearhq.Enabled = Not (m_DisplayQualityAuto)
        mnqualitybicubichq.Enabled = Not (m_DisplayQualityAuto)

        mnqualitylow.Checked = (m_DisplayQuality = TorsaLio.DisplayQuality.DisplayQualityLow)
        mnqualitybilinear.Checked = (m_DisplayQuality = TorsaLio.DisplayQuality.DisplayQualityBilinear)
        mnqualitybicubic.Checked = (m_DisplayQuality = TorsaLio.DisplayQuality.DisplayQualityBicubic)
        mnqualitybilinearhq.Checked = (m_DisplayQuality = TorsaLio.DisplayQuality.DisplayQualityBilinearHQ)
        mnqualitybicubichq.Checked = (m_DisplayQuality = TorsaLio.DisplayQuality.DisplayQualityBicubicHQ)

        Select Case m_MouseMode

            Case ViewerMouseMode.MouseModeDefault
                mnautozoom.Checked = False
                mnMagnifier.Checked = False

                mnhandcursor.Checked = False

                mnstandard.Checked = True
                mnareaselection.Checked = False
            Case ViewerMouseMode.MouseModeAreaSelection
                mnautozoom.Checked = False
                mnMagnifier.Checked = False

                mnhandcursor.Checked = False
                mnstandard.Checked = False

                mnareaselection.Checked = True
            Case ViewerMouseMode.MouseModePan
                mnautozoom.Checked = False
                mnMagnifier.Checked = False

                mnhandcursor.Checked = True
                mnstandard.Checked = False
                mnareaselection.Checked = False
            Case ViewerMouseMode.MouseModeAreaZooming
                mnautozoom.Checked = True
                mnMagnifier.Checked = False

                mnhandcursor.Checked = False
                mnstandard.Checked = False
                mnareaselection.Checked = False
            Case ViewerMouseMode.MouseModeMagnifier
                mnautozoom.Checked = False
                mnMagnifier.Checked = True

                mnhandcursor.Checked = False
                mnstandard.Checked = False
                mnareaselection.Checked = False
        End Select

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

        ' These run after the Select, so for any document type, listed or not, rotation and
        ' clipboard stay enabled unless it is a metafile.
        mnRotation.Enabled = Not (m_DocumentType = DocumentType.DocumentTypeMetaFile)
        mnclipboard.Enabled = Not (m_DocumentType = DocumentType.DocumentTypeMetaFile)

    End Sub

#End Region

#Region "Internal helpers"

    ''' <summary>
    ''' Lays out and draws the image at the current zoom; an nImageRef of 0 means the viewer's own
    ''' image.
    ''' </summary>
    Private Sub RefreshControl(Optional ByVal nImageRef As Integer = 0)
        Dim nH, nW As Integer

        Dim ZoomChangeNotified As Boolean = False

        ' PDF refresh management
        m_AskQualityHQ = False

        ' A cloned native image, when present, is drawn in place of the original native image.
        If nImageRef = 0 Then
            If m_ClonedNativeImage = 0 Then
                nImageRef = m_NativeImage
            Else
                nImageRef = m_ClonedNativeImage
            End If
        End If
        GetClientSize(nW, nH)

        ' With an empty client area no layout or drawing happens, only the menu update and flag
        ' cleanup at the end.
        If (nH > 0) And (nW > 0) Then

            Dim zoomval As Double
            Dim HPercent, VPercent As Double


            ' The next zoom comes from CalcNextZoom and is clamped by UpdateZoom before any use.
            zoomval = CalcNextZoom()

            UpdateZoom(zoomval)

            ' A PDF at a new zoom is re-rendered via DisplayPage and this pass returns at once.
            ' The custom zoom area is scaled by the zoom ratio. Example: left 200 at zoom 1
            ' becomes 400 at zoom 2.
            If (m_DocumentType = DocumentType.DocumentTypePDF) AndAlso (m_LastPdfZoom <> m_Zoom) Then

                m_RedrawPdfpage = True

                If m_LastPdfZoom > 0 Then
                    m_CustomAreaZoomLeft = CType(m_CustomAreaZoomLeft / m_LastPdfZoom * m_Zoom, Integer)
                    m_CustomAreaZoomTop = CType(m_CustomAreaZoomTop / m_LastPdfZoom * m_Zoom, Integer)
                End If

                DisplayPage(CurrentPage, True, True)

                Exit Sub
            End If


            ' A changed zoom raises BeforeZoomChange with m_OnZoomChange set. If a handler alters
            ' m_Zoom, this pass stops, leaving layout to whatever that change triggers.
            If (m_LastZoom <> m_Zoom) Then

                If m_DocumentType = DocumentType.DocumentTypePDF Then
                    ClearRect()
                End If

                ZoomChangeNotified = True
                m_OnZoomChange = True
                Dim OldZoom As Double = m_Zoom
                RaiseEvent BeforeZoomChange()
                If OldZoom <> m_Zoom Then
                    ' zoom changed by the event handler: exiting sub
                    Exit Sub
                End If
            End If

            ' Recorded only after the event passed, so a later call with the same zoom raises no
            ' further BeforeZoomChange.
            m_LastZoom = m_Zoom

            ' Display width is the page width scaled by the canvas zoom, and height follows from
            ' the page ratio. Example: page width 1000 at zoom 0.5 gives 500, and a ratio of 0.75
            ' gives 666.67. In ZoomModeToViewer both keep their earlier values.
            If m_ZoomMode <> ViewerZoomMode.ZoomModeToViewer Then
                m_DisplayWidth = m_PageWidth * GetCanvasZoom()
                m_DisplayHeight = m_DisplayWidth / GetPageRatio()
            End If


            ' Scroll positions are captured as fractions before the ranges are rebuilt, so the
            ' view keeps its relative place. Example: 50 of 200 gives 0.25, which becomes 100 on a
            ' new range of 400.
            If m_VScroll.MaximumEx > 0 Then
                VPercent = m_VScroll.ValueEx / m_VScroll.MaximumEx
            Else
                VPercent = 0
            End If

            If m_HScroll.MaximumEx > 0 Then
                HPercent = m_HScroll.ValueEx / m_HScroll.MaximumEx
            Else
                HPercent = 0
            End If

            SetScrollMaxValues()

            m_LockScrollEvents = True

            ' Zooming on an area puts the area's origin at the top-left by using negative offsets,
            ' clamped between the negated range and 0. Example: area left 300 at zoom 2 gives
            ' -600, clamped to -500 when the range is 500.
            If m_ZoomOnArea Then

                m_DisplayLeft = -m_CustomAreaZoomLeft * GetCanvasZoom()
                m_DisplayTop = -m_CustomAreaZoomTop * GetCanvasZoom()

                If m_DisplayLeft < -m_HScroll.MaximumEx Then
                    m_DisplayLeft = -m_HScroll.MaximumEx
                ElseIf m_DisplayLeft > 0 Then
                    m_DisplayLeft = 0
                End If


                If m_DisplayTop < -m_VScroll.MaximumEx Then
                    m_DisplayTop = -m_VScroll.MaximumEx
                ElseIf m_DisplayTop > 0 Then
                    m_DisplayTop = 0
                End If

                m_HScroll.ValueEx = CType(-m_DisplayLeft, Integer)
                m_VScroll.ValueEx = CType(-m_DisplayTop, Integer)

                ' Both axes now count as scrolled, so later refreshes keep this position instead
                ' of reapplying alignment.
                m_NeverScrollV = False
                m_NeverScrollH = False

            End If

            ' With scroll bars on, the usable size shrinks by each bar's thickness when that bar
            ' has a range or bars are forced; otherwise GetClientSize's values stand.
            If m_ScrollBars Then
                If (m_HScroll.MaximumEx > 0) Or (m_ForceScrollBars) Then
                    nH = ClientRectangle.Height - m_HScroll.Height
                Else
                    nH = ClientRectangle.Height
                End If
                If (m_VScroll.MaximumEx > 0) Or (m_ForceScrollBars) Then
                    nW = ClientRectangle.Width - m_VScroll.Width
                Else
                    nW = ClientRectangle.Width
                End If
            End If

            ' Horizontal placement

            ' (nw - m_DisplayWidth) = left band
            If m_DisplayWidth <= nW Then
                ' When the image fits, it is placed within the leftover band. Example: nW 800 and
                ' width 600 give left 200 for right positions, 100 for centre and 0 for left.
                Select Case m_DocumentPosition

                    Case ViewerDocumentPosition.DocumentPositionMiddleRight, ViewerDocumentPosition.DocumentPositionTopRight, ViewerDocumentPosition.DocumentPositionBottomRight
                        m_DisplayLeft = nW - m_DisplayWidth

                    Case ViewerDocumentPosition.DocumentPositionMiddleCenter, ViewerDocumentPosition.DocumentPositionTopCenter, ViewerDocumentPosition.DocumentPositionBottomCenter
                        m_DisplayLeft = (nW - m_DisplayWidth) / 2

                    Case ViewerDocumentPosition.DocumentPositionMiddleLeft, ViewerDocumentPosition.DocumentPositionTopLeft, ViewerDocumentPosition.DocumentPositionBottomLeft
                        m_DisplayLeft = 0
                End Select
            Else

                ' if ZoomOnArea is defined then left position is already defined thanks CustomAreacoordinates
                If Not m_ZoomOnArea Then
                    ' focus on the center of the page only if keepScrollBarPos is not specified
                    If ((m_NeverScrollH And Not (m_KeepDocumentPosition And Not m_BypassKeepImagePosition)) And Not m_KeepDocumentPositionH) Or m_DocumentNeverLoaded Then
                        ' Alignment replaces the captured fraction only on a first load or when
                        ' the axis was never scrolled and keeping the position does not apply.
                        Select Case m_DocumentAlignment

                            Case ViewerDocumentAlignment.DocumentAlignmentMiddleRight, ViewerDocumentAlignment.DocumentAlignmentTopRight, ViewerDocumentAlignment.DocumentAlignmentBottomRight
                                HPercent = 1

                            Case ViewerDocumentAlignment.DocumentAlignmentMiddleCenter, ViewerDocumentAlignment.DocumentAlignmentTopCenter, ViewerDocumentAlignment.DocumentAlignmentBottomCenter
                                HPercent = 0.5

                            Case ViewerDocumentAlignment.DocumentAlignmentMiddleLeft, ViewerDocumentAlignment.DocumentAlignmentTopLeft, ViewerDocumentAlignment.DocumentAlignmentBottomLeft
                                HPercent = 0
                        End Select
                    End If

                    ' The offset is the negated scroll value. Example: range 400 at 0.5 gives
                    ' value 200 and left -200.
                    m_HScroll.ValueEx = CType(m_HScroll.MaximumEx * HPercent, Integer)
                    m_DisplayLeft = -m_HScroll.ValueEx
                End If

                ' While the position is kept, the axis is marked as scrolled so the next refresh
                ' reuses the captured fraction.
                If m_KeepDocumentPosition And Not m_BypassKeepImagePosition Then m_NeverScrollH = False

            End If

            ' Vertical placement

            ' (nH - m_DisplayHeight) = top band
            If m_DisplayHeight <= nH Then
                ' Same banding vertically. Example: nH 600 and height 400 give top 0, 100 or 200
                ' for top, middle or bottom.
                Select Case m_DocumentPosition

                    Case ViewerDocumentPosition.DocumentPositionTopLeft, ViewerDocumentPosition.DocumentPositionTopRight, ViewerDocumentPosition.DocumentPositionTopCenter
                        m_DisplayTop = 0

                    Case ViewerDocumentPosition.DocumentPositionMiddleLeft, ViewerDocumentPosition.DocumentPositionMiddleRight, ViewerDocumentPosition.DocumentPositionMiddleCenter
                        m_DisplayTop = (nH - m_DisplayHeight) / 2

                    Case ViewerDocumentPosition.DocumentPositionBottomLeft, ViewerDocumentPosition.DocumentPositionBottomRight, ViewerDocumentPosition.DocumentPositionBottomCenter
                        m_DisplayTop = nH - m_DisplayHeight

                End Select
            Else

                If Not m_ZoomOnArea Then
                    ' focus on the center of the page if keepscrollbarpos is missing or just bypassed by user scroll
                    If ((m_NeverScrollV And Not (m_KeepDocumentPosition And Not m_BypassKeepImagePosition)) Or m_DocumentNeverLoaded) Then

                        ' Vertical alignment only ever replaces VPercent under the condition
                        ' above; otherwise the fraction captured before SetScrollMaxValues is
                        ' reused.
                        Select Case m_DocumentAlignment

                            Case ViewerDocumentAlignment.DocumentAlignmentTopLeft, ViewerDocumentAlignment.DocumentAlignmentTopRight, ViewerDocumentAlignment.DocumentAlignmentTopCenter
                                VPercent = 0

                            Case ViewerDocumentAlignment.DocumentAlignmentMiddleLeft, ViewerDocumentAlignment.DocumentAlignmentMiddleRight, ViewerDocumentAlignment.DocumentAlignmentMiddleCenter
                                VPercent = 0.5

                            Case ViewerDocumentAlignment.DocumentAlignmentBottomLeft, ViewerDocumentAlignment.DocumentAlignmentBottomRight, ViewerDocumentAlignment.DocumentAlignmentBottomCenter
                                VPercent = 1

                        End Select
                    End If
                    ' Example: range 300 at 1 gives value 300 and top -300, showing the bottom of
                    ' the page.
                    m_VScroll.ValueEx = CType(m_VScroll.MaximumEx * VPercent, Integer)
                    m_DisplayTop = -m_VScroll.ValueEx


                End If

                If m_KeepDocumentPosition And Not m_BypassKeepImagePosition Then m_NeverScrollV = False
            End If

            ' Drawing happens only for a real image reference. AfterZoomChange is raised after
            ' drawing and only on the pass that raised BeforeZoomChange.
            If nImageRef <> 0 Then
                DisplayImage(nImageRef, False)
                If ZoomChangeNotified Then
                    m_OnZoomChange = False
                    RaiseEvent AfterZoomChange()
                End If
                SetMousePointerNoAction(False)
            End If

        End If

        ' Menus are synced and the PDF, zoom-area and lock flags cleared on every pass that gets
        ' this far, whether or not anything was drawn.
        UpdateMenuOptions()
        m_RedrawPdfpage = False
        m_ZoomOnArea = False
        m_LockScrollEvents = False
        ' After the first refresh following ReinitViewer, this flag stops m_KeepDocumentPosition
        ' from blocking the alignment. ReinitViewer sets it back to False unless told to keep it.
        m_BypassKeepImagePosition = True

        ' Until a document of known type has been refreshed, alignment is applied on every pass
        ' regardless of kept positions.
        If m_DocumentType <> DocumentType.DocumentTypeUnknown Then m_DocumentNeverLoaded = False

    End Sub

#End Region

#Region "Event proxies"

    ''' <summary>
    ''' A new background colour needs a full redraw to take effect.
    ''' </summary>
    Private Sub GdViewer_BackColorChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.BackColorChanged
        Redraw_Internal(False)
    End Sub

    ''' <summary>
    ''' These handlers re-raise m_AnnotationManager's forwarded events as the control's own events,
    ''' passing the annotation index unchanged.
    ''' </summary>
    Private Sub Annotation_Selected(ByVal Idx As Integer) Handles m_AnnotationManager.AnnotationSelected_Forward
        RaiseEvent AnnotationSelected(Idx)
    End Sub

    Private Sub Annotations_AllAnnotationsDeleted() Handles m_AnnotationManager.AllAnnotationsDeleted_Forward
        RaiseEvent AllAnnotationsDeleted()
    End Sub

    Private Sub Annotation_Clicked(ByVal Idx As Integer) Handles m_AnnotationManager.AnnotationClicked_Forward
        RaiseEvent AnnotationClicked(Idx)
    End Sub

    Private Sub Annotation_AnnotationAddedByUser(ByVal Idx As Integer) Handles m_AnnotationManager.AnnotationAddedByUser_Forward
        RaiseEvent AnnotationAddedByUser(Idx)
    End Sub

    Private Sub Annotation_BeforeAnnotationAddedByUser(ByVal Idx As Integer) Handles m_AnnotationManager.BeforeAnnotationAddedByUser_Forward
        RaiseEvent BeforeAnnotationAddedByUser(Idx)
    End Sub

    Private Sub Annotation_Moved(ByVal Idx As Integer) Handles m_AnnotationManager.AnnotationMoved_Forward
        RaiseEvent AnnotationMoved(Idx)
    End Sub

    Private Sub Annotation_Rotated(ByVal Idx As Integer) Handles m_AnnotationManager.AnnotationRotated_Forward
        RaiseEvent AnnotationRotated(Idx)
    End Sub

    Private Sub Annotation_Resized(ByVal Idx As Integer) Handles m_AnnotationManager.AnnotationResized_Forward
        RaiseEvent AnnotationResized(Idx)
    End Sub

    Private Sub Annotation_AnnotationStartEditingText(ByVal Idx As Integer) Handles m_AnnotationManager.AnnotationStartEditingText_Forward
        RaiseEvent AnnotationStartEditingText(Idx)
    End Sub

    Private Sub Annotation_AnnotationEndEditingText(ByVal Idx As Integer) Handles m_AnnotationManager.AnnotationEndEditingText_Forward
        RaiseEvent AnnotationEndEditingText(Idx)
    End Sub

#End Region

#Region "Annotations"

    ''' <summary>
    ''' Gets the amount of annotations in cache
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAnnotationCount() As Integer
        ' Returns 0 when no annotation manager exists.
        CheckLicenseAnnot(True)
        If Not m_AnnotationManager Is Nothing Then Return m_AnnotationManager.GetAnnotationCount()

        Return 0

    End Function


    ''' <summary>
    ''' Gets a clone of an annotation
    ''' </summary>
    ''' <param name="AnnotationIdx">Annotation's index in cache</param>
    ''' <returns></returns>
    ''' <remarks>You need to use the SaveAnnotationToPage function to save back the annotation changes to the document cache</remarks>
    Public Function GetAnnotationFromIdx(ByVal AnnotationIdx As Integer) As Annotation
        ' Returns Nothing both without a manager and for an index outside 0 to count - 1; the
        ' license check runs only in the other annotation members.
        If Not m_AnnotationManager Is Nothing Then

            If AnnotationIdx >= 0 And AnnotationIdx < m_AnnotationManager.GetAnnotationCount Then
                Return m_AnnotationManager.GetAnnotationFromIdx(AnnotationIdx)
            Else
                Return Nothing
            End If

        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Deletes an annotation from cache
    ''' </summary>
    ''' <param name="AnnotationIdx">Annotation's index in cache</param>
    ''' <remarks></remarks>
    Public Sub DeleteAnnotation(ByVal AnnotationIdx As Integer)
        ' Does nothing without a manager; otherwise the index goes to the manager as given.
        CheckLicenseAnnot(True)
        If Not m_AnnotationManager Is Nothing Then m_AnnotationManager.DeleteAnnotation(AnnotationIdx)
    End Sub

    ''' <summary>
    ''' Returns the index of the annotation that is actually selected
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSelectedAnnotationIdx() As Integer
        CheckLicenseAnnot(True)
        ' Returns -1 when no manager exists.
        If Not m_AnnotationManager Is Nothing Then Return m_AnnotationManager.AnnotationUnderLayer.GetSelectedAnnotationIdx()
        Return -1
    End Function

    ''' <summary>
    ''' Selects an annotation in cache (be sure edition mode is turned on)
    ''' </summary>
    ''' <param name="AnnotationIdx">Annotation's index in cache</param>
    ''' <remarks></remarks>
    Public Function SelectAnnotation(ByVal AnnotationIdx As Integer) As TorreZoStatus
        ' The result is kept in m_Stat as well as returned; the status is Aborted without a
        ' manager.
        CheckLicenseAnnot(True)
        If Not m_AnnotationManager Is Nothing Then

            m_Stat = m_AnnotationManager.AnnotationUnderLayer.SelectAnnotation(AnnotationIdx)
        Else
            m_Stat = TorreZoStatus.Aborted
        End If
        Return m_Stat

    End Function

    ''' <summary>
    ''' Turns on / off interactive annotation editor
    ''' </summary>
    ''' <param name="EditorMode">To be set:True for editor on, False for editor off</param>
    ''' <remarks></remarks>
    Public Sub SetAnnotationEditorMode(ByVal EditorMode As Boolean)
        ' The mode is stored even without a manager, and a redraw happens only when the layer's
        ' mode actually changes.
        m_AnnotationEditorMode = EditorMode
        If Not m_AnnotationManager Is Nothing Then
            If m_AnnotationManager.AnnotationUnderLayer.EditorMode <> m_AnnotationEditorMode Then
                m_AnnotationManager.AnnotationUnderLayer.EditorMode = m_AnnotationEditorMode
                Redraw_Internal(False)
            End If
        Else
            m_Stat = TorreZoStatus.Aborted
        End If

    End Sub

    ''' <summary>
    ''' Cancels the last interactive annotation add
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CancelLastAnnotInteractiveAdd()
        ' Cancelling applies only while the editor mode is on; otherwise the status becomes
        ' Aborted.
        If m_AnnotationManager IsNot Nothing AndAlso m_AnnotationManager.AnnotationUnderLayer.EditorMode Then
            m_AnnotationManager.AnnotationUnderLayer.CancelLastInteractiveAdd()
        Else
            m_Stat = TorreZoStatus.Aborted
        End If
    End Sub

    ''' <summary>
    ''' Checks the license and hands an interactive add on to the annotation layer; -1 without a manager
    ''' </summary>
    Private Function StartInteractiveAdd(ByVal Start As Func(Of cAnnotationUnderLayer, Integer)) As Integer
        ' Shared by every interactive add below: each passes a lambda that is run on the
        ' annotation layer only when a manager exists; otherwise the status becomes Aborted and
        ' the result is -1.
        CheckLicenseAnnot(True)
        If Not m_AnnotationManager Is Nothing Then Return Start(m_AnnotationManager.AnnotationUnderLayer)
        m_Stat = TorreZoStatus.Aborted
        Return -1
    End Function

    ''' <summary>
    ''' Starts a line annotation add with the mouse; returns its index in cache
    ''' </summary>
    Public Function AddLineAnnotInteractive(ByVal BorderColor As Color, ByVal BorderWidth As Single, ByVal StartCap As Drawing2D.LineCap, ByVal EndCap As Drawing2D.LineCap, ByVal Opacity As Single) As Integer
        ' The lambda captures the parameters; the layer's own add method runs only inside
        ' StartInteractiveAdd.
        Return StartInteractiveAdd(Function(Layer) Layer.AddLineAnnotInteractive(BorderColor, BorderWidth, StartCap, EndCap, Opacity))
    End Function

    ''' <summary>
    ''' Starts a ruler annotation add with the mouse; returns its index in cache
    ''' </summary>
    Public Function AddRulerAnnotInteractive(ByVal BorderColor As Color, ByVal BorderWidth As Single, ByVal Opacity As Single, ByVal MeasurementUnit As Annotation.UnitMode) As Integer
        Return StartInteractiveAdd(Function(Layer) Layer.AddRulerAnnotInteractive(BorderColor, BorderWidth, Opacity, MeasurementUnit))
    End Function

    ''' <summary>
    ''' Starts a line arrow annotation add with the mouse; returns its index in cache
    ''' </summary>
    Public Function AddLineArrowAnnotInteractive(ByVal BorderColor As Color, ByVal BorderWidth As Single, ByVal ArrowWidth As Single, ByVal ArrowHeight As Single, ByVal ArrowFilled As Boolean, ByVal Opacity As Single) As Integer
        Return StartInteractiveAdd(Function(Layer) Layer.AddLineArrowAnnotInteractive(BorderColor, BorderWidth, ArrowWidth, ArrowHeight, ArrowFilled, Opacity))
    End Function

    ''' <summary>
    ''' Starts a free-hand annotation add with the mouse; returns its index in cache
    ''' </summary>
    Public Function AddFreeHandAnnotInteractive(ByVal BorderColor As Color, ByVal BorderWidth As Single, ByVal StartCap As Drawing2D.LineCap, ByVal EndCap As Drawing2D.LineCap, ByVal Opacity As Single) As Integer
        Return StartInteractiveAdd(Function(Layer) Layer.AddFreeHandAnnotInteractive(BorderColor, BorderWidth, StartCap, EndCap, Opacity))
    End Function

    ''' <summary>
    ''' Starts a free-hand highlighter annotation add with the mouse; returns its index in cache
    ''' </summary>
    Public Function AddFreeHandHighlighterAnnotInteractive(ByVal BorderColor As Color, ByVal BorderWidth As Single) As Integer
        Return StartInteractiveAdd(Function(Layer) Layer.AddFreeHandHighlighterAnnotInteractive(BorderColor, BorderWidth))
    End Function

    ''' <summary>
    ''' Starts a polygon annotation add with the mouse; returns its index in cache
    ''' </summary>
    Public Function AddPolygonAnnotInteractive(ByVal BorderColor As Color, ByVal BorderWidth As Single, ByVal BackColor As Color, ByVal Opacity As Single) As Integer
        Return StartInteractiveAdd(Function(Layer) Layer.AddPolygonAnnotInteractive(BorderColor, BorderWidth, BackColor, Opacity))
    End Function

    ''' <summary>
    ''' Starts a free-hand polygon annotation add with the mouse; returns its index in cache
    ''' </summary>
    Public Function AddFreeHandPolygonAnnotInteractive(ByVal BorderColor As Color, ByVal BorderWidth As Single, ByVal BackColor As Color, ByVal Opacity As Single) As Integer
        Return StartInteractiveAdd(Function(Layer) Layer.AddFreeHandPolygonAnnotInteractive(BorderColor, BorderWidth, BackColor, Opacity))
    End Function

    ''' <summary>
    ''' Starts a connected lines annotation add with the mouse; returns its index in cache
    ''' </summary>
    Public Function AddConnectedLinesAnnotInteractive(ByVal BorderColor As Color, ByVal BorderWidth As Single, ByVal Opacity As Single) As Integer
        Return StartInteractiveAdd(Function(Layer) Layer.AddConnectedLinesAnnotInteractive(BorderColor, BorderWidth, Opacity))
    End Function

    ''' <summary>
    ''' Starts a rectangle annotation add with the mouse; returns its index in cache
    ''' </summary>
    Public Function AddRectangleAnnotInteractive(ByVal Fill As Boolean, ByVal Stroke As Boolean, ByVal BackColor As Color, ByVal BorderColor As Color, ByVal BorderWidth As Single, ByVal Opacity As Single) As Integer
        Return StartInteractiveAdd(Function(Layer) Layer.AddRectangleAnnotInteractive(Fill, Stroke, BackColor, BorderColor, BorderWidth, Opacity))
    End Function

    ''' <summary>
    ''' Starts a rectangle highlighter annotation add with the mouse; returns its index in cache
    ''' </summary>
    Public Function AddRectangleHighlighterAnnotInteractive(ByVal BackColor As Color) As Integer
        Return StartInteractiveAdd(Function(Layer) Layer.AddRectangleHighlighterAnnotInteractive(BackColor))
    End Function

    ''' <summary>
    ''' Starts an ellipse annotation add with the mouse; returns its index in cache
    ''' </summary>
    Public Function AddEllipseAnnotInteractive(ByVal Fill As Boolean, ByVal Stroke As Boolean, ByVal BackColor As Color, ByVal BorderColor As Color, ByVal BorderWidth As Single, ByVal Opacity As Single) As Integer
        Return StartInteractiveAdd(Function(Layer) Layer.AddEllipseAnnotInteractive(Fill, Stroke, BackColor, BorderColor, BorderWidth, Opacity))
    End Function

    ''' <summary>
    ''' Starts an embedded image annotation add with the mouse; returns its index in cache
    ''' </summary>
    Public Function AddEmbeddedImageAnnotInteractive(ByVal Image As Bitmap, ByVal Stroke As Boolean, ByVal BorderColor As Color, ByVal BorderWidth As Single, ByVal Opacity As Single) As Integer
        ' The Bitmap reference is handed to the layer as passed.
        Return StartInteractiveAdd(Function(Layer) Layer.AddEmbeddedImageAnnotInteractive(Image, Stroke, BorderColor, BorderWidth, Opacity))
    End Function

    ''' <summary>
    ''' Starts a rubber stamp annotation add with the mouse; returns its index in cache
    ''' </summary>
    Public Function AddRubberStampAnnotInteractive(ByVal Text As String, ByVal ForeColor As Color, ByVal FontName As String, ByVal FontStyle As FontStyle, ByVal BorderColor As Color, ByVal BorderWidth As Single, ByVal Opacity As Single, ByVal Rotation As Single) As Integer
        Return StartInteractiveAdd(Function(Layer) Layer.AddRubberStampAnnotInteractive(Text, ForeColor, FontName, FontStyle, BorderColor, BorderWidth, Opacity, Rotation))
    End Function

    ''' <summary>
    ''' Starts a text annotation add with the mouse; returns its index in cache
    ''' </summary>
    Public Function AddTextAnnotationInteractive(ByVal Text As String, ByVal ForeColor As Color, ByVal FontName As String, ByVal FontStyle As FontStyle, ByVal FontSize As Single, ByVal BorderColor As Color, ByVal BackColor As Color, ByVal Fill As Boolean, ByVal Opacity As Single, ByVal Rotation As Single) As Integer
        Return StartInteractiveAdd(Function(Layer) Layer.AddTextAnnotationInteractive(Text, ForeColor, FontName, FontStyle, FontSize, BorderColor, BackColor, Fill, Opacity, Rotation))
    End Function

    ''' <summary>
    ''' Starts a link annotation add with the mouse; returns its index in cache
    ''' </summary>
    Public Function AddLinkAnnotationInteractive(ByVal Text As String, ByVal Link As String, ByVal ForeColor As Color, ByVal HoverForeColor As Color, ByVal FontName As String, ByVal FontStyle As FontStyle, ByVal HoverFontStyle As FontStyle, ByVal Opacity As Single, ByVal Rotation As Single) As Integer
        Return StartInteractiveAdd(Function(Layer) Layer.AddLinkAnnotationInteractive(Text, Link, ForeColor, HoverForeColor, FontName, FontStyle, HoverFontStyle, Opacity, Rotation))
    End Function

    ''' <summary>
    ''' Starts a sticky note annotation add with the mouse; returns its index in cache
    ''' </summary>
    Public Function AddStickyNoteAnnotationInteractive(ByVal Text As String, ByVal ForeColor As Color, ByVal FontName As String, ByVal FontStyle As FontStyle, ByVal FontSize As Single, ByVal Opacity As Single, ByVal Rotation As Single) As Integer
        Return StartInteractiveAdd(Function(Layer) Layer.AddStickyNoteAnnotationInteractive(Text, ForeColor, FontName, FontStyle, FontSize, Opacity, Rotation))
    End Function

    ''' <summary>
    ''' Saves annotations to the page
    ''' </summary>
    ''' <remarks></remarks>
    Public Function SaveAnnotationsToPage() As TorreZoStatus
        ' The status is reset first, so saving when nothing was edited, or without a manager,
        ' returns that reset value.
        resetStatus()
        If Not m_AnnotationManager Is Nothing Then
            If m_AnnotationManager.AnnotationUnderLayer.HasEdited Then
                m_Stat = m_AnnotationManager.SaveAnnotationsToPage()
            End If
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Rotates the annotations
    ''' </summary>
    ''' <param name="Angle"></param>
    ''' <remarks>Rotation angle can be 90, 180 or 270 deg.</remarks>
    Public Function RotateAnnotations(ByVal Angle As Integer) As TorreZoStatus
        ' Angles other than 90, 180 or 270 change nothing and return InvalidParameter.
        resetStatus()
        CheckLicenseAnnot(True)
        If Angle = 90 Or Angle = 180 Or Angle = 270 Then
            If Not m_AnnotationManager Is Nothing Then
                Dim ai As Integer
                For ai = 0 To m_AnnotationManager.GetAnnotationCount() - 1
                    Dim An As Annotation
                    An = m_AnnotationManager.GetAnnotationFromIdx(ai)
                    If Not An Is Nothing Then
                        Dim s As Integer
                        ' Each annotation's canvas rotation is advanced and wrapped past 360.
                        ' Example: 270 + 180 = 450 becomes 90.
                        s = An.CanvasRotation + Angle
                        If s > 360 Then s = s - 360
                        An.CanvasRotation = s
                    End If
                Next
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Reloads the annotations from the cached page.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ReloadAnnotations()
        ' Same reload as on a page change, with the license check first.
        CheckLicenseAnnot(True)
        ReloadAnnotations_Internal()
    End Sub

#End Region

End Class
