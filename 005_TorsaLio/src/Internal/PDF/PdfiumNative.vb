Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

Namespace Internal.PDF

    ''' <summary>
    ''' Calls into PDFium (the bblanchon.PDFium.Linux NuGet package ships libpdfium.so; Mono maps
    ''' "pdfium" to it through TorsaLio.dll.config). PDFium reads, renders and extracts text.
    ''' PDFium is not thread safe, so every caller locks SyncRoot.
    ''' </summary>
    Friend Module PdfiumNative

        ''' <summary>
        ''' The one lock shared by this module and PdfiumDocument; SaveCopy, EnsureInit and the
        ''' document constructor and Dispose take it around their native calls, and code elsewhere
        ''' has to take it too.
        ''' </summary>
        Friend ReadOnly SyncRoot As New Object()
        ''' <summary>
        ''' Read and set only inside the SyncRoot lock in EnsureInit, so FPDF_InitLibrary runs once
        ''' per process even when several threads open their first document at once.
        ''' </summary>
        Private m_Init As Boolean

        ''' <summary>
        ''' Codes FPDF_GetLastError can return. PdfiumDocument keeps one in LastError when loading
        ''' fails, so a caller can tell a wrong password (FPDF_ERR_PASSWORD) from a damaged file
        ''' (FPDF_ERR_FORMAT).
        ''' </summary>
        Friend Const FPDF_ERR_SUCCESS As Integer = 0
        Friend Const FPDF_ERR_FILE As Integer = 2
        Friend Const FPDF_ERR_FORMAT As Integer = 3
        Friend Const FPDF_ERR_PASSWORD As Integer = 4
        Friend Const FPDF_ERR_SECURITY As Integer = 5

        ''' <summary>
        ''' Render flags, combined with Or and passed as the flags of FPDF_RenderPageBitmap and
        ''' FPDF_FFLDraw. FPDFBitmap_BGRA is instead a format for FPDFBitmap_CreateEx, with four
        ''' bytes per pixel.
        ''' </summary>
        Friend Const FPDF_ANNOT As Integer = &H1
        Friend Const FPDF_GRAYSCALE As Integer = &H8
        Friend Const FPDF_PRINTING As Integer = &H800
        Friend Const FPDFBitmap_BGRA As Integer = 4

        ''' <summary>
        ''' Search flags for FPDFText_FindStart, combined with Or; with neither set, a search
        ''' ignores case and also matches inside words.
        ''' </summary>
        Friend Const FPDF_MATCHCASE As Integer = &H1
        Friend Const FPDF_MATCHWHOLEWORD As Integer = &H2

        Friend Sub EnsureInit()
            SyncLock SyncRoot
                If Not m_Init Then
                    FPDF_InitLibrary()
                    m_Init = True
                End If
            End SyncLock
        End Sub

        <DllImport("pdfium")> Friend Sub FPDF_InitLibrary()
        End Sub
        <DllImport("pdfium")> Friend Function FPDF_GetLastError() As Integer
        End Function
        ''' <summary>
        ''' PDFium reads the document from data for as long as it stays open, which is why
        ''' PdfiumDocument keeps its copy in m_Mem until Dispose.
        ''' </summary>
        <DllImport("pdfium", CharSet:=CharSet.Ansi)> Friend Function FPDF_LoadMemDocument(ByVal data As IntPtr, ByVal size As Integer, ByVal password As String) As IntPtr
        End Function
        <DllImport("pdfium")> Friend Sub FPDF_CloseDocument(ByVal doc As IntPtr)
        End Sub
        <DllImport("pdfium")> Friend Function FPDF_GetPageCount(ByVal doc As IntPtr) As Integer
        End Function
        <DllImport("pdfium")> Friend Function FPDF_LoadPage(ByVal doc As IntPtr, ByVal index As Integer) As IntPtr
        End Function
        <DllImport("pdfium")> Friend Sub FPDF_ClosePage(ByVal page As IntPtr)
        End Sub
        <DllImport("pdfium")> Friend Function FPDF_GetPageWidthF(ByVal page As IntPtr) As Single
        End Function
        <DllImport("pdfium")> Friend Function FPDF_GetPageHeightF(ByVal page As IntPtr) As Single
        End Function
        ''' <summary>
        ''' Returns nonzero on success and writes the version times ten into version, so a PDF 1.7
        ''' file gives 17.
        ''' </summary>
        <DllImport("pdfium")> Friend Function FPDF_GetFileVersion(ByVal doc As IntPtr, ByRef version As Integer) As Integer
        End Function
        <DllImport("pdfium")> Friend Function FPDF_GetDocPermissions(ByVal doc As IntPtr) As UInteger
        End Function
        <DllImport("pdfium")> Friend Function FPDF_GetDocUserPermissions(ByVal doc As IntPtr) As UInteger
        End Function
        <DllImport("pdfium")> Friend Function FPDF_GetSecurityHandlerRevision(ByVal doc As IntPtr) As Integer
        End Function
        ''' <summary>
        ''' buflen and the result count bytes of a UTF-16LE value with its terminator; a first call
        ''' with buflen 0 gives the size to allocate, and FromWide then decodes half that many
        ''' characters.
        ''' </summary>
        <DllImport("pdfium", CharSet:=CharSet.Ansi)> Friend Function FPDF_GetMetaText(ByVal doc As IntPtr, ByVal tag As String, ByVal buffer As Byte(), ByVal buflen As ULong) As ULong
        End Function

        ''' <summary>
        ''' Flags for SaveCopy: FPDF_INCREMENTAL appends changes after the original bytes, while
        ''' FPDF_NO_INCREMENTAL writes the whole file anew.
        ''' </summary>
        Friend Const FPDF_INCREMENTAL As Integer = 1
        Friend Const FPDF_NO_INCREMENTAL As Integer = 2
        Friend Const FPDF_REMOVE_SECURITY As Integer = 3

        ''' <summary>
        ''' Cdecl must match the way PDFium calls WriteBlock; a nonzero return tells it the block
        ''' was written.
        ''' </summary>
        <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
        Friend Delegate Function WriteBlockProc(ByVal pThis As IntPtr, ByVal pData As IntPtr, ByVal size As ULong) As Integer

        ''' <summary>
        ''' Sequential layout keeps version first and then the callback pointer, the order PDFium
        ''' reads them in.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Friend Structure FPDF_FILEWRITE
            Friend version As Integer
            Friend WriteBlock As IntPtr
        End Structure

        <DllImport("pdfium")> Friend Function FPDF_SaveAsCopy(ByVal doc As IntPtr, ByRef fileWrite As FPDF_FILEWRITE, ByVal flags As Integer) As Integer
        End Function

        ''' <summary>Writes the document through FPDF_SaveAsCopy and returns the bytes, or Nothing.</summary>
        Friend Function SaveCopy(ByVal doc As IntPtr, ByVal flags As Integer) As Byte()
            ' PDFium hands its output to proc in blocks, in file order, and each block is appended
            ' here, so ms ends up holding the whole file.
            Dim ms As New IO.MemoryStream()
            Dim proc As WriteBlockProc = Function(pThis As IntPtr, pData As IntPtr, size As ULong) As Integer
                                             ' A zero-size block gives buf(-1), an empty array, so
                                             ' nothing is copied or written for it.
                                             Dim buf(CInt(size) - 1) As Byte
                                             If size > 0UL Then Marshal.Copy(pData, buf, 0, CInt(size))
                                             ms.Write(buf, 0, buf.Length)
                                             ' Returning 0 here would make PDFium abort the save.
                                             Return 1
                                         End Function
            Dim fw As New FPDF_FILEWRITE()
            fw.version = 1
            ' The function pointer alone does not keep the delegate alive; the KeepAlive after the
            ' call does that.
            fw.WriteBlock = Marshal.GetFunctionPointerForDelegate(proc)
            Dim ok As Integer
            SyncLock SyncRoot
                ' FPDF_SaveAsCopy calls proc synchronously, so all blocks are in ms before the
                ' lock is released.
                ok = FPDF_SaveAsCopy(doc, fw, flags)
            End SyncLock
            ' Keeps the delegate, and with it the closure over ms, reachable until FPDF_SaveAsCopy
            ' has returned; otherwise the collector could reclaim it while PDFium still calls
            ' through the pointer.
            GC.KeepAlive(proc)
            ' A failed save returns Nothing and drops any bytes already gathered, so a caller
            ' never receives a partial file.
            If ok = 0 Then Return Nothing
            Return ms.ToArray()
        End Function

        ''' <summary>
        ''' With firstScan IntPtr.Zero PDFium allocates the pixels itself; a BGRA row then holds
        ''' four bytes per pixel, 400 pixels needing at least 1600 bytes, and FPDFBitmap_GetStride
        ''' reports the actual length.
        ''' </summary>
        <DllImport("pdfium")> Friend Function FPDFBitmap_CreateEx(ByVal width As Integer, ByVal height As Integer, ByVal format As Integer, ByVal firstScan As IntPtr, ByVal stride As Integer) As IntPtr
        End Function
        ''' <summary>
        ''' color is ARGB packed into a UInteger, so &amp;HFFFFFFFFUI fills with opaque white.
        ''' </summary>
        <DllImport("pdfium")> Friend Sub FPDFBitmap_FillRect(ByVal bitmap As IntPtr, ByVal left As Integer, ByVal top As Integer, ByVal width As Integer, ByVal height As Integer, ByVal color As UInteger)
        End Sub
        <DllImport("pdfium")> Friend Sub FPDFBitmap_Destroy(ByVal bitmap As IntPtr)
        End Sub
        <DllImport("pdfium")> Friend Sub FPDF_RenderPageBitmap(ByVal bitmap As IntPtr, ByVal page As IntPtr, ByVal startX As Integer, ByVal startY As Integer, ByVal sizeX As Integer, ByVal sizeY As Integer, ByVal rotate As Integer, ByVal flags As Integer)
        End Sub

        ''' <summary>FPDF_FORMFILLINFO of version 1: the version, then 15 callbacks and m_pJsPlatform,
        ''' all left null (PDFium calls no null callback and runs no JavaScript without a platform).</summary>
        <StructLayout(LayoutKind.Sequential)>
        Friend Structure FPDF_FORMFILLINFO
            Friend version As Integer
            ''' <summary>
            ''' SizeConst 16 makes StructureToPtr require an array of 16 elements.
            ''' </summary>
            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Friend callbacks As IntPtr()
        End Structure

        <DllImport("pdfium")> Friend Function FPDFDOC_InitFormFillEnvironment(ByVal doc As IntPtr, ByVal formInfo As IntPtr) As IntPtr
        End Function
        <DllImport("pdfium")> Friend Sub FPDFDOC_ExitFormFillEnvironment(ByVal form As IntPtr)
        End Sub
        <DllImport("pdfium")> Friend Sub FORM_OnAfterLoadPage(ByVal page As IntPtr, ByVal form As IntPtr)
        End Sub
        <DllImport("pdfium")> Friend Sub FORM_OnBeforeClosePage(ByVal page As IntPtr, ByVal form As IntPtr)
        End Sub
        <DllImport("pdfium")> Friend Sub FPDF_FFLDraw(ByVal form As IntPtr, ByVal bitmap As IntPtr, ByVal page As IntPtr, ByVal startX As Integer, ByVal startY As Integer, ByVal sizeX As Integer, ByVal sizeY As Integer, ByVal rotate As Integer, ByVal flags As Integer)
        End Sub

        ''' <summary>Draws the form fields (widgets) of a page over its rendering in bitmap, which
        ''' FPDF_RenderPageBitmap leaves out: through a form-fill environment opened for this draw, its
        ''' FPDF_FORMFILLINFO held in unmanaged memory until the environment is closed.</summary>
        Friend Sub DrawFormFields(ByVal doc As IntPtr, ByVal page As IntPtr, ByVal bitmap As IntPtr, ByVal startX As Integer, ByVal startY As Integer, ByVal sizeX As Integer, ByVal sizeY As Integer, ByVal rotate As Integer, ByVal flags As Integer)
            ' New IntPtr(15) {} has upper bound 15, giving 16 elements that all stay IntPtr.Zero,
            ' which matches SizeConst.
            Dim info As New FPDF_FORMFILLINFO With {.version = 1, .callbacks = New IntPtr(15) {}}
            Dim mem As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(info))
            ' fDeleteOld is False because mem is freshly allocated and holds no earlier structure
            ' to release.
            Marshal.StructureToPtr(info, mem, False)
            Dim form As IntPtr = FPDFDOC_InitFormFillEnvironment(doc, mem)
            ' A zero handle means no environment: nothing is drawn, and the bitmap keeps only the
            ' page rendering.
            If form <> IntPtr.Zero Then
                ' The page is attached before drawing and detached before the environment closes,
                ' in the reverse order of its setup.
                FORM_OnAfterLoadPage(page, form)
                FPDF_FFLDraw(form, bitmap, page, startX, startY, sizeX, sizeY, rotate, flags)
                FORM_OnBeforeClosePage(page, form)
                FPDFDOC_ExitFormFillEnvironment(form)
            End If
            ' Runs whether or not an environment was opened, and only after it has been exited.
            Marshal.FreeHGlobal(mem)
        End Sub

        <DllImport("pdfium")> Friend Function FPDFText_LoadPage(ByVal page As IntPtr) As IntPtr
        End Function
        <DllImport("pdfium")> Friend Sub FPDFText_ClosePage(ByVal textPage As IntPtr)
        End Sub
        <DllImport("pdfium")> Friend Function FPDFText_CountChars(ByVal textPage As IntPtr) As Integer
        End Function
        ''' <summary>
        ''' result needs (count + 1) * 2 bytes for UTF-16LE plus a terminator. The return is the
        ''' number of characters written, terminator included, which FromWide takes and trims.
        ''' </summary>
        <DllImport("pdfium")> Friend Function FPDFText_GetText(ByVal textPage As IntPtr, ByVal start As Integer, ByVal count As Integer, ByVal result As Byte()) As Integer
        End Function
        <DllImport("pdfium")> Friend Function FPDFText_GetUnicode(ByVal textPage As IntPtr, ByVal index As Integer) As UInteger
        End Function
        ''' <summary>
        ''' The argument order here (left, right, bottom, top) differs from that of
        ''' FPDFText_GetBoundedText and FPDFPageObj_GetBounds, and each must match its native
        ''' signature.
        ''' </summary>
        <DllImport("pdfium")> Friend Function FPDFText_GetCharBox(ByVal textPage As IntPtr, ByVal index As Integer, ByRef left As Double, ByRef right As Double, ByRef bottom As Double, ByRef top As Double) As Integer
        End Function
        <DllImport("pdfium")> Friend Function FPDFText_GetBoundedText(ByVal textPage As IntPtr, ByVal left As Double, ByVal top As Double, ByVal right As Double, ByVal bottom As Double, ByVal buffer As Byte(), ByVal bufLen As Integer) As Integer
        End Function
        ''' <summary>
        ''' findWhat takes the bytes from WideZ. The handle is advanced with FindNext until it
        ''' returns 0, each match is read through GetSchResultIndex and GetSchCount, and the handle
        ''' is then released with FindClose.
        ''' </summary>
        <DllImport("pdfium")> Friend Function FPDFText_FindStart(ByVal textPage As IntPtr, ByVal findWhat As Byte(), ByVal flags As Integer, ByVal startIndex As Integer) As IntPtr
        End Function
        <DllImport("pdfium")> Friend Function FPDFText_FindNext(ByVal handle As IntPtr) As Integer
        End Function
        <DllImport("pdfium")> Friend Function FPDFText_GetSchResultIndex(ByVal handle As IntPtr) As Integer
        End Function
        <DllImport("pdfium")> Friend Function FPDFText_GetSchCount(ByVal handle As IntPtr) As Integer
        End Function
        <DllImport("pdfium")> Friend Sub FPDFText_FindClose(ByVal handle As IntPtr)
        End Sub

        <DllImport("pdfium")> Friend Function FPDFPage_CountObjects(ByVal page As IntPtr) As Integer
        End Function
        <DllImport("pdfium")> Friend Function FPDFPage_GetObject(ByVal page As IntPtr, ByVal index As Integer) As IntPtr
        End Function
        ''' <summary>
        ''' The result is compared with the FPDF_PAGEOBJ_ constants below.
        ''' </summary>
        <DllImport("pdfium")> Friend Function FPDFPageObj_GetType(ByVal obj As IntPtr) As Integer
        End Function

        ''' <summary>
        ''' An affine transform mapping (x, y) to (a*x + c*y + e, b*x + d*y + f), in PDF page units.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Friend Structure FS_MATRIX
            Friend a As Single
            Friend b As Single
            Friend c As Single
            Friend d As Single
            Friend e As Single
            Friend f As Single
        End Structure

        ''' <summary>
        ''' Field order and types must match the native structure, because
        ''' FPDFImageObj_GetImageMetadata fills it in place through ByRef.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Friend Structure FPDF_IMAGEOBJ_METADATA
            Friend width As UInteger
            Friend height As UInteger
            Friend horizontal_dpi As Single
            Friend vertical_dpi As Single
            Friend bits_per_pixel As UInteger
            Friend colorspace As Integer
            Friend marked_content_id As Integer
        End Structure

        <DllImport("pdfium")> Friend Function FPDFPageObj_GetMatrix(ByVal obj As IntPtr, ByRef matrix As FS_MATRIX) As Integer
        End Function
        <DllImport("pdfium")> Friend Function FPDFPageObj_GetBounds(ByVal obj As IntPtr, ByRef left As Single, ByRef bottom As Single, ByRef right As Single, ByRef top As Single) As Integer
        End Function
        <DllImport("pdfium")> Friend Function FPDFImageObj_GetImageMetadata(ByVal obj As IntPtr, ByVal page As IntPtr, ByRef metadata As FPDF_IMAGEOBJ_METADATA) As Integer
        End Function
        <DllImport("pdfium")> Friend Function FPDFImageObj_GetBitmap(ByVal obj As IntPtr) As IntPtr
        End Function
        <DllImport("pdfium")> Friend Function FPDFBitmap_GetWidth(ByVal bitmap As IntPtr) As Integer
        End Function
        <DllImport("pdfium")> Friend Function FPDFBitmap_GetHeight(ByVal bitmap As IntPtr) As Integer
        End Function
        <DllImport("pdfium")> Friend Function FPDFBitmap_GetStride(ByVal bitmap As IntPtr) As Integer
        End Function
        <DllImport("pdfium")> Friend Function FPDFBitmap_GetFormat(ByVal bitmap As IntPtr) As Integer
        End Function
        <DllImport("pdfium")> Friend Function FPDFBitmap_GetBuffer(ByVal bitmap As IntPtr) As IntPtr
        End Function

        Friend Const FPDF_PAGEOBJ_TEXT As Integer = 1
        Friend Const FPDF_PAGEOBJ_PATH As Integer = 2
        Friend Const FPDF_PAGEOBJ_IMAGE As Integer = 3
        Friend Const FPDF_PAGEOBJ_SHADING As Integer = 4
        Friend Const FPDF_PAGEOBJ_FORM As Integer = 5

        ''' <summary>A UTF-16LE, zero-terminated copy of a string, as PDFium's FPDF_WIDESTRING wants.</summary>
        Friend Function WideZ(ByVal s As String) As Byte()
            ' "ab" gives the six bytes 61 00 62 00 00 00; Nothing is treated as "", giving just
            ' the two zero bytes.
            Return System.Text.Encoding.Unicode.GetBytes(If(s, "") & ChrW(0))
        End Function

        ''' <summary>Decodes a UTF-16LE buffer of count characters, dropping a trailing zero.</summary>
        Friend Function FromWide(ByVal buf As Byte(), ByVal count As Integer) As String
            ' Covers a count of 0 or a negative count coming back from a call that wrote nothing.
            If count <= 0 Then Return ""
            ' count is in characters, so 5 reads 10 bytes, capped at the buffer length so that a
            ' short buffer cannot overrun.
            Dim s As String = System.Text.Encoding.Unicode.GetString(buf, 0, Math.Min(buf.Length, count * 2))
            ' Removes every trailing zero, so "abcd" followed by its terminator comes back as
            ' "abcd".
            Return s.TrimEnd(ChrW(0))
        End Function

    End Module

    ''' <summary>A PDFium document opened from a byte array held in unmanaged memory for its life.</summary>
    Friend NotInheritable Class PdfiumDocument
        Implements IDisposable

        ''' <summary>
        ''' The unmanaged copy of the document bytes; it has to outlive Handle, since PDFium keeps
        ''' reading from it.
        ''' </summary>
        Private m_Mem As IntPtr
        Friend Handle As IntPtr
        ''' <summary>
        ''' Set only when loading fails; an open document leaves it at 0.
        ''' </summary>
        Friend LastError As Integer

        Friend Sub New(ByVal data As Byte(), ByVal password As String)
            PdfiumNative.EnsureInit()
            ' The bytes are copied out of the managed array, so the collector can neither move nor
            ' free what PDFium reads.
            m_Mem = Marshal.AllocHGlobal(data.Length)
            Marshal.Copy(data, 0, m_Mem, data.Length)
            SyncLock PdfiumNative.SyncRoot
                Handle = PdfiumNative.FPDF_LoadMemDocument(m_Mem, data.Length, password)
                ' FPDF_GetLastError is read inside the same lock, so no other PDFium call can
                ' replace the error before it is read.
                If Handle = IntPtr.Zero Then LastError = PdfiumNative.FPDF_GetLastError()
            End SyncLock
        End Sub

        Friend ReadOnly Property IsOpen As Boolean
            Get
                Return Handle <> IntPtr.Zero
            End Get
        End Property

        Friend Sub Dispose() Implements IDisposable.Dispose
            SyncLock PdfiumNative.SyncRoot
                ' The document is closed before m_Mem is freed below, because PDFium may still
                ' touch that memory until it is closed.
                If Handle <> IntPtr.Zero Then PdfiumNative.FPDF_CloseDocument(Handle)
                ' Zeroing both fields makes a second Dispose do nothing.
                Handle = IntPtr.Zero
            End SyncLock
            If m_Mem <> IntPtr.Zero Then Marshal.FreeHGlobal(m_Mem)
            m_Mem = IntPtr.Zero
        End Sub

    End Class

End Namespace
