' Shows a scrollable strip of thumbnails in a WinForms user control that can also be hosted
' through COM. It fills the strip from a directory, a list of files, a multi-page image ID, a PDF
' object or a document viewer, and it also accepts single images or streams. Each item sits at the
' same index in the inner ListViewEx items, its bitmap store and m_ExtraItemsProperties, and
' m_ItemCount matches them. GenNextThumb makes thumbnails lazily by walking a 1-based cursor
' through unloaded entries, on a BackgroundWorker for file sources and on a 5 ms UI timer
' otherwise. Edits that shift indices stop the worker first and restart it afterwards.
Imports TorreZo.modHelper
Imports TorreZo.modUnlock
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic

''' <summary>
''' The three Guid constants below feed this attribute so the class, its interface and its event
''' interface keep fixed COM identities; changing any of them changes what COM clients see.
''' </summary>
<ComClass(ThumbnailEx.ClassId, ThumbnailEx.InterfaceId, ThumbnailEx.EventsId)> _
<ToolboxBitmap(GetType(ThumbnailEx), "thumbnailex.bmp")> _
Public Class ThumbnailEx
    Inherits System.Windows.Forms.UserControl

    'Added to be used as VB6 control (replaces corresponding interface)
    Public Const ClassId As String = "C8D800CA-0872-4020-BA11-A19DB6B0AA7B"
    Public Const InterfaceId As String = "BDBD29B8-55C4-4A31-861D-9719CE84B907"
    Public Const EventsId As String = "C5F9A03B-CA49-470D-8058-D11DE1E1B04C"

    ''' <summary>
    ''' Placeholder text meaning no label has been chosen yet. SetupListView, IncreaseListView and
    ''' GenNextThumb replace it with the file name or "Page n", and the progress handlers copy Text
    ''' to the list only when it differs from this value.
    ''' </summary>
    Private Const NOTDEF_ITEM_TEXT As String = ".notdef"

    ''' <summary>
    ''' Runs GenNextThumb off the UI thread for file sources. The constructor starts it idle, and
    ''' loaders and edits restart it. Its loop ends by itself once m_AllItemsLoaded is set, loading
    ''' is paused or cancellation is requested.
    ''' </summary>
    Private WithEvents m_BackGroundWorker As New BackgroundWorker
    ''' <summary>
    ''' Polls GenNextThumb on the UI thread for viewer, image and PDF sources, where
    ''' m_UseBackgroundWorker is False. Its handler returns at once while worker mode is on.
    ''' </summary>
    Private WithEvents m_Timer As New System.Windows.Forms.Timer

    ''' <summary>
    ''' Chooses which of the two generators runs. File loaders set it True, and viewer, image and
    ''' PDF loaders set it False. ClearAllItems leaves it unchanged.
    ''' </summary>
    Private m_UseBackgroundWorker As Boolean = True

    ''' <summary>
    ''' Inner list that displays the items and keeps their bitmaps. Its events are handled below and
    ''' are also forwarded as this control's own events by MapControlEvents.
    ''' </summary>
    Private WithEvents m_ListViewEx As New ListViewEx
    ''' <summary>
    ''' Assigned only by LoadFromGdViewer_Internal. Because the field is WithEvents, assigning it
    ''' subscribes m_GdViewerSrc_PageChanged, and setting it to Nothing in ClearAllItems drops that
    ''' subscription.
    ''' </summary>
    Private WithEvents m_GdViewerSrc As GdViewer = Nothing
    ''' <summary>
    ''' Taken from the viewer at load time so the annotation callbacks below can queue a redraw of
    ''' the thumbnail for the viewer's current page.
    ''' </summary>
    Private WithEvents m_AnnotationManager As AnnotationManager = Nothing
    'This list holds the files/items details
    Private m_ExtraItemsProperties As New List(Of ExtraItemProperties)

    ''' <summary>
    ''' Image ID used as the page source in ThumbsSourceGdPictureImage mode, or 0 when no image is
    ''' loaded. ClearAllItems only resets it to 0 without disposing it, so the image stays with the
    ''' caller.
    ''' </summary>
    Private m_GdPictureImageSrc As Int32 = 0
    ''' <summary>
    ''' PDF object used as the page source in ThumbsSourcePDF mode. Like the image ID, ClearAllItems
    ''' drops it but does not dispose it.
    ''' </summary>
    Private m_PdfSrc As GdPicturePDF

    ''' <summary>
    ''' Tells GenNextThumb, SetupListView, UpdateItemFocus and the selection handlers where pages
    ''' come from. Only ThumbsSourceFiles entries carry a file path, and ThumbsSourceGdViewer is the
    ''' only mode in which selection drives a viewer.
    ''' </summary>
    Private Enum ThumbsSource As Integer
        'nothing loaded
        ThumbsSourceNone = 0
        'loaded from a GdViewer use page thumbnail as item image
        ThumbsSourceGdViewer = 1
        'loaded from a GdPictureImage ID use ID as source for thumbnails
        ThumbsSourceGdPictureImage = 2
        'loaded from a GdPicturePDF use ID as source for thumbnails
        ThumbsSourcePDF = 3
        'loaded from a file directory
        ThumbsSourceFiles = 4
    End Enum

    ''' <summary>
    ''' ThumbsSourceNone together with a nonzero m_ItemCount marks items added one by one with no
    ''' source that can regenerate them. Size and colour changes then leave the existing thumbnails
    ''' as they are.
    ''' </summary>
    Private m_ThumbnailSource As ThumbsSource = ThumbsSource.ThumbsSourceNone

    ''' <summary>
    ''' Shared imaging object used to build thumbnails. Its GetStat reports the status of the last
    ''' call, which SetItemBitmap and the AddItem methods read right after creating a thumbnail.
    ''' </summary>
    Private m_GdPictureImaging As New GdPictureImaging

    'last loaded page for GdPictureImage source
    'last clicked page for GdViewer source
    Private m_CurrentPage As Int32 = 0

    'used to synchronize itemmoved event return with selected item
    Private m_BakSelecteditemEx As ListViewItem = Nothing


    'currently generating thumbnail index
    Private m_NextGenThumbnail As Integer = 0
    'index of last generated thumbnail
    Private m_LastPageThumbnail As Integer = 0

    ''' <summary>
    ''' Number of items, kept equal to m_ListViewEx.Items.Count and m_ExtraItemsProperties.Count by
    ''' the load, add, insert and remove paths. Index checks throughout compare against this value
    ''' rather than against the lists.
    ''' </summary>
    Private m_ItemCount As Int32 = 0

    ''' <summary>
    ''' False while some entry still lacks a thumbnail. Both generators stop when it is True, and
    ''' GenNextThumb sets it again once its scan finds no unloaded entry.
    ''' </summary>
    Private m_AllItemsLoaded As Boolean = True
    ''' <summary>
    ''' True when the image source holds several pages. GenNextThumb then selects each page before
    ''' making its thumbnail, and UpdateItemFocus reads the image's current page.
    ''' </summary>
    Private m_IsMultiPageImage As Boolean = False

    ''' <summary>
    ''' Lets the host make m_GdViewerSrc_PageChanged ignore page changes in the viewer.
    ''' </summary>
    Private m_LockGdViewerEvents As Boolean = False

    ''' <summary>
    ''' When True, generation covers every item. When False, GenNextThumb stops at
    ''' m_LastPageThumbnail, the end of the window that UpdateItem0 derives from the scroll
    ''' position.
    ''' </summary>
    Private m_PreloadAllItems As Boolean = True
    ''' <summary>
    ''' Set while this code changes the selection or moves items. It keeps the list's selection,
    ''' check, scroll and resize handlers from echoing the change back to the viewer or to the host.
    ''' </summary>
    Private m_LockListViewEvents As Boolean = False
    Private m_AllowDropFiles As Boolean = False
    ''' <summary>
    ''' True between a mouse press and its release on the list. Selection changes made during a
    ''' press skip the viewer sync and SelectedThumbnailChanged, and m_ListViewEx_MouseUp does the
    ''' viewer sync once the button is released.
    ''' </summary>
    Private m_InMouseDown As Boolean = False
    Private m_DisplayAnnotations As Boolean = True


    ''' <summary>
    ''' Thumbnail size in pixels, kept between 1 and 256 by ThumbnailSize_Internal. It is passed to
    ''' the thumbnail builders and to the PDF zoom computations.
    ''' </summary>
    Private m_ThumbnailWidth As Int32 = 64
    Private m_ThumbnailHeight As Int32 = 64

    ''' <summary>
    ''' While True, both generator loops stop producing thumbnails. The setter restarts the worker
    ''' when loading resumes.
    ''' </summary>
    Private m_PauseThumbsLoading As Boolean = False

    ''' <summary>
    ''' Reports the inverse of the list's AllowDrop. Setting it True turns off the list's own drop
    ''' handling and clears AllowDropFiles and AllowMoveItems. Setting either of those to True sets
    ''' OwnDrop back to False, so drops go either to the host or to the list.
    ''' </summary>
    Property OwnDrop() As Boolean
        Get
            OwnDrop = Not m_ListViewEx.AllowDrop
        End Get
        Set(ByVal value As Boolean)
            m_ListViewEx.AllowDrop = Not value
            If value Then
                AllowDropFiles = False
                AllowMoveItems = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Pausing first recomputes the visible window, so a later resume starts from what is on
    ''' screen. Resuming restarts the worker only in worker mode and only if it has finished. In
    ''' timer mode the next tick continues because the tick checks the flag itself.
    ''' </summary>
    Property PauseThumbsLoading() As Boolean
        Get
            PauseThumbsLoading = m_PauseThumbsLoading
        End Get
        Set(ByVal value As Boolean)
            m_PauseThumbsLoading = value
            If m_PauseThumbsLoading Then
                UpdateItem0()
            End If
            If m_UseBackgroundWorker Then
                If Not m_PauseThumbsLoading And Not Me.m_BackGroundWorker.IsBusy Then
                    m_BackGroundWorker.RunWorkerAsync()
                End If
            End If

        End Set
    End Property

    ''' <summary>
    ''' Only stores the flag. Thumbnails already generated keep their look until ReloadThumbnails,
    ''' RedrawItem or a size or colour change regenerates them.
    ''' </summary>
    Property DisplayAnnotations() As Boolean
        Get
            DisplayAnnotations = m_DisplayAnnotations
        End Get
        Set(ByVal value As Boolean)
            m_DisplayAnnotations = value
        End Set
    End Property

    ''' <summary>
    ''' A real change recomputes the window at once, so turning preload off immediately limits
    ''' GenNextThumb to the items around the scroll position.
    ''' </summary>
    Property PreloadAllItems() As Boolean
        Get
            PreloadAllItems = m_PreloadAllItems
        End Get
        Set(ByVal value As Boolean)
            If m_PreloadAllItems <> value Then
                m_PreloadAllItems = value
                UpdateItem0()
            End If
        End Set
    End Property

    ReadOnly Property AllItemsLoaded() As Boolean
        Get
            AllItemsLoaded = m_AllItemsLoaded
        End Get
    End Property

#Region " Events mapping. "

