Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.Content
Imports PdfSharp.Pdf.Content.Objects

Namespace Internal.PDF

    ''' <summary>Rendering, text and page content, read through PDFium from the committed document.</summary>
    Partial Friend Class CTorreZoPDF

        ''' <summary>
        ''' Pixel offsets into the full rendered page. RenderInto passes them negated to PDFium, so
        ''' the bitmap's top-left corner shows the page pixel at (m_OffsetX, m_OffsetY) at the
        ''' chosen resolution. They persist across calls until they are set again.
        ''' </summary>
        Private m_OffsetX As Integer
        Private m_OffsetY As Integer
        ''' <summary>
        ''' Only the values 2 and 3 change anything, through RenderFlags. Any other value renders
        ''' for the screen, in colour.
        ''' </summary>
        Private m_RenderDev As Integer
        ''' <summary>
        ''' Written between the fields of each word line in GetText. It defaults to a tab.
        ''' </summary>
        Private m_FieldDelimiter As String = vbTab

#Region "PDFium page access"

        ''' <summary>Runs work on the PDFium page (and its text page) of the current page.</summary>
        Private Function WithPage(Of T)(ByVal work As Func(Of IntPtr, IntPtr, T), ByVal failValue As T, Optional ByVal needText As Boolean = False) As T
            ' Each call loads the page afresh and closes it again, so no PDFium handle outlives
            ' the call. The work delegate must not return or keep either pointer, because both are
            ' closed in the Finally before the caller sees the result.
            If CurrentPage() Is Nothing Then Return failValue
            Dim pd = Pdfium()
            If pd Is Nothing Then Return failValue
            ' All PDFium calls go through one shared lock. Loading, working and closing happen as
            ' one unit. SyncLock is re-entrant on the same thread, so nested WithPage calls from
            ' work on that thread do not deadlock.
            SyncLock PdfiumNative.SyncRoot
                ' m_CurPage is 1-based, and PDFium's page index is 0-based. Page 1 loads index 0.
                Dim page As IntPtr = PdfiumNative.FPDF_LoadPage(pd.Handle, m_CurPage - 1)
                If page = IntPtr.Zero Then Return failValue
                Dim text As IntPtr = IntPtr.Zero
                Try
                    ' The text page is loaded only when a caller asks for it. Otherwise tx stays
                    ' IntPtr.Zero, and text-reading work checks for that and returns its empty
                    ' value.
                    If needText Then text = PdfiumNative.FPDFText_LoadPage(page)
                    Return work(page, text)
                Finally
                    ' The text page is closed before the page it was loaded from.
                    If text <> IntPtr.Zero Then PdfiumNative.FPDFText_ClosePage(text)
                    PdfiumNative.FPDF_ClosePage(page)
                End Try
            End SyncLock
        End Function

        ''' <summary>An entry of the document information as the committed file holds it; PDFsharp's
        ''' own copy of /ModDate is the time it opened the file.</summary>
        Private Function MetaText(ByVal tag As String) As String
            Dim pd = Pdfium()
            If pd Is Nothing Then Return ""
            SyncLock PdfiumNative.SyncRoot
                ' This is the usual two-call size query. Passing Nothing with length 0 returns the
                ' byte count the value needs, and the second call fills a buffer of that size.
                Dim n As Integer = CInt(PdfiumNative.FPDF_GetMetaText(pd.Handle, tag, Nothing, 0))
                ' The buffer is at least one byte, so the array bound never becomes -1 when the
                ' query returns 0.
                Dim buf(Math.Max(n, 1) - 1) As Byte
                PdfiumNative.FPDF_GetMetaText(pd.Handle, tag, buf, CULng(buf.Length))
                ' The bytes are UTF-16, so the character count is half the byte count. For
                ' example, 12 bytes give 6 UTF-16 units.
                Return PdfiumNative.FromWide(buf, n \ 2)
            End SyncLock
        End Function

#End Region

