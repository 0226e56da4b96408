Option Strict Off
Option Explicit On

Imports System.Text
Imports System.Windows.Forms
Imports GdPictureStatus = TorreZo.GdPictureStatus

''' <summary>
''' The viewer tests share one collection: the WinForms controls run one test at a time on a window
''' of their own (under Xvfb).
''' </summary>
<CollectionDefinition("Viewer", DisableParallelization:=True)>
Public Class ViewerCollection
End Class

''' <summary>
''' A GdViewer whose protected mouse entry points a test can drive like a user.
''' </summary>
Friend Class TestViewer
    Inherits GdViewer

    Friend Sub Mouse(ByVal down As Boolean, ByVal button As MouseButtons, ByVal x As Integer, ByVal y As Integer)
        Dim e As New MouseEventArgs(button, 1, x, y, 0)
        If down Then OnMouseDown(e) Else OnMouseUp(e)
        Application.DoEvents()
    End Sub

    Friend Sub MouseMoveTo(ByVal button As MouseButtons, ByVal x As Integer, ByVal y As Integer)
        OnMouseMove(New MouseEventArgs(button, 0, x, y, 0))
        Application.DoEvents()
    End Sub

    ''' <summary>The event of a double-click, which comes after its second press.</summary>
    Friend Sub DoubleClicked()
        OnDoubleClick(EventArgs.Empty)
        Application.DoEvents()
    End Sub

    ''' <summary>A press, moves in steps and a release: a drag with the given button.</summary>
    Friend Sub Drag(ByVal button As MouseButtons, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer)
        MouseMoveTo(MouseButtons.None, x1, y1)
        Mouse(True, button, x1, y1)
        For i As Integer = 1 To 4
            MouseMoveTo(button, x1 + (x2 - x1) * i \ 4, y1 + (y2 - y1) * i \ 4)
        Next
        Mouse(False, button, x2, y2)
    End Sub
End Class

''' <summary>
''' A form holding a viewer, shown on the Xvfb display, plus the test documents it writes.
''' </summary>
Friend NotInheritable Class ViewerHost
    Implements IDisposable

    Friend ReadOnly Form As New Form()
    Friend ReadOnly Viewer As New TestViewer()
    Friend ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "viewertests_" & Guid.NewGuid().ToString("N"))

    Friend Sub New()
        Directory.CreateDirectory(Dir)
        Form.ClientSize = New System.Drawing.Size(500, 400)
        Viewer.Dock = DockStyle.Fill
        Form.Controls.Add(Viewer)
        Form.Show()
        Application.DoEvents()
    End Sub

    ''' <summary>Adds a control on the left of the viewer.</summary>
    Friend Sub AddLeft(ByVal c As Control, ByVal width As Integer)
        c.Dock = DockStyle.Left
        c.Width = width
        Form.Controls.Add(c)
        Application.DoEvents()
    End Sub

    ''' <summary>Opens a file in the viewer through the code behind the licence check.</summary>
    Friend Sub Open(ByVal file As String)
        Assert.Equal(GdPictureStatus.OK, Viewer.DisplayFromFile_Internal(file, "", False))
        Application.DoEvents()
    End Sub

    Friend Sub Dispose() Implements IDisposable.Dispose
        Form.Close()
        Form.Dispose()
        Try
            Directory.Delete(Dir, True)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Writes a PDF of the given pages (612 x 792 pt), page i with a blue bar of i * 100 pt and an
    ''' outline entry "Chapter i" that goes to it; with sections, "Chapter 1" holds "Section 1.k"
    ''' going to page k + 1.
    ''' </summary>
    Friend Function MakePdf(ByVal name As String, ByVal pages As Integer, Optional ByVal sections As Boolean = False) As String
        Dim objs As New List(Of String)
        Dim add = Function(s As String) As Integer
                      objs.Add(s)
                      Return objs.Count
                  End Function
        Dim catalog = add(Nothing), pagesObj = add(Nothing), outlines = add(Nothing)
        Dim font = add("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>")
        Dim pageIds As New List(Of Integer)
        For i As Integer = 1 To pages
            Dim text = "BT /F1 48 Tf 72 700 Td (Page " & i & ") Tj ET 0 0 1 rg 72 300 " & (i * 100) & " 200 re f"
            Dim c = add("<< /Length " & text.Length & " >>" & vbLf & "stream" & vbLf & text & vbLf & "endstream")
            pageIds.Add(add("<< /Type /Page /Parent " & pagesObj & " 0 R /MediaBox [0 0 612 792] /Resources << /Font << /F1 " & font & " 0 R >> >> /Contents " & c & " 0 R >>"))
        Next
        Dim first = objs.Count + 1, subs = If(sections, pages - 1, 0)
        For i As Integer = 0 To pages - 1
            Dim links = If(i > 0, " /Prev " & (first + i - 1) & " 0 R", "") & If(i < pages - 1, " /Next " & (first + i + 1) & " 0 R", "") &
                        If(i = 0 AndAlso subs > 0, " /First " & (first + pages) & " 0 R /Last " & (first + pages + subs - 1) & " 0 R /Count " & subs, "")
            add("<< /Title (Chapter " & (i + 1) & ") /Parent " & outlines & " 0 R" & links & " /Dest [" & pageIds(i) & " 0 R /XYZ 0 792 0] >>")
        Next
        For k As Integer = 1 To subs
            Dim links = If(k > 1, " /Prev " & (first + pages + k - 2) & " 0 R", "") & If(k < subs, " /Next " & (first + pages + k) & " 0 R", "")
            add("<< /Title (Section 1." & k & ") /Parent " & first & " 0 R" & links & " /Dest [" & pageIds(k) & " 0 R /XYZ 0 792 0] >>")
        Next
        objs(outlines - 1) = "<< /Type /Outlines /First " & first & " 0 R /Last " & (first + pages - 1) & " 0 R /Count " & pages & " >>"
        objs(pagesObj - 1) = "<< /Type /Pages /Kids [" & String.Join(" ", pageIds.ConvertAll(Function(id) id & " 0 R")) & "] /Count " & pages & " >>"
        objs(catalog - 1) = "<< /Type /Catalog /Pages " & pagesObj & " 0 R /Outlines " & outlines & " 0 R >>"
        Dim sb As New StringBuilder("%PDF-1.4" & vbLf)
        Dim offsets As New List(Of Integer)
        For i As Integer = 0 To objs.Count - 1
            offsets.Add(sb.Length)
            sb.Append((i + 1) & " 0 obj" & vbLf & objs(i) & vbLf & "endobj" & vbLf)
        Next
        Dim xref = sb.Length
        sb.Append("xref" & vbLf & "0 " & (objs.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For Each o In offsets
            sb.Append(o.ToString("0000000000") & " 00000 n " & vbLf)
        Next
        sb.Append("trailer" & vbLf & "<< /Size " & (objs.Count + 1) & " /Root " & catalog & " 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
        Dim p As String = Path.Combine(Dir, name)
        File.WriteAllText(p, sb.ToString(), Encoding.ASCII)
        Return p
    End Function

    ''' <summary>A page picture: a plain colour with a black square at its top left.</summary>
    Friend Shared Function MakePage(ByVal width As Integer, ByVal height As Integer, ByVal back As Color) As Bitmap
        Dim bmp As New Bitmap(width, height, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(back)
            g.FillRectangle(Brushes.Black, 0, 0, width \ 4, height \ 4)
        End Using
        Return bmp
    End Function

    ''' <summary>Writes a picture file in the given format.</summary>
    Friend Function MakeImageFile(ByVal name As String, ByVal back As Color, ByVal format As ImageFormat) As String
        Dim p As String = Path.Combine(Dir, name)
        Using bmp = MakePage(300, 400, back)
            bmp.Save(p, format)
        End Using
        Return p
    End Function

    ''' <summary>
    ''' Writes a multipage TIFF (uncompressed 24-bit RGB, one strip per page), one page per colour.
    ''' </summary>
    Friend Function MakeTiff(ByVal name As String, ByVal ParamArray colors As Color()) As String
        Const W As Integer = 300, H As Integer = 400
        Dim p As String = Path.Combine(Dir, name)
        Using fs As New FileStream(p, FileMode.Create), bw As New BinaryWriter(fs)
            bw.Write(New Byte() {73, 73, 42, 0})
            bw.Write(8)
            For i As Integer = 0 To colors.Length - 1
                ' An IFD of 10 entries, then the bits-per-sample triple, then the pixels.
                Dim bps As Long = fs.Position + 2 + 10 * 12 + 4
                Dim pixels As Long = bps + 6
                Dim nextIfd As Long = If(i < colors.Length - 1, pixels + W * H * 3, 0)
                bw.Write(CShort(10))
                For Each e In New Integer()() {New Integer() {256, 3, 1, W}, New Integer() {257, 3, 1, H}, New Integer() {258, 3, 3, CInt(bps)},
                                               New Integer() {259, 3, 1, 1}, New Integer() {262, 3, 1, 2}, New Integer() {273, 4, 1, CInt(pixels)},
                                               New Integer() {277, 3, 1, 3}, New Integer() {278, 3, 1, H}, New Integer() {279, 4, 1, W * H * 3},
                                               New Integer() {284, 3, 1, 1}}
                    bw.Write(CShort(e(0))) : bw.Write(CShort(e(1))) : bw.Write(e(2))
                    If e(1) = 3 AndAlso e(2) = 1 Then
                        bw.Write(CShort(e(3))) : bw.Write(CShort(0))
                    Else
                        bw.Write(e(3))
                    End If
                Next
                bw.Write(CInt(nextIfd))
                bw.Write(New Byte() {8, 0, 8, 0, 8, 0})
                Using page = MakePage(W, H, colors(i))
                    For y As Integer = 0 To H - 1
                        For x As Integer = 0 To W - 1
                            Dim c As Color = page.GetPixel(x, y)
                            bw.Write(New Byte() {c.R, c.G, c.B})
                        Next
                    Next
                End Using
            Next
        End Using
        Return p
    End Function

    ''' <summary>The colour of a pixel of the image the viewer shows (its current page).</summary>
    Friend Function ShownPixel(ByVal x As Integer, ByVal y As Integer) As Color
        Dim c As Color
        Assert.Equal(GdPictureStatus.OK, GdPictureBitmapManager.GetPixelColor(Viewer.GetNativeImage(), x, y, c))
        Return c
    End Function
End Class
