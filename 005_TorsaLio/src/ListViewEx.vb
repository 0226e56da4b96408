' Owner-drawn ListView that paints each item from a list of bitmaps matched to items by index.
' Each item can also show caption text, a selection tint, a 3D frame, custom checkboxes and an
' extra outlined index. Mouse handlers turn clicks into item-level events and toggle checkboxes by
' hit-testing a computed rectangle. Drag-drop either reports dropped file paths or raises a
' sequence of ItemMoved events so the host can reorder the items. During an internal drag,
' DragOver sets a scroll direction and a hover highlight that a host-supplied timer acts on, and
' MouseUp, DragLeave and DragDrop reset both. Callers must keep the bitmap list in step with Items
' through the bitmap methods.
Option Explicit On

Imports System.Runtime.InteropServices

#Region "Internal Control"
''' <summary>
''' Sealed and friend-scoped. The constructor turns on OwnerDraw, so every item is painted by the
''' DrawItem handler below.
''' </summary>
Friend NotInheritable Class ListViewEx
    Inherits ListView

#Region " Class Members "

    ''' <summary>
    ''' Checkbox size used both for painting and for the MouseUp hit test. GetCheckBoxX uses the
    ''' literal 15 for the width, so the two must be changed together.
    ''' </summary>
    Private Const CHECKBOX_WIDTH = 15
    Private Const CHECKBOX_HEIGHT = 15
    Private Const CHECKBOX_MARGIN_LEFT = 4
    ''' <summary>
    ''' Fixed extra offset added to the text area's top, on top of the adjustable TextMarginTop.
    ''' </summary>
    Private Const TEXT_MARGIN_TOP As Integer = 0
    ''' <summary>
    ''' Gap between an item's top edge and its bitmap when text is shown. Without text the bitmap is
    ''' centred vertically instead.
    ''' </summary>
    Private Const BITMAP_MARGIN_TOP As Integer = 2

    ''' <summary>
    ''' These gate the drag handlers: file drops need m_AllowDropFiles, and internal item moves need
    ''' m_AllowMoveItems. Both start False.
    ''' </summary>
    Private m_AllowMoveItems As Boolean, m_AllowDropFiles As Boolean
    Private m_CheckBoxesEx As Boolean
    Private m_ItemImageSize As Drawing.Size
    Private m_DrawFocus As Boolean
    ''' <summary>
    ''' One extra index that DrawItem outlines in SelectedItemBackColor, separate from the real
    ''' selection. -1 means none.
    ''' </summary>
    Private m_SelectedIndicesEx As Integer
    Private m_ShowText As Boolean
    Private m_CheckBoxesMarginLeft As Integer
    Private m_CheckBoxesMarginTop As Integer
    Private m_TextMarginLeft As Integer
    Private m_textMarginTop As Integer

    ''' <summary>
    ''' Auto-scroll direction read on each timer tick. 0 and 1 are sent as the WM_VSCROLL wParam
    ''' (line up and line down), and -1 means idle.
    ''' </summary>
    Private m_ScrollDirection As Integer = -1
    ''' <summary>
    ''' Declared WithEvents so assigning a timer through SetTimer hooks its Tick. This control never
    ''' creates, starts or disposes the timer.
    ''' </summary>
    Private WithEvents m_Timer As Timer
    Private m_SavedHoverIndex As Integer
    ''' <summary>
    ''' The item tinted under the cursor during a drag, with its original colours kept so
    ''' RestoreItemAppearance can put them back.
    ''' </summary>
    Private m_SavedItem As ListViewItem = Nothing
    Private m_SavedItemBackColor As Color
    Private m_SavedItemForeColor As Color
    ''' <summary>
    ''' Position of the last mouse-up. DoubleClick gives no coordinates, so the double-click handler
    ''' uses these to find the item.
    ''' </summary>
    Private m_LastMouseX As Integer, m_LastMouseY As Integer
    ''' <summary>
    ''' When True, DrawItem paints nothing for any item.
    ''' </summary>
    Private m_LockRendering As Boolean
    Private m_SelectedItemBackColor As Color = Color.FromArgb(51, 153, 255)
    Private m_Items3DBorder As Boolean
    Private m_VerticalTextAlignment, m_HorizontalTextAlignment As StringAlignment
    ''' <summary>
    ''' Chooses custom painting over default item drawing. Only the constructor sets it.
    ''' </summary>
    Private m_CustomItemRendering As Boolean
    ''' <summary>
    ''' Bitmaps matched to Items by position, with m_BitmapCount tracking the list length. Every
    ''' bitmap method updates both together, and DrawItem draws a bitmap only for indices below the
    ''' count.
    ''' </summary>
    Private m_BitmapArray As New List(Of Bitmap)
    Private m_BitmapCount As Integer
    Private m_Disposed As Boolean
    ''' <summary>
    ''' Assigned as LargeImageList, and ItemImageSize writes its ImageSize. The shown code adds no
    ''' images to it.
    ''' </summary>
    Private m_ImageList As ImageList
    Private m_ItemBackColor As Color = Color.Gray

    ''' <summary>
    ''' Raised after horizontal scroll, vertical scroll and wheel messages. All three report the
    ''' vertical scrollbar's values.
    ''' </summary>
    Public Event Scroll(ByVal nMin As Integer, ByVal nMax As Integer, ByVal nPage As Integer, ByVal nPos As Integer, ByVal nTrackPos As Integer)
    Public Event ItemCheckedEx(ByVal ItemIdx As Integer, ByVal [Checked] As Boolean)
    Public Event ItemClicked(ByVal ItemIdx As Integer, ByVal Button As MouseButton)
    Public Event ItemDoubleClicked(ByVal ItemIdx As Integer)
    ''' <summary>
    ''' The control does not reorder Items itself. A handler must move srcIdx to dstIdx for each
    ''' event raised between BeginItemsMove and EndItemsMove.
    ''' </summary>
    Public Event ItemMoved(ByVal srcIdx As Integer, ByVal dstIdx As Integer)
    Public Event DropFiles(ByVal files As String())
    Public Event BeginItemsMove()
    Public Event EndItemsMove()

