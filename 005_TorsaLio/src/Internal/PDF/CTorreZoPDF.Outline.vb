Option Strict Off
Option Explicit On

Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

Namespace Internal.PDF

    ''' <summary>
    ''' Bookmarks (the outline), actions and links. A bookmark ID names its outline item until the
    ''' document closes, whatever is removed or moved around it: "" is the root, any other ID the
    ''' item's place (from 1) in m_Marks, which Commit carries over to the reopened document.
    ''' Actions met while reading get integer IDs (from 1) that stay valid until the document closes.
    ''' </summary>
    Partial Friend Class CTorreZoPDF

        ''' <summary>
        ''' Holds one action or destination as read at the moment it was registered. Page is
        ''' 1-based, with 0 when the target page is not found in the document. The coordinates are
        ''' the stored PDF values, and PageHeight is that page's MediaBox height.
        ''' </summary>
        Private Class ActionInfo
            Friend Type As ActionType = ActionType.ActionTypeUnknown
            Friend URI As String = ""
            Friend Page As Integer
            Friend Dest As DestinationType = DestinationType.Undefined
            Friend Left As Single
            Friend Bottom As Single
            Friend Right As Single
            Friend Top As Single
            Friend Zoom As Single
            Friend PageHeight As Single
        End Class

        ''' <summary>
        ''' Index plus one is the action ID. Entries are only ever added in this file, so an ID
        ''' keeps meaning the same snapshot even if the bookmark or link it came from changes later.
        ''' </summary>
        Private m_Actions As New List(Of ActionInfo)
        ''' <summary>
        ''' Index plus one is the bookmark ID. Removing an item leaves its entry in place, so later
        ''' IDs keep their numbers and a removed item's ID simply stops being found by Locate.
        ''' </summary>
        Private m_Marks As New List(Of PdfOutline)

#Region "Bookmark lookup"

        ''' <summary>
        ''' Returns the collection a new child of ID would go into. "" or Nothing gives the top
        ''' level. An unknown or removed ID, or no open document, gives Nothing, which callers turn
        ''' into InvalidParameter.
        ''' </summary>
        Private Function ChildList(ByVal ID As String) As PdfOutlineCollection
            If m_Doc Is Nothing Then Return Nothing
            If String.IsNullOrEmpty(ID) Then Return m_Doc.Outlines
            Dim o = Outline(ID)
            If o Is Nothing Then Return Nothing
            Return o.Outlines
        End Function

        Private Function Outline(ByVal ID As String) As PdfOutline
            Dim list As PdfOutlineCollection = Nothing, i As Integer
            ' Locate checks the ID is still in the tree, so a removed bookmark yields Nothing here
            ' rather than its detached object.
            Return If(Locate(ID, list, i, Nothing), list(i), Nothing)
        End Function

        ''' <summary>Finds bookmark ID still in the outline: the list holding it, its index there and
        ''' its parent (Nothing at the top level).</summary>
        Private Function Locate(ByVal ID As String, ByRef list As PdfOutlineCollection, ByRef index As Integer, ByRef parent As PdfOutline) As Boolean
            Dim k As Integer
            ' An empty or non-numeric ID fails TryParse and is rejected here, so "" is never
            ' treated as the root in this path.
            If m_Doc Is Nothing OrElse Not Integer.TryParse(ID, k) OrElse k < 1 OrElse k > m_Marks.Count Then Return False
            ' The outline item is searched for from the top on every call, because moves and
            ' removals change where it lives. This makes each lookup linear in the size of the
            ' outline.
            Return FindOutline(m_Doc.Outlines, Nothing, m_Marks(k - 1), list, index, parent)
        End Function

        Private Function MarkID(ByVal o As PdfOutline) As String
            ' Assigns the next ID the first time an item is seen. An item already listed keeps its
            ' earlier number, so the same outline item always reports the same ID.
            If Not m_Marks.Contains(o) Then m_Marks.Add(o)
            Return (m_Marks.IndexOf(o) + 1).ToString()
        End Function

        ''' <summary>Points the IDs at the items of the reopened document, which has the same outline.</summary>
        Private Sub RebindBookmarks(ByVal before As PdfOutlineCollection, ByVal after As PdfOutlineCollection)
            ' Walks both trees in step, by position. Min guards against the two outlines differing
            ' in length, in which case the extra items are left unbound.
            For i As Integer = 0 To Math.Min(before.Count, after.Count) - 1
                Dim k As Integer = m_Marks.IndexOf(before(i))
                ' Replaces the old object in place, so the ID number stays the same but now names
                ' the reopened item. Items never given an ID are skipped.
                If k >= 0 Then m_Marks(k) = after(i)
                ' Recursion continues into the children even when the parent had no ID, since a
                ' descendant may have one.
                RebindBookmarks(before(i).Outlines, after(i).Outlines)
            Next
        End Sub

        ''' <summary>
        ''' Collects IDs depth-first, each parent before its children. As a side effect, every item
        ''' visited gets an ID through MarkID. For example, with top-level A (child B) then C, all
        ''' new, the list becomes "1", "2", "3" for A, B, C.
        ''' </summary>
        Private Sub AllBookmarks(ByVal parent As String, ByVal into As List(Of String))
            Dim list = ChildList(parent)
            If list Is Nothing Then Exit Sub
            For i As Integer = 0 To list.Count - 1
                Dim id As String = MarkID(list(i))
                into.Add(id)
                AllBookmarks(id, into)
            Next
        End Sub