#Region "Internal event raisers"


    ''' <summary>
    ''' Wires the inner list's mouse and key events to the raisers below, so hosts that subscribe to
    ''' this control's shadowed events receive them. UnmapControlEvents removes the same twelve
    ''' handlers, so the two lists must be changed together.
    ''' </summary>
    Private Sub MapControlEvents(ByVal C As Control)
        AddHandler C.MouseEnter, AddressOf RaiseMouseEnter
        AddHandler C.MouseHover, AddressOf RaiseMouseHover
        AddHandler C.MouseDown, AddressOf RaiseMouseDown
        AddHandler C.Click, AddressOf RaiseClick
        AddHandler C.MouseUp, AddressOf RaiseMouseUp
        AddHandler C.DoubleClick, AddressOf RaiseDoubleClick
        AddHandler C.MouseWheel, AddressOf RaiseMouseWheel
        AddHandler C.MouseMove, AddressOf RaiseMouseMove
        AddHandler C.MouseLeave, AddressOf RaiseMouseLeave
        AddHandler C.KeyDown, AddressOf RaiseKeyDown
        AddHandler C.KeyPress, AddressOf RaiseKeyPress
        AddHandler C.KeyUp, AddressOf RaiseKeyUp
    End Sub

    Private Sub UnmapControlEvents(ByVal C As Control)
        RemoveHandler C.MouseEnter, AddressOf RaiseMouseEnter
        RemoveHandler C.MouseHover, AddressOf RaiseMouseHover
        RemoveHandler C.MouseDown, AddressOf RaiseMouseDown
        RemoveHandler C.Click, AddressOf RaiseClick
        RemoveHandler C.MouseUp, AddressOf RaiseMouseUp
        RemoveHandler C.DoubleClick, AddressOf RaiseDoubleClick
        RemoveHandler C.MouseWheel, AddressOf RaiseMouseWheel
        RemoveHandler C.MouseMove, AddressOf RaiseMouseMove
        RemoveHandler C.MouseLeave, AddressOf RaiseMouseLeave
        RemoveHandler C.KeyDown, AddressOf RaiseKeyDown
        RemoveHandler C.KeyPress, AddressOf RaiseKeyPress
        RemoveHandler C.KeyUp, AddressOf RaiseKeyUp
    End Sub

    Private Sub RaiseMouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent MouseEnter(Me, EventArgs.Empty)
    End Sub

    Private Sub RaiseMouseHover(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent MouseHover(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The mouse coordinates are recomputed from the current cursor position relative to this
    ''' control instead of being taken from the list's event, so they are in this control's client
    ''' space. Button, Clicks and Delta are copied from the original event, and the other mouse
    ''' raisers below work the same way.
    ''' </summary>
    Private Sub RaiseMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim p As Point = Me.PointToClient(MousePosition)
        Dim ee As New MouseEventArgs(e.Button, e.Clicks, p.X, p.Y, e.Delta)
        RaiseEvent MouseDown(Me, ee)
    End Sub

    Private Sub RaiseClick(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent Click(Me, EventArgs.Empty)
    End Sub

    Private Sub RaiseMouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim p As Point = Me.PointToClient(MousePosition)
        Dim ee As New MouseEventArgs(e.Button, e.Clicks, p.X, p.Y, e.Delta)
        RaiseEvent MouseUp(Me, ee)
    End Sub

    Private Sub RaiseDoubleClick(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent DoubleClick(Me, EventArgs.Empty)
    End Sub

    Private Sub RaiseMouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim p As Point = Me.PointToClient(MousePosition)
        Dim ee As New MouseEventArgs(e.Button, e.Clicks, p.X, p.Y, e.Delta)
        RaiseEvent MouseWheel(Me, ee)
    End Sub

    Private Sub RaiseMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim p As Point = Me.PointToClient(MousePosition)
        Dim ee As New MouseEventArgs(e.Button, e.Clicks, p.X, p.Y, e.Delta)
        RaiseEvent MouseMove(Me, ee)
    End Sub

    Private Sub RaiseMouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent MouseLeave(Me, EventArgs.Empty)
    End Sub

    Private Sub RaiseKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        RaiseEvent KeyDown(Me, e)
    End Sub

    Private Sub RaiseKeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        RaiseEvent KeyPress(Me, e)
    End Sub

    Private Sub RaiseKeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
        RaiseEvent KeyUp(Me, e)
    End Sub

#End Region

#Region "Events Map"

    ''' <summary>
    ''' Shadows hides the UserControl events of the same name, so hosts receive the versions raised
    ''' from the inner list with Me as sender.
    ''' </summary>
    Public Shadows Event MouseEnter As EventHandler

    Public Shadows Event MouseHover As EventHandler

    Public Shadows Event MouseDown As MouseEventHandler

    Public Shadows Event Click As EventHandler

    Public Shadows Event MouseUp As MouseEventHandler

    Public Shadows Event DoubleClick As EventHandler

    Public Shadows Event MouseWheel As MouseEventHandler

    Public Shadows Event MouseMove As MouseEventHandler

    Public Shadows Event MouseLeave As EventHandler

    Public Shadows Event KeyDown As KeyEventHandler

    Public Shadows Event KeyPress As KeyPressEventHandler

    Public Shadows Event KeyUp As KeyEventHandler

#End Region

#End Region

    ''' <summary>
    ''' Converts the list's scrollbar state into the 1-based generation window from
    ''' m_NextGenThumbnail to m_LastPageThumbnail, which applies when PreloadAllItems is off. It
    ''' runs after scrolls, resizes, selection changes and loads. It also moves the generation
    ''' cursor, so calling it during loading makes GenNextThumb restart near the visible items. It
    ''' exits on a disposed control because reading the scroll state needs the list's handle.
    ''' </summary>
    Private Sub UpdateItem0()
        Dim nPos As Int32, nMin As Int32, nMax As Int32, nPage As Int32, nTrackPos As Int32
        If Me.IsDisposed Then
            Exit Sub
        End If
        ' Reads the scroll range, page size and position of the list through its Handle into the
        ' five locals, which are passed by reference.
        m_ListViewEx.ScrollInfo(m_ListViewEx.Handle, nMin, nMax, nPage, nPos, nTrackPos)
        ' A page size of zero means there is no usable scroll information, so the window falls
        ' back to all items.
        If nPage > 0 Then
            ' si is how many scroll pages the range holds, vi how many pages are scrolled past,
            ' and vj how many items fit in one page. Example: nMin 0, nMax 999, nPage 100, nPos
            ' 300 and 50 items give si 9.99, vi 3, vj about 5.005 and vk 6.
            Dim si As Double = (CType(nMax, Double) - CType(nMin, Double)) / nPage
            If si > 0 Then
                Dim vi As Double = CType(nPos, Double) / CType(nPage, Double)
                Dim vj As Double = m_ItemCount / si
                Dim vk As Int32 = Math.Ceiling(vj)
                ' The window starts one item before the first visible one. In the example, Floor(3
                ' × 5.005) − 1 = 14.
                m_NextGenThumbnail = Math.Floor(vi * vj) - 1
                ' The window ends one page plus a margin past the visible start. In the example,
                ' Ceiling(15.015) + 6 + 2 + Round(0.5005) = 16 + 8 + 1 = 25, so items 14 to 25 are
                ' generated first.
                m_LastPageThumbnail = (Math.Ceiling(vi * vj) + vk + 2) + Math.Round((vj / 10))
            Else
                m_NextGenThumbnail = 1
                m_LastPageThumbnail = m_ItemCount
            End If
        Else
            m_NextGenThumbnail = 1
            m_LastPageThumbnail = m_ItemCount
        End If

        ' Both ends are clamped to 1..m_ItemCount. With zero items both ends become 1, and
        ' GenNextThumb then rejects the cursor because it exceeds the count.
        If m_NextGenThumbnail > m_ItemCount Then
            m_NextGenThumbnail = m_ItemCount
        End If
        If m_NextGenThumbnail < 1 Then
            m_NextGenThumbnail = 1
        End If

        If m_LastPageThumbnail > m_ItemCount Then
            m_LastPageThumbnail = m_ItemCount
        End If
        If m_LastPageThumbnail < 1 Then
            m_LastPageThumbnail = 1
        End If
    End Sub

    ''' <summary>
    ''' Replaces the property list with ItemCount unloaded entries carrying the placeholder text,
    ''' for page-based sources whose entries have no file path, and marks loading as pending. It
    ''' does not release custom bitmaps of the old list, and its callers run ClearAllItems first.
    ''' </summary>
    Private Sub InitItemsProperties(ByVal ItemCount As Int32)
        Dim I As Int32

        m_ExtraItemsProperties = New List(Of ExtraItemProperties)(ItemCount)
        For I = 1 To ItemCount
            m_ExtraItemsProperties.Add(New ExtraItemProperties(False))
        Next I
        m_AllItemsLoaded = False
    End Sub

    ''' <summary>
    ''' Appends a property entry for one file if its format is recognised; a PDF is accepted only
    ''' when the document imaging license check passes. Otherwise FileTypeNotSupported lets the host
    ''' supply a replacement image ID through its ByRef argument. A nonzero ID is cloned into the
    ''' new entry, and the host's image is disposed here if the host asked for that. The result is
    ''' True only for recognised files, so callers count entries instead of relying on it.
    ''' </summary>
    Private Function CollectFile(ByVal filePath As String) As Boolean

        Dim addToList As Boolean = False

        Dim DocFormat As DocumentFormat = Globals.GdPictureBitmapManager.GetDocumentFormatFromFile(filePath)

        If DocFormat <> DocumentFormat.DocumentFormatUNKNOWN Then
            If DocFormat = DocumentFormat.DocumentFormatPDF Then
                If modUnlock.CheckLicenseDocumentImaging(False) Then
                    addToList = True
                End If
            Else
                addToList = True
            End If
        End If

        If addToList Then
            Me.m_ExtraItemsProperties.Add(New ExtraItemProperties(filePath))
        Else
            Dim customBmp As Int32 = 0
            Dim releaseImage As Boolean = False
            RaiseEvent FileTypeNotSupported(filePath, customBmp, releaseImage)
            ' An Int32 used in an If is True when nonzero, so 0 means the host supplied nothing
            ' and the file is skipped.
            If customBmp Then
                'should the user forget to release this bmp ... don't blame me ! :-)
                Me.m_ExtraItemsProperties.Add(New ExtraItemProperties(filePath, customBmp))
                If releaseImage Then
                    Globals.GdPictureBitmapManager.DisposeImage(customBmp)
                End If
            End If
        End If

        CollectFile = addToList

    End Function


    ''' <summary>
    ''' Feeds every file matching the patterns in folder, and optionally in its subfolders, to
    ''' CollectFile. An exception stops the walk and becomes the returned status, but entries
    ''' already appended stay in the list, so LoadFromDirectory_Internal discards them on failure.
    ''' </summary>
    Private Function CollectFiles(ByVal folder As String, ByVal includeSubDirectories As Boolean, ByVal searchPattern() As String) As GdPictureStatus
        Dim g As GdPictureStatus = GdPictureStatus.OK
        Dim Y As FileIO.SearchOption
        If includeSubDirectories Then
            Y = FileIO.SearchOption.SearchAllSubDirectories
        Else
            Y = FileIO.SearchOption.SearchTopLevelOnly
        End If

        Try
            Dim item As String
            For Each item In My.Computer.FileSystem.GetFiles(folder, Y, searchPattern)
                Me.CollectFile(item)
            Next item
        Catch ex As Exception
            g = modHelper.ToGdPictureStatus(ex)
        End Try

        Return g

    End Function

    ''' <summary>
    ''' Empties both the items and the bitmap store of the inner list. The property entries are
    ''' handled separately: ReinitExtraItems discards them, while ReloadThumbnails keeps them.
    ''' </summary>
    Private Sub ReinitLists()
        m_ListViewEx.Clear()
        m_ListViewEx.ClearBitmaps()
    End Sub

    ''' <summary>
    ''' Disposes the cloned custom bitmaps held by entries whose CustomBitmap is nonzero before
    ''' emptying the list, because each entry owns its clone.
    ''' </summary>
    Private Sub ReinitExtraItems()
        If m_ExtraItemsProperties.Count = 0 Then Exit Sub
        For I As Integer = 0 To m_ExtraItemsProperties.Count - 1
            If m_ExtraItemsProperties(I).CustomBitmap Then
                Globals.GdPictureBitmapManager.DisposeImage(m_ExtraItemsProperties(I).CustomBitmap)
            End If
        Next
        m_ExtraItemsProperties.Clear()
    End Sub

    ''' <summary>
    ''' Returns the control to its empty state. The worker is stopped first because it reads the
    ''' property list and the item count that are reset here. With m_ItemCount at 0, UpdateItem0
    ''' sets both window ends to 1, and setting m_AllItemsLoaded keeps both generators idle. The
    ''' source objects are dropped but not disposed, and m_UseBackgroundWorker is left for the next
    ''' loader to set.
    ''' </summary>
    Public Sub ClearAllItems()
        StopBackgroundWorker()
        m_ItemCount = 0
        ReinitLists()

        m_ThumbnailSource = ThumbsSource.ThumbsSourceNone
        m_AnnotationManager = Nothing
        m_GdViewerSrc = Nothing
        m_PdfSrc = Nothing

        ReinitExtraItems()

        m_GdPictureImageSrc = 0
        m_CurrentPage = 0
        UpdateItem0()
        m_AllItemsLoaded = True
        m_IsMultiPageImage = False
        m_ListViewEx.SelectedIndicesEx = -1
    End Sub

    ''' <summary>
    ''' Regenerates every thumbnail from the current source with the current size and colour. The
    ''' list is emptied, each entry is marked unloaded while keeping its text, tag and file path,
    ''' and SetupListView recreates the items, which it only does when the list is empty. Check
    ''' states are lost here, so the size and colour setters save and restore them around this call.
    ''' The worker restarts only in worker mode; in timer mode the cleared m_AllItemsLoaded is
    ''' enough for the next tick.
    ''' </summary>
    Public Sub ReloadThumbnails()
        Dim i As Int32
        If m_ThumbnailSource = ThumbsSource.ThumbsSourceNone Then Exit Sub
        StopBackgroundWorker()
        ReinitLists()

        m_CurrentPage = 0
        UpdateItem0()

        For i = 0 To m_ExtraItemsProperties.Count - 1
            m_ExtraItemsProperties(i).Loaded = False
        Next i
        SetupListView()
        m_AllItemsLoaded = False
        If m_UseBackgroundWorker Then
            m_BackGroundWorker.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Public entry that requests regeneration of one thumbnail after the license check, without
    ''' moving the generation cursor while other items are still pending.
    ''' </summary>
    Public Sub RedrawItem(ByVal ItemIdx As Int32)
        RedrawItem_Internal(ItemIdx, True, False)
    End Sub

    ''' <summary>
    ''' Queues one item for regeneration by clearing its Loaded flag. An item that is not loaded is
    ''' already pending, so nothing happens. With immediateRedraw, which the annotation callbacks
    ''' use, the 1-based cursor jumps to this item, so ItemIdx 4 sets m_NextGenThumbnail to 5.
    ''' Otherwise the cursor moves only when everything was loaded, and while other items are
    ''' pending GenNextThumb reaches this one through its wrap-around scan. Out-of-range indices,
    ''' including −1, are ignored.
    ''' </summary>
    Private Sub RedrawItem_Internal(ByVal ItemIdx As Int32, checkLicense As Boolean, immediateRedraw As Boolean)
        If checkLicense Then
            If Not modUnlock.CheckLicenseThumbnailEx Then
                Exit Sub
            End If
        End If
        If ItemIdx >= 0 And ItemIdx < m_ItemCount Then
            If m_ExtraItemsProperties(ItemIdx).Loaded Then
                m_ExtraItemsProperties(ItemIdx).Loaded = False
                If immediateRedraw Then
                    m_NextGenThumbnail = ItemIdx + 1
                    m_AllItemsLoaded = False
                Else
                    If m_AllItemsLoaded Then
                        m_NextGenThumbnail = ItemIdx + 1
                        m_AllItemsLoaded = False
                    End If
                End If
                ' Restarts the worker only if it has stopped. In timer mode the cleared
                ' m_AllItemsLoaded lets the next tick continue.
                If m_UseBackgroundWorker AndAlso Not m_PauseThumbsLoading AndAlso Not m_BackGroundWorker.IsBusy Then
                    m_BackGroundWorker.RunWorkerAsync()
                End If
            End If
        End If
    End Sub

    Public Sub EnsureVisibleItem(ByVal ItemIdx As Int32)
        If Not modUnlock.CheckLicenseThumbnailEx Then
            Exit Sub
        End If
        If ItemIdx >= 0 And ItemIdx < m_ItemCount Then
            m_ListViewEx.Items(ItemIdx).EnsureVisible()
        End If
    End Sub


    ''' <summary>
    ''' Removes index ItemIdx from the list items, the bitmap store and the property entries,
    ''' keeping the three aligned, and disposes that entry's cloned custom bitmap. The worker is
    ''' stopped during the removal because removal shifts later indices under its cursor, and it is
    ''' restarted only if it was running. m_CurrentPage is reset so the next viewer page change is
    ''' not skipped as unchanged.
    ''' </summary>
    Public Sub RemoveItem(ByVal ItemIdx As Int32)
        If (Not modUnlock.CheckLicenseThumbnailEx) OrElse (Not (ItemIdx >= 0 And ItemIdx < m_ItemCount)) Then
            Exit Sub
        End If

        Dim was_busy As Boolean = Me.m_BackGroundWorker.IsBusy
        If was_busy Then
            StopBackgroundWorker()
        End If

        m_ListViewEx.Items.RemoveAt(ItemIdx)
        m_ListViewEx.removeBitmapAt(ItemIdx, True)
        If m_ExtraItemsProperties(ItemIdx).CustomBitmap Then
            Globals.GdPictureBitmapManager.DisposeImage(m_ExtraItemsProperties(ItemIdx).CustomBitmap)
        End If
        m_ExtraItemsProperties.RemoveAt(ItemIdx)
        m_CurrentPage = 0
        m_ItemCount -= 1

        UpdateItem0()

        If was_busy Then
            m_BackGroundWorker.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Swaps images and states but not texts; the three-argument overload does the work.
    ''' </summary>
    Public Sub SwapItemsBitmap(ByVal Item1Idx As Int32, ByVal Item2Idx As Int32)
        SwapItemsBitmap(Item1Idx, Item2Idx, False)
    End Sub

    ''' <summary>
    ''' Does nothing unless both indices are valid and both thumbnails are loaded, so a pending
    ''' generation cannot later overwrite a swapped bitmap. Bitmaps, selection and check states are
    ''' exchanged, and texts only when SwapText is True. The property entries are swapped as whole
    ''' objects, so tags, file paths and custom bitmaps move with them. Afterwards whichever of the
    ''' two items is selected is scrolled into view, with Item2Idx checked first.
    ''' </summary>
    Public Sub SwapItemsBitmap(ByVal Item1Idx As Int32, ByVal Item2Idx As Int32, ByVal SwapText As Boolean)
        If Not modUnlock.CheckLicenseThumbnailEx Then
            Exit Sub
        End If
        If Item1Idx >= 0 And Item1Idx < m_ItemCount And Item2Idx >= 0 And Item2Idx < m_ItemCount Then
            If m_ExtraItemsProperties(Item1Idx).Loaded And m_ExtraItemsProperties(Item2Idx).Loaded Then
                Dim Img1 As Bitmap
                Img1 = m_ListViewEx.getBitmapAt(Item1Idx)
                m_ListViewEx.setBitmapAt(Item1Idx, m_ListViewEx.getBitmapAt(Item2Idx), False)
                m_ListViewEx.setBitmapAt(Item2Idx, Img1, False)
                Dim selState1 As Boolean = m_ListViewEx.Items(Item1Idx).Selected
                Dim checkState1 As Boolean = m_ListViewEx.Items(Item1Idx).Checked
                Dim txt1 As String = m_ListViewEx.Items(Item1Idx).Text
                m_ListViewEx.Items(Item1Idx).Selected = m_ListViewEx.Items(Item2Idx).Selected
                m_ListViewEx.Items(Item1Idx).Checked = m_ListViewEx.Items(Item2Idx).Checked
                If SwapText Then
                    m_ListViewEx.Items(Item1Idx).Text = m_ListViewEx.Items(Item2Idx).Text
                End If
                m_ListViewEx.Items(Item2Idx).Selected = selState1
                m_ListViewEx.Items(Item2Idx).Checked = checkState1
                If SwapText Then
                    m_ListViewEx.Items(Item2Idx).Text = txt1
                End If
                If m_ListViewEx.Items(Item2Idx).Selected Then
                    m_ListViewEx.Items(Item2Idx).EnsureVisible()
                ElseIf m_ListViewEx.Items(Item1Idx).Selected Then
                    m_ListViewEx.Items(Item1Idx).EnsureVisible()
                End If

                Dim Gp As ExtraItemProperties
                Gp = m_ExtraItemsProperties(Item1Idx)
                m_ExtraItemsProperties(Item1Idx) = m_ExtraItemsProperties(Item2Idx)
                m_ExtraItemsProperties(Item2Idx) = Gp
            End If
        End If
    End Sub

    ''' <summary>
    ''' Public move. A running worker is stopped because the move shifts indices under its cursor.
    ''' The move runs in user mode, which wraps the change in BeginUpdate and EndUpdate, and the
    ''' worker is then restarted if it was running.
    ''' </summary>
    Public Sub MoveItem(ByVal ItemIdx As Integer, ByVal DstIdx As Integer)
        Dim was_busy As Boolean = Me.m_BackGroundWorker.IsBusy
        If was_busy Then
            StopBackgroundWorker()
        End If
        MoveItem_Internal(ItemIdx, DstIdx, True)
        If was_busy Then
            m_BackGroundWorker.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Moves one item from ItemIdx to DstIdx in the list, the bitmap store and the property entries
    ''' with the same remove-then-insert steps, so all three end in the same order. Example with
    ''' five items: moving 1 to 3 removes index 1, giving 0,2,3,4, and inserts at 3, giving
    ''' 0,2,3,1,4. FromUser False is used by the drag handler because m_ListViewEx_BeginItemsMove
    ''' has already called BeginUpdate. Invalid or equal indices, or a failed license check, leave
    ''' everything unchanged.
    ''' </summary>
    Public Sub MoveItem_Internal(ByVal ItemIdx As Integer, ByVal DstIdx As Integer, ByVal FromUser As Boolean)
        If modUnlock.CheckLicenseThumbnailEx AndAlso ItemIdx >= 0 AndAlso ItemIdx < m_ItemCount AndAlso DstIdx >= 0 AndAlso DstIdx < m_ItemCount AndAlso ItemIdx <> DstIdx Then
            If FromUser Then
                m_ListViewEx.BeginUpdate()
            End If

            Dim ItemRef As ListViewItem = m_ListViewEx.Items(ItemIdx)

            m_ListViewEx.Items.RemoveAt(ItemIdx)
            ' The bitmap store is separate from Items, so after the item is removed its bitmap is
            ' still at ItemIdx and is read from there. It is then removed with False as the second
            ' argument, unlike in RemoveItem, because the same Bitmap object is inserted again at
            ' DstIdx.
            Dim b As Bitmap = m_ListViewEx.getBitmapAt(ItemIdx)
            m_ListViewEx.removeBitmapAt(ItemIdx, False)


            ' The list's sorter keeps items in list order. Mono re-sorts on Insert by the indexes
            ' the items had before the move (refreshed only outside BeginUpdate), which would put
            ' the item back, so the sorter is set again once the update has ended.
            Dim sorter As IComparer = m_ListViewEx.ListViewItemSorter
            m_ListViewEx.ListViewItemSorter = Nothing
            m_ListViewEx.Items.Insert(DstIdx, ItemRef)
            m_ListViewEx.insertBitmapAt(DstIdx, b)

            If FromUser Then
                m_ListViewEx.EndUpdate()
            End If
            m_ListViewEx.ListViewItemSorter = sorter

            Dim Gp As ExtraItemProperties
            Gp = m_ExtraItemsProperties(ItemIdx)
            m_ExtraItemsProperties.RemoveAt(ItemIdx)
            m_ExtraItemsProperties.Insert(DstIdx, Gp)
            ' With m_CurrentPage at 0, the annotation callbacks target index −1 and are ignored,
            ' and the next viewer page change is not skipped as unchanged.
            m_CurrentPage = 0
        End If
    End Sub

    ''' <summary>
    ''' Goes through ThumbnailSize_Internal, so the same clamping and regeneration apply.
    ''' </summary>
    Public Sub SetItemsSize(ByVal Width As Int32, ByVal Height As Int32)
        ThumbnailSize_Internal = New System.Drawing.Size(Width, Height)
    End Sub

    ''' <summary>
    ''' A failure creating the font, such as an invalid size, is returned as a status instead of
    ''' being thrown.
    ''' </summary>
    Public Function SetItemsFont(ByVal FontName As String, ByVal FontSize As Single, ByVal FontStyle As FontStyle) As GdPictureStatus
        SetItemsFont = GdPictureStatus.OK
        Try
            m_ListViewEx.Font = New System.Drawing.Font(FontName, FontSize, FontStyle)
        Catch ex As Exception
            SetItemsFont = modHelper.ToGdPictureStatus(ex)
        End Try
    End Function

    ''' <summary>
    ''' Also stores the text in the property entry, so ReloadThumbnails and SetupListView keep it
    ''' instead of the default file name or page label.
    ''' </summary>
    Public Function SetItemText(ByVal ItemIdx As Int32, ByVal Text As String) As GdPictureStatus
        SetItemText = GdPictureStatus.OK
        If modUnlock.CheckLicenseThumbnailEx Then
            If ItemIdx >= 0 And ItemIdx < m_ItemCount Then
                m_ExtraItemsProperties(ItemIdx).Text = Text
                m_ListViewEx.Items(ItemIdx).Text = Text
            Else
                SetItemText = GdPictureStatus.InvalidParameter
            End If
        Else
            SetItemText = GdPictureStatus.InvalidLicense
        End If
    End Function

    ''' <summary>
    ''' Tags live only in the property entries. They move with the item through MoveItem and
    ''' SwapItemsBitmap and are dropped by RemoveItem and ClearAllItems.
    ''' </summary>
    Public Function SetItemTag(ByVal ItemIdx As Int32, ByVal Tag As Object) As GdPictureStatus
        SetItemTag = GdPictureStatus.OK
        If modUnlock.CheckLicenseThumbnailEx Then
            If ItemIdx >= 0 And ItemIdx < m_ItemCount Then
                m_ExtraItemsProperties(ItemIdx).Tag = Tag
            Else
                SetItemTag = GdPictureStatus.InvalidParameter
            End If
        Else
            SetItemTag = GdPictureStatus.InvalidLicense
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing when the license check fails or the index is out of range, because the
    ''' function value is not assigned in those cases.
    ''' </summary>
    Public Function GetItemTag(ByVal ItemIdx As Int32) As Object
        If Not modUnlock.CheckLicenseThumbnailEx Then
            Exit Function
        End If
        If ItemIdx >= 0 And ItemIdx < m_ItemCount Then
            GetItemTag = m_ExtraItemsProperties(ItemIdx).Tag
        End If
    End Function

    ''' <summary>
    ''' Replaces one thumbnail with a thumbnail of ImageID made at the current size and item
    ''' background. The entry is marked loaded before creation, so GenNextThumb will not overwrite
    ''' it, and the flag stays set even if creation fails. The thumbnail is copied into a new Bitmap
    ''' for the list and its own image ID is released, while ImageID stays with the caller.
    ''' </summary>
    Public Function SetItemBitmap(ByVal ItemIdx As Int32, ByVal ImageID As Int32) As GdPictureStatus
        Dim thumbID As Integer
        If Not CheckLicenseThumbnailEx() Then
            Return GdPictureStatus.InvalidLicense
        End If
        If Not (ItemIdx >= 0 And ItemIdx < m_ItemCount) Then
            Return GdPictureStatus.InvalidParameter
        End If

        If m_ExtraItemsProperties(ItemIdx).Loaded = False Then
            m_ExtraItemsProperties(ItemIdx).Loaded = True
        End If

        thumbID = m_GdPictureImaging.CreateThumbnailHQ_Internal(ImageID, m_ThumbnailWidth, m_ThumbnailHeight, m_ListViewEx.ItemBackColor, m_DisplayAnnotations, Nothing)
        Dim status As GdPictureStatus = m_GdPictureImaging.GetStat
        If status = GdPictureStatus.OK Then
            m_ListViewEx.setBitmapAt(ItemIdx, New Bitmap(Globals.GdPictureBitmapManager.GetGdiplusBitmap(thumbID)), True)
            m_ListViewEx.RedrawItems(ItemIdx, ItemIdx, False)
            ReleaseGdPictureImage(thumbID)
        End If

        Return status

    End Function

    ''' <summary>
    ''' Wraps the Bitmap in a temporary image ID, delegates to the ID overload and releases the
    ''' temporary ID after that overload returns.
    ''' </summary>
    Public Function SetItemBitmap(ByVal ItemIdx As Int32, ByVal Image As Bitmap) As GdPictureStatus
        Dim thumbID As Int32 = Me.m_GdPictureImaging.CreateGdPictureImageFromBitmap(Image)
        Dim status As GdPictureStatus = Me.m_GdPictureImaging.GetStat
        If status = GdPictureStatus.OK Then
            status = SetItemBitmap(ItemIdx, thumbID)
            Me.ReleaseGdPictureImage(thumbID)
        End If
        Return status
    End Function

    ''' <summary>
    ''' Unlike most item methods, this one and the other state accessors below skip the license
    ''' check and only validate the index.
    ''' </summary>
    Public Function SetItemCheckState(ByVal ItemIdx As Int32, ByVal [Checked] As Boolean) As GdPictureStatus
        SetItemCheckState = GdPictureStatus.OK
        If ItemIdx >= 0 And ItemIdx < m_ItemCount Then
            m_ListViewEx.Items(ItemIdx).Checked = [Checked]
            m_ListViewEx.RedrawItems(ItemIdx, ItemIdx, False)
        Else
            SetItemCheckState = GdPictureStatus.InvalidParameter
        End If

    End Function

    Public Function SetItemSelectState(ByVal ItemIdx As Int32, ByVal Selected As Boolean) As GdPictureStatus
        SetItemSelectState = GdPictureStatus.OK
        If ItemIdx >= 0 And ItemIdx < m_ItemCount Then
            m_ListViewEx.Items(ItemIdx).Selected = Selected
            m_ListViewEx.RedrawItems(ItemIdx, ItemIdx, False)
        Else
            SetItemSelectState = GdPictureStatus.InvalidParameter
        End If
    End Function

    ''' <summary>
    ''' An out-of-range index returns False, the default function value. The focus and selection
    ''' getters below behave the same way.
    ''' </summary>
    Public Function GetItemCheckState(ByVal ItemIdx As Int32) As Boolean
        If ItemIdx >= 0 And ItemIdx < m_ItemCount Then
            GetItemCheckState = m_ListViewEx.Items(ItemIdx).Checked
        End If
    End Function

    Public Function GetItemFocusState(ByVal ItemIdx As Int32) As Boolean
        If ItemIdx >= 0 And ItemIdx < m_ItemCount Then
            GetItemFocusState = m_ListViewEx.Items(ItemIdx).Focused
        End If
    End Function

    ''' <summary>
    ''' Returns the index of the item under X,Y when there is one. Otherwise it asks the list for
    ''' the nearest item in Direction from that point, converting the SearchDirectionHint argument
    ''' to the WinForms enum by value, and returns −1 when none is found.
    ''' </summary>
    Public Function FindNearestItem(ByVal Direction As SearchDirectionHint, ByVal X As Int32, ByVal Y As Int32) As Int32
        Dim info As ListViewHitTestInfo
        Dim Item As ListViewItem
        info = m_ListViewEx.HitTest(X, Y)
        Item = m_ListViewEx.GetItemAt(X, Y)


        If info.Item Is Nothing Then
            Item = m_ListViewEx.FindNearestItem(CType(Direction, System.Windows.Forms.SearchDirectionHint), X, Y)
            If Not Item Is Nothing Then
                FindNearestItem = Item.Index
            Else
                FindNearestItem = -1
            End If
        Else
            FindNearestItem = info.Item.Index
        End If
    End Function

    ''' <summary>
    ''' Returns −1 when no item lies under the point.
    ''' </summary>
    Public Function GetItemAt(ByVal X As Int32, ByVal Y As Int32) As Int32
        Dim Item As ListViewItem
        Item = m_ListViewEx.GetItemAt(X, Y)
        If Not Item Is Nothing Then
            GetItemAt = Item.Index
        Else
            GetItemAt = -1
        End If
    End Function

    Public Function GetItemSelectState(ByVal ItemIdx As Int32) As Boolean
        If ItemIdx >= 0 And ItemIdx < m_ItemCount Then
            GetItemSelectState = m_ListViewEx.Items(ItemIdx).Selected
        End If
    End Function

    Public Function GetItemText(ByVal ItemIdx As Int32) As String
        GetItemText = ""
        If modUnlock.CheckLicenseThumbnailEx Then
            If ItemIdx >= 0 And ItemIdx < m_ItemCount Then
                GetItemText = m_ListViewEx.Items(ItemIdx).Text
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds a new image ID from the list's stored bitmap and writes it into the function value by
    ''' reference. It returns 0 when the license check fails or the index is invalid.
    ''' </summary>
    Public Function GetItemBitmap(ByVal ItemIdx As Int32) As Int32
        If Not modUnlock.CheckLicenseThumbnailEx Then
            Return 0
        End If
        If ItemIdx >= 0 And ItemIdx < m_ItemCount Then
            Globals.GdPictureBitmapManager.LoadFromBitmap(GetItemBitmap, m_ListViewEx.getBitmapAt(ItemIdx), False)
        End If
    End Function

    ''' <summary>
    ''' Disposes an image ID only when the bitmap manager still knows it and returns
    ''' InvalidParameter otherwise, so passing 0 or an ID that was already released disposes
    ''' nothing.
    ''' </summary>
    Public Function ReleaseGdPictureImage(ByVal ImageID As Int32) As GdPictureStatus
        If Not Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            Return GdPictureStatus.InvalidParameter
        End If
        Return Globals.GdPictureBitmapManager.DisposeImage(ImageID)
    End Function

    ''' <summary>
    ''' Only file sources record paths, so other sources, a failed license check and a bad index all
    ''' return an empty string.
    ''' </summary>
    Public Function GetItemFileSource(ByVal ItemIdx As Int32) As String
        GetItemFileSource = ""
        If Not modUnlock.CheckLicenseThumbnailEx Then
            Exit Function
        End If
        If m_ThumbnailSource = ThumbsSource.ThumbsSourceFiles Then
            If ItemIdx >= 0 And ItemIdx < m_ItemCount Then
                GetItemFileSource = m_ExtraItemsProperties(ItemIdx).ItemFileSource
            End If
        End If
    End Function

    ''' <summary>
    ''' Selects and scrolls to one item with list events locked, so the selection handler neither
    ''' syncs the viewer nor raises events for this change. In single-select mode the existing
    ''' selection is cleared first. The window is recomputed afterwards because EnsureVisible may
    ''' have scrolled. The bounds check uses the list's own count.
    ''' </summary>
    Public Sub SelectItem(ByVal ItemIdx As Int32)
        If ItemIdx >= 0 And ItemIdx < m_ListViewEx.Items.Count Then
            m_LockListViewEvents = True
            If Not m_ListViewEx.MultiSelect Then
                Dim I As Integer
                For I = 0 To m_ListViewEx.SelectedItems.Count - 1
                    m_ListViewEx.SelectedItems(I).Selected = False
                Next I
            End If
            m_ListViewEx.Items(ItemIdx).Selected = True
            m_ListViewEx.Items(ItemIdx).EnsureVisible()
            m_LockListViewEvents = False
            UpdateItem0()
        End If
    End Sub

    ''' <summary>
    ''' Grows the list when an image or viewer source has gained pages since loading. It never
    ''' shrinks the list and leaves other sources alone. Example: a viewer that grew from 3 to 5
    ''' pages makes IncreaseListView add Page 4 and Page 5 as pending items. UpdateItemFocus then
    ''' reselects the source's current page.
    ''' </summary>
    Public Sub LoadNewThumbnails()
        Dim Pages As Int32

        Select Case m_ThumbnailSource
            Case ThumbsSource.ThumbsSourceGdPictureImage
                Pages = Globals.GdPictureBitmapManager.GetPageCountInMultiBitmap(m_GdPictureImageSrc, 1)
                If Pages > m_ItemCount Then
                    m_ItemCount = Pages
                    IncreaseListView()
                End If
            Case ThumbsSource.ThumbsSourceGdViewer
                Pages = m_GdViewerSrc.PageCount
                If Pages > m_ItemCount Then
                    m_ItemCount = Pages
                    IncreaseListView()
                End If
            Case Else

        End Select
        UpdateItemFocus()
    End Sub

    ''' <summary>
    ''' Loads one item per PDF page and generates the thumbnails on the timer from m_PdfSrc.
    ''' ClearAllItems runs before the null check, so even a Nothing argument empties the control. A
    ''' document with no pages returns Aborted and leaves the control empty. The entries are created
    ''' before SetupListView because it reads their text.
    ''' </summary>
    Public Function LoadFromGdPicturePDF(ByVal PDF As GdPicturePDF) As GdPictureStatus
        LoadFromGdPicturePDF = GdPictureStatus.OK
        If Not modUnlock.CheckLicenseThumbnailEx Then
            LoadFromGdPicturePDF = GdPictureStatus.InvalidLicense
            Exit Function
        End If
        ClearAllItems()
        If PDF Is Nothing Then
            LoadFromGdPicturePDF = GdPictureStatus.InvalidParameter
            Exit Function
        End If

        m_ItemCount = PDF.GetPageCount()
        If m_ItemCount <= 0 Then
            LoadFromGdPicturePDF = GdPictureStatus.Aborted
            Exit Function
        End If

        m_PdfSrc = PDF
        m_ThumbnailSource = ThumbsSource.ThumbsSourcePDF
        m_UseBackgroundWorker = False
        InitItemsProperties(m_ItemCount)
        SetupListView()
    End Function

    ''' <summary>
    ''' License-checked entry to LoadFromGdViewer_Internal, which casts the Object argument to
    ''' GdViewer.
    ''' </summary>
    Public Function LoadFromGdViewer(ByVal GdViewer As Object) As GdPictureStatus
        LoadFromGdViewer = GdPictureStatus.OK
        If Not modUnlock.CheckLicenseThumbnailEx Then
            LoadFromGdViewer = GdPictureStatus.InvalidLicense
            Exit Function
        End If
        Return LoadFromGdViewer_Internal(GdViewer)
    End Function
    ''' <summary>
    ''' Loads one item per viewer page and subscribes to the viewer's page changes and to its
    ''' annotation manager through the WithEvents fields. The cast throws if the object is not a
    ''' GdViewer. Thumbnails are then made on the timer. A viewer with zero pages returns Aborted
    ''' and leaves the control emptied.
    ''' </summary>
    Friend Function LoadFromGdViewer_Internal(ByVal GdViewer As Object) As GdPictureStatus
        LoadFromGdViewer_Internal = GdPictureStatus.OK
        Dim g As GdViewer = CType(GdViewer, GdViewer)
        ClearAllItems()
        m_ItemCount = g.PageCount

        If m_ItemCount <= 0 Then
            LoadFromGdViewer_Internal = GdPictureStatus.Aborted
            Exit Function
        End If

        m_GdViewerSrc = g
        m_AnnotationManager = m_GdViewerSrc.AnnotationManager
        m_ThumbnailSource = ThumbsSource.ThumbsSourceGdViewer
        InitItemsProperties(m_ItemCount)
        SetupListView()

        m_UseBackgroundWorker = False
    End Function

    ''' <summary>
    ''' Loads one item per page of a multi-page image, or a single item otherwise. An unknown ID
    ''' returns InvalidParameter after the control has already been cleared. The image is used in
    ''' place, so it must stay valid while the control shows it, because GenNextThumb selects its
    ''' pages one by one.
    ''' </summary>
    Public Function LoadFromGdPictureImage(ByVal ImageID As Int32) As GdPictureStatus
        LoadFromGdPictureImage = GDPictureStatus.OK
        If Not modUnlock.CheckLicenseThumbnailEx Then
            Return GdPictureStatus.InvalidLicense
        End If
        ClearAllItems()
        If Not Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            LoadFromGdPictureImage = GdPictureStatus.InvalidParameter
        Else

            m_IsMultiPageImage = Globals.GdPictureBitmapManager.IsMultiBitmap(ImageID)
            If m_IsMultiPageImage Then
                m_ItemCount = Globals.GdPictureBitmapManager.GetPageCountInMultiBitmap(ImageID, 1)
            Else
                m_ItemCount = 1
            End If
        End If

        If LoadFromGdPictureImage = GdPictureStatus.OK Then
            If m_ItemCount <= 0 Then
                LoadFromGdPictureImage = GdPictureStatus.Aborted
            Else
                m_ThumbnailSource = ThumbsSource.ThumbsSourceGdPictureImage
                m_UseBackgroundWorker = False
                InitItemsProperties(m_ItemCount)
                SetupListView()
                m_GdPictureImageSrc = ImageID
            End If
        End If
    End Function

    ''' <summary>
    ''' The pattern *.* matches every file name.
    ''' </summary>
    Public Function LoadFromDirectory(ByVal Path As String, ByVal IncludeSubFolders As Boolean) As GdPictureStatus
        Return LoadFromDirectory(Path, IncludeSubFolders, "*.*")
    End Function

    Public Function LoadFromDirectory(ByVal Path As String, ByVal IncludeSubFolders As Boolean, ByVal SearchPattern As String) As GdPictureStatus
        Return LoadFromDirectory(Path, IncludeSubFolders, New String() {SearchPattern})
    End Function

    ''' <summary>
    ''' License-checked entry to LoadFromDirectory_Internal.
    ''' </summary>
    Public Function LoadFromDirectory(ByVal Path As String, ByVal IncludeSubFolders As Boolean, ByVal SearchPatterns() As String) As GdPictureStatus
        LoadFromDirectory = GdPictureStatus.OK
        If Not modUnlock.CheckLicenseThumbnailEx Then
            LoadFromDirectory = GdPictureStatus.InvalidLicense
            Exit Function
        End If
        Return LoadFromDirectory_Internal(Path, IncludeSubFolders, SearchPatterns)
    End Function
    ''' <summary>
    ''' Clears the control, checks that the directory exists and collects the matching files. If at
    ''' least one file was kept, it builds the items and starts the worker. m_AllItemsLoaded must be
    ''' False before RunWorkerAsync or DoWork would exit at once, and ClearAllItems has already
    ''' stopped the worker, so the call cannot find it busy. A collection error discards the partial
    ''' entries, and finding no usable file returns Aborted.
    ''' </summary>
    Friend Function LoadFromDirectory_Internal(ByVal Path As String, ByVal IncludeSubFolders As Boolean, ByVal SearchPatterns() As String) As GdPictureStatus
        LoadFromDirectory_Internal = GdPictureStatus.OK
        ClearAllItems()
        Dim di As New DirectoryInfo(Path)
        If Not di.Exists Then
            LoadFromDirectory_Internal = GdPictureStatus.InvalidParameter
            Exit Function
        End If
        LoadFromDirectory_Internal = CollectFiles(Path, IncludeSubFolders, SearchPatterns)
        If LoadFromDirectory_Internal = GDPictureStatus.OK Then

            m_ItemCount = m_ExtraItemsProperties.Count
            If m_ItemCount <= 0 Then
                LoadFromDirectory_Internal = GdPictureStatus.Aborted
            Else
                m_ThumbnailSource = ThumbsSource.ThumbsSourceFiles
                m_UseBackgroundWorker = True
                SetupListView()
                m_AllItemsLoaded = False
                m_BackGroundWorker.RunWorkerAsync()
            End If
        Else
            ReinitExtraItems()
        End If
    End Function

    Public Function LoadFromFiles(ByVal Files() As String) As GdPictureStatus
        LoadFromFiles = GdPictureStatus.OK
        If Not modUnlock.CheckLicenseThumbnailEx Then
            LoadFromFiles = GdPictureStatus.InvalidParameter
            Exit Function
        End If
        Return LoadFromFiles_Internal(Files)
    End Function
    ''' <summary>
    ''' Each path goes through CollectFile, so an unsupported file is dropped unless the host
    ''' supplies an image in FileTypeNotSupported. The result is Aborted when nothing is kept.
    ''' </summary>
    Friend Function LoadFromFiles_Internal(ByVal Files() As String) As GdPictureStatus
        LoadFromFiles_Internal = GdPictureStatus.OK

        ClearAllItems()
        Dim I As Int32
        For I = 0 To Files.Length - 1
            CollectFile(Files(I))
        Next I

        m_ItemCount = m_ExtraItemsProperties.Count

        If m_ItemCount <= 0 Then
            LoadFromFiles_Internal = GdPictureStatus.Aborted
        Else
            m_ThumbnailSource = ThumbsSource.ThumbsSourceFiles
            m_UseBackgroundWorker = True
            SetupListView()
            m_AllItemsLoaded = False
            m_BackGroundWorker.RunWorkerAsync()
        End If
    End Function


    ''' <summary>
    ''' Makes the thumbnail synchronously and appends it. An empty control switches to file mode so
    ''' the entry records the path; that entry starts unloaded, so ReloadThumbnails can later
    ''' rebuild the thumbnail from the path. The temporary thumbnail ID is released after
    ''' AddThumbnailItem has copied it. The result is GenericError when the file gives no thumbnail
    ''' and Aborted when the license check fails.
    ''' </summary>
    Public Function AddItemFromFile(ByVal FilePath As String) As GdPictureStatus
        AddItemFromFile = GdPictureStatus.Aborted
        If Not modUnlock.CheckLicenseThumbnailEx Then
            Exit Function
        End If
        Dim thumbID As Integer
        If m_ThumbnailSource = ThumbsSource.ThumbsSourceNone Then
            m_ThumbnailSource = ThumbsSource.ThumbsSourceFiles
        End If
        thumbID = ThumbnailFromFile(FilePath)
        If thumbID Then
            AddThumbnailItem(thumbID, Text, FilePath, -1)
            AddItemFromFile = GdPictureStatus.OK
            ReleaseGdPictureImage(thumbID)
        Else
            AddItemFromFile = GdPictureStatus.GenericError
        End If

    End Function

    ''' <summary>
    ''' Works like AddItemFromFile but inserts at Position, which AddThumbnailItem uses as the index
    ''' in all three collections.
    ''' </summary>
    Public Function InsertItemFromFile(ByVal FilePath As String, ByVal Position As Int32) As GdPictureStatus
        InsertItemFromFile = GdPictureStatus.Aborted
        If Not modUnlock.CheckLicenseThumbnailEx Then
            Exit Function
        End If
        Dim thumbID As Integer
        If m_ThumbnailSource = ThumbsSource.ThumbsSourceNone Then
            m_ThumbnailSource = ThumbsSource.ThumbsSourceFiles
        End If
        thumbID = ThumbnailFromFile(FilePath)
        If thumbID Then
            AddThumbnailItem(thumbID, Text, FilePath, Position)
            InsertItemFromFile = GdPictureStatus.OK
            ReleaseGdPictureImage(thumbID)
        Else
            InsertItemFromFile = GdPictureStatus.GenericError
        End If
    End Function

    Public Function AddItemFromStream(ByVal Stream As System.IO.Stream) As GdPictureStatus
        Return AddItemFromStream(Stream, "")
    End Function

    ''' <summary>
    ''' The stream's thumbnail becomes the source image for AddItemFromGdPictureImage, which
    ''' thumbnails it again at the same size, and the intermediate ID is released afterwards. A
    ''' stream whose format is not recognised, or which yields no image, returns
    ''' UnsupportedImageFormat.
    ''' </summary>
    Public Function AddItemFromStream(ByVal Stream As System.IO.Stream, ByVal Text As String) As GdPictureStatus
        Dim thumbID As Integer
        thumbID = ThumbnailFromStream(Stream)
        If thumbID Then
            AddItemFromStream = AddItemFromGdPictureImage(thumbID, Text)
            ReleaseGdPictureImage(thumbID)
        Else
            AddItemFromStream = GdPictureStatus.UnsupportedImageFormat
        End If
    End Function

    ''' <summary>
    ''' Insert counterpart of AddItemFromStream. Position must be an existing index, which
    ''' InsertItemFromGdPictureImage checks.
    ''' </summary>
    Public Function InsertItemFromStream(ByVal Stream As System.IO.Stream, ByVal Text As String, ByVal Position As Int32) As GdPictureStatus
        Dim thumbID As Integer
        thumbID = ThumbnailFromStream(Stream)
        If thumbID Then
            InsertItemFromStream = InsertItemFromGdPictureImage(thumbID, Text, Position)
            ReleaseGdPictureImage(thumbID)
        Else
            InsertItemFromStream = GdPictureStatus.UnsupportedImageFormat
        End If
    End Function

    Public Function AddItemFromGdPictureImage(ByVal ImageID As Int32) As GdPictureStatus
        Return AddItemFromGdPictureImage(ImageID, "")
    End Function

    ''' <summary>
    ''' Creates a thumbnail of ImageID at the current size and appends it as an item whose entry is
    ''' already marked loaded, so the generators skip it. When creation fails, the imaging object's
    ''' status is returned.
    ''' </summary>
    Public Function AddItemFromGdPictureImage(ByVal ImageID As Int32, ByVal Text As String) As GdPictureStatus
        AddItemFromGdPictureImage = GdPictureStatus.Aborted
        If Not modUnlock.CheckLicenseThumbnailEx Then
            Exit Function
        End If
        Dim thumbID As Integer
        thumbID = m_GdPictureImaging.CreateThumbnailHQ_Internal(ImageID, m_ThumbnailWidth, m_ThumbnailHeight, m_ListViewEx.ItemBackColor, m_DisplayAnnotations, Nothing)
        If thumbID Then
            AddThumbnailItem(thumbID, Text, "", -1)
            AddItemFromGdPictureImage = GdPictureStatus.OK
        Else
            AddItemFromGdPictureImage = m_GdPictureImaging.GetStat()
        End If

    End Function

    ''' <summary>
    ''' Position must be an existing index from 0 to m_ItemCount − 1, so this method cannot append;
    ''' AddItemFromGdPictureImage does that. The new item pushes the item at Position and every
    ''' later item up by one index.
    ''' </summary>
    Public Function InsertItemFromGdPictureImage(ByVal ImageID As Int32, ByVal Text As String, ByVal Position As Int32) As GdPictureStatus
        If Not modUnlock.CheckLicenseThumbnailEx Then
            Return GdPictureStatus.InvalidLicense
        End If
        If Position < 0 OrElse Position >= m_ItemCount Then
            Return GdPictureStatus.InvalidParameter
        End If
        Dim thumbID As Integer
        thumbID = m_GdPictureImaging.CreateThumbnailHQ_Internal(ImageID, m_ThumbnailWidth, m_ThumbnailHeight, m_ListViewEx.ItemBackColor, m_DisplayAnnotations, Nothing)
        Dim status As GdPictureStatus
        If thumbID Then
            AddThumbnailItem(thumbID, Text, "", Position)
            status = GdPictureStatus.OK
        Else
            status = m_GdPictureImaging.GetStat
        End If
        Return status
    End Function

    ''' <summary>
    ''' Returns the result of registering Key with a new LicenseManager.
    ''' </summary>
    Public Function SetLicenseNumber(ByVal Key As String) As Boolean
        Dim LicMng As New LicenseManager
        SetLicenseNumber = LicMng.RegisterKEY(Key)
    End Function


    ''' <summary>
    ''' In multi-select mode the item object behind SelectedIndicesEx is remembered instead of its
    ''' index, because the moves that follow change indices. m_ListViewEx_EndItemsMove restores it
    ''' from the item's new Index. Updates and list events stay suspended until then.
    ''' </summary>
    Private Sub m_ListViewEx_BeginItemsMove() Handles m_ListViewEx.BeginItemsMove
        If m_ListViewEx.MultiSelect Then
            If m_ListViewEx.SelectedIndicesEx <> -1 Then
                m_BakSelecteditemEx = m_ListViewEx.Items(m_ListViewEx.SelectedIndicesEx)
            Else
                m_BakSelecteditemEx = Nothing
            End If
        End If
        m_ListViewEx.BeginUpdate()
        m_LockListViewEvents = True
    End Sub

    ''' <summary>
    ''' Performs each move the list reports on the items, bitmap store and property entries with
    ''' FromUser False, then forwards it. The update begun in m_ListViewEx_BeginItemsMove covers the
    ''' whole batch.
    ''' </summary>
    Private Sub m_ListViewEx_ItemMoved(ByVal srcIdx As Integer, ByVal dstIdx As Integer) Handles m_ListViewEx.ItemMoved
        MoveItem_Internal(srcIdx, dstIdx, False)
        RaiseEvent ItemMoved(srcIdx, dstIdx)
    End Sub

    Private Sub m_ListViewEx_EndItemsMove() Handles m_ListViewEx.EndItemsMove
        If m_ListViewEx.MultiSelect Then
            If Not m_BakSelecteditemEx Is Nothing Then
                m_ListViewEx.SelectedIndicesEx = m_BakSelecteditemEx.Index
            End If
            m_BakSelecteditemEx = Nothing
        End If
        m_ListViewEx.EndUpdate()
        m_LockListViewEvents = False
    End Sub

    ''' <summary>
    ''' Suppressed while list events are locked, such as during moves or programmatic selection.
    ''' </summary>
    Private Sub m_ListViewEx_ItemChecked(ByVal ItemIdx As Int32, ByVal [Checked] As Boolean) Handles m_ListViewEx.ItemCheckedEx
        If m_LockListViewEvents Then
            Exit Sub
        End If
        RaiseEvent ItemChecked(ItemIdx, [Checked])
    End Sub

    Private Sub m_ListViewEx_ItemClicked(ByVal ItemIdx As Int32, ByVal Button As MouseButton) Handles m_ListViewEx.ItemClicked
        RaiseEvent ItemClicked(ItemIdx, Button)
    End Sub

    Private Sub m_ListViewEx_ItemDoubleClicked(ByVal ItemIdx As Int32) Handles m_ListViewEx.ItemDoubleClicked
        RaiseEvent ItemDoubleClicked(ItemIdx)
    End Sub

    ''' <summary>
    ''' Recomputes the window. Unless the mouse button is down, it then syncs the viewer to a single
    ''' newly selected item and records that item in SelectedIndicesEx under multi-select. ItemIndex
    ''' is 0-based and viewer pages are 1-based, so item 2 displays page 3. ItemSelectionChanged is
    ''' raised for every unlocked change. SelectedThumbnailChanged is not raised for changes made
    ''' while the button is down, and m_ListViewEx_MouseUp performs only the viewer sync.
    ''' </summary>
    Private Sub m_ListViewEx_ItemSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.ListViewItemSelectionChangedEventArgs) Handles m_ListViewEx.ItemSelectionChanged
        If m_LockListViewEvents Then
            Exit Sub
        End If
        Me.UpdateItem0()
        If Not m_InMouseDown Then
            If e.IsSelected Then
                Select Case m_ThumbnailSource
                    Case ThumbsSource.ThumbsSourceGdViewer
                        If m_ListViewEx.SelectedItems.Count = 1 Then
                            If m_GdViewerSrc.CurrentPage <> (e.ItemIndex + 1) Then
                                m_GdViewerSrc.DisplayPage(e.ItemIndex + 1)
                                m_CurrentPage = (e.ItemIndex + 1)
                            End If
                        End If
                End Select
                If m_ListViewEx.SelectedItems.Count = 1 Then
                    If m_ListViewEx.MultiSelect Then
                        m_ListViewEx.SelectedIndicesEx = e.ItemIndex
                    End If
                End If
            End If
            RaiseEvent SelectedThumbnailChanged(e.ItemIndex)
        End If
        RaiseEvent ItemSelectionChanged(e.Item.Index, e.Item.Selected)
    End Sub

    ''' <summary>
    ''' Scrolling moves the generation window, and the scroll values are forwarded unchanged.
    ''' </summary>
    Private Sub m_ListViewEx_Scroll(ByVal nMin As Integer, ByVal nMax As Integer, ByVal nPage As Integer, ByVal nPos As Integer, ByVal nTrackPos As Integer) Handles m_ListViewEx.Scroll
        If Not m_LockListViewEvents Then UpdateItem0()
        RaiseEvent Scroll(nMin, nMax, nPage, nPos, nTrackPos)
    End Sub

    ''' <summary>
    ''' A resize changes how many items fit on a page, so the window is recomputed.
    ''' </summary>
    Private Sub m_ListViewEx_Resize() Handles m_ListViewEx.Resize
        If Not m_LockListViewEvents Then UpdateItem0()
    End Sub

    ''' <summary>
    ''' Ends the press before the lock check so m_InMouseDown cannot stay True. It then does the
    ''' viewer sync that was skipped during the press, using the first selected index.
    ''' </summary>
    Private Sub m_ListViewEx_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_ListViewEx.MouseUp
        m_InMouseDown = False
        If m_LockListViewEvents Then
            Exit Sub
        End If
        Select Case m_ThumbnailSource
            Case ThumbsSource.ThumbsSourceGdViewer
                If m_ListViewEx.SelectedItems.Count = 1 Then
                    If m_GdViewerSrc.CurrentPage <> (m_ListViewEx.SelectedIndices(0) + 1) Then
                        m_GdViewerSrc.DisplayPage(m_ListViewEx.SelectedIndices(0) + 1)
                        m_CurrentPage = (m_ListViewEx.SelectedIndices(0) + 1)
                    End If
                End If
        End Select
        If m_ListViewEx.SelectedItems.Count = 1 Then
            If m_ListViewEx.MultiSelect Then
                m_ListViewEx.SelectedIndicesEx = m_ListViewEx.SelectedIndices(0)
            End If
        End If
    End Sub

    Private Sub m_ListViewEx_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_ListViewEx.MouseDown
        m_InMouseDown = True
    End Sub

    ''' <summary>
    ''' Accepted only for file sources or an empty control. Each dropped path is collected as a
    ''' file, or recursively with *.* when it is a folder. When the entry count grows, the control
    ''' switches to worker mode, adds list items for the new entries and starts the worker if it is
    ''' idle. Example: with 4 items, dropping a folder with 3 usable files sets m_ItemCount to 7,
    ''' and IncreaseListView appends items 5 to 7.
    ''' </summary>
    Private Sub m_ListViewEx_DropFiles(ByVal files() As String) Handles m_ListViewEx.DropFiles
        If m_ThumbnailSource = ThumbsSource.ThumbsSourceFiles Or m_ThumbnailSource = ThumbsSource.ThumbsSourceNone Then
            Dim I As Integer
            For I = 0 To files.Length - 1
                Dim i2 As Integer = m_ItemCount
                Dim fi As New System.IO.FileInfo(files(I))
                If (fi.Attributes And System.IO.FileAttributes.Directory) = 0 Then
                    CollectFile(files(I))
                Else
                    'I still can use same code here but item corresponding to the dropped directory 
                    'can only be first otherwise user will have a strange output sequence.
                    CollectFiles(files(I), True, {"*.*"})
                End If
                m_ItemCount = Me.m_ExtraItemsProperties.Count
                If i2 <> m_ItemCount Then
                    m_ThumbnailSource = ThumbsSource.ThumbsSourceFiles
                    m_UseBackgroundWorker = True
                    IncreaseListView()
                    If Not m_BackGroundWorker.IsBusy Then
                        m_BackGroundWorker.RunWorkerAsync()
                    End If
                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' Queues the item for redraw only when annotations are shown, without moving the generation
    ''' cursor.
    ''' </summary>
    Private Sub UpdateItemAnnots(ByVal ItemIdx As Int32)
        If Not m_DisplayAnnotations Then
            Exit Sub
        End If
        RedrawItem_Internal(ItemIdx, False, False)
    End Sub