#End Region

#Region " Properties Block "
    Public Property AllowMoveItems As Boolean
        Get
            Return m_AllowMoveItems
        End Get
        Set(ByVal value As Boolean)
            m_AllowMoveItems = value
        End Set
    End Property

    Public Property SelectedItemBackColor As Color
        Get
            Return m_SelectedItemBackColor
        End Get
        Set(ByVal value As Color)
            m_SelectedItemBackColor = value
        End Set
    End Property

    Public Property ItemBackColor As Color
        Get
            Return m_ItemBackColor
        End Get
        Set(ByVal value As Color)
            m_ItemBackColor = value
        End Set
    End Property

    Public Property ShowText As Boolean
        Get
            Return m_ShowText
        End Get
        Set(ByVal value As Boolean)
            ' Like the other rendering setters below, this repaints only when the value actually
            ' changes.
            If m_ShowText.Equals(value) = False Then
                m_ShowText = value
                Me.Refresh()
            End If
        End Set
    End Property

    Public Property HorizontalTextAlignment As StringAlignment
        Get
            Return m_HorizontalTextAlignment
        End Get
        Set(ByVal value As StringAlignment)
            If Not m_HorizontalTextAlignment.Equals(value) Then
                m_HorizontalTextAlignment = value
                Me.Refresh()
            End If
        End Set
    End Property

    Public Property VerticalTextAlignment As StringAlignment
        Get
            Return m_VerticalTextAlignment
        End Get
        Set(value As StringAlignment)
            If Not m_VerticalTextAlignment.Equals(value) Then
                m_VerticalTextAlignment = value
                Me.Refresh()
            End If
        End Set
    End Property

    Public Property Items3DBorder As Boolean
        Get
            Return m_Items3DBorder
        End Get
        Set(value As Boolean)
            If Not m_Items3DBorder.Equals(value) Then
                m_Items3DBorder = value
                Me.Refresh()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Setting this does not repaint. Call Refresh or Invalidate after clearing it so the items are
    ''' drawn again.
    ''' </summary>
    Public Property LockRendering As Boolean
        Get
            Return m_LockRendering
        End Get
        Set(ByVal value As Boolean)
            m_LockRendering = value
        End Set
    End Property

    Public Property AllowDropFiles As Boolean
        Get
            Return m_AllowDropFiles
        End Get
        Set(ByVal value As Boolean)
            m_AllowDropFiles = value
        End Set
    End Property

    ''' <summary>
    ''' Separate from the base CheckBoxes property. These boxes are painted in DrawItem and toggled
    ''' in MouseUp.
    ''' </summary>
    Public Property CheckBoxesEx As Boolean
        Get
            Return m_CheckBoxesEx
        End Get
        Set(ByVal value As Boolean)
            If m_CheckBoxesEx <> value Then
                m_CheckBoxesEx = value
                Me.Refresh()
            End If
        End Set
    End Property

    Public Property DrawFocus As Boolean
        Get
            Return m_DrawFocus
        End Get
        Set(ByVal value As Boolean)
            If m_DrawFocus <> value Then
                m_DrawFocus = value
                Me.Refresh()
            End If
        End Set
    End Property

    Public Property SelectedIndicesEx As Integer
        Get
            Return m_SelectedIndicesEx
        End Get
        Set(ByVal value As Integer)
            ' Redraws only the affected items instead of the whole control. For example, going
            ' from 2 to 5 redraws item 2 and then item 5. Going to -1 redraws only the old index,
            ' and the old index is skipped if it no longer exists.
            Dim oldValue As Integer = m_SelectedIndicesEx
            m_SelectedIndicesEx = value
            If oldValue <> -1 AndAlso oldValue <= (Items.Count - 1) Then
                Me.RedrawItems(oldValue, oldValue, False)
            End If
            If (m_SelectedIndicesEx <> -1) And (m_SelectedIndicesEx <> oldValue) Then
                Me.RedrawItems(m_SelectedIndicesEx, m_SelectedIndicesEx, False)
            End If
        End Set
    End Property

    Public Property ItemImageSize As Drawing.Size
        Get
            Return m_ItemImageSize
        End Get

        Set(value As Drawing.Size)
            ' Also pushes the size into the ImageList, which throws for dimensions outside 1 to
            ' 256 pixels. The image centring, text top and checkbox position all derive from this
            ' size.
            Dim oldvalue As Drawing.Size = ItemImageSize
            If (oldvalue.Height <> value.Height) Or (Me.ItemImageSize.Width <> value.Width) Then
                m_ItemImageSize = value
                m_ImageList.ImageSize = m_ItemImageSize
                Me.Refresh()
            End If
        End Set
    End Property

    Public Property CheckBoxesMarginTop As Integer
        Set(ByVal value As Integer)
            If Not m_CheckBoxesMarginTop.Equals(value) Then
                m_CheckBoxesMarginTop = value
                Me.Refresh()
            End If
        End Set
        Get
            Return m_CheckBoxesMarginTop
        End Get
    End Property

    Public Property CheckBoxesMarginLeft As Integer
        Set(ByVal value As Integer)
            If Not m_CheckBoxesMarginLeft.Equals(value) Then
                m_CheckBoxesMarginLeft = value
                Me.Refresh()
            End If
        End Set
        Get
            Return m_CheckBoxesMarginLeft
        End Get
    End Property

    Public Property TextMarginTop As Integer
        Set(value As Integer)
            If Not m_textMarginTop.Equals(value) Then
                m_textMarginTop = value
                Me.Refresh()
            End If
        End Set
        Get
            Return m_textMarginTop
        End Get
    End Property

    Public Property TextMarginLeft As Integer
        Set(value As Integer)
            If Not m_TextMarginLeft.Equals(value) Then
                m_TextMarginLeft = value
                Me.Refresh()
            End If
        End Set
        Get
            Return m_TextMarginLeft
        End Get
    End Property
