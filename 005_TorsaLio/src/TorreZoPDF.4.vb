Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Runtime.InteropServices

Partial Public NotInheritable Class GdPicturePDF
    Implements IDisposable

    ''' <summary>
    ''' Creates text with an underline
    ''' </summary>
    ''' <param name="FontResName">Font resource name to use when drawing</param>
    ''' <param name="DstX">Physical x coordinate of the target page expressed in inches by default.</param>
    ''' <param name="DstY">Physical y coordinate of the target page expressed in inches by default.</param>
    ''' <param name="Text">text to draw</param>
    ''' <param name="LineColor">Color of the underline</param>
    ''' <param name="LineWidth">Width of the generated underline</param>
    ''' <returns>See TorreZoStatus enumeration.</returns>
    Public Function DrawTextUnderline(FontResName As String, DstX As Single, DstY As Single, Text As String, LineColor As Drawing.Color, LineWidth As Single) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' If the font cannot be selected, its status is returned, nothing is drawn and
                ' the underline state is left as it was.
                m_Stat = m_NativePDF.SelectFont(FontResName)
                If m_Stat = TorreZoStatus.OK Then
                    ' Style, width and colour are set before DrawText because the text is
                    ' underlined from the current underline state of the native document.
                    m_NativePDF.SetUnderlineStyle(Internal.PDF.PDFTextUnderlineStyle.TextUnderlineSingle)
                    m_NativePDF.SetUnderlineWidth(LineWidth)
                    ' Only R, G and B are passed, as values from 0 to 255, and the alpha of
                    ' LineColor is not used. The annotation methods instead scale their
                    ' colours to 0.0 to 1.0.
                    m_NativePDF.SetUnderlineColor(LineColor.R, LineColor.G, LineColor.B)
                    m_Stat = m_NativePDF.DrawText(DstX, DstY, Text)
                    ' Reset even when DrawText failed, so later text on this document is not
                    ' underlined. Width and colour stay as set here until changed.
                    m_NativePDF.SetUnderlineStyle(Internal.PDF.PDFTextUnderlineStyle.TextUnderlineNone)
                End If
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Draws text with a given angle
    ''' </summary>
    ''' <param name="FontResName">Font resource name to use when drawing</param>
    ''' <param name="DstX">Physical x coordinate of the target page expressed in inches by default.</param>
    ''' <param name="DstY">Physical y coordinate of the target page expressed in inches by default.</param>
    ''' <param name="Text">text to draw</param>
    ''' <param name="Angle">Specifies the angle of the text</param>
    ''' <returns>See TorreZoStatus enumeration.</returns>
    Public Function DrawRotatedText(FontResName As String, DstX As Single, DstY As Single, Text As String, Angle As Single) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.SelectFont(FontResName)
                If m_Stat = TorreZoStatus.OK Then
                    ' The native call takes the angle before the text, unlike the parameter
                    ' order of this method.
                    m_Stat = m_NativePDF.DrawRotatedText(DstX, DstY, Angle, Text)
                End If
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <overloads>Public Function GetTextWidth(string FontResName, single TextSize, string Text) as single</overloads>
    ''' <summary>
    ''' Returns the width of a string
    ''' </summary>
    ''' <param name="FontResName">Font resource name</param>
    ''' <param name="TextSize">Font size</param>
    ''' <param name="Text">String for which the length will be computed</param>
    ''' <returns>The length of the string expressed in inches</returns>
    Public Function GetTextWidth(FontResName As String, TextSize As Single, Text As String) As Single
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.SelectFont(FontResName)
                If m_Stat = TorreZoStatus.OK Then
                    GetTextWidth = m_NativePDF.GetTextWidth(Text, TextSize, FontResName)
                    ' Leaves at once so the width is not overwritten by the status assignment
                    ' below. On this path m_Stat is the OK left by SelectFont.
                    Exit Function
                End If
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        ' On every failure path the numeric value of the status code is returned in place of a
        ' width, converted to Single.
        GetTextWidth = m_Stat
    End Function

    ''' <overloads>Public Function GetTextHeight(string FontResName, single TextSize) as single</overloads>
    ''' <summary>
    ''' Computes the vertical bounds for a Font resource and a given size.
    ''' </summary>
    ''' <param name="FontResName">Font resource name</param>
    ''' <param name="TextSize">Font size</param>
    ''' <returns>Value expressed in inches</returns>
    Public Function GetTextHeight(FontResName As String, TextSize As Single) As Single
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = m_NativePDF.SelectFont(FontResName)
                If m_Stat = TorreZoStatus.OK Then
                    GetTextHeight = m_NativePDF.GetTextHeight(TextSize, FontResName)
                    ' Leaves at once so the height is not overwritten by the status assignment
                    ' below.
                    Exit Function
                End If
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        ' On every failure path the numeric value of the status code is returned in place of a
        ' height, converted to Single.
        GetTextHeight = m_Stat
    End Function

    ''' <overloads>Public Function DrawPage(TorreZoPDF SrcPDF, integer SrcPage, single DstX, single DstY, single DstWidth, single DstHeight) as TorreZoStatus</overloads>
    ''' <summary>
    ''' Copy an entire page onto the active page.
    ''' </summary>
    ''' <param name="SrcPDF">the source PDF document.</param>
    ''' <param name="SrcPage">the index of the source PDF page to draw</param>
    ''' <param name="DstX">Physical x coordinate of the target page expressed in inches by default.</param>
    ''' <param name="DstY">Physical y coordinate of the target upper-left corner expressed in inches by default. You should use a negative value if not used.</param>
    ''' <param name="DstWidth">Width of the region expressed in inches by default. You should use a negative value if you want to preserve the aspect ratio.</param>
    ''' <param name="DstHeight">Height of the region expressed in inches by default. You should use a negative value if you want to preserve the aspect ratio.</param>
    ''' <returns>See TorreZoStatus enumeration.</returns>
    Public Function DrawPage(SrcPDF As TorreZoPDF, SrcPage As Integer, DstX As Single, DstY As Single, DstWidth As Single, DstHeight As Single) As TorreZoStatus
        ' Both documents need a native document, and SrcPDF must not be Nothing once this
        ' instance has one. Because of AndAlso, the source is not examined when this instance
        ' has none.
        If HasNativePDF() AndAlso SrcPDF.HasNativePDF() Then
            ' If either document is encrypted, the same status is returned, with no sign of
            ' which one it was.
            If CheckEncryption() AndAlso SrcPDF.CheckEncryption() Then
                m_Stat = m_NativePDF.DrawPage(SrcPDF.GetNativePDF(), SrcPage, DstX, DstY, DstWidth, DstHeight)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <overloads>Public Function AddGraphicsPath(GraphicsPath path) as TorreZoStatus</overloads>
    ''' <summary>
    ''' Adds the path data from a GraphicsPath to the current graphic path.
    ''' </summary>
    ''' <param name="GraphicsPath">Represents a series of connected lines and curves. When this path is drawn, Graphics.DrawPath draws each of the connected lines and curves.</param>
    ''' <returns>See TorreZoStatus enumeration.</returns>
    Public Function AddGraphicsPath(GraphicsPath As GraphicsPath) As TorreZoStatus
        ' Of the path methods, only this one checks the licence itself. The others go straight
        ' to the document.
        If Not modUnlock.CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' The native result is not kept. On success m_Stat keeps whatever the previous
                ' call on this instance left in it, and that value is returned.
                m_NativePDF.AddGraphicsPath(GraphicsPath)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Begins a new path object at the specified coordinates.
    ''' </summary>
    ''' <param name="DstX">Physical x coordinate of the target page expressed in inches by default.</param>
    ''' <param name="DstY">Physical y coordinate of the target page expressed in inches by default.</param>
    ''' <returns>See TorreZoStatus enumeration.</returns>
    Public Function BeginPath(DstX As Single, DstY As Single) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' As in the other path calls, success leaves m_Stat unchanged, so the returned
                ' status is that of the previous call on this instance. AddLineToPath and the
                ' curve methods continue from the current point.
                m_NativePDF.BeginPath(DstX, DstY)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Closes the path.
    ''' </summary>
    ''' <returns>See TorreZoStatus enumeration.</returns>
    Public Function ClosePath() As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_NativePDF.ClosePath()
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Finishes the path.
    ''' </summary>
    ''' <returns>See TorreZoStatus enumeration.</returns>
    Public Function EndPath() As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_NativePDF.EndPath()
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Strokes the path.
    ''' </summary>
    ''' <returns>See TorreZoStatus enumeration.</returns>
    Public Function StrokePath() As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_NativePDF.StrokePath()
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Closes, fills, and strokes the current path.
    ''' </summary>
    ''' <returns>See TorreZoStatus enumeration.</returns>
    Public Function CloseAndFillAndStrokePath() As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_NativePDF.CloseAndFillAndStrokePath()
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Closes, fills, and strokes the current path with the even-odd rule.
    ''' </summary>
    ''' <returns>See TorreZoStatus enumeration.</returns>
    Public Function CloseAndFillAndStrokePathOdd() As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_NativePDF.CloseAndFillAndStrokePathOdd()
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Fills and strokes the current path.
    ''' </summary>
    ''' <returns>See TorreZoStatus enumeration.</returns>
    Public Function FillAndStrokePath() As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_NativePDF.FillAndStrokePath()
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Fills and strokes the current path with the even-odd rule.
    ''' </summary>
    ''' <returns>See TorreZoStatus enumeration.</returns>
    Public Function FillAndStrokePathOdd() As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_NativePDF.FillAndStrokePathOdd()
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Fills the current path.
    ''' </summary>
    ''' <returns>See TorreZoStatus enumeration.</returns>
    Public Function FillPath() As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_NativePDF.FillPath()
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Fills the current path with the even-odd rule.
    ''' </summary>
    ''' <returns>See TorreZoStatus enumeration.</returns>
    Public Function FillPathOdd() As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' Under the even-odd rule, a point counts as inside when a ray from it crosses
                ' the path an odd number of times. With two nested rectangles drawn in the
                ' same direction, the inner one becomes a hole under this rule but is filled
                ' under the nonzero winding rule. The same holds for the other Odd methods.
                m_NativePDF.FillPathOdd()
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Closes and strokes the path.
    ''' </summary>
    ''' <returns>See TorreZoStatus enumeration.</returns>
    Public Function CloseAndStrokePath() As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_NativePDF.CloseAndStrokePath()
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <overloads>Public Function AddLineToPath(single DstX, single DstY) as TorreZoStatus</overloads>
    ''' <summary>
    ''' Adds a line to the current path from the current point to the specified point.
    ''' </summary>
    ''' <param name="DstX">Physical x coordinate of the target page expressed in inches by default.</param>
    ''' <param name="DstY">Physical y coordinate of the target page expressed in inches by default.</param>
    ''' <returns>See TorreZoStatus enumeration.</returns>
    Public Function AddLineToPath(DstX As Single, DstY As Single) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_NativePDF.LineTo(DstX, DstY)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <overloads>Public Function AddCurveToPath3(single X1, single Y1, single X2, single Y2, single X3, single Y3) as TorreZoStatus</overloads>
    ''' <summary>
    ''' Adds a cubic Bezier curve to the path where the current point is the start point for the curve.
    ''' </summary>
    ''' <param name="X1">Physical x coordinate of the first control point expressed in inches by default.</param>
    ''' <param name="Y1">Physical y coordinate of the first control point expressed in inches by default.</param>
    ''' <param name="X2">Physical x coordinate of the second control point of the curve expressed in inches by default.</param>
    ''' <param name="Y2">Physical y coordinate of the second control point of the curve expressed in inches by default.</param>
    ''' <param name="X3">Physical x coordinate of the ending point of the curve expressed in inches by default.</param>
    ''' <param name="Y3">Physical y coordinate of the ending point of the curve expressed in inches by default.</param>
    ''' <returns>See TorreZoStatus enumeration.</returns>
    Public Function AddCurveToPath3(X1 As Single, Y1 As Single, X2 As Single, Y2 As Single, X3 As Single, Y3 As Single) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' The current point is the start of the curve, and both control points and the
                ' end point are passed.
                m_NativePDF.AddCurveToPath3(X1, Y1, X2, Y2, X3, Y3)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <overloads>Public Function AddCurveToPath2(single X2, single Y2, single X3, single Y3) as TorreZoStatus</overloads>
    ''' <summary>
    ''' Adds a cubic Bezier curve to the path. The ending point of the curve becomes the current point for the path.
    ''' </summary>
    ''' <param name="X2">Physical x coordinate of the second control point of the curve expressed in inches by default.</param>
    ''' <param name="Y2">Physical y coordinate of the second control point of the curve expressed in inches by default.</param>
    ''' <param name="X3">Physical x coordinate of the ending point of the curve expressed in inches by default.</param>
    ''' <param name="Y3">Physical y coordinate of the ending point of the curve expressed in inches by default.</param>
    ''' <returns>See TorreZoStatus enumeration.</returns>
    Public Function AddCurveToPath2(X2 As Single, Y2 As Single, X3 As Single, Y3 As Single) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' No first control point is passed, only the second control point and the end
                ' point.
                m_NativePDF.AddCurveToPath2(X2, Y2, X3, Y3)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <overloads>Public Function AddCurveToPath1(single X1, single Y1, single X3, single Y3) as TorreZoStatus</overloads>
    ''' <summary>
    ''' Adds a cubic Bezier curve to the path.
    ''' </summary>
    ''' <param name="X1">Physical x coordinate of the first control point expressed in inches by default.</param>
    ''' <param name="Y1">Physical y coordinate of the first control point expressed in inches by default.</param>
    ''' <param name="X3">Physical x coordinate of the ending point of the curve expressed in inches by default.</param>
    ''' <param name="Y3">Physical y coordinate of the ending point of the curve expressed in inches by default.</param>
    ''' <returns>See TorreZoStatus enumeration.</returns>
    Public Function AddCurveToPath1(X1 As Single, Y1 As Single, X3 As Single, Y3 As Single) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' No second control point is passed, only the first control point and the end
                ' point.
                m_NativePDF.AddCurveToPath1(X1, Y1, X3, Y3)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <overloads>Public Function Merge2Documents(string SrcDoc1, string SrcDoc2, string DstDoc) as TorreZoStatus</overloads>
    ''' <summary>
    ''' Merges two PDF documents into a third PDF document.
    ''' </summary>
    ''' <param name="SrcDoc1">Path to the first PDF file.</param>
    ''' <param name="SrcDoc2">Path to the second PDF file.</param>
    ''' <param name="DstDoc">Path to the resulting merged file.</param>
    ''' <returns>See TorreZoStatus enumeration.</returns>
    Public Function Merge2Documents(SrcDoc1 As String, SrcDoc2 As String, DstDoc As String) As TorreZoStatus
        If Not modUnlock.CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If

        Using doc1 As New TorreZoPDF()
            Using doc2 As New TorreZoPDF()
                Dim doc3 As TorreZoPDF = Nothing
                ' When the first file fails to load, the second is never opened, and the first
                ' file's status is the one returned. The load status is read back from the
                ' loaded document itself.
                doc1.LoadFromFile(SrcDoc1, False)
                m_Stat = doc1.GetStat()
                If m_Stat = TorreZoStatus.OK Then
                    doc2.LoadFromFile(SrcDoc2, False)
                    m_Stat = doc2.GetStat()
                    If m_Stat = TorreZoStatus.OK Then
                        ' This overload writes m_Stat of this instance, so the check below
                        ' sees a licence failure or a failed page clone. doc3 is Nothing only
                        ' after a licence failure, and then the status is not OK, so
                        ' SaveToFile is never reached with Nothing.
                        doc3 = Me.Merge2Documents(doc1, doc2)
                        ' The sources are closed only after the merge has returned, because
                        ' their pages are cloned out of them during the merge. doc2 is closed
                        ' first, inside the branch where it was loaded.
                        doc2.CloseDocument()
                    End If
                    doc1.CloseDocument()
                End If
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = doc3.SaveToFile(DstDoc)
                End If
                ' doc3 is closed whether saving succeeded or failed, and also after a partial
                ' merge. The Using blocks dispose doc1 and doc2 on every exit path, including
                ' exceptions.
                If doc3 IsNot Nothing Then
                    doc3.CloseDocument()
                End If
            End Using
        End Using
        Return m_Stat
    End Function

    ''' <summary>
    ''' Merges two PDF documents (streamed). 
    ''' </summary>
    ''' <param name="SrcDoc1">Stream from which to load the first PDF document.</param>
    ''' <param name="SrcDoc2">Stream from which to load the second PDF document.</param>
    ''' <param name="DstDoc">Stream into which the merged file will be saved.</param>
    ''' <returns>See TorreZoStatus enumeration.</returns>
    Public Function Merge2Documents(SrcDoc1 As Stream, SrcDoc2 As Stream, DstDoc As Stream) As TorreZoStatus
        If Not modUnlock.CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If

        Using doc1 As New TorreZoPDF()
            Using doc2 As New TorreZoPDF()
                Dim doc3 As TorreZoPDF = Nothing
                doc1.LoadFromStream(SrcDoc1)
                m_Stat = doc1.GetStat()
                If m_Stat = TorreZoStatus.OK Then
                    doc2.LoadFromStream(SrcDoc2)
                    m_Stat = doc2.GetStat()
                    If m_Stat = TorreZoStatus.OK Then
                        ' Same order and status rules as the file overload. The streams are
                        ' only read or written here and are not closed by this method.
                        doc3 = Me.Merge2Documents(doc1, doc2)
                        doc2.CloseDocument()
                    End If
                    doc1.CloseDocument()
                End If
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = doc3.SaveToStream(DstDoc)
                End If
                If doc3 IsNot Nothing Then
                    doc3.CloseDocument()
                End If
            End Using
        End Using
        Return m_Stat
    End Function

    ''' <summary>
    ''' Merges two PDF documents. 
    ''' </summary>
    ''' <param name="SrcDoc1">First PDF document.</param>
    ''' <param name="SrcDoc2">Second PDF document.</param>
    ''' <returns>A TorreZoPDF object if the operation is successful, or Nothing in the other case.</returns>
    Public Function Merge2Documents(SrcDoc1 As TorreZoPDF, SrcDoc2 As TorreZoPDF) As TorreZoPDF

        If Not modUnlock.CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return Nothing
        End If

        ' The merged document is created as PDF/A only when both sources report PDF/A, and a
        ' zero from either IsPDFA call counts as not PDF/A. For example, merging a PDF/A
        ' document with a plain one yields a plain PDF. Neither source is checked here for a
        ' native document or for encryption.
        Dim saveAsPDFA As Boolean = If(SrcDoc1.GetNativePDF().IsPDFA() = 0 OrElse SrcDoc2.GetNativePDF().IsPDFA() = 0, False, True)
        ' The returned document belongs to the caller, who closes it. It is returned even when
        ' a page clone fails, and then holds only the pages cloned so far. The caller reads
        ' the status of this instance to tell a full merge from a partial one.
        Dim doc3 As New TorreZoPDF()
        doc3.NewPDF(saveAsPDFA)
        ' Reset so that the clone loops start from a known status. The result travels back in
        ' m_Stat of this instance, not in doc3.
        m_Stat = TorreZoStatus.OK

        ' Add all pages from srcdoc1.
        For srcPage1 As Integer = 1 To SrcDoc1.GetPageCount()
            ' Pages are 1-based. After the first failed clone this loop still runs to its end
            ' but clones nothing more. The second loop does the same, so the failing status is
            ' kept. A source with zero pages adds nothing.
            If m_Stat = TorreZoStatus.OK Then
                m_Stat = doc3.ClonePage(SrcDoc1, srcPage1)
            End If
        Next srcPage1

        ' Add all pages from srcdoc2.
        For srcPage As Integer = 1 To SrcDoc2.GetPageCount()
            If m_Stat = TorreZoStatus.OK Then
                m_Stat = doc3.ClonePage(SrcDoc2, srcPage)
            End If
        Next srcPage
        Return doc3
    End Function

    ''' <overloads>Public Function MergeDocuments(string[] SrcDocPath, string DstDoc) as TorreZoStatus</overloads>
    ''' <summary>
    ''' Merges several PDF documents into a single one. A typical need is to merge scanned documents.
    ''' </summary>
    ''' <param name="SrcDocPath">Array of paths to source PDF documents.</param>
    ''' <param name="DstDoc">Path to the resulting merged file.</param>
    ''' <returns>See TorreZoStatus enumeration.</returns>
    Public Function MergeDocuments(SrcDocPath() As String, DstDoc As String) As TorreZoStatus
        If Not modUnlock.CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If

        ' SrcDocPath must not be Nothing. An empty array is answered with InvalidParameter,
        ' and no file is written.
        Dim numDocuments As Integer = SrcDocPath.Length
        Using doc3 As New TorreZoPDF()
            If numDocuments > 0 Then
                m_Stat = TorreZoStatus.OK

                Dim mem1 As Long = GC.GetTotalMemory(False)
                For doc As Integer = 0 To numDocuments - 1
                    ' After the first failure the remaining paths are skipped, including the
                    ' memory check. The failing status is returned without saving.
                    If m_Stat = TorreZoStatus.OK Then
                        Using doc1 As New TorreZoPDF()
                            ' Here the load status is taken from the return value, while the
                            ' two-file overload reads it afterwards through GetStat.
                            m_Stat = doc1.LoadFromFile(SrcDocPath(doc), False)
                            If m_Stat = TorreZoStatus.OK Then
                                ' Only the first file fixes the type of the result, and later
                                ' files are cloned into it whatever their own type. If the
                                ' first file fails to load, NewPDF is never called, and the
                                ' failing status stops the loop before any clone or save.
                                If doc = 0 Then
                                    ' Defines the type of result file PDF/A vs PDF to avoid to add a new page with different format type.
                                    doc3.NewPDF(If(doc1.GetNativePDF().IsPDFA() = 0, False, True))
                                End If
                                For srcPage As Integer = 1 To doc1.GetPageCount()
                                    If m_Stat = TorreZoStatus.OK Then
                                        m_Stat = doc3.ClonePage(doc1, srcPage)
                                    End If
                                Next srcPage
                            End If
                        End Using
                        ' Measured after the Using block has disposed doc1, so the memory of
                        ' the file just merged can be reclaimed by the collection below.
                        Dim mem2 As Long = GC.GetTotalMemory(False)
                        ' 64 * 1024 * 1024 is 67,108,864 bytes. When managed memory has grown
                        ' by more than that since the last baseline, a full collection is
                        ' forced and the baseline is taken again. A long list of large files
                        ' therefore triggers a collection about every 64 MiB of growth rather
                        ' than after every file. GetTotalMemory(False) only reads the current
                        ' figure and does not collect by itself.
                        If mem2 - mem1 > 64 * 1024 * 1024 Then
                            System.GC.Collect()
                            mem1 = GC.GetTotalMemory(False)
                        End If
                    End If
                Next doc
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = doc3.SaveToFile(DstDoc)
                End If

                ' Closed before the Using block disposes it. This document is only a working
                ' copy and is never handed to the caller.
                doc3.CloseDocument()
            Else
                m_Stat = TorreZoStatus.InvalidParameter
            End If
        End Using
        Return m_Stat
    End Function

    ''' <summary>
    ''' Merges several PDF documents into a single one. A typical need is to merge scanned documents.
    ''' </summary>
    ''' <param name="SrcDoc">Array of TorreZoPDF objects to be merged.</param>
    ''' <returns>A TorreZoPDF object that includes the merged documents if the operation is successful, or Nothing in the other case.</returns>
    Public Function MergeDocuments(SrcDoc() As TorreZoPDF) As TorreZoPDF
        If Not modUnlock.CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return Nothing
        End If

        ' A document is returned even for an empty array, without NewPDF having been called on
        ' it, and m_Stat holds InvalidParameter. The caller owns the returned document in
        ' every case except a licence failure, where Nothing is returned.
        Dim doc3 As New TorreZoPDF
        If SrcDoc.Length > 0 Then
            ' The type comes from the first document alone, unlike the two-document overload,
            ' which needs both sources to be PDF/A.
            doc3.NewPDF(If(SrcDoc(0).GetNativePDF().IsPDFA() = 0, False, True))
            m_Stat = TorreZoStatus.OK

            Dim mem1 As Long = GC.GetTotalMemory(False)
            For doc As Integer = 0 To SrcDoc.Length - 1
                ' Pages are 1-based. The sources are only read here, and they stay open and
                ' owned by the caller.
                For srcPage As Integer = 1 To SrcDoc(doc).GetPageCount()
                    If m_Stat = TorreZoStatus.OK Then
                        m_Stat = doc3.ClonePage(SrcDoc(doc), srcPage)
                    End If
                Next srcPage
                ' This check runs after every source document, even after a clone has failed,
                ' because it sits outside the status test.
                Dim mem2 As Long = GC.GetTotalMemory(False)
                If mem2 - mem1 > 64 * 1024 * 1024 Then
                    System.GC.Collect()
                    mem1 = GC.GetTotalMemory(False)
                End If
            Next doc

        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        Return doc3
    End Function

    ''' <summary>
    ''' Adds a sticky note annotation.
    ''' </summary>
    ''' <param name="IconName">The icon represents where the annotation will reside in the PDF.</param>
    ''' <param name="Left">Specifies the left coordinate of the note.</param>
    ''' <param name="Top">pecifies the top coordinate of the note.</param>
    ''' <param name="Author">Specifies the name of the person who created the annotation.</param>
    ''' <param name="Subject">Specifies the subject of the annotation.</param>
    ''' <param name="Contents">Specifies the text of the annotation.</param>
    ''' <param name="Opacity">Specifies the opacity of the annotation. 0.0 first, 1.0 last.</param>
    ''' <param name="OpenPopup">Specifies if the popup annotation is shown when opening the document.</param>
    ''' <param name="Red">Red component of the color for the annotation.</param>
    ''' <param name="Green">Green component of the color for the annotation.</param>
    ''' <param name="Blue">Blue component of the color for the annotation.</param>
    ''' <param name="PopupLeft">Specifies the left coordinate of the popup annotation.</param>
    ''' <param name="PopupTop">pecifies the top coordinate of the popup annotation.</param>
    ''' <param name="PopupWidth">Specifies the width of the popup annotation.</param>
    ''' <param name="PopupHeight">Specifies the height of the popup annotation.</param>
    ''' <returns>The index of the added annotation or -1 if failed.</returns>
    Public Function AddStickyNoteAnnotation(IconName As PdfStickyNoteAnnotationIcon, Left As Single, Top As Single, Author As String, Subject As String, Contents As String, Opacity As Single, OpenPopup As Boolean, Red As Byte, Green As Byte, Blue As Byte, PopupLeft As Single, PopupTop As Single, PopupWidth As Single, PopupHeight As Single) As Integer
        If Not modUnlock.CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return -1
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' m_Stat is set to OK before the native call. The index comes straight from
                ' the native layer and is not checked here.
                m_Stat = TorreZoStatus.OK
                ' Colour bytes are scaled to 0.0 to 1.0, so 128 becomes 128 / 255, about
                ' 0.502. The popup is passed as two corners, the second at PopupLeft +
                ' PopupWidth and PopupTop - PopupHeight. For example, PopupTop 2 and
                ' PopupHeight 1 give 1. The other annotation methods also subtract the height
                ' from Top.
                Return m_NativePDF.AddStickyNoteAnnotation(IconName, Left, Top, Author, Subject, Contents, Opacity, OpenPopup, Red / CSng(255), Green / CSng(255), Blue / CSng(255), PopupLeft, PopupTop, PopupLeft + PopupWidth, PopupTop - PopupHeight)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Adds a stamp annotation.
    ''' </summary>
    ''' <param name="Left">Specifies the left coordinate of the stamp.</param>
    ''' <param name="Top">pecifies the top coordinate of the stamp.</param>
    ''' <param name="Width">specifies the width of the stamp.</param>
    ''' <param name="Height">specifies the height of the stamp.</param>
    ''' <param name="Title">Specifies the title of the stamp.</param>
    ''' <param name="Contents">Specifies the text of the stamp.</param>
    ''' <param name="StampStyle">Specifies the stamp style.</param>
    ''' <param name="Opacity">Specifies the opacity of the annotation. 0.0 first, 1.0 last.</param>
    ''' <param name="Red">Red component of the color for the annotation.</param>
    ''' <param name="Green">Green component of the color for the annotation.</param>
    ''' <param name="Blue">Blue component of the color for the annotation.</param>
    ''' <returns>The index of the added annotation or -1 if failed.</returns>
    Public Function AddStampAnnotation(Left As Single, Top As Single, Width As Single, Height As Single, Title As String, Contents As String, StampStyle As PdfRubberStampAnnotationIcon, Opacity As Single, Red As Byte, Green As Byte, Blue As Byte) As Integer
        If Not modUnlock.CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return -1
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = TorreZoStatus.OK
                ' Passed as two corners. Left 1, Width 2, Top 5 and Height 1 give 1, 5, 3 and
                ' 4, so Height extends downward from Top.
                Return m_NativePDF.AddRubberStampAnnotation(Left, Top, Left + Width, Top - Height, Title, Contents, StampStyle, Opacity, Red / CSng(255), Green / CSng(255), Blue / CSng(255))
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Adds a line annotation.
    ''' </summary>
    ''' <param name="StartX">Specifies the x coordinate of the line start.</param>
    ''' <param name="StartY">Specifies the y coordinate of the line start.</param>
    ''' <param name="DstX">Specifies the x coordinate of the line end.</param>
    ''' <param name="DstY">Specifies the y coordinate of the line end.</param>
    ''' <param name="Title">Specifies the title of the annotation.</param>
    ''' <param name="Contents">Specifies the text of the annotation.</param>
    ''' <param name="StartCap">Specifies the start cap of the line annotation.</param>
    ''' <param name="EndCap">Specifies the end cap of the line annotation.</param>
    ''' <param name="ShowContent">Specifies if the annotation contents is visible or not.</param>
    ''' <param name="LineWidth">Specifies the line width of the annotation.</param>
    ''' <param name="LineStyle">Specifies the line style of the annotation.</param>
    ''' <param name="LineDashOn">Specifies the on length of a dashed line.</param>
    ''' <param name="LineDashOff">Specifies the off length of a dashed line.</param>
    ''' <param name="Opacity">Specifies the opacity of the annotation. 0.0 first, 1.0 last.</param>
    ''' <param name="Red">Red component of the color for the annotation.</param>
    ''' <param name="Green">Green component of the color for the annotation.</param>
    ''' <param name="Blue">Blue component of the color for the annotation.</param>
    ''' <returns>The index of the added annotation or -1 if failed.</returns>
    Public Function AddLineAnnotation(StartX As Single, StartY As Single, DstX As Single, DstY As Single, Title As String, Contents As String, StartCap As PdfAnnotationLineEndingStyle, EndCap As PdfAnnotationLineEndingStyle, ShowContent As Boolean, LineWidth As Single, LineStyle As PdfAnnotationBorderStyle, LineDashOn As Single, LineDashOff As Single, Opacity As Single, Red As Byte, Green As Byte, Blue As Byte) As Integer
        If Not modUnlock.CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return -1
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = TorreZoStatus.OK
                ' Start and end points are passed unchanged, and only the colour is scaled.
                Return m_NativePDF.AddLineAnnotation(StartX, StartY, DstX, DstY, Title, Contents, StartCap, EndCap, ShowContent, LineWidth, LineStyle, LineDashOn, LineDashOff, Opacity, Red / CSng(255), Green / CSng(255), Blue / CSng(255))
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Adds a Circle annotation.
    ''' </summary>
    ''' <param name="Left">Specifies the left coordinate of the circle.</param>
    ''' <param name="Top">pecifies the top coordinate of the circle.</param>
    ''' <param name="Width">specifies the width of the circle.</param>
    ''' <param name="Height">specifies the height of the circle.</param>
    ''' <param name="Title">Specifies the title of the annotation.</param>
    ''' <param name="Contents">Specifies the text of the annotation.</param>
    ''' <param name="LineWidth">Specifies the line width of the annotation.</param>
    ''' <param name="LineStyle">Specifies the line style of the annotation.</param>
    ''' <param name="LineDashOn">Specifies the on length of a dashed line.</param>
    ''' <param name="LineDashOff">Specifies the off length of a dashed line.</param>
    ''' <param name="Opacity">Specifies the opacity of the annotation. 0.0 first, 1.0 last.</param>
    ''' <param name="Red">Red component of the color for the annotation.</param>
    ''' <param name="Green">Green component of the color for the annotation.</param>
    ''' <param name="Blue">Blue component of the color for the annotation.</param>
    ''' <returns>The index of the added annotation or -1 if failed.</returns>
    Public Function AddCircleAnnotation(Left As Single, Top As Single, Width As Single, Height As Single, Title As String, Contents As String, LineWidth As Single, LineStyle As PdfAnnotationBorderStyle, LineDashOn As Single, LineDashOff As Single, Opacity As Single, Red As Byte, Green As Byte, Blue As Byte) As Integer
        If Not modUnlock.CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return -1
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = TorreZoStatus.OK
                ' Same corner conversion as the stamp: Left + Width and Top - Height.
                Return m_NativePDF.AddCircleAnnotation(Left, Top, Left + Width, Top - Height, Title, Contents, LineWidth, LineStyle, LineDashOn, LineDashOff, Opacity, Red / CSng(255), Green / CSng(255), Blue / CSng(255))
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Adds a square annotation.
    ''' </summary>
    ''' <param name="Left">Specifies the left coordinate of the square.</param>
    ''' <param name="Top">Specifies the top coordinate of the square.</param>
    ''' <param name="Width">Specifies the width of the square.</param>
    ''' <param name="Height">specifies the height of the square.</param>
    ''' <param name="Title">Specifies the title of the annotation.</param>
    ''' <param name="Contents">Specifies the text of the annotation.</param>
    ''' <param name="LineWidth">Specifies the line width of the annotation.</param>
    ''' <param name="LineStyle">Specifies the line style of the annotation.</param>
    ''' <param name="LineDashOn">Specifies the on length of a dashed line.</param>
    ''' <param name="LineDashOff">Specifies the off length of a dashed line.</param>
    ''' <param name="Opacity">Specifies the opacity of the annotation. 0.0 first, 1.0 last.</param>
    ''' <param name="Red">Red component of the color for the annotation.</param>
    ''' <param name="Green">Green component of the color for the annotation.</param>
    ''' <param name="Blue">Blue component of the color for the annotation.</param>
    ''' <returns>The index of the added annotation or -1 if failed.</returns>
    ''' <remarks>If the width and height are significantly different, the borders drawn by some pdf viewers can be uneven.</remarks>
    Public Function AddSquareAnnotation(Left As Single, Top As Single, Width As Single, Height As Single, Title As String, Contents As String, LineWidth As Single, LineStyle As PdfAnnotationBorderStyle, LineDashOn As Single, LineDashOff As Single, Opacity As Single, Red As Byte, Green As Byte, Blue As Byte) As Integer
        If Not modUnlock.CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return -1
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = TorreZoStatus.OK
                ' Same corner conversion as the stamp. The rectangle is passed as given and is
                ' not made square.
                Return m_NativePDF.AddSquareAnnotation(Left, Top, Left + Width, Top - Height, Title, Contents, LineWidth, LineStyle, LineDashOn, LineDashOff, Opacity, Red / CSng(255), Green / CSng(255), Blue / CSng(255))
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return -1
    End Function


    ''' <summary>
    ''' Adds a link to URL annotation.
    ''' </summary>
    ''' <param name="Left">Specifies the left coordinate of the link.</param>
    ''' <param name="Top">Specifies the top coordinate of the link.</param>
    ''' <param name="Width">Specifies the width of the link.</param>
    ''' <param name="Height">specifies the height of the link.</param>
    ''' <param name="Link">Specifies the url.</param>
    ''' <param name="Borders">Specifies if borders are visible or not.</param>
    ''' <param name="Red">Red component of the color for the annotation.</param>
    ''' <param name="Green">Green component of the color for the annotation.</param>
    ''' <param name="Blue">Blue component of the color for the annotation.</param>
    ''' <returns>The index of the added annotation or -1 if failed.</returns>
    Public Function AddLinkToWebAnnotation(Left As Single, Top As Single, Width As Single, Height As Single, Link As String, Borders As Boolean, Red As Byte, Green As Byte, Blue As Byte) As Integer
        If Not modUnlock.CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return -1
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = TorreZoStatus.OK
                Return m_NativePDF.AddLinkToWebAnnotation(Left, Top, Left + Width, Top - Height, Link, Borders, Red / CSng(255), Green / CSng(255), Blue / CSng(255))
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Adds a link to page annotation.
    ''' </summary>
    ''' <param name="Left">Specifies the left coordinate of the link.</param>
    ''' <param name="Top">Specifies the top coordinate of the link.</param>
    ''' <param name="Width">Specifies the width of the link.</param>
    ''' <param name="Height">Specifies the height of the link.</param>
    ''' <param name="PageNum">Specifies the page index of the link.</param>
    ''' <param name="DstLeft">Specifies the left coordinate of the destination of the link.</param>
    ''' <param name="DstTop">Specifies the top coordinate of the destination of the link.</param>
    ''' <param name="Borders">Specifies if borders are visible or not.</param>
    ''' <param name="Red">Red component of the color for the annotation.</param>
    ''' <param name="Green">Green component of the color for the annotation.</param>
    ''' <param name="Blue">Blue component of the color for the annotation.</param>
    ''' <returns>The index of the added annotation or -1 if failed.</returns>
    Public Function AddLinkToPageAnnotation(Left As Single, Top As Single, Width As Single, Height As Single, PageNum As Integer, DstLeft As Single, DstTop As Single, Borders As Boolean, Red As Byte, Green As Byte, Blue As Byte) As Integer
        If Not modUnlock.CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return -1
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = TorreZoStatus.OK
                ' PageNum, DstLeft and DstTop are passed unchanged, while the link area itself
                ' is turned into corners as for the stamp.
                Return m_NativePDF.AddLinkToPageAnnotation(Left, Top, Left + Width, Top - Height, PageNum, DstLeft, DstTop, Borders, Red / CSng(255), Green / CSng(255), Blue / CSng(255))
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return -1
    End Function

    ''' <overloads>Public Function GetAnnotationCount() as integer</overloads>
    ''' <summary>
    ''' Returns the number of annotations in the document.
    ''' </summary>
    ''' <returns>If successful, then a positive integer is returned, else, -1 or 0 is returned.</returns>
    Public Function GetAnnotationCount() As Integer
        If Not modUnlock.CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return 0
        End If
        ' The wrapper only adds the licence check. A licence failure returns 0, which is also
        ' a valid count for a document with no annotations.
        Return GetAnnotationCount_Internal()
    End Function

    ''' <summary>
    ''' Does no licence check itself. On failure the numeric value of the status code is
    ''' returned as the count.
    ''' </summary>
    Friend Function GetAnnotationCount_Internal() As Integer
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = TorreZoStatus.OK
                Return m_NativePDF.GetAnnotationCount()
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <overloads>Public Function RemoveAnnotation(integer AnnotationIdx) as TorreZoStatus</overloads>
    ''' <summary>
    ''' Removes an annotation from the document.
    ''' </summary>
    ''' <param name="AnnotationIdx">Specifies the index of the annotation subject to removal.</param>
    ''' <returns>See TorreZoStatus enumeration.</returns>
    Public Function RemoveAnnotation(AnnotationIdx As Integer) As TorreZoStatus
        If Not modUnlock.CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        Return RemoveAnnotation_Internal(AnnotationIdx)
    End Function

    Friend Function RemoveAnnotation_Internal(AnnotationIdx As Integer) As TorreZoStatus
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' A False result from the native removal is reported as InvalidParameter. On
                ' success m_Stat is not assigned, so the returned status is the one left by
                ' the previous call on this instance.
                If m_NativePDF.RemoveAnnotation(AnnotationIdx) = False Then
                    m_Stat = TorreZoStatus.InvalidParameter
                End If
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <overloads>Public Function GetAnnotationFlags(integer AnnotationIdx) as PdfAnnotationFlag</overloads>
    ''' <summary>
    ''' Returns the flags of the given annotation.
    ''' </summary>
    ''' <param name="AnnotationIdx">Specifies the index of the annotation.</param>
    ''' <returns>The flags of the annotation.</returns>
    Public Function GetAnnotationFlags(AnnotationIdx As Integer) As PdfAnnotationFlag
        ' Returned unchanged when there is no native document or it is encrypted. This method
        ' checks no licence.
        Dim flags As PdfAnnotationFlag = PdfAnnotationFlag.PdfAnnotationFlagDefault

        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = TorreZoStatus.OK
                Dim nativeFlags As Internal.PDF.AnnotationFlags
                m_NativePDF.GetAnnotationFlags(AnnotationIdx, nativeFlags)
                ' The conversion goes by numeric value, so PdfAnnotationFlag and
                ' Internal.PDF.AnnotationFlags must keep the same value for each flag.
                flags = CType(nativeFlags, PdfAnnotationFlag)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return flags
    End Function

    ''' <summary>
    ''' Sets the flags of the given annotation.
    ''' </summary>
    ''' <param name="AnnotationIdx">Specifies the index of the annotation.</param>
    ''' <param name="Flags">Specifies the flag.</param>
    ''' <returns>See TorreZoStatus enumeration.</returns>
    Public Function SetAnnotationFlags(AnnotationIdx As Integer, Flags As PdfAnnotationFlag) As TorreZoStatus
        If Not modUnlock.CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' A False result becomes GenericError, not InvalidParameter as in
                ' RemoveAnnotation. IIf returns Object, hence the CType back to
                ' TorreZoStatus.
                m_Stat = CType(IIf(m_NativePDF.SetAnnotationFlags(AnnotationIdx, Flags), TorreZoStatus.OK, TorreZoStatus.GenericError), TorreZoStatus)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <overloads>Public Function GetAnnotationContents(integer AnnotationIdx) as string</overloads>
    ''' <summary>
    ''' Returns the contents of the given annotation.
    ''' </summary>
    ''' <param name="AnnotationIdx">Specifies the index of the annotation.</param>
    ''' <returns>If successful, Returns a string that includes the annotation contents or an empty string if failed or empty.</returns>
    Public Function GetAnnotationContents(AnnotationIdx As Integer) As String
        If Not modUnlock.CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return ""
        End If
        ' Stays empty when the document is missing or encrypted. m_Stat is OK whenever the
        ' native call is reached, whatever the call puts into s.
        Dim s As String = ""
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = TorreZoStatus.OK
                m_NativePDF.GetAnnotationContents(AnnotationIdx, s)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return s
    End Function

    ''' <summary>
    ''' Sets the contents of an annotation.
    ''' </summary>
    ''' <param name="AnnotationIdx">Specifies the index of the annotation.</param>
    ''' <param name="Contents">Specifies the contents of the annotation.</param>
    ''' <returns>See TorreZoStatus enumeration.</returns>
    Public Function SetAnnotationContents(AnnotationIdx As Integer, Contents As String) As TorreZoStatus
        If Not modUnlock.CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' Same mapping as SetAnnotationFlags: True gives OK and False gives
                ' GenericError.
                m_Stat = CType(IIf(m_NativePDF.SetAnnotationContents(AnnotationIdx, Contents), TorreZoStatus.OK, TorreZoStatus.GenericError), TorreZoStatus)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <overloads>Public Function GetAnnotationType(integer AnnotationIdx) as string</overloads>
    ''' <summary>
    ''' Returns the type of the given annotation.
    ''' </summary>
    ''' <param name="AnnotationIdx">Specifies the index of the annotation.</param>
    ''' <returns>If successful, Returns a string that includes the annotation type or an empty string if failed or empty.</returns>
    Public Function GetAnnotationType(AnnotationIdx As Integer) As String
        If Not modUnlock.CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return ""
        End If
        Dim s As String = ""
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = TorreZoStatus.OK
                ' Same rule as GetAnnotationContents: m_Stat is OK once the native call is
                ' reached, and s stays empty on the other paths.
                m_NativePDF.GetAnnotationType(AnnotationIdx, s)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return s
    End Function

    ''' <overloads>Public Function GetAnnotationSubType(integer AnnotationIdx) as string</overloads>
    ''' <summary>
    ''' Returns the subtype of the given annotation.
    ''' </summary>
    ''' <param name="AnnotationIdx">Specifies the index of the annotation.</param>
    ''' <returns>If successful, Returns a string that includes the annotation subtype or an empty string if failed or empty.</returns>
    Public Function GetAnnotationSubType(AnnotationIdx As Integer) As String
        If Not modUnlock.CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return ""
        End If
        Dim s As String = ""
        If HasNativePDF() Then
            If CheckEncryption() Then
                m_Stat = TorreZoStatus.OK
                m_NativePDF.GetAnnotationSubType(AnnotationIdx, s)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return s
    End Function

    ''' <overloads>Public Function GetAnnotationRect(integer AnnotationIdx, single Left, single Top, single Width, single Height) as TorreZoStatus</overloads>
    ''' <summary>
    ''' Returns the rectangle of the given annotation.
    ''' </summary>
    ''' <param name="AnnotationIdx">Specifies the index of the annotation.</param>
    ''' <param name="Left">Returns the left of the rectangle.</param>
    ''' <param name="Top">Returns the top of the rectangle.</param>
    ''' <param name="Width">Returns the Width of the rectangle.</param>
    ''' <param name="Height">Returns the Height of the rectangle.</param>
    ''' <returns>See TorreZoStatus enumeration.</returns>
    Public Function GetAnnotationRect(AnnotationIdx As Integer, ByRef Left As Single, ByRef Top As Single, ByRef Width As Single, ByRef Height As Single) As TorreZoStatus
        If Not modUnlock.CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        Dim s As String = ""
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' Left, Top, Width and Height are filled by the native call. On the other
                ' paths this method leaves them as they were.
                m_Stat = CType(IIf(m_NativePDF.GetAnnotationRect(AnnotationIdx, Left, Top, Width, Height), TorreZoStatus.OK, TorreZoStatus.GenericError), TorreZoStatus)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Sets the rectangle of the given annotation.
    ''' </summary>
    ''' <param name="AnnotationIdx">Specifies the index of the annotation.</param>
    ''' <param name="Left">Specifies the left of the rectangle.</param>
    ''' <param name="Top">Specifies the top of the rectangle.</param>
    ''' <param name="Width">Specifies the Width of the rectangle.</param>
    ''' <param name="Height">Specifies the Height of the rectangle.</param>
    ''' <returns>See TorreZoStatus enumeration.</returns>
    Public Function SetAnnotationRect(AnnotationIdx As Integer, Left As Single, Top As Single, Width As Single, Height As Single) As TorreZoStatus
        If Not modUnlock.CheckLicensePDF(True, False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        Dim s As String = ""
        If HasNativePDF() Then
            If CheckEncryption() Then
                ' The four values are passed as given, without the corner conversion used when
                ' adding annotations.
                m_Stat = CType(IIf(m_NativePDF.SetAnnotationRect(AnnotationIdx, Left, Top, Width, Height), TorreZoStatus.OK, TorreZoStatus.GenericError), TorreZoStatus)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

End Class