#Region "Annotation manager callbacks"

    ''' <summary>
    ''' Each annotation edit in the viewer queues an immediate redraw of the current page's
    ''' thumbnail. m_CurrentPage is 1-based, so page 3 maps to item 2, and 0 maps to −1, which
    ''' RedrawItem_Internal ignores. The other annotation callbacks below do the same.
    ''' </summary>
    Private Sub AnnotMoved(ByVal AnnotationIdx As Int32) Handles m_AnnotationManager.AnnotationMoved_Forward
        RedrawItem_Internal(m_CurrentPage - 1, False, True)
    End Sub

    Private Sub AnnotResized(ByVal AnnotationIdx As Int32) Handles m_AnnotationManager.AnnotationResized_Forward
        RedrawItem_Internal(m_CurrentPage - 1, False, True)
    End Sub

    Private Sub AnnotRotated(ByVal AnnotationIdx As Int32) Handles m_AnnotationManager.AnnotationRotated_Forward
        RedrawItem_Internal(m_CurrentPage - 1, False, True)
    End Sub

    Private Sub AnnotAdded(ByVal AnnotationIdx As Int32) Handles m_AnnotationManager.AnnotationAddedByUser_Forward
        RedrawItem_Internal(m_CurrentPage - 1, False, True)
    End Sub

    Private Sub AnnotEndEditText(ByVal AnnotationIdx As Int32) Handles m_AnnotationManager.AnnotationEndEditingText_Forward
        RedrawItem_Internal(m_CurrentPage - 1, False, True)
    End Sub

    Private Sub AnnotModified(ByVal AnnotationIdx As Int32) Handles m_AnnotationManager.AnnotationModified_Forward
        RedrawItem_Internal(m_CurrentPage - 1, False, True)
    End Sub

    ''' <summary>
    ''' PageNo is 1-based. After that page's redraw is queued, the window is recomputed.
    ''' </summary>
    Private Sub AnnotationsReloaded(ByVal PageNo As Int32) Handles m_AnnotationManager.AnnotationsReloaded
        Me.UpdateItemAnnots(PageNo - 1)
        Me.UpdateItem0()
    End Sub

    Private Sub AnnotRemoved(ByVal AnnotationIdx As Int32) Handles m_AnnotationManager.AnnotationDeleted_Forward
        RedrawItem_Internal(m_CurrentPage - 1, False, True)
    End Sub

    Private Sub AnnotsRemoved() Handles m_AnnotationManager.AllAnnotationsDeleted_Forward
        RedrawItem_Internal(m_CurrentPage - 1, False, True)
    End Sub
