' Shows a PDF document's bookmark outline as a tree beside a GdViewer and drives that viewer when
' a node is selected. The tree is rebuilt from the viewer's native PDF object when a viewer is
' assigned or the viewer raises BeforeDocumentChange, but only after a license check passes. With
' no bookmarks it shows a single Pages node with one child per page. Nodes that have children get
' a placeholder child tagged "*|0", and expanding a node swaps that placeholder for the real
' children, so deeper levels are read from the PDF only on demand. Every node Tag holds
' "action|bookmark" text, which selection parses either to go to a page or destination or to open
' a web link. Node fonts are created per node and disposed whenever the tree is cleared.
Imports TorsaLio.Internal.PDF

<ComClass(BookmarksTree.ClassId, BookmarksTree.InterfaceId, BookmarksTree.EventsId), Drawing.ToolboxBitmap(GetType(BookmarksTree), "bookmarkstree.bmp")> _
Public Class BookmarksTree
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' The three GUIDs feed the ComClass attribute as the class, interface and events identifiers,
    ''' so changing any of them changes the COM identity of the control.
    ''' </summary>
    Public Const ClassId = "232349A8-D92F-47F7-B64C-8C96FFAA32E3"
    Public Const InterfaceId = "8D03135A-6481-440B-99A3-B6AD07492708"
    Public Const EventsId = "DCB2C4D4-2C03-4ADB-9209-4372EE54E74E"

#Region "Members"
    ''' <summary>
    ''' PDF object taken from the viewer; every bookmark read below goes through it, and it is
    ''' Nothing when there is no viewer or after the document closes.
    ''' </summary>
    Private m_PDF As GdPicturePDF
    Private m_BookmarkCount As Integer = 0
    ''' <summary>
    ''' Font size and name are read each time a node is built, so changes made through FontSize or
    ''' FontName affect only nodes built afterwards. The tree's own font, set in the constructor,
    ''' keeps the initial values.
    ''' </summary>
    Private m_FontSize As Single = 10
    Private m_FontName As String = "Helvetica"
    Private m_ImageList As ImageList
    ''' <summary>
    ''' Page last reached from the tree or seen in PageChanged; 0 means none, as after
    ''' DocumentClosed.
    ''' </summary>
    Private m_CurrentPage As Integer = 0
    Private m_Disposed As Boolean = False
#End Region

#Region "Controls"
    ''' <summary>
    ''' WithEvents attaches the AfterSelect and BeforeExpand handlers below to this inner tree.
    ''' </summary>
    Private WithEvents m_TreeView As TreeView
#End Region