#End Region

#Region "Bookmarks"

        Friend Function GetBookMarkCount() As Integer
            Dim all As New List(Of String)
            ' Rebuilds the full list on each call. The count includes nested bookmarks at every
            ' depth, not only the top level.
            AllBookmarks("", all)
            Return all.Count
        End Function

        ''' <summary>The first top-level bookmark.</summary>
        Friend Function GetBookMarkRoot(ByRef ID As String) As GdPictureStatus
            ID = ""
            If m_Doc Is Nothing Then Return GdPictureStatus.GenericError
            If m_Doc.Outlines.Count = 0 Then Return GdPictureStatus.PropertyNotFound
            ' Goes through MarkID so the returned ID is the same one any other enumeration gives
            ' for this item.
            ID = MarkID(m_Doc.Outlines(0))
            Return GdPictureStatus.OK
        End Function

        ''' <summary>The Index-th bookmark (0-based) in document order.</summary>
        Friend Function GetBookMark(ByVal Index As Integer, ByRef ID As String) As GdPictureStatus
            Dim all As New List(Of String)
            ' Document order is the depth-first order from AllBookmarks. Index 0 is the first
            ' top-level item, and its children follow before its next sibling.
            AllBookmarks("", all)
            If Index < 0 OrElse Index >= all.Count Then Return GdPictureStatus.InvalidParameter
            ID = all(Index)
            Return GdPictureStatus.OK
        End Function

        Friend Function GetBookMarkChildCount(ByVal ID As String, ByRef Count As Integer) As GdPictureStatus
            Dim list = ChildList(ID)
            If list Is Nothing Then Return GdPictureStatus.InvalidParameter
            Count = list.Count
            Return GdPictureStatus.OK
        End Function

        Friend Function GetBookMarkFirst(ByVal ID As String, ByRef ChildID As String) As GdPictureStatus
            Dim list = ChildList(ID)
            If list Is Nothing Then Return GdPictureStatus.InvalidParameter
            ' PropertyNotFound separates a valid ID with no children from an invalid one.
            If list.Count = 0 Then Return GdPictureStatus.PropertyNotFound
            ChildID = MarkID(list(0))
            Return GdPictureStatus.OK
        End Function

        Friend Function GetBookMarkNext(ByVal ID As String, ByRef NextID As String) As GdPictureStatus
            Dim list As PdfOutlineCollection = Nothing, i As Integer
            If Not Locate(ID, list, i, Nothing) Then Return GdPictureStatus.InvalidParameter
            ' The last sibling has no next one. PropertyNotFound tells this apart from an unknown
            ' ID.
            If i + 1 >= list.Count Then Return GdPictureStatus.PropertyNotFound
            NextID = MarkID(list(i + 1))
            Return GdPictureStatus.OK
        End Function

        Friend Function GetBookMarkPrev(ByVal ID As String, ByRef PrevID As String) As GdPictureStatus
            Dim list As PdfOutlineCollection = Nothing, i As Integer
            If Not Locate(ID, list, i, Nothing) Then Return GdPictureStatus.InvalidParameter
            If i = 0 Then Return GdPictureStatus.PropertyNotFound
            PrevID = MarkID(list(i - 1))
            Return GdPictureStatus.OK
        End Function

        Friend Function GetBookMarkParent(ByVal ID As String, ByRef ParentBookmark As String) As GdPictureStatus
            Dim list As PdfOutlineCollection = Nothing, i As Integer, p As PdfOutline = Nothing
            If Not Locate(ID, list, i, p) Then Return GdPictureStatus.InvalidParameter
            ' A top-level item has no parent bookmark. The root "" is not returned as a parent.
            If p Is Nothing Then Return GdPictureStatus.PropertyNotFound
            ParentBookmark = MarkID(p)
            Return GdPictureStatus.OK
        End Function

        Friend Function GetBookMarkTitle(ByVal ID As String, ByRef Title As String) As GdPictureStatus
            Dim o = Outline(ID)
            If o Is Nothing Then Return GdPictureStatus.InvalidParameter
            Title = o.Title
            Return GdPictureStatus.OK
        End Function

        Friend Function SetBookMarkTitle(ByVal ID As String, ByVal Title As String) As GdPictureStatus
            Dim o = Outline(ID)
            If o Is Nothing Then Return GdPictureStatus.InvalidParameter
            o.Title = If(Title, "")
            Touch()
            Return GdPictureStatus.OK
        End Function

        ''' <summary>1 italic, 2 bold, 3 both (the outline item's /F flags).</summary>
        Friend Function GetBookMarkTextAttribute(ByVal ID As String, ByRef Attribute As Integer) As GdPictureStatus
            Dim o = Outline(ID)
            If o Is Nothing Then Return GdPictureStatus.InvalidParameter
            ' Only the two low bits are kept, so any other style bits stored in the file do not
            ' leak into the 0–3 result.
            Attribute = CInt(o.Style) And 3
            Return GdPictureStatus.OK
        End Function

        Friend Function SetBookMarkTextAttribute(ByVal ID As String, ByVal Attribute As Integer) As GdPictureStatus
            Dim o = Outline(ID)
            If o Is Nothing Then Return GdPictureStatus.InvalidParameter
            ' Range check first, so the cast below only ever sees 0 for regular, or the italic and
            ' bold combinations.
            If Attribute < 0 OrElse Attribute > 3 Then Return GdPictureStatus.InvalidParameter
            o.Style = CType(Attribute, PdfOutlineStyle)
            Touch()
            Return GdPictureStatus.OK
        End Function

        ''' <summary>The text colour as an ARGB integer (opaque).</summary>
        Friend Function GetBookMarkColor(ByVal ID As String, ByRef Color As Integer) As GdPictureStatus
            Dim o = Outline(ID)
            If o Is Nothing Then Return GdPictureStatus.InvalidParameter
            Dim c As XColor = o.TextColor
            If c.IsEmpty Then
                ' An item with no colour set is reported as black, which is the usual default for
                ' outline text.
                Color = Drawing.Color.Black.ToArgb()
            Else
                ' Alpha is forced to 255 so the result is always opaque, whatever alpha the XColor
                ' holds.
                Color = Drawing.Color.FromArgb(255, c.R, c.G, c.B).ToArgb()
            End If
            Return GdPictureStatus.OK
        End Function

        Friend Function SetBookMarkColor(ByVal ID As String, ByVal Red As Single, ByVal Green As Single, ByVal Blue As Single) As GdPictureStatus
            Dim o = Outline(ID)
            If o Is Nothing Then Return GdPictureStatus.InvalidParameter
            ' Each component, taken in 0 to 1 after Clamp01, is scaled to 0–255. CInt rounds half
            ' to even, so 0.5 gives CInt(127.5) = 128.
            o.TextColor = XColor.FromArgb(CInt(Clamp01(Red) * 255), CInt(Clamp01(Green) * 255), CInt(Clamp01(Blue) * 255))
            Touch()
            Return GdPictureStatus.OK
        End Function

        ''' <summary>Adds a bookmark as the last child of ParentID ("" for the top level).</summary>
        Friend Function NewBookMark(ByVal ParentID As String, ByVal Title As String, ByRef NewID As String) As GdPictureStatus
            ' Checked before ChildList, so a closed document reports GenericError rather than
            ' InvalidParameter.
            If m_Doc Is Nothing Then Return GdPictureStatus.GenericError
            Dim list = ChildList(ParentID)
            If list Is Nothing Then Return GdPictureStatus.InvalidParameter
            Dim o As New PdfOutline()
            o.Title = If(Title, "")
            ' Appended, so the new bookmark becomes the last child. Its ID is assigned after it is
            ' in the tree, so Locate can find it at once.
            list.Add(o)
            NewID = MarkID(o)
            Touch()
            Return GdPictureStatus.OK
        End Function

        Friend Function RemoveBookMark(ByVal ID As String) As GdPictureStatus
            Dim list As PdfOutlineCollection = Nothing, i As Integer, p As PdfOutline = Nothing
            If Not Locate(ID, list, i, p) Then Return GdPictureStatus.InvalidParameter
            ' The whole subtree goes with the item. Descendants keep their IDs in m_Marks, but
            ' Locate no longer finds them.
            list.RemoveAt(i)
            ' The remaining siblings and the owner still carry links read from the file that may
            ' point at the removed item, so those are cleared.
            DropLinks(list, p)
            Touch()
            Return GdPictureStatus.OK
        End Function

        ''' <summary>PDFsharp writes an item's /Prev, /Next, /First and /Last only where there is one, so
        ''' those read from the file go stale when items go or move (a cycle, or a removed item back):
        ''' they are dropped from the list's items and its owner (the parent, or the outline root).</summary>
        Private Sub DropLinks(ByVal list As PdfOutlineCollection, ByVal owner As PdfOutline)
            ' A top-level list has no parent item, so its /First, /Last and /Count live on the
            ' catalog's /Outlines dictionary instead.
            Dim d As PdfDictionary = If(owner, Catalog().Elements.GetDictionary("/Outlines"))
            If d IsNot Nothing Then
                ' /Count is dropped with /First and /Last because the number of visible
                ' descendants changes along with them.
                d.Elements.Remove("/First") : d.Elements.Remove("/Last") : d.Elements.Remove("/Count")
            End If
            For Each o As PdfOutline In list
                ' Only this list's own items are cleared. Their children's links stay, since those
                ' lists are unchanged.
                o.Elements.Remove("/Prev") : o.Elements.Remove("/Next")
            Next
        End Sub

        Friend Function RemoveBookMarks() As GdPictureStatus
            If m_Doc Is Nothing Then Return GdPictureStatus.GenericError
            m_Doc.Outlines.Clear()
            ' After Clear the loop over items does nothing. The call still clears the root's
            ' /First, /Last and /Count.
            DropLinks(m_Doc.Outlines, Nothing)
            Touch()
            Return GdPictureStatus.OK
        End Function

        Private Function MoveSibling(ByVal ID As String, ByVal delta As Integer) As GdPictureStatus
            Dim list As PdfOutlineCollection = Nothing, i As Integer, p As PdfOutline = Nothing
            If Not Locate(ID, list, i, p) Then Return GdPictureStatus.InvalidParameter
            Dim o = list(i), j As Integer = i + delta
            ' Moving the first item up or the last item down is rejected, not wrapped around.
            If j < 0 OrElse j >= list.Count Then Return GdPictureStatus.InvalidParameter
            ' j is computed on the list before removal. Example: [A,B,C], moving C up gives i=2,
            ' j=1; after removal the list is [A,B], and Insert(1,C) gives [A,C,B].
            list.RemoveAt(i)
            ' PDFsharp's Insert takes no index past the last item.
            If j = list.Count Then list.Add(o) Else list.Insert(j, o)
            DropLinks(list, p)
            Touch()
            Return GdPictureStatus.OK
        End Function

        Friend Function MoveBookMarkUp(ByVal ID As String) As GdPictureStatus
            Return MoveSibling(ID, -1)
        End Function

        Friend Function MoveBookMarkDown(ByVal ID As String) As GdPictureStatus
            Return MoveSibling(ID, 1)
        End Function

        ''' <summary>Moves bookmark ID to come right after (or, SetBookMarkPrev, right before) DestID.</summary>
        Private Function MoveNextTo(ByVal ID As String, ByVal DestID As String, ByVal after As Boolean) As GdPictureStatus
            Dim o = Outline(ID), d = Outline(DestID)
            ' Also rejects a move onto itself, which would remove the item and then fail to find
            ' the destination.
            If o Is Nothing OrElse d Is Nothing OrElse ID = DestID Then Return GdPictureStatus.InvalidParameter
            Dim destList As PdfOutlineCollection = Nothing
            Dim destIndex As Integer = -1, owner As PdfOutline = Nothing
            ' Fails if the destination lies inside ID's own subtree. Moving an item next to its
            ' own descendant would detach the subtree from the outline.
            If FindOutline(o.Outlines, o, d, destList, destIndex, Nothing) Then Return GdPictureStatus.InvalidParameter
            ' Both IDs were already found above, so this call cannot fail. It supplies ID's
            ' current list, index and parent for the removal.
            Locate(ID, destList, destIndex, owner)
            destList.RemoveAt(destIndex)
            ' The source list is cleaned before insertion, since it may be a different list from
            ' the destination's.
            DropLinks(destList, owner)
            ' The destination may have moved up by one when it followed ID among the same siblings.
            FindOutline(m_Doc.Outlines, Nothing, d, destList, destIndex, owner)
            ' With after False, the item takes the destination's index and the destination follows
            ' it. Example: [o,x,d] becomes [x,d] after removal, with d at 1; inserting at 1 gives
            ' [x,o,d]. With after True the index is 2 = Count, so Add gives [x,d,o].
            If after Then destIndex += 1
            If destIndex = destList.Count Then destList.Add(o) Else destList.Insert(destIndex, o)
            ' The destination list changed too. When both lists are the same one, it is simply
            ' cleaned twice.
            DropLinks(destList, owner)
            Touch()
            Return GdPictureStatus.OK
        End Function

        ''' <summary>
        ''' Depth-first search by reference identity. foundParent is the item owning the matched
        ''' list, or the owner passed in for the first level. The ByRef outputs are left untouched
        ''' when nothing matches.
        ''' </summary>
        Private Shared Function FindOutline(ByVal list As PdfOutlineCollection, ByVal owner As PdfOutline, ByVal target As PdfOutline, ByRef foundList As PdfOutlineCollection, ByRef foundIndex As Integer, ByRef foundParent As PdfOutline) As Boolean
            For i As Integer = 0 To list.Count - 1
                If list(i) Is target Then
                    foundList = list
                    foundIndex = i
                    foundParent = owner
                    Return True
                End If
                If FindOutline(list(i).Outlines, list(i), target, foundList, foundIndex, foundParent) Then Return True
            Next
            Return False
        End Function

        Friend Function SetBookMarkNext(ByVal ID As String, ByVal DestID As String) As GdPictureStatus
            Return MoveNextTo(ID, DestID, False)
        End Function

        Friend Function SetBookMarkPrev(ByVal ID As String, ByVal DestID As String) As GdPictureStatus
            Return MoveNextTo(ID, DestID, True)
        End Function

        ''' <summary>Makes the bookmark go to a page; coordinates in the current unit and origin.</summary>
        Friend Function SetBookMarkPageLink(ByVal ID As String, ByVal DestType As DestinationType, ByVal Page As Integer, ByVal Left As Single, ByVal Bottom As Single, ByVal Right As Single, ByVal Top As Single, ByVal Zoom As Single) As GdPictureStatus
            Dim o = Outline(ID)
            If o Is Nothing Then Return GdPictureStatus.InvalidParameter
            ' ValidPage also guards the m_Doc.Pages access below. DestType must be within the
            ' eight values that map one to one onto PdfPageDestinationType.
            If Not ValidPage(Page) OrElse DestType < DestinationType.Zero OrElse DestType > DestinationType.Seven Then Return GdPictureStatus.InvalidParameter
            Dim pg = m_Doc.Pages(Page - 1)
            ' A bookmark with both /A and a destination is ambiguous, so any action is removed and
            ' the page destination alone decides where it goes.
            o.Elements.Remove("/A")
            o.DestinationPage = pg
            ' Cast through its integer value, so the two enums must keep the same order.
            o.PageDestinationType = CType(CInt(DestType), PdfPageDestinationType)
            o.Left = FromUserX(Left, pg)
            o.Right = FromUserX(Right, pg)
            o.Top = FromUserY(Top, pg)
            o.Bottom = FromUserY(Bottom, pg)
            ' Zoom 0 or below is stored as no zoom, which for an /XYZ destination leaves the
            ' viewer's current zoom unchanged.
            o.Zoom = If(Zoom > 0, CType(Zoom, Double?), Nothing)
            Touch()
            Return GdPictureStatus.OK
        End Function

        Friend Function SetBookMarkURI(ByVal ID As String, ByVal URI As String) As GdPictureStatus
            Dim o = Outline(ID)
            If o Is Nothing OrElse String.IsNullOrEmpty(URI) Then Return GdPictureStatus.InvalidParameter
            ' Clears the page destination both through PDFsharp and in the raw /Dest entry, so
            ' that only the URI action remains.
            o.DestinationPage = Nothing
            o.Elements.Remove("/Dest")
            o.Elements.SetValue("/A", UriAction(URI))
            Touch()
            Return GdPictureStatus.OK
        End Function

        Private Function UriAction(ByVal uri As String) As PdfDictionary
            Dim a As New PdfDictionary(m_Doc)
            a.Elements.SetName("/S", "/URI")
            a.Elements.SetString("/URI", uri)
            Return a
        End Function

        Friend Function GetBookMarkActionID(ByVal ID As String, ByRef ActionID As Integer) As GdPictureStatus
            Dim o = Outline(ID)
            If o Is Nothing Then Return GdPictureStatus.InvalidParameter
            Dim info As ActionInfo
            ' A destination PDFsharp already resolved to a page is read from its properties.
            ' Otherwise the raw /A or /Dest entries, including named destinations, are parsed.
            If o.DestinationPage IsNot Nothing Then
                info = New ActionInfo With {.Type = ActionType.ActionTypeGoTo}
                Dim pg = o.DestinationPage
                info.Page = PageIndexOf(pg)
                info.Dest = CType(CInt(o.PageDestinationType), DestinationType)
                ' Unset Left, Top and Zoom default to 0, the same as in ParseAction.
                info.Left = CSng(If(o.Left, 0.0)) : info.Top = CSng(If(o.Top, 0.0))
                info.Right = CSng(o.Right) : info.Bottom = CSng(o.Bottom)
                info.Zoom = CSng(If(o.Zoom, 0.0))
                info.PageHeight = CSng(pg.MediaBox.Height)
            Else
                info = ParseAction(o.Elements("/A"), o.Elements("/Dest"))
            End If
            ' A new ID is registered on every call, so asking twice for the same bookmark gives
            ' two different action IDs with equal contents.
            ActionID = RegisterAction(info)
            Return GdPictureStatus.OK
        End Function

#End Region

#Region "Actions"

        Private Function RegisterAction(ByVal info As ActionInfo) As Integer
            m_Actions.Add(info)
            ' Count right after the Add is the new entry's 1-based position, which is the ID
            ' ActionByID expects.
            Return m_Actions.Count
        End Function

        Private Function ActionByID(ByVal ActionID As Integer) As ActionInfo
            ' IDs 0 and below, or beyond the list, give Nothing, which callers turn into
            ' InvalidParameter.
            If ActionID < 1 OrElse ActionID > m_Actions.Count Then Return Nothing
            Return m_Actions(ActionID - 1)
        End Function

        Private Function PageIndexOf(ByVal item As PdfItem) As Integer
            Dim d = TryCast(Deref(item), PdfDictionary)
            If d Is Nothing OrElse m_Doc Is Nothing Then Return 0
            For i As Integer = 0 To m_Doc.PageCount - 1
                ' Identity catches page objects PDFsharp already shares. The object-ID comparison
                ' catches a separate object read through a reference to the same page.
                If m_Doc.Pages(i) Is d OrElse (d.Reference IsNot Nothing AndAlso m_Doc.Pages(i).Reference IsNot Nothing AndAlso d.Reference.ObjectID.Equals(m_Doc.Pages(i).Reference.ObjectID)) Then Return i + 1
            Next
            ' 0 means the destination does not resolve to any page of this document.
            Return 0
        End Function

        ''' <summary>
        ''' The position in this array is the DestinationType value, so its order must match the
        ''' Select Case in ParseAction: 0 /XYZ, 2 and 6 take top, 3 and 7 take left, 4 /FitR.
        ''' </summary>
        Private Shared ReadOnly DestNames As String() = {"/XYZ", "/Fit", "/FitH", "/FitV", "/FitR", "/FitB", "/FitBH", "/FitBV"}

        ''' <summary>Reads an action dictionary, or an explicit or named destination.</summary>
        Private Function ParseAction(ByVal action As PdfItem, ByVal dest As PdfItem) As ActionInfo
            Dim info As New ActionInfo
            Dim a = TryCast(Deref(action), PdfDictionary)
            If a IsNot Nothing Then
                Dim s As String = a.Elements.GetName("/S")
                Select Case s
                    Case "/URI" : info.Type = ActionType.ActionTypeURI : info.URI = a.Elements.GetString("/URI")
                    ' A GoTo action carries its destination in /D, which replaces any /Dest passed
                    ' in. This /D is then parsed by the shared code below.
                    Case "/GoTo" : info.Type = ActionType.ActionTypeGoTo : dest = a.Elements("/D")
                    Case "/GoToR" : info.Type = ActionType.ActionTypeGoToR
                    Case "/GoToE" : info.Type = ActionType.ActionTypeGoToE
                    Case "/Launch" : info.Type = ActionType.ActionTypeLaunch
                    Case "/Thread" : info.Type = ActionType.ActionTypeThread
                    Case "/Sound" : info.Type = ActionType.ActionTypeSound
                    Case "/Movie" : info.Type = ActionType.ActionTypeMovie
                    Case "/Hide" : info.Type = ActionType.ActionTypeHide
                    Case "/Named" : info.Type = ActionType.ActionTypeNamed
                    Case "/SubmitForm" : info.Type = ActionType.ActionTypeSubmitForm
                    Case "/ResetForm" : info.Type = ActionType.ActionTypeResetForm
                    Case "/ImportData" : info.Type = ActionType.ActionTypeImportData
                    Case "/JavaScript" : info.Type = ActionType.ActionTypeJavaScript
                    Case "/SetOCGState" : info.Type = ActionType.ActionTypeSetOCGState
                    Case "/Rendition" : info.Type = ActionType.ActionTypeRendition
                    Case "/Trans" : info.Type = ActionType.ActionTypeTrans
                    Case "/GoTo3DView" : info.Type = ActionType.ActionTypeGoTo3DView
                End Select
                ' Non-GoTo actions report only their type. An unrecognised /S leaves the type
                ' Unknown and returns here too.
                If info.Type <> ActionType.ActionTypeGoTo Then Return info
            End If
            Dim arr = TryCast(Deref(ResolveNamedDest(dest)), PdfArray)
            If arr Is Nothing Then
                ' A named destination may map to a dictionary whose /D holds the actual array, not
                ' to the array itself.
                Dim dd = TryCast(Deref(ResolveNamedDest(dest)), PdfDictionary)
                If dd IsNot Nothing Then arr = TryCast(Deref(dd.Elements("/D")), PdfArray)
            End If
            ' An explicit destination needs at least a page and a fit name. Anything shorter
            ' leaves the action's type as it was.
            If arr Is Nothing OrElse arr.Elements.Count < 2 Then Return info
            ' Set here as well because a bare /Dest with no action reaches this point with the
            ' type still Unknown.
            info.Type = ActionType.ActionTypeGoTo
            info.Page = PageIndexOf(arr.Elements(0))
            ' PageHeight is only filled when the page is in this document. It stays 0 otherwise.
            If info.Page > 0 Then info.PageHeight = CSng(m_Doc.Pages(info.Page - 1).MediaBox.Height)
            Dim kind As String = Deref(arr.Elements(1)).ToString()
            info.Dest = CType(Array.IndexOf(DestNames, kind), DestinationType)
            ' Missing entries, and entries that are neither integer nor real (such as null), read
            ' as 0.
            Dim num = Function(i As Integer) As Single
                          If i >= arr.Elements.Count Then Return 0
                          Dim it = Deref(arr.Elements(i))
                          If TypeOf it Is PdfInteger Then Return CType(it, PdfInteger).Value
                          If TypeOf it Is PdfReal Then Return CSng(CType(it, PdfReal).Value)
                          Return 0
                      End Function
            Select Case info.Dest
                ' /XYZ is [page /XYZ left top zoom]. /FitR is [page /FitR left bottom right top].
                ' The fit kinds not listed here carry no numbers.
                Case DestinationType.Zero : info.Left = num(2) : info.Top = num(3) : info.Zoom = num(4)
                Case DestinationType.Two, DestinationType.Six : info.Top = num(2)
                Case DestinationType.Three, DestinationType.Seven : info.Left = num(2)
                Case DestinationType.Four : info.Left = num(2) : info.Bottom = num(3) : info.Right = num(4) : info.Top = num(5)
            End Select
            Return info
        End Function

        ''' <summary>A name or string destination looked up in the catalog's /Dests or the /Names tree.</summary>
        Private Function ResolveNamedDest(ByVal dest As PdfItem) As PdfItem
            Dim d = Deref(dest)
            Dim key As String = Nothing
            ' A name's value may carry a leading slash, which is stripped so that names and
            ' strings produce the same key.
            If TypeOf d Is PdfName Then key = CType(d, PdfName).Value.TrimStart("/"c)
            If TypeOf d Is PdfString Then key = CType(d, PdfString).Value
            ' Anything other than a name or string, such as an explicit array, is returned
            ' dereferenced for the caller to read directly.
            If key Is Nothing Then Return d
            Dim dests = Catalog().Elements.GetDictionary("/Dests")
            ' The catalog's /Dests dictionary is tried before the /Names tree.
            If dests IsNot Nothing AndAlso dests.Elements.ContainsKey("/" & key) Then Return dests.Elements("/" & key)
            Dim names = Catalog().Elements.GetDictionary("/Names")
            If names Is Nothing Then Return Nothing
            Return NameTreeLookup(names.Elements.GetDictionary("/Dests"), key)
        End Function

        Private Shared Function NameTreeLookup(ByVal node As PdfDictionary, ByVal key As String) As PdfItem
            If node Is Nothing Then Return Nothing
            Dim arr = node.Elements.GetArray("/Names")
            If arr IsNot Nothing Then
                ' /Names holds key and value pairs. Stepping by two up to Count-2 ignores an
                ' unpaired last element.
                For i As Integer = 0 To arr.Elements.Count - 2 Step 2
                    Dim k = TryCast(Deref(arr.Elements(i)), PdfString)
                    If k IsNot Nothing AndAlso k.Value = key Then Return arr.Elements(i + 1)
                Next
            End If
            Dim kids = node.Elements.GetArray("/Kids")
            If kids IsNot Nothing Then
                ' /Limits is not consulted, so every kid is searched depth-first until the first
                ' match.
                For Each kid In kids.Elements
                    Dim found = NameTreeLookup(TryCast(Deref(kid), PdfDictionary), key)
                    If found IsNot Nothing Then Return found
                Next
            End If
            Return Nothing
        End Function

        Friend Function GetActionType(ByVal ActionID As Integer, ByRef Type As ActionType) As GdPictureStatus
            Dim a = ActionByID(ActionID)
            If a Is Nothing Then
                Type = ActionType.ActionTypeUnknown
                Return GdPictureStatus.InvalidParameter
            End If
            Type = a.Type
            Return GdPictureStatus.OK
        End Function

        Friend Function GetActionURI(ByVal ActionID As Integer, ByRef URI As String) As GdPictureStatus
            Dim a = ActionByID(ActionID)
            If a Is Nothing Then Return GdPictureStatus.InvalidParameter
            URI = a.URI
            Return GdPictureStatus.OK
        End Function

        ''' <summary>
        ''' The destination of a GoTo action. RawPoints gives PDF points (y up) as stored; otherwise
        ''' the values are in the current unit and origin.
        ''' </summary>
        Friend Function GetActionPageDestination(ByVal ActionID As Integer, ByRef DestType As DestinationType, ByRef Page As Integer, ByRef Left As Single, ByRef Bottom As Single, ByRef Right As Single, ByRef Top As Single, ByRef Zoom As Single, ByVal RawPoints As Boolean) As GdPictureStatus
            Dim a = ActionByID(ActionID)
            If a Is Nothing OrElse a.Type <> ActionType.ActionTypeGoTo Then Return GdPictureStatus.InvalidParameter
            DestType = a.Dest
            Page = a.Page
            Zoom = a.Zoom
            ' Stored values are also returned for a page outside the document, since there is no
            ' page to convert against.
            If RawPoints OrElse a.Page < 1 OrElse a.Page > PageCount() Then
                Left = a.Left : Bottom = a.Bottom : Right = a.Right : Top = a.Top
            Else
                Dim pg = m_Doc.Pages(a.Page - 1)
                Left = ToUserX(a.Left, pg) : Right = ToUserX(a.Right, pg)
                Top = ToUserY(a.Top, pg) : Bottom = ToUserY(a.Bottom, pg)
            End If
            Return GdPictureStatus.OK
        End Function

#End Region

#Region "Links"

        Private Function PageLinks() As List(Of PdfDictionary)
            Dim links As New List(Of PdfDictionary)
            ' Only annotations of the current page are considered. Link indices are 1-based in the
            ' order the annotations appear.
            For Each a In PageAnnots(CurrentPage())
                If a.Elements.GetName("/Subtype") = "/Link" Then links.Add(a)
            Next
            Return links
        End Function

        Private Function LinkRect(ByVal Index As Integer) As Double()
            Dim links = PageLinks()
            If Index < 1 OrElse Index > links.Count Then Return Nothing
            Dim r = links(Index - 1).Elements.GetRectangle("/Rect")
            Dim mb = CurrentPage().MediaBox
            ' Converts the PDF rectangle (y up) to offsets from the MediaBox's top-left corner.
            ' Example: MediaBox (0,0,612,792) and /Rect (72,700,172,720) give {72, 72, 172, 92}.
            Return New Double() {r.X1 - mb.X1, mb.Y2 - r.Y2, r.X2 - mb.X1, mb.Y2 - r.Y1}
        End Function

        Friend Function GetLinkCount() As Integer
            Return PageLinks().Count
        End Function

        ''' <summary>Left of link Index (1-based), in points from the page's left edge.</summary>
        Friend Function GetLinkX0(ByVal Index As Integer) As Single
            Dim r = LinkRect(Index)
            ' An out-of-range Index returns 0, the same value as a real link on the page's edge.
            Return If(r Is Nothing, 0, CSng(r(0)))
        End Function

        ''' <summary>Top of link Index (1-based), in points from the page's top edge.</summary>
        Friend Function GetLinkY0(ByVal Index As Integer) As Single
            Dim r = LinkRect(Index)
            Return If(r Is Nothing, 0, CSng(r(1)))
        End Function

        Friend Function GetLinkX1(ByVal Index As Integer) As Single
            Dim r = LinkRect(Index)
            Return If(r Is Nothing, 0, CSng(r(2)))
        End Function

        Friend Function GetLinkY1(ByVal Index As Integer) As Single
            Dim r = LinkRect(Index)
            ' The bottom of the link, measured down from the page's top edge.
            Return If(r Is Nothing, 0, CSng(r(3)))
        End Function

        Friend Function GetLinkActionID(ByVal Index As Integer) As Integer
            Dim links = PageLinks()
            ' 0 is never a registered action ID, so it marks an out-of-range link.
            If Index < 1 OrElse Index > links.Count Then Return 0
            ' As with bookmarks, every call registers a fresh action ID.
            Return RegisterAction(ParseAction(links(Index - 1).Elements("/A"), links(Index - 1).Elements("/Dest")))
        End Function

#End Region

    End Class

End Namespace
