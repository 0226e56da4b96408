Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

Namespace Internal.PDF

    ''' <summary>
    ''' Form fields (AcroForm), embedded files, digital signatures and the fonts of a document.
    ''' A form field's ID is its fully qualified name, which stays valid across commits.
    ''' </summary>
    Partial Friend Class CTorreZoPDF

#Region "Form fields"

        Private Function AcroForm() As PdfDictionary
            If m_Doc Is Nothing Then Return Nothing
            Return Catalog().Elements.GetDictionary("/AcroForm")
        End Function

        ''' <summary>The terminal fields, depth first.</summary>
        Private Function Fields() As List(Of PdfDictionary)
            Dim list As New List(Of PdfDictionary)
            Dim af = AcroForm()
            If af Is Nothing Then Return list
            Dim arr = TryCast(Deref(af.Elements("/Fields")), PdfArray)
            If arr IsNot Nothing Then CollectFields(arr, list)
            Return list
        End Function

        ''' <summary>
        ''' Walks the field tree depth first. A dictionary whose /Kids include at least one entry
        ''' with /T has child fields and is descended into. One with no kids, or with kids that
        ''' carry no /T (widgets only), is a terminal field and is added itself. Example: "Address"
        ''' with kids "Street" and "City" yields Street and City, while a check box whose two kids
        ''' are unnamed widgets yields the check box.
        ''' </summary>
        Private Shared Sub CollectFields(ByVal arr As PdfArray, ByVal into As List(Of PdfDictionary))
            For Each it In arr.Elements
                Dim f = TryCast(Deref(it), PdfDictionary)
                If f Is Nothing Then Continue For
                Dim kids = TryCast(Deref(f.Elements("/Kids")), PdfArray)
                Dim namedKids As Boolean = False
                If kids IsNot Nothing Then
                    For Each k In kids.Elements
                        Dim kd = TryCast(Deref(k), PdfDictionary)
                        ' A single named kid is enough to treat the whole /Kids array as child
                        ' fields. Unnamed kids in that array are still visited by the recursive
                        ' call and, having no named kids of their own, are added as fields.
                        If kd IsNot Nothing AndAlso kd.Elements.ContainsKey("/T") Then namedKids = True
                    Next
                End If
                If namedKids Then
                    CollectFields(kids, into)
                Else
                    into.Add(f)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Builds the dotted name that serves as the field ID by inserting each /T in front while
        ''' climbing /Parent. Example: "City" under "Address" under an unnamed root gives
        ''' "Address.City"; ancestors without /T add nothing. The climb stops after 64 dictionaries.
        ''' </summary>
        Private Shared Function FullName(ByVal f As PdfDictionary) As String
            Dim parts As New List(Of String)
            Dim d = f
            Dim guard As Integer = 0
            While d IsNot Nothing AndAlso guard < 64
                If d.Elements.ContainsKey("/T") Then parts.Insert(0, d.Elements.GetString("/T"))
                d = TryCast(Deref(d.Elements("/Parent")), PdfDictionary)
                guard += 1
            End While
            Return String.Join(".", parts)
        End Function

        ''' <summary>
        ''' Recomputes FullName for every terminal field on each call, so a lookup costs a full walk
        ''' of the form. When two fields share a full name, the first in Fields order wins.
        ''' </summary>
        Private Function FieldByID(ByVal FieldID As Object) As PdfDictionary
            If FieldID Is Nothing Then Return Nothing
            Dim name As String = CStr(FieldID)
            For Each f In Fields()
                If FullName(f) = name Then Return f
            Next
            Return Nothing
        End Function

        ''' <summary>A field value inherited through /Parent when the field does not hold it.</summary>
        Private Shared Function Inherited(ByVal f As PdfDictionary, ByVal key As String) As PdfItem
            ' Starts at the field itself, so a value on the field wins over one on any ancestor;
            ' Nothing comes back when no dictionary on the /Parent path has the key.
            Dim d = f
            While d IsNot Nothing
                If d.Elements.ContainsKey(key) Then Return Deref(d.Elements(key))
                d = TryCast(Deref(d.Elements("/Parent")), PdfDictionary)
            End While
            Return Nothing
        End Function

        ''' <summary>The widget annotations of a field: its kids, or the field itself.</summary>
        Private Shared Function Widgets(ByVal f As PdfDictionary) As List(Of PdfDictionary)
            ' For a field without /Kids the list always has exactly one element, the field itself,
            ' which serves as both field and widget; otherwise it holds every kid that
            ' dereferences to a dictionary.
            Dim list As New List(Of PdfDictionary)
            Dim kids = TryCast(Deref(f.Elements("/Kids")), PdfArray)
            If kids IsNot Nothing Then
                For Each k In kids.Elements
                    Dim kd = TryCast(Deref(k), PdfDictionary)
                    If kd IsNot Nothing Then list.Add(kd)
                Next
            Else
                list.Add(f)
            End If
            Return list
        End Function

        Friend Function GetFormFieldCount(ByRef Count As Integer) As GdPictureStatus
            If m_Doc Is Nothing Then Return GdPictureStatus.GenericError
            ' Counts terminal fields as CollectFields finds them, not the top-level entries of
            ' /Fields.
            Count = Fields().Count
            Return GdPictureStatus.OK
        End Function

        Friend Function GetFormFieldIdByIndex(ByVal Index As Integer, ByRef FieldID As Object) As GdPictureStatus
            Dim list = Fields()
            ' Index is 0-based in the order Fields returns, and the ID handed back is the full
            ' dotted name rather than the partial /T.
            If Index < 0 OrElse Index >= list.Count Then Return GdPictureStatus.InvalidParameter
            FieldID = FullName(list(Index))
            Return GdPictureStatus.OK
        End Function

        Friend Function GetFormFieldTitle(ByVal FieldID As Object, ByRef Title As String) As GdPictureStatus
            Dim f = FieldByID(FieldID)
            If f Is Nothing Then Return GdPictureStatus.InvalidParameter
            ' Only the field's own partial name is returned, not the dotted ID used to find it.
            Title = f.Elements.GetString("/T")
            Return GdPictureStatus.OK
        End Function

        Friend Function SetFormFieldTitle(ByVal FieldID As Object, ByVal Title As String) As GdPictureStatus
            Dim f = FieldByID(FieldID)
            If f Is Nothing OrElse String.IsNullOrEmpty(Title) Then Return GdPictureStatus.InvalidParameter
            ' Changing /T changes the full name and so the field's ID: after this call the old
            ' FieldID no longer finds the field, and the new ID is the parent path plus Title.
            f.Elements.SetString("/T", Title)
            Touch()
            Return GdPictureStatus.OK
        End Function

        ''' <summary>
        ''' Flattens a PDF value to text: strings as their value, names without the leading slash,
        ''' arrays as their items joined by commas, anything else through ToString, and Nothing as
        ''' "". Example: [(Red) (Blue)] gives "Red,Blue" and the name /Off gives "Off", which is
        ''' what the "Off", "Btn" and "Tx" comparisons below rely on.
        ''' </summary>
        Private Shared Function ItemText(ByVal it As PdfItem) As String
            If it Is Nothing Then Return ""
            If TypeOf it Is PdfString Then Return CType(it, PdfString).Value
            If TypeOf it Is PdfName Then Return CType(it, PdfName).Value.TrimStart("/"c)
            If TypeOf it Is PdfArray Then
                Dim parts As New List(Of String)
                For Each e In CType(it, PdfArray).Elements
                    parts.Add(ItemText(Deref(e)))
                Next
                Return String.Join(",", parts)
            End If
            Return it.ToString()
        End Function

        Friend Function GetFormFieldValue(ByVal FieldID As Object, ByRef Value As String) As GdPictureStatus
            Dim f = FieldByID(FieldID)
            If f Is Nothing Then Return GdPictureStatus.InvalidParameter
            ' The value is inherited, so a kid field without its own /V reports its parent's.
            Value = ItemText(Inherited(f, "/V"))
            Return GdPictureStatus.OK
        End Function

        Friend Function SetFormFieldValue(ByVal FieldID As Object, ByVal Value As String) As GdPictureStatus
            Dim f = FieldByID(FieldID)
            If f Is Nothing Then Return GdPictureStatus.InvalidParameter
            ' /FT is inherited as well, since it often sits only on a parent field.
            Dim ft As String = ItemText(Inherited(f, "/FT"))
            If ft = "Btn" Then
                ' Button fields go to SetFormFieldChecked: any text other than "" or "Off" checks
                ' the field ("Yes" or "1" both do), and the text itself is not stored as the state
                ' name.
                Return SetFormFieldChecked(FieldID, Not String.IsNullOrEmpty(Value) AndAlso Value <> "Off")
            End If
            ' /V is written on the terminal field, so it overrides any value an ancestor holds; a
            ' Nothing Value is stored as an empty string.
            f.Elements.SetString("/V", If(Value, ""))
            ' A choice field's selected indices (/I) would still name the old option.
            If ft = "Ch" Then f.Elements.Remove("/I")
            ' Each widget loses its /AP so the old appearance cannot keep showing the previous
            ' value. AcroForm() cannot be Nothing after this, because FieldByID found the field
            ' through it.
            For Each w In Widgets(f)
                w.Elements.Remove("/AP")
            Next
            ' Viewers build the new appearance from the value.
            AcroForm().Elements.SetBoolean("/NeedAppearances", True)
            Touch()
            Return GdPictureStatus.OK
        End Function

        ''' <summary>The "on" state name of a check box or radio widget.</summary>
        Private Shared Function OnState(ByVal w As PdfDictionary) As String
            ' Returns the first key of the normal appearance dictionary other than /Off, in the
            ' dictionary's own key order, as the widget's checked state. A widget with no /AP, no
            ' /N, or only an /Off entry falls back to "/Yes".
            Dim ap = TryCast(Deref(w.Elements("/AP")), PdfDictionary)
            If ap IsNot Nothing Then
                Dim n = TryCast(Deref(ap.Elements("/N")), PdfDictionary)
                If n IsNot Nothing Then
                    For Each k In n.Elements.Keys
                        If k <> "/Off" Then Return k
                    Next
                End If
            End If
            Return "/Yes"
        End Function

        Friend Function GetFormFieldChecked(ByVal FieldID As Object, ByRef Checked As Boolean) As GdPictureStatus
            Dim f = FieldByID(FieldID)
            If f Is Nothing Then Return GdPictureStatus.InvalidParameter
            Dim v As String = ItemText(Inherited(f, "/V"))
            ' True only for button fields whose inherited value is neither empty nor Off; a text
            ' field with any value reports False.
            Checked = ItemText(Inherited(f, "/FT")) = "Btn" AndAlso v <> "" AndAlso v <> "Off"
            Return GdPictureStatus.OK
        End Function

        Friend Function SetFormFieldChecked(ByVal FieldID As Object, ByVal Checked As Boolean) As GdPictureStatus
            Dim f = FieldByID(FieldID)
            If f Is Nothing Then Return GdPictureStatus.InvalidParameter
            ' A non-button field is refused with InvalidParameter, so no state name is ever
            ' written into a text or choice field.
            If ItemText(Inherited(f, "/FT")) <> "Btn" Then Return GdPictureStatus.InvalidParameter
            Dim ws = Widgets(f)
            ' /V takes the on state of the first widget, while the loop below gives each widget's
            ' /AS its own on state, so widgets with different state names are each switched to
            ' theirs.
            Dim onName As String = OnState(ws(0))
            f.Elements.SetName("/V", If(Checked, onName, "/Off"))
            For Each w In ws
                ' /AS picks which entry of /AP /N is shown; unchecking sets every widget to /Off.
                w.Elements.SetName("/AS", If(Checked, OnState(w), "/Off"))
            Next
            Touch()
            Return GdPictureStatus.OK
        End Function

        ''' <summary>Font and size from the field's default appearance string ("/Helv 12 Tf 0 g").</summary>
        Private Function DefaultAppearance(ByVal f As PdfDictionary, ByRef fontName As String, ByRef size As Single) As Boolean
            ' The /DA string is inherited from the field's ancestors and, when none has one, taken
            ' from the form's own /DA.
            Dim da As String = ItemText(Inherited(f, "/DA"))
            If da = "" AndAlso AcroForm() IsNot Nothing Then da = AcroForm().Elements.GetString("/DA")
            ' Takes the first "name size Tf" in the string. Example: "/Helv 12 Tf 0 g" gives
            ' "Helv" and 12, and "0 g /Cour 9.5 Tf" gives "Cour" and 9.5. A string with no Tf
            ' operator returns False and leaves both outputs untouched.
            Dim m = System.Text.RegularExpressions.Regex.Match(da, "/([^\s/]+)\s+([\d.]+)\s+Tf")
            If Not m.Success Then Return False
            fontName = m.Groups(1).Value
            ' Parsed with the invariant culture, so "9.5" reads the same where a comma is the
            ' decimal separator.
            size = Single.Parse(m.Groups(2).Value, Globalization.CultureInfo.InvariantCulture)
            ' The resource name is turned into the font's base name when the form resources list it.
            Dim dr = If(AcroForm() IsNot Nothing, AcroForm().Elements.GetDictionary("/DR"), Nothing)
            ' Example: if /DR /Font /Helv points at a font whose /BaseFont is /Helvetica, "Helv"
            ' becomes "Helvetica". When /DR, its /Font, the entry or its /BaseFont is missing, the
            ' resource name is kept.
            Dim fonts = If(dr IsNot Nothing, dr.Elements.GetDictionary("/Font"), Nothing)
            Dim fd = If(fonts IsNot Nothing, TryCast(Deref(fonts.Elements("/" & fontName)), PdfDictionary), Nothing)
            If fd IsNot Nothing AndAlso fd.Elements.ContainsKey("/BaseFont") Then fontName = fd.Elements.GetName("/BaseFont").TrimStart("/"c)
            Return True
        End Function

        Friend Function GetFormFieldFontName(ByVal FieldID As Object, ByRef Value As String) As GdPictureStatus
            Dim f = FieldByID(FieldID)
            If f Is Nothing Then Return GdPictureStatus.InvalidParameter
            Dim size As Single
            ' DefaultAppearance writes the font name straight into Value; on PropertyNotFound,
            ' Value keeps whatever the caller passed in.
            If Not DefaultAppearance(f, Value, size) Then Return GdPictureStatus.PropertyNotFound
            Return GdPictureStatus.OK
        End Function

        Friend Function GetFormFieldFontSize(ByVal FieldID As Object, ByRef Value As Single) As GdPictureStatus
            Dim f = FieldByID(FieldID)
            If f Is Nothing Then Return GdPictureStatus.InvalidParameter
            Dim name As String = Nothing
            ' Same lookup as GetFormFieldFontName, keeping the size and discarding the name.
            If Not DefaultAppearance(f, name, Value) Then Return GdPictureStatus.PropertyNotFound
            Return GdPictureStatus.OK
        End Function

        ''' <summary>The page (1-based) holding the field's first widget.</summary>
        Private Function WidgetPage(ByVal w As PdfDictionary) As Integer
            ' The widget's /P page reference is tried first, and any result above 0 is taken as
            ' the 1-based page number.
            Dim p As Integer = PageIndexOf(w.Elements("/P"))
            If p > 0 Then Return p
            ' Without a usable /P, every page's annotations are scanned for this exact dictionary
            ' object (compared with Is); 0 means no page lists it.
            For i As Integer = 0 To m_Doc.PageCount - 1
                For Each a In PageAnnots(m_Doc.Pages(i))
                    If a Is w Then Return i + 1
                Next
            Next
            Return 0
        End Function

        Friend Function GetFormFieldRect(ByVal FieldID As Object, ByRef Left As Single, ByRef Top As Single, ByRef Right As Single, ByRef Bottom As Single) As GdPictureStatus
            Dim f = FieldByID(FieldID)
            If f Is Nothing Then Return GdPictureStatus.InvalidParameter
            ' Only the first widget is measured, so a field shown in several places reports the
            ' position of its first kid.
            Dim w = Widgets(f)(0)
            Dim p As Integer = WidgetPage(w)
            If p = 0 Then Return GdPictureStatus.GenericError
            Dim page = m_Doc.Pages(p - 1)
            Dim r = w.Elements.GetRectangle("/Rect")
            ' In the PDF rectangle the upper edge is Y2 and the lower edge Y1, so Y2 gives Top and
            ' Y1 gives Bottom. All four values go through ToUserX or ToUserY with the widget's
            ' page.
            Left = ToUserX(r.X1, page) : Right = ToUserX(r.X2, page)
            Top = ToUserY(r.Y2, page) : Bottom = ToUserY(r.Y1, page)
            Return GdPictureStatus.OK
        End Function

        Friend Function GetFormFieldPage(ByVal FieldID As Object, ByRef PageNo As Integer) As GdPictureStatus
            Dim f = FieldByID(FieldID)
            If f Is Nothing Then Return GdPictureStatus.InvalidParameter
            PageNo = WidgetPage(Widgets(f)(0))
            ' A widget listed on no page gives GenericError with PageNo left at 0.
            Return If(PageNo > 0, GdPictureStatus.OK, GdPictureStatus.GenericError)
        End Function

        Friend Function GetFormFieldType(ByVal FieldID As Object, ByRef Type As FormFieldType) As GdPictureStatus
            Dim f = FieldByID(FieldID)
            If f Is Nothing Then Return GdPictureStatus.InvalidParameter
            ' flags stays 0 when /Ff is absent or not an integer, and a button then reads as a
            ' check box.
            Dim flags As Integer = 0
            Dim ff = Inherited(f, "/Ff")
            If TypeOf ff Is PdfInteger Then flags = CType(ff, PdfInteger).Value
            Select Case ItemText(Inherited(f, "/FT"))
                Case "Btn"
                    ' 65536 and 32768 are the push-button and radio bits (17 and 16) of a button's
                    ' /Ff. Push button is tested first, so a field with both bits reads as a push
                    ' button. Example: /Ff 49152 (32768 + 16384) is a radio button.
                    If (flags And 65536) <> 0 Then
                        Type = FormFieldType.FormFieldTypePushButton
                    ElseIf (flags And 32768) <> 0 Then
                        Type = FormFieldType.FormFieldTypeRadioButton
                    Else
                        Type = FormFieldType.FormFieldTypeCheckBoxButton
                    End If
                Case "Tx" : Type = FormFieldType.FormFieldTypeText
                Case "Ch" : Type = FormFieldType.FormFieldTypeChoice
                Case "Sig" : Type = FormFieldType.FormFieldTypeSignature
                Case Else : Type = FormFieldType.FormFieldTypeUnknown
            End Select
            Return GdPictureStatus.OK
        End Function

        Friend Function RemoveFormField(ByVal FieldID As Object) As GdPictureStatus
            Dim f = FieldByID(FieldID)
            If f Is Nothing Then Return GdPictureStatus.InvalidParameter
            EndDraw()
            Dim ws = Widgets(f)
            ' Every page's /Annots is scanned, because one field's widgets may sit on different
            ' pages. The loop runs backwards so that RemoveAt never shifts an entry not yet
            ' checked.
            For i As Integer = 0 To m_Doc.PageCount - 1
                Dim arr = TryCast(Deref(m_Doc.Pages(i).Elements("/Annots")), PdfArray)
                If arr Is Nothing Then Continue For
                For j As Integer = arr.Elements.Count - 1 To 0 Step -1
                    ' Contains compares the dereferenced annotation against the field's widget
                    ' dictionaries, so a merged field, being its own widget, leaves the page here.
                    If ws.Contains(TryCast(Deref(arr.Elements(j)), PdfDictionary)) Then arr.Elements.RemoveAt(j)
                Next
            Next
            Dim parent = TryCast(Deref(f.Elements("/Parent")), PdfDictionary)
            ' The field is detached from whichever array holds it: its parent's /Kids, or the root
            ' /Fields when it has no parent.
            Dim owner = If(parent IsNot Nothing, TryCast(Deref(parent.Elements("/Kids")), PdfArray), TryCast(Deref(AcroForm().Elements("/Fields")), PdfArray))
            If owner IsNot Nothing Then
                For j As Integer = owner.Elements.Count - 1 To 0 Step -1
                    If Deref(owner.Elements(j)) Is f Then owner.Elements.RemoveAt(j)
                Next
            End If
            Touch()
            Return GdPictureStatus.OK
        End Function

        ''' <summary>
        ''' Paints every form field into its page and removes the form: a widget's appearance stream
        ''' (the state in /AS for buttons) is drawn as a form XObject in its rectangle; a field with
        ''' no appearance has its value written with the font and size of its default appearance.
        ''' </summary>
        Friend Function FlattenFormFields() As GdPictureStatus
            If m_Doc Is Nothing Then Return GdPictureStatus.GenericError
            EndDraw()
            ' m_CurPage is saved because the text branch below points it at each widget's page
            ' before calling Gfx; it is put back once every field is painted.
            Dim keepPage As Integer = m_CurPage
            Dim counter As Integer = 0
            ' Fields is read before any widget is removed, so every terminal field of the form is
            ' visited.
            For Each f In Fields()
                Dim value As String = ItemText(Inherited(f, "/V"))
                ' Helvetica at 10 are the defaults kept when /DA gives no match, since
                ' DefaultAppearance writes its outputs only on a match.
                Dim fontName As String = "Helvetica", size As Single = 10
                DefaultAppearance(f, fontName, size)
                ' A /DA size of 0, which asks for automatic sizing in a form, is drawn at 10 here.
                If size <= 0 Then size = 10
                For Each w In Widgets(f)
                    Dim p As Integer = WidgetPage(w)
                    ' Widgets that appear on no page are skipped without error.
                    If p = 0 Then Continue For
                    Dim page = m_Doc.Pages(p - 1)
                    Dim r = w.Elements.GetRectangle("/Rect")
                    Dim ap = TryCast(Deref(w.Elements("/AP")), PdfDictionary)
                    Dim normal As PdfItem = If(ap IsNot Nothing, Deref(ap.Elements("/N")), Nothing)
                    Dim stream = TryCast(normal, PdfDictionary)
                    ' A /N dictionary with no stream of its own is a set of states, for example
                    ' /Yes and /Off of a check box. The state named by /AS is picked, and stream
                    ' becomes Nothing when /AS is empty or names no state.
                    If stream IsNot Nothing AndAlso stream.Stream Is Nothing Then
                        ' A dictionary of states: the one named by /AS.
                        Dim st As String = w.Elements.GetName("/AS")
                        stream = If(st <> "" AndAlso stream.Elements.ContainsKey(st), TryCast(Deref(stream.Elements(st)), PdfDictionary), Nothing)
                    End If
                    ' Each painted appearance gets the next XObject name (/Fl1, /Fl2, ...), so
                    ' names never repeat within one run.
                    If stream IsNot Nothing AndAlso stream.Stream IsNot Nothing Then
                        counter += 1
                        DrawAppearance(page, stream, r, "/Fl" & counter.ToString())
                    ElseIf value <> "" AndAlso ItemText(Inherited(f, "/FT")) <> "Btn" Then
                        m_CurPage = p
                        Dim g = Gfx()
                        ' The family comes from FontFamilyOf on the /DA font name and is mapped
                        ' through PdfFontResolver; the text is written with Unicode encoding.
                        Dim font As New XFont(PdfFontResolver.Instance.MapFamily(FontFamilyOf(fontName)), size, XFontStyleEx.Regular, New XPdfFontOptions(PdfFontEncoding.Unicode))
                        Dim mb = page.MediaBox
                        ' XGraphics measures y from the top, so the box is placed against the
                        ' media box with x = r.X1 - mb.X1 + 2 and y = mb.Y2 - r.Y2. Example: media
                        ' box 0 0 612 792 and /Rect 100 700 300 720 give a box at (102, 72), 196
                        ' wide and 20 high, with the text centred vertically.
                        g.DrawString(value, font, XBrushes.Black, New XRect(r.X1 - mb.X1 + 2, mb.Y2 - r.Y2, Math.Max(0, r.Width - 4), r.Height), XStringFormats.CenterLeft)
                        ' Each string's drawing is closed before the next widget, possibly on
                        ' another page, sets m_CurPage again.
                        EndDraw()
                    End If
                Next
            Next
            ' The widgets leave the pages and the form leaves the catalog.
            For i As Integer = 0 To m_Doc.PageCount - 1
                ' Every annotation whose subtype is /Widget is removed from every page, including
                ' widgets not reached through /Fields; other annotation types stay.
                Dim arr = TryCast(Deref(m_Doc.Pages(i).Elements("/Annots")), PdfArray)
                If arr Is Nothing Then Continue For
                For j As Integer = arr.Elements.Count - 1 To 0 Step -1
                    Dim a = TryCast(Deref(arr.Elements(j)), PdfDictionary)
                    If a IsNot Nothing AndAlso a.Elements.GetName("/Subtype") = "/Widget" Then arr.Elements.RemoveAt(j)
                Next
            Next
            ' Once /AcroForm is gone, AcroForm() returns Nothing, so every field method afterwards
            ' sees an empty form.
            Catalog().Elements.Remove("/AcroForm")
            m_CurPage = keepPage
            Touch()
            Return GdPictureStatus.OK
        End Function

        ''' <summary>A standard font name of a form (Helv, TiRo, Cour...) as a family to resolve.</summary>
        Private Shared Function FontFamilyOf(ByVal name As String) As String
            ' Matches on the first two letters, ignoring case. "TiRo" gives Times, "Cour" gives
            ' Courier, and anything else, "Helv" included, gives Helvetica; a Nothing name counts
            ' as "".
            Dim n As String = If(name, "").ToLowerInvariant()
            If n.StartsWith("ti") Then Return "Times"
            If n.StartsWith("co") Then Return "Courier"
            Return "Helvetica"
        End Function

        ''' <summary>Draws an appearance stream in a rectangle of the page, as a form XObject.</summary>
        Private Sub DrawAppearance(ByVal page As PdfPage, ByVal stream As PdfDictionary, ByVal rect As PdfRectangle, ByVal name As String)
            ' Sets the two entries a form XObject needs, whether or not the appearance stream
            ' already had them.
            stream.Elements.SetName("/Type", "/XObject")
            stream.Elements.SetName("/Subtype", "/Form")
            Dim bbox = stream.Elements.GetRectangle("/BBox")
            ' A missing or all-zero /BBox is replaced by one the size of the widget rectangle,
            ' which makes both scale factors below equal 1.
            If bbox Is Nothing OrElse bbox.IsZero Then
                bbox = New PdfRectangle(New XPoint(0, 0), New XPoint(rect.Width, rect.Height))
                stream.Elements.SetRectangle("/BBox", bbox)
            End If
            ' SetReference below needs an indirect object, so a stream not yet registered in the
            ' document is added first.
            If stream.Reference Is Nothing Then m_Doc.Internals.AddObject(stream)
            Dim res = page.Elements.GetDictionary("/Resources")
            If res Is Nothing Then
                res = New PdfDictionary(m_Doc)
                page.Elements.SetValue("/Resources", res)
            End If
            Dim xobj = res.Elements.GetDictionary("/XObject")
            If xobj Is Nothing Then
                xobj = New PdfDictionary(m_Doc)
                res.Elements.SetValue("/XObject", xobj)
            End If
            ' The XObject is registered under name, replacing any entry of that name already on
            ' the page.
            xobj.Elements.SetReference(name, stream)
            ' The bounding box is scaled onto the widget rectangle; a side of zero size keeps a
            ' scale of 1.
            Dim sx As Double = If(bbox.Width > 0, rect.Width / bbox.Width, 1)
            Dim sy As Double = If(bbox.Height > 0, rect.Height / bbox.Height, 1)
            ' The cm matrix scales the box and then moves its lower-left corner onto the
            ' rectangle's. Example: /Rect 100 200 200 220 and /BBox 5 0 55 10 give sx = 2, sy = 2
            ' and a translation of 100 - 5*2 = 90 and 200, i.e. "q 2 0 0 2 90 200 cm /Fl1 Do Q". q
            ' and Q keep the matrix out of later content.
            Dim ops As String = String.Format(Globalization.CultureInfo.InvariantCulture, "q {0:0.#####} 0 0 {1:0.#####} {2:0.###} {3:0.###} cm {4} Do Q" & vbLf,
                                              sx, sy, rect.X1 - bbox.X1 * sx, rect.Y1 - bbox.Y1 * sy, name)
            ' The operators go into a new content stream after the page's existing ones, so the
            ' appearance paints over the page.
            page.Contents.AppendContent().CreateStream(System.Text.Encoding.ASCII.GetBytes(ops))
        End Sub

#End Region

#Region "Embedded files"

        ''' <summary>The /EmbeddedFiles name tree as (name, file specification) pairs.</summary>
        Private Function EmbeddedFiles() As List(Of KeyValuePair(Of String, PdfDictionary))
            ' Entries come in tree order: the root's /Names pairs first, then each kid depth
            ' first. That order defines Index for every embedded-file method below. The list is
            ' empty when there is no document, no /Names or no /EmbeddedFiles.
            Dim list As New List(Of KeyValuePair(Of String, PdfDictionary))
            If m_Doc Is Nothing Then Return list
            Dim names = Catalog().Elements.GetDictionary("/Names")
            If names IsNot Nothing Then CollectNames(names.Elements.GetDictionary("/EmbeddedFiles"), list)
            Return list
        End Function

        ''' <summary>
        ''' A name-tree /Names array alternates key and value. Stopping at Count - 2 skips a
        ''' trailing key without a value, and pairs whose value is not a dictionary are skipped too.
        ''' Example: [(a.txt) 5 0 R (b.txt) 7 0 R] yields two pairs, from i = 0 and i = 2.
        ''' </summary>
        Private Shared Sub CollectNames(ByVal node As PdfDictionary, ByVal into As List(Of KeyValuePair(Of String, PdfDictionary)))
            If node Is Nothing Then Exit Sub
            Dim arr = node.Elements.GetArray("/Names")
            If arr IsNot Nothing Then
                For i As Integer = 0 To arr.Elements.Count - 2 Step 2
                    Dim spec = TryCast(Deref(arr.Elements(i + 1)), PdfDictionary)
                    If spec IsNot Nothing Then into.Add(New KeyValuePair(Of String, PdfDictionary)(ItemText(Deref(arr.Elements(i))), spec))
                Next
            End If
            ' Kids are visited after the node's own pairs, recursively, and /Limits is not read.
            Dim kids = node.Elements.GetArray("/Kids")
            If kids IsNot Nothing Then
                For Each k In kids.Elements
                    CollectNames(TryCast(Deref(k), PdfDictionary), into)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Inside /EF the /UF stream is preferred and /F used when /UF is absent. Nothing covers
        ''' both a bad index and a file specification without /EF.
        ''' </summary>
        Private Function EmbeddedStream(ByVal Index As Integer) As PdfDictionary
            Dim list = EmbeddedFiles()
            If Index < 0 OrElse Index >= list.Count Then Return Nothing
            Dim ef = list(Index).Value.Elements.GetDictionary("/EF")
            If ef Is Nothing Then Return Nothing
            Dim s = ef.Elements.GetDictionary("/UF")
            If s Is Nothing Then s = ef.Elements.GetDictionary("/F")
            Return s
        End Function

        Friend Function EmbedFile(ByVal FilePath As String, ByVal Title As String, ByVal Description As String) As GdPictureStatus
            If m_Doc Is Nothing Then Return GdPictureStatus.GenericError
            ' A missing file, or an empty or Nothing path, gives FileNotFound; otherwise the whole
            ' file is read into memory before anything is added to the document.
            If String.IsNullOrEmpty(FilePath) OrElse Not File.Exists(FilePath) Then Return GdPictureStatus.FileNotFound
            Dim data As Byte() = File.ReadAllBytes(FilePath)
            Dim info As New FileInfo(FilePath)
            Dim stream As New PdfDictionary(m_Doc)
            stream.Elements.SetName("/Type", "/EmbeddedFile")
            Dim params As New PdfDictionary(m_Doc)
            ' /Size records the uncompressed length, which GetEmbeddedFileSize reports ahead of
            ' the stream itself.
            params.Elements.SetInteger("/Size", data.Length)
            params.Elements.SetString("/CreationDate", PdfDate(info.CreationTime))
            params.Elements.SetString("/ModDate", PdfDate(info.LastWriteTime))
            stream.Elements.SetValue("/Params", params)
            stream.CreateStream(data)
            ' The data is compressed here, and ExtractEmbeddedFile gets it back decoded through
            ' UnfilteredValue.
            stream.Stream.Zip()
            ' The stream becomes an indirect object so that /EF below can reference it.
            m_Doc.Internals.AddObject(stream)
            Dim spec As New PdfDictionary(m_Doc)
            spec.Elements.SetName("/Type", "/Filespec")
            ' /F and /UF both carry the file name without its folder.
            spec.Elements.SetString("/F", info.Name)
            spec.Elements.SetString("/UF", info.Name)
            spec.Elements.SetString("/Desc", If(Description, ""))
            Dim ef As New PdfDictionary(m_Doc)
            ef.Elements.SetReference("/F", stream)
            ef.Elements.SetReference("/UF", stream)
            spec.Elements.SetValue("/EF", ef)
            ' The specification is made indirect so that the name tree can hold spec.Reference.
            m_Doc.Internals.AddObject(spec)
            ' Name trees keep their keys sorted; a new file joins the flat /Names array in order.
            Dim names = Catalog().Elements.GetDictionary("/Names")
            If names Is Nothing Then
                names = New PdfDictionary(m_Doc)
                Catalog().Elements.SetValue("/Names", names)
            End If
            Dim tree = names.Elements.GetDictionary("/EmbeddedFiles")
            If tree Is Nothing Then
                tree = New PdfDictionary(m_Doc)
                names.Elements.SetValue("/EmbeddedFiles", tree)
            End If
            Dim arr = tree.Elements.GetArray("/Names")
            If arr Is Nothing Then
                arr = New PdfArray(m_Doc)
                tree.Elements.SetValue("/Names", arr)
            End If
            ' The tree key is Title, or the file name when Title is empty; GetEmbeddedFileTitle
            ' reads this key back.
            Dim key As String = If(String.IsNullOrEmpty(Title), info.Name, Title)
            Dim pos As Integer = arr.Elements.Count
            ' Keeps ordinal key order in the root's flat /Names array: the pair goes before the
            ' first key that sorts after it, or at the end. Example: keys "a.txt" and "c.txt" with
            ' a new "b.txt" give pos = 2. An equal key is not greater, so a duplicate goes after
            ' the existing one.
            For i As Integer = 0 To arr.Elements.Count - 2 Step 2
                If String.CompareOrdinal(ItemText(Deref(arr.Elements(i))), key) > 0 Then pos = i : Exit For
            Next
            arr.Elements.Insert(pos, New PdfString(key))
            ' Key and reference are inserted as a pair at pos and pos + 1, so even positions stay
            ' keys.
            arr.Elements.Insert(pos + 1, spec.Reference)
            Touch()
            Return GdPictureStatus.OK
        End Function

        Friend Function GetEmbeddedFileCount(ByRef Count As Integer) As GdPictureStatus
            If m_Doc Is Nothing Then Return GdPictureStatus.GenericError
            Count = EmbeddedFiles().Count
            Return GdPictureStatus.OK
        End Function

        Friend Function GetEmbeddedFileSize(ByVal Index As Integer, ByRef Size As Integer) As GdPictureStatus
            Dim s = EmbeddedStream(Index)
            If s Is Nothing Then Return GdPictureStatus.InvalidParameter
            ' /Params /Size is preferred; without it, the size is the length of the decoded stream
            ' data.
            Dim p = s.Elements.GetDictionary("/Params")
            If p IsNot Nothing AndAlso p.Elements.ContainsKey("/Size") Then
                Size = p.Elements.GetInteger("/Size")
            Else
                Size = s.Stream.UnfilteredValue.Length
            End If
            Return GdPictureStatus.OK
        End Function

        Private Function SpecString(ByVal Index As Integer, ByVal key As String, ByRef Value As String) As GdPictureStatus
            Dim list = EmbeddedFiles()
            If Index < 0 OrElse Index >= list.Count Then Return GdPictureStatus.InvalidParameter
            Dim spec = list(Index).Value
            Value = spec.Elements.GetString(key)
            ' An empty /UF falls back to /F, so a specification that sets only /F still reports a
            ' name; /Desc has no fallback.
            If Value = "" AndAlso key = "/UF" Then Value = spec.Elements.GetString("/F")
            Return GdPictureStatus.OK
        End Function

        Friend Function GetEmbeddedFileName(ByVal Index As Integer, ByRef Value As String) As GdPictureStatus
            Return SpecString(Index, "/UF", Value)
        End Function

        Friend Function GetEmbeddedFileTitle(ByVal Index As Integer, ByRef Value As String) As GdPictureStatus
            Dim list = EmbeddedFiles()
            If Index < 0 OrElse Index >= list.Count Then Return GdPictureStatus.InvalidParameter
            ' The title is the name-tree key, which can differ from the file name in /UF or /F.
            Value = list(Index).Key
            Return GdPictureStatus.OK
        End Function

        Friend Function GetEmbeddedFileDescription(ByVal Index As Integer, ByRef Value As String) As GdPictureStatus
            Return SpecString(Index, "/Desc", Value)
        End Function

        Private Function ParamDate(ByVal Index As Integer, ByVal key As String, ByRef Value As String) As GdPictureStatus
            Dim s = EmbeddedStream(Index)
            If s Is Nothing Then Return GdPictureStatus.InvalidParameter
            Dim p = s.Elements.GetDictionary("/Params")
            ' The dates are the raw PDF date strings from /Params, or "" when the stream has no
            ' /Params.
            Value = If(p Is Nothing, "", p.Elements.GetString(key))
            Return GdPictureStatus.OK
        End Function

        Friend Function GetEmbeddedFileCreationDate(ByVal Index As Integer, ByRef Value As String) As GdPictureStatus
            Return ParamDate(Index, "/CreationDate", Value)
        End Function

        Friend Function GetEmbeddedFileModDate(ByVal Index As Integer, ByRef Value As String) As GdPictureStatus
            Return ParamDate(Index, "/ModDate", Value)
        End Function

        Friend Function ExtractEmbeddedFile(ByVal Index As Integer, ByRef Data() As Byte) As GdPictureStatus
            Dim s = EmbeddedStream(Index)
            If s Is Nothing OrElse s.Stream Is Nothing Then Return GdPictureStatus.InvalidParameter
            ' UnfilteredValue decodes the stream's filters, so data stored compressed comes back
            ' as the original bytes.
            Data = s.Stream.UnfilteredValue
            Return GdPictureStatus.OK
        End Function

        Friend Function DeleteEmbeddedFile(ByVal Index As Integer) As GdPictureStatus
            Dim list = EmbeddedFiles()
            If Index < 0 OrElse Index >= list.Count Then Return GdPictureStatus.InvalidParameter
            Dim target = list(Index).Value
            ' The search starts at the /EmbeddedFiles root and matches the specification object by
            ' reference, so the entry removed is the one at Index even when two entries share a
            ' key. If no node holds it, the result is GenericError.
            If Not RemoveFromNameTree(Catalog().Elements.GetDictionary("/Names").Elements.GetDictionary("/EmbeddedFiles"), target) Then Return GdPictureStatus.GenericError
            Touch()
            Return GdPictureStatus.OK
        End Function

        ''' <summary>
        ''' Within a pair the value is removed before the key, so i still points at the key for the
        ''' second RemoveAt. This node's pairs are searched first, then each kid depth first, and
        ''' the search stops at the first removal.
        ''' </summary>
        Private Shared Function RemoveFromNameTree(ByVal node As PdfDictionary, ByVal target As PdfDictionary) As Boolean
            If node Is Nothing Then Return False
            Dim arr = node.Elements.GetArray("/Names")
            If arr IsNot Nothing Then
                For i As Integer = 0 To arr.Elements.Count - 2 Step 2
                    If Deref(arr.Elements(i + 1)) Is target Then
                        arr.Elements.RemoveAt(i + 1)
                        arr.Elements.RemoveAt(i)
                        Return True
                    End If
                Next
            End If
            Dim kids = node.Elements.GetArray("/Kids")
            If kids IsNot Nothing Then
                For Each k In kids.Elements
                    If RemoveFromNameTree(TryCast(Deref(k), PdfDictionary), target) Then Return True
                Next
            End If
            Return False
        End Function