#Region "Properties"
    ''' <summary>
    ''' WithEvents rebinds the BeforeDocumentChange, DocumentClosed and PageChanged handlers to
    ''' whichever viewer this field currently holds.
    ''' </summary>
    Private WithEvents m_GdViewer As GdViewer
    Public Property GdViewer() As GdViewer
        Get
            Return m_GdViewer
        End Get
        Set(ByVal value As GdViewer)
            ' Only a different reference triggers a reload, so reassigning the same viewer does
            ' nothing. Setting Nothing also reloads, which empties the tree because the page count
            ' becomes 0.
            If m_GdViewer IsNot value Then
                m_GdViewer = value
                GdViewer_BeforeDocumentChange()
            End If
        End Set
    End Property

    Public Property FontSize() As Single
        Get
            Return m_FontSize
        End Get
        Set(ByVal value As Single)
            m_FontSize = value
        End Set
    End Property

    Private m_DisableZoomDestination As Boolean
    ''' <summary>
    ''' Passed to PdfFitScreenToDestination on each GoTo bookmark selection.
    ''' </summary>
    Public Property DisableZoomDestination() As Boolean
        Get
            Return m_DisableZoomDestination
        End Get
        Set(ByVal value As Boolean)
            m_DisableZoomDestination = value
        End Set
    End Property

    Public Property FontName() As String
        Get
            Return m_FontName
        End Get
        Set(ByVal value As String)
            m_FontName = value
        End Set
    End Property
#End Region

#Region "Events"
    Public Sub LoadFromGdViewer(ByVal GdViewer As Object)
        ' DirectCast throws InvalidCastException if the object is not a GdViewer; Nothing passes
        ' through and empties the tree.
        Me.GdViewer = DirectCast(GdViewer, GdViewer)
    End Sub
    Public Sub ReloadBookmarks()
        m_BookmarkCount = 0
        ' BeginUpdate and EndUpdate keep the tree from repainting while it is cleared and rebuilt.
        m_TreeView.BeginUpdate()
        GetOutLines()
        m_TreeView.EndUpdate()
    End Sub
    Private Sub GdViewer_BeforeDocumentChange() Handles m_GdViewer.BeforeDocumentChange
        If m_Disposed Then Return
        ' When the license check fails, nothing is reloaded and the previous nodes stay as they
        ' were.
        If modUnlock.CheckLicenseBookmarksTree() Then
            LoadFromGdViewer_Internal(m_GdViewer)
        End If
    End Sub
    ''' <summary>
    ''' The native PDF, or Nothing, is captured before rebuilding, because GetOutLines reads both
    ''' the viewer's page count and m_PDF.
    ''' </summary>
    Friend Sub LoadFromGdViewer_Internal(ByVal GdViewer As GdViewer)
        m_GdViewer = GdViewer
            If m_GdViewer IsNot Nothing Then
                m_PDF = m_GdViewer.GetNativePDF
            Else
                m_PDF = Nothing
            End If
            ReloadBookmarks()
    End Sub
    Private Sub GdViewer_DocumentClosed() Handles m_GdViewer.DocumentClosed
        If m_Disposed Then Return
        ' Empties the tree and forgets the page and PDF object, so nothing from the closed
        ' document is kept.
        ClearNodes_Internal()
        m_CurrentPage = 0
        m_PDF = Nothing
    End Sub
    Private Sub GdViewer_PageChanged() Handles m_GdViewer.PageChanged
        If m_Disposed Then Exit Sub
        ' AfterSelect records the target page in m_CurrentPage before calling DisplayPage, so a
        ' PageChanged for that page keeps the selection. A page change from anywhere else clears
        ' it, which also lets the same node be selected again.
        If m_CurrentPage <> GdViewer.CurrentPage Then
            m_TreeView.SelectedNode = Nothing
            m_CurrentPage = GdViewer.CurrentPage
        End If
    End Sub
#End Region


#Region "Internal - Treeview"

    ''' <summary>
    ''' Keeps the inner tree, which fills the control, in the same background color as the control
    ''' itself.
    ''' </summary>
    Public Overrides Property BackColor() As Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal Value As Color)
            m_TreeView.BackColor = Value
            MyBase.BackColor = Value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds only the top level. With no viewer or zero pages the tree stays empty; with no
    ''' bookmarks it builds the Pages list; otherwise it adds the root bookmark and its siblings,
    ''' each with a placeholder when it has children.
    ''' </summary>
    Private Sub GetOutLines()
        Dim NodCurrent As TreeNode
        Dim NodChild As TreeNode
        Dim i As Long
        Dim Font As FontStyle
        Dim firstBook As Integer
        Dim firstBookTitle As String
        Dim objBookID As Integer
        Dim NodId As Integer

        Dim pageCount As Integer

        ClearNodes_Internal()

        pageCount = 0
        If m_GdViewer IsNot Nothing Then
            pageCount = m_GdViewer.PageCount
        End If
        If pageCount = 0 Then Exit Sub

        objBookID = 0
        If m_PDF IsNot Nothing Then
            objBookID = m_PDF.GetBookMarkCount()
        End If
        ' A count of 0 or less, or no PDF object at all, falls back to a plain page list.
        If objBookID <= 0 Then

            'no bookmarks
            NodCurrent = m_TreeView.Nodes.Add("", "Pages", 0)
            ' Tag "0|0" parses to page 0 in AfterSelect, so selecting the Pages node itself
            ' changes nothing.
            NodCurrent.Tag = ("0|0")

            Dim Nod(pageCount - 1) As TreeNode

            For i = 1 To pageCount
                Nod(i - 1) = New TreeNode(("Page " & i), 0, 0)
                ' Page tags carry a negated number, for example "-3|0" for page 3, so AfterSelect
                ' sees a value not above 0 and treats it as a page rather than an action id.
                Nod(i - 1).Tag = (("-" & i.ToString & "|0"))
            Next
            ' The tree was just cleared and the new root is at Level 0, so Nodes(0) is the Pages
            ' node itself.
            m_TreeView.Nodes(NodCurrent.Level).Nodes.AddRange(Nod)
            NodCurrent.Expand()
            Exit Sub

        End If

        firstBook = m_PDF.GetBookMarkRootID_Internal()
        ' A root id of 0 leaves the tree empty even though the bookmark count was positive.
        If firstBook = 0 Then Exit Sub
        firstBookTitle = m_PDF.GetBookMarkTitle(firstBook)
        NodCurrent = m_TreeView.Nodes.Add("", firstBookTitle, 0)
        ' Tag format is action id, a bar, then bookmark id, for example "12|57". AfterSelect uses
        ' the first part and GetChildOutLines the second.
        NodCurrent.Tag = m_PDF.GetBookMarkActionID(firstBook).ToString() & "|" & firstBook.ToString()
        ' The bookmark color integer is taken as a packed ARGB value.
        NodCurrent.ForeColor = Color.FromArgb(m_PDF.GetBookMarkColor(firstBook))
        ' Attribute 1 gives italic, 2 bold, 3 both, and anything else regular; the same mapping is
        ' repeated for every node built.
        Select Case m_PDF.GetBookMarkTextAttribute(firstBook)
            Case 1
                Font = FontStyle.Italic
            Case 2
                Font = FontStyle.Bold
            Case 3
                Font = FontStyle.Italic Or FontStyle.Bold
            Case Else
                Font = FontStyle.Regular
        End Select
        NodCurrent.NodeFont = GetValidFont_Internal(m_FontName, m_FontSize, Font, GraphicsUnit.Point)

        If m_PDF.GetBookMarkFirstChildID(firstBook) <> 0 Then
            ' The placeholder child makes the node show an expand button; its "*|0" tag marks it
            ' for replacement in GetChildOutLines.
            NodChild = m_TreeView.Nodes(NodCurrent.Level).Nodes.Add("Dummy")
            NodChild.Tag = ("*|0")
        End If

        ' The first pass counts the siblings after the root so the array can be sized exactly; a
        ' root followed by two siblings gives j = 2 and two array slots.
        NodId = firstBook
        Dim j As Integer = 0

        While NodId <> 0
            NodId = m_PDF.GetBookMarkNextID(NodId)
            If NodId = 0 Then Exit While
            j += 1
        End While

        If j > 0 Then
            Dim offset As Integer = 0
            Dim Node(j - 1) As TreeNode

            ' The second pass walks the same sibling chain again, reusing firstBook as the cursor,
            ' and fills the array in order. The whole array is then added after the root in one
            ' call.
            While firstBook <> 0
                firstBook = m_PDF.GetBookMarkNextID(firstBook)
                If firstBook = 0 Then Exit While

                firstBookTitle = m_PDF.GetBookMarkTitle(firstBook)
                Node(offset) = New TreeNode(firstBookTitle, 0, 0)
                NodCurrent = Node(offset)
                NodCurrent.Tag = m_PDF.GetBookMarkActionID(firstBook).ToString() & "|" & firstBook.ToString()
                NodCurrent.ForeColor = Color.FromArgb(m_PDF.GetBookMarkColor(firstBook))

                Select Case m_PDF.GetBookMarkTextAttribute(firstBook)
                    Case 1
                        Font = FontStyle.Italic
                    Case 2
                        Font = FontStyle.Bold
                    Case 3
                        Font = FontStyle.Italic Or FontStyle.Bold
                    Case Else
                        Font = FontStyle.Regular
                End Select
                NodCurrent.NodeFont = GetValidFont_Internal(m_FontName, m_FontSize, Font, GraphicsUnit.Point)

                ' Siblings test GetBookMarkChildCount while the root tests
                ' GetBookMarkFirstChildID; in both cases a child adds the placeholder.
                If m_PDF.GetBookMarkChildCount(firstBook) > 0 Then
                    NodChild = NodCurrent.Nodes.Add("Dummy")
                    NodChild.Tag = ("*|0")
                End If
                offset += 1
            End While

            m_TreeView.Nodes.AddRange(Node)
        End If

    End Sub

    Private Sub ClearNodes_Internal()
        ' Roots are copied out before Clear so their fonts can still be reached afterward. An
        ' empty tree gives a zero-length array and nothing to dispose.
        Dim roots(m_TreeView.Nodes.Count - 1) As TreeNode
        m_TreeView.Nodes.CopyTo(roots, 0)
        m_TreeView.Nodes.Clear()
        For Each root As TreeNode In roots
            DisposeNodeFonts_Internal(root)
        Next
    End Sub

    Private Sub DisposeNodeFonts_Internal(ByVal node As TreeNode)
        ' Children are handled first, then the node's own font. Placeholder and page nodes have no
        ' NodeFont and are skipped by the check.
        For Each child As TreeNode In node.Nodes
            DisposeNodeFonts_Internal(child)
        Next
        If node.NodeFont IsNot Nothing Then node.NodeFont.Dispose()
    End Sub

    ''' <summary>
    ''' Runs before a node expands and loads its children only while its first child is still the
    ''' placeholder. Each level is therefore read from the PDF once, and later expansions return
    ''' early.
    ''' </summary>
    Private Sub GetChildOutLines(ByVal NodParent As TreeNode)
        Dim NodCurrent As TreeNode
        Dim NodChild As TreeNode
        Dim Font As FontStyle

        Dim parentOffset As Integer
        Dim parentId As Integer
        Dim childId As Integer
        Dim childTitle As String
        Dim splits() As String

        If NodParent Is Nothing Then Exit Sub
        ' The placeholder itself carries no bookmark id.
        If CStr(NodParent.Tag) = "*|0" Then Exit Sub

        splits = Split(CStr(NodParent.Tag), "|")
        parentOffset = CInt(splits(0))
        parentId = CInt(splits(1))

        NodCurrent = NodParent.FirstNode
        If NodCurrent Is Nothing Then Exit Sub

        ' Any first child other than the placeholder means the children are already loaded, or,
        ' under the Pages node, are page nodes. The placeholder is removed before the real
        ' children are added so it does not stay among them.
        If CStr(NodCurrent.Tag) <> "*|0" Then Exit Sub
        NodCurrent.Remove()

        childId = m_PDF.GetBookMarkFirstChildID(parentId)
        ' If the PDF reports no first child after all, the node ends up with no children.
        If childId = 0 Then Exit Sub

        childTitle = m_PDF.GetBookMarkTitle(childId)
        NodChild = NodParent.Nodes.Add("", childTitle, 0)
        NodChild.Tag = m_PDF.GetBookMarkActionID(childId).ToString() & "|" & childId.ToString()
        NodChild.ForeColor = Color.FromArgb(m_PDF.GetBookMarkColor(childId))

        Select Case m_PDF.GetBookMarkTextAttribute(childId)
            Case 1
                Font = FontStyle.Italic
            Case 2
                Font = FontStyle.Bold
            Case 3
                Font = FontStyle.Italic Or FontStyle.Bold
            Case Else
                Font = FontStyle.Regular
        End Select
        NodChild.NodeFont = GetValidFont_Internal(m_FontName, m_FontSize, Font, GraphicsUnit.Point)

        If m_PDF.GetBookMarkChildCount(childId) > 0 Then
            NodCurrent = NodChild.Nodes.Add("Dummy")
            NodCurrent.Tag = ("*|0")
        End If

        ' Remaining children follow the next-sibling chain until it returns 0, each getting its
        ' own placeholder when it has children.
        Do While childId <> 0
            childId = m_PDF.GetBookMarkNextID(childId)
            If childId = 0 Then Exit Do

            childTitle = m_PDF.GetBookMarkTitle(childId)
            NodChild = NodParent.Nodes.Add("", childTitle, 0)
            NodChild.Tag = m_PDF.GetBookMarkActionID(childId).ToString() & "|" & childId.ToString()
            NodChild.ForeColor = Color.FromArgb(m_PDF.GetBookMarkColor(childId))

            Select Case m_PDF.GetBookMarkTextAttribute(childId)
                Case 1
                    Font = FontStyle.Italic
                Case 2
                    Font = FontStyle.Bold
                Case 3
                    Font = FontStyle.Italic Or FontStyle.Bold
                Case Else
                    Font = FontStyle.Regular
            End Select
            NodChild.NodeFont = GetValidFont_Internal(m_FontName, m_FontSize, Font, GraphicsUnit.Point)

            If m_PDF.GetBookMarkChildCount(childId) > 0 Then
                NodCurrent = NodChild.Nodes.Add("Dummy")
                NodCurrent.Tag = ("*|0")
            End If
        Loop

    End Sub


    ''' <summary>
    ''' Parses the tag. A positive first part is an action id whose type decides what happens; zero
    ''' or a negative value becomes a page number through Math.Abs, so "-3|0" goes to page 3.
    ''' </summary>
    Private Sub treeview_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles m_TreeView.AfterSelect
        If m_Disposed Then Exit Sub
        Dim splits() As String
        Dim actionId As Integer
        Dim actionType As PdfActionType
        Dim actionPageDestination As Integer
        Dim actionDestination As DestinationType
        Dim actionZoom As Single
        Dim PDFX, PDFY As Single
        Dim PDFW, PDFH As Single
        Dim URIPath As String

        splits = Split(CStr(e.Node.Tag), "|")
        If CInt(splits(0)) > 0 Then
            actionId = Math.Abs(CInt(splits(0)))
            actionType = m_PDF.GetActionType(actionId)
            Select Case actionType
                Case PdfActionType.ActionTypeGoTo
                    m_PDF.GetNativePDF.GetActionPageDestination(actionId, actionDestination, actionPageDestination, actionZoom, PDFX, PDFY, PDFW, PDFH, False)
                    ' A destination page of 0 skips the page change, but the view is still fitted
                    ' to the destination below.
                    If actionPageDestination <> 0 Then
                        m_CurrentPage = actionPageDestination
                        If actionPageDestination <> m_GdViewer.CurrentPage Then
                            m_GdViewer.DisplayPage(actionPageDestination)
                        End If
                    End If
                    m_GdViewer.PdfFitScreenToDestination(m_PDF, actionId, m_DisableZoomDestination)

                Case PdfActionType.ActionTypeURI
                    URIPath = m_PDF.GetActionURI(actionId)
                    Try
                        ' Only absolute http, https, mailto or ftp links are started, and any
                        ' exception from starting one is caught and ignored.
                        If IsWebLink_Internal(URIPath) Then
                            System.Diagnostics.Process.Start(URIPath)
                        End If
                    Catch
                    End Try
                Case PdfActionType.ActionTypeGoToR
                Case PdfActionType.ActionTypeGoToE
                Case PdfActionType.ActionTypeLaunch
                Case PdfActionType.ActionTypeThread

            End Select
        Else
            Dim pageNumber As Integer
            pageNumber = Math.Abs(CInt(splits(0)))
            If pageNumber <> 0 Then
                m_CurrentPage = pageNumber
                If pageNumber <> m_GdViewer.CurrentPage Then
                    m_GdViewer.DisplayPage(pageNumber)
                End If
            End If
        End If
    End Sub
    Private Sub treeview_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles m_TreeView.BeforeExpand
        If m_Disposed Then Exit Sub
        ' Redraw is suspended while the placeholder is swapped for the loaded children.
        m_TreeView.BeginUpdate()
        GetChildOutLines(e.Node)
        m_TreeView.EndUpdate()
    End Sub
#End Region

#Region "Internal-Utf8String"
    ''' <summary>
    ''' If the requested font cannot be built, Arial of the same size and unit is returned instead,
    ''' without the requested style.
    ''' </summary>
    Private Function GetValidFont_Internal(ByVal FontName As String, ByVal FontSize As Single, ByVal FontStyle As FontStyle, ByVal unit As GraphicsUnit) As Font
        Dim Font As Font
        Try
            Font = New Font(FontName, FontSize, FontStyle, unit)
        Catch ex As Exception
            Font = New Font("Arial", FontSize, unit)
        End Try
        Return Font
    End Function

    Private Function IsWebLink_Internal(ByVal path As String) As Boolean
        Dim target As Uri = Nothing
        ' Relative or unparseable text returns False; otherwise the scheme is compared with the
        ' four allowed ones.
        If Not Uri.TryCreate(path, UriKind.Absolute, target) Then Return False
        Return target.Scheme = Uri.UriSchemeHttp OrElse target.Scheme = Uri.UriSchemeHttps OrElse target.Scheme = Uri.UriSchemeMailto OrElse target.Scheme = Uri.UriSchemeFtp
    End Function
#End Region

#Region "Dispose"
    Public Overloads Sub Dispose()
        ' The protected override guards against repeated calls and releases the viewer reference.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "Paint"
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' When UserPaint is on, the default window procedure is asked to draw the client area into
        ' the paint Graphics' device context. The HDC is released right after, before
        ' MyBase.OnPaint uses the same Graphics.
        If Me.GetStyle(ControlStyles.UserPaint) Then
            Dim m As New Message()
            m.HWnd = Me.Handle
            m.Msg = 792         '// WM_PRINTCLIENT
            m.WParam = e.Graphics.GetHdc
            m.LParam = CType(4, IntPtr)  '//PRF_CLIENT
            Me.DefWndProc(m)
            e.Graphics.ReleaseHdc(m.WParam)
        End If

        MyBase.OnPaint(e)
    End Sub
#End Region

#Region "Initialize"
    Public Sub New()
        InitializeComponent()
        ' Visual styles are enabled for the whole application from this constructor.
        Application.EnableVisualStyles()
        ' UserPaint is turned on only for OS major versions below 6, which routes drawing through
        ' the OnPaint override above.
        If System.Environment.OSVersion.Version.Major < 6 Then
            Me.SetStyle(ControlStyles.UserPaint, True)
        End If
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.Selectable, True)

        ' The tree is docked to fill the control without a border. HideSelection off keeps the
        ' selected bookmark highlighted when focus moves elsewhere.
        m_TreeView = New TreeView
        With m_TreeView
            .BorderStyle = System.Windows.Forms.BorderStyle.None
            .Cursor = System.Windows.Forms.Cursors.Hand
            .Dock = System.Windows.Forms.DockStyle.Fill
            .FullRowSelect = True
            .HideSelection = False
            .HotTracking = True
            .ItemHeight = 20
            .Location = New System.Drawing.Point(0, 0)
            .TabIndex = 0
        End With
        Me.Controls.Add(m_TreeView)
        m_TreeView.BackColor = MyBase.BackColor
        m_TreeView.Font = GetValidFont_Internal(m_FontName, m_FontSize, FontStyle.Regular, GraphicsUnit.Point)

        ' A single image at index 0, which is the image index given to every bookmark and page
        ' node.
        m_ImageList = New ImageList()
        m_ImageList.Images.Add("bookmark_link", My.Resources.bookmark_link)
        m_TreeView.ImageList = m_ImageList

        m_GdViewer = Nothing
    End Sub
#End Region
End Class
