Option Strict Off
Option Explicit On

Imports PdfSharp.Pdf

Namespace Internal.PDF

    ''' <summary>PDF annotations of the current page, by 0-based index in its /Annots array.</summary>
    Partial Friend Class CTorreZoPDF

        ''' <summary>
        ''' These name tables are indexed by the callers' integers; an index outside a table falls
        ''' back to a fixed entry: 0 for icons, stamps and border styles, and 5 ("/None") for line
        ''' endings.
        ''' </summary>
        Private Shared ReadOnly StickyIcons As String() = {"/Comment", "/Key", "/Note", "/Help", "/NewParagraph", "/Paragraph", "/Insert"}
        Private Shared ReadOnly StampIcons As String() = {"/Approved", "/NotApproved", "/NotForPublicRelease", "/Confidential", "/Final", "/ForComment", "/Draft", "/ForPublicRelease"}
        Private Shared ReadOnly LineEndings As String() = {"/Square", "/Circle", "/Diamond", "/OpenArrow", "/ClosedArrow", "/None", "/Butt", "/ROpenArrow", "/RClosedArrow", "/Slash"}
        ''' <summary>
        ''' Index 1 ("/D", dashed) is the only style for which BorderStyle also writes a dash array.
        ''' </summary>
        Private Shared ReadOnly BorderStyles As String() = {"/S", "/D", "/B", "/I", "/U"}

        ''' <summary>
        ''' Both /Annots and each of its items may be indirect, so each goes through Deref. Items
        ''' that do not resolve to a dictionary are left out, and a missing page or array gives an
        ''' empty list rather than Nothing.
        ''' </summary>
        Private Shared Function PageAnnots(ByVal page As PdfPage) As List(Of PdfDictionary)
            Dim list As New List(Of PdfDictionary)
            If page Is Nothing Then Return list
            Dim arr = TryCast(Deref(page.Elements("/Annots")), PdfArray)
            If arr Is Nothing Then Return list
            For Each it In arr.Elements
                Dim d = TryCast(Deref(it), PdfDictionary)
                If d IsNot Nothing Then list.Add(d)
            Next
            Return list
        End Function

        ''' <summary>
        ''' The list is rebuilt on every call, so an index holds only until the page's /Annots
        ''' changes. An out-of-range index gives Nothing, and each caller here returns False for it.
        ''' </summary>
        Private Function Annot(ByVal Index As Integer) As PdfDictionary
            Dim list = PageAnnots(CurrentPage())
            If Index < 0 OrElse Index >= list.Count Then Return Nothing
            Return list(Index)
        End Function

        ''' <summary>Adds an annotation dictionary to the current page; returns its index or -1.</summary>
        Private Function AddAnnot(ByVal d As PdfDictionary) As Integer
            Dim page = CurrentPage()
            If page Is Nothing Then Return -1
            EndDraw()
            ' The dictionary is registered as an indirect object first, because only then does it
            ' have the Reference that /Annots below, and a popup's /Parent, point to.
            m_Doc.Internals.AddObject(d)
            Dim arr = TryCast(Deref(page.Elements("/Annots")), PdfArray)
            ' A page with no /Annots array gets a new one, set directly on the page.
            If arr Is Nothing Then
                arr = New PdfArray(m_Doc)
                page.Elements.SetValue("/Annots", arr)
            End If
            d.Elements.SetReference("/P", page)
            arr.Elements.Add(d.Reference)
            Touch()
            ' The new entry is last, so its index is the array's count minus one. Annot later
            ' finds it at that same position as long as every item resolves to a dictionary.
            Return arr.Elements.Count - 1
        End Function

        ''' <summary>
        ''' The dictionary is only built here, not placed; AddAnnot must still be called to put it
        ''' on the page. /F 4 is the PDF Print flag.
        ''' </summary>
        Private Function NewAnnot(ByVal subtype As String, ByVal x1 As Single, ByVal y1 As Single, ByVal x2 As Single, ByVal y2 As Single) As PdfDictionary
            Dim page = CurrentPage()
            Dim d As New PdfDictionary(m_Doc)
            d.Elements.SetName("/Type", "/Annot")
            d.Elements.SetName("/Subtype", subtype)
            d.Elements.SetValue("/Rect", PdfRect(x1, y1, x2, y2, page))
            d.Elements.SetInteger("/F", 4)
            d.Elements.SetString("/M", PdfDate(Date.Now))
            Return d
        End Function

        ''' <summary>The rectangle between two user-space corners, as a PDF /Rect.</summary>
        Private Function PdfRect(ByVal x1 As Single, ByVal y1 As Single, ByVal x2 As Single, ByVal y2 As Single, ByVal page As PdfPage) As PdfRectangle
            ' Both corners are converted to page space first and then sorted, so any two opposite
            ' corners, in any order, give the lower-left and upper-right corners that a PDF /Rect
            ' expects.
            Dim ax As Double = FromUserX(x1, page), bx As Double = FromUserX(x2, page)
            Dim ay As Double = FromUserY(y1, page), by As Double = FromUserY(y2, page)
            Return New PdfRectangle(New PdfSharp.Drawing.XPoint(Math.Min(ax, bx), Math.Min(ay, by)), New PdfSharp.Drawing.XPoint(Math.Max(ax, bx), Math.Max(ay, by)))
        End Function

        Private Function RealArray(ByVal ParamArray values As Double()) As PdfArray
            Dim a As New PdfArray(m_Doc)
            For Each v In values
                a.Elements.Add(New PdfReal(v))
            Next
            Return a
        End Function

        Private Shared Function PdfDate(ByVal d As Date) As String
            ' The PDF date form is "D:" followed by year, month, day, hour, minute and second,
            ' with no time-zone part; the callers pass local time.
            Return "D:" & d.ToString("yyyyMMddHHmmss", Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' A title or contents that is Nothing leaves its key out. Opacity goes to /CA and the
        ''' three colour parts go to /C as an RGB array, each value first passed through Clamp01.
        ''' </summary>
        Private Sub SetCommon(ByVal d As PdfDictionary, ByVal title As String, ByVal contents As String, ByVal opacity As Single, ByVal r As Single, ByVal g As Single, ByVal b As Single)
            If title IsNot Nothing Then d.Elements.SetString("/T", title)
            If contents IsNot Nothing Then d.Elements.SetString("/Contents", contents)
            d.Elements.SetReal("/CA", Clamp01(opacity))
            d.Elements.SetValue("/C", RealArray(Clamp01(r), Clamp01(g), Clamp01(b)))
        End Sub

        ''' <summary>
        ''' A style outside BorderStyles is written as solid ("/S"); the width and the dash lengths
        ''' go through GL before they are stored.
        ''' </summary>
        Private Function BorderStyle(ByVal width As Single, ByVal style As Integer, ByVal dashOn As Single, ByVal dashOff As Single) As PdfDictionary
            Dim bs As New PdfDictionary(m_Doc)
            bs.Elements.SetName("/Type", "/Border")
            bs.Elements.SetReal("/W", GL(width))
            bs.Elements.SetName("/S", BorderStyles(If(style >= 0 AndAlso style < BorderStyles.Length, style, 0)))
            If style = 1 Then bs.Elements.SetValue("/D", RealArray(GL(dashOn), GL(dashOff)))
            Return bs
        End Function

#Region "Adding"

        Friend Function AddStickyNoteAnnotation(ByVal Icon As Integer, ByVal Left As Single, ByVal Top As Single, ByVal Author As String, ByVal Subject As String, ByVal Contents As String, ByVal Opacity As Single, ByVal OpenPopup As Boolean, ByVal Red As Single, ByVal Green As Single, ByVal Blue As Single, ByVal PopupLeft As Single, ByVal PopupTop As Single, ByVal PopupRight As Single, ByVal PopupBottom As Single) As Integer
            Dim page = CurrentPage()
            If page Is Nothing Then Return -1
            ' The note icon is 20 x 20 points hanging from (Left, Top).
            Dim x As Double = FromUserX(Left, page), y As Double = FromUserY(Top, page)
            Dim d As New PdfDictionary(m_Doc)
            d.Elements.SetName("/Type", "/Annot")
            d.Elements.SetName("/Subtype", "/Text")
            d.Elements.SetValue("/Rect", New PdfRectangle(New PdfSharp.Drawing.XPoint(x, y - 20), New PdfSharp.Drawing.XPoint(x + 20, y)))
            ' 4 Or 8 Or 16 is 28, the PDF Print, NoZoom and NoRotate flags, so the icon keeps its
            ' size and orientation when the page is zoomed or turned.
            d.Elements.SetInteger("/F", 4 Or 8 Or 16)
            d.Elements.SetString("/M", PdfDate(Date.Now))
            d.Elements.SetName("/Name", StickyIcons(If(Icon >= 0 AndAlso Icon < StickyIcons.Length, Icon, 0)))
            SetCommon(d, Author, Contents, Opacity, Red, Green, Blue)
            If Subject IsNot Nothing Then d.Elements.SetString("/Subj", Subject)
            d.Elements.SetBoolean("/Open", OpenPopup)
            ' The note is added before the popup is built, so it already has a Reference for the
            ' popup's /Parent. The popup's own index is dropped, and the index returned is the
            ' note's.
            Dim index As Integer = AddAnnot(d)
            Dim popup = NewAnnot("/Popup", PopupLeft, PopupTop, PopupRight, PopupBottom)
            popup.Elements.SetBoolean("/Open", OpenPopup)
            popup.Elements.SetReference("/Parent", d)
            AddAnnot(popup)
            ' /Popup is set only after both annotations are added, because it needs the Reference
            ' the popup gets from its AddAnnot call.
            d.Elements.SetReference("/Popup", popup)
            Return index
        End Function

        Friend Function AddRubberStampAnnotation(ByVal Left As Single, ByVal Top As Single, ByVal Right As Single, ByVal Bottom As Single, ByVal Title As String, ByVal Contents As String, ByVal Stamp As Integer, ByVal Opacity As Single, ByVal Red As Single, ByVal Green As Single, ByVal Blue As Single) As Integer
            If CurrentPage() Is Nothing Then Return -1
            Dim d = NewAnnot("/Stamp", Left, Top, Right, Bottom)
            d.Elements.SetName("/Name", StampIcons(If(Stamp >= 0 AndAlso Stamp < StampIcons.Length, Stamp, 0)))
            SetCommon(d, Title, Contents, Opacity, Red, Green, Blue)
            Return AddAnnot(d)
        End Function

        Friend Function AddLineAnnotation(ByVal X1 As Single, ByVal Y1 As Single, ByVal X2 As Single, ByVal Y2 As Single, ByVal Title As String, ByVal Contents As String, ByVal StartCap As Integer, ByVal EndCap As Integer, ByVal ShowContent As Boolean, ByVal LineWidth As Single, ByVal LineStyle As Integer, ByVal DashOn As Single, ByVal DashOff As Single, ByVal Opacity As Single, ByVal Red As Single, ByVal Green As Single, ByVal Blue As Single) As Integer
            Dim page = CurrentPage()
            If page Is Nothing Then Return -1
            Dim d = NewAnnot("/Line", X1, Y1, X2, Y2)
            Dim r = d.Elements.GetRectangle("/Rect")
            Dim pad As Double = Math.Max(GL(LineWidth), 1) * 3
            ' /Rect is widened on every side by three line widths, at least 3, so the line and its
            ' end caps fit inside it; a GL width of 2 gives a pad of 6.
            d.Elements.SetValue("/Rect", New PdfRectangle(New PdfSharp.Drawing.XPoint(r.X1 - pad, r.Y1 - pad), New PdfSharp.Drawing.XPoint(r.X2 + pad, r.Y2 + pad)))
            ' /L keeps the end points in the order given, converted to page space, while /Rect
            ' above holds them sorted.
            d.Elements.SetValue("/L", RealArray(FromUserX(X1, page), FromUserY(Y1, page), FromUserX(X2, page), FromUserY(Y2, page)))
            Dim le As New PdfArray(m_Doc)
            le.Elements.Add(New PdfName(LineEndings(If(StartCap >= 0 AndAlso StartCap < LineEndings.Length, StartCap, 5))))
            le.Elements.Add(New PdfName(LineEndings(If(EndCap >= 0 AndAlso EndCap < LineEndings.Length, EndCap, 5))))
            d.Elements.SetValue("/LE", le)
            ' /Cap True asks viewers to show the contents as a caption on the line.
            d.Elements.SetBoolean("/Cap", ShowContent)
            d.Elements.SetValue("/BS", BorderStyle(LineWidth, LineStyle, DashOn, DashOff))
            SetCommon(d, Title, Contents, Opacity, Red, Green, Blue)
            Return AddAnnot(d)
        End Function

        ''' <summary>
        ''' Circle and square annotations share this body and differ only in their /Subtype.
        ''' </summary>
        Private Function AddShapeAnnotation(ByVal subtype As String, ByVal Left As Single, ByVal Top As Single, ByVal Right As Single, ByVal Bottom As Single, ByVal Title As String, ByVal Contents As String, ByVal LineWidth As Single, ByVal LineStyle As Integer, ByVal DashOn As Single, ByVal DashOff As Single, ByVal Opacity As Single, ByVal Red As Single, ByVal Green As Single, ByVal Blue As Single) As Integer
            If CurrentPage() Is Nothing Then Return -1
            Dim d = NewAnnot(subtype, Left, Top, Right, Bottom)
            d.Elements.SetValue("/BS", BorderStyle(LineWidth, LineStyle, DashOn, DashOff))
            SetCommon(d, Title, Contents, Opacity, Red, Green, Blue)
            Return AddAnnot(d)
        End Function

        Friend Function AddCircleAnnotation(ByVal Left As Single, ByVal Top As Single, ByVal Right As Single, ByVal Bottom As Single, ByVal Title As String, ByVal Contents As String, ByVal LineWidth As Single, ByVal LineStyle As Integer, ByVal DashOn As Single, ByVal DashOff As Single, ByVal Opacity As Single, ByVal Red As Single, ByVal Green As Single, ByVal Blue As Single) As Integer
            Return AddShapeAnnotation("/Circle", Left, Top, Right, Bottom, Title, Contents, LineWidth, LineStyle, DashOn, DashOff, Opacity, Red, Green, Blue)
        End Function

        Friend Function AddSquareAnnotation(ByVal Left As Single, ByVal Top As Single, ByVal Right As Single, ByVal Bottom As Single, ByVal Title As String, ByVal Contents As String, ByVal LineWidth As Single, ByVal LineStyle As Integer, ByVal DashOn As Single, ByVal DashOff As Single, ByVal Opacity As Single, ByVal Red As Single, ByVal Green As Single, ByVal Blue As Single) As Integer
            Return AddShapeAnnotation("/Square", Left, Top, Right, Bottom, Title, Contents, LineWidth, LineStyle, DashOn, DashOff, Opacity, Red, Green, Blue)
        End Function

        Private Sub SetLinkLook(ByVal d As PdfDictionary, ByVal Borders As Boolean, ByVal Red As Single, ByVal Green As Single, ByVal Blue As Single)
            ' /Border is [0 0 width]: no corner rounding, and a width of 0 hides the link's frame.
            d.Elements.SetValue("/Border", RealArray(0, 0, If(Borders, 1, 0)))
            d.Elements.SetValue("/C", RealArray(Clamp01(Red), Clamp01(Green), Clamp01(Blue)))
        End Sub

        Friend Function AddLinkToWebAnnotation(ByVal Left As Single, ByVal Top As Single, ByVal Right As Single, ByVal Bottom As Single, ByVal Link As String, ByVal Borders As Boolean, ByVal Red As Single, ByVal Green As Single, ByVal Blue As Single) As Integer
            If CurrentPage() Is Nothing OrElse String.IsNullOrEmpty(Link) Then Return -1
            Dim d = NewAnnot("/Link", Left, Top, Right, Bottom)
            d.Elements.SetValue("/A", UriAction(Link))
            SetLinkLook(d, Borders, Red, Green, Blue)
            Return AddAnnot(d)
        End Function

        ''' <summary>A link to page PageNo; DstLeft and DstTop are in the current unit and origin of that page.</summary>
        Friend Function AddLinkToPageAnnotation(ByVal Left As Single, ByVal Top As Single, ByVal Right As Single, ByVal Bottom As Single, ByVal PageNo As Integer, ByVal DstLeft As Single, ByVal DstTop As Single, ByVal Borders As Boolean, ByVal Red As Single, ByVal Green As Single, ByVal Blue As Single) As Integer
            ' PageNo counts from 1, so the target page is m_Doc.Pages(PageNo - 1).
            If CurrentPage() Is Nothing OrElse Not ValidPage(PageNo) Then Return -1
            Dim target = m_Doc.Pages(PageNo - 1)
            Dim d = NewAnnot("/Link", Left, Top, Right, Bottom)
            ' The destination is [page /XYZ left top 0]. The final 0 leaves the viewer's zoom as
            ' it is, and the point is converted with the target page's geometry, not the current
            ' page's.
            Dim dest As New PdfArray(m_Doc)
            dest.Elements.Add(target.Reference)
            dest.Elements.Add(New PdfName("/XYZ"))
            dest.Elements.Add(New PdfReal(FromUserX(DstLeft, target)))
            dest.Elements.Add(New PdfReal(FromUserY(DstTop, target)))
            dest.Elements.Add(New PdfInteger(0))
            d.Elements.SetValue("/Dest", dest)
            SetLinkLook(d, Borders, Red, Green, Blue)
            Return AddAnnot(d)
        End Function

#End Region

#Region "Reading and changing"

        Friend Function GetAnnotationCount() As Integer
            ' The count includes popups, since they are entries of /Annots like any other
            ' annotation.
            Return PageAnnots(CurrentPage()).Count
        End Function

        Friend Function RemoveAnnotation(ByVal Index As Integer) As Boolean
            Dim page = CurrentPage()
            Dim d = Annot(Index)
            If d Is Nothing Then Return False
            EndDraw()
            Dim arr = TryCast(Deref(page.Elements("/Annots")), PdfArray)
            ' Because Annot found d, the page has an /Annots array, so arr is not Nothing here.
            ' Removing the entry shifts every later index down by one.
            arr.Elements.RemoveAt(Index)
            ' Its popup goes with it.
            Dim popup = TryCast(Deref(d.Elements("/Popup")), PdfDictionary)
            If popup IsNot Nothing Then
                ' The scan runs backwards so that RemoveAt does not shift entries not yet visited;
                ' every entry that resolves to the popup is removed.
                For i As Integer = arr.Elements.Count - 1 To 0 Step -1
                    If Deref(arr.Elements(i)) Is popup Then arr.Elements.RemoveAt(i)
                Next
            End If
            Touch()
            Return True
        End Function

        ''' <summary>AnnotationFlags sit one bit above PDF's /F bits, Invisible (1) apart.</summary>
        Friend Function GetAnnotationFlags(ByVal Index As Integer, ByRef Flags As AnnotationFlags) As Boolean
            Dim d = Annot(Index)
            If d Is Nothing Then Return False
            Dim f As Integer = d.Elements.GetInteger("/F")
            ' Bit 0 stays in place and the other bits move up one: /F 4 (Print) gives 8, and /F 5
            ' gives 9.
            Flags = CType((f And 1) Or ((f And Not 1) << 1), AnnotationFlags)
            Return True
        End Function

        Friend Function SetAnnotationFlags(ByVal Index As Integer, ByVal Flags As Integer) As Boolean
            Dim d = Annot(Index)
            If d Is Nothing Then Return False
            ' This is the reverse shift, so SetAnnotationFlags(Index, 9) writes /F 5 and
            ' GetAnnotationFlags reads 9 back.
            d.Elements.SetInteger("/F", (Flags And 1) Or ((Flags And Not 1) >> 1))
            Touch()
            Return True
        End Function

        Private Function GetAnnotString(ByVal Index As Integer, ByVal key As String, ByRef Value As String) As Boolean
            Dim d = Annot(Index)
            If d Is Nothing Then Return False
            Value = d.Elements.GetString(key)
            Return True
        End Function

        Private Function SetAnnotString(ByVal Index As Integer, ByVal key As String, ByVal Value As String) As Boolean
            Dim d = Annot(Index)
            If d Is Nothing Then Return False
            ' Nothing is written as an empty string, so the key is present after any successful
            ' call.
            d.Elements.SetString(key, If(Value, ""))
            Touch()
            Return True
        End Function

        Friend Function GetAnnotationContents(ByVal Index As Integer, ByRef Value As String) As Boolean
            Return GetAnnotString(Index, "/Contents", Value)
        End Function

        Friend Function SetAnnotationContents(ByVal Index As Integer, ByVal Value As String) As Boolean
            Return SetAnnotString(Index, "/Contents", Value)
        End Function

        Friend Function GetAnnotationTitle(ByVal Index As Integer, ByRef Value As String) As Boolean
            Return GetAnnotString(Index, "/T", Value)
        End Function

        Friend Function SetAnnotationTitle(ByVal Index As Integer, ByVal Value As String) As Boolean
            Return SetAnnotString(Index, "/T", Value)
        End Function

        Friend Function GetAnnotationSubject(ByVal Index As Integer, ByRef Value As String) As Boolean
            Return GetAnnotString(Index, "/Subj", Value)
        End Function

        Friend Function SetAnnotationSubject(ByVal Index As Integer, ByVal Value As String) As Boolean
            Return SetAnnotString(Index, "/Subj", Value)
        End Function

        ''' <summary>The /Type of the annotation, without its slash ("Annot").</summary>
        Friend Function GetAnnotationType(ByVal Index As Integer, ByRef Value As String) As Boolean
            Dim d = Annot(Index)
            If d Is Nothing Then Return False
            Dim t As String = d.Elements.GetName("/Type")
            ' /Type is optional on annotations, so a missing one is reported as "Annot".
            Value = If(String.IsNullOrEmpty(t), "Annot", t.TrimStart("/"c))
            Return True
        End Function

        ''' <summary>The /Subtype without its slash ("Text", "Link", "Square"...).</summary>
        Friend Function GetAnnotationSubType(ByVal Index As Integer, ByRef Value As String) As Boolean
            Dim d = Annot(Index)
            If d Is Nothing Then Return False
            Value = d.Elements.GetName("/Subtype").TrimStart("/"c)
            Return True
        End Function

        ''' <summary>The rectangle as its corner nearest the origin's top (Left, Top) and its size,
        ''' in the current unit and origin.</summary>
        Friend Function GetAnnotationRect(ByVal Index As Integer, ByRef Left As Single, ByRef Top As Single, ByRef Width As Single, ByRef Height As Single) As Boolean
            Dim d = Annot(Index)
            If d Is Nothing Then Return False
            Dim page = CurrentPage()
            Dim r = d.Elements.GetRectangle("/Rect")
            Left = Math.Min(ToUserX(r.X1, page), ToUserX(r.X2, page))
            ' Top comes from Y2, the upper edge of a rectangle written by PdfRect. Width and
            ' height are only divided by UnitFactor, since a size takes no origin shift.
            Top = ToUserY(r.Y2, page)
            Width = CSng(r.Width / UnitFactor())
            Height = CSng(r.Height / UnitFactor())
            Return True
        End Function

        Friend Function SetAnnotationRect(ByVal Index As Integer, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As Boolean
            Dim d = Annot(Index)
            If d Is Nothing OrElse Width < 0 OrElse Height < 0 Then Return False
            Dim page = CurrentPage()
            ' With OriginTop() True, user y grows downwards, so the bottom edge is Top + Height;
            ' otherwise it is Top - Height. Top 100 with Height 30 gives 130 or 70.
            Dim bottom As Single = If(OriginTop(), Top + Height, Top - Height)
            d.Elements.SetValue("/Rect", PdfRect(Left, Top, Left + Width, bottom, page))
            ' The appearance stream is dropped so viewers draw the annotation from its new
            ' rectangle rather than from the old appearance.
            d.Elements.Remove("/AP")
            Touch()
            Return True
        End Function

        Friend Function GetAnnotationColor(ByVal Index As Integer, ByRef Color As Color) As Boolean
            Dim d = Annot(Index)
            If d Is Nothing Then Return False
            ' The number of /C components picks the colour space: none gives Color.Empty, 1 is
            ' grey, 3 is RGB, and any other count takes the CMYK branch.
            Dim c = TryCast(Deref(d.Elements("/C")), PdfArray)
            Dim v = Function(i As Integer) As Double
                        Dim it = Deref(c.Elements(i))
                        If TypeOf it Is PdfReal Then Return CType(it, PdfReal).Value
                        If TypeOf it Is PdfInteger Then Return CType(it, PdfInteger).Value
                        Return 0
                    End Function
            ' b clamps a value to 0..1 and scales it to a byte; 0.5 gives 127.5, which Math.Round
            ' takes to the even 128.
            Dim b = Function(x As Double) CInt(Math.Round(Math.Max(0, Math.Min(1, x)) * 255))
            If c Is Nothing OrElse c.Elements.Count = 0 Then
                Color = Drawing.Color.Empty
            ElseIf c.Elements.Count = 1 Then
                Color = Drawing.Color.FromArgb(b(v(0)), b(v(0)), b(v(0)))
            ElseIf c.Elements.Count = 3 Then
                Color = Drawing.Color.FromArgb(b(v(0)), b(v(1)), b(v(2)))
            Else
                Dim k As Double = v(3)
                ' Each channel is (1 - ink) * (1 - black): cyan 1 with the rest 0 gives (0, 255,
                ' 255), and black 0.5 alone gives (128, 128, 128).
                Color = Drawing.Color.FromArgb(b((1 - v(0)) * (1 - k)), b((1 - v(1)) * (1 - k)), b((1 - v(2)) * (1 - k)))
            End If
            Return True
        End Function

        Friend Function SetAnnotationColor(ByVal Index As Integer, ByVal Color As Color) As Boolean
            Dim d = Annot(Index)
            If d Is Nothing Then Return False
            ' Only the RGB channels are stored, so the colour's alpha is not kept.
            d.Elements.SetValue("/C", RealArray(Color.R / 255.0, Color.G / 255.0, Color.B / 255.0))
            d.Elements.Remove("/AP")
            Touch()
            Return True
        End Function

        Friend Function SetAnnotationColor(ByVal Index As Integer, ByVal Cyan As Byte, ByVal Magenta As Byte, ByVal Yellow As Byte, ByVal Black As Byte) As Boolean
            Dim d = Annot(Index)
            If d Is Nothing Then Return False
            ' A four-part /C is read back by GetAnnotationColor through its CMYK branch.
            d.Elements.SetValue("/C", RealArray(Cyan / 255.0, Magenta / 255.0, Yellow / 255.0, Black / 255.0))
            d.Elements.Remove("/AP")
            Touch()
            Return True
        End Function

#End Region

    End Class

End Namespace