#End Region

#Region "Digital signatures"

        ''' <summary>
        ''' Signs the document with the certificate of a PKCS#12 file and writes it to DstPath
        ''' (PDFsharp's signature handler, SHA-256, PKCS#7 detached). A Width and Height of some size
        ''' give the signature a visible box at (DstX, DstY, Width, Height) on the current page, drawn
        ''' with the image resource ImageResName when one is given, and with ShowInformation (always
        ''' for a validation mark) the signer information or TextInformation in it.
        ''' </summary>
        Friend Function SignAndCLoseToFile(ByVal DstPath As String, ByVal CertPath As String, ByVal Password As String, ByVal SignerName As String, ByVal Reason As String, ByVal Location As String, ByVal ContactInfo As String, ByVal DstX As Single, ByVal DstY As Single, ByVal Width As Single, ByVal Height As Single, ByVal ImageResName As String, ByVal TextInformation As String, ByVal ShowInformation As Boolean, ByVal ValidationMark As Boolean) As GdPictureStatus
            If m_Doc Is Nothing Then Return GdPictureStatus.GenericError
            ' The certificate must exist as a file; a missing path gives FileNotFound before any
            ' password check.
            If String.IsNullOrEmpty(CertPath) OrElse Not File.Exists(CertPath) Then Return GdPictureStatus.FileNotFound
            Dim cert As X509Certificate2
            Try
                cert = New X509Certificate2(File.ReadAllBytes(CertPath), Password, X509KeyStorageFlags.Exportable)
            Catch ex As CryptographicException
                ' A PKCS#12 file that opens with no password has the wrong one; anything else is not one.
                Try
                    ' If opening with Password fails, the same bytes are opened without a
                    ' password. A result holding a private key shows a PKCS#12 file with a wrong
                    ' Password; one without a key is reported as the wrong format.
                    Dim probe As New X509Certificate2(File.ReadAllBytes(CertPath))
                    Return If(probe.HasPrivateKey, GdPictureStatus.CertificateWrongPassword, GdPictureStatus.CertificateWrongFormat)
                Catch ex2 As CryptographicException
                    ' When neither attempt opens the file, its content type decides: PKCS#12 means
                    ' a wrong password, anything else a wrong format.
                    Return If(IsPkcs12(CertPath), GdPictureStatus.CertificateWrongPassword, GdPictureStatus.CertificateWrongFormat)
                End Try
            End Try
            ' A certificate without its private key cannot sign, for example a plain certificate
            ' file that opened with any password.
            If Not cert.HasPrivateKey Then Return GdPictureStatus.CertificateWrongPrivateKey
            ' The signature goes on the current page, converted to 0-based, with an m_CurPage of 0
            ' clamped to the first page.
            Dim pageIndex As Integer = Math.Max(0, m_CurPage - 1)
            ' An invisible signature has a rectangle of no size (PDFsharp refuses an empty one).
            Dim rect As New XRect(0, 0, 0, 0)
            Dim stampImage As XImage = Nothing
            ' A box is made only when both sizes are positive and there is a current page;
            ' otherwise rect stays empty and the signature is invisible.
            If Width > 0 AndAlso Height > 0 AndAlso CurrentPage() IsNot Nothing Then
                Dim page = CurrentPage()
                ' (DstX, DstY) is the upper left corner: the box goes down by Height in either origin.
                Dim r = PdfRect(DstX, DstY, DstX + Width, If(OriginTop(), DstY + Height, DstY - Height), page)
                rect = New XRect(r.X1, r.Y1, r.Width, r.Height)
                ' An image name not found in m_Images leaves stampImage as Nothing, and the box is
                ' drawn without an image.
                If ImageResName IsNot Nothing Then m_Images.TryGetValue(ImageResName, stampImage)
            End If
            Try
                ' Signing works on a fresh PdfDocument opened from CommittedBytes, and the signed
                ' result is written only to DstPath.
                Dim data As Byte() = CommittedBytes()
                Dim doc As PdfDocument = PdfReader.Open(New MemoryStream(data), PdfDocumentOpenMode.Modify)
                PdfFontResolver.Install()
                ' The certificate's simple name stands in when SignerName is empty.
                Dim who As String = If(String.IsNullOrEmpty(SignerName), cert.GetNameInfo(X509NameType.SimpleName, False), SignerName)
                ' The text is "" when neither ShowInformation nor ValidationMark is set. With
                ' ValidationMark it is always "Signed by <who>" plus the local time as yyyy-MM-dd
                ' HH:mm; otherwise it is TextInformation when given, else that same default.
                ' Example: ShowInformation with TextInformation "Approved" draws "Approved", and
                ' adding ValidationMark draws the default instead.
                Dim text As String = If(Not (ShowInformation OrElse ValidationMark), "", If(Not ValidationMark AndAlso Not String.IsNullOrEmpty(TextInformation), TextInformation, "Signed by " & who & vbLf & Date.Now.ToString("yyyy-MM-dd HH:mm")))
                ' The appearance handler is attached only when rect has width, so an invisible
                ' signature gets /Name and /ContactInfo from NamedSigner alone. Nothing for
                ' Reason, Location or ContactInfo becomes "".
                Dim opts As New PdfSharp.Pdf.Signatures.DigitalSignatureOptions() With {
                    .ContactInfo = If(ContactInfo, ""), .Location = If(Location, ""), .Reason = If(Reason, ""),
                    .AppName = "TorsaLio", .PageIndex = pageIndex,
                    .Rectangle = rect, .AppearanceHandler = If(rect.Width > 0, New StampAppearance(stampImage, text, ValidationMark, doc, who, ContactInfo), Nothing)}
                ' NamedSigner wraps PDFsharp's default signer with SHA-256 and forwards its size
                ' and signature unchanged.
                Dim signer As New NamedSigner(New PdfSharp.Pdf.Signatures.PdfSharpDefaultSigner(cert, PdfSharp.Pdf.Signatures.PdfMessageDigestType.SHA256, Nothing), doc, who, ContactInfo)
                PdfSharp.Pdf.Signatures.DigitalSignatureHandler.ForDocument(doc, signer, opts)
                Using ms As New MemoryStream()
                    ' The document is saved to memory first, so DstPath is written in one call,
                    ' and only once the save has worked.
                    doc.Save(ms, False)
                    File.WriteAllBytes(DstPath, ms.ToArray())
                End Using
                Return GdPictureStatus.OK
            Catch ex As UnauthorizedAccessException
                Return GdPictureStatus.AccessDenied
            Catch ex As IOException
                Return GdPictureStatus.AccessDenied
            Catch ex As Exception
                Return GdPictureStatus.GenericError
            End Try
        End Function

        Private Shared Function IsPkcs12(ByVal path As String) As Boolean
            Try
                ' Reads the content type from the file itself; any exception it throws counts as
                ' not PKCS#12.
                Return X509Certificate2.GetCertContentType(path) = X509ContentType.Pkcs12
            Catch
                Return False
            End Try
        End Function

        ''' <summary>Draws the visible signature: the stamp image, the text (when there is one), and a
        ''' check mark. Called once the signature dictionary exists, it also gives that the signer's
        ''' name (/Name) and contact information (/ContactInfo), which PDFsharp does not write;
        ''' PDFsharp calls it for a visible signature only (an invisible one gets them from NamedSigner).</summary>
        Private NotInheritable Class StampAppearance
            Implements PdfSharp.Pdf.Annotations.IAnnotationAppearanceHandler

            Private ReadOnly m_Image As XImage
            Private ReadOnly m_Text As String
            Private ReadOnly m_Mark As Boolean
            ''' <summary>
            ''' The document being signed, i.e. the copy opened from the committed bytes, whose
            ''' signature dictionary receives /Name and /ContactInfo.
            ''' </summary>
            Private ReadOnly m_Doc As PdfDocument
            Private ReadOnly m_Name As String
            Private ReadOnly m_Contact As String

            Friend Sub New(ByVal image As XImage, ByVal text As String, ByVal mark As Boolean, ByVal doc As PdfDocument, ByVal name As String, ByVal contact As String)
                m_Image = image
                m_Text = text
                m_Mark = mark
                m_Doc = doc
                m_Name = name
                m_Contact = contact
            End Sub

            Public Sub DrawAppearance(ByVal gfx As XGraphics, ByVal box As XRect) Implements PdfSharp.Pdf.Annotations.IAnnotationAppearanceHandler.DrawAppearance
                ' /Name and /ContactInfo are written before drawing, since the signature
                ' dictionary already exists when this is called.
                NameSignature(m_Doc, m_Name, m_Contact)
                ' box is the stamp's place on the page; the appearance's own space starts at (0, 0).
                Dim rect As New XRect(0, 0, box.Width, box.Height)
                If m_Image IsNot Nothing Then gfx.DrawImage(m_Image, rect)
                ' The font size follows the box: a quarter of its height, clamped to the range 4
                ' to 10. Example: a 60-point box gives 10, a 24-point box 6 and a 12-point box 4.
                Dim font As New XFont("Helvetica", Math.Max(4, Math.Min(10, rect.Height / 4)))
                ' y grows downwards in XGraphics, so the first line's baseline sits one font
                ' height below the top and each later line one height lower. Lines are split on
                ' line feeds, matching the vbLf in the default text.
                Dim y As Double = rect.Y + font.GetHeight()
                For Each line In If(m_Text = "", New String() {}, m_Text.Split(ChrW(10)))
                    gfx.DrawString(line, font, XBrushes.Black, rect.X + 2, y)
                    y += font.GetHeight()
                Next
                ' The green check mark is drawn in the right part of the box, with h the box
                ' height: from (right - 0.5h, 0.5h) down to (right - 0.35h, 0.7h) and up to (right
                ' - 0.1h, 0.2h). The pen is h/20 wide and at least 1.
                If m_Mark Then
                    Dim pen As New XPen(XColors.Green, Math.Max(1, rect.Height / 20))
                    gfx.DrawLines(pen, New XPoint() {New XPoint(rect.Right - rect.Height * 0.5, rect.Y + rect.Height * 0.5),
                        New XPoint(rect.Right - rect.Height * 0.35, rect.Y + rect.Height * 0.7), New XPoint(rect.Right - rect.Height * 0.1, rect.Y + rect.Height * 0.2)})
                End If
            End Sub
        End Class

        ''' <summary>Gives the signature dictionary PDFsharp is building the signer's name (/Name), for
        ''' which PDFsharp has no option, and the contact information (/ContactInfo), which PDFsharp
        ''' takes as an option but does not write.</summary>
        Private Shared Sub NameSignature(ByVal doc As PdfDocument, ByVal name As String, ByVal contact As String)
            ' Every PdfSignature2 among the document's objects gets the name; /ContactInfo is
            ' written only when non-empty. Running it again writes the same values.
            For Each o In doc.Internals.GetAllObjects()
                If TypeOf o Is PdfSharp.Pdf.Signatures.PdfSignature2 Then
                    CType(o, PdfDictionary).Elements.SetString("/Name", name)
                    If Not String.IsNullOrEmpty(contact) Then CType(o, PdfDictionary).Elements.SetString("/ContactInfo", contact)
                End If
            Next
        End Sub

        ''' <summary>The signer PDFsharp is given. With no appearance handler PDFsharp asks it for the
        ''' certificate name once the signature dictionary exists: it then gives that the signer's name (/Name)
        ''' and contact information (/ContactInfo).</summary>
        Private NotInheritable Class NamedSigner
            Implements PdfSharp.Pdf.Signatures.IDigitalSigner

            Private ReadOnly m_Signer As PdfSharp.Pdf.Signatures.IDigitalSigner
            Private ReadOnly m_Doc As PdfDocument
            Private ReadOnly m_Name As String
            Private ReadOnly m_Contact As String

            Friend Sub New(ByVal signer As PdfSharp.Pdf.Signatures.IDigitalSigner, ByVal doc As PdfDocument, ByVal name As String, ByVal contact As String)
                m_Signer = signer
                m_Doc = doc
                m_Name = name
                m_Contact = contact
            End Sub

            Public ReadOnly Property CertificateName As String Implements PdfSharp.Pdf.Signatures.IDigitalSigner.CertificateName
                Get
                    ' Reading CertificateName is the moment the name and contact go into the
                    ' signature dictionary, before the wrapped signer's own name is returned.
                    NameSignature(m_Doc, m_Name, m_Contact)
                    Return m_Signer.CertificateName
                End Get
            End Property

            Public Function GetSignatureSizeAsync() As Threading.Tasks.Task(Of Integer) Implements PdfSharp.Pdf.Signatures.IDigitalSigner.GetSignatureSizeAsync
                ' Size and signature bytes come straight from the wrapped signer.
                Return m_Signer.GetSignatureSizeAsync()
            End Function

            Public Function GetSignatureAsync(ByVal stream As Stream) As Threading.Tasks.Task(Of Byte()) Implements PdfSharp.Pdf.Signatures.IDigitalSigner.GetSignatureAsync
                Return m_Signer.GetSignatureAsync(stream)
            End Function
        End Class

        ''' <summary>The signature fields that hold a signature value.</summary>
        Private Function SignatureFields() As List(Of PdfDictionary)
            Dim list As New List(Of PdfDictionary)
            For Each f In Fields()
                ' Only /Sig fields whose inherited /V is a dictionary count, so empty signature
                ' fields are left out, and GetSignatureInfos' Index counts signed fields in Fields
                ' order.
                If ItemText(Inherited(f, "/FT")) = "Sig" AndAlso TypeOf Inherited(f, "/V") Is PdfDictionary Then list.Add(f)
            Next
            Return list
        End Function

        Friend Function GetSignatureCount(ByRef Count As Integer) As GdPictureStatus
            If m_Doc Is Nothing Then Return GdPictureStatus.GenericError
            Count = SignatureFields().Count
            Return GdPictureStatus.OK
        End Function

        ''' <summary>
        ''' The properties of signature Index and the check of it: DocumentValid when the PKCS#7
        ''' data verifies over the signed byte ranges of the loaded file, CertificateValid when the
        ''' signer's certificate chain builds and is in its validity period.
        ''' </summary>
        Friend Function GetSignatureInfos(ByVal Index As Integer, ByRef Name As String, ByRef Reason As String, ByRef Location As String, ByRef ContactInfo As String, ByRef SignDate As String, ByRef StampLeft As Single, ByRef StampTop As Single, ByRef StampWidth As Single, ByRef StampHeight As Single, ByRef StampPage As Integer, ByRef SigType As SignatureType, ByRef DocumentValid As Boolean, ByRef CertificateValid As Boolean, ByRef FriendlyName As String, ByRef Issuer As String, ByRef NotBefore As Date, ByRef NotAfter As Date, ByRef Subject As String, ByRef Version As Integer, ByRef SigningTime As Date) As GdPictureStatus
            Dim list = SignatureFields()
            If Index < 0 OrElse Index >= list.Count Then Return GdPictureStatus.InvalidParameter
            Dim f = list(Index)
            ' The cast matches what SignatureFields checked: /V is a dictionary for every field it
            ' returns.
            Dim v = CType(Inherited(f, "/V"), PdfDictionary)
            Name = v.Elements.GetString("/Name")
            Reason = v.Elements.GetString("/Reason")
            Location = v.Elements.GetString("/Location")
            ContactInfo = v.Elements.GetString("/ContactInfo")
            ' SignDate is the /M string as stored, in PDF date form; SigningTime starts as its
            ' parsed value, or Date.MinValue when /M is missing.
            SignDate = v.Elements.GetString("/M")
            ' The time is the dictionary's /M unless the CMS data has a signing-time attribute (PDFsharp writes none).
            SigningTime = v.Elements.GetDateTime("/M", Date.MinValue)
            ' /SubFilter decides SigType, and both detached forms map to PKCS7Detached.
            Select Case v.Elements.GetName("/SubFilter")
                Case "/adbe.pkcs7.detached", "/ETSI.CAdES.detached" : SigType = SignatureType.SignatureTypePKCS7Detached
                Case "/adbe.pkcs7.sha1" : SigType = SignatureType.SignatureTypePKCS7SHA1
                Case "/adbe.x509.rsa_sha1" : SigType = SignatureType.SignatureTypeX509RSASHA1
                Case Else : SigType = SignatureType.SignatureTypeUnknown
            End Select
            Dim w = Widgets(f)(0)
            StampPage = WidgetPage(w)
            ' When the first widget is on no page, StampPage is 0 and the four stamp outputs are
            ' not assigned.
            If StampPage > 0 Then
                Dim page = m_Doc.Pages(StampPage - 1)
                Dim r = w.Elements.GetRectangle("/Rect")
                StampLeft = ToUserX(r.X1, page)
                StampTop = ToUserY(r.Y2, page)
                ' Width and height are divided by UnitFactor, while the corners go through ToUserX
                ' and ToUserY.
                StampWidth = CSng(r.Width / UnitFactor())
                StampHeight = CSng(r.Height / UnitFactor())
            End If
            ' The signed bytes are those of the file as loaded: the signature's byte ranges.
            DocumentValid = False
            CertificateValid = False
            Try
                ' Any failure from here on, a missing /Contents included, goes to the catch and
                ' leaves DocumentValid and CertificateValid False; outputs already set keep their
                ' values.
                Dim contents = TryCast(Deref(v.Elements("/Contents")), PdfString)
                Dim ranges = v.Elements.GetArray("/ByteRange")
                Dim raw(contents.Value.Length - 1) As Byte
                For k As Integer = 0 To raw.Length - 1
                    ' Each character of the string value is taken as one byte, its low 8 bits,
                    ' rebuilding the raw signature bytes.
                    raw(k) = CByte(AscW(contents.Value(k)) And 255)
                Next
                Dim cms As New Pkcs.SignedCms()
                ' This first decode has no content and serves only to read the signer's
                ' certificate and signed attributes.
                cms.Decode(TrimDer(raw))
                ' Only the first signer is examined.
                Dim cert As X509Certificate2 = cms.SignerInfos(0).Certificate
                If cert IsNot Nothing Then
                    FriendlyName = cert.FriendlyName
                    If FriendlyName = "" Then FriendlyName = cert.GetNameInfo(X509NameType.SimpleName, False)
                    Issuer = cert.Issuer
                    NotBefore = cert.NotBefore
                    NotAfter = cert.NotAfter
                    Subject = cert.Subject
                    Version = cert.Version
                    Dim chain As New X509Chain()
                    ' Revocation is not checked, so the chain only has to build; the validity
                    ' period is then tested against the local clock.
                    chain.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck
                    CertificateValid = chain.Build(cert) AndAlso Date.Now >= cert.NotBefore AndAlso Date.Now <= cert.NotAfter
                End If
                For Each attr In cms.SignerInfos(0).SignedAttributes
                    ' 1.2.840.113549.1.9.5 is the PKCS#9 signing-time attribute; when present, it
                    ' replaces the time taken from /M.
                    If attr.Oid.Value = "1.2.840.113549.1.9.5" Then
                        SigningTime = CType(New Pkcs.Pkcs9SigningTime(attr.Values(0).RawData).SigningTime, Date)
                    End If
                Next
                ' Without exactly four /ByteRange numbers, or without the loaded file's bytes, the
                ' document is not checked and DocumentValid stays False.
                If ranges IsNot Nothing AndAlso ranges.Elements.Count = 4 AndAlso m_OriginalBytes IsNot Nothing Then
                    Dim signed As New MemoryStream()
                    ' /ByteRange is [start1 length1 start2 length2], the two pieces around
                    ' /Contents. Example: [0 1200 9394 606] joins bytes 0..1199 and 9394..9999. A
                    ' piece that would run past the loaded bytes is left out.
                    For k As Integer = 0 To 3 Step 2
                        Dim start As Integer = ranges.Elements.GetInteger(k), len As Integer = ranges.Elements.GetInteger(k + 1)
                        If start + len <= m_OriginalBytes.Length Then signed.Write(m_OriginalBytes, start, len)
                    Next
                    ' The detached SignedCms gets the joined bytes as its content, so
                    ' CheckSignature verifies over exactly those bytes. True checks the signature
                    ' alone and leaves certificate trust to CertificateValid.
                    Dim check As New Pkcs.SignedCms(New Pkcs.ContentInfo(signed.ToArray()), True)
                    check.Decode(TrimDer(raw))
                    check.CheckSignature(True)
                    ' Reached only when CheckSignature throws nothing.
                    DocumentValid = True
                End If
            Catch ex As Exception
                ' A signature that does not decode or verify is reported as not valid.
            End Try
            Return GdPictureStatus.OK
        End Function

        ''' <summary>The DER object at the start of the zero-padded /Contents.</summary>
        Private Shared Function TrimDer(ByVal raw As Byte()) As Byte()
            ' Data shorter than 4 bytes, or not starting with the DER SEQUENCE tag 0x30, is
            ' returned unchanged.
            If raw.Length < 4 OrElse raw(0) <> &H30 Then Return raw
            Dim len As Integer, hdr As Integer
            If raw(1) < &H80 Then
                ' Short form: the second byte is the length. Example: 30 45 gives len 69, hdr 2
                ' and a total of 71 bytes.
                len = raw(1) : hdr = 2
            Else
                ' Long form: the low 7 bits say how many length bytes follow. Example: 30 82 01 F4
                ' gives n = 2, len = 0x01F4 = 500, hdr = 4 and a total of 504 bytes.
                Dim n As Integer = raw(1) And &H7F
                len = 0
                For i As Integer = 0 To n - 1
                    len = (len << 8) Or raw(2 + i)
                Next
                hdr = 2 + n
            End If
            ' total is capped at raw.Length, and anything after the DER object, such as the zero
            ' padding of /Contents, is dropped.
            Dim total As Integer = Math.Min(raw.Length, hdr + len)
            Dim result(total - 1) As Byte
            Array.Copy(raw, result, total)
            Return result
        End Function

