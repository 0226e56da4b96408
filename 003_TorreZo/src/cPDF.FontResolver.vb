Option Strict Off
Option Explicit On

Imports System.IO
Imports PdfSharp.Fonts

''' <summary>
''' Finds font files for PDFsharp (used by cPDF here and by TorsaLio's PDF engine): the TrueType/OpenType files of the system font folders,
''' read by their family and style names, plus the files that AddTrueTypeFontFromFile names.
''' The standard PDF font names (Helvetica, Times, Courier...) and unknown families fall back
''' to a sans, serif or monospaced family that is installed.
''' </summary>
Friend NotInheritable Class PdfFontResolver
    Implements IFontResolver

    ''' <summary>
    ''' Guards the one-time creation in Install, so concurrent first callers cannot build two
    ''' resolvers and scan the font folders twice.
    ''' </summary>
    Private Shared ReadOnly s_Lock As New Object()
    Private Shared s_Instance As PdfFontResolver
    ' face key (family|bold|italic, lower case) -> file path
    Private ReadOnly m_Faces As New Dictionary(Of String, String)
    ''' <summary>
    ''' Lower-case family names in registration order. MapFamily uses the first entry as the
    ''' last-resort fallback.
    ''' </summary>
    Private ReadOnly m_Families As New List(Of String)

    Friend Shared Sub Install()
        SyncLock s_Lock
            ' Only the first call builds the resolver. Later calls return at once, which lets
            ' Instance, NewPdfFile, LoadTTFont and TextWidth all call Install freely.
            If s_Instance Is Nothing Then
                s_Instance = New PdfFontResolver()
                ' The resolver is handed to PDFsharp only if no other resolver is set there
                ' already. Otherwise the instance exists but PDFsharp keeps asking the earlier
                ' one.
                If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = s_Instance
            End If
        End SyncLock
    End Sub

    Friend Shared ReadOnly Property Instance As PdfFontResolver
        Get
            Install()
            Return s_Instance
        End Get
    End Property

    Private Sub New()
        ' Searches the common Unix font folders, HOME/.fonts (falling back to /root/.fonts when
        ' HOME is unset) and the platform's special Fonts folder. Entries that are empty or
        ' missing are skipped below.
        Dim dirs As New List(Of String) From {"/usr/share/fonts", "/usr/local/share/fonts",
            Path.Combine(If(Environment.GetEnvironmentVariable("HOME"), "/root"), ".fonts"),
            Environment.GetFolderPath(Environment.SpecialFolder.Fonts)}
        For Each d In dirs
            If String.IsNullOrEmpty(d) OrElse Not Directory.Exists(d) Then Continue For
            ' Searches recursively, and selects TrueType/OpenType files by extension alone. Any
            ' other file types in those folders are ignored.
            For Each f In Directory.GetFiles(d, "*.*", SearchOption.AllDirectories)
                Dim ext As String = Path.GetExtension(f).ToLowerInvariant()
                If ext = ".ttf" OrElse ext = ".otf" Then RegisterFile(f, Nothing)
            Next
        Next
    End Sub

    ''' <summary>Adds a font file; returns its family name (or the one given), Nothing when unreadable.</summary>
    Friend Function RegisterFile(ByVal file As String, ByVal familyOverride As String) As String
        Dim family As String = Nothing, subFamily As String = Nothing
        If Not ReadNames(file, family, subFamily) Then Return Nothing
        ' An override replaces the name read from the file, so a file can be registered under an
        ' alias. The style still comes from the file's own subfamily.
        If Not String.IsNullOrEmpty(familyOverride) Then family = familyOverride
        Dim sf As String = If(subFamily, "").ToLowerInvariant()
        Dim bold As Boolean = sf.Contains("bold")
        ' Oblique counts as italic. For example, subfamily "Bold Oblique" of family "MyFont" gives
        ' the key "myfont|b|i".
        Dim italic As Boolean = sf.Contains("italic") OrElse sf.Contains("oblique")
        SyncLock m_Faces
            Dim key As String = FaceKey(family, bold, italic)
            ' Without an override, the first file found for a key keeps it and later duplicates
            ' are ignored. With any non-Nothing override, even an empty one, the new file replaces
            ' the entry.
            If Not m_Faces.ContainsKey(key) OrElse familyOverride IsNot Nothing Then m_Faces(key) = file
            If Not m_Families.Contains(family.ToLowerInvariant()) Then m_Families.Add(family.ToLowerInvariant())
        End SyncLock
        Return family
    End Function

    Private Shared Function FaceKey(ByVal family As String, ByVal bold As Boolean, ByVal italic As Boolean) As String
        ' For example, ("MyFont", True, False) gives "myfont|b|", and the regular face gives
        ' "myfont||". This key is also the face name that GetFont receives.
        Return family.ToLowerInvariant() & "|" & If(bold, "b", "") & "|" & If(italic, "i", "")
    End Function

    Friend Function HasFamily(ByVal family As String) As Boolean
        SyncLock m_Faces
            ' Case-insensitive, because m_Families holds lower-case names. Nothing is treated as
            ' an empty name and is not found.
            Return m_Families.Contains(If(family, "").ToLowerInvariant())
        End SyncLock
    End Function

    ''' <summary>An installed family standing for the requested one.</summary>
    Friend Function MapFamily(ByVal family As String) As String
        ' A registered family is returned as the caller spelled it. HasFamily ignores case and
        ' PDFsharp passes the name back through FaceKey, which lower-cases it.
        If HasFamily(family) Then Return family
        Dim f As String = If(family, "").ToLowerInvariant()
        Dim candidates As String()
        If f.Contains("courier") OrElse f.Contains("mono") Then
            candidates = {"Liberation Mono", "DejaVu Sans Mono", "FreeMono"}
        ElseIf f.Contains("times") OrElse f.Contains("serif") AndAlso Not f.Contains("sans") Then
            candidates = {"Liberation Serif", "DejaVu Serif", "FreeSerif"}
        Else
            candidates = {"Liberation Sans", "Arial", "DejaVu Sans", "FreeSans"}
        End If
        For Each c In candidates
            If HasFamily(c) Then Return c
        Next
        SyncLock m_Faces
            ' With none of the listed candidates installed, the first registered family stands in.
            ' With nothing registered, the request is returned unchanged and ResolveTypeface then
            ' finds no face.
            If m_Families.Count > 0 Then Return m_Families(0)
        End SyncLock
        Return family
    End Function

    Public Function ResolveTypeface(ByVal familyName As String, ByVal isBold As Boolean, ByVal isItalic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
        Dim family As String = MapFamily(familyName)
        SyncLock m_Faces
            Dim exact As String = FaceKey(family, isBold, isItalic)
            ' The exact face wins. The key string becomes the face name that PDFsharp later passes
            ' to GetFont.
            If m_Faces.ContainsKey(exact) Then Return New FontResolverInfo(exact)
            Dim plain As String = FaceKey(family, False, False)
            If Not m_Faces.ContainsKey(plain) Then
                For Each k In m_Faces.Keys
                    ' With no regular face, the first key of the family met while enumerating the
                    ' dictionary is used, for example "myfont|b|" when only bold exists.
                    If k.StartsWith(family.ToLowerInvariant() & "|") Then plain = k : Exit For
                Next
            End If
            ' Returning Nothing tells PDFsharp that this resolver has no face for the request.
            If Not m_Faces.ContainsKey(plain) Then Return Nothing
            ' The style is simulated when the family has no such face.
            Return New FontResolverInfo(plain, isBold, isItalic)
        End SyncLock
    End Function

    Public Function GetFont(ByVal faceName As String) As Byte() Implements IFontResolver.GetFont
        Dim file As String = Nothing
        SyncLock m_Faces
            If Not m_Faces.TryGetValue(faceName, file) Then Return Nothing
        End SyncLock
        ' The file is read afresh on each call, outside the lock. Only the dictionary lookup needs
        ' it.
        Return IO.File.ReadAllBytes(file)
    End Function

    ''' <summary>Reads the family (name id 1) and subfamily (name id 2) of a TrueType/OpenType file.</summary>
    Private Shared Function ReadNames(ByVal file As String, ByRef family As String, ByRef subFamily As String) As Boolean
        Try
            Using fs As New FileStream(file, FileMode.Open, FileAccess.Read), br As New BinaryReader(fs)
                ' Follows the OpenType layout: the table count is a big-endian 16-bit value at
                ' byte 4, and the table records start at byte 12.
                fs.Position = 4
                Dim numTables As Integer = ReadU16(br)
                fs.Position = 12
                Dim nameOffset As Long = -1
                ' Each record is 16 bytes: a 4-byte tag, a checksum (skipped), a 32-bit offset and
                ' a length (skipped). Only the offset of the "name" table is kept.
                For i As Integer = 0 To numTables - 1
                    Dim tag As String = System.Text.Encoding.ASCII.GetString(br.ReadBytes(4))
                    br.ReadBytes(4)
                    Dim offset As Long = ReadU32(br)
                    br.ReadBytes(4)
                    If tag = "name" Then nameOffset = offset
                Next
                If nameOffset < 0 Then Return False
                fs.Position = nameOffset
                ' Skips the name table format. Its count and the string storage offset follow, and
                ' that offset is relative to the start of the table.
                ReadU16(br)
                Dim count As Integer = ReadU16(br)
                Dim strOffset As Long = nameOffset + ReadU16(br)
                For i As Integer = 0 To count - 1
                    Dim platform As Integer = ReadU16(br), encoding As Integer = ReadU16(br), lang As Integer = ReadU16(br)
                    Dim nameId As Integer = ReadU16(br), len As Integer = ReadU16(br), off As Integer = ReadU16(br)
                    If nameId <> 1 AndAlso nameId <> 2 Then Continue For
                    ' The string lives elsewhere in the table, so the reader jumps to it and then
                    ' returns to the next 12-byte name record.
                    Dim keep As Long = fs.Position
                    fs.Position = strOffset + off
                    Dim raw As Byte() = br.ReadBytes(len)
                    fs.Position = keep
                    Dim s As String
                    ' Platforms 3 and 0 store UTF-16 big-endian text. Any other platform is read
                    ' as single-byte ASCII.
                    If platform = 3 OrElse platform = 0 Then
                        s = System.Text.Encoding.BigEndianUnicode.GetString(raw)
                    Else
                        s = System.Text.Encoding.ASCII.GetString(raw)
                    End If
                    ' The first name of any platform is taken, but each platform-3 record
                    ' overwrites it. The last platform-3 record in the table therefore decides.
                    If nameId = 1 AndAlso (family Is Nothing OrElse platform = 3) Then family = s
                    If nameId = 2 AndAlso (subFamily Is Nothing OrElse platform = 3) Then subFamily = s
                Next
            End Using
            ' A file counts as readable only if it yields a family name. Short reads, bad offsets
            ' and I/O errors all land in the Catch and give False.
            Return Not String.IsNullOrEmpty(family)
        Catch
            Return False
        End Try
    End Function

    Private Shared Function ReadU16(ByVal br As BinaryReader) As Integer
        Dim b = br.ReadBytes(2)
        ' Big-endian decoding, as in the font file format. Bytes 01 2C give 300.
        Return (CInt(b(0)) << 8) Or b(1)
    End Function

    Private Shared Function ReadU32(ByVal br As BinaryReader) As Long
        Dim b = br.ReadBytes(4)
        ' Big-endian 32-bit value, kept as Long so that offsets above 2^31 stay positive.
        Return (CLng(b(0)) << 24) Or (CLng(b(1)) << 16) Or (CLng(b(2)) << 8) Or b(3)
    End Function

End Class

