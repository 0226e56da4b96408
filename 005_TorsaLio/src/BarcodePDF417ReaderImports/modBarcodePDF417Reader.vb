' Declares the entry points of a native barcode reader library twice, once against a 32-bit file
' and once against a 64-bit file, and routes each call to the one that matches the running
' process. DllImport needs a constant library name, so each native function gets a private 32-bit
' declaration, a private 64-bit declaration and a Friend wrapper that checks IntPtr.Size on every
' call. EnableBarcodedmReader probes the library by asking for its version and compares it with a
' minimum. If the probe fails, it tries once to load the file from the assembly's directory and
' then retries. Success is cached in a module-level flag, so the probe runs again only until it
' first succeeds.
Option Explicit On

Imports System.IO
Imports System.Security.Permissions
Imports TorsaLio.WinApiInvokes
Imports System.Runtime.InteropServices

Namespace BarcodePDF417ReaderImports
Module modBarcodePDF417Reader

    Friend Const BARCODEPDF417READER_KEY1 As Integer = 12345
    Friend Const BARCODEPDF417READER_KEY2 As Integer = 54128
    Friend Const BARCODEPDF417READER_KEY3 As Integer = 215697
    ''' <summary>
    ''' Lowest version number the native library may report. EnableBarcodedmReader enables the
    ''' reader only when GetVersion returns at least this value.
    ''' </summary>
    Friend Const GDBARCODEPDF417READER_Version As Integer = 100

    ''' <summary>
    ''' File names used by both the DllImport declarations and the load fallback, so a renamed file
    ''' must be changed here in one place. The fallback builds its path from these same names.
    ''' </summary>
    Private Const BARPDF417DLL64 As String = "TorreZo.NET.9.barcode.pdf417.reader.64.dll"
    Private Const BARPDF417DLL32 As String = "TorreZo.NET.9.barcode.pdf417.reader.dll"

    ''' <summary>
    ''' IntPtr.Size is 4 in a 32-bit process and 8 in a 64-bit one. So this picks the file name the
    ''' P/Invoke declarations of the current bitness resolve to, for load attempts and error
    ''' messages.
    ''' </summary>
    Private Function GetPluginFile() As String
        If IntPtr.Size = 4 Then Return BARPDF417DLL32 Else Return BARPDF417DLL64
    End Function

    ''' <summary>
    ''' The 32-bit declarations bind only to the 32-bit file and the 64-bit ones only to the 64-bit
    ''' file. Calling the one that does not match the process would try to load a library of the
    ''' wrong bitness, which is why only the wrappers below are Friend.
    ''' </summary>
    <DllImport(BARPDF417DLL32, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_ScanBar")>
    Private Function GDBARCODEPDF417READER_ScanBar32(scanner As IntPtr) As Integer
    End Function
    <DllImport(BARPDF417DLL64, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_ScanBar")>
    Private Function GDBARCODEPDF417READER_ScanBar64(scanner As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' Each wrapper repeats the same IntPtr.Size test as GetPluginFile, so a call always lands in
    ''' the library whose name GetPluginFile reports. Any load or entry-point failure surfaces here
    ''' as an exception from the native binding.
    ''' </summary>
    Friend Function GDBARCODEPDF417READER_ScanBar(scanner As IntPtr) As Integer
        If IntPtr.Size = 4 Then
            Return GDBARCODEPDF417READER_ScanBar32(scanner)
        Else
            Return GDBARCODEPDF417READER_ScanBar64(scanner)
        End If
    End Function

    <DllImport(BARPDF417DLL32, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_FreeBarScanner")>
    Private Function GDBARCODEPDF417READER_FreeBarScanner32(scanner As IntPtr) As Integer
    End Function
    <DllImport(BARPDF417DLL64, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_FreeBarScanner")>
    Private Function GDBARCODEPDF417READER_FreeBarScanner64(scanner As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' Passes the scanner pointer back to the native side and returns its Integer result unchanged.
    ''' The wrapper does not check for a null or already released pointer.
    ''' </summary>
    Friend Function GDBARCODEPDF417READER_FreeBarScanner(scanner As IntPtr) As Integer
        If IntPtr.Size = 4 Then
            Return GDBARCODEPDF417READER_FreeBarScanner32(scanner)
        Else
            Return GDBARCODEPDF417READER_FreeBarScanner64(scanner)
        End If
    End Function

    <DllImport(BARPDF417DLL32, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_NewBarScanner")>
    Private Function GDBARCODEPDF417READER_NewBarScanner32(p1 As Integer, p2 As Integer, p3 As Integer) As IntPtr
    End Function
    <DllImport(BARPDF417DLL64, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_NewBarScanner")>
    Private Function GDBARCODEPDF417READER_NewBarScanner64(p1 As Integer, p2 As Integer, p3 As Integer) As IntPtr
    End Function
    ''' <summary>
    ''' Returns the native scanner pointer that the scanner-taking functions in this module receive.
    ''' The three Integer arguments are forwarded as given, in the same order, with no checks.
    ''' </summary>
    Friend Function GDBARCODEPDF417READER_NewBarScanner(p1 As Integer, p2 As Integer, p3 As Integer) As IntPtr
        If IntPtr.Size = 4 Then
            Return GDBARCODEPDF417READER_NewBarScanner32(p1, p2, p3)
        Else
            Return GDBARCODEPDF417READER_NewBarScanner64(p1, p2, p3)
        End If
    End Function

    <DllImport(BARPDF417DLL32, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_SetDibSource")>
    Private Sub GDBARCODEPDF417READER_SetDibSource32(scanner As IntPtr, dib As IntPtr)
    End Sub
    <DllImport(BARPDF417DLL64, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_SetDibSource")>
    Private Sub GDBARCODEPDF417READER_SetDibSource64(scanner As IntPtr, dib As IntPtr)
    End Sub
    ''' <summary>
    ''' Hands a device-independent-bitmap pointer to the scanner. Nothing here copies or frees the
    ''' bitmap, so its lifetime is managed outside this wrapper.
    ''' </summary>
    Friend Sub GDBARCODEPDF417READER_SetDibSource(scanner As IntPtr, dib As IntPtr)
        If IntPtr.Size = 4 Then
            GDBARCODEPDF417READER_SetDibSource32(scanner, dib)
        Else
            GDBARCODEPDF417READER_SetDibSource64(scanner, dib)
        End If
    End Sub

    <DllImport(BARPDF417DLL32, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_GetDibSource")>
    Private Function GDBARCODEPDF417READER_GetDibSource32(scanner As IntPtr) As IntPtr
    End Function
    <DllImport(BARPDF417DLL64, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_GetDibSource")>
    Private Function GDBARCODEPDF417READER_GetDibSource64(scanner As IntPtr) As IntPtr
    End Function
    ''' <summary>
    ''' Returns whatever bitmap pointer the native side holds for the scanner. It comes back as a
    ''' raw IntPtr with no conversion.
    ''' </summary>
    Friend Function GDBARCODEPDF417READER_GetDibSource(scanner As IntPtr) As IntPtr
        If IntPtr.Size = 4 Then
            Return GDBARCODEPDF417READER_GetDibSource32(scanner)
        Else
            Return GDBARCODEPDF417READER_GetDibSource64(scanner)
        End If
    End Function

    <DllImport(BARPDF417DLL32, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_GetVersion")>
    Private Function GDBARCODEPDF417READER_GetVersion32() As Integer
    End Function
    <DllImport(BARPDF417DLL64, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_GetVersion")>
    Private Function GDBARCODEPDF417READER_GetVersion64() As Integer
    End Function
    ''' <summary>
    ''' EnableBarcodedmReader calls this first. Because it takes no arguments and has no side
    ''' effects visible here, it doubles as the probe of whether the native file can be found and
    ''' bound at all.
    ''' </summary>
    Friend Function GDBARCODEPDF417READER_GetVersion() As Integer
        If IntPtr.Size = 4 Then
            Return GDBARCODEPDF417READER_GetVersion32()
        Else
            Return GDBARCODEPDF417READER_GetVersion64()
        End If
    End Function

    <DllImport(BARPDF417DLL32, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_GetBarcodeCount")>
    Private Function GDBARCODEPDF417READER_GetBarcodeCount32(scanner As IntPtr) As Byte
    End Function
    <DllImport(BARPDF417DLL64, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_GetBarcodeCount")>
    Private Function GDBARCODEPDF417READER_GetBarcodeCount64(scanner As IntPtr) As Byte
    End Function
    ''' <summary>
    ''' The count is marshalled as a single unsigned byte, so the wrapper can only ever report
    ''' values from 0 to 255.
    ''' </summary>
    Friend Function GDBARCODEPDF417READER_GetBarcodeCount(scanner As IntPtr) As Byte
        If IntPtr.Size = 4 Then
            Return GDBARCODEPDF417READER_GetBarcodeCount32(scanner)
        Else
            Return GDBARCODEPDF417READER_GetBarcodeCount64(scanner)
        End If
    End Function

    <DllImport(BARPDF417DLL32, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_GetBarcodeValue")>
    Private Function GDBARCODEPDF417READER_GetBarcodeValue32(barcode As IntPtr) As IntPtr
    End Function
    <DllImport(BARPDF417DLL64, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_GetBarcodeValue")>
    Private Function GDBARCODEPDF417READER_GetBarcodeValue64(barcode As IntPtr) As IntPtr
    End Function
    ''' <summary>
    ''' Returns a raw pointer; CharSet.Ansi has no effect on an IntPtr return. The value text is
    ''' therefore not converted to a String here and has to be read from the pointer by the caller.
    ''' </summary>
    Friend Function GDBARCODEPDF417READER_GetBarcodeValue(barcode As IntPtr) As IntPtr
        If IntPtr.Size = 4 Then
            Return GDBARCODEPDF417READER_GetBarcodeValue32(barcode)
        Else
            Return GDBARCODEPDF417READER_GetBarcodeValue64(barcode)
        End If
    End Function

    <DllImport(BARPDF417DLL32, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_GetBarcodeX1")>
    Private Function GDBARCODEPDF417READER_GetBarcodeX132(barcode As IntPtr) As Integer
    End Function
    <DllImport(BARPDF417DLL64, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_GetBarcodeX1")>
    Private Function GDBARCODEPDF417READER_GetBarcodeX164(barcode As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' The X1 to X4 and Y1 to Y4 wrappers all follow one pattern. Each takes the same handle and
    ''' returns one Integer straight from the native function of the matching name.
    ''' </summary>
    Friend Function GDBARCODEPDF417READER_GetBarcodeX1(barcode As IntPtr) As Integer
        If IntPtr.Size = 4 Then
            Return GDBARCODEPDF417READER_GetBarcodeX132(barcode)
        Else
            Return GDBARCODEPDF417READER_GetBarcodeX164(barcode)
        End If
    End Function

    <DllImport(BARPDF417DLL32, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_GetBarcodeX2")>
    Private Function GDBARCODEPDF417READER_GetBarcodeX232(barcode As IntPtr) As Integer
    End Function
    <DllImport(BARPDF417DLL64, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_GetBarcodeX2")>
    Private Function GDBARCODEPDF417READER_GetBarcodeX264(barcode As IntPtr) As Integer
    End Function
    Friend Function GDBARCODEPDF417READER_GetBarcodeX2(barcode As IntPtr) As Integer
        If IntPtr.Size = 4 Then
            Return GDBARCODEPDF417READER_GetBarcodeX232(barcode)
        Else
            Return GDBARCODEPDF417READER_GetBarcodeX264(barcode)
        End If
    End Function

    <DllImport(BARPDF417DLL32, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_GetBarcodeX3")>
    Private Function GDBARCODEPDF417READER_GetBarcodeX332(barcode As IntPtr) As Integer
    End Function
    <DllImport(BARPDF417DLL64, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_GetBarcodeX3")>
    Private Function GDBARCODEPDF417READER_GetBarcodeX364(barcode As IntPtr) As Integer
    End Function
    Friend Function GDBARCODEPDF417READER_GetBarcodeX3(barcode As IntPtr) As Integer
        If IntPtr.Size = 4 Then
            Return GDBARCODEPDF417READER_GetBarcodeX332(barcode)
        Else
            Return GDBARCODEPDF417READER_GetBarcodeX364(barcode)
        End If
    End Function

    <DllImport(BARPDF417DLL32, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_GetBarcodeX4")>
    Private Function GDBARCODEPDF417READER_GetBarcodeX432(barcode As IntPtr) As Integer
    End Function
    <DllImport(BARPDF417DLL64, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_GetBarcodeX4")>
    Private Function GDBARCODEPDF417READER_GetBarcodeX464(barcode As IntPtr) As Integer
    End Function
    Friend Function GDBARCODEPDF417READER_GetBarcodeX4(barcode As IntPtr) As Integer
        If IntPtr.Size = 4 Then
            Return GDBARCODEPDF417READER_GetBarcodeX432(barcode)
        Else
            Return GDBARCODEPDF417READER_GetBarcodeX464(barcode)
        End If
    End Function

    <DllImport(BARPDF417DLL32, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_GetBarcodeY1")>
    Private Function GDBARCODEPDF417READER_GetBarcodeY132(barcode As IntPtr) As Integer
    End Function
    <DllImport(BARPDF417DLL64, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_GetBarcodeY1")>
    Private Function GDBARCODEPDF417READER_GetBarcodeY164(barcode As IntPtr) As Integer
    End Function
    Friend Function GDBARCODEPDF417READER_GetBarcodeY1(barcode As IntPtr) As Integer
        If IntPtr.Size = 4 Then
            Return GDBARCODEPDF417READER_GetBarcodeY132(barcode)
        Else
            Return GDBARCODEPDF417READER_GetBarcodeY164(barcode)
        End If
    End Function

    <DllImport(BARPDF417DLL32, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_GetBarcodeY2")>
    Private Function GDBARCODEPDF417READER_GetBarcodeY232(barcode As IntPtr) As Integer
    End Function
    <DllImport(BARPDF417DLL64, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_GetBarcodeY2")>
    Private Function GDBARCODEPDF417READER_GetBarcodeY264(barcode As IntPtr) As Integer
    End Function
    Friend Function GDBARCODEPDF417READER_GetBarcodeY2(barcode As IntPtr) As Integer
        If IntPtr.Size = 4 Then
            Return GDBARCODEPDF417READER_GetBarcodeY232(barcode)
        Else
            Return GDBARCODEPDF417READER_GetBarcodeY264(barcode)
        End If
    End Function

    <DllImport(BARPDF417DLL32, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_GetBarcodeY3")>
    Private Function GDBARCODEPDF417READER_GetBarcodeY332(barcode As IntPtr) As Integer
    End Function
    <DllImport(BARPDF417DLL64, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_GetBarcodeY3")>
    Private Function GDBARCODEPDF417READER_GetBarcodeY364(barcode As IntPtr) As Integer
    End Function
    Friend Function GDBARCODEPDF417READER_GetBarcodeY3(barcode As IntPtr) As Integer
        If IntPtr.Size = 4 Then
            Return GDBARCODEPDF417READER_GetBarcodeY332(barcode)
        Else
            Return GDBARCODEPDF417READER_GetBarcodeY364(barcode)
        End If
    End Function

    <DllImport(BARPDF417DLL32, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_GetBarcodeY4")>
    Private Function GDBARCODEPDF417READER_GetBarcodeY432(barcode As IntPtr) As Integer
    End Function
    <DllImport(BARPDF417DLL64, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_GetBarcodeY4")>
    Private Function GDBARCODEPDF417READER_GetBarcodeY464(barcode As IntPtr) As Integer
    End Function
    Friend Function GDBARCODEPDF417READER_GetBarcodeY4(barcode As IntPtr) As Integer
        If IntPtr.Size = 4 Then
            Return GDBARCODEPDF417READER_GetBarcodeY432(barcode)
        Else
            Return GDBARCODEPDF417READER_GetBarcodeY464(barcode)
        End If
    End Function

    <DllImport(BARPDF417DLL32, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_GetBarcodeColumns")>
    Private Function GDBARCODEPDF417READER_GetBarcodeColumns32(barcode As IntPtr) As Integer
    End Function
    <DllImport(BARPDF417DLL64, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_GetBarcodeColumns")>
    Private Function GDBARCODEPDF417READER_GetBarcodeColumns64(barcode As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' Columns and Rows likewise return a single Integer per handle, passed through without range
    ''' checks.
    ''' </summary>
    Friend Function GDBARCODEPDF417READER_GetBarcodeColumns(barcode As IntPtr) As Integer
        If IntPtr.Size = 4 Then
            Return GDBARCODEPDF417READER_GetBarcodeColumns32(barcode)
        Else
            Return GDBARCODEPDF417READER_GetBarcodeColumns64(barcode)
        End If
    End Function

    <DllImport(BARPDF417DLL32, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_GetBarcodeRows")>
    Private Function GDBARCODEPDF417READER_GetBarcodeRows32(barcode As IntPtr) As Integer
    End Function
    <DllImport(BARPDF417DLL64, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_GetBarcodeRows")>
    Private Function GDBARCODEPDF417READER_GetBarcodeRows64(barcode As IntPtr) As Integer
    End Function
    Friend Function GDBARCODEPDF417READER_GetBarcodeRows(barcode As IntPtr) As Integer
        If IntPtr.Size = 4 Then
            Return GDBARCODEPDF417READER_GetBarcodeRows32(barcode)
        Else
            Return GDBARCODEPDF417READER_GetBarcodeRows64(barcode)
        End If
    End Function

    <DllImport(BARPDF417DLL32, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_GetBarcode")>
    Private Function GDBARCODEPDF417READER_GetBarcode32(scanner As IntPtr, index As Integer) As IntPtr
    End Function
    <DllImport(BARPDF417DLL64, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_GetBarcode")>
    Private Function GDBARCODEPDF417READER_GetBarcode64(scanner As IntPtr, index As Integer) As IntPtr
    End Function
    ''' <summary>
    ''' Forwards the scanner pointer and an Integer index and returns a native pointer. No bounds
    ''' check against GetBarcodeCount happens here, so the valid range of index is whatever the
    ''' native side accepts.
    ''' </summary>
    Friend Function GDBARCODEPDF417READER_GetBarcode(scanner As IntPtr, index As Integer) As IntPtr
        If IntPtr.Size = 4 Then
            Return GDBARCODEPDF417READER_GetBarcode32(scanner, index)
        Else
            Return GDBARCODEPDF417READER_GetBarcode64(scanner, index)
        End If
    End Function

    <DllImport(BARPDF417DLL32, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_GetBarcodeConfidence")>
    Private Function GDBARCODEPDF417READER_GetBarcodeConfidence32(scanner As IntPtr) As Single
    End Function
    <DllImport(BARPDF417DLL64, CharSet:=CharSet.Ansi, EntryPoint:="GDBARCODEPDF417READER_GetBarcodeConfidence")>
    Private Function GDBARCODEPDF417READER_GetBarcodeConfidence64(scanner As IntPtr) As Single
    End Function
    ''' <summary>
    ''' Returns a Single straight from the native call. The parameter is named scanner, and the
    ''' value is not scaled or clamped here.
    ''' </summary>
    Friend Function GDBARCODEPDF417READER_GetBarcodeConfidence(scanner As IntPtr) As Single
        If IntPtr.Size = 4 Then
            Return GDBARCODEPDF417READER_GetBarcodeConfidence32(scanner)
        Else
            Return GDBARCODEPDF417READER_GetBarcodeConfidence64(scanner)
        End If
    End Function

    ''' <summary>
    ''' Cached outcome of the version probe. It is set to True only on a successful check and never
    ''' reset, so once enabled, later calls to EnableBarcodedmReader skip all native calls.
    ''' </summary>
    Private GDPDF417BCREADER_ENABLED As Boolean = False

    ''' <summary>
    ''' Every path either returns True or throws. The flag starts False, and the only False exit
    ''' would need the probe to succeed without setting it, which cannot happen. For example, a
    ''' reported version of 100 returns True, 99 throws, and a missing file leads to one load
    ''' attempt and then either True or an exception.
    ''' </summary>
    Friend Function EnableBarcodedmReader(Optional TryLoadLib As Boolean = True) As Boolean

        Dim ThrowError As Boolean = False
        Dim RaiseException As String = ""

        ' After the first success this whole block is skipped. After a failure the flag stays
        ' False, so the next call probes the library again from the start.
        If Not GDPDF417BCREADER_ENABLED Then

            ' The bare Catch takes any exception raised while binding or calling GetVersion. That
            ' covers a missing file, a missing entry point and a file of the wrong bitness.
            Try

                ' The Integer result is widened to Double before the comparison, which keeps the
                ' numeric outcome the same as an Integer comparison.
                Dim Version As Double = GDBARCODEPDF417READER_GetVersion()

                ' This check sits inside the Try, but it only sets flags and never throws there.
                ' So a version that is too old does not trigger the load-and-retry path.
                If Version >= GDBARCODEPDF417READER_Version Then
                    GDPDF417BCREADER_ENABLED = True
                Else
                    ThrowError = True
                    ' Builds the message for an outdated library, including the file name and the
                    ' result of getModulePath for that name. It is thrown below, after the Try,
                    ' not from inside it.
                    RaiseException = "The version of " & GetPluginFile() & " is invalid. Please update the following dll to latest version: " & getModulePath(GetPluginFile())
                End If

            Catch

                ' TryLoadLib is True on the first attempt and False on the retry, so the fallback
                ' runs at most once per outer call and the recursion cannot go deeper than one
                ' level.
                If TryLoadLib Then

                    ' Loads the file by its full path under getAssemblyPath. On Windows, a module
                    ' already loaded under the same name is reused when the P/Invoke binding later
                    ' resolves it, which is what lets the retry succeed when the file is not on
                    ' the normal search path.
                    LoadLibrary(getAssemblyPath() & "\" & GetPluginFile())
                    ' Retries the whole probe with TryLoadLib False. Its True result or its
                    ' exception becomes the result of this call directly, bypassing the ThrowError
                    ' logic below.
                    Return EnableBarcodedmReader(False)

                Else

                    ' Reached only when the retry also failed to call GetVersion. The message
                    ' names the expected file and the assembly directory it was looked for in.
                    ThrowError = True
                    RaiseException = "Can not find " & GetPluginFile() & ". Please, copy last version of this dll into your application directory at: " & getAssemblyPath()

                End If

            End Try

            ' Throwing after End Try keeps these exceptions out of the bare Catch above. Otherwise
            ' the version failure would be swallowed and turned into a load attempt.
            If ThrowError Then Throw New Exception(RaiseException)

        End If

        ' Returns True after a fresh or cached successful probe. Error paths have already thrown
        ' before reaching this line.
        Return GDPDF417BCREADER_ENABLED

    End Function

End Module
End Namespace
