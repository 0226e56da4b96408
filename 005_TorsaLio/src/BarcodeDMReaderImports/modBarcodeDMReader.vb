' Binds a native barcode reader DLL through paired 32-bit and 64-bit P/Invoke declarations, and
' exposes one Friend wrapper per entry point that picks the matching declaration from IntPtr.Size.
' The wrappers pass raw IntPtr handles through unchanged. A scanner handle from
' GDBARCODEDMREADER_NewBarScanner feeds SetDibSource, ScanBar, GetBarcodeCount and GetBarcode, and
' each barcode handle from GetBarcode feeds the value, coordinate, column and row getters.
' EnableBarcodedmReader checks that the DLL loads and reports the expected version, and it can
' preload the DLL from the assembly folder. Its result is cached in a module-level flag shared by
' all callers.
Imports System.Runtime.InteropServices
Imports TorsaLio.WinApiInvokes

Namespace BarcodeDMReaderImports
Friend Module modBarcodeDMReader

    ''' <summary>
    ''' These three integer constants are visible to the rest of the assembly, and nothing in this
    ''' module reads them.
    ''' </summary>
    Friend Const BARCODEDMREADER_KEY1 As Integer = 39238
    Friend Const BARCODEDMREADER_KEY2 As Integer = 434356
    Friend Const BARCODEDMREADER_KEY3 As Integer = 324536

    ''' <summary>
    ''' This is the value GDBARCODEDMREADER_GetVersion must return; EnableBarcodedmReader accepts
    ''' the DLL only on an exact match and throws for any other build instead of using it.
    ''' </summary>
    Friend Const GDBARCODEDMREADER_Version As Integer = 200

    ''' <summary>
    ''' These names must stay identical to the ones in the DllImport attributes below, because
    ''' attribute arguments have to be constants; GetPluginFile reuses them for error messages and
    ''' for the LoadLibrary path.
    ''' </summary>
    Private Const BARDMDLL64 As String = "GdPicture.NET.9.barcode.dm.reader.64.dll"
    Private Const BARDMDLL32 As String = "GdPicture.NET.9.barcode.dm.reader.dll"

    ''' <summary>
    ''' IntPtr.Size is 4 in a 32-bit process and 8 in a 64-bit one, so any size other than 4 selects
    ''' the 64-bit file; the result is used only for messages and preloading, never for binding.
    ''' </summary>
    Private Function GetPluginFile() As String
        If IntPtr.Size = 4 Then Return BARDMDLL32 Else Return BARDMDLL64
    End Function

#Region "Prototypes"

    ''' <summary>
    ''' Every entry point below is declared twice under private names ending in 32 and 64, one per
    ''' DLL, with a Friend wrapper of the unsuffixed name choosing between them by IntPtr.Size. The
    ''' runtime binds a P/Invoke declaration on its first call, so the DLL of the other bitness is
    ''' never loaded; adding an entry point means adding all three members with the same EntryPoint
    ''' string.
    ''' </summary>
    <DllImportAttribute(BARDMDLL32, EntryPoint:="GDBARCODEDMREADER_ScanBar", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_ScanBar32(ByVal scanner As IntPtr) As Integer
    End Function
    <DllImportAttribute(BARDMDLL64, EntryPoint:="GDBARCODEDMREADER_ScanBar", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_ScanBar64(ByVal scanner As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' Passes the scanner handle through and returns the native integer result unchanged; its
    ''' meaning is defined by the DLL.
    ''' </summary>
    Friend Function GDBARCODEDMREADER_ScanBar(ByVal scanner As IntPtr) As Integer
        If IntPtr.Size = 4 Then Return GDBARCODEDMREADER_ScanBar32(scanner) Else Return GDBARCODEDMREADER_ScanBar64(scanner)
    End Function

    <DllImportAttribute(BARDMDLL32, EntryPoint:="GDBARCODEDMREADER_FreeBarScanner", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_FreeBarScanner32(ByVal scanner As IntPtr) As Integer
    End Function
    <DllImportAttribute(BARDMDLL64, EntryPoint:="GDBARCODEDMREADER_FreeBarScanner", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_FreeBarScanner64(ByVal scanner As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' Nothing in this module tracks scanner handles, so freeing each one from
    ''' GDBARCODEDMREADER_NewBarScanner exactly once is left to the caller.
    ''' </summary>
    Friend Function GDBARCODEDMREADER_FreeBarScanner(ByVal scanner As IntPtr) As Integer
        If IntPtr.Size = 4 Then Return GDBARCODEDMREADER_FreeBarScanner32(scanner) Else Return GDBARCODEDMREADER_FreeBarScanner64(scanner)
    End Function

    <DllImportAttribute(BARDMDLL32, EntryPoint:="GDBARCODEDMREADER_NewBarScanner", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_NewBarScanner32(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer) As IntPtr
    End Function
    <DllImportAttribute(BARDMDLL64, EntryPoint:="GDBARCODEDMREADER_NewBarScanner", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_NewBarScanner64(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer) As IntPtr
    End Function
    ''' <summary>
    ''' The handle comes back as IntPtr, which is 32 or 64 bits wide to match the process, and the
    ''' three integer arguments reach the DLL unchanged.
    ''' </summary>
    Friend Function GDBARCODEDMREADER_NewBarScanner(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer) As IntPtr
        If IntPtr.Size = 4 Then Return GDBARCODEDMREADER_NewBarScanner32(p1, p2, p3) Else Return GDBARCODEDMREADER_NewBarScanner64(p1, p2, p3)
    End Function

    <DllImportAttribute(BARDMDLL32, EntryPoint:="GDBARCODEDMREADER_SetDibSource", CharSet:=CharSet.Ansi)> _
    Private Sub GDBARCODEDMREADER_SetDibSource32(ByVal scanner As IntPtr, ByVal dib As IntPtr)
    End Sub
    <DllImportAttribute(BARDMDLL64, EntryPoint:="GDBARCODEDMREADER_SetDibSource", CharSet:=CharSet.Ansi)> _
    Private Sub GDBARCODEDMREADER_SetDibSource64(ByVal scanner As IntPtr, ByVal dib As IntPtr)
    End Sub
    ''' <summary>
    ''' The image handle is passed as a raw IntPtr with no ownership handling here, so keeping that
    ''' image alive while the scanner uses it is up to the caller.
    ''' </summary>
    Friend Sub GDBARCODEDMREADER_SetDibSource(ByVal scanner As IntPtr, ByVal dib As IntPtr)
        If IntPtr.Size = 4 Then GDBARCODEDMREADER_SetDibSource32(scanner, dib) Else GDBARCODEDMREADER_SetDibSource64(scanner, dib)
    End Sub

    <DllImportAttribute(BARDMDLL32, EntryPoint:="GDBARCODEDMREADER_GetDibSource", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_GetDibSource32(ByVal scanner As IntPtr) As IntPtr
    End Function
    <DllImportAttribute(BARDMDLL64, EntryPoint:="GDBARCODEDMREADER_GetDibSource", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_GetDibSource64(ByVal scanner As IntPtr) As IntPtr
    End Function
    ''' <summary>
    ''' Returns the image handle the scanner currently holds, as a raw IntPtr.
    ''' </summary>
    Friend Function GDBARCODEDMREADER_GetDibSource(ByVal scanner As IntPtr) As IntPtr
        If IntPtr.Size = 4 Then Return GDBARCODEDMREADER_GetDibSource32(scanner) Else Return GDBARCODEDMREADER_GetDibSource64(scanner)
    End Function

    <DllImportAttribute(BARDMDLL32, EntryPoint:="GDBARCODEDMREADER_GetVersion", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_GetVersion32() As Integer
    End Function
    <DllImportAttribute(BARDMDLL64, EntryPoint:="GDBARCODEDMREADER_GetVersion", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_GetVersion64() As Integer
    End Function
    ''' <summary>
    ''' It takes no handle, so it can be called before any scanner exists; EnableBarcodedmReader
    ''' makes it the first call into the DLL, both to check the version and to find out whether the
    ''' DLL loads at all.
    ''' </summary>
    Friend Function GDBARCODEDMREADER_GetVersion() As Integer
        If IntPtr.Size = 4 Then Return GDBARCODEDMREADER_GetVersion32() Else Return GDBARCODEDMREADER_GetVersion64()
    End Function

    <DllImportAttribute(BARDMDLL32, EntryPoint:="GDBARCODEDMREADER_GetBarcodeCount", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_GetBarcodeCount32(ByVal scanner As IntPtr) As Byte
    End Function
    <DllImportAttribute(BARDMDLL64, EntryPoint:="GDBARCODEDMREADER_GetBarcodeCount", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_GetBarcodeCount64(ByVal scanner As IntPtr) As Byte
    End Function
    ''' <summary>
    ''' The count is marshalled as a single Byte, so the managed value is always within 0 through
    ''' 255.
    ''' </summary>
    Friend Function GDBARCODEDMREADER_GetBarcodeCount(ByVal scanner As IntPtr) As Byte
        If IntPtr.Size = 4 Then Return GDBARCODEDMREADER_GetBarcodeCount32(scanner) Else Return GDBARCODEDMREADER_GetBarcodeCount64(scanner)
    End Function

    <DllImportAttribute(BARDMDLL32, EntryPoint:="GDBARCODEDMREADER_GetBarcodeValue", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_GetBarcodeValue32(ByVal barcode As IntPtr) As IntPtr
    End Function
    <DllImportAttribute(BARDMDLL64, EntryPoint:="GDBARCODEDMREADER_GetBarcodeValue", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_GetBarcodeValue64(ByVal barcode As IntPtr) As IntPtr
    End Function
    ''' <summary>
    ''' This takes a barcode handle from GDBARCODEDMREADER_GetBarcode, not a scanner handle. The
    ''' value comes back as a pointer that is not marshalled to a String, so the caller must read
    ''' the text from native memory, for example with Marshal.PtrToStringAnsi.
    ''' </summary>
    Friend Function GDBARCODEDMREADER_GetBarcodeValue(ByVal barcode As IntPtr) As IntPtr
        If IntPtr.Size = 4 Then Return GDBARCODEDMREADER_GetBarcodeValue32(barcode) Else Return GDBARCODEDMREADER_GetBarcodeValue64(barcode)
    End Function

    <DllImportAttribute(BARDMDLL32, EntryPoint:="GDBARCODEDMREADER_GetBarcodeX1", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_GetBarcodeX132(ByVal barcode As IntPtr) As Integer
    End Function
    <DllImportAttribute(BARDMDLL64, EntryPoint:="GDBARCODEDMREADER_GetBarcodeX1", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_GetBarcodeX164(ByVal barcode As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' The eight X and Y getters share one shape: each takes a barcode handle and returns the DLL's
    ''' integer unchanged, with no ordering or pairing of the points imposed here.
    ''' </summary>
    Friend Function GDBARCODEDMREADER_GetBarcodeX1(ByVal barcode As IntPtr) As Integer
        If IntPtr.Size = 4 Then Return GDBARCODEDMREADER_GetBarcodeX132(barcode) Else Return GDBARCODEDMREADER_GetBarcodeX164(barcode)
    End Function

    <DllImportAttribute(BARDMDLL32, EntryPoint:="GDBARCODEDMREADER_GetBarcodeX2", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_GetBarcodeX232(ByVal barcode As IntPtr) As Integer
    End Function
    <DllImportAttribute(BARDMDLL64, EntryPoint:="GDBARCODEDMREADER_GetBarcodeX2", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_GetBarcodeX264(ByVal barcode As IntPtr) As Integer
    End Function
    Friend Function GDBARCODEDMREADER_GetBarcodeX2(ByVal barcode As IntPtr) As Integer
        If IntPtr.Size = 4 Then Return GDBARCODEDMREADER_GetBarcodeX232(barcode) Else Return GDBARCODEDMREADER_GetBarcodeX264(barcode)
    End Function

    <DllImportAttribute(BARDMDLL32, EntryPoint:="GDBARCODEDMREADER_GetBarcodeX3", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_GetBarcodeX332(ByVal barcode As IntPtr) As Integer
    End Function
    <DllImportAttribute(BARDMDLL64, EntryPoint:="GDBARCODEDMREADER_GetBarcodeX3", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_GetBarcodeX364(ByVal barcode As IntPtr) As Integer
    End Function
    Friend Function GDBARCODEDMREADER_GetBarcodeX3(ByVal barcode As IntPtr) As Integer
        If IntPtr.Size = 4 Then Return GDBARCODEDMREADER_GetBarcodeX332(barcode) Else Return GDBARCODEDMREADER_GetBarcodeX364(barcode)
    End Function

    <DllImportAttribute(BARDMDLL32, EntryPoint:="GDBARCODEDMREADER_GetBarcodeX4", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_GetBarcodeX432(ByVal barcode As IntPtr) As Integer
    End Function
    <DllImportAttribute(BARDMDLL64, EntryPoint:="GDBARCODEDMREADER_GetBarcodeX4", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_GetBarcodeX464(ByVal barcode As IntPtr) As Integer
    End Function
    Friend Function GDBARCODEDMREADER_GetBarcodeX4(ByVal barcode As IntPtr) As Integer
        If IntPtr.Size = 4 Then Return GDBARCODEDMREADER_GetBarcodeX432(barcode) Else Return GDBARCODEDMREADER_GetBarcodeX464(barcode)
    End Function

    <DllImportAttribute(BARDMDLL32, EntryPoint:="GDBARCODEDMREADER_GetBarcodeY1", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_GetBarcodeY132(ByVal barcode As IntPtr) As Integer
    End Function
    <DllImportAttribute(BARDMDLL64, EntryPoint:="GDBARCODEDMREADER_GetBarcodeY1", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_GetBarcodeY164(ByVal barcode As IntPtr) As Integer
    End Function
    Friend Function GDBARCODEDMREADER_GetBarcodeY1(ByVal barcode As IntPtr) As Integer
        If IntPtr.Size = 4 Then Return GDBARCODEDMREADER_GetBarcodeY132(barcode) Else Return GDBARCODEDMREADER_GetBarcodeY164(barcode)
    End Function

    <DllImportAttribute(BARDMDLL32, EntryPoint:="GDBARCODEDMREADER_GetBarcodeY2", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_GetBarcodeY232(ByVal barcode As IntPtr) As Integer
    End Function
    <DllImportAttribute(BARDMDLL64, EntryPoint:="GDBARCODEDMREADER_GetBarcodeY2", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_GetBarcodeY264(ByVal barcode As IntPtr) As Integer
    End Function
    Friend Function GDBARCODEDMREADER_GetBarcodeY2(ByVal barcode As IntPtr) As Integer
        If IntPtr.Size = 4 Then Return GDBARCODEDMREADER_GetBarcodeY232(barcode) Else Return GDBARCODEDMREADER_GetBarcodeY264(barcode)
    End Function

    <DllImportAttribute(BARDMDLL32, EntryPoint:="GDBARCODEDMREADER_GetBarcodeY3", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_GetBarcodeY332(ByVal barcode As IntPtr) As Integer
    End Function
    <DllImportAttribute(BARDMDLL64, EntryPoint:="GDBARCODEDMREADER_GetBarcodeY3", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_GetBarcodeY364(ByVal barcode As IntPtr) As Integer
    End Function
    Friend Function GDBARCODEDMREADER_GetBarcodeY3(ByVal barcode As IntPtr) As Integer
        If IntPtr.Size = 4 Then Return GDBARCODEDMREADER_GetBarcodeY332(barcode) Else Return GDBARCODEDMREADER_GetBarcodeY364(barcode)
    End Function

    <DllImportAttribute(BARDMDLL32, EntryPoint:="GDBARCODEDMREADER_GetBarcodeY4", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_GetBarcodeY432(ByVal barcode As IntPtr) As Integer
    End Function
    <DllImportAttribute(BARDMDLL64, EntryPoint:="GDBARCODEDMREADER_GetBarcodeY4", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_GetBarcodeY464(ByVal barcode As IntPtr) As Integer
    End Function
    Friend Function GDBARCODEDMREADER_GetBarcodeY4(ByVal barcode As IntPtr) As Integer
        If IntPtr.Size = 4 Then Return GDBARCODEDMREADER_GetBarcodeY432(barcode) Else Return GDBARCODEDMREADER_GetBarcodeY464(barcode)
    End Function

    <DllImportAttribute(BARDMDLL32, EntryPoint:="GDBARCODEDMREADER_GetBarcodeColumns", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_GetBarcodeColumns32(ByVal barcode As IntPtr) As Integer
    End Function
    <DllImportAttribute(BARDMDLL64, EntryPoint:="GDBARCODEDMREADER_GetBarcodeColumns", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_GetBarcodeColumns64(ByVal barcode As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' Columns and rows are read from the same barcode handle and returned exactly as the DLL
    ''' reports them.
    ''' </summary>
    Friend Function GDBARCODEDMREADER_GetBarcodeColumns(ByVal barcode As IntPtr) As Integer
        If IntPtr.Size = 4 Then Return GDBARCODEDMREADER_GetBarcodeColumns32(barcode) Else Return GDBARCODEDMREADER_GetBarcodeColumns64(barcode)
    End Function

    <DllImportAttribute(BARDMDLL32, EntryPoint:="GDBARCODEDMREADER_GetBarcodeRows", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_GetBarcodeRows32(ByVal barcode As IntPtr) As Integer
    End Function
    <DllImportAttribute(BARDMDLL64, EntryPoint:="GDBARCODEDMREADER_GetBarcodeRows", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_GetBarcodeRows64(ByVal barcode As IntPtr) As Integer
    End Function
    Friend Function GDBARCODEDMREADER_GetBarcodeRows(ByVal barcode As IntPtr) As Integer
        If IntPtr.Size = 4 Then Return GDBARCODEDMREADER_GetBarcodeRows32(barcode) Else Return GDBARCODEDMREADER_GetBarcodeRows64(barcode)
    End Function

    <DllImportAttribute(BARDMDLL32, EntryPoint:="GDBARCODEDMREADER_GetBarcode", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_GetBarcode32(ByVal scanner As IntPtr, ByVal index As Integer) As IntPtr
    End Function
    <DllImportAttribute(BARDMDLL64, EntryPoint:="GDBARCODEDMREADER_GetBarcode", CharSet:=CharSet.Ansi)> _
    Private Function GDBARCODEDMREADER_GetBarcode64(ByVal scanner As IntPtr, ByVal index As Integer) As IntPtr
    End Function
    ''' <summary>
    ''' The index is passed through with no range check, so keeping it within the count from
    ''' GDBARCODEDMREADER_GetBarcodeCount is left to the caller.
    ''' </summary>
    Friend Function GDBARCODEDMREADER_GetBarcode(ByVal scanner As IntPtr, ByVal index As Integer) As IntPtr
        If IntPtr.Size = 4 Then Return GDBARCODEDMREADER_GetBarcode32(scanner, index) Else Return GDBARCODEDMREADER_GetBarcode64(scanner, index)
    End Function


#End Region

    ''' <summary>
    ''' This flag is shared by every caller of EnableBarcodedmReader. It is set only after a
    ''' matching version check and is never cleared, so later calls skip the native call entirely.
    ''' </summary>
    Private GDDMBCREADER_ENABLED As Boolean = False

    ''' <summary>
    ''' Returns True once the DLL answers GetVersion with the expected value and throws otherwise;
    ''' passing False for TryLoadLib turns off the preload-and-retry step.
    ''' </summary>
    Friend Function EnableBarcodedmReader(Optional ByVal TryLoadLib As Boolean = True) As Boolean
        Dim bError As Boolean = False
        Dim strError As String = ""

        ' When the flag is already set, no native call is made and True is returned at the end.
        If Not GDDMBCREADER_ENABLED Then
            Try
                ' A DLL that cannot be loaded or lacks the entry point surfaces here as an
                ' exception and lands in the Catch below. The Integer result is widened to Double
                ' and compared with the Integer constant, so only an exact match passes and any
                ' other reported value falls through to the version error.
                Dim verDll As Double = GDBARCODEDMREADER_GetVersion()
                If verDll = GDBARCODEDMREADER_Version Then
                    GDDMBCREADER_ENABLED = True
                    Return True
                End If
                ' The version error is only recorded here and thrown after End Try, so the Catch
                ' below never swallows it and no reload is attempted for a wrong version.
                bError = True
                strError = "The version of " & GetPluginFile() & " is invalid. Please update the following dll to latest version: " & getModulePath(GetPluginFile())
            Catch
                ' Preloads the DLL from the folder of the running assembly and retries once; the
                ' retry passes False, so recursion stops after one extra call. With the file
                ' already loaded under the same name, the runtime can bind the DllImport even when
                ' the DLL is not on the normal search path. The LoadLibrary result is ignored, and
                ' a failed load simply shows up as a failure in the retry.
                If TryLoadLib Then
                    LoadLibrary(getAssemblyPath() & "\" & GetPluginFile())
                    Return EnableBarcodedmReader(False)
                End If
                ' Reached only on the retry pass or when the caller turned off preloading. If the
                ' retry itself throws from inside the first call's Catch, that exception
                ' propagates straight out to the original caller.
                bError = True
                strError = "Can not find " & GetPluginFile() & ". Please, copy last version of this dll into your application directory at: " & getAssemblyPath()
            End Try
            ' Both failure paths end here in a plain Exception that carries only the message, so
            ' callers cannot tell a missing DLL from a wrong version by exception type.
            If bError Then
                Throw New Exception(strError)
            End If
        End If
        ' Only reached when the flag was already set, because the success path returns early and
        ' every failure throws.
        Return GDDMBCREADER_ENABLED

    End Function

End Module
End Namespace
