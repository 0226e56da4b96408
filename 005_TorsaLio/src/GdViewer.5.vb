' Handles pointer movement and the mouse wheel for the viewer control. Each move is first offered
' to the annotation layer; it then takes one path chosen by the mouse mode and the editing flags:
' moving the magnifier, highlighting a PDF link, resizing or moving a region or the selection
' rectangle, setting a resize cursor over their edges, drawing a new selection rectangle, or
' panning and flipping pages. Hover and drag share state: a hover pass stores an edit mode from 1
' to 9 in m_RegionEditMode or m_RectEditMode, and later moves made while m_EditingRegion or
' m_EditingRect is set apply that mode. m_PtXClick and m_PtYClick hold the anchor point, and
' repaints are limited to a rectangle from CalcInvalidateRect unless m_LockViewer is set. Wheel
' turns become a page change, a zoom step or a vertical scroll.
#Region "Imports"
Imports System
Imports System.Drawing
Imports TorsaLio.BarCodeWriter1D
Imports TorsaLio.GdViewer.HExtensions
Imports System.Management

#End Region 'Imports

Partial Public Class GdViewer
    Inherits System.Windows.Forms.UserControl

#Region "Events"
#End Region 'Events

#Region "GdViewer internal event handling"

    'GdViewer_MouseMove() is called when the mouse moves over the viewer
    Private Sub GdViewer_MouseMove(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        ' When annotations are rendered and the annotation layer reports that it forwarded the
        ' event, the handler ends here. No magnifier, link, region, rectangle or pan logic runs
        ' for that move.
        If m_RenderGdPictureAnnots Then
            If m_AnnotationManager IsNot Nothing Then
                If m_AnnotationManager.AnnotationUnderLayer.ForwardMouseEvents() Then Return
            End If
        End If

        ' MouseButtons values are bit flags starting at 1048576 (Left), so dividing by it gives
        ' Left=1, Right=2, Middle=4, XButton1=8 and XButton2=16. Pressing Left and Right together
        ' gives 3. The result is compared with m_MouseButtonForMouseMode further down, so only the
        ' configured button (or an exact combination) starts drawing or panning.
        Dim iMouseButton As Integer = CType(eventArgs.Button, Integer) \ 1048576
        Dim x, y As Integer
        Dim iRegionL, iRegionT, iRegionW, iRegionH As Integer
        ' Rectangle and new-bounds values are Double because the display offsets and control
        ' bounds they are compared with are fractional.
        Dim iRectL, iRectT, iRectW, iRectH As Double
        Dim iControlH, iControlW As Double
        Dim iDispNewX, iDispNewY As Double
        Dim iDeltaX, iDeltaY As Integer
        Dim iRegionPos As Integer
        Dim b As Boolean
        Dim SetDefaultMP As Boolean
        ' Set only when panning actually changed m_DisplayLeft or m_DisplayTop. It decides between
        ' redrawing the image and trying to turn the page.
        Dim bImgMoved As Boolean

        x = eventArgs.X
        y = eventArgs.Y

        ' The default pointer is restored at the end only when neither the selection rectangle nor
        ' a region is being edited. Link hits, rectangle hover and panning also clear it, so their
        ' cursors are kept.
        SetDefaultMP = Not (m_EditingRect Or (m_EditingRegion <> -1))

        ' Becomes True when the pointer lies over any PDF link. A True value skips all region and
        ' rectangle handling for this move.
        b = False

        ' Without a loaded image there is nothing to hit-test or pan. This check comes after the
        ' annotation layer has had its chance at the event.
        If m_NativeImage = 0 Then
            Exit Sub
        End If

        bImgMoved = False

        ' Runs before any hit testing. The PDF link test below reads m_MouseX and m_MouseY instead
        ' of the raw x and y.
        CalcMousePos(x, y)

        If m_MouseMode = ViewerMouseMode.MouseModeMagnifier Then
            ' The magnifier follows the pointer only while it is inside the displayed image
            ' bounds, edges included. Leaving them clears the magnifier instead.
            If x >= m_DisplayLeft AndAlso x <= (m_DisplayLeft + m_DisplayWidth) AndAlso y >= m_DisplayTop AndAlso _
               y <= (m_DisplayTop + m_DisplayHeight) Then

                ' Old magnifier bounds are captured before SetBounds so the repaint area covers
                ' both where it was and where it goes.
                iRectW = m_Magnifier.Width
                iRectH = m_Magnifier.Height
                iRectL = m_Magnifier.Left
                iRectT = m_Magnifier.Top

                ' Centres the magnifier on the pointer: with m_MagnifierWidth 200 and x = 300 the
                ' left edge becomes 200. The extra pixel on the border width widens the repainted
                ' margin.
                m_Magnifier.SetBounds(CDbl(x - m_MagnifierWidth / 2), CDbl(y - m_MagnifierHeight / 2), m_MagnifierWidth, m_MagnifierHeight)
                m_RegRectUpdate = CalcInvalidateRect(iRectL, iRectT, iRectW, iRectH, m_Magnifier.Left, _
                                                     m_Magnifier.Top, m_Magnifier.Width, m_Magnifier.Height, _
                                                     m_Magnifier.BorderWidth + 1)

                ' Cursor.Hide and Cursor.Show calls are counted by Windows Forms, so
                ' m_CursorHidden makes sure Hide is called once per hidden period and not on every
                ' move.
                If Not m_CursorHidden Then
                    System.Windows.Forms.Cursor.Hide()
                    m_CursorHidden = True
                End If
                If Not m_LockViewer Then
                    Invalidate(m_RegRectUpdate)
                End If
            Else
                ClearMagnifier()
            End If

        Else

            ' Link hover is tested only when the user is not selecting or zooming an area, not
            ' drawing the rectangle, and not editing a region or the rectangle. PDF links must
            ' also be enabled and at least one must be present.
            If Not (m_MouseMode = ViewerMouseMode.MouseModeAreaSelection) And _
               Not (m_MouseMode = ViewerMouseMode.MouseModeAreaZooming) And _
               Not (m_DrawingRect) And m_EditingRegion = -1 And Not (m_EditingRect) And _
               m_PdfEnableLinks _
               And m_PDFLinksCount > 0 Then
                ' Every link is tested without stopping at the first hit. The highlight and the
                ' cursor change only when the link under the pointer differs from
                ' m_MouseOverPdfLinkIdx, which avoids repainting while the pointer stays on the
                ' same link.
                For i As Integer = 0 To m_PDFLinksCount - 1
                    If IsOnPdfLink(m_MouseX, m_MouseY, m_arPDFLinks(i)) Then
                        SetDefaultMP = False
                        b = True
                        If m_MouseOverPdfLinkIdx <> i Then
                            ' If a highlight is already shown, its bounds are the area to erase.
                            ' Otherwise the erase area starts as the link itself, so the repaint
                            ' covers just that link.
                            If Not m_RectangleLink.Width = 0 Or Not m_RectangleLink.Height = 0 Then
                                iRectL = m_RectangleLink.Left 'coordonnées du rect. à effacer
                                iRectT = m_RectangleLink.Top
                                iRectW = m_RectangleLink.Width
                                iRectH = m_RectangleLink.Height
                            Else
                                iRectL = m_arPDFLinks(i).X
                                iRectT = m_arPDFLinks(i).Y
                                iRectW = m_arPDFLinks(i).Width
                                iRectH = m_arPDFLinks(i).Height
                            End If
                            ' Copies the link's bounds into the highlight rectangle that the
                            ' repaint will draw.
                            RectValues(m_RectangleLink, m_arPDFLinks(i).X, m_arPDFLinks(i).Y, m_arPDFLinks(i).Width, m_arPDFLinks(i).Height, True)
                            Me.Cursor = Cursors.Hand

                            m_MouseOverPdfLinkIdx = i

                            m_RegRectUpdate = CalcInvalidateRect(iRectL, iRectT, iRectW, iRectH, _
                                                                 m_RectangleLink.Left, m_RectangleLink.Top, m_RectangleLink.Width, _
                                                                 m_RectangleLink.Height, m_RectangleLink.BorderWidth + 1)
                            If Not m_LockViewer Then
                                Invalidate(m_RegRectUpdate)
                            End If
                        End If
                    End If
                Next i
                ' Leaving all links clears the remembered index. Re-entering the same link later
                ' then redraws its highlight.
                If Not b Then
                    m_MouseOverPdfLinkIdx = -1
                End If
                ' When the pointer is on no link but a highlight still has a size, its area is
                ' invalidated and it is collapsed to zero. Old and new bounds passed to
                ' CalcInvalidateRect are the same rectangle because its size is zeroed only
                ' afterwards.
                If Not b And (Not m_RectangleLink.Width = 0 Or Not m_RectangleLink.Height = 0) Then
                    iRectW = m_RectangleLink.Width 'coordonnées du rect. à effacer
                    iRectH = m_RectangleLink.Height
                    iRectL = m_RectangleLink.Left
                    iRectT = m_RectangleLink.Top
                    m_RegRectUpdate = CalcInvalidateRect(iRectL, iRectT, iRectW, iRectH, m_RectangleLink.Left, _
                                                         m_RectangleLink.Top, m_RectangleLink.Width, _
                                                         m_RectangleLink.Height, m_RectangleLink.BorderWidth + 1)
                    RectValues(m_RectangleLink, 0, 0, 0, 0, True)
                    If Not m_LockViewer Then
                        Invalidate(m_RegRectUpdate)
                    End If
                End If
            End If

            ' Over a link nothing else is done; the hand cursor set above stays.
            If b Then

            Else
                ' Region editing works only on unrotated pages, in viewer coordinates, and only
                ' while m_EditingRegion holds a region index. The edit mode was chosen by the
                ' hover pass below before the drag began.
                If m_PageRotation = RotateFlipType.RotateNoneFlipNone And m_EditingRegion <> -1 Then
                    RegionCoordsToViewerCoords( _
                        m_arRegion(m_EditingRegion), iRegionL, iRegionT, iRegionW, iRegionH, False)
                    ' Each mode keeps the edges that are not grabbed and moves the grabbed ones to
                    ' the pointer. In mode 1 with a region at L=100, T=50, W=200, H=80 and the
                    ' pointer at (90,40), the new bounds are X=90, Y=40, W=210, H=90, so the
                    ' bottom-right corner stays at (300,130).
                    Select Case m_RegionEditMode 'modify region x/y/w/h according to the resizing mode
                        Case 1
                            'X1,Y1 (topleft corner in resize)
                            iDispNewX = x
                            iDispNewY = y
                            iControlW = (iRegionL + iRegionW) - x
                            iControlH = (iRegionT + iRegionH) - y
                        Case 2
                            'X2,Y1 (topright corner in resize)
                            iDispNewX = iRegionL
                            iDispNewY = y
                            iControlW = x - iRegionL
                            iControlH = (iRegionT + iRegionH) - y
                        Case 3
                            'X1,Y2 (bottomleft corner in resize)
                            iDispNewX = x
                            iDispNewY = iRegionT
                            iControlW = (iRegionL + iRegionW) - x
                            iControlH = y - iRegionT
                        Case 4
                            'X2,Y2 (bottomright corner in resize)
                            iDispNewX = iRegionL
                            iDispNewY = iRegionT
                            iControlW = x - iRegionL
                            iControlH = y - iRegionT
                        Case 5
                            'left adjustment
                            iDispNewX = x
                            iDispNewY = iRegionT
                            iControlW = (iRegionL + iRegionW) - x
                            iControlH = iRegionH
                        Case 6
                            'right adjustment
                            iDispNewX = iRegionL
                            iDispNewY = iRegionT
                            iControlW = x - iRegionL
                            iControlH = iRegionH
                        Case 7
                            'Vertical adjustment
                            iDispNewX = iRegionL
                            iDispNewY = iRegionT
                            iControlW = iRegionW
                            iControlH = y - iRegionT
                        Case 8
                            'top adjustment
                            iDispNewX = iRegionL
                            iDispNewY = y
                            iControlW = iRegionW
                            iControlH = (iRegionT + iRegionH) - y
                        ' The move is incremental: it shifts the region by the pointer travel
                        ' since the last stored point, then stores the current point. Each move
                        ' therefore adds only its own delta.
                        Case 9
                            'rectangle translation
                            iDispNewX = iRegionL + (x - m_PtXClick)
                            iDispNewY = iRegionT + (y - m_PtYClick)
                            iControlW = iRegionW
                            iControlH = iRegionH
                            m_PtXClick = x
                            m_PtYClick = y
                    End Select
                    ' A drag that pushes a handle past the opposite edge gives a negative width or
                    ' height. That move is ignored, so the region stops at zero size instead of
                    ' flipping. Zero-size results are still accepted here, unlike the rectangle
                    ' path.
                    If iControlW >= 0 And iControlH >= 0 Then
                        ' The updated viewer-space bounds are converted back into the region's own
                        ' coordinates before the repaint and the event.
                        ViewerCoordsToRegionCoords(m_arRegion(m_EditingRegion), iDispNewX, iDispNewY, iControlW, iControlH)
                        m_RegRectUpdate = CalcInvalidateRect(iRegionL, iRegionT, iRegionW, iRegionH, iDispNewX, _
                                                             iDispNewY, iControlW, iControlH, _
                                                             m_arRegion(m_EditingRegion).BorderWidth + 1)
                        If Not m_LockViewer Then
                            Invalidate(m_RegRectUpdate)
                        End If
                        RaiseEvent RegionEditedByUser(m_arRegion(m_EditingRegion).ID)
                    End If
                Else
                    ' Rectangle editing uses the mode set by the rectangle hover pass and the same
                    ' handle geometry as regions, but works directly on m_Rectangle's viewer
                    ' bounds.
                    If m_EditingRect Then
                        Select Case m_RectEditMode 'modify rect x/y/w/h according to the resizing mode
                            Case 1
                                'X1,Y1 (topleft corner in resize)
                                iDispNewX = x
                                iDispNewY = y
                                iControlW = (m_Rectangle.Width + m_Rectangle.Left) - x
                                iControlH = (m_Rectangle.Height + m_Rectangle.Top) - y
                            Case 2
                                'X2,Y1 (topright corner in resize)
                                iDispNewX = m_Rectangle.Left
                                iDispNewY = y
                                iControlW = x - m_Rectangle.Left
                                iControlH = (m_Rectangle.Height + m_Rectangle.Top) - y
                            Case 3
                                'X1,Y2 (bottomleft corner in resize)
                                iDispNewX = x
                                iDispNewY = m_Rectangle.Top
                                iControlW = (m_Rectangle.Width + m_Rectangle.Left) - x
                                iControlH = y - m_Rectangle.Top
                            Case 4
                                'X2,Y2 (bottomright corner in resize)
                                iDispNewX = m_Rectangle.Left
                                iDispNewY = m_Rectangle.Top
                                iControlW = x - m_Rectangle.Left
                                iControlH = y - m_Rectangle.Top
                            Case 5
                                'left adjustment
                                iDispNewX = x
                                iDispNewY = m_Rectangle.Top
                                iControlW = (m_Rectangle.Width + m_Rectangle.Left) - x
                                iControlH = m_Rectangle.Height
                            Case 6
                                'right adjustment
                                iDispNewX = m_Rectangle.Left
                                iDispNewY = m_Rectangle.Top
                                iControlW = x - m_Rectangle.Left
                                iControlH = m_Rectangle.Height
                            Case 7
                                'Vertical adjustment
                                iDispNewX = m_Rectangle.Left
                                iDispNewY = m_Rectangle.Top
                                iControlW = m_Rectangle.Width
                                iControlH = y - m_Rectangle.Top
                            Case 8
                                'top adjustment
                                iDispNewX = m_Rectangle.Left
                                iDispNewY = y
                                iControlW = m_Rectangle.Width
                                iControlH = (m_Rectangle.Height + m_Rectangle.Top) - y
                            ' Translation places the rectangle at the pointer plus the grab offset
                            ' m_RectDX and m_RectDY, clamped so it stays inside the displayed
                            ' image. With display left 0, width 500, rectangle width 100 and x +
                            ' m_RectDX = 450, the new left is Min(Max(450, 0), 400) = 400.
                            Case 9
                                'rectangle translation
                                iDispNewX = Math.Min(Math.Max(CType(x + m_RectDX, Double), m_DisplayLeft), m_DisplayLeft + m_DisplayWidth - m_Rectangle.Width)
                                iDispNewY = Math.Min(Math.Max(CType(y + m_RectDY, Double), m_DisplayTop), m_DisplayTop + m_DisplayHeight - m_Rectangle.Height)
                                iControlW = m_Rectangle.Width
                                iControlH = m_Rectangle.Height
                        End Select
                        ' Unlike regions, the rectangle must keep a strictly positive size and lie
                        ' entirely within the displayed image. A move that breaks either rule
                        ' leaves the rectangle where it was.
                        If iControlW > 0! And iControlH > 0! And iDispNewX >= m_DisplayLeft And iDispNewY >= m_DisplayTop And iDispNewY + iControlH <= m_DisplayHeight + m_DisplayTop And iDispNewX + iControlW <= m_DisplayWidth + m_DisplayLeft Then
                            ' Old bounds are kept so the repaint covers both positions. This
                            ' border margin has no extra pixel, unlike the region and magnifier
                            ' repaints.
                            iRectL = m_Rectangle.Left  'old coords of the viewer rectangle
                            iRectT = m_Rectangle.Top
                            iRectW = m_Rectangle.Width
                            iRectH = m_Rectangle.Height
                            m_Rectangle.SetBounds(iDispNewX, iDispNewY, iControlW, iControlH)  'coords of the new viewer rectangle
                            SaveRectState(False, True)
                            m_RegRectUpdate = CalcInvalidateRect(iRectL, iRectT, iRectW, iRectH, iDispNewX, iDispNewY, iControlW, iControlH, m_Rectangle.BorderWidth)
                            If Not m_LockViewer Then Invalidate(m_RegRectUpdate)
                            RaiseEvent RectEditedByUser()
                        End If
                    Else
                        ' Hover pass for regions, run only when nothing is being edited. A hit
                        ' returns from the handler, which skips the rectangle hover and the
                        ' default pointer reset.
                        If m_PageRotation = RotateFlipType.RotateNoneFlipNone And m_RegionsAreEditable Then 'check if we are on a region's borders
                            If Not m_DrawingRect And Not m_PaningImage Then
                                ' IsOnRegion returns the index of the region under the pointer or
                                ' -1. The index and the mode stored below are what a later drag
                                ' edits.
                                iRegionPos = IsOnRegion(x, y)
                                If iRegionPos <> -1 Then
                                    RegionCoordsToViewerCoords(m_arRegion(iRegionPos), iRegionL, iRegionT, iRegionW, iRegionH, False)
                                    ' Handles are 4 pixels wide on each side of an edge. Corners
                                    ' are tested before plain edges, so a pointer near a corner
                                    ' gets the diagonal mode. With a region at L=100, T=50, W=200,
                                    ' pointer (298,52) gives |300-298| = 2 and |50-52| = 2, so
                                    ' mode 2 (top-right).
                                    If Math.Abs(iRegionL - x) <= 4 And Math.Abs(iRegionT - y) <= 4 Then
                                        ' A cursor set by the host (m_HasCustomCursor) is never
                                        ' replaced by the resize cursors.
                                        If Not m_HasCustomCursor Then Me.Cursor = Cursors.SizeNWSE
                                        m_RegionEditMode = 1
                                        Exit Sub
                                    ElseIf Math.Abs((iRegionL + iRegionW) - x) <= 4 And Math.Abs(iRegionT - y) <= 4 Then
                                        If Not m_HasCustomCursor Then Me.Cursor = Cursors.SizeNESW
                                        m_RegionEditMode = 2
                                    ElseIf Math.Abs(iRegionL - x) <= 4 And Math.Abs((iRegionT + iRegionH) - y) <= 4 Then
                                        If Not m_HasCustomCursor Then Me.Cursor = Cursors.SizeNESW
                                        m_RegionEditMode = 3
                                    ElseIf Math.Abs((iRegionL + iRegionW) - x) <= 4 And Math.Abs((iRegionT + iRegionH) - y) <= 4 Then
                                        If Not m_HasCustomCursor Then Me.Cursor = Cursors.SizeNWSE
                                        m_RegionEditMode = 4
                                    ElseIf Math.Abs(iRegionL - x) <= 4 Then
                                        If Not m_HasCustomCursor Then Me.Cursor = Cursors.SizeWE
                                        m_RegionEditMode = 5
                                    ElseIf Math.Abs((iRegionL + iRegionW) - x) <= 4 Then
                                        If Not m_HasCustomCursor Then Me.Cursor = Cursors.SizeWE
                                        m_RegionEditMode = 6
                                    ElseIf Math.Abs((iRegionT + iRegionH) - y) <= 4 Then
                                        If Not m_HasCustomCursor Then Me.Cursor = Cursors.SizeNS
                                        m_RegionEditMode = 7
                                    ElseIf Math.Abs(iRegionT - y) <= 4 Then
                                        If Not m_HasCustomCursor Then Me.Cursor = Cursors.SizeNS
                                        m_RegionEditMode = 8
                                    Else
                                        If Not m_HasCustomCursor Then Me.Cursor = Cursors.SizeAll
                                        m_RegionEditMode = 9
                                    End If
                                    Exit Sub
                                End If
                            End If
                        End If

                        ' Rectangle hover is offered only in area selection mode when the
                        ' rectangle is editable and the pointer is on it. It uses the same 4-pixel
                        ' handle test and the same corner-first order as regions.
                        If (m_RectIsEditable And m_MouseMode = ViewerMouseMode.MouseModeAreaSelection) AndAlso _
                           (IsOnRect(x, y) And Not m_DrawingRect And Not m_PaningImage) Then
                            ' Keeps the resize cursor chosen below from being reset to the default
                            ' pointer at the end.
                            SetDefaultMP = False
                            If Math.Abs(m_Rectangle.Left - x) <= 4 And Math.Abs(m_Rectangle.Top - y) <= 4 Then
                                If Not m_HasCustomCursor Then Me.Cursor = Cursors.SizeNWSE
                                m_RectEditMode = 1
                            ElseIf Math.Abs((m_Rectangle.Left + m_Rectangle.Width) - x) <= 4 And _
                                   Math.Abs(m_Rectangle.Top - y) <= 4 Then
                                If Not m_HasCustomCursor Then Me.Cursor = Cursors.SizeNESW
                                m_RectEditMode = 2
                            ElseIf Math.Abs(m_Rectangle.Left - x) <= 4 And _
                                   Math.Abs((m_Rectangle.Top + m_Rectangle.Height) - y) <= 4 Then
                                If Not m_HasCustomCursor Then Me.Cursor = Cursors.SizeNESW
                                m_RectEditMode = 3
                            ElseIf Math.Abs((m_Rectangle.Left + m_Rectangle.Width) - x) <= 4 And _
                                   Math.Abs((m_Rectangle.Top + m_Rectangle.Height) - y) <= 4 Then
                                If Not m_HasCustomCursor Then Me.Cursor = Cursors.SizeNWSE
                                m_RectEditMode = 4
                            ElseIf Math.Abs(m_Rectangle.Left - x) <= 4 Then
                                If Not m_HasCustomCursor Then Me.Cursor = Cursors.SizeWE
                                m_RectEditMode = 5
                            ElseIf Math.Abs((m_Rectangle.Left + m_Rectangle.Width) - x) <= 4 Then
                                If Not m_HasCustomCursor Then Me.Cursor = Cursors.SizeWE
                                m_RectEditMode = 6
                            ElseIf Math.Abs((m_Rectangle.Top + m_Rectangle.Height) - y) <= 4 Then
                                If Not m_HasCustomCursor Then Me.Cursor = Cursors.SizeNS
                                m_RectEditMode = 7
                            ElseIf Math.Abs(m_Rectangle.Top - y) <= 4 Then
                                If Not m_HasCustomCursor Then Me.Cursor = Cursors.SizeNS
                                m_RectEditMode = 8
                            Else
                                If Not m_HasCustomCursor Then Me.Cursor = Cursors.SizeAll
                                m_RectEditMode = 9
                            End If
                        Else
                            ' Drawing and panning happen only while the button configured for the
                            ' mouse mode is held, using the value derived from MouseButtons above.
                            If iMouseButton = m_MouseButtonForMouseMode And m_NativeImage <> 0 Then
                                'drawing a viewer rectangle (areaSelection or areaZooming mouseMode)
                                If m_MouseMode = ViewerMouseMode.MouseModeAreaSelection Or _
                                   m_MouseMode = ViewerMouseMode.MouseModeAreaZooming Then
                                    ' The rectangle grows from the click point toward the pointer
                                    ' and is clamped to the displayed image. With a click at
                                    ' (100,100), display 0..500 and the pointer at (600,50), the
                                    ' result is Left=100, Width=400 (clamped at 500), Top=50,
                                    ' Height=50.
                                    If m_DrawingRect Then
                                        iRectW = m_Rectangle.Width
                                        iRectH = m_Rectangle.Height
                                        iRectL = m_Rectangle.Left
                                        iRectT = m_Rectangle.Top
                                        ' While either outside flag is set, the bounds are left as
                                        ' they are. The state save, repaint and RectEditedByUser
                                        ' event still happen.
                                        If Not m_OutsideRectX And Not m_OutsideRectY Then
                                            If x >= m_PtXClick Then
                                                m_Rectangle.Left = m_PtXClick
                                                If x > m_DisplayWidth + m_DisplayLeft Then _
                                                    m_Rectangle.Width = (m_DisplayWidth + m_DisplayLeft) - m_Rectangle.Left _
                                                Else _
                                                    m_Rectangle.Width = Math.Abs(x - m_Rectangle.Left)
                                            ElseIf x >= m_DisplayLeft Then
                                                m_Rectangle.Width = Math.Abs(m_PtXClick - x)
                                                m_Rectangle.Left = x
                                            Else
                                                m_Rectangle.Width = Math.Abs(m_PtXClick - m_DisplayLeft)
                                                m_Rectangle.Left = m_DisplayLeft
                                            End If
                                            If y >= m_PtYClick Then
                                                m_Rectangle.Top = m_PtYClick
                                                If y > m_DisplayHeight + m_DisplayTop Then _
                                                    m_Rectangle.Height = (m_DisplayHeight + m_DisplayTop) - m_Rectangle.Top _
                                                Else _
                                                    m_Rectangle.Height = Math.Abs(y - m_Rectangle.Top)
                                            ElseIf y >= m_DisplayTop Then
                                                m_Rectangle.Height = Math.Abs(m_PtYClick - y)
                                                m_Rectangle.Top = y
                                            Else
                                                m_Rectangle.Height = Math.Abs(m_PtYClick - m_DisplayTop)
                                                m_Rectangle.Top = m_DisplayTop
                                            End If
                                        End If
                                        SaveRectState(False, True)

                                        m_RegRectUpdate = CalcInvalidateRect(iRectL, iRectT, iRectW, _
                                                                             iRectH, m_Rectangle.Left, _
                                                                             m_Rectangle.Top, m_Rectangle.Width, _
                                                                             m_Rectangle.Height, _
                                                                             m_Rectangle.BorderWidth)
                                        If Not m_LockViewer Then
                                            Invalidate(m_RegRectUpdate)
                                        End If
                                        RaiseEvent RectEditedByUser()
                                    End If
                                ElseIf m_MouseMode = ViewerMouseMode.MouseModePan Then
                                    ' Panning moves by the distance from the last stored point to
                                    ' the pointer. Dragging up or left gives positive deltas,
                                    ' which scroll toward higher scrollbar values.
                                    If m_PaningImage Then
                                        SetDefaultMP = False
                                        iDeltaX = m_PtXClick - x
                                        iDeltaY = m_PtYClick - y
                                        If Math.Abs(iDeltaX) > 0 Or _
                                           Math.Abs(iDeltaY) > 0 Then
                                            If m_VScroll.MaximumEx > 0 AndAlso iDeltaY <> 0 Then

                                                Dim oldV As Double = m_DisplayTop
                                                ' m_DisplayTop is zero or negative and is clamped
                                                ' between -MaximumEx and 0. From -100, dragging up
                                                ' 30 pixels gives -130; with MaximumEx 120 it stops
                                                ' at -120. The scrollbar value is the same offset
                                                ' with the sign flipped.
                                                Dim newValue As Double = Math.Max(Math.Min(m_DisplayTop - iDeltaY, 0), -CDbl(m_VScroll.MaximumEx))

                                                If oldV <> newValue Then
                                                    bImgMoved = True

                                                    m_DisplayTop = newValue
                                                    ' m_LockScrollEvents is True only around the ValueEx
                                                    ' assignment. Code that reacts to that change can
                                                    ' check the flag to tell a pan-driven change from a
                                                    ' user scroll.
                                                    m_LockScrollEvents = True
                                                    m_VScroll.ValueEx = CInt(-m_DisplayTop)
                                                    m_LockScrollEvents = False
                                                End If
                                            End If
                                            If m_HScroll.MaximumEx > 0 AndAlso iDeltaX <> 0 Then

                                                Dim oldV As Double = m_DisplayLeft
                                                Dim newValue As Double = Math.Max(Math.Min(m_DisplayLeft - iDeltaX, 0), -CDbl(m_HScroll.MaximumEx))

                                                If oldV <> newValue Then
                                                    bImgMoved = True

                                                    m_DisplayLeft = newValue
                                                    m_LockScrollEvents = True
                                                    m_HScroll.ValueEx = CInt(-m_DisplayLeft)
                                                    m_LockScrollEvents = False
                                                End If
                                            End If
                                            ' The stored point moves with the pointer, so each pan
                                            ' step uses only the travel since the previous move.
                                            m_PtXClick = x
                                            m_PtYClick = y
                                            m_NeverScrollV = False
                                            m_NeverScrollH = False
                                            If bImgMoved Then
                                                ' The image is redrawn and ScrollViewer is raised
                                                ' only when an offset actually changed. A drag at a
                                                ' scroll limit redraws nothing.
                                                DisplayImage(0, False)
                                                RaiseEvent ScrollViewer()
                                            End If
                                        End If
                                        ' When a drag could not scroll further in continuous view,
                                        ' it turns the page instead. Dragging up past the bottom
                                        ' shows the next page aligned to its top, and dragging
                                        ' down past the top shows the previous page aligned to its
                                        ' bottom. m_LockAutoBrowsing is set and is not cleared
                                        ' here, so one drag turns at most one page until something
                                        ' else resets it.
                                        If Not bImgMoved Then
                                            If m_ContinuousViewMode And Not m_LockAutoBrowsing Then
                                                If iDeltaY <> 0 Then
                                                    Dim eDocumentVAlign As ViewerDocumentAlignment = m_DocumentAlignment
                                                    Dim bKeepDocumentPos As Boolean = m_KeepDocumentPosition

                                                    ' No page is turned while an animated GIF is
                                                    ' playing.
                                                    If Not m_GifIsPlaying Then
                                                        If iDeltaY > 0 Then
                                                            If CurrentPage < PageCount Then
                                                                m_LockAutoBrowsing = True
                                                                ' Panning is switched off during the page change,
                                                                ' and alignment and position-keeping are overridden
                                                                ' for it. The saved settings and the panning flag
                                                                ' are restored afterwards, and the anchor is reset
                                                                ' to the pointer so the next delta starts from zero
                                                                ' on the new page.
                                                                m_PaningImage = False
                                                                m_DocumentAlignment = ViewerDocumentAlignment.DocumentAlignmentTopCenter
                                                                m_KeepDocumentPosition = False
                                                                m_KeepDocumentPositionH = True
                                                                DisplayNextPage()
                                                                m_KeepDocumentPositionH = False
                                                                m_DocumentAlignment = eDocumentVAlign
                                                                m_KeepDocumentPosition = bKeepDocumentPos
                                                                m_PtXClick = x
                                                                m_PtYClick = y
                                                                m_PaningImage = True
                                                            End If
                                                        ElseIf CurrentPage > 1 Then
                                                            m_LockAutoBrowsing = True
                                                            m_PaningImage = False
                                                            m_DocumentAlignment = ViewerDocumentAlignment.DocumentAlignmentBottomCenter
                                                            m_KeepDocumentPosition = False
                                                            m_KeepDocumentPositionH = True
                                                            DisplayPreviousPage()
                                                            m_KeepDocumentPositionH = False
                                                            m_DocumentAlignment = eDocumentVAlign
                                                            m_KeepDocumentPosition = bKeepDocumentPos
                                                            m_PtXClick = x
                                                            m_PtYClick = y
                                                            m_PaningImage = True
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            ' Reached only when no rectangle handle is hovered. The default
                            ' pointer is restored unless an edit or a pan cleared SetDefaultMP.
                            If SetDefaultMP Then
                                SetMousePointerNoAction(False)
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    'ProcessWheelMessage() is called to handle the mouse wheel
    Private Sub ProcessWheelMessage(ByVal delta As Integer)
        ' The wheel does nothing when it is disabled or no document type is known. Only the sign
        ' of delta is used, so any negative value is one step forward or down.
        If m_EnableMouseWheel Then
            If m_DocumentType <> DocumentType.DocumentTypeUnknown Then
                Dim ds As Boolean
                Dim eDocumentVAlign As ViewerDocumentAlignment
                Dim bKeepDocumentPos As Boolean
                Dim pd As VScrollBarEx
                ' Negative delta (wheel turned toward the user) goes to the next page, zooms out
                ' or scrolls down, according to m_MouseWheelMode.
                If delta < 0 Then
                    Select Case m_MouseWheelMode
                        Case ViewerMouseWheelMode.MouseWheelModePageChange : DisplayNextPage()
                        Case ViewerMouseWheelMode.MouseWheelModeZoom : ZoomOUT()
                        Case ViewerMouseWheelMode.MouseWheelModeVerticalScroll
                            ' In continuous view a wheel step at the bottom of the scroll range
                            ' turns to the next page, aligned to its top. On the last page it does
                            ' nothing. Alignment and position-keeping are saved and restored
                            ' around the change, as in the pan path.
                            If m_ContinuousViewMode Then
                                If m_VScroll.ValueEx >= m_VScroll.MaximumEx Then
                                    If CurrentPage < PageCount Then
                                        eDocumentVAlign = m_DocumentAlignment
                                        bKeepDocumentPos = m_KeepDocumentPosition
                                        m_KeepDocumentPosition = False
                                        m_DocumentAlignment = ViewerDocumentAlignment.DocumentAlignmentTopCenter
                                        m_KeepDocumentPositionH = True
                                        DisplayNextPage()
                                        m_KeepDocumentPositionH = False
                                        m_DocumentAlignment = eDocumentVAlign
                                        m_KeepDocumentPosition = bKeepDocumentPos
                                    End If
                                Else
                                    ds = True
                                End If
                            Else
                                ds = True
                            End If
                            ' Outside continuous view, or before the bottom is reached, the
                            ' scrollbar moves by m_ScrollLargeChange. oVScroll_Change is called
                            ' directly after setting ValueEx.
                            If ds Then
                                pd = m_VScroll : pd.ValueEx += m_ScrollLargeChange
                                oVScroll_Change()
                            End If
                    End Select
                Else
                    ' Positive delta mirrors the negative case: previous page, zoom in, or scroll
                    ' up. In continuous view, at scroll value 0, it turns to the previous page
                    ' aligned to its bottom.
                    Select Case m_MouseWheelMode
                        Case ViewerMouseWheelMode.MouseWheelModePageChange : DisplayPreviousPage()
                        Case ViewerMouseWheelMode.MouseWheelModeZoom : ZoomIN()
                        Case ViewerMouseWheelMode.MouseWheelModeVerticalScroll
                            If m_ContinuousViewMode Then
                                If m_VScroll.ValueEx = 0 Then
                                    If CurrentPage > 1 Then
                                        eDocumentVAlign = m_DocumentAlignment
                                        m_DocumentAlignment = ViewerDocumentAlignment.DocumentAlignmentBottomCenter
                                        bKeepDocumentPos = m_KeepDocumentPosition
                                        m_KeepDocumentPosition = False
                                        m_KeepDocumentPositionH = True
                                        DisplayPreviousPage()
                                        m_KeepDocumentPositionH = False
                                        m_DocumentAlignment = eDocumentVAlign
                                        m_KeepDocumentPosition = bKeepDocumentPos
                                    End If
                                Else
                                    ds = True
                                End If
                            Else
                                ds = True
                            End If
                            If ds Then
                                pd = m_VScroll : pd.ValueEx -= m_ScrollLargeChange
                                oVScroll_Change()
                            End If
                    End Select
                End If
            End If
        End If
    End Sub

    'GdViewer_MouseWheel() is called when the mouse wheel is turned
    Private Sub GdViewer_MouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseWheel
        ' e.Delta is usually a multiple of 120 per notch. Since ProcessWheelMessage uses only its
        ' sign, a fast multi-notch event still gives a single step.
        ProcessWheelMessage(e.Delta)
    End Sub

#End Region 'GdViewer internal event handling

End Class 'GdViewer