#Region "Rendering"

        ''' <summary>
        ''' Only the field is stored here. It takes effect at the next RasterizeToBitmap or
        ''' RasterizeToGraphics.
        ''' </summary>
        Friend Sub SetOffsetX(ByVal OffsetX As Integer)
            m_OffsetX = OffsetX
        End Sub

        Friend Sub SetOffsetY(ByVal OffsetY As Integer)
            m_OffsetY = OffsetY
        End Sub

        ''' <summary>The destination device (PdfRasterDestinationDev): 2 printer, 3 printer in grey.</summary>
        Friend Sub SetRenderingMode(ByVal Mode As Integer)
            m_RenderDev = Mode
        End Sub

        ''' <summary>
        ''' The form-field flag is added only when asked for. Mode 2 adds the printing flag, and
        ''' mode 3 adds both printing and greyscale.
        ''' </summary>
        Private Function RenderFlags(ByVal formFields As Boolean) As Integer
            Dim flags As Integer = 0
            If formFields Then flags = flags Or PdfiumNative.FPDF_ANNOT
            If m_RenderDev = 2 OrElse m_RenderDev = 3 Then flags = flags Or PdfiumNative.FPDF_PRINTING
            If m_RenderDev = 3 Then flags = flags Or PdfiumNative.FPDF_GRAYSCALE
            Return flags
        End Function

        ''' <summary>
        ''' Renders the current page into a 32-bit bitmap of Width x Height pixels (the page at
        ''' Resolution dpi, turned by Rotation degrees clockwise on top of its own rotation),
        ''' shifted by the offsets. The background is white, or transparent with KeepTransparency.
        ''' </summary>
        Friend Function RasterizeToBitmap(ByVal Resolution As Single, ByVal Bitmap As Bitmap, ByVal Width As Integer, ByVal Height As Integer, ByVal Rotation As Integer, ByVal RenderFormFields As Boolean, ByVal KeepTransparency As Boolean) As GdPictureStatus
            ' Zero or negative sizes and resolutions are rejected before any bitmap memory is
            ' locked.
            If Bitmap Is Nothing OrElse Width <= 0 OrElse Height <= 0 OrElse Resolution <= 0 Then Return GdPictureStatus.InvalidParameter
            If CurrentPage() Is Nothing Then Return GdPictureStatus.GenericError
            Dim pf = Bitmap.PixelFormat
            ' Only 32-bit layouts are accepted, because PDFium writes four bytes (BGRA) a pixel
            ' straight into the locked bits.
            If pf <> Imaging.PixelFormat.Format32bppArgb AndAlso pf <> Imaging.PixelFormat.Format32bppPArgb AndAlso pf <> Imaging.PixelFormat.Format32bppRgb Then Return GdPictureStatus.InvalidParameter
            ' The area is clipped to the bitmap. For example, Width 1000 on an 800-pixel-wide
            ' bitmap renders 800 columns. Pixels beyond w and h keep their old contents.
            Dim w As Integer = Math.Min(Width, Bitmap.Width), h As Integer = Math.Min(Height, Bitmap.Height)
            Dim bd = Bitmap.LockBits(New Rectangle(0, 0, w, h), Imaging.ImageLockMode.ReadWrite, pf)
            Try
                Dim ok As Boolean = RenderInto(bd.Scan0, bd.Stride, w, h, Resolution, Rotation, RenderFormFields, KeepTransparency)
                If Not ok Then Return GdPictureStatus.PdfRenderingPageError
                ' For the premultiplied format, the colour channels are scaled by alpha after
                ' rendering. With an opaque white background every alpha is 255, so this step only
                ' matters when KeepTransparency is set.
                If KeepTransparency AndAlso pf = Imaging.PixelFormat.Format32bppPArgb Then Premultiply(bd.Scan0, bd.Stride, w, h)
            Finally
                ' Unlocking sits in the Finally, so the bitmap is released on both the failure
                ' return and the success path.
                Bitmap.UnlockBits(bd)
            End Try
            Return GdPictureStatus.OK
        End Function

        Private Function RenderInto(ByVal scan0 As IntPtr, ByVal stride As Integer, ByVal w As Integer, ByVal h As Integer, ByVal res As Single, ByVal rotation As Integer, ByVal formFields As Boolean, ByVal transparent As Boolean) As Boolean
            Dim page = CurrentPage()
            Dim box = VisibleBox(page)
            ' The page's own rotation plus the extra turn is folded into 0..359, even for negative
            ' input. For example, /Rotate 90 with Rotation -180 gives ((90 - 180) Mod 360 + 360)
            ' Mod 360 = 270.
            Dim totalRot As Integer = ((NormalRotation(page) + rotation) Mod 360 + 360) Mod 360
            ' The full page size in pixels at this resolution, after rotation.
            Dim pw As Integer = CInt(Math.Round(box.Width * res / 72.0))
            Dim ph As Integer = CInt(Math.Round(box.Height * res / 72.0))
            ' A quarter turn swaps the axes, so the 1275 by 1650 page above becomes 1650 by 1275.
            If totalRot Mod 180 <> 0 Then
                Dim t As Integer = pw : pw = ph : ph = t
            End If
            Dim flags As Integer = RenderFlags(formFields)
            ' Only the extra turn goes to PDFium, as its rotate code 0 to 3. PDFium applies the
            ' page's own rotation itself, and totalRot is used only to size the page. For example,
            ' -90 becomes 270 and then code 3. Non-multiples of 90 truncate, so 45 gives code 0.
            Dim extra As Integer = (((rotation Mod 360) + 360) Mod 360) \ 90
            Return WithPage(Function(pg As IntPtr, tx As IntPtr)
                                ' The PDFium bitmap wraps the locked GDI+ memory with its stride,
                                ' so rendering writes directly into the caller's Bitmap without a
                                ' copy.
                                Dim fb As IntPtr = PdfiumNative.FPDFBitmap_CreateEx(w, h, PdfiumNative.FPDFBitmap_BGRA, scan0, stride)
                                If fb = IntPtr.Zero Then Return False
                                ' The window is cleared first: 0 is fully transparent, and
                                ' FFFFFFFF is opaque white.
                                PdfiumNative.FPDFBitmap_FillRect(fb, 0, 0, w, h, If(transparent, 0UI, &HFFFFFFFFUI))
                                ' A negative start position places the page so that the offset
                                ' pixel lands at (0, 0) of the window. Anything outside the w by h
                                ' area is cut off.
                                PdfiumNative.FPDF_RenderPageBitmap(fb, pg, -m_OffsetX, -m_OffsetY, pw, ph, extra, flags)
                                ' Form fields are drawn in a second pass over the same bitmap,
                                ' with the same placement and flags, so they line up with the
                                ' page.
                                If formFields Then PdfiumNative.DrawFormFields(m_Pdfium.Handle, pg, fb, -m_OffsetX, -m_OffsetY, pw, ph, extra, flags)
                                ' Only the wrapper is destroyed here. The pixels stay in the
                                ' locked Bitmap, which RasterizeToBitmap unlocks afterwards.
                                PdfiumNative.FPDFBitmap_Destroy(fb)
                                Return True
                            End Function, False)
        End Function

        ''' <summary>
        ''' Each row is copied to a managed buffer, scaled, and written back whole. The buffer is
        ''' sized to the stride, so any padding bytes are copied back unchanged.
        ''' </summary>
        Private Shared Sub Premultiply(ByVal scan0 As IntPtr, ByVal stride As Integer, ByVal w As Integer, ByVal h As Integer)
            Dim row(stride - 1) As Byte
            For y As Integer = 0 To h - 1
                Dim p As New IntPtr(scan0.ToInt64() + CLng(y) * stride)
                Marshal.Copy(p, row, 0, stride)
                For x As Integer = 0 To w - 1
                    Dim a As Integer = row(x * 4 + 3)
                    ' Opaque pixels are already correct and are skipped.
                    If a < 255 Then
                        ' Integer division rounds down. For example, B = 200 with alpha 128 gives
                        ' 200 * 128 \ 255 = 100.
                        row(x * 4) = CByte(row(x * 4) * a \ 255)
                        row(x * 4 + 1) = CByte(row(x * 4 + 1) * a \ 255)
                        row(x * 4 + 2) = CByte(row(x * 4 + 2) * a \ 255)
                    End If
                Next
                Marshal.Copy(row, 0, p, stride)
            Next
        End Sub

        ''' <summary>Renders the current page at Resolution dpi and draws it at the origin of the
        ''' Graphics at its physical size.</summary>
        Friend Function RasterizeToGraphics(ByVal Resolution As Single, ByVal Graphics As Graphics, ByVal Rotation As Integer, ByVal RenderFormFields As Boolean) As GdPictureStatus
            If Graphics Is Nothing OrElse Resolution <= 0 Then Return GdPictureStatus.InvalidParameter
            Dim page = CurrentPage()
            If page Is Nothing Then Return GdPictureStatus.GenericError
            Dim box = VisibleBox(page)
            Dim totalRot As Integer = ((NormalRotation(page) + Rotation) Mod 360 + 360) Mod 360
            ' The bitmap is at least one pixel each way, so a tiny box or a low resolution still
            ' yields a valid Bitmap.
            Dim w As Integer = Math.Max(1, CInt(Math.Round(box.Width * Resolution / 72.0)))
            Dim h As Integer = Math.Max(1, CInt(Math.Round(box.Height * Resolution / 72.0)))
            If totalRot Mod 180 <> 0 Then
                Dim t As Integer = w : w = h : h = t
            End If
            Using bmp As New Bitmap(w, h, Imaging.PixelFormat.Format32bppArgb)
                ' Transparency is off, so the page sits on opaque white. The offsets set through
                ' SetOffsetX and SetOffsetY still shift the page inside this bitmap.
                Dim st = RasterizeToBitmap(Resolution, bmp, w, h, Rotation, RenderFormFields, False)
                If st <> GdPictureStatus.OK Then Return st
                ' Sized in inches: libgdiplus draws an image a pixel a page unit, whatever its dpi.
                Dim unit As GraphicsUnit = Graphics.PageUnit
                Graphics.PageUnit = GraphicsUnit.Inch
                ' Pixels over dpi give inches. For example, 1275 pixels at 150 dpi draw 8.5 inches
                ' wide.
                Graphics.DrawImage(bmp, New RectangleF(0, 0, w / Resolution, h / Resolution))
                Graphics.PageUnit = unit
            End Using
            Return GdPictureStatus.OK
        End Function