#End Region

#Region " Methods Block "

    ''' <summary>
    ''' The base control handles the message first, so the scroll position read afterwards is the
    ''' updated one. The IsDisposed check avoids querying a destroyed window.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        MyBase.WndProc(m)
        If Not Me.IsDisposed Then
            Dim nPage As Integer, nMin As Integer, nMax As Integer, nPos As Integer, nTrackPos As Integer
            Select Case m.Msg
                Case WinApiInvokes.modWinapi.WM_HSCROLL
                    Me.ScrollInfo(m.HWnd, nMin, nMax, nPage, nPos, nTrackPos)
                    RaiseEvent Scroll(nMin, nMax, nPage, nPos, nTrackPos)
                Case WinApiInvokes.modWinapi.WM_VSCROLL
                    Me.ScrollInfo(m.HWnd, nMin, nMax, nPage, nPos, nTrackPos)
                    RaiseEvent Scroll(nMin, nMax, nPage, nPos, nTrackPos)
                Case WinApiInvokes.modWinapi.WM_MOUSEWHEEL
                    Me.ScrollInfo(m.HWnd, nMin, nMax, nPage, nPos, nTrackPos)
                    RaiseEvent Scroll(nMin, nMax, nPage, nPos, nTrackPos)
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Reads the vertical scrollbar. cbSize must be filled before GetScrollInfo, and SIF_ALL asks
    ''' for range, page, position and track position. With a zero handle no call is made and every
    ''' output stays 0 from the default structure.
    ''' </summary>
    Public Sub ScrollInfo(ByVal HWnd As IntPtr, ByRef nMin As Integer, ByRef nMax As Integer, ByRef nPage As Integer, ByRef nPos As Integer, ByRef nTrackPos As Integer)
        Dim si As WinApiInvokes.modWinapi.SCROLLINFO
        si.fMask = WinApiInvokes.modWinapi.SIF_ALL
        si.cbSize = Marshal.SizeOf(si)
        If HWnd <> IntPtr.Zero Then WinApiInvokes.modWinapi.GetScrollInfo(HWnd, WinApiInvokes.modWinapi.ScrollBarDirection.SB_VERT, si)
        nMin = si.nMin
        nMax = si.nMax
        nPage = si.nPage
        nPos = si.nPos
        nTrackPos = si.nTrackPos
    End Sub

    ''' <summary>
    ''' Places the box just left of the horizontally centred image. For example, bounds left 10,
    ''' width 100 and image width 80 give 10 + 10 - 15 - 4 + margin 0 = 1.
    ''' </summary>
    Private Function GetCheckBoxX(ByVal item As ListViewItem) As Integer
        With item.Bounds
            Return .Left + CInt((item.Bounds.Width - m_ItemImageSize.Width) / 2) - 15 - CHECKBOX_MARGIN_LEFT + m_CheckBoxesMarginLeft '15 = checkbox width
        End With
    End Function

    ''' <summary>
    ''' Anchors the box to half the image height plus 2. For example, image height 64 gives top +
    ''' CInt(66 / 2) - 8 = top + 25, then CheckBoxesMarginTop is added.
    ''' </summary>
    Private Function GetCheckBoxY(ByVal item As ListViewItem) As Integer
        Return item.Bounds.Top + CInt((m_ItemImageSize.Height + 2) / 2) - 8 + m_CheckBoxesMarginTop  '15=checkbox height
    End Function

    Private Sub ListViewEx_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles Me.DoubleClick
        Dim item As ListViewItem = Me.GetItemAt(m_LastMouseX, m_LastMouseY)
        If Not item Is Nothing Then
            RaiseEvent ItemDoubleClicked(item.Index)
        End If
    End Sub

    ''' <summary>
    ''' A file drop takes priority. An internal move is handled only when no file list is present
    ''' and moving is allowed.
    ''' </summary>
    Private Sub ListViewEx_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles Me.DragDrop
        If m_AllowDropFiles AndAlso e.Data.GetDataPresent(DataFormats.FileDrop) Then
            RaiseEvent DropFiles(CType(e.Data.GetData(DataFormats.FileDrop), String()))
        ElseIf m_AllowMoveItems Then
            If Me.SelectedItems.Count = 0 Then Exit Sub
            ' Drop coordinates arrive in screen space and must be converted before hit-testing. A
            ' drop on empty space moves nothing and raises no events.
            Dim dragTargetPosition = Me.PointToClient(New Point(e.X, e.Y))
            Dim destination As ListViewItem = Me.GetItemAt(dragTargetPosition.X, dragTargetPosition.Y)
            If destination Is Nothing Then Exit Sub
            RaiseEvent BeginItemsMove()
            ' Clears the extra outline by writing the field directly, so no redraw is triggered
            ' here.
            m_SelectedIndicesEx = -1

            ' Snapshot of the selection taken before any ItemMoved handler runs, because handlers
            ' can reorder Items and change SelectedItems. The array has one spare slot that stays
            ' empty.
            Dim sourceCopy(Me.SelectedItems.Count) As ListViewItem
            For i = 0 To Me.SelectedItems.Count - 1
                sourceCopy(i) = Me.SelectedItems(i)
            Next

            ' shiftIndex counts items already placed after the destination when moving upward.
            ' SkipForward counts items moved from above the destination, which need no offset.
            Dim shiftIndex, ItemIndex, SkipForward As Integer
            Dim destIndex As Integer

            shiftIndex = 0
            destIndex = destination.Index
            SkipForward = 0

            For i = 0 To Me.SelectedItems.Count - 1
                Dim item As ListViewItem = sourceCopy(i)
                ' The index is read at each step, so it reflects moves made by earlier handlers.
                ItemIndex = item.Index
                ' When an upward move follows downward moves, placement restarts one slot past the
                ' destination.
                If (destIndex < ItemIndex) AndAlso (SkipForward > 0) Then
                    shiftIndex = 1
                    SkipForward = 0
                End If
                ' Trace with destination 2 and selected items 5 and 6: raises (5, 2), then shift
                ' becomes 1 and raises (6, 3). The block keeps its order.
                RaiseEvent ItemMoved(ItemIndex, destIndex + shiftIndex)
                If destIndex < ItemIndex Then
                    shiftIndex = shiftIndex + 1
                Else
                    SkipForward = SkipForward + 1
                End If
            Next
            RaiseEvent EndItemsMove()
        End If
    End Sub

    Private Sub ListViewEx_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles Me.DragEnter
        ' The move effect is granted only for the SelectedListViewItemCollection type that
        ' ItemDrag places in the drag data. A file list gets Copy. With neither, Effect keeps its
        ' incoming value.
        For iIndex = 0 To e.Data.GetFormats.Length - 1 ' Verify the data format.
            If m_AllowMoveItems Then
                If (e.Data.GetFormats.GetValue(iIndex).Equals("System.Windows.Forms.ListView+SelectedListViewItemCollection") = True) Then
                    e.Effect = DragDropEffects.Move  ' Verify that the item is the right type (ListView).
                    Exit For
                End If
            End If
            If m_AllowDropFiles Then
                If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                    e.Effect = DragDropEffects.Copy
                End If
            End If
        Next
    End Sub

    Private Sub ListViewEx_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragOver
        If m_AllowMoveItems Then
            Dim elemPresent As Boolean = False
            For i As Integer = 0 To e.Data.GetFormats.Length - 1
                If m_AllowMoveItems AndAlso
                   e.Data.GetFormats.GetValue(i).Equals("System.Windows.Forms.ListView+SelectedListViewItemCollection") Then
                    elemPresent = True
                    Exit For
                End If
            Next
            If elemPresent = False Then Exit Sub
            Dim p As Point = Me.PointToClient(New Point(e.X, e.Y))

            ' Edge bands are half a font height tall. For example, with a font height of 13, p.Y
            ' of 6 or less scrolls up, and p.Y at or above ClientSize.Height - 6 scrolls down.
            If p.Y <= Me.Font.Height \ 2 Then
                m_ScrollDirection = 0
            ElseIf p.Y >= Me.ClientSize.Height - (Me.Font.Height \ 2) Then
                m_ScrollDirection = 1
            Else
                m_ScrollDirection = -1
            End If

            ' The move effect is set before the hit test, so empty space inside the control still
            ' accepts the drag.
            e.Effect = DragDropEffects.Move
            Dim CurrentItem As ListViewItem = Me.GetItemAt(p.X, p.Y)
            If IsNothing(CurrentItem) Then Exit Sub
            ' DragOver fires repeatedly. Returning while over the same item avoids repainting on
            ' every mouse movement.
            If m_SavedHoverIndex = CurrentItem.Index Then Exit Sub
            ' BeginUpdate and EndUpdate wrap the un-tint of the old item and the tint of the new
            ' one, so they repaint together.
            Me.BeginUpdate()
            RestoreItemAppearance()
            m_SavedItem = CurrentItem
            m_SavedItemBackColor = m_SavedItem.BackColor
            m_SavedItemForeColor = m_SavedItem.ForeColor
            ' Alpha 100 makes the hover colour a translucent version of the selection colour.
            m_SavedItem.BackColor = Color.FromArgb(100, m_SelectedItemBackColor)
            m_SavedItem.ForeColor = Color.White
            Me.EndUpdate()
            m_SavedHoverIndex = CurrentItem.Index
        End If
    End Sub

    Private Sub RestoreItemAppearance()
        If Not m_SavedItem Is Nothing Then
            m_SavedItem.BackColor = m_SavedItemBackColor
            m_SavedItem.ForeColor = m_SavedItemForeColor
            m_SavedItem = Nothing
            ' Resetting to -1 lets the next DragOver highlight any item again, including the one
            ' just restored.
            m_SavedHoverIndex = -1
        End If
    End Sub

    Private Sub ListViewEx_DragLeave(ByVal sender As Object, ByVal e As EventArgs) Handles Me.DragLeave, Me.DragDrop
        ' No mouse-up follows a drag, so leaving or dropping ends the auto-scroll and the hover
        ' highlight as MouseUp does.
        m_ScrollDirection = -1
        RestoreItemAppearance()
    End Sub

    ''' <summary>
    ''' Paint order is background, bitmap, frame, text, focus rectangle, checkbox, then outline.
    ''' Later layers draw over earlier ones.
    ''' </summary>
    Private Sub listView1_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawListViewItemEventArgs) Handles Me.DrawItem
        If m_LockRendering = True Then
            e.DrawDefault = False : Exit Sub
        End If
        If m_CustomItemRendering Then
            e.DrawDefault = False
            e.DrawBackground()
            ' Items with no bitmap slot get only their background and text.
            If e.ItemIndex < m_BitmapCount Then
                Dim img As Image = m_BitmapArray(e.ItemIndex)
                Dim bounds = e.Bounds

                If m_ShowText = False Then
                    ' Without text the image is centred vertically. For example, bounds height 100
                    ' and image height 64 give Y + 18.
                    bounds.Y = bounds.Y + ((bounds.Height - m_ItemImageSize.Height) \ 2)
                Else
                    bounds.Y = bounds.Y + BITMAP_MARGIN_TOP
                End If

                If m_ItemImageSize.Width < bounds.Width Then
                    ' Centres the image horizontally when it is narrower than the cell. For
                    ' example, width 100 and image 80 give X + 10. CInt rounds halves to even, so
                    ' a difference of 21 also gives 10.
                    bounds.X = bounds.X + CInt(Math.Round(bounds.Width - m_ItemImageSize.Width) / 2)
                End If

                ' When selected, a tinted clone is drawn, so the stored bitmap is never altered.
                ' The clone is disposed straight after drawing.
                If e.Item.Selected Then
                    If Not img Is Nothing Then
                        Using bmpCopy As Bitmap = CType(img.Clone(), Bitmap)
                            Using g As Graphics = Graphics.FromImage(bmpCopy)
                                Using colorFilter As SolidBrush = New SolidBrush(Color.FromArgb(100, m_SelectedItemBackColor))
                                    g.FillRectangle(colorFilter, New Rectangle(0, 0, bmpCopy.Width, bmpCopy.Height))
                                End Using
                            End Using
                            e.Graphics.DrawImageUnscaled(bmpCopy, bounds)
                        End Using
                    Else
                        ' A slot holding Nothing is drawn as a block of ItemBackColor at the image
                        ' size, so empty and loaded items line up.
                        Using brush As New SolidBrush(m_ItemBackColor)
                            e.Graphics.FillRectangle(brush, New Rectangle(bounds.X, bounds.Y, m_ItemImageSize.Width, m_ItemImageSize.Height))
                        End Using
                    End If
                Else
                    If Not img Is Nothing Then
                        e.Graphics.DrawImageUnscaled(img, bounds)
                    Else
                        Using brush As New SolidBrush(m_ItemBackColor)
                            e.Graphics.FillRectangle(brush, New Rectangle(bounds.X, bounds.Y, m_ItemImageSize.Width, m_ItemImageSize.Height))
                        End Using
                    End If
                End If

                ' Draws two lines along the top and left edges (lighter outside, darker inside)
                ' and near-white lines along the right and bottom edges of the image area.
                If m_Items3DBorder Then
                    Using pen As Pen = New Pen(Color.FromArgb(255, 160, 160, 160))
                        e.Graphics.DrawLine(pen, bounds.X, bounds.Y, bounds.X + m_ItemImageSize.Width - 1, bounds.Y)
                        e.Graphics.DrawLine(pen, bounds.X, bounds.Y, bounds.X, bounds.Y + m_ItemImageSize.Height - 1)
                    End Using

                    Using pen As Pen = New Pen(Color.FromArgb(255, 105, 105, 105))
                        e.Graphics.DrawLine(pen, bounds.X + 1, bounds.Y + 1, bounds.X + m_ItemImageSize.Width - 2, bounds.Y + 1)
                        e.Graphics.DrawLine(pen, bounds.X + 1, bounds.Y + 1, bounds.X + 1, bounds.Y + m_ItemImageSize.Height - 2)
                    End Using

                    Using pen As Pen = New Pen(Color.FromArgb(255, 227, 227, 227))
                        e.Graphics.DrawLine(pen, bounds.X + m_ItemImageSize.Width, bounds.Y + 1, bounds.X + m_ItemImageSize.Width, bounds.Y + m_ItemImageSize.Height - 1)
                        e.Graphics.DrawLine(pen, bounds.X + 1, bounds.Y + m_ItemImageSize.Height, bounds.X + m_ItemImageSize.Width - 1, bounds.Y + m_ItemImageSize.Height)
                    End Using
                End If

            End If

            If m_ShowText Then

                Dim tBounds = e.Bounds
                tBounds.X = tBounds.X + m_TextMarginLeft
                tBounds.Width = tBounds.Width - m_TextMarginLeft

                ' The text area starts under the image. For example, image height 64 with zero
                ' margins moves the top down 66 and shrinks the height by 66.
                tBounds.Y = tBounds.Y + ((m_ItemImageSize.Height + 2 + TEXT_MARGIN_TOP + m_textMarginTop))
                tBounds.Height = tBounds.Height - (m_ItemImageSize.Height + 2 + TEXT_MARGIN_TOP + m_textMarginTop)
                Using sf As New StringFormat
                    sf.Alignment = m_HorizontalTextAlignment
                    sf.LineAlignment = m_VerticalTextAlignment
                    If e.Item.Selected Then
                        Dim x As Integer, y As Integer
                        ' Measures the wrapped text so the highlight covers only the text's
                        ' extent. The x and y below follow the StringFormat alignment, which keeps
                        ' the fill under the string.
                        Dim sizeText = e.Graphics.MeasureString(e.Item.Text, e.Item.Font, New SizeF(CSng(tBounds.Width), CSng(tBounds.Height)), sf)
                        Using b As New SolidBrush(m_SelectedItemBackColor)

                            Select Case m_VerticalTextAlignment
                                Case StringAlignment.Near
                                    y = tBounds.Y
                                Case StringAlignment.Center
                                    y = tBounds.Y + (CInt((tBounds.Height - sizeText.Height) / 2))
                                Case StringAlignment.Far
                                    y = tBounds.Y + (CInt(tBounds.Height - sizeText.Height))
                            End Select

                            Select Case m_HorizontalTextAlignment
                                Case StringAlignment.Near
                                    x = tBounds.X
                                Case StringAlignment.Center
                                    x = tBounds.X + (CInt((tBounds.Width - sizeText.Width) / 2))
                                Case StringAlignment.Far
                                    x = tBounds.X + (CInt(tBounds.Width - sizeText.Width))
                            End Select

                            e.Graphics.FillRectangle(b, x, y, sizeText.Width, sizeText.Height)
                        End Using
                        ' Selected text is white so it reads against the filled highlight.
                        e.Graphics.DrawString(e.Item.Text, e.Item.Font, Brushes.White, tBounds, sf)
                    Else
                        Using b As New SolidBrush(e.Item.ForeColor)
                            e.Graphics.DrawString(e.Item.Text, e.Item.Font, b, tBounds, sf)
                        End Using
                    End If
                End Using
            End If
        Else
            e.DrawDefault = True
        End If

        ' The focus rectangle is drawn even when the default drawing path is used.
        If m_DrawFocus Then e.DrawFocusRectangle()

        If m_CheckBoxesEx Then
            If e.Item.Checked Then
                ' Both states draw at the same computed position, so the MouseUp hit test matches
                ' what is painted.
                ControlPaint.DrawCheckBox(e.Graphics, Me.GetCheckBoxX(e.Item), Me.GetCheckBoxY(e.Item), CHECKBOX_WIDTH, CHECKBOX_HEIGHT, ButtonState.Checked)
            Else
                ControlPaint.DrawCheckBox(e.Graphics, Me.GetCheckBoxX(e.Item), Me.GetCheckBoxY(e.Item), CHECKBOX_WIDTH, CHECKBOX_HEIGHT, ButtonState.Normal)
            End If
        End If

        ' Outlines the extra index over the full item bounds, on top of everything else.
        If m_SelectedIndicesEx = e.Item.Index Then
            Using pen As New Pen(m_SelectedItemBackColor)
                e.Graphics.DrawRectangle(pen, e.Item.Bounds)
            End Using
        End If
    End Sub

    Private Sub ListViewEx_ItemDrag(ByVal sender As Object, ByVal e As ItemDragEventArgs) Handles Me.ItemDrag
        ' Drag data is the SelectedItems collection, whose type name is what DragEnter and
        ' DragOver check for.
        DoDragDrop(SelectedItems, DragDropEffects.Move)
    End Sub

    Private Sub ListViewEx_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        Dim item As ListViewItem = Me.GetItemAt(e.X, e.Y)
        If Not item Is Nothing Then
            ' The WinForms button value is converted by a helper before the event is raised.
            RaiseEvent ItemClicked(item.Index, modHelper.ToGdPictureMouseButton(e.Button))
        End If
    End Sub

    Private Sub ListViewEx_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseUp
        ' Stored before the checkbox test because DoubleClick later reads these values.
        m_LastMouseX = e.X
        m_LastMouseY = e.Y
        ' Clears any drag scrolling and hover tint left over from a drag.
        m_ScrollDirection = -1
        RestoreItemAppearance()
        If m_CheckBoxesEx Then
            ' Probes 19 pixels to the right because the box can sit at or left of the item's left
            ' edge. The exact inclusive rectangle test below then decides the hit.
            Dim item As ListViewItem = Me.GetItemAt(e.X + CHECKBOX_WIDTH + CHECKBOX_MARGIN_LEFT, e.Y)
            If Not item Is Nothing Then
                Dim x = GetCheckBoxX(item), y = GetCheckBoxY(item)
                If (m_LastMouseX >= x) AndAlso (m_LastMouseX <= CInt(x + CHECKBOX_WIDTH)) AndAlso
                (m_LastMouseY >= y) AndAlso (m_LastMouseY <= CInt(y + CHECKBOX_HEIGHT)) Then
                    ' Toggles, repaints only this item, then reports the new state.
                    item.Checked = Not item.Checked
                    Me.RedrawItems(item.Index, item.Index, False)
                    RaiseEvent ItemCheckedEx(item.Index, item.Checked)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs only when the host has supplied and started a timer through SetTimer.
    ''' </summary>
    Private Sub m_Timer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_Timer.Tick
        If m_ScrollDirection <> -1 Then
            ' This only scrolls while a drag is inside an edge band set by DragOver. MouseUp,
            ' DragLeave and DragDrop reset the direction to -1.
            WinApiInvokes.modWinapi.SendMessage(Me.Handle, WinApiInvokes.modWinapi.WM_VSCROLL, m_ScrollDirection, vbNull)
        End If
    End Sub

    ''' <summary>
    ''' The caller owns the timer's interval, start and disposal. Dispose here only drops the
    ''' reference.
    ''' </summary>
    Public Sub SetTimer(ByVal timer As System.Windows.Forms.Timer)
        m_Timer = timer
    End Sub

    ''' <summary>
    ''' Appends capacity empty slots so that setBitmapAt can fill indices up to the new count. A
    ''' negative capacity sets Capacity below Count, which List rejects with an exception.
    ''' </summary>
    Public Sub addCapacity(ByVal capacity As Integer)
        Dim newCapacity As Integer = m_BitmapCount + capacity
        m_BitmapArray.Capacity = newCapacity
        For i As Integer = Nothing To capacity - 1
            m_BitmapArray.Add(Nothing)
        Next
        m_BitmapCount = newCapacity
    End Sub

    Public Sub setBitmapAt(ByVal index As Integer, ByVal bitmap As Bitmap, ByVal disposeCurrent As Boolean)
        ' Optionally disposes the bitmap being replaced. Out-of-range indices throw from the list.
        If disposeCurrent AndAlso Not m_BitmapArray(index) Is Nothing Then m_BitmapArray(index).Dispose()
        m_BitmapArray(index) = bitmap
    End Sub

    Public Function getBitmapAt(ByVal index As Integer) As Bitmap
        ' Returns the stored reference, which may be Nothing for an empty slot.
        Return m_BitmapArray(index)
    End Function

    Public Sub insertBitmapAt(ByVal index As Integer, ByVal bitmap As Bitmap)
        ' Shifts later bitmaps up one slot, matching an item insertion so indices stay aligned.
        m_BitmapArray.Insert(index, bitmap)
        m_BitmapCount = m_BitmapCount + 1
    End Sub

    Public Sub addBitmap(ByVal bitmap As Bitmap)
        m_BitmapArray.Add(bitmap)
        m_BitmapCount = m_BitmapCount + 1
    End Sub

    Public Sub removeBitmapAt(ByVal index As Integer, ByVal dispose As Boolean)
        ' Shifts later bitmaps down one slot. The count is decremented only after the removal
        ' succeeds.
        If dispose AndAlso Not m_BitmapArray(index) Is Nothing Then m_BitmapArray(index).Dispose()
        m_BitmapArray.RemoveAt(index)
        m_BitmapCount = m_BitmapCount - 1
    End Sub

    Public Sub ClearBitmaps()
        ' Disposes every non-empty bitmap before emptying the list. Assigning Nothing to the
        ' Integer count sets it to 0.
        If m_BitmapCount <= 0 Then Exit Sub
        For i As Integer = Nothing To m_BitmapCount - 1
            If Not m_BitmapArray(i) Is Nothing Then m_BitmapArray(i).Dispose()
        Next
        m_BitmapArray.Clear()
        m_BitmapCount = Nothing
    End Sub

#End Region

#Region " Constructor - Destructor "

    Public Sub New()
        MyBase.New()
        ' A font failure is swallowed, so the control keeps its default font.
        Try
            Me.Font = New Font("Microsoft Sans Serif", 0.11, FontStyle.Regular, GraphicsUnit.Inch, 0)
        Catch
        End Try
        Me.AccessibleRole = AccessibleRole.None
        Me.Activation = ItemActivation.OneClick
        Me.Alignment = ListViewAlignment.Default
        Me.Dock = DockStyle.Fill
        Me.HeaderStyle = ColumnHeaderStyle.None
        Me.HideSelection = False
        Me.ImeMode = Windows.Forms.ImeMode.Hangul
        Me.MultiSelect = False
        Me.AllowDrop = True
        ' OwnerDraw routes item painting to the DrawItem handler. The style flags below turn on
        ' double buffering and let all painting happen in WM_PAINT.
        Me.OwnerDraw = True
        m_DrawFocus = False
        m_SelectedIndicesEx = -1
        m_AllowMoveItems = False
        m_AllowDropFiles = False
        m_CustomItemRendering = True
        m_ShowText = True
        m_Items3DBorder = True
        m_VerticalTextAlignment = StringAlignment.Center
        m_HorizontalTextAlignment = StringAlignment.Center
        m_CheckBoxesMarginLeft = 0
        m_CheckBoxesMarginTop = 0
        m_TextMarginLeft = 0
        m_textMarginTop = 0
        m_ImageList = New ImageList
        m_ImageList.ColorDepth = ColorDepth.Depth32Bit
        m_ImageList.TransparentColor = Color.Transparent
        Me.LargeImageList = m_ImageList
        ' Assigns an item sorter of the ListViewItemComparer type.
        Me.ListViewItemSorter = New ListViewItemComparer
        Me.SetStyle(System.Windows.Forms.ControlStyles.OptimizedDoubleBuffer, True)
        Me.SetStyle(System.Windows.Forms.ControlStyles.SupportsTransparentBackColor, True)
        Me.SetStyle(System.Windows.Forms.ControlStyles.AllPaintingInWmPaint, True)
        Me.UpdateStyles()
    End Sub

    ''' <summary>
    ''' When disposing is False, only the timer reference is dropped here. Bitmaps and the
    ''' ImageList are disposed only when disposing is True. The base control is disposed either way.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The flag lets repeated Dispose calls skip the cleanup, while the base call still runs
        ' each time.
        If m_Disposed = False Then
            If disposing Then
                ClearBitmaps()
                m_ImageList.Dispose()
            End If
            m_Timer = Nothing
            m_Disposed = True
        End If
        MyBase.Dispose(disposing)
    End Sub

    Public Overloads Sub Dispose()
        ' Runs the managed cleanup and suppresses finalization.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
#End Region