#End Region

    ''' <summary>
    ''' Mirrors the viewer's current page into the list selection. It returns early when the host
    ''' has locked viewer events, or when the page equals m_CurrentPage, which the selection
    ''' handlers set after calling DisplayPage so their own page change is not echoed back. List
    ''' events are locked so the new selection does not call DisplayPage again. m_CurrentPage is
    ''' updated even when the page has no item.
    ''' </summary>
    Private Sub m_GdViewerSrc_PageChanged() Handles m_GdViewerSrc.PageChanged
        Dim I As Int32
        If m_LockGdViewerEvents Then Exit Sub
        If m_CurrentPage = m_GdViewerSrc.CurrentPage Then Exit Sub
        I = m_GdViewerSrc.CurrentPage - 1
        If I >= 0 And I < m_ItemCount Then
            m_LockListViewEvents = True

            If Not m_ListViewEx.MultiSelect Then
                If m_ListViewEx.SelectedItems.Count = 1 Then m_ListViewEx.SelectedItems(0).Selected = False
                m_ListViewEx.Items(I).Selected = True
            Else
                m_ListViewEx.SelectedIndicesEx = I
            End If

            m_ListViewEx.Items(I).EnsureVisible()
            m_LockListViewEvents = False
            UpdateItem0()
        End If
        m_CurrentPage = m_GdViewerSrc.CurrentPage
    End Sub

    ''' <summary>
    ''' Builds one list item per entry, but only when the list is empty. When called off the UI
    ''' thread, it re-invokes itself on the UI thread. Labels come from the entry's Text unless that
    ''' is the placeholder; then they come from the file name for file sources or read "Page n"
    ''' otherwise, so entry 0 becomes Page 1. The list's capacity grows by the same count before the
    ''' range is added, and the selection and window then follow the source's current page.
    ''' </summary>
    Private Sub SetupListView()
        If Me.InvokeRequired Then
            Me.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf SetupListView))
        Else
            If m_ListViewEx.Items.Count = 0 Then
                Dim I As Int32
                Dim Items(m_ItemCount - 1) As ListViewItem

                For I = 0 To m_ItemCount - 1
                    If m_ExtraItemsProperties(I).Text <> NOTDEF_ITEM_TEXT Then
                        Items(I) = New ListViewItem(m_ExtraItemsProperties(I).Text)
                    Else
                        Select Case m_ThumbnailSource
                            Case ThumbsSource.ThumbsSourceFiles
                                Items(I) = New ListViewItem(New DirectoryInfo(m_ExtraItemsProperties(I).ItemFileSource).Name)
                            Case Else
                                Items(I) = New ListViewItem("Page " + Trim(Str(I + 1)))
                        End Select
                    End If
                Next I

                m_ListViewEx.addCapacity(m_ItemCount)
                m_ListViewEx.Items.AddRange(Items)

                UpdateItemFocus()
                UpdateItem0()
            End If
        End If
    End Sub

 
    Private Sub IncreaseListView()
        If Me.InvokeRequired Then
            Me.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf IncreaseListView))
        Else
            Dim RangeNum As Int32 = m_ItemCount - m_ListViewEx.Items.Count
            If RangeNum > 0 Then
                Dim Items(RangeNum - 1) As ListViewItem
                Dim I As Int32
                Dim idx As Int32 = 0
                For I = m_ListViewEx.Items.Count + 1 To m_ItemCount

                    ' Pads only on the first pass; later passes find the property list already
                    ' full.
                    Do While (m_ExtraItemsProperties.Count < m_ItemCount)
                        m_ExtraItemsProperties.Add(New ExtraItemProperties(False))
                    Loop
                    Select Case m_ThumbnailSource
                        Case ThumbsSource.ThumbsSourceFiles
                            Items(idx) = New ListViewItem(New DirectoryInfo(m_ExtraItemsProperties(I - 1).ItemFileSource).Name, "background")
                        Case Else
                            Items(idx) = New ListViewItem("Page " + Trim(Str(I)), "background")
                    End Select
                    idx += 1
                Next I
                m_ListViewEx.addCapacity(RangeNum)
                m_ListViewEx.Items.AddRange(Items)
                m_AllItemsLoaded = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Selects and reveals the item for the source's current page. Viewer sources reuse
    ''' m_GdViewerSrc_PageChanged. Image and PDF sources use a 1-based page number and select it
    ''' only in single-select mode, though they still scroll it into view in multi-select mode. File
    ''' sources keep the current selection.
    ''' </summary>
    Private Sub UpdateItemFocus()
        Select Case m_ThumbnailSource
            Case ThumbsSource.ThumbsSourceGdViewer
                m_GdViewerSrc_PageChanged()
            Case ThumbsSource.ThumbsSourceGdPictureImage
                Dim idx As Int32

                If m_IsMultiPageImage Then
                    idx = Globals.GdPictureBitmapManager.GetCurrentPageInMultiBitmap(m_GdPictureImageSrc, 1)
                Else
                    idx = 1
                End If
                If Not m_ListViewEx.MultiSelect Then
                    m_ListViewEx.Items(idx - 1).Selected = True
                End If
                m_ListViewEx.Items(idx - 1).EnsureVisible()
                UpdateItem0()

            Case ThumbsSource.ThumbsSourcePDF
                Dim idx As Int32
                idx = m_PdfSrc.GetCurrentPage
                If Not m_ListViewEx.MultiSelect Then
                    m_ListViewEx.Items(idx - 1).Selected = True
                End If
                m_ListViewEx.Items(idx - 1).EnsureVisible()
                UpdateItem0()

            Case Else
        End Select

    End Sub

    ''' <summary>
    ''' Adds a pre-made thumbnail as an item, at the end when Position is −1 or at Position
    ''' otherwise, updating the entries, the count, the bitmap store and the items in that order.
    ''' Inserting into a viewer-backed list sets the source to none, because items then no longer
    ''' map one-to-one to viewer pages, and this stops the selection handlers from driving the
    ''' viewer. The worker is paused only for inserts, which shift the indices it walks. The bitmap
    ''' is copied, so the caller releases ThumbnailID.
    ''' </summary>
    Private Sub AddThumbnailItem(ByVal ThumbnailID As Int32, ByVal ItemText As String, ByVal FilePath As String, ByVal Position As Int32)
        If m_ThumbnailSource = ThumbsSource.ThumbsSourceGdViewer Then
            If Position <> -1 Then
                m_ThumbnailSource = ThumbsSource.ThumbsSourceNone
            End If
        End If
        Dim b As Bitmap
        Dim was_busy As Boolean = False
        If Position <> -1 Then
            If m_BackGroundWorker.IsBusy Then
                was_busy = True
                StopBackgroundWorker()
            End If
        End If

        ' Only file sources with a path get an unloaded entry that can be regenerated from that
        ' path; every other added item is marked loaded, so neither generator touches it.
        If FilePath <> "" Then
            If m_ThumbnailSource = ThumbsSource.ThumbsSourceFiles Then
                If Position = -1 Then
                    m_ExtraItemsProperties.Add(New ExtraItemProperties(FilePath))
                Else
                    m_ExtraItemsProperties.Insert(Position, New ExtraItemProperties(FilePath))
                End If
            Else
                If Position = -1 Then
                    m_ExtraItemsProperties.Add(New ExtraItemProperties(True))
                Else
                    m_ExtraItemsProperties.Insert(Position, New ExtraItemProperties(True))
                End If

            End If
        Else
            If Position = -1 Then
                m_ExtraItemsProperties.Add(New ExtraItemProperties(True))
            Else
                m_ExtraItemsProperties.Insert(Position, New ExtraItemProperties(True))
            End If
        End If
        m_ItemCount += 1

        b = New Bitmap(Globals.GdPictureBitmapManager.GetGdiplusBitmap(ThumbnailID))

        If Position = -1 Then
            m_ListViewEx.addBitmap(b)
            m_ListViewEx.Items.Add(ItemText)
        Else
            m_ListViewEx.insertBitmapAt(Position, b)
            m_ListViewEx.Items.Insert(Position, ItemText)
        End If

        If was_busy Then
            m_BackGroundWorker.RunWorkerAsync()
        End If

    End Sub

    ''' <summary>
    ''' Returns a thumbnail image ID for the file, or 0. A PDF is opened, an encrypted one is
    ''' retried with an empty password, and page 1 is rendered at 96 DPI with the zoom that fits
    ''' both thumbnail dimensions before it is thumbnailed. The Finally block disposes the document.
    ''' Other recognised formats are loaded, thumbnailed and released. Example: if fitting 64 pixels
    ''' of height needs zoom 0.12 and fitting 64 pixels of width needs 0.09, 0.09 is used so the
    ''' whole page fits.
    ''' </summary>
    Private Function ThumbnailFromFile(ByVal FilePath As String) As Int32
        Dim zoom As Double
        Dim pdfdoc As GdPicturePDF

        FilePath = GetFullPath(FilePath)
        Dim DocFormat As DocumentFormat = m_GdPictureImaging.GetDocumentFormatFromFile(FilePath)
        ThumbnailFromFile = 0
        If DocFormat <> DocumentFormat.DocumentFormatUNKNOWN Then
            Select Case DocFormat
                Case DocumentFormat.DocumentFormatPDF
                    'Ensure first that the PDF document is not encrypted and then use
                    'the filepath for maximum performance
                    pdfdoc = New GdPicturePDF
                    Try
                        pdfdoc.LoadFromFile_internal(FilePath, False)
                        If pdfdoc.GetStat = GdPictureStatus.OK Then
                            If pdfdoc.IsEncrypted Then
                                pdfdoc.SetPassword("")
                            End If
                            If Not pdfdoc.IsEncrypted Then
                                If pdfdoc.SelectPage(1) = GdPictureStatus.OK Then
                                    Dim zoomy As Double = pdfdoc.GDPDFPLUGGetZoomForHeight(m_ThumbnailHeight, RotateFlipType.RotateNoneFlipNone)
                                    Dim zoomx As Double = pdfdoc.GDPDFPLUGGetZoomForWidth(m_ThumbnailWidth, RotateFlipType.RotateNoneFlipNone)
                                    zoom = Math.Min(zoomy, zoomx)
                                    Dim gpi As Int32
                                    If pdfdoc.GDPDFPLUGRenderPageToGdPictureImage(gpi, zoom, 96, True, m_DisplayAnnotations, RotateFlipType.RotateNoneFlipNone, GdPicturePDFGlobals.PdfRasterDestinationDev.PRDScreen, 0, 0, System.Drawing.Imaging.PixelFormat.Format32bppPArgb, m_DisplayAnnotations, Nothing, False) = GdPictureStatus.OK Then
                                        Globals.GdPictureBitmapManager.CreateThumbnailHQ(gpi, ThumbnailFromFile, m_ThumbnailWidth, m_ThumbnailHeight, m_ListViewEx.ItemBackColor, False, Nothing)
                                        Globals.GdPictureBitmapManager.DisposeImage(gpi)
                                    End If
                                End If
                            End If
                        End If
                    Finally
                        If Not pdfdoc Is Nothing Then
                            pdfdoc.Dispose()
                        End If
                    End Try
                Case Else
                    'Use this class for maximum reliability with all supported formats
                    Dim Image As Int32 = 0
                    Globals.GdPictureBitmapManager.LoadFromFile(Image, FilePath, False, False, True, True, True, DocumentFormat.DocumentFormatUNKNOWN, False, True)
                    If Globals.GdPictureBitmapManager.IsValidGdPictureImage(Image) Then
                        ThumbnailFromFile = m_GdPictureImaging.CreateThumbnailHQ_Internal(Image, m_ThumbnailWidth, m_ThumbnailHeight, m_ListViewEx.ItemBackColor, m_DisplayAnnotations, Nothing)
                        ReleaseGdPictureImage(Image)
                    End If
            End Select
        End If
    End Function

    ''' <summary>
    ''' Stream counterpart of ThumbnailFromFile. The format is detected from the stream before
    ''' loading and is passed on when the data is not a PDF.
    ''' </summary>
    Private Function ThumbnailFromStream(ByVal Stream As System.IO.Stream) As Int32
        Dim zoom As Double
        Dim pdfdoc As GdPicturePDF

        Dim DocFormat As DocumentFormat = Globals.GdPictureBitmapManager.GetDocumentFormatFromStream(Stream)
        ThumbnailFromStream = 0
        If DocFormat <> DocumentFormat.DocumentFormatUNKNOWN Then
            Select Case DocFormat
                Case DocumentFormat.DocumentFormatPDF
                    pdfdoc = New GdPicturePDF
                    Try
                        pdfdoc.LoadFromStream_Internal(Stream)
                        If pdfdoc.GetStat = GdPictureStatus.OK Then
                            If pdfdoc.IsEncrypted Then
                                pdfdoc.SetPassword("")
                            End If
                            If Not pdfdoc.IsEncrypted Then
                                If pdfdoc.SelectPage(1) = GdPictureStatus.OK Then
                                    Dim zoomy As Double = pdfdoc.GDPDFPLUGGetZoomForHeight(m_ThumbnailHeight, RotateFlipType.RotateNoneFlipNone)
                                    Dim zoomx As Double = pdfdoc.GDPDFPLUGGetZoomForWidth(m_ThumbnailWidth, RotateFlipType.RotateNoneFlipNone)
                                    zoom = Math.Min(zoomy, zoomx)
                                    Dim gpi As Int32
                                    If pdfdoc.GDPDFPLUGRenderPageToGdPictureImage(gpi, zoom, 96, True, m_DisplayAnnotations, RotateFlipType.RotateNoneFlipNone, GdPicturePDFGlobals.PdfRasterDestinationDev.PRDScreen, 0, 0, System.Drawing.Imaging.PixelFormat.Format32bppPArgb, m_DisplayAnnotations, Nothing, False) = GdPictureStatus.OK Then
                                        Globals.GdPictureBitmapManager.CreateThumbnailHQ(gpi, ThumbnailFromStream, m_ThumbnailWidth, m_ThumbnailHeight, m_ListViewEx.ItemBackColor, False, Nothing)
                                        Globals.GdPictureBitmapManager.DisposeImage(gpi)
                                    End If

                                End If
                            End If
                        End If
                    Finally
                        If Not pdfdoc Is Nothing Then
                            pdfdoc.Dispose()
                        End If
                    End Try
                Case Else
                    Dim Image As Int32 = 0
                    Globals.GdPictureBitmapManager.LoadFromStream(Image, Stream, False, True, True, True, DocFormat)
                    If Globals.GdPictureBitmapManager.IsValidGdPictureImage(Image) Then
                        ThumbnailFromStream = m_GdPictureImaging.CreateThumbnailHQ_Internal(Image, m_ThumbnailWidth, m_ThumbnailHeight, m_ListViewEx.ItemBackColor, m_DisplayAnnotations, Nothing)
                        ReleaseGdPictureImage(Image)
                    End If
            End Select
        End If
    End Function

    ''' <summary>
    ''' Produces the thumbnail for the entry at the 1-based cursor m_NextGenThumbnail, then advances
    ''' the cursor. It returns Nothing when the cursor is past the window with preload off, past the
    ''' count, or on an entry that is already loaded. The entry is marked loaded before rendering,
    ''' so a failure leaves it loaded and it is not retried. The entry object itself is returned,
    ''' and the UI-thread handlers read it.
    ''' </summary>
    Private Function GenNextThumb() As ExtraItemProperties
        If Not m_PreloadAllItems Then
            If m_NextGenThumbnail > m_LastPageThumbnail Then
                Return Nothing
            End If
        End If
        If m_NextGenThumbnail > m_ItemCount Then
            Return Nothing
        End If

        GenNextThumb = m_ExtraItemsProperties(m_NextGenThumbnail - 1)

        GenNextThumb.Index = m_NextGenThumbnail - 1
        If Not GenNextThumb.Loaded Then
            GenNextThumb.Loaded = True
            Try
                Dim I As Integer


                Select Case m_ThumbnailSource
                    Case ThumbsSource.ThumbsSourceGdViewer
                        If m_DisplayAnnotations Then
                            ' The viewer's annotation manager is passed only for the page the
                            ' viewer currently shows; every other page gets Nothing for the
                            ' manager.
                            I = m_GdViewerSrc.GetPageThumbnail_Internal(m_ThumbnailWidth, m_ThumbnailHeight, GenNextThumb.Index + 1, m_ListViewEx.ItemBackColor, m_DisplayAnnotations, CType(IIf(m_GdViewerSrc.CurrentPage = (GenNextThumb.Index + 1), m_AnnotationManager, Nothing), AnnotationManager), m_DisplayAnnotations)
                        Else
                            I = m_GdViewerSrc.GetPageThumbnail_Internal(m_ThumbnailWidth, m_ThumbnailHeight, GenNextThumb.Index + 1, m_ListViewEx.ItemBackColor, m_DisplayAnnotations, Nothing, m_DisplayAnnotations)
                        End If
                        If I Then
                            If GenNextThumb.Text = NOTDEF_ITEM_TEXT Then
                                GenNextThumb.Text = "Page " + Trim(Str(GenNextThumb.Index + 1))
                            End If
                            GenNextThumb.Image = New Bitmap(Globals.GdPictureBitmapManager.GetGdiplusBitmap(I))
                            Globals.GdPictureBitmapManager.DisposeImage(I)
                        End If
                    Case ThumbsSource.ThumbsSourceGdPictureImage
                        If m_IsMultiPageImage Then
                            ' Selecting the page changes the shared image's current page, which
                            ' UpdateItemFocus also reads.
                            If Globals.GdPictureBitmapManager.SelectPageInMultiBitmap(m_GdPictureImageSrc, GenNextThumb.Index + 1) = GdPictureStatus.OK Then
                                I = m_GdPictureImaging.CreateThumbnailHQ_Internal(m_GdPictureImageSrc, m_ThumbnailWidth, m_ThumbnailHeight, m_ListViewEx.ItemBackColor, m_DisplayAnnotations, Nothing)
                                If I Then
                                    If GenNextThumb.Text = NOTDEF_ITEM_TEXT Then
                                        GenNextThumb.Text = "Page " + Trim(Str(GenNextThumb.Index + 1))
                                    End If
                                    GenNextThumb.Image = New Bitmap(Globals.GdPictureBitmapManager.GetGdiplusBitmap(I))
                                    Globals.GdPictureBitmapManager.DisposeImage(I)
                                End If
                            End If
                        Else
                            I = m_GdPictureImaging.CreateThumbnailHQ_Internal(m_GdPictureImageSrc, m_ThumbnailWidth, m_ThumbnailHeight, m_ListViewEx.ItemBackColor, m_DisplayAnnotations, Nothing)
                            If I Then
                                If GenNextThumb.Text = NOTDEF_ITEM_TEXT Then
                                    GenNextThumb.Text = "Page " + Trim(Str(GenNextThumb.Index + 1))
                                End If
                                GenNextThumb.Image = New Bitmap(Globals.GdPictureBitmapManager.GetGdiplusBitmap(I))
                                Globals.GdPictureBitmapManager.DisposeImage(I)
                            End If
                        End If

                    Case ThumbsSource.ThumbsSourceFiles
                        ' A CustomBitmap of 0 means the file is thumbnailed from its path;
                        ' otherwise the host image cloned in CollectFile is used.
                        If GenNextThumb.CustomBitmap = 0 Then
                            I = ThumbnailFromFile(GenNextThumb.ItemFileSource)
                        Else
                            I = m_GdPictureImaging.CreateThumbnailHQ_Internal(GenNextThumb.CustomBitmap, m_ThumbnailWidth, m_ThumbnailHeight, m_ListViewEx.ItemBackColor, m_DisplayAnnotations, Nothing)
                        End If
                        If I Then
                            If GenNextThumb.Text = NOTDEF_ITEM_TEXT Then
                                GenNextThumb.Text = New DirectoryInfo(GenNextThumb.ItemFileSource).Name
                            End If
                            GenNextThumb.Image = New Bitmap(Globals.GdPictureBitmapManager.GetGdiplusBitmap(I))
                            ReleaseGdPictureImage(I)
                        End If

                    Case ThumbsSource.ThumbsSourcePDF
                        ' Page numbers are 1-based, so entry 0 renders page 1.
                        If m_PdfSrc.SelectPage(GenNextThumb.Index + 1) = GdPictureStatus.OK Then
                            Dim gpi As Int32
                            Dim zoom As Double
                            'ensure that the whole page is in the thumb
                            Dim zoomy As Double = m_PdfSrc.GDPDFPLUGGetZoomForHeight(m_ThumbnailHeight, RotateFlipType.RotateNoneFlipNone)
                            Dim zoomx As Double = m_PdfSrc.GDPDFPLUGGetZoomForWidth(m_ThumbnailWidth, RotateFlipType.RotateNoneFlipNone)
                            zoom = Math.Min(zoomy, zoomx)
                            If m_PdfSrc.GDPDFPLUGRenderPageToGdPictureImage(gpi, zoom, 96, True, m_DisplayAnnotations, RotateFlipType.RotateNoneFlipNone, GdPicturePDFGlobals.PdfRasterDestinationDev.PRDScreen, 0, 0, System.Drawing.Imaging.PixelFormat.Format32bppPArgb, m_DisplayAnnotations, Nothing, False) = GdPictureStatus.OK Then
                                Globals.GdPictureBitmapManager.CreateThumbnailHQ(gpi, I, m_ThumbnailWidth, m_ThumbnailHeight, m_ListViewEx.ItemBackColor, False, Nothing)
                                Globals.GdPictureBitmapManager.DisposeImage(gpi)
                            End If
                            If I Then
                                If GenNextThumb.Text = NOTDEF_ITEM_TEXT Then
                                    GenNextThumb.Text = "Page " + Trim(Str(GenNextThumb.Index + 1))
                                End If
                                GenNextThumb.Image = New Bitmap(Globals.GdPictureBitmapManager.GetGdiplusBitmap(I))
                                Globals.GdPictureBitmapManager.DisposeImage(I)
                            End If
                        End If
                End Select
            Catch ex As Exception
                ' Any exception leaves this entry without an image, and the cursor still advances
                ' below.
                GenNextThumb.Image = Nothing
            End Try
        Else
            GenNextThumb = Nothing
        End If

        ' Advances past loaded entries. Example with 5 entries flagged loaded, loaded, unloaded,
        ' loaded, unloaded and the cursor at 2: it steps to 3 and stops there. At or past the end
        ' it scans again from 1 for the first unloaded entry, which is how items requeued behind
        ' the cursor by RedrawItem_Internal get processed. If none is left, m_AllItemsLoaded ends
        ' generation.
        If m_NextGenThumbnail < m_ItemCount Then
            Do
                m_NextGenThumbnail += 1
            Loop Until (m_NextGenThumbnail >= m_ItemCount) OrElse (Not m_ExtraItemsProperties(m_NextGenThumbnail - 1).Loaded)
        Else
            Dim i As Int32
            Dim Tr As Boolean = True

            For i = 1 To m_ItemCount
                If Not m_ExtraItemsProperties(i - 1).Loaded Then
                    m_NextGenThumbnail = i
                    Tr = False
                    Exit For
                End If
            Next i
            If Tr Then
                m_AllItemsLoaded = True
            End If
        End If

    End Function

    ''' <summary>
    ''' Runs on the worker thread until all items are loaded, loading is paused or cancellation is
    ''' requested. Each produced image is handed to the UI thread through ReportProgress. When
    ''' nothing was produced, for example while the cursor sits beyond the window with preload off,
    ''' the loop sleeps 100 ms instead of spinning until a scroll moves the window through
    ''' UpdateItem0.
    ''' </summary>
    Private Sub m_BackgroundWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles m_BackGroundWorker.DoWork
        Do While ((Not m_AllItemsLoaded) And (Not m_PauseThumbsLoading) And (Not m_BackGroundWorker.CancellationPending))
            If Not m_BackGroundWorker.CancellationPending Then
                Dim gp As ExtraItemProperties = GenNextThumb()
                If Not gp Is Nothing AndAlso Not gp.Image Is Nothing Then
                    m_BackGroundWorker.ReportProgress(0, CObj(gp))
                Else
                    System.Threading.Thread.Sleep(100)
                End If
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Runs on the thread that started the worker, where the list may be touched. The count check
    ''' skips entries whose index no longer exists in the list. A placeholder text only triggers a
    ''' redraw, because the label was already set when the item was created.
    ''' </summary>
    Private Sub m_BackgroundWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles m_BackGroundWorker.ProgressChanged
        Dim gp As ExtraItemProperties = CType(e.UserState, ExtraItemProperties)
        If Not m_ListViewEx Is Nothing Then
            If m_ListViewEx.Items.Count > gp.Index Then
                m_ListViewEx.setBitmapAt(gp.Index, gp.Image, True)
                If gp.Text <> NOTDEF_ITEM_TEXT Then
                    m_ListViewEx.Items(gp.Index).Text = gp.Text
                Else
                    m_ListViewEx.RedrawItems(gp.Index, gp.Index, True)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Requests cancellation, then waits for the worker while pumping messages with DoEvents. The
    ''' worker's pending progress reports and its completion are delivered on this UI thread, and
    ''' IsBusy turns False only after that. Other UI events can run during the wait.
    ''' </summary>
    Private Sub StopBackgroundWorker()
        Do While m_BackGroundWorker.IsBusy
            If Not m_BackGroundWorker.CancellationPending Then m_BackGroundWorker.CancelAsync()
            System.Windows.Forms.Application.DoEvents()
        Loop
    End Sub

    ''' <summary>
    ''' Timer-mode generator. It makes at most one thumbnail per tick on the UI thread and puts it
    ''' into the list the same way the worker's progress handler does.
    ''' </summary>
    Private Sub m_Timer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m_Timer.Tick

        If m_AllItemsLoaded Then Exit Sub
        If m_UseBackgroundWorker Then Exit Sub
        If m_PauseThumbsLoading Then Exit Sub

        Dim gp As ExtraItemProperties = GenNextThumb()
        If gp Is Nothing Then Exit Sub
        If gp.Image Is Nothing Then Exit Sub
        If Not m_ListViewEx Is Nothing Then
            If m_ListViewEx.Items.Count > gp.Index Then
                m_ListViewEx.setBitmapAt(gp.Index, gp.Image, True)
                If gp.Text <> NOTDEF_ITEM_TEXT Then
                    m_ListViewEx.Items(gp.Index).Text = gp.Text
                Else
                    m_ListViewEx.RedrawItems(gp.Index, gp.Index, True)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets up the painting styles, makes the inner list borderless with the control's back colour,
    ''' forwards its events and sizes its images to the default 64 × 64. The worker is started here
    ''' while m_AllItemsLoaded is True, so DoWork returns at once, and the loaders restart it later.
    ''' The timer starts ticking every 5 ms and does nothing until a timer-mode source is loaded.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        System.Windows.Forms.Application.EnableVisualStyles()

        Me.TabStop = True
        Me.TabIndex = 0

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.Selectable, True)

        Me.UpdateStyles()

        m_ListViewEx.BorderStyle = BorderStyle.None
        m_ListViewEx.BackColor = MyBase.BackColor


        MapControlEvents(m_ListViewEx)

        m_ListViewEx.ItemImageSize = New System.Drawing.Size(m_ThumbnailWidth, m_ThumbnailHeight)
        m_ListViewEx.SetTimer(Timer1)

        m_GdPictureImaging.TiffOpenMultiPageForWrite(False)

        m_BackGroundWorker.WorkerReportsProgress = True
        m_BackGroundWorker.WorkerSupportsCancellation = True
        m_BackGroundWorker.RunWorkerAsync()

        m_Timer.Interval = 5
        m_Timer.Enabled = True

        Me.Controls.Add(m_ListViewEx)
    End Sub


#Region " Custom events. "

    ''' <summary>
    ''' Per-item record aligned by index with the list items. Loaded means the thumbnail exists, is
    ''' in progress or was set by hand. Index is set by GenNextThumb for the progress handlers. Text
    ''' holds the placeholder until a label is chosen. CustomBitmap is a clone owned by the record,
    ''' or 0 for none, and ReinitExtraItems and RemoveItem dispose it.
    ''' </summary>
    Private NotInheritable Class ExtraItemProperties
        Public ItemFileSource As String
        Public Loaded As Boolean
        Public Text As String
        Public Image As Bitmap
        Public Index As Int32
        Public Tag As Object
        Public CustomBitmap As Int32

        Public Sub New(ByVal ItemFileSource As String)
            Me.ItemFileSource = ItemFileSource
            Me.Text = NOTDEF_ITEM_TEXT
            Me.Index = -1
            Me.Tag = Nothing
        End Sub

        Public Sub New(ByVal ItemFileSource As String, ByVal CustomBitmap As Int32)
            Me.ItemFileSource = ItemFileSource
            ' Clones the host's image so the host can release its own copy, and writes the clone's
            ' ID into CustomBitmap.
            Globals.GdPictureBitmapManager.CreateClonedGdPictureImageI(CustomBitmap, Me.CustomBitmap, False)
            Me.Text = NOTDEF_ITEM_TEXT
            Me.Index = -1
            Me.Tag = Nothing
        End Sub

        ''' <summary>
        ''' Used with False for page-based sources whose thumbnails are still to be generated, and
        ''' with True for added thumbnails that are already shown.
        ''' </summary>
        Public Sub New(ByVal Loaded As Boolean)
            Me.Loaded = Loaded
            Me.Text = NOTDEF_ITEM_TEXT
            Me.Index = -1
            Me.Tag = Nothing
        End Sub
    End Class


    ''' <summary>
    ''' Forwarded from the list's scroll notification with its raw scrollbar values.
    ''' </summary>
    Public Event Scroll(ByVal Min As Int32, ByVal Max As Int32, ByVal Page As Int32, ByVal Pos As Int32, ByVal TrackPos As Int32)
    ''' <summary>
    ''' Raised with the 0-based index of the changed item when the change happens outside a mouse
    ''' press.
    ''' </summary>
    Public Event SelectedThumbnailChanged(ByVal Idx As Int32)

    Public Event ItemChecked(ByVal Idx As Int32, ByVal Checked As Boolean)
    Public Event ItemClicked(ByVal Idx As Int32, ByVal Button As MouseButton)
    Public Event ItemDoubleClicked(ByVal Idx As Int32)
    Public Event ItemSelectionChanged(ByVal Idx As Int32, ByVal Selected As Boolean)
    Public Event ItemMoved(ByVal srcIdx As Int32, ByVal dstIdx As Int32)

    ''' <summary>
    ''' Handlers can set CustomBitmapID to a nonzero image ID to keep the file as an item with that
    ''' image, and set ReleaseBitmap to have the control dispose the original after cloning it.
    ''' </summary>
    Public Event FileTypeNotSupported(ByVal FilePath As String, ByRef CustomBitmapID As Int32, ByRef ReleaseBitmap As Boolean)