#End Region

#Region "Fonts of the document"

        ''' <summary>The distinct font dictionaries used by the pages, in page order.</summary>
        Private Function DocumentFonts() As List(Of PdfDictionary)
            Dim list As New List(Of PdfDictionary)
            If m_Doc Is Nothing Then Return list
            Commit()
            For i As Integer = 0 To m_Doc.PageCount - 1
                ' Only each page's own /Resources /Font is read.
                Dim res = m_Doc.Pages(i).Elements.GetDictionary("/Resources")
                Dim fonts = If(res IsNot Nothing, res.Elements.GetDictionary("/Font"), Nothing)
                If fonts Is Nothing Then Continue For
                For Each k In fonts.Elements.Keys
                    Dim fd = TryCast(Deref(fonts.Elements(k)), PdfDictionary)
                    ' Contains keeps a font dictionary that several pages share from being listed
                    ' twice. Order is first use by page, then key order within the page.
                    If fd IsNot Nothing AndAlso Not list.Contains(fd) Then list.Add(fd)
                Next
            Next
            Return list
        End Function

        Friend Function GetFontsCount() As Integer
            Return DocumentFonts().Count
        End Function

        ''' <summary>The base font name of font Index, counted from 1 (a subset prefix is dropped).</summary>
        Friend Function GetFontName(ByVal Index As Integer) As String
            Dim list = DocumentFonts()
            ' Counts from 1, unlike GetFontType and GetFontEncoding, which count from 0; an
            ' out-of-range index gives "".
            If Index < 1 OrElse Index > list.Count Then Return ""
            Dim n As String = list(Index - 1).Elements.GetName("/BaseFont").TrimStart("/"c)
            ' A subset name has six letters and a plus before the real name: "ABCDEF+Arial" has
            ' "+" at index 6 and becomes "Arial". Names of 7 characters or fewer are kept whole.
            If n.Length > 7 AndAlso n(6) = "+"c Then n = n.Substring(7)
            Return n
        End Function

        ''' <summary>The font type (Type1, TrueType, Type0...) of font Index, counted from 0.</summary>
        Friend Function GetFontType(ByVal Index As Integer) As String
            Dim list = DocumentFonts()
            If Index < 0 OrElse Index >= list.Count Then Return ""
            Return list(Index).Elements.GetName("/Subtype").TrimStart("/"c)
        End Function

        Friend Function GetFontEncoding(ByVal Index As Integer) As String
            Dim list = DocumentFonts()
            If Index < 0 OrElse Index >= list.Count Then Return ""
            ' /Encoding is either a name, returned without its slash (e.g. "WinAnsiEncoding"), or
            ' a dictionary whose /BaseEncoding is returned the same way; anything else gives "".
            Dim e = Deref(list(Index).Elements("/Encoding"))
            If TypeOf e Is PdfName Then Return CType(e, PdfName).Value.TrimStart("/"c)
            If TypeOf e Is PdfDictionary Then Return CType(e, PdfDictionary).Elements.GetName("/BaseEncoding").TrimStart("/"c)
            Return ""
        End Function

#End Region

    End Class

End Namespace
