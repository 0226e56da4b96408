Option Strict Off
Option Explicit On

Imports System.IO
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

Namespace Internal.PDF

    ''' <summary>
    ''' The PDF engine behind GdPicturePDF. The document is held as a PDFsharp PdfDocument, which
    ''' does the writing and editing. A PdfDocument can be written only once, so every write
    ''' (Commit) keeps the unencrypted bytes and opens them again for further editing; PDFium
    ''' (PdfiumNative) reads those bytes for rendering, text and search, and also decrypts
    ''' protected files on load. Encryption is applied only to what SaveToFile/SaveToStream write.
    ''' Coordinates and sizes are in the current unit (SetUnitMode, points by default) from the
    ''' current origin (Origin).
    ''' </summary>
    Partial Friend Class CTorreZoPDF
        Implements IDisposable

        ''' <summary>
        ''' Settings for how images are compressed: bitonal images default to CCITT G4, colour
        ''' images to JPEG at quality 75.
        ''' </summary>
        Friend Property BitonalImageCompression As ImageCompression = ImageCompression.Image_CCITT_G4
        Friend Property ColorImageCompression As ImageCompression = ImageCompression.ImageCompressionJPEG
        Friend Property JPEGQuality As Integer = 75

        ''' <summary>
        ''' Makes Dispose run Close only once; later calls do nothing.
        ''' </summary>
        Private m_Disposed As Boolean
        ''' <summary>
        ''' The editable document. It is Nothing before a load and while the source is locked.
        ''' Commit replaces it with a freshly opened instance, so a PdfPage or PdfDictionary
        ''' obtained before a commit belongs to the discarded document. That is why CurrentPage
        ''' fetches the page again on every call instead of caching it.
        ''' </summary>
        Private m_Doc As PdfDocument
        ' The last committed, unencrypted bytes of m_Doc; while m_Locked, the encrypted source.
        Private m_Bytes As Byte()
        ' The file as it was loaded, for checking its signatures.
        Private m_OriginalBytes As Byte()
        ''' <summary>
        ''' Set by Touch and NewPDF, cleared by Commit and Unlock. Commit skips its work while this
        ''' is False and committed bytes already exist.
        ''' </summary>
        Private m_Dirty As Boolean
        ''' <summary>
        ''' True when the source needs a user password that has not been given. m_Doc is then
        ''' Nothing while HasDocument still reports a document.
        ''' </summary>
        Private m_Locked As Boolean
        ''' <summary>
        ''' Lazily opened PDFium view over m_Bytes. Touch, Commit and Close drop it, so it never
        ''' reads bytes older than the current state.
        ''' </summary>
        Private m_Pdfium As PdfiumDocument
        ''' <summary>
        ''' 1-based index of the current page; 0 when there is no page.
        ''' </summary>
        Private m_CurPage As Integer
        ''' <summary>
        ''' Unit and origin are read by every coordinate conversion in the Units and origin region,
        ''' so changing them affects later calls only.
        ''' </summary>
        Private m_Unit As PdfUnitMode = PdfUnitMode.PdfUnitPoint
        Private m_Origin As PdfOrigin = PdfOrigin.PdfOriginBottomLeft
        ''' <summary>
        ''' ApplyCompression only tells PdfCompressionNone apart from every other option.
        ''' </summary>
        Private m_Compression As PdfCompressionOption = PdfCompressionOption.PdfLosslessBestResult
        ' Encryption of the loaded source (public PdfEncryption values) and its permission bits.
        Private m_SourceScheme As Integer = 0
        ''' <summary>
        ''' Raw permission bits of the source. Every bit set means no restriction, which is also the
        ''' value Close leaves. GetRight tests individual bits against this value.
        ''' </summary>
        Private m_Permissions As UInteger = &HFFFFFFFFUI
        ''' <summary>
        ''' PDF/A part number, 0 when the document is not PDF/A. It is read from the XMP pdfaid:part
        ''' on load, or set to 1 by NewPDFA.
        ''' </summary>
        Private m_PdfA As Integer
        ' The XMP given to SetMetadata, which PDFsharp would replace with its own on every save.
        Private m_Xmp As String
        ' Encryption applied when saving: the loaded source's, or what SetEncryption asks for.
        Private m_EncScheme As Integer = 0
        ''' <summary>
        ''' The user and owner passwords and the rights that OutputBytes applies. When m_EncPerms is
        ''' Nothing, output is written unencrypted whatever m_EncScheme says.
        ''' </summary>
        Private m_EncUser As String = ""
        Private m_EncOwner As String = ""
        Private m_EncPerms As PdfRight()

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Close releases the PDFsharp and PDFium documents; m_Disposed then stops a second Dispose
        ''' from repeating it.
        ''' </summary>
        Friend Sub Dispose() Implements IDisposable.Dispose
            If Not m_Disposed Then
                Close()
                m_Disposed = True
            End If
        End Sub