#End Region

#Region " ThumbnailEx Extended Methods, Properties and Events. "

#Region "Extended Properties."

    ''' <summary>
    ''' Colours are compared by ARGB value, so an equal colour under a different name changes
    ''' nothing. A real change regenerates all thumbnails through ReloadThumbnails, because the
    ''' colour is baked into each thumbnail. Check states are saved first and restored only when the
    ''' rebuilt list has the same count, because ReloadThumbnails recreates the items. Items added
    ''' one by one with no source keep their old background.
    ''' </summary>
    Private Property ThumbnailBackColor_Internal() As Color
        Get
            Return m_ListViewEx.ItemBackColor
        End Get
        Set(ByVal value As Color)
            Dim i As Int32, ItemsBackup() As Boolean
            If value.ToArgb <> m_ListViewEx.ItemBackColor.ToArgb Then
                m_ListViewEx.ItemBackColor() = value

                If m_ThumbnailSource = ThumbsSource.ThumbsSourceNone And m_ItemCount <> 0 Then
                    Exit Property
                End If
                StopBackgroundWorker()

                ' With zero items, ReDim to −1 yields an empty array, so both loops are skipped.
                ReDim ItemsBackup(m_ItemCount - 1)
                For i = 0 To m_ItemCount - 1
                    ItemsBackup(i) = m_ListViewEx.Items(i).Checked
                Next
                ReloadThumbnails()
                If (m_ListViewEx.Items.Count = ItemsBackup.Length) Then
                    For i = 0 To m_ItemCount - 1
                        m_ListViewEx.Items(i).Checked = ItemsBackup(i)
                    Next
                End If
            End If
        End Set
    End Property

    Public Property ThumbnailBackColor() As Color
        Get
            Return Me.ThumbnailBackColor_Internal
        End Get
        Set(ByVal value As Color)
            Me.ThumbnailBackColor_Internal = value
        End Set
    End Property

    Public Property SelectedThumbnailBackColor() As Color
        Get
            Return m_ListViewEx.SelectedItemBackColor
        End Get
        Set(ByVal value As Color)
            m_ListViewEx.SelectedItemBackColor = value
        End Set
    End Property

    Public Property ThumbnailSize() As System.Drawing.Size
        Get
            Return Me.ThumbnailSize_Internal
        End Get
        Set(ByVal value As System.Drawing.Size)
            Me.ThumbnailSize_Internal = value
        End Set
    End Property


    Public Property HorizontalTextAlignment() As TextAlignment
        Get
            Return m_ListViewEx.HorizontalTextAlignment
        End Get
        Set(ByVal value As TextAlignment)
            m_ListViewEx.HorizontalTextAlignment = value
        End Set
    End Property

    Public Property VerticalTextAlignment() As TextAlignment
        Get
            Return m_ListViewEx.VerticalTextAlignment
        End Get
        Set(ByVal value As TextAlignment)
            m_ListViewEx.VerticalTextAlignment = value
        End Set
    End Property

    Public Property ThumbnailBorder() As Boolean
        Get
            Return m_ListViewEx.Items3DBorder
        End Get
        Set(ByVal value As Boolean)
            m_ListViewEx.Items3DBorder = value
        End Set
    End Property

    Public Property ShowText() As Boolean
        Get
            Return m_ListViewEx.ShowText
        End Get
        Set(ByVal value As Boolean)
            m_ListViewEx.ShowText = value
        End Set
    End Property

    ''' <summary>
    ''' Each side is limited to 256 pixels before the change test and raised to at least 1 only
    ''' after it, so requesting 300 × 0 over 64 × 64 gives 256 × 1. A change stops the worker,
    ''' stores the size, resizes the list's images and regenerates through ReloadThumbnails, saving
    ''' check states as ThumbnailBackColor_Internal does. Rendering and layout are suspended during
    ''' the rebuild, and the list is refreshed at the end.
    ''' </summary>
    Private Property ThumbnailSize_Internal() As System.Drawing.Size
        Get
            Dim v As New System.Drawing.Size(m_ThumbnailWidth, m_ThumbnailHeight)
            Return v
        End Get
        Set(ByVal value As System.Drawing.Size)
            If value.Height > 256 Then
                value.Height() = 256
            End If
            If value.Width > 256 Then
                value.Width() = 256
            End If

            ' Items added without a source cannot be regenerated, so the size is then left
            ' unchanged.
            If m_ThumbnailSource = ThumbsSource.ThumbsSourceNone And m_ItemCount <> 0 Then
                Exit Property
            End If

            If (value.Height <> m_ThumbnailHeight) Or (value.Width <> m_ThumbnailWidth) Then
                Dim I As Int32
                Dim ItemsBackup() As Boolean
                m_ListViewEx.LockRendering = True
                Me.SuspendLayout()
                StopBackgroundWorker()
                If value.Height < 1 Then value.Height() = 1
                If value.Width < 1 Then value.Width() = 1
                m_ThumbnailHeight = value.Height
                m_ThumbnailWidth = value.Width

                ReDim ItemsBackup(m_ItemCount - 1)
                For I = 0 To m_ItemCount - 1
                    ItemsBackup(I) = m_ListViewEx.Items(I).Checked
                Next
                m_ListViewEx.ItemImageSize = value

                ReloadThumbnails()

                If (m_ListViewEx.Items.Count = ItemsBackup.Length) Then
                    For I = 0 To m_ItemCount - 1
                        m_ListViewEx.Items(I).Checked = ItemsBackup(I)
                    Next
                End If

            End If
            m_ListViewEx.LockRendering = False
            Me.ResumeLayout(False)
            m_ListViewEx.Refresh()
        End Set
    End Property

    ReadOnly Property ItemCount() As Int32
        Get
            ItemCount = m_ItemCount
        End Get
    End Property

    Property CheckBoxes() As Boolean
        Get
            Return m_ListViewEx.CheckBoxesEx
        End Get
        Set(ByVal value As Boolean)
            m_ListViewEx.CheckBoxesEx = value
        End Set
    End Property

    Property CheckBoxesMarginLeft() As Int32
        Get
            Return m_ListViewEx.CheckBoxesMarginLeft
        End Get
        Set(ByVal value As Int32)
            m_ListViewEx.CheckBoxesMarginLeft = value
        End Set
    End Property

    Property CheckBoxesMarginTop() As Int32
        Get
            Return m_ListViewEx.CheckBoxesMarginTop
        End Get
        Set(ByVal value As Int32)
            m_ListViewEx.CheckBoxesMarginTop = value
        End Set
    End Property

    Property TextMarginLeft() As Int32
        Get
            Return m_ListViewEx.TextMarginLeft
        End Get
        Set(ByVal value As Int32)
            m_ListViewEx.TextMarginLeft = value
        End Set
    End Property

    Property TextMarginTop() As Int32
        Get
            Return m_ListViewEx.TextMarginTop
        End Get
        Set(ByVal value As Int32)
            m_ListViewEx.TextMarginTop = value
        End Set
    End Property

    ''' <summary>
    ''' Turning multi-select off also clears SelectedIndicesEx, the list's single tracked index that
    ''' the selection and move handlers use.
    ''' </summary>
    Property MultiSelect() As Boolean
        Get
            Return m_ListViewEx.MultiSelect
        End Get
        Set(ByVal value As Boolean)
            m_ListViewEx.MultiSelect = value
            If Not value Then
                m_ListViewEx.SelectedIndicesEx = -1
            End If
        End Set
    End Property

    ''' <summary>
    ''' Enabling item moves also enables the list's own drop handling through OwnDrop.
    ''' </summary>
    Property AllowMoveItems() As Boolean
        Get
            Return m_ListViewEx.AllowMoveItems
        End Get
        Set(ByVal value As Boolean)
            If value Then
                OwnDrop = False
            End If
            m_ListViewEx.AllowMoveItems = value
        End Set
    End Property


    ''' <summary>
    ''' As with AllowMoveItems, enabling file drops routes drops to the list, and the dropped paths
    ''' arrive in m_ListViewEx_DropFiles.
    ''' </summary>
    Property AllowDropFiles() As Boolean
        Get
            Return m_ListViewEx.AllowDropFiles
        End Get
        Set(ByVal value As Boolean)
            If value Then
                OwnDrop = False
            End If
            m_ListViewEx.AllowDropFiles = value
        End Set
    End Property

    Property LockGdViewerEvents() As Boolean
        Get
            Return m_LockGdViewerEvents
        End Get
        Set(ByVal value As Boolean)
            m_LockGdViewerEvents = value
        End Set
    End Property

    Property HotTracking() As Boolean
        Get
            Return m_ListViewEx.HotTracking
        End Get
        Set(ByVal value As Boolean)
            m_ListViewEx.HotTracking = value
        End Set
    End Property

#End Region

#Region "UserControl like properties"

    ''' <summary>
    ''' Keeps the list and the base control the same colour. The getter reads the colour from the
    ''' list and returns Transparent if the list does not exist.
    ''' </summary>
    Public Overloads Property BackColor() As System.Drawing.Color
        Get
            If Not m_ListViewEx Is Nothing Then
                BackColor = m_ListViewEx.BackColor
            Else
                BackColor = Color.Transparent
            End If
        End Get
        Set(ByVal value As Color)
            If Not m_ListViewEx Is Nothing Then
                m_ListViewEx.BackColor = value
            End If
            MyBase.BackColor = value
        End Set
    End Property

#End Region

#End Region

End Class