#End Region

#Region "Text"

        Friend Sub SetFieldDelimiter(ByVal Delimiter As String)
            ' Nothing is stored as an empty string, so GetText can append the delimiter without a
            ' null check.
            m_FieldDelimiter = If(Delimiter, "")
        End Sub

        Private Shared Function AllText(ByVal tx As IntPtr) As String
            Dim n As Integer = PdfiumNative.FPDFText_CountChars(tx)
            If n <= 0 Then Return ""
            ' The buffer holds n UTF-16 units plus one for a terminator, at two bytes each.
            Dim buf((n + 1) * 2 - 1) As Byte
            ' got is the count PDFium reports as written, and it decides how much of the buffer
            ' FromWide reads.
            Dim got As Integer = PdfiumNative.FPDFText_GetText(tx, 0, n, buf)
            Return PdfiumNative.FromWide(buf, got)
        End Function

        ''' <summary>
        ''' Text of the current page inside the rectangle given in points from the top-left corner
        ''' of the page; all four values -1 give the whole page.
        ''' </summary>
        Friend Function GetTextArea(ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As String
            Dim page = CurrentPage()
            If page Is Nothing Then Return ""
            ' The whole-page shortcut applies only when all four values are exactly -1. Any other
            ' mix is used as a real rectangle.
            Dim whole As Boolean = (Left = -1 AndAlso Top = -1 AndAlso Width = -1 AndAlso Height = -1)
            ' The height is read through its own WithPage call before the main one. It is 0 if the
            ' page cannot be loaded.
            Dim ph As Double = PagePointHeight()
            Return WithPage(Function(pg As IntPtr, tx As IntPtr) As String
                                If tx = IntPtr.Zero Then Return ""
                                If whole Then Return AllText(tx)
                                Dim l As Double = Left, r As Double = Left + Width
                                ' PDFium measures y upward from the bottom, so top-based values
                                ' are flipped. On a 792-point page, Top 100 and Height 50 give t =
                                ' 692 and b = 642.
                                Dim t As Double = ph - Top, b As Double = ph - (Top + Height)
                                ' The first call, with no buffer, returns how many characters the
                                ' rectangle holds. The second call fills a buffer sized for those
                                ' plus a terminator.
                                Dim n As Integer = PdfiumNative.FPDFText_GetBoundedText(tx, l, t, r, b, Nothing, 0)
                                If n <= 0 Then Return ""
                                Dim buf((n + 1) * 2 - 1) As Byte
                                Dim got As Integer = PdfiumNative.FPDFText_GetBoundedText(tx, l, t, r, b, buf, n)
                                Return PdfiumNative.FromWide(buf, got)
                            End Function, "", True)
        End Function

        ''' <summary>Height of the current page as PDFium lays it out (rotation applied), in points.</summary>
        Private Function PagePointHeight() As Double
            ' This is the height after the page's rotation, which is the frame PDFium uses for
            ' text boxes.
            Return WithPage(Function(pg As IntPtr, tx As IntPtr) CDbl(PdfiumNative.FPDF_GetPageHeightF(pg)), 0.0)
        End Function

        ''' <summary>
        ''' The words of the current page, one a line: the word, then its left, top, right and
        ''' bottom (points from the top-left corner), separated by the field delimiter.
        ''' </summary>
        Friend Function GetText() As String
            If CurrentPage() Is Nothing Then Return ""
            ' The delimiter is copied into a local so the lambda builds every line with one value.
            Dim sep As String = m_FieldDelimiter
            Return WithPage(Function(pg As IntPtr, tx As IntPtr) As String
                                If tx = IntPtr.Zero Then Return ""
                                Dim ph As Double = PdfiumNative.FPDF_GetPageHeightF(pg)
                                Dim n As Integer = PdfiumNative.FPDFText_CountChars(tx)
                                Dim sb As New System.Text.StringBuilder()
                                Dim word As New System.Text.StringBuilder()
                                Dim l, r, b, t As Double
                                Dim wl, wr, wb, wt As Double
                                ' flush writes the pending word and its box as one CRLF-terminated
                                ' line, then empties it. With nothing pending it writes nothing,
                                ' so runs of spaces produce no empty lines.
                                Dim flush = Sub()
                                                If word.Length > 0 Then
                                                    sb.Append(word.ToString()).Append(sep)
                                                    ' Y values are flipped to top-based. On a 792-point
                                                    ' page, a word with top 700 and bottom 688 is
                                                    ' written as top 92 and bottom 104.
                                                    sb.Append(Fmt(wl)).Append(sep).Append(Fmt(ph - wt)).Append(sep).Append(Fmt(wr)).Append(sep).Append(Fmt(ph - wb)).Append(vbCrLf)
                                                    word.Clear()
                                                End If
                                            End Sub
                                For i As Integer = 0 To n - 1
                                    ' Only the low 16 bits of the reported code point become the
                                    ' Char.
                                    Dim ch As Char = ChrW(CInt(PdfiumNative.FPDFText_GetUnicode(tx, i) And &HFFFFUI))
                                    ' Whitespace and NUL both end a word. Neither is kept or given
                                    ' a box.
                                    If Char.IsWhiteSpace(ch) OrElse AscW(ch) = 0 Then
                                        flush()
                                        Continue For
                                    End If
                                    PdfiumNative.FPDFText_GetCharBox(tx, i, l, r, b, t)
                                    If word.Length = 0 Then
                                        ' The first character sets the word's box, and later
                                        ' characters widen it to the union of all their boxes.
                                        wl = l : wr = r : wb = b : wt = t
                                    Else
                                        wl = Math.Min(wl, l) : wr = Math.Max(wr, r) : wb = Math.Min(wb, b) : wt = Math.Max(wt, t)
                                    End If
                                    word.Append(ch)
                                Next
                                ' This writes the last word, which has no whitespace after it.
                                flush()
                                Return sb.ToString()
                            End Function, "", True)
        End Function

        Private Shared Function Fmt(ByVal v As Double) As String
            ' Up to two decimals, always with a dot. For example, 100 becomes "100" and 72.5
            ' becomes "72.5".
            Return v.ToString("0.##", Globalization.CultureInfo.InvariantCulture)
        End Function

        Friend Function HasText() As Boolean
            Return WithPage(Function(pg As IntPtr, tx As IntPtr) As Boolean
                                If tx = IntPtr.Zero Then Return False
                                ' The page counts as having text only if something other than
                                ' whitespace remains.
                                Return AllText(tx).Trim().Length > 0
                            End Function, False, True)
        End Function

        ''' <summary>True when the page draws vector paths or shadings.</summary>
        Friend Function HasShape() As Boolean
            Return WithPage(Function(pg As IntPtr, tx As IntPtr) As Boolean
                                ' Only the page's top-level objects are examined, each by its own
                                ' type. The contents of nested objects are not walked.
                                Dim n As Integer = PdfiumNative.FPDFPage_CountObjects(pg)
                                For i As Integer = 0 To n - 1
                                    Dim t As Integer = PdfiumNative.FPDFPageObj_GetType(PdfiumNative.FPDFPage_GetObject(pg, i))
                                    If t = PdfiumNative.FPDF_PAGEOBJ_PATH OrElse t = PdfiumNative.FPDF_PAGEOBJ_SHADING Then Return True
                                Next
                                Return False
                            End Function, False)
        End Function

        ''' <summary>
        ''' Finds the Occurrence-th (1-based) match of Text on the current page. The rectangle of
        ''' the match is in points from the top-left corner; Index is its first character.
        ''' </summary>
        Friend Function FindText(ByVal Text As String, ByVal CaseSensitive As Boolean, ByVal WholeWords As Boolean, ByRef Left As Single, ByRef Top As Single, ByRef Width As Single, ByRef Height As Single, ByVal Occurrence As Integer, ByRef Index As Integer) As Boolean
            ' Empty search text or an occurrence below 1 returns False at once, and the ByRef
            ' outputs keep their incoming values.
            If String.IsNullOrEmpty(Text) OrElse Occurrence < 1 Then Return False
            Dim flags As Integer = If(CaseSensitive, PdfiumNative.FPDF_MATCHCASE, 0) Or If(WholeWords, PdfiumNative.FPDF_MATCHWHOLEWORD, 0)
            Dim found As Double() = WithPage(Function(pg As IntPtr, tx As IntPtr) As Double()
                                                 If tx = IntPtr.Zero Then Return Nothing
                                                 Dim ph As Double = PdfiumNative.FPDF_GetPageHeightF(pg)
                                                 ' The search starts at character 0. WideZ supplies
                                                 ' the text in the wide form PDFium's search expects.
                                                 Dim h As IntPtr = PdfiumNative.FPDFText_FindStart(tx, PdfiumNative.WideZ(Text), flags, 0)
                                                 If h = IntPtr.Zero Then Return Nothing
                                                 Try
                                                     ' Each FindNext advances one match, so Occurrence 3
                                                     ' makes three calls and stops on the third match. If
                                                     ' there are fewer matches, Nothing is returned.
                                                     For k As Integer = 1 To Occurrence
                                                         If PdfiumNative.FPDFText_FindNext(h) = 0 Then Return Nothing
                                                     Next
                                                     Dim start As Integer = PdfiumNative.FPDFText_GetSchResultIndex(h)
                                                     Dim count As Integer = PdfiumNative.FPDFText_GetSchCount(h)
                                                     Dim l, r, b, t As Double
                                                     ' The bounds start inverted, so the first character
                                                     ' box that PDFium returns replaces them.
                                                     Dim ml As Double = Double.MaxValue, mr As Double = Double.MinValue, mb As Double = Double.MaxValue, mt As Double = Double.MinValue
                                                     For i As Integer = start To start + count - 1
                                                         If PdfiumNative.FPDFText_GetCharBox(tx, i, l, r, b, t) <> 0 Then
                                                             ml = Math.Min(ml, l) : mr = Math.Max(mr, r) : mb = Math.Min(mb, b) : mt = Math.Max(mt, t)
                                                         End If
                                                     Next
                                                     ' If no character in the match returned a box, the
                                                     ' minimum is still above the maximum and the match
                                                     ' is treated as not found.
                                                     If ml > mr Then Return Nothing
                                                     ' The five values are left, top from the top edge,
                                                     ' width, height and the match's first character
                                                     ' index. The index travels as a Double and is
                                                     ' converted back to Integer below.
                                                     Return New Double() {ml, ph - mt, mr - ml, mt - mb, start}
                                                 Finally
                                                     ' The search handle is closed in the Finally,
                                                     ' whichever return path is taken, and before
                                                     ' WithPage closes the text page it belongs to.
                                                     PdfiumNative.FPDFText_FindClose(h)
                                                 End Try
                                             End Function, Nothing, True)
            If found Is Nothing Then Return False
            Left = CSng(found(0)) : Top = CSng(found(1)) : Width = CSng(found(2)) : Height = CSng(found(3))
            Index = CInt(found(4))
            Return True
        End Function

#End Region

#Region "Page images"

        ''' <summary>The image XObjects that the current page draws, in drawing order.</summary>
        Private Function PageImageNames() As List(Of String)
            Dim names As New List(Of String)
            Dim page = CurrentPage()
            If page Is Nothing Then Return names
            ' Commit runs first, and the page is fetched again after it. The content parsed below
            ' is then the committed page's, not the earlier reference.
            Commit()
            page = CurrentPage()
            Dim xobj = PageXObjects(page)
            If xobj Is Nothing Then Return names
            Try
                ' Every Do that names an image adds an entry, so an image drawn twice is listed
                ' twice. Forms are not opened, so images drawn inside them are not listed.
                For Each op In Operators(ContentReader.ReadContent(page))
                    If op.Name = "Do" AndAlso op.Operands.Count > 0 Then
                        Dim cn = TryCast(op.Operands(0), CName)
                        If cn Is Nothing Then Continue For
                        Dim d = TryCast(Deref(xobj.Elements(cn.Name)), PdfDictionary)
                        ' Names are stored without the leading slash. PageImageDict adds it back
                        ' when looking them up.
                        If d IsNot Nothing AndAlso d.Elements.GetName("/Subtype") = "/Image" Then names.Add(cn.Name.TrimStart("/"c))
                    End If
                Next
            Catch
            End Try
            Return names
        End Function

        Private Shared Iterator Function Operators(ByVal seq As CSequence) As IEnumerable(Of COperator)
            ' Nested sequences are walked depth-first in place, so operators come out in the order
            ' they appear in the content.
            For Each o In seq
                Dim op = TryCast(o, COperator)
                If op IsNot Nothing Then Yield op
                Dim inner = TryCast(o, CSequence)
                If inner IsNot Nothing Then
                    For Each op2 In Operators(inner)
                        Yield op2
                    Next
                End If
            Next
        End Function

        Private Function PageImageDict(ByVal Index As Integer) As PdfDictionary
            Dim names = PageImageNames()
            ' This index counts Do operators from PageImageNames. It is not PDFium's object order,
            ' which WithImageObject uses.
            If Index < 0 OrElse Index >= names.Count Then Return Nothing
            Return TryCast(Deref(PageXObjects(CurrentPage()).Elements("/" & names(Index))), PdfDictionary)
        End Function

        ''' <summary>The Index-th image object of the page in PDFium.</summary>
        Private Function WithImageObject(Of T)(ByVal Index As Integer, ByVal work As Func(Of IntPtr, IntPtr, T), ByVal failValue As T) As T
            ' The Index-th image is the Index-th image-typed object among the page's top-level
            ' objects in PDFium's order, counting from 0. The work delegate receives that object
            ' in place of a text page.
            Return WithPage(Function(pg As IntPtr, tx As IntPtr) As T
                                Dim n As Integer = PdfiumNative.FPDFPage_CountObjects(pg)
                                Dim k As Integer = 0
                                For i As Integer = 0 To n - 1
                                    Dim o As IntPtr = PdfiumNative.FPDFPage_GetObject(pg, i)
                                    If PdfiumNative.FPDFPageObj_GetType(o) = PdfiumNative.FPDF_PAGEOBJ_IMAGE Then
                                        ' k counts only image objects. For example, with objects
                                        ' path, image, text, image, Index 1 selects the fourth
                                        ' object.
                                        If k = Index Then Return work(pg, o)
                                        k += 1
                                    End If
                                Next
                                ' An index past the last image, or a negative index, falls through
                                ' to failValue.
                                Return failValue
                            End Function, failValue)
        End Function

        Friend Function GetImageCount() As Integer
            Return WithPage(Function(pg As IntPtr, tx As IntPtr) As Integer
                                Dim n As Integer = PdfiumNative.FPDFPage_CountObjects(pg)
                                Dim k As Integer = 0
                                For i As Integer = 0 To n - 1
                                    ' This counts the same objects WithImageObject indexes, so
                                    ' valid indexes for those methods run from 0 to this count
                                    ' minus 1.
                                    If PdfiumNative.FPDFPageObj_GetType(PdfiumNative.FPDFPage_GetObject(pg, i)) = PdfiumNative.FPDF_PAGEOBJ_IMAGE Then k += 1
                                Next
                                Return k
                            End Function, 0)
        End Function

        Friend Function GetImageResName(ByVal Index As Integer) As String
            ' The name list comes from Do operators, so its length can differ from GetImageCount.
            Dim names = PageImageNames()
            If Index < 0 OrElse Index >= names.Count Then Return ""
            Return names(Index)
        End Function

        ''' <summary>
        ''' Corners of the image on the page in the current unit, measured from the top-left
        ''' corner: (X0, Y0) top-left, (X1, Y1) top-right, (X2, Y2) bottom-left of the image.
        ''' </summary>
        Friend Function GetImageCoordinates(ByVal Index As Integer, ByRef X0 As Single, ByRef Y0 As Single, ByRef X1 As Single, ByRef Y1 As Single, ByRef X2 As Single, ByRef Y2 As Single) As Boolean
            Dim m As Double() = WithImageObject(Index, Function(pg As IntPtr, o As IntPtr) As Double()
                                                           Dim fm As New PdfiumNative.FS_MATRIX
                                                           If PdfiumNative.FPDFPageObj_GetMatrix(o, fm) = 0 Then Return Nothing
                                                           ' The page height rides along as the seventh
                                                           ' element, so the flip below uses the same page that
                                                           ' was loaded.
                                                           Return New Double() {fm.a, fm.b, fm.c, fm.d, fm.e, fm.f, PdfiumNative.FPDF_GetPageHeightF(pg)}
                                                       End Function, Nothing)
            If m Is Nothing Then Return False
            ' The matrix maps the image's unit square: (0,0) goes to (e,f), the bottom-left
            ' corner, and (0,1) goes to (c+e, d+f), the top-left corner. Y is flipped against the
            ' page height, and every value is divided by UnitFactor.
            Dim u As Double = UnitFactor(), ph As Double = m(6)
            ' For example, with a=200, d=100, b=c=0, e=50, f=600 and height 792, X0=50, Y0=92,
            ' X1=250, Y1=92, X2=50 and Y2=192, before division by the unit factor.
            X0 = CSng((m(2) + m(4)) / u) : Y0 = CSng((ph - (m(3) + m(5))) / u)
            X1 = CSng((m(0) + m(2) + m(4)) / u) : Y1 = CSng((ph - (m(1) + m(3) + m(5))) / u)
            X2 = CSng(m(4) / u) : Y2 = CSng((ph - m(5)) / u)
            Return True
        End Function

        ''' <summary>True when a clipping path cuts the image (its bounds reach past the visible page).</summary>
        Friend Function GetImageCropState(ByVal Index As Integer) As Boolean
            Return WithImageObject(Index, Function(pg As IntPtr, o As IntPtr) As Boolean
                                              Dim l, b, r, t As Single
                                              If PdfiumNative.FPDFPageObj_GetBounds(o, l, b, r, t) = 0 Then Return False
                                              Dim pw As Single = PdfiumNative.FPDF_GetPageWidthF(pg), ph As Single = PdfiumNative.FPDF_GetPageHeightF(pg)
                                              ' A half-point tolerance stops rounding at the page
                                              ' edges from counting as a cut. A missing image or
                                              ' unavailable bounds give False.
                                              Return l < -0.5F OrElse b < -0.5F OrElse r > pw + 0.5F OrElse t > ph + 0.5F
                                          End Function, False)
        End Function

        ''' <summary>
        ''' The result is Nothing both when no image has this index and when PDFium cannot give
        ''' metadata. Callers cannot tell the two cases apart.
        ''' </summary>
        Private Function ImageMetadata(ByVal Index As Integer) As PdfiumNative.FPDF_IMAGEOBJ_METADATA?
            Return WithImageObject(Of PdfiumNative.FPDF_IMAGEOBJ_METADATA?)(Index, Function(pg As IntPtr, o As IntPtr)
                                                                                    Dim md As New PdfiumNative.FPDF_IMAGEOBJ_METADATA
                                                                                    If PdfiumNative.FPDFImageObj_GetImageMetadata(o, pg, md) = 0 Then Return Nothing
                                                                                    Return md
                                                                                End Function, Nothing)
        End Function

        Friend Function GetImageResolution(ByVal Index As Integer, ByRef ResX As Single, ByRef ResY As Single) As GdPictureStatus
            Dim md = ImageMetadata(Index)
            If Not md.HasValue Then Return GdPictureStatus.InvalidParameter
            ResX = md.Value.horizontal_dpi
            ResY = md.Value.vertical_dpi
            Return GdPictureStatus.OK
        End Function

        ''' <summary>
        ''' The codes are PDFium's colour-space values. DeviceRGB (2), CalRGB (5) and Lab (6) give 3
        ''' components, DeviceCMYK (3) gives 4, and ICCBased (7) is derived from bits per pixel, so
        ''' 24 bits gives 3. Everything else counts as 1.
        ''' </summary>
        Private Shared Function Components(ByVal md As PdfiumNative.FPDF_IMAGEOBJ_METADATA) As Integer
            Select Case md.colorspace
                Case 2, 5, 6 : Return 3
                Case 3 : Return 4
                Case 7 : Return Math.Max(1, CInt(md.bits_per_pixel) \ 8)
                Case Else : Return 1
            End Select
        End Function

        Friend Function GetImageNumComponents(ByVal Index As Integer, ByRef ComponentCount As Integer) As GdPictureStatus
            Dim md = ImageMetadata(Index)
            If Not md.HasValue Then Return GdPictureStatus.InvalidParameter
            ComponentCount = Components(md.Value)
            Return GdPictureStatus.OK
        End Function

        Friend Function GetImageBitsPerComponent(ByVal Index As Integer, ByRef Bits As Integer) As GdPictureStatus
            Dim md = ImageMetadata(Index)
            If Not md.HasValue Then Return GdPictureStatus.InvalidParameter
            ' Bits per component is bits per pixel divided by the component count. For example,
            ' 24-bit RGB gives 8 and 32-bit CMYK gives 32 \ 4 = 8. The divisor is kept at 1 or
            ' more.
            Bits = CInt(md.Value.bits_per_pixel) \ Math.Max(1, Components(md.Value))
            Return GdPictureStatus.OK
        End Function

        Friend Function GetImageFilters(ByVal Index As Integer, ByRef Filters() As String) As GdPictureStatus
            Dim d = PageImageDict(Index)
            If d Is Nothing Then Return GdPictureStatus.InvalidParameter
            Dim list As New List(Of String)
            ' /Filter may be one name or an array of names. If it is missing, the result is an
            ' empty array, still with status OK.
            Dim f = Deref(d.Elements("/Filter"))
            If TypeOf f Is PdfName Then
                list.Add(CType(f, PdfName).Value.TrimStart("/"c))
            ElseIf TypeOf f Is PdfArray Then
                For Each it In CType(f, PdfArray).Elements
                    list.Add(Deref(it).ToString().TrimStart("/"c))
                Next
            End If
            Filters = list.ToArray()
            Return GdPictureStatus.OK
        End Function

        Friend Function GetImageMaskMode(ByVal Index As Integer, ByRef MaskType As PdfImageMaskType) As GdPictureStatus
            Dim d = PageImageDict(Index)
            If d Is Nothing Then Return GdPictureStatus.InvalidParameter
            ' The checks run in this order, so a stencil mask wins over everything and /SMask wins
            ' over /Mask. A /Mask array means colour-key masking, and any other /Mask value counts
            ' as an explicit mask.
            If d.Elements.GetBoolean("/ImageMask") Then
                MaskType = PdfImageMaskType.MaskTypeStencil
            ElseIf d.Elements.ContainsKey("/SMask") Then
                MaskType = PdfImageMaskType.MaskTypeSoft
            ElseIf TypeOf Deref(d.Elements("/Mask")) Is PdfArray Then
                MaskType = PdfImageMaskType.MaskTypeColorKey
            ElseIf d.Elements.ContainsKey("/Mask") Then
                MaskType = PdfImageMaskType.MaskTypeExplicit
            Else
                MaskType = PdfImageMaskType.MaskTypeNone
            End If
            Return GdPictureStatus.OK
        End Function

        ''' <summary>
        ''' The decoded pixels of the Index-th image of the page: grey images as 8-bit indexed
        ''' with a grey palette (ARGB bytes), colour ones as 32-bit BGRx or BGRA rows.
        ''' </summary>
        Friend Function GetImage(ByVal Index As Integer, ByRef PixelFormat As Imaging.PixelFormat, ByRef Bits() As Byte, ByRef Width As Integer, ByRef Height As Integer, ByRef Stride As Integer, ByRef ColorCount As Integer, ByRef Palette() As Byte) As GdPictureStatus
            Dim result = WithImageObject(Of Object())(Index, Function(pg As IntPtr, o As IntPtr) As Object()
                                                                 ' The decoded bitmap is copied into managed memory
                                                                 ' and then destroyed in the Finally, so nothing from
                                                                 ' PDFium outlives the call.
                                                                 Dim fb As IntPtr = PdfiumNative.FPDFImageObj_GetBitmap(o)
                                                                 If fb = IntPtr.Zero Then Return Nothing
                                                                 Try
                                                                     Dim w As Integer = PdfiumNative.FPDFBitmap_GetWidth(fb), h As Integer = PdfiumNative.FPDFBitmap_GetHeight(fb)
                                                                     Dim s As Integer = PdfiumNative.FPDFBitmap_GetStride(fb), fmt As Integer = PdfiumNative.FPDFBitmap_GetFormat(fb)
                                                                     ' Stride times height copies each row with its
                                                                     ' padding. Case 2 below is the only case that
                                                                     ' removes the padding.
                                                                     Dim data(s * h - 1) As Byte
                                                                     Marshal.Copy(PdfiumNative.FPDFBitmap_GetBuffer(fb), data, 0, data.Length)
                                                                     Return New Object() {w, h, s, fmt, data}
                                                                 Finally
                                                                     PdfiumNative.FPDFBitmap_Destroy(fb)
                                                                 End Try
                                                             End Function, Nothing)
            If result Is Nothing Then Return GdPictureStatus.GenericError
            Width = CInt(result(0)) : Height = CInt(result(1)) : Stride = CInt(result(2))
            Bits = CType(result(4), Byte())
            Palette = Nothing
            ColorCount = 0
            ' The codes are PDFium's bitmap formats: 1 grey, 2 BGR, 3 BGRx and 4 BGRA. Anything
            ' else is reported as 32-bit ARGB.
            Select Case CInt(result(3))
                Case 1
                    PixelFormat = Imaging.PixelFormat.Format8bppIndexed
                    ColorCount = 256
                    ReDim Palette(1023)
                    For i As Integer = 0 To 255
                        ' Each palette entry is four bytes: alpha 255, then the same grey level in
                        ' all three colour bytes. Entry i is therefore the grey level i.
                        Palette(i * 4) = 255 : Palette(i * 4 + 1) = CByte(i) : Palette(i * 4 + 2) = CByte(i) : Palette(i * 4 + 3) = CByte(i)
                    Next
                Case 2
                    ' BGR rows are widened to BGRx: libgdiplus keeps 24-bit images four bytes a
                    ' pixel, so a 32-bit image takes these rows as they are.
                    Dim wide(Width * 4 * Height - 1) As Byte
                    For y As Integer = 0 To Height - 1
                        For x As Integer = 0 To Width - 1
                            ' Row padding is dropped here. For example, with width 3 and stride
                            ' 12, pixel (2, 1) is read from byte 18 and written at byte (3 + 2) *
                            ' 4 = 20.
                            Dim src As Integer = y * Stride + x * 3, dst As Integer = (y * Width + x) * 4
                            wide(dst) = Bits(src) : wide(dst + 1) = Bits(src + 1) : wide(dst + 2) = Bits(src + 2) : wide(dst + 3) = 255
                        Next
                    Next
                    Bits = wide
                    ' The new rows have no padding, so the stride is exactly four bytes a pixel.
                    Stride = Width * 4
                    PixelFormat = Imaging.PixelFormat.Format32bppRgb
                Case 3 : PixelFormat = Imaging.PixelFormat.Format32bppRgb
                Case Else : PixelFormat = Imaging.PixelFormat.Format32bppArgb
            End Select
            Return GdPictureStatus.OK
        End Function

#End Region

    End Class

End Namespace