#Region "Document"

        Friend Function HasDocument() As Boolean
            ' A locked source counts as loaded, so callers can detect it and call SetPassword.
            Return m_Doc IsNot Nothing OrElse m_Locked
        End Function

        Friend Function LoadFromFile(ByVal FilePath As String, ByVal LoadInMemory As Boolean) As GdPictureStatus
            ' Close runs before validation, so a failed load leaves an empty engine rather than
            ' the previous document.
            Close()
            ' A missing file is reported before any read. Read failures from rights or I/O both
            ' map to AccessDenied, and parsing goes through OpenBytes.
            If String.IsNullOrEmpty(FilePath) OrElse Not File.Exists(FilePath) Then Return GdPictureStatus.FileNotFound
            Dim data As Byte()
            Try
                data = File.ReadAllBytes(FilePath)
            Catch ex As UnauthorizedAccessException
                Return GdPictureStatus.AccessDenied
            Catch ex As IOException
                Return GdPictureStatus.AccessDenied
            End Try
            Return OpenBytes(data)
        End Function

        Friend Function LoadFromStream(ByVal Stream As System.IO.Stream) As GdPictureStatus
            ' The previous document is dropped even when the stream turns out to be Nothing.
            Close()
            If Stream Is Nothing Then Return GdPictureStatus.InvalidParameter
            Try
                ' A seekable stream is read from its start. A non-seekable one is read from
                ' wherever it currently stands. Any failure while copying or opening becomes
                ' GenericError.
                If Stream.CanSeek Then Stream.Position = 0
                Using ms As New MemoryStream()
                    Stream.CopyTo(ms)
                    Return OpenBytes(ms.ToArray())
                End Using
            Catch ex As Exception
                Return GdPictureStatus.GenericError
            End Try
        End Function

        ''' <summary>
        ''' Opens PDF bytes. A file whose user password is not empty stays locked (HasDocument
        ''' True, no pages) until SetPassword gives the right password.
        ''' </summary>
        Private Function OpenBytes(ByVal data As Byte()) As GdPictureStatus
            ' The probe opens without a password. PDFium succeeds for unencrypted files and for
            ' files that have only an owner password. A password error keeps the raw bytes locked
            ' with scheme -1, meaning not yet known. Any other failure leaves the engine closed.
            Using probe As New PdfiumDocument(data, Nothing)
                If Not probe.IsOpen Then
                    If probe.LastError = PdfiumNative.FPDF_ERR_PASSWORD Then
                        m_Bytes = data
                        m_Locked = True
                        m_SourceScheme = -1
                        Return GdPictureStatus.OK
                    End If
                    Return GdPictureStatus.GenericError
                End If
            End Using
            ' The probe opened without a password, so Unlock can decrypt with Nothing as the
            ' password.
            Return Unlock(data, Nothing)
        End Function

        ''' <summary>Decrypts (when needed) and opens the source with the given password.</summary>
        Private Function Unlock(ByVal data As Byte(), ByVal password As String) As GdPictureStatus
            ' Stays the source bytes unless the document turns out to be encrypted, in which case
            ' PDFium's decrypted copy replaces it.
            Dim clean As Byte() = data
            Using pd As New PdfiumDocument(data, password)
                ' A wrong password gives PdfBadPassword. Any other open failure gives
                ' PdfCanNotOpenFile, and in both cases m_Doc and m_Bytes stay unchanged.
                If Not pd.IsOpen Then Return If(pd.LastError = PdfiumNative.FPDF_ERR_PASSWORD, GdPictureStatus.PdfBadPassword, GdPictureStatus.PdfCanNotOpenFile)
                Dim revision As Integer
                ' PDFium calls are serialized on the shared PdfiumNative.SyncRoot, so several
                ' engines can use the native library without overlapping calls.
                SyncLock PdfiumNative.SyncRoot
                    revision = PdfiumNative.FPDF_GetSecurityHandlerRevision(pd.Handle)
                    m_Permissions = PdfiumNative.FPDF_GetDocPermissions(pd.Handle)
                End SyncLock
                ' Example: revision 2 gives 1, 4 gives 3, 6 gives 4. Revision 3 starts as 2 and
                ' may be lowered to 1 on the next step.
                m_SourceScheme = SchemeFromRevision(revision)
                ' Revision 3 is RC4 of 40 to 128 bits: the key length tells.
                If revision = 3 AndAlso SourceKeyBits(data, password) <= 40 Then m_SourceScheme = 1
                ' The revision is negative when the source has no security handler. Such a source
                ' keeps its bytes as they came, and the encryption fields keep the zero values
                ' Close gave them.
                If revision >= 0 Then
                    ' The copy is saved without the security handler, so PDFsharp can open it with
                    ' no password. On failure, m_Permissions and m_SourceScheme have already been
                    ' set, but m_Doc and m_Bytes are not touched.
                    clean = PdfiumNative.SaveCopy(pd.Handle, PdfiumNative.FPDF_REMOVE_SECURITY)
                    If clean Is Nothing Then Return GdPictureStatus.GenericError
                    ' Saving again keeps the source's encryption and restrictions: the password
                    ' that opened it stays the one that opens it (an owner password, whose user
                    ' password is not known, becomes both).
                    m_EncScheme = Math.Max(m_SourceScheme, 0)
                    ' A Nothing password, as from OpenBytes, is stored as the empty user password.
                    m_EncUser = If(password, "")
                    ' Permissions come back with every bit set when the owner password opened the
                    ' file, so that password also becomes the owner password. Otherwise the owner
                    ' is left empty and OutputBytes generates a random one. Example: a file with
                    ' user "a" and owner "b", opened with "a", saves with user "a" and an unknown
                    ' owner.
                    m_EncOwner = If(m_Permissions = &HFFFFFFFFUI, m_EncUser, "")
                    Dim userPerms As UInteger
                    SyncLock PdfiumNative.SyncRoot
                        ' The user permissions are the file's stored restrictions whichever
                        ' password opened it. They carry over to saving even when the owner
                        ' password lifted them for reading.
                        userPerms = PdfiumNative.FPDF_GetDocUserPermissions(pd.Handle)
                    End SyncLock
                    Dim perms As New List(Of PdfRight)
                    ' Every PdfRight whose bit is set in the user permissions is kept. The r > 0
                    ' test drops members that stand for no bit.
                    For Each r As PdfRight In [Enum].GetValues(GetType(PdfRight))
                        If r > 0 AndAlso (userPerms And CUInt(r)) <> 0UI Then perms.Add(r)
                    Next
                    m_EncPerms = perms.ToArray()
                End If
            End Using
            Try
                ' PDFsharp opens the decrypted bytes in Modify mode. If it fails, the engine has
                ' no document and the status is GenericError.
                m_Doc = PdfReader.Open(New MemoryStream(clean), PdfDocumentOpenMode.Modify)
            Catch ex As Exception
                m_Doc = Nothing
                Return GdPictureStatus.GenericError
            End Try
            ' State changes only after PDFsharp has opened the bytes. m_OriginalBytes keeps the
            ' encrypted source so SetPassword can test passwords against it later.
            m_Bytes = clean
            m_OriginalBytes = data
            m_Dirty = False
            m_Locked = False
            ' ReadPdfAConformance reads the XMP through m_Doc, so it must come after m_Doc is
            ' assigned.
            m_PdfA = ReadPdfAConformance()
            ' The first page becomes current, or 0 for a document without pages.
            m_CurPage = If(m_Doc.PageCount > 0, 1, 0)
            Return GdPictureStatus.OK
        End Function

        ''' <summary>Maps the standard security handler revision onto the public PdfEncryption values.</summary>
        Private Shared Function SchemeFromRevision(ByVal revision As Integer) As Integer
            ' Revisions 2, 3, 4 and 5/6 map to 1, 2, 3 and 4. An unencrypted source (negative
            ' revision) gives 0, and any other revision gives -1.
            Select Case revision
                Case Is < 0 : Return 0
                Case 2 : Return 1
                Case 3 : Return 2
                Case 4 : Return 3
                Case 5, 6 : Return 4
                Case Else : Return -1
            End Select
        End Function

        ''' <summary>The key length (/Length, bits) of the source's encryption; 128 when unreadable.</summary>
        Private Shared Function SourceKeyBits(ByVal data As Byte(), ByVal password As String) As Integer
            Try
                ' PDFsharp opens the source in Import mode only to read its encryption dictionary;
                ' nothing from this document is kept.
                Dim e = PdfReader.Open(New MemoryStream(data), If(password, ""), PdfDocumentOpenMode.Import).SecurityHandler.Elements
                ' A missing /Length is taken as 40 bits, the PDF default. Any failure returns 128,
                ' so Unlock's scheme for revision 3 stays 2.
                Return If(e.ContainsKey("/Length"), e.GetInteger("/Length"), 40)
            Catch ex As Exception
                Return 128
            End Try
        End Function

        Friend Function NewPDF() As GdPictureStatus
            ' The new document has no committed bytes, so the first Commit always writes it, even
            ' without further changes.
            Close()
            m_Doc = New PdfDocument()
            m_Doc.Info.Elements.SetString("/Producer", "TorsaLio")
            m_Dirty = True
            Return GdPictureStatus.OK
        End Function

        Friend Function NewPDFA() As GdPictureStatus
            ' m_PdfA is set after NewPDF because its Close resets it. Commit then marks the
            ' document PDF/A when it first writes it, since m_Bytes is still Nothing at that
            ' point.
            NewPDF()
            m_PdfA = 1
            Return GdPictureStatus.OK
        End Function

        Friend Sub Close()
            ' Drawing is ended before the document it draws on is disposed. Unit, origin and
            ' compression mode are not reset, so they carry over to the next document.
            EndDraw()
            ResetPdfium()
            If m_Doc IsNot Nothing Then
                Try
                    ' Failures while disposing are swallowed, so the reset below always runs.
                    m_Doc.Dispose()
                Catch
                End Try
            End If
            m_Doc = Nothing
            m_Bytes = Nothing
            m_OriginalBytes = Nothing
            m_Actions.Clear()
            m_Marks.Clear()
            m_Dirty = False
            m_Locked = False
            m_CurPage = 0
            m_SourceScheme = 0
            m_Permissions = &HFFFFFFFFUI
            m_PdfA = 0
            m_Xmp = Nothing
            m_EncScheme = 0
            m_EncPerms = Nothing
            ResetDrawState()
        End Sub

        Friend Sub SetCompressionMode(ByVal Mode As PdfCompressionOption)
            ' The mode is read by ApplyCompression on the next Commit that writes, and by
            ' OutputBytes when it encrypts. It does not call Touch, so an unchanged committed
            ' document is not rewritten because of it.
            m_Compression = Mode
        End Sub

        ''' <summary>Marks the document changed, so the next reader sees a fresh commit.</summary>
        Private Sub Touch()
            ' Every method that changes m_Doc calls this, so the next Commit or Pdfium call writes
            ' and re-reads the document.
            m_Dirty = True
            ResetPdfium()
        End Sub

        Private Sub ResetPdfium()
            If m_Pdfium IsNot Nothing Then m_Pdfium.Dispose()
            m_Pdfium = Nothing
        End Sub

        ''' <summary>
        ''' Writes pending changes: the document is saved to bytes and opened again, since a
        ''' PdfDocument cannot be changed after it has been written.
        ''' </summary>
        Friend Sub Commit()
            ' A locked source has no m_Doc, so nothing is written until SetPassword opens it.
            If m_Doc Is Nothing Then Exit Sub
            ' A brand-new document has m_Bytes Nothing, so it passes this check and is written
            ' even when clean.
            If Not m_Dirty AndAlso m_Bytes IsNot Nothing Then Exit Sub
            ' Pending drawing is ended first so it lands in the page content before the save.
            EndDraw()
            ApplyCompression(m_Doc)
            UnembedFonts()
            ' PDFsharp writes the PDF/A marks (output intent, pdfaid) of a document it is told is PDF/A,
            ' but refuses drawing on one; so a document made here is told so when first written.
            If m_PdfA > 0 AndAlso m_Bytes Is Nothing Then m_Doc.SetPdfA()
            ' The pdfaid description is taken from the current XMP before saving, because the save
            ' may replace that XMP.
            Dim pdfaId As String = PdfAIdDescription()
            ' The outline collection is captured only when m_Marks holds entries. It belongs to
            ' the old document and is passed to RebindBookmarks after reopening.
            Dim outlines As PdfOutlineCollection = If(m_Marks.Count > 0, m_Doc.Outlines, Nothing)
            Using ms As New MemoryStream()
                ' The False argument leaves the MemoryStream open, so ToArray can read it
                ' afterwards.
                m_Doc.Save(ms, False)
                m_Bytes = WithOwnXmp(ms.ToArray(), pdfaId)
            End Using
            ' A written PdfDocument cannot be edited further, so the written bytes are opened
            ' again in Modify mode. The new instance becomes m_Doc.
            m_Doc = PdfReader.Open(New MemoryStream(m_Bytes), PdfDocumentOpenMode.Modify)
            If outlines IsNot Nothing Then RebindBookmarks(outlines, m_Doc.Outlines)
            m_Dirty = False
            ' The PDFium view of the previous bytes is dropped; Pdfium opens the new bytes when
            ' next asked.
            ResetPdfium()
        End Sub

        ''' <summary>Puts the XMP of SetMetadata back over the one PDFsharp wrote, by an incremental
        ''' update that gives the catalog's metadata stream object new contents. Without one, a PDF/A
        ''' document's pdfaid description (pdfaId), which PDFsharp writes only when it makes the
        ''' document PDF/A, goes into the XMP PDFsharp wrote.</summary>
        Private Function WithOwnXmp(ByVal data As Byte(), ByVal pdfaId As String) As Byte()
            ' The XMP given to SetMetadata wins. Without it, a non-empty pdfaId is inserted before
            ' the closing rdf:RDF tag of the current XMP. Without either, own is Nothing and the
            ' bytes pass through unchanged.
            Dim own As String = If(m_Xmp Is Nothing AndAlso pdfaId <> "", GetMetadata().Replace("</rdf:RDF>", pdfaId & "</rdf:RDF>"), m_Xmp)
            If own Is Nothing Then Return data
            ' Code page 28591 is ISO-8859-1. It maps each byte to exactly one character and back,
            ' so string positions equal byte offsets and the lengths of head and tail equal their
            ' byte counts.
            Dim latin As System.Text.Encoding = System.Text.Encoding.GetEncoding(28591)
            Dim pdf As String = latin.GetString(data)
            ' The search starts at the last "trailer" keyword and captures the trailer
            ' dictionary's contents and the startxref offset. A file without such a classic
            ' trailer fails the match and is returned unchanged.
            Dim tr = System.Text.RegularExpressions.Regex.Match(pdf.Substring(Math.Max(0, pdf.LastIndexOf("trailer"))), "^trailer\s*<<(.*)>>[^\n]*\s*startxref\s*(\d+)", System.Text.RegularExpressions.RegexOptions.Singleline)
            If Not tr.Success Then Return data
            ' The catalog's object and generation numbers come from the /Root reference in that
            ' trailer.
            Dim root = System.Text.RegularExpressions.Regex.Match(tr.Groups(1).Value, "/Root\s+(\d+)\s+(\d+)\s+R")
            ' The lookbehind stops a catalog numbered 2 from matching "12 0 obj". The lazy .*?
            ' ends the match at that object's first endobj.
            Dim cat = System.Text.RegularExpressions.Regex.Match(pdf, "(?<!\d)" & root.Groups(1).Value & "\s+" & root.Groups(2).Value & "\s+obj(.*?)endobj", System.Text.RegularExpressions.RegexOptions.Singleline)
            Dim md = System.Text.RegularExpressions.Regex.Match(cat.Groups(1).Value, "/Metadata\s+(\d+)\s+(\d+)\s+R")
            ' With no /Root or no /Metadata reference in the catalog there is no stream to
            ' replace, so the bytes are returned unchanged.
            If Not root.Success OrElse Not md.Success Then Return data
            Dim xmp As Byte() = System.Text.Encoding.UTF8.GetBytes(own)
            ' The object is written again under its own number and generation, which overrides the
            ' earlier definition in an incremental update. Head begins with a line feed, so the
            ' object itself starts at data.Length + 1.
            Dim head As String = vbLf & md.Groups(1).Value & " " & md.Groups(2).Value & " obj" & vbLf & "<</Type/Metadata/Subtype/XML/Length " & xmp.Length & ">>" & vbLf & "stream" & vbLf
            Dim tail As String = vbLf & "endstream" & vbLf & "endobj" & vbLf
            ' Computed before the xref section is appended to tail, so it is the byte offset where
            ' "xref" begins. Example: 1000 data bytes, a 60-byte head, 2000 XMP bytes and a
            ' 20-byte tail give an xref at 3080 and the object at 1001.
            Dim xrefAt As Long = data.Length + head.Length + xmp.Length + tail.Length
            ' A one-entry xref subsection for the metadata object: a 10-digit offset, a 5-digit
            ' generation and a CR LF ending, which keeps the entry 20 bytes long. The new trailer
            ' points /Prev at the old xref and copies the old trailer's entries, including /Root
            ' and /Size.
            tail &= "xref" & vbLf & md.Groups(1).Value & " 1" & vbLf & (data.Length + 1).ToString("D10") & " " & CInt(md.Groups(2).Value).ToString("D5") & " n" & vbCr & vbLf &
                "trailer" & vbLf & "<</Prev " & tr.Groups(2).Value & tr.Groups(1).Value & ">>" & vbLf & "startxref" & vbLf & xrefAt & vbLf & "%%EOF" & vbLf
            Using ms As New MemoryStream()
                ' The original bytes are kept as they are; the update is appended after them.
                ms.Write(data, 0, data.Length)
                For Each part As Byte() In {latin.GetBytes(head), xmp, latin.GetBytes(tail)}
                    ms.Write(part, 0, part.Length)
                Next
                Return ms.ToArray()
            End Using
        End Function

        ''' <summary>The pdfaid properties (part, conformance, ...) of the document's XMP as one XMP
        ''' description; "" when it has none.</summary>
        Private Function PdfAIdDescription() As String
            ' Accepts both the attribute form pdfaid:part="2" and the element form pdfaid:part>2<.
            ' The lookbehind skips closing tags such as /pdfaid:part. Only one of groups 2 and 3
            ' matches, so joining them gives the value. Example: part="2" and conformance="B"
            ' become two elements, part 2 and conformance B.
            Dim props As String = ""
            For Each p As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(GetMetadata(), "(?<![/\w])pdfaid:(\w+)\s*(?:=\s*[""']([^""']*)|>([^<]*))")
                props &= "<pdfaid:" & p.Groups(1).Value & ">" & p.Groups(2).Value & p.Groups(3).Value & "</pdfaid:" & p.Groups(1).Value & ">"
            Next
            ' The properties are wrapped in a single rdf:Description that declares the pdfaid
            ' namespace, ready for WithOwnXmp to place inside rdf:RDF.
            Return If(props = "", "", "<rdf:Description rdf:about="""" xmlns:pdfaid=""http://www.aiim.org/pdfa/ns/id/"">" & props & "</rdf:Description>")
        End Function

        Private Sub ApplyCompression(ByVal doc As PdfDocument)
            ' Only PdfCompressionNone turns compression off. Every other option enables compressed
            ' content streams in the same way.
            Dim none As Boolean = (m_Compression = PdfCompressionOption.PdfCompressionNone)
            doc.Options.NoCompression = none
            doc.Options.CompressContentStreams = Not none
        End Sub

        ''' <summary>The committed bytes, for another engine that imports pages from this one.</summary>
        Friend Function CommittedBytes() As Byte()
            ' Pending edits are committed first, so the caller gets bytes that include them. The
            ' result is Nothing when there is no document.
            Commit()
            Return m_Bytes
        End Function

        ''' <summary>The PDFium view of the committed document.</summary>
        Private Function Pdfium() As PdfiumDocument
            If m_Doc Is Nothing Then Return Nothing
            ' The view always reflects committed bytes, and those bytes are already decrypted, so
            ' the PDFium view opens without a password.
            Commit()
            ' The view is cached until Touch, Commit or Close drops it, so repeated rendering or
            ' text calls reuse one native document.
            If m_Pdfium Is Nothing Then m_Pdfium = New PdfiumDocument(m_Bytes, Nothing)
            If Not m_Pdfium.IsOpen Then Return Nothing
            Return m_Pdfium
        End Function

#End Region

#Region "Saving and encryption"

        Friend Function SetEncryption(ByVal Scheme As Integer, ByVal UserPass As String, ByVal OwnerPass As String, ByVal CanPrint As Boolean, ByVal CanCopy As Boolean, ByVal CanModify As Boolean, ByVal CanAddNotes As Boolean, ByVal CanFillFields As Boolean, ByVal CanCopyAccess As Boolean, ByVal CanAssemble As Boolean, ByVal CanPrintFull As Boolean) As GdPictureStatus
            ' Scheme values 1 to 4 follow SchemeFromRevision: RC4 40-bit, RC4 128-bit, AES (V4),
            ' and V5. Scheme 0 means output stays unencrypted.
            If Scheme < 0 OrElse Scheme > 4 Then Return GdPictureStatus.InvalidParameter
            ' Only settings are stored here, with no Touch. They are applied to a separate copy in
            ' OutputBytes, so committed bytes and rendering stay unencrypted.
            m_EncScheme = Scheme
            m_EncUser = If(UserPass, "")
            m_EncOwner = If(OwnerPass, "")
            Dim perms As New List(Of PdfRight)
            If CanPrint Then perms.Add(PdfRight.PdfRightCanPrint)
            If CanCopy Then perms.Add(PdfRight.PdfRightCanCopy)
            If CanModify Then perms.Add(PdfRight.PdfRightCanModify)
            If CanAddNotes Then perms.Add(PdfRight.PdfRightCanAddNotes)
            If CanFillFields Then perms.Add(PdfRight.PdfRightCanFillFields)
            If CanCopyAccess Then perms.Add(PdfRight.PdfRightCanCopyAccess)
            If CanAssemble Then perms.Add(PdfRight.PdfRightCanAssemble)
            If CanPrintFull Then perms.Add(PdfRight.PdfRightCanPrintFull)
            m_EncPerms = perms.ToArray()
            Return GdPictureStatus.OK
        End Function

        Friend Sub DelEncryption()
            ' Clearing the rights as well as the scheme makes OutputBytes return the plain bytes.
            ' The stored passwords stay but are no longer used.
            m_EncScheme = 0
            m_EncPerms = Nothing
        End Sub

        ''' <summary>The bytes to write: the committed document, encrypted when SetEncryption asked for it.</summary>
        Private Function OutputBytes() As Byte()
            Commit()
            ' An empty rights array is not Nothing, so it still produces an encrypted file with
            ' nothing permitted.
            If m_EncScheme = 0 OrElse m_EncPerms Is Nothing Then Return m_Bytes
            ' Encryption goes onto a fresh document opened from the committed bytes, so m_Doc and
            ' m_Bytes stay unencrypted and editing can go on after a save.
            Dim doc As PdfDocument = PdfReader.Open(New MemoryStream(m_Bytes), PdfDocumentOpenMode.Modify)
            Dim sec = doc.SecuritySettings
            Select Case m_EncScheme
                ' Schemes 1 to 4 select PDFsharp's RC4 40-bit, RC4 128-bit, AES (V4) and V5
                ' handlers.
                Case 1 : doc.SecurityHandler.SetEncryption(PdfSharp.Pdf.Security.PdfDefaultEncryption.V2With40Bits)
                Case 2 : doc.SecurityHandler.SetEncryption(PdfSharp.Pdf.Security.PdfDefaultEncryption.V2With128Bits)
                Case 3 : doc.SecurityHandler.SetEncryption(PdfSharp.Pdf.Security.PdfDefaultEncryption.V4UsingAES)
                Case 4 : doc.SecurityHandler.SetEncryption(PdfSharp.Pdf.Security.PdfDefaultEncryption.V5)
            End Select
            sec.UserPassword = m_EncUser
            ' Without an owner password anyone could lift the restrictions; a random one keeps them.
            sec.OwnerPassword = If(m_EncOwner <> "", m_EncOwner, Guid.NewGuid().ToString("N"))
            ' A list copy of the rights gives each flag below a simple Contains test.
            Dim p As New List(Of PdfRight)(m_EncPerms)
            sec.PermitPrint = p.Contains(PdfRight.PdfRightCanPrint)
            sec.PermitExtractContent = p.Contains(PdfRight.PdfRightCanCopy)
            sec.PermitModifyDocument = p.Contains(PdfRight.PdfRightCanModify)
            sec.PermitAnnotations = p.Contains(PdfRight.PdfRightCanAddNotes)
            sec.PermitFormsFill = p.Contains(PdfRight.PdfRightCanFillFields)
            sec.PermitAssembleDocument = p.Contains(PdfRight.PdfRightCanAssemble)
            sec.PermitFullQualityPrint = p.Contains(PdfRight.PdfRightCanPrintFull)
            ' Compression options belong to each document, so the copy needs its own setting
            ' before it is saved.
            ApplyCompression(doc)
            Using ms As New MemoryStream()
                doc.Save(ms, False)
                Return ms.ToArray()
            End Using
        End Function

        Friend Function SaveToFile(ByVal FilePath As String, ByVal PackDocument As Boolean, ByVal Linearize As Boolean) As GdPictureStatus
            ' A locked source has no m_Doc, so it cannot be saved until SetPassword opens it.
            If m_Doc Is Nothing Then Return GdPictureStatus.GenericError
            Try
                ' OutputBytes commits first, so the file holds every pending change, encrypted as
                ' the current encryption settings ask.
                Dim data As Byte() = OutputBytes()
                File.WriteAllBytes(FilePath, data)
                Return GdPictureStatus.OK
            Catch ex As UnauthorizedAccessException
                Return GdPictureStatus.AccessDenied
            Catch ex As DirectoryNotFoundException
                ' A missing folder maps to FileNotFound, rights and I/O failures to AccessDenied,
                ' and anything else, including failures inside OutputBytes, to GenericError.
                Return GdPictureStatus.FileNotFound
            Catch ex As IOException
                Return GdPictureStatus.AccessDenied
            Catch ex As Exception
                Return GdPictureStatus.GenericError
            End Try
        End Function

        Friend Function SaveToStream(ByVal Stream As System.IO.Stream, ByVal PackDocument As Boolean, ByVal Linearize As Boolean) As GdPictureStatus
            If m_Doc Is Nothing OrElse Stream Is Nothing Then Return GdPictureStatus.GenericError
            Try
                Dim data As Byte() = OutputBytes()
                ' Bytes are written at the stream's current position; the stream is neither
                ' rewound nor closed.
                Stream.Write(data, 0, data.Length)
                Return GdPictureStatus.OK
            Catch ex As Exception
                Return GdPictureStatus.GenericError
            End Try
        End Function

        ''' <summary>
        ''' The engine keeps no chain of revisions: an incremental save writes the whole current
        ''' document, which holds every change made since the load.
        ''' </summary>
        Friend Function SaveIncToFile(ByVal FilePath As String) As GdPictureStatus
            If m_Doc Is Nothing Then Return GdPictureStatus.GenericError
            Try
                ' The file is created or truncated here, and the same bytes as SaveToStream are
                ' written through SaveIncToStream.
                Using fs As New FileStream(FilePath, FileMode.Create, FileAccess.Write)
                    Return SaveIncToStream(fs)
                End Using
            Catch ex As UnauthorizedAccessException
                Return GdPictureStatus.AccessDenied
            Catch ex As IOException
                Return GdPictureStatus.AccessDenied
            End Try
        End Function

        Friend Function SaveIncToStream(ByVal Stream As System.IO.Stream) As GdPictureStatus
            If m_Doc Is Nothing OrElse Stream Is Nothing Then Return GdPictureStatus.GenericError
            Try
                ' The output is identical to SaveToStream: the whole committed document, encrypted
                ' as configured.
                Dim data As Byte() = OutputBytes()
                Stream.Write(data, 0, data.Length)
                Return GdPictureStatus.OK
            Catch ex As Exception
                Return GdPictureStatus.GenericError
            End Try
        End Function

        Private Function CurrentPdfAPart() As Integer
            ' The PDF/A part recorded on load or by NewPDFA; 0 when the document is not PDF/A.
            Return m_PdfA
        End Function

#End Region

#Region "Information"

        Friend Function HasEncryption() As Boolean
            ' A locked source counts as encrypted before its scheme is known. After unlocking, any
            ' non-zero scheme, including -1 for an unrecognised handler, counts as encrypted.
            Return m_Locked OrElse m_SourceScheme <> 0
        End Function

        Friend Function GetEncryptionScheme() As Integer
            ' 0 when there is no encryption, 1 to 4 as in SchemeFromRevision, -1 while locked or
            ' when the handler revision is not recognised.
            Return m_SourceScheme
        End Function

        ''' <summary>
        ''' On an open document, a password is only checked against the original encrypted bytes,
        ''' and nothing is reloaded. On a locked one, it unlocks the source.
        ''' </summary>
        Friend Function SetPassword(ByVal Password As String) As Boolean
            If Not m_Locked Then
                ' A source that opened without a password (an owner password only) takes the
                ' empty password or one of its own.
                If m_Doc Is Nothing OrElse m_SourceScheme = 0 OrElse String.IsNullOrEmpty(Password) Then Return m_Doc IsNot Nothing
                Using pd As New PdfiumDocument(m_OriginalBytes, Password)
                    Return pd.IsOpen
                End Using
            End If
            Dim source As Byte() = m_Bytes
            ' On an open document, an unencrypted source or an empty password returns True when
            ' there is a document. Any other password is then checked by PDFium against the
            ' original encrypted bytes, with no reload.
            m_Locked = False
            m_Bytes = Nothing
            ' Nothing is tried as the empty password. On success Unlock sets m_Doc, m_Bytes and
            ' the lock state itself.
            If Unlock(source, If(Password, "")) = GdPictureStatus.OK Then Return True
            ' A failed attempt restores the locked state with the encrypted source, so another
            ' password can be tried.
            m_Doc = Nothing
            m_Bytes = source
            m_Locked = True
            m_SourceScheme = -1
            Return False
        End Function

        Friend Function GetRight(ByVal Right As PdfRight) As Boolean
            ' Viewing follows HasDocument, so a locked source reports it as allowed.
            If Right = PdfRight.PdfRightCanView Then Return HasDocument()
            If Right = PdfRight.PdfRightUndefined Then Return False
            ' Other rights test their bit in m_Permissions. That value has every bit set for
            ' unencrypted sources, for sources opened with the owner password, and while locked,
            ' so each right then reports True.
            Return (m_Permissions And CUInt(Right)) <> 0UI
        End Function

        Friend Function IsPDFA() As Integer
            Return CurrentPdfAPart()
        End Function

        Private Function ReadPdfAConformance() As Integer
            ' The conformance part is read from the catalog XMP of the current m_Doc.
            Dim xmp As String = GetMetadata()
            ' Takes the first digit after pdfaid:part, in attribute or element form. Example:
            ' pdfaid:part="2" gives 2. Only one digit is read.
            Dim m = System.Text.RegularExpressions.Regex.Match(xmp, "pdfaid:part\s*(=\s*[""']|>)\s*(\d)")
            If m.Success Then Return CInt(m.Groups(2).Value)
            Return 0
        End Function

        Friend Function IsLinearized() As Boolean
            ' Checks the committed bytes, or the encrypted source while locked. A new document not
            ' yet committed reports False.
            If m_Bytes Is Nothing Then Return False
            ' The linearization dictionary sits near the start of a linearized file, so only the
            ' first 1024 bytes are scanned.
            Dim head As String = System.Text.Encoding.ASCII.GetString(m_Bytes, 0, Math.Min(1024, m_Bytes.Length))
            Return head.Contains("/Linearized")
        End Function

        ''' <summary>0 version, 1 author, 2 title, 3 subject, 4 keywords, 5 creator, 6 producer,
        ''' 7 creation date, 8 modification date.</summary>
        Friend Function GetDescription(ByVal Index As Integer) As String
            ' Index 0 builds the version from PDFsharp's integer form: 17 gives "1.7". Index 8 is
            ' read through MetaText. Unknown indexes, or no document, give "".
            If m_Doc Is Nothing Then Return ""
            If Index = 0 Then
                Dim v As Integer = m_Doc.Version
                Return (v \ 10).ToString() & "." & (v Mod 10).ToString()
            End If
            Dim info = m_Doc.Info.Elements
            Select Case Index
                Case 1 : Return info.GetString("/Author")
                Case 2 : Return info.GetString("/Title")
                Case 3 : Return info.GetString("/Subject")
                Case 4 : Return info.GetString("/Keywords")
                Case 5 : Return info.GetString("/Creator")
                Case 6 : Return info.GetString("/Producer")
                Case 7 : Return info.GetString("/CreationDate")
                Case 8 : Return MetaText("ModDate")
            End Select
            Return ""
        End Function

        Friend Sub SetInfo(ByVal Value As String, ByVal Index As Integer)
            ' Only indexes 1 to 6 can be written. Version and the two dates are ignored without an
            ' error, and a Nothing value is stored as an empty string.
            If m_Doc Is Nothing Then Exit Sub
            Dim key As String = Nothing
            Select Case Index
                Case 1 : key = "/Author"
                Case 2 : key = "/Title"
                Case 3 : key = "/Subject"
                Case 4 : key = "/Keywords"
                Case 5 : key = "/Creator"
                Case 6 : key = "/Producer"
            End Select
            If key Is Nothing Then Exit Sub
            m_Doc.Info.Elements.SetString(key, If(Value, ""))
            Touch()
        End Sub

        Friend Function GetMetadata() As String
            ' The catalog /Metadata stream, decoded as UTF-8; "" when there is no document or no
            ' stream.
            If m_Doc Is Nothing Then Return ""
            Return StreamText(m_Doc.Internals.Catalog.Elements.GetDictionary("/Metadata"))
        End Function

        Friend Function SetMetadata(ByVal XMP As String) As GdPictureStatus
            If m_Doc Is Nothing Then Return GdPictureStatus.GenericError
            ' Each call adds a new stream object and points the catalog at it; the previous stream
            ' is no longer referenced.
            m_Doc.Internals.Catalog.Elements.SetReference("/Metadata", NewMetadataStream(XMP))
            ' Remembered so that every Commit writes this XMP again through WithOwnXmp. A Nothing
            ' argument is stored as "", which is still written back.
            m_Xmp = If(XMP, "")
            Touch()
            Return GdPictureStatus.OK
        End Function

        Friend Function SetPageMetadata(ByVal XMP As String) As Boolean
            Dim page = CurrentPage()
            If page Is Nothing Then Return False
            ' Page XMP is not kept in m_Xmp; only the catalog XMP is restored on commit.
            page.Elements.SetReference("/Metadata", NewMetadataStream(XMP))
            Touch()
            Return True
        End Function

        Friend Function GetPageMetadata() As String
            Dim page = CurrentPage()
            If page Is Nothing Then Return ""
            Return StreamText(page.Elements.GetDictionary("/Metadata"))
        End Function

        Private Function NewMetadataStream(ByVal xmp As String) As PdfDictionary
            ' The XMP is stored uncompressed as UTF-8 bytes.
            Dim d As New PdfDictionary(m_Doc)
            d.Elements.SetName("/Type", "/Metadata")
            d.Elements.SetName("/Subtype", "/XML")
            d.CreateStream(System.Text.Encoding.UTF8.GetBytes(If(xmp, "")))
            ' The stream is registered as an indirect object so SetReference can point to it.
            m_Doc.Internals.AddObject(d)
            Return d
        End Function

        Private Shared Function StreamText(ByVal d As PdfDictionary) As String
            If d Is Nothing OrElse d.Stream Is Nothing Then Return ""
            ' UnfilteredValue gives the stream's data with its filters decoded before the text is
            ' read.
            Dim data As Byte() = d.Stream.UnfilteredValue
            If data Is Nothing Then Return ""
            Return System.Text.Encoding.UTF8.GetString(data)
        End Function

        ''' <summary>Private tags live in the page dictionary under the name given (with its slash).</summary>
        Friend Function SetPagePrivateTag(ByVal Tag As String, ByVal Content As String) As GdPictureStatus
            Dim page = CurrentPage()
            If page Is Nothing Then Return GdPictureStatus.GenericError
            ' The tag must be a name with at least one character after the slash, for example
            ' "/MyTag". The content is stored as a PDF string.
            If String.IsNullOrEmpty(Tag) OrElse Not Tag.StartsWith("/") OrElse Tag.Length < 2 Then Return GdPictureStatus.InvalidParameter
            page.Elements.SetString(Tag, If(Content, ""))
            Touch()
            Return GdPictureStatus.OK
        End Function

        Friend Function GetPagePrivateTag(ByVal Tag As String, ByRef Content As String) As GdPictureStatus
            ' Content is cleared first, so any failure leaves the caller with "".
            Content = ""
            Dim page = CurrentPage()
            If page Is Nothing Then Return GdPictureStatus.GenericError
            If String.IsNullOrEmpty(Tag) OrElse Not page.Elements.ContainsKey(Tag) Then Return GdPictureStatus.PropertyNotFound
            Content = page.Elements.GetString(Tag)
            Return GdPictureStatus.OK
        End Function

        Friend Function DeletePagePrivateTag(ByVal Tag As String) As GdPictureStatus
            Dim page = CurrentPage()
            If page Is Nothing Then Return GdPictureStatus.GenericError
            ' An absent tag gives PropertyNotFound, and the document is left unmarked.
            If String.IsNullOrEmpty(Tag) OrElse Not page.Elements.ContainsKey(Tag) Then Return GdPictureStatus.PropertyNotFound
            page.Elements.Remove(Tag)
            Touch()
            Return GdPictureStatus.OK
        End Function

#End Region

#Region "Viewer preferences"

        ''' <summary>
        ''' The position of each name in these arrays is the integer value the public methods accept
        ''' and return, so reordering them changes that meaning.
        ''' </summary>
        Private Shared ReadOnly PageModeNames As String() = {"/UseNone", "/UseOutlines", "/UseThumbs", "/FullScreen", "/UseOC", "/UseAttachments"}
        Private Shared ReadOnly NonFullScreenNames As String() = {"/UseNone", "/UseOutlines", "/UseThumbs", "/UseOC"}
        Private Shared ReadOnly LayoutNames As String() = {"/SinglePage", "/OneColumn", "/TwoColumnLeft", "/TwoColumnRight", "/TwoPageLeft", "/TwoPageRight"}
        Private Shared ReadOnly PreferenceNames As String() = {"/HideToolbar", "/HideMenubar", "/HideWindowUI", "/FitWindow", "/CenterWindow", "/DisplayDocTitle"}

        Private Function Catalog() As PdfDictionary
            ' Callers must check m_Doc first; this accessor does not.
            Return m_Doc.Internals.Catalog
        End Function

        Private Function ViewerPrefs(ByVal create As Boolean) As PdfDictionary
            ' The /ViewerPreferences dictionary is created only when create is True. Getters pass
            ' False, so reading never adds it.
            Dim vp = Catalog().Elements.GetDictionary("/ViewerPreferences")
            If vp Is Nothing AndAlso create Then
                vp = New PdfDictionary(m_Doc)
                Catalog().Elements.SetValue("/ViewerPreferences", vp)
            End If
            Return vp
        End Function

        Private Function SetCatalogName(ByVal key As String, ByVal names As String(), ByVal value As Integer) As GdPictureStatus
            If m_Doc Is Nothing Then Return GdPictureStatus.GenericError
            ' The value indexes names directly; anything outside the array is rejected before the
            ' catalog changes.
            If value < 0 OrElse value >= names.Length Then Return GdPictureStatus.InvalidParameter
            Catalog().Elements.SetName(key, names(value))
            Touch()
            Return GdPictureStatus.OK
        End Function

        Private Function GetCatalogName(ByVal d As PdfDictionary, ByVal key As String, ByVal names As String()) As Integer
            ' A missing dictionary, a missing key or an unknown name all give 0, the first entry.
            ' Example: no /PageMode reads as UseNone.
            If d Is Nothing Then Return 0
            Dim n As String = d.Elements.GetName(key)
            Dim i As Integer = Array.IndexOf(names, n)
            Return If(i < 0, 0, i)
        End Function

        Friend Function SetViewerPreference(ByVal Preference As Integer, ByVal Enable As Boolean) As GdPictureStatus
            If m_Doc Is Nothing Then Return GdPictureStatus.GenericError
            If Preference < 0 OrElse Preference >= PreferenceNames.Length Then Return GdPictureStatus.InvalidParameter
            ' The flag is written even when False, so the key stays present once it has been set.
            ViewerPrefs(True).Elements.SetBoolean(PreferenceNames(Preference), Enable)
            Touch()
            Return GdPictureStatus.OK
        End Function

        Friend Function GetViewerPreference(ByVal Preference As Integer, ByRef Enable As Boolean) As GdPictureStatus
            Enable = False
            If m_Doc Is Nothing Then Return GdPictureStatus.GenericError
            If Preference < 0 OrElse Preference >= PreferenceNames.Length Then Return GdPictureStatus.InvalidParameter
            Dim vp = ViewerPrefs(False)
            ' A missing dictionary or key reads as False.
            If vp IsNot Nothing Then Enable = vp.Elements.GetBoolean(PreferenceNames(Preference))
            Return GdPictureStatus.OK
        End Function

        Friend Function SetViewerPageMode(ByVal Mode As PdfViewerPageMode) As GdPictureStatus
            ' The enum's integer value is the index into PageModeNames.
            Return SetCatalogName("/PageMode", PageModeNames, CInt(Mode))
        End Function

        Friend Function GetViewerPageMode(ByRef Mode As PdfViewerPageMode) As GdPictureStatus
            If m_Doc Is Nothing Then Return GdPictureStatus.GenericError
            Mode = CType(GetCatalogName(Catalog(), "/PageMode", PageModeNames), PdfViewerPageMode)
            Return GdPictureStatus.OK
        End Function

        Friend Function SetViewerNonFullScreenPageMode(ByVal Mode As PdfViewerNonFullScreenPageMode) As GdPictureStatus
            If m_Doc Is Nothing Then Return GdPictureStatus.GenericError
            ' Only the four non-full-screen modes are accepted, indexed by the enum's integer
            ' value.
            If Mode < 0 OrElse Mode >= NonFullScreenNames.Length Then Return GdPictureStatus.InvalidParameter
            ViewerPrefs(True).Elements.SetName("/NonFullScreenPageMode", NonFullScreenNames(Mode))
            Touch()
            Return GdPictureStatus.OK
        End Function

        Friend Function GetViewerNonFullScreenPageMode(ByRef Mode As PdfViewerNonFullScreenPageMode) As GdPictureStatus
            If m_Doc Is Nothing Then Return GdPictureStatus.GenericError
            ' A missing /ViewerPreferences dictionary reads as the first mode.
            Mode = CType(GetCatalogName(ViewerPrefs(False), "/NonFullScreenPageMode", NonFullScreenNames), PdfViewerNonFullScreenPageMode)
            Return GdPictureStatus.OK
        End Function

        Friend Function SetViewerLayoutMode(ByVal Mode As PdfViewerLayoutMode) As GdPictureStatus
            ' The enum's integer value is the index into LayoutNames.
            Return SetCatalogName("/PageLayout", LayoutNames, CInt(Mode))
        End Function

        Friend Function GetViewerLayoutMode(ByRef Mode As PdfViewerLayoutMode) As GdPictureStatus
            If m_Doc Is Nothing Then Return GdPictureStatus.GenericError
            Mode = CType(GetCatalogName(Catalog(), "/PageLayout", LayoutNames), PdfViewerLayoutMode)
            Return GdPictureStatus.OK
        End Function

#End Region

#Region "Pages"

        Friend Function PageCount() As Integer
            ' A locked source reports 0 pages until SetPassword opens it.
            If m_Doc Is Nothing Then Return 0
            Return m_Doc.PageCount
        End Function

        Private Function CurrentPage() As PdfPage
            ' Returns Nothing for no document, no pages, or an index out of range, so page methods
            ' can test one value.
            If m_Doc Is Nothing OrElse m_CurPage < 1 OrElse m_CurPage > m_Doc.PageCount Then Return Nothing
            Return m_Doc.Pages(m_CurPage - 1)
        End Function

        Private Function ValidPage(ByVal PageNo As Integer) As Boolean
            ' Page numbers are 1-based, from 1 to the page count.
            Return m_Doc IsNot Nothing AndAlso PageNo >= 1 AndAlso PageNo <= m_Doc.PageCount
        End Function

        Friend Function SelectPage(ByVal PageNo As Integer) As GdPictureStatus
            If m_Doc Is Nothing Then Return GdPictureStatus.GenericError
            If Not ValidPage(PageNo) Then Return GdPictureStatus.InvalidParameter
            ' Drawing ends only when the page actually changes, so selecting the current page
            ' again keeps drawing going.
            If PageNo <> m_CurPage Then EndDraw()
            m_CurPage = PageNo
            Return GdPictureStatus.OK
        End Function

        Friend Function GetCurrentPage() As Integer
            ' An empty document reports 0 even though m_CurPage may still hold a stale value.
            If m_Doc Is Nothing OrElse m_Doc.PageCount = 0 Then Return 0
            Return m_CurPage
        End Function

        ''' <summary>The visible box of a page in PDF space: the crop box, or the media box.</summary>
        Private Shared Function VisibleBox(ByVal page As PdfPage) As PdfRectangle
            ' A crop box of zero size is treated as missing.
            Dim crop = page.Elements.GetRectangle("/CropBox")
            If crop IsNot Nothing AndAlso Not crop.IsZero Then Return crop
            Return page.MediaBox
        End Function

        Private Shared Function NormalRotation(ByVal page As PdfPage) As Integer
            ' Brings any multiple into the range 0 to 359: -90 gives 270, and 450 gives 90.
            Dim r As Integer = page.Elements.GetInteger("/Rotate") Mod 360
            If r < 0 Then r += 360
            Return r
        End Function

        ''' <summary>Width of the current page before its /Rotate is applied (callers turn it with
        ''' PageRotation), in the current unit.</summary>
        Friend Function PageWidth() As Single
            Dim page = CurrentPage()
            ' The box is in points and is divided by the unit factor. Example: 595 points in
            ' millimetres is 595 / (72 / 25.4), about 209.9.
            If page Is Nothing Then Return 0
            Return CSng(VisibleBox(page).Width / UnitFactor())
        End Function

        Friend Function PageHeight() As Single
            Dim page = CurrentPage()
            If page Is Nothing Then Return 0
            ' Also the unrotated visible box, so a page with /Rotate 90 still reports its upright
            ' height here.
            Return CSng(VisibleBox(page).Height / UnitFactor())
        End Function

        Friend Function PageRotation() As Integer
            Dim page = CurrentPage()
            If page Is Nothing Then Return 0
            ' Always one of 0, 90, 180 or 270 for values written by RotatePage.
            Return NormalRotation(page)
        End Function

        Friend Function RotatePage(ByVal Rotation As Integer) As GdPictureStatus
            Dim page = CurrentPage()
            If page Is Nothing Then Return GdPictureStatus.GenericError
            ' Only quarter turns are accepted. Negative values turn the other way.
            If Rotation Mod 90 <> 0 Then Return GdPictureStatus.InvalidParameter
            EndDraw()
            ' Turns add to the existing rotation: 270 plus 180 gives 90, and 0 plus -90 gives 270
            ' after the correction below.
            Dim r As Integer = (NormalRotation(page) + Rotation) Mod 360
            If r < 0 Then r += 360
            page.Elements.SetInteger("/Rotate", r)
            Touch()
            Return GdPictureStatus.OK
        End Function

        Friend Function RotateDocument(ByVal Rotation As Integer) As Boolean
            If m_Doc Is Nothing OrElse Rotation Mod 90 <> 0 Then Return False
            ' m_CurPage is borrowed so RotatePage can turn each page, then restored. RotatePage's
            ' own checks and Touch run once per page.
            Dim keep As Integer = m_CurPage
            For i As Integer = 1 To m_Doc.PageCount
                m_CurPage = i
                RotatePage(Rotation)
            Next
            m_CurPage = keep
            Return True
        End Function

        Private Shared Function BoxKey(ByVal Box As String) As String
            ' Box names are matched without regard to case; anything else gives Nothing and
            ' InvalidParameter.
            Select Case If(Box, "").ToLowerInvariant()
                Case "mediabox" : Return "/MediaBox"
                Case "cropbox" : Return "/CropBox"
                Case "bleedbox" : Return "/BleedBox"
                Case "trimbox" : Return "/TrimBox"
                Case "artbox" : Return "/ArtBox"
            End Select
            Return Nothing
        End Function

        ''' <summary>A page box in the current unit and origin. A missing box falls back as the
        ''' PDF rules say: crop box to media box, the others to the crop box.</summary>
        Friend Function GetPageBox(ByVal Box As String, ByRef Left As Single, ByRef Top As Single, ByRef Right As Single, ByRef Bottom As Single) As GdPictureStatus
            Dim page = CurrentPage()
            If page Is Nothing Then Return GdPictureStatus.GenericError
            Dim key As String = BoxKey(Box)
            If key Is Nothing Then Return GdPictureStatus.InvalidParameter
            Dim r As PdfRectangle = page.Elements.GetRectangle(key)
            ' A missing or zero-size media box falls back to PDFsharp's MediaBox. Other boxes fall
            ' back to the visible box.
            If r Is Nothing OrElse r.IsZero Then r = If(key = "/MediaBox", page.MediaBox, VisibleBox(page))
            Left = ToUserX(r.X1, page) : Right = ToUserX(r.X2, page)
            ' Top comes from the box's upper edge and Bottom from its lower one. Example: box 0 0
            ' 595 842 with a top-left origin gives Top 0 and Bottom 842.
            Top = ToUserY(r.Y2, page) : Bottom = ToUserY(r.Y1, page)
            Return GdPictureStatus.OK
        End Function

        Friend Function SetPageBox(ByVal Box As String, ByVal Left As Single, ByVal Top As Single, ByVal Right As Single, ByVal Bottom As Single) As GdPictureStatus
            Dim page = CurrentPage()
            If page Is Nothing Then Return GdPictureStatus.GenericError
            Dim key As String = BoxKey(Box)
            If key Is Nothing Then Return GdPictureStatus.InvalidParameter
            EndDraw()
            Dim x1 As Double = FromUserX(Left, page), x2 As Double = FromUserX(Right, page)
            Dim y1 As Double = FromUserY(Bottom, page), y2 As Double = FromUserY(Top, page)
            ' Corners are ordered with Min and Max, so Left/Right and Top/Bottom may come in
            ' either order.
            page.Elements.SetRectangle(key, New PdfRectangle(New XPoint(Math.Min(x1, x2), Math.Min(y1, y2)), New XPoint(Math.Max(x1, x2), Math.Max(y1, y2))))
            Touch()
            Return GdPictureStatus.OK
        End Function

        Private Function AddSizedPage(ByVal Width As Single, ByVal Height As Single, ByVal index As Integer) As GdPictureStatus
            If m_Doc Is Nothing Then Return GdPictureStatus.GenericError
            If Width <= 0 OrElse Height <= 0 Then Return GdPictureStatus.InvalidParameter
            EndDraw()
            Dim page As PdfPage
            ' Any index outside the existing pages appends. Otherwise the new page is inserted
            ' before that index and becomes current.
            If index < 0 OrElse index >= m_Doc.PageCount Then
                page = m_Doc.AddPage()
                m_CurPage = m_Doc.PageCount
            Else
                page = m_Doc.InsertPage(index)
                m_CurPage = index + 1
            End If
            ' The media box starts at 0,0. Example: 210 x 297 in millimetres gives about 595.3 x
            ' 841.9 points.
            page.MediaBox = New PdfRectangle(New XPoint(0, 0), New XPoint(Width * UnitFactor(), Height * UnitFactor()))
            Touch()
            Return GdPictureStatus.OK
        End Function

        ''' <summary>Appends a page of Width x Height in the current unit (points by default) and makes it current.</summary>
        Friend Function NewPage(ByVal Width As Single, ByVal Height As Single) As GdPictureStatus
            Return AddSizedPage(Width, Height, -1)
        End Function

        Friend Function NewPageAt(ByVal Width As Single, ByVal Height As Single, ByVal PageNo As Integer) As GdPictureStatus
            If m_Doc Is Nothing Then Return GdPictureStatus.GenericError
            If Not ValidPage(PageNo) Then Return GdPictureStatus.InvalidParameter
            ' The new page takes number PageNo, and the page that had that number moves one place
            ' later.
            Return AddSizedPage(Width, Height, PageNo - 1)
        End Function

        ''' <summary>Gives the current page a new media box (size in the current unit); the content
        ''' keeps its place from the lower-left corner.</summary>
        Friend Function ResizePage(ByVal Width As Single, ByVal Height As Single) As GdPictureStatus
            Dim page = CurrentPage()
            If page Is Nothing Then Return GdPictureStatus.GenericError
            If Width <= 0 OrElse Height <= 0 Then Return GdPictureStatus.InvalidParameter
            EndDraw()
            Dim mb = page.MediaBox
            ' The lower-left corner stays fixed and only the upper-right corner moves, so content
            ' keeps its place from that corner.
            page.MediaBox = New PdfRectangle(New XPoint(mb.X1, mb.Y1), New XPoint(mb.X1 + Width * UnitFactor(), mb.Y1 + Height * UnitFactor()))
            ' An old crop box could otherwise limit the visible area to the previous size.
            page.Elements.Remove("/CropBox")
            Touch()
            Return GdPictureStatus.OK
        End Function

        ''' <summary>Scales the current page and its content.</summary>
        Friend Function ScalePage(ByVal ScaleX As Single, ByVal ScaleY As Single) As GdPictureStatus
            Dim page = CurrentPage()
            If page Is Nothing Then Return GdPictureStatus.GenericError
            If ScaleX <= 0 OrElse ScaleY <= 0 Then Return GdPictureStatus.InvalidParameter
            EndDraw()
            Dim mb = page.MediaBox
            Dim pre = page.Contents.PrependContent()
            ' The cm operator scales about the media box's lower-left corner; the translation
            ' X1*(1-ScaleX) keeps that corner fixed. Example: X1 = 10 and ScaleX = 2 translate by
            ' -10, so x = 10 stays at 10. Invariant culture keeps the decimal point.
            pre.CreateStream(System.Text.Encoding.ASCII.GetBytes(String.Format(Globalization.CultureInfo.InvariantCulture, "q {0:0.#####} 0 0 {1:0.#####} {2:0.###} {3:0.###} cm" & vbLf, ScaleX, ScaleY, mb.X1 * (1 - ScaleX), mb.Y1 * (1 - ScaleY))))
            Dim post = page.Contents.AppendContent()
            ' The q here and this Q bracket the old content, so the scale does not leak into
            ' content added later.
            post.CreateStream(System.Text.Encoding.ASCII.GetBytes(vbLf & "Q" & vbLf))
            ' The media box grows or shrinks by the same factors from the fixed corner.
            page.MediaBox = New PdfRectangle(New XPoint(mb.X1, mb.Y1), New XPoint(mb.X1 + mb.Width * ScaleX, mb.Y1 + mb.Height * ScaleY))
            page.Elements.Remove("/CropBox")
            Touch()
            Return GdPictureStatus.OK
        End Function

        ''' <summary>Appends a copy of page PageNo of Source (which may be this engine) and makes it current.</summary>
        Friend Function ClonePage(ByVal Source As CTorreZoPDF, ByVal PageNo As Integer) As GdPictureStatus
            If m_Doc Is Nothing OrElse Source Is Nothing OrElse Source.m_Doc Is Nothing Then Return GdPictureStatus.GenericError
            If Not Source.ValidPage(PageNo) Then Return GdPictureStatus.InvalidParameter
            EndDraw()
            Try
                ' Reading the source's committed bytes in Import mode works even when Source is
                ' this engine, since that commit happens before AddPage changes anything.
                Dim src As PdfDocument = PdfReader.Open(New MemoryStream(Source.CommittedBytes()), PdfDocumentOpenMode.Import)
                m_Doc.AddPage(src.Pages(PageNo - 1))
                m_CurPage = m_Doc.PageCount
                Touch()
                Return GdPictureStatus.OK
            Catch ex As Exception
                Return GdPictureStatus.GenericError
            End Try
        End Function

        ''' <summary>Appends Count copies of the current page; the last copy becomes current.</summary>
        Friend Function DuplicatePage(ByVal Count As Integer) As GdPictureStatus
            If CurrentPage() Is Nothing Then Return GdPictureStatus.GenericError
            If Count < 1 Then Return GdPictureStatus.InvalidParameter
            ' The page number is captured before the commit, because CommittedBytes may replace
            ' m_Doc.
            Dim pageNo As Integer = m_CurPage
            EndDraw()
            Try
                Dim src As PdfDocument = PdfReader.Open(New MemoryStream(CommittedBytes()), PdfDocumentOpenMode.Import)
                For i As Integer = 1 To Count
                    ' Each AddPage imports another copy of the same source page.
                    m_Doc.AddPage(src.Pages(pageNo - 1))
                Next
                m_CurPage = m_Doc.PageCount
                Touch()
                Return GdPictureStatus.OK
            Catch ex As Exception
                Return GdPictureStatus.GenericError
            End Try
        End Function

        Friend Function DeletePage(ByVal PageNo As Integer) As GdPictureStatus
            If m_Doc Is Nothing Then Return GdPictureStatus.GenericError
            If Not ValidPage(PageNo) Then Return GdPictureStatus.InvalidParameter
            EndDraw()
            m_Doc.Pages.RemoveAt(PageNo - 1)
            ' The current page is kept in range. After deleting the last remaining page it becomes
            ' 0.
            If m_CurPage > m_Doc.PageCount Then m_CurPage = m_Doc.PageCount
            If m_CurPage < 1 AndAlso m_Doc.PageCount > 0 Then m_CurPage = 1
            Touch()
            Return GdPictureStatus.OK
        End Function

        Friend Function SwapPages(ByVal Page1 As Integer, ByVal Page2 As Integer) As GdPictureStatus
            If m_Doc Is Nothing Then Return GdPictureStatus.GenericError
            If Not ValidPage(Page1) OrElse Not ValidPage(Page2) Then Return GdPictureStatus.InvalidParameter
            If Page1 = Page2 Then Return GdPictureStatus.OK
            EndDraw()
            ' a and b are 0-based, with a less than b.
            Dim a As Integer = Math.Min(Page1, Page2) - 1, b As Integer = Math.Max(Page1, Page2) - 1
            m_Doc.Pages.MovePage(b, a)
            ' The first move puts page b at a and shifts the old page a to a+1. The second move
            ' takes it to b. Example: pages 2 and 5 give a=1, b=4; the order 1,2,3,4,5 becomes
            ' 1,5,3,4,2.
            m_Doc.Pages.MovePage(a + 1, b)
            Touch()
            Return GdPictureStatus.OK
        End Function

        ''' <summary>Moves page PageNo so that it becomes page Destination.</summary>
        Friend Function MovePage(ByVal PageNo As Integer, ByVal Destination As Integer) As GdPictureStatus
            If m_Doc Is Nothing Then Return GdPictureStatus.GenericError
            If Not ValidPage(PageNo) OrElse Not ValidPage(Destination) Then Return GdPictureStatus.InvalidParameter
            EndDraw()
            ' PageNo and Destination are 1-based, while MovePage takes 0-based indexes.
            m_Doc.Pages.MovePage(PageNo - 1, Destination - 1)
            Touch()
            Return GdPictureStatus.OK
        End Function

#End Region

#Region "Units and origin"

        Friend Function GetUnits() As PdfUnitMode
            Return m_Unit
        End Function

        Friend Sub SetUnitMode(ByVal Unit As PdfUnitMode)
            ' Existing content is not converted; only later coordinates and sizes are read in the
            ' new unit.
            m_Unit = Unit
        End Sub

        Friend Function GetOrigin() As PdfOrigin
            Return m_Origin
        End Function

        Friend Sub Origin(ByVal Origin As PdfOrigin)
            ' Like the unit, the origin only changes how later coordinates are read and reported.
            m_Origin = Origin
        End Sub

        ''' <summary>Points per current unit.</summary>
        Private Function UnitFactor() As Double
            ' Millimetres give about 2.8346, centimetres about 28.346 and inches 72. Points, and
            ' any other value, give 1.
            Select Case m_Unit
                Case PdfUnitMode.PdfUnitMillimeter : Return 72.0 / 25.4
                Case PdfUnitMode.PdfUnitCentimeter : Return 72.0 / 2.54
                Case PdfUnitMode.PdfUnitInch : Return 72.0
                Case Else : Return 1.0
            End Select
        End Function

        Private Function OriginRight() As Boolean
            ' The horizontal origin sits at the media box's right edge for both right-hand
            ' origins.
            Return m_Origin = PdfOrigin.PdfOriginTopRight OrElse m_Origin = PdfOrigin.PdfOriginBottomRight
        End Function

        Private Function OriginTop() As Boolean
            ' The vertical origin sits at the media box's top edge for both top origins, with y
            ' then measured downward.
            Return m_Origin = PdfOrigin.PdfOriginTopLeft OrElse m_Origin = PdfOrigin.PdfOriginTopRight
        End Function

        ''' <summary>PDF space (points, y up, media box coordinates) to the user's unit and origin.</summary>
        Private Function ToUserX(ByVal x As Double, ByVal page As PdfPage) As Single
            Dim mb = page.MediaBox
            ' Distance from the media box edge of the origin. Example: box 0 to 595 with a
            ' right-hand origin turns x = 100 into 495 points.
            Dim d As Double = If(OriginRight(), mb.X2 - x, x - mb.X1)
            Return CSng(d / UnitFactor())
        End Function

        Private Function ToUserY(ByVal y As Double, ByVal page As PdfPage) As Single
            Dim mb = page.MediaBox
            ' Example: a 0 to 842 box with a top origin turns y = 800 into 42 points.
            Dim d As Double = If(OriginTop(), mb.Y2 - y, y - mb.Y1)
            Return CSng(d / UnitFactor())
        End Function

        Private Function FromUserX(ByVal x As Double, ByVal page As PdfPage) As Double
            Dim mb = page.MediaBox
            ' The inverse of ToUserX: the user value is scaled to points and measured from the
            ' origin's edge of the media box.
            Dim d As Double = x * UnitFactor()
            Return If(OriginRight(), mb.X2 - d, mb.X1 + d)
        End Function

        Private Function FromUserY(ByVal y As Double, ByVal page As PdfPage) As Double
            Dim mb = page.MediaBox
            Dim d As Double = y * UnitFactor()
            ' With a top origin, user y grows downward from the media box's upper edge.
            Return If(OriginTop(), mb.Y2 - d, mb.Y1 + d)
        End Function

        ''' <summary>User coordinates to XGraphics space (points from the media box top-left, y down).</summary>
        Private Function GX(ByVal x As Double) As Double
            ' Needs a current page; with none, page is Nothing and this fails. Example: media box
            ' X1 = 10 with a left origin maps user x 0 to 10, and then to 0 in XGraphics space.
            Dim page = CurrentPage()
            Return FromUserX(x, page) - page.MediaBox.X1
        End Function

        Private Function GY(ByVal y As Double) As Double
            Dim page = CurrentPage()
            ' Example: a 0 to 842 media box with a bottom-left origin maps user y 100 to 742 from
            ' the top.
            Return page.MediaBox.Y2 - FromUserY(y, page)
        End Function

        ''' <summary>A length in the current unit, in points.</summary>
        Private Function GL(ByVal v As Double) As Double
            ' Lengths only scale; no origin or edge is applied, since a width or radius does not
            ' depend on position.
            Return v * UnitFactor()
        End Function

#End Region

    End Class

End Namespace
