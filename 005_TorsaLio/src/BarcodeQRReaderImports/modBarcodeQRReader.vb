' Wraps a native barcode and QR reader library that ships as a 32-bit and a 64-bit DLL, and the
' whole module compiles only when DISABLE_TORREZO is not defined as True. Each Friend wrapper
' checks IntPtr.Size (4 in a 32-bit process, 8 in a 64-bit one) and forwards to the Declare bound
' to the DLL of matching bitness, so callers never choose a build themselves. Scanner-level calls
' take a scanner handle from NewBarScanner, and GetBarcode turns that handle plus an index into
' the handle the value and coordinate getters take. EnableBarcodeQRReader checks that the loaded
' library reports GDBARCODEQRREADER_Version and caches success in the module-level
' GDDMBCREADER_ENABLED flag, loading the DLL from the assembly folder on a first failure.
#If Not DISABLE_TORREZO = True Then
Imports System.Runtime.InteropServices

Namespace BarcodeQRReaderImports


    ''' <summary>
    ''' A Module is shared by the whole assembly, so the enabled flag below holds once per process
    ''' and not per scanner.
    ''' </summary>
    Module modBarcodeQRReader
        Friend Const BARCODEDQREADER_KEY1 As Integer = 39238
        Friend Const BARCODEDQREADER_KEY2 As Integer = 434356
        Friend Const BARCODEDQREADER_KEY3 As Integer = 324536
        ''' <summary>
        ''' Expected value for GDBARCODEQRREADER_GetVersion; EnableBarcodeQRReader refuses any
        ''' library that reports a different number, so this must change together with the shipped
        ''' DLLs.
        ''' </summary>
        Friend Const GDBARCODEQRREADER_Version As Integer = 200

        ''' <summary>
        ''' These names must match the Lib strings in every Declare below, because GetPluginFile
        ''' builds load paths and error text from them while the Declares bind by their own literal
        ''' copies.
        ''' </summary>
        Private Const BARQRDLL64 = "TorreZo.NET.9.barcode.qr.reader.64.dll"
        Private Const BARQRDLL32 = "TorreZo.NET.9.barcode.qr.reader.dll"
        ''' <summary>
        ''' Picks the DLL name for the current process: IntPtr.Size = 4 gives BARQRDLL32 and
        ''' anything else gives BARQRDLL64.
        ''' </summary>
        Private Function GetPluginFile() As String
            If IntPtr.Size = 4 Then Return BARQRDLL32 Else Return BARQRDLL64
        End Function

        ''' <summary>
        ''' A Declare binds only on its first call, so a process never needs the DLL of the other
        ''' bitness to exist; a missing DLL or entry point surfaces as an exception at that first
        ''' call.
        ''' </summary>
        Private Declare Function GDBARCODEQRREADER_ScanQR32 Lib "TorreZo.NET.9.barcode.qr.reader.dll" Alias "GDBARCODEQRREADER_ScanQR" (ByVal scanner As IntPtr) As Integer
        Private Declare Function GDBARCODEQRREADER_ScanQR64 Lib "TorreZo.NET.9.barcode.qr.reader.64.dll" Alias "GDBARCODEQRREADER_ScanQR" (ByVal scanner As IntPtr) As Integer

        ''' <summary>
        ''' Every wrapper pair below uses this same IntPtr.Size = 4 test, which keeps a call and its
        ''' handle arguments inside one DLL for the life of the process.
        ''' </summary>
        Friend Function GDBARCODEQRREADER_ScanQR(ByVal scanner As IntPtr) As Integer
            If IntPtr.Size = 4 Then Return GDBARCODEQRREADER_ScanQR32(scanner) Else Return GDBARCODEQRREADER_ScanQR64(scanner)
        End Function

        Private Declare Function GDBARCODEQRREADER_FreeQRScanner32 Lib "TorreZo.NET.9.barcode.qr.reader.dll" Alias "GDBARCODEQRREADER_FreeQRScanner" (ByVal scanner As IntPtr) As Integer
        Private Declare Function GDBARCODEQRREADER_FreeQRScanner64 Lib "TorreZo.NET.9.barcode.qr.reader.64.dll" Alias "GDBARCODEQRREADER_FreeQRScanner" (ByVal scanner As IntPtr) As Integer

        ''' <summary>
        ''' Takes the handle produced by NewBarScanner; the Integer result is passed back unchanged
        ''' and nothing here checks it.
        ''' </summary>
        Friend Function GDBARCODEQRREADER_FreeQRScanner(ByVal scanner As IntPtr) As Integer
            If IntPtr.Size = 4 Then Return GDBARCODEQRREADER_FreeQRScanner32(scanner) Else Return GDBARCODEQRREADER_FreeQRScanner64(scanner)
        End Function

        ''' <summary>
        ''' The three Integer arguments go to the native constructor unchanged, and the returned
        ''' IntPtr is the scanner handle the other scanner-level calls take.
        ''' </summary>
        Private Declare Function GDBARCODEQRREADER_NewBarScanner32 Lib "TorreZo.NET.9.barcode.qr.reader.dll" Alias "GDBARCODEQRREADER_NewBarScanner" (ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer) As IntPtr
        Private Declare Function GDBARCODEQRREADER_NewBarScanner64 Lib "TorreZo.NET.9.barcode.qr.reader.64.dll" Alias "GDBARCODEQRREADER_NewBarScanner" (ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer) As IntPtr

        ''' <summary>
        ''' No check is made for a zero handle, so a caller that gets IntPtr.Zero back would pass it
        ''' on to later calls as is.
        ''' </summary>
        Friend Function GDBARCODEQRREADER_NewBarScanner(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer) As IntPtr
            If IntPtr.Size = 4 Then Return GDBARCODEQRREADER_NewBarScanner32(p1, p2, p3) Else Return GDBARCODEQRREADER_NewBarScanner64(p1, p2, p3)
        End Function

        Private Declare Sub GDBARCODEQRREADER_SetDibSource32 Lib "TorreZo.NET.9.barcode.qr.reader.dll" Alias "GDBARCODEQRREADER_SetDibSource" (ByVal scanner As IntPtr, ByVal dib As IntPtr)
        Private Declare Sub GDBARCODEQRREADER_SetDibSource64 Lib "TorreZo.NET.9.barcode.qr.reader.64.dll" Alias "GDBARCODEQRREADER_SetDibSource" (ByVal scanner As IntPtr, ByVal dib As IntPtr)

        ''' <summary>
        ''' Hands the native scanner an image pointer; being a Sub, it gives no sign of success, and
        ''' the pointer is forwarded without being copied or validated.
        ''' </summary>
        Friend Sub GDBARCODEQRREADER_SetDibSource(ByVal scanner As IntPtr, ByVal dib As IntPtr)
            If IntPtr.Size = 4 Then GDBARCODEQRREADER_SetDibSource32(scanner, dib) Else GDBARCODEQRREADER_SetDibSource64(scanner, dib)
        End Sub

        Private Declare Function GDBARCODEQRREADER_GetDibSource32 Lib "TorreZo.NET.9.barcode.qr.reader.dll" Alias "GDBARCODEQRREADER_GetDibSource" (ByVal scanner As IntPtr) As IntPtr
        Private Declare Function GDBARCODEQRREADER_GetDibSource64 Lib "TorreZo.NET.9.barcode.qr.reader.64.dll" Alias "GDBARCODEQRREADER_GetDibSource" (ByVal scanner As IntPtr) As IntPtr

        ''' <summary>
        ''' Returns whatever pointer the native side holds as the scanner's image source, typically
        ''' the one given to SetDibSource.
        ''' </summary>
        Friend Function GDBARCODEQRREADER_GetDibSource(ByVal scanner As IntPtr) As IntPtr
            If IntPtr.Size = 4 Then Return GDBARCODEQRREADER_GetDibSource32(scanner) Else Return GDBARCODEQRREADER_GetDibSource64(scanner)
        End Function

        Private Declare Function GDBARCODEQRREADER_GetVersion32 Lib "TorreZo.NET.9.barcode.qr.reader.dll" Alias "GDBARCODEQRREADER_GetVersion" () As Integer
        Private Declare Function GDBARCODEQRREADER_GetVersion64 Lib "TorreZo.NET.9.barcode.qr.reader.64.dll" Alias "GDBARCODEQRREADER_GetVersion" () As Integer

        ''' <summary>
        ''' Reports the library's own version, the figure EnableBarcodeQRReader compares with
        ''' GDBARCODEQRREADER_Version, as opposed to GetBarcodeVersion, which takes a scanner.
        ''' </summary>
        Friend Function GDBARCODEQRREADER_GetVersion() As Integer
            If IntPtr.Size = 4 Then Return GDBARCODEQRREADER_GetVersion32() Else Return GDBARCODEQRREADER_GetVersion64()
        End Function

        ''' <summary>
        ''' Declared with a Byte return, so the count seen by managed code is limited to 0 through
        ''' 255.
        ''' </summary>
        Private Declare Function GDBARCODEQRREADER_GetBarcodeCount32 Lib "TorreZo.NET.9.barcode.qr.reader.dll" Alias "GDBARCODEQRREADER_GetBarcodeCount" (ByVal scanner As IntPtr) As Byte
        Private Declare Function GDBARCODEQRREADER_GetBarcodeCount64 Lib "TorreZo.NET.9.barcode.qr.reader.64.dll" Alias "GDBARCODEQRREADER_GetBarcodeCount" (ByVal scanner As IntPtr) As Byte

        Friend Function GDBARCODEQRREADER_GetBarcodeCount(ByVal scanner As IntPtr) As Byte
            If IntPtr.Size = 4 Then Return GDBARCODEQRREADER_GetBarcodeCount32(scanner) Else Return GDBARCODEQRREADER_GetBarcodeCount64(scanner)
        End Function

        Private Declare Function GDBARCODEQRREADER_GetBarcodeVersion32 Lib "TorreZo.NET.9.barcode.qr.reader.dll" Alias "GDBARCODEQRREADER_GetBarcodeVersion" (ByVal scanner As IntPtr) As Integer
        Private Declare Function GDBARCODEQRREADER_GetBarcodeVersion64 Lib "TorreZo.NET.9.barcode.qr.reader.64.dll" Alias "GDBARCODEQRREADER_GetBarcodeVersion" (ByVal scanner As IntPtr) As Integer

        ''' <summary>
        ''' Unlike GetVersion this takes a scanner handle, so its result belongs to that scanner's
        ''' state rather than to the DLL.
        ''' </summary>
        Friend Function GDBARCODEQRREADER_GetBarcodeVersion(ByVal scanner As IntPtr) As Integer
            If IntPtr.Size = 4 Then Return GDBARCODEQRREADER_GetBarcodeVersion32(scanner) Else Return GDBARCODEQRREADER_GetBarcodeVersion64(scanner)
        End Function

        ''' <summary>
        ''' Returns a Single straight from native code; no range is enforced on the managed side.
        ''' </summary>
        Private Declare Function GDBARCODEQRREADER_GetBarcodeConfidence32 Lib "TorreZo.NET.9.barcode.qr.reader.dll" Alias "GDBARCODEQRREADER_GetBarcodeConfidence" (ByVal scanner As IntPtr) As Single
        Private Declare Function GDBARCODEQRREADER_GetBarcodeConfidence64 Lib "TorreZo.NET.9.barcode.qr.reader.64.dll" Alias "GDBARCODEQRREADER_GetBarcodeConfidence" (ByVal scanner As IntPtr) As Single

        Friend Function GDBARCODEQRREADER_GetBarcodeConfidence(ByVal scanner As IntPtr) As Single
            If IntPtr.Size = 4 Then Return GDBARCODEQRREADER_GetBarcodeConfidence32(scanner) Else Return GDBARCODEQRREADER_GetBarcodeConfidence64(scanner)
        End Function

        ''' <summary>
        ''' Returns a raw native pointer, not a String; the caller has to marshal it, and it takes a
        ''' barcode handle from GetBarcode rather than a scanner handle.
        ''' </summary>
        Private Declare Function GDBARCODEQRREADER_GetBarcodeValue32 Lib "TorreZo.NET.9.barcode.qr.reader.dll" Alias "GDBARCODEQRREADER_GetBarcodeValue" (ByVal barcode As IntPtr) As IntPtr
        Private Declare Function GDBARCODEQRREADER_GetBarcodeValue64 Lib "TorreZo.NET.9.barcode.qr.reader.64.dll" Alias "GDBARCODEQRREADER_GetBarcodeValue" (ByVal barcode As IntPtr) As IntPtr

        Friend Function GDBARCODEQRREADER_GetBarcodeValue(ByVal barcode As IntPtr) As IntPtr
            If IntPtr.Size = 4 Then Return GDBARCODEQRREADER_GetBarcodeValue32(barcode) Else Return GDBARCODEQRREADER_GetBarcodeValue64(barcode)
        End Function

        ''' <summary>
        ''' The eight X and Y getters share one shape: each reads a single Integer from a barcode
        ''' handle, so a caller needs eight native calls to collect all of a barcode's coordinates.
        ''' </summary>
        Private Declare Function GDBARCODEQRREADER_GetBarcodeX132 Lib "TorreZo.NET.9.barcode.qr.reader.dll" Alias "GDBARCODEQRREADER_GetBarcodeX1" (ByVal barcode As IntPtr) As Integer
        Private Declare Function GDBARCODEQRREADER_GetBarcodeX164 Lib "TorreZo.NET.9.barcode.qr.reader.64.dll" Alias "GDBARCODEQRREADER_GetBarcodeX1" (ByVal barcode As IntPtr) As Integer

        Friend Function GDBARCODEQRREADER_GetBarcodeX1(ByVal barcode As IntPtr) As Integer
            If IntPtr.Size = 4 Then Return GDBARCODEQRREADER_GetBarcodeX132(barcode) Else Return GDBARCODEQRREADER_GetBarcodeX164(barcode)
        End Function

        Private Declare Function GDBARCODEQRREADER_GetBarcodeX232 Lib "TorreZo.NET.9.barcode.qr.reader.dll" Alias "GDBARCODEQRREADER_GetBarcodeX2" (ByVal barcode As IntPtr) As Integer
        Private Declare Function GDBARCODEQRREADER_GetBarcodeX264 Lib "TorreZo.NET.9.barcode.qr.reader.64.dll" Alias "GDBARCODEQRREADER_GetBarcodeX2" (ByVal barcode As IntPtr) As Integer

        Friend Function GDBARCODEQRREADER_GetBarcodeX2(ByVal barcode As IntPtr) As Integer
            If IntPtr.Size = 4 Then Return GDBARCODEQRREADER_GetBarcodeX232(barcode) Else Return GDBARCODEQRREADER_GetBarcodeX264(barcode)
        End Function

        Private Declare Function GDBARCODEQRREADER_GetBarcodeX332 Lib "TorreZo.NET.9.barcode.qr.reader.dll" Alias "GDBARCODEQRREADER_GetBarcodeX3" (ByVal barcode As IntPtr) As Integer
        Private Declare Function GDBARCODEQRREADER_GetBarcodeX364 Lib "TorreZo.NET.9.barcode.qr.reader.64.dll" Alias "GDBARCODEQRREADER_GetBarcodeX3" (ByVal barcode As IntPtr) As Integer

        Friend Function GDBARCODEQRREADER_GetBarcodeX3(ByVal barcode As IntPtr) As Integer
            If IntPtr.Size = 4 Then Return GDBARCODEQRREADER_GetBarcodeX332(barcode) Else Return GDBARCODEQRREADER_GetBarcodeX364(barcode)
        End Function

        Private Declare Function GDBARCODEQRREADER_GetBarcodeX432 Lib "TorreZo.NET.9.barcode.qr.reader.dll" Alias "GDBARCODEQRREADER_GetBarcodeX4" (ByVal barcode As IntPtr) As Integer
        Private Declare Function GDBARCODEQRREADER_GetBarcodeX464 Lib "TorreZo.NET.9.barcode.qr.reader.64.dll" Alias "GDBARCODEQRREADER_GetBarcodeX4" (ByVal barcode As IntPtr) As Integer

        Friend Function GDBARCODEQRREADER_GetBarcodeX4(ByVal barcode As IntPtr) As Integer
            If IntPtr.Size = 4 Then Return GDBARCODEQRREADER_GetBarcodeX432(barcode) Else Return GDBARCODEQRREADER_GetBarcodeX464(barcode)
        End Function

        ''' <summary>
        ''' Y values come from calls separate from the X values with the same digit, so both halves
        ''' of a coordinate must be read from the same barcode handle.
        ''' </summary>
        Private Declare Function GDBARCODEQRREADER_GetBarcodeY132 Lib "TorreZo.NET.9.barcode.qr.reader.dll" Alias "GDBARCODEQRREADER_GetBarcodeY1" (ByVal barcode As IntPtr) As Integer
        Private Declare Function GDBARCODEQRREADER_GetBarcodeY164 Lib "TorreZo.NET.9.barcode.qr.reader.64.dll" Alias "GDBARCODEQRREADER_GetBarcodeY1" (ByVal barcode As IntPtr) As Integer

        Friend Function GDBARCODEQRREADER_GetBarcodeY1(ByVal barcode As IntPtr) As Integer
            If IntPtr.Size = 4 Then Return GDBARCODEQRREADER_GetBarcodeY132(barcode) Else Return GDBARCODEQRREADER_GetBarcodeY164(barcode)
        End Function

        Private Declare Function GDBARCODEQRREADER_GetBarcodeY232 Lib "TorreZo.NET.9.barcode.qr.reader.dll" Alias "GDBARCODEQRREADER_GetBarcodeY2" (ByVal barcode As IntPtr) As Integer
        Private Declare Function GDBARCODEQRREADER_GetBarcodeY264 Lib "TorreZo.NET.9.barcode.qr.reader.64.dll" Alias "GDBARCODEQRREADER_GetBarcodeY2" (ByVal barcode As IntPtr) As Integer

        Friend Function GDBARCODEQRREADER_GetBarcodeY2(ByVal barcode As IntPtr) As Integer
            If IntPtr.Size = 4 Then Return GDBARCODEQRREADER_GetBarcodeY232(barcode) Else Return GDBARCODEQRREADER_GetBarcodeY264(barcode)
        End Function

        Private Declare Function GDBARCODEQRREADER_GetBarcodeY332 Lib "TorreZo.NET.9.barcode.qr.reader.dll" Alias "GDBARCODEQRREADER_GetBarcodeY3" (ByVal barcode As IntPtr) As Integer
        Private Declare Function GDBARCODEQRREADER_GetBarcodeY364 Lib "TorreZo.NET.9.barcode.qr.reader.64.dll" Alias "GDBARCODEQRREADER_GetBarcodeY3" (ByVal barcode As IntPtr) As Integer

        Friend Function GDBARCODEQRREADER_GetBarcodeY3(ByVal barcode As IntPtr) As Integer
            If IntPtr.Size = 4 Then Return GDBARCODEQRREADER_GetBarcodeY332(barcode) Else Return GDBARCODEQRREADER_GetBarcodeY364(barcode)
        End Function

        Private Declare Function GDBARCODEQRREADER_GetBarcodeY432 Lib "TorreZo.NET.9.barcode.qr.reader.dll" Alias "GDBARCODEQRREADER_GetBarcodeY4" (ByVal barcode As IntPtr) As Integer
        Private Declare Function GDBARCODEQRREADER_GetBarcodeY464 Lib "TorreZo.NET.9.barcode.qr.reader.64.dll" Alias "GDBARCODEQRREADER_GetBarcodeY4" (ByVal barcode As IntPtr) As Integer

        Friend Function GDBARCODEQRREADER_GetBarcodeY4(ByVal barcode As IntPtr) As Integer
            If IntPtr.Size = 4 Then Return GDBARCODEQRREADER_GetBarcodeY432(barcode) Else Return GDBARCODEQRREADER_GetBarcodeY464(barcode)
        End Function

        ''' <summary>
        ''' The index is passed through unchecked; callers keep it within what GetBarcodeCount
        ''' reports for the same scanner.
        ''' </summary>
        Private Declare Function GDBARCODEQRREADER_GetBarcode32 Lib "TorreZo.NET.9.barcode.qr.reader.dll" Alias "GDBARCODEQRREADER_GetBarcode" (ByVal scanner As IntPtr, ByVal index As Integer) As IntPtr
        Private Declare Function GDBARCODEQRREADER_GetBarcode64 Lib "TorreZo.NET.9.barcode.qr.reader.64.dll" Alias "GDBARCODEQRREADER_GetBarcode" (ByVal scanner As IntPtr, ByVal index As Integer) As IntPtr

        ''' <summary>
        ''' The IntPtr returned is the barcode handle expected by GetBarcodeValue and by the X and Y
        ''' getters.
        ''' </summary>
        Friend Function GDBARCODEQRREADER_GetBarcode(ByVal scanner As IntPtr, ByVal index As Integer) As IntPtr
            If IntPtr.Size = 4 Then Return GDBARCODEQRREADER_GetBarcode32(scanner, index) Else Return GDBARCODEQRREADER_GetBarcode64(scanner, index)
        End Function


        ''' <summary>
        ''' Set True only after a successful version match and never reset, so later calls skip the
        ''' native check entirely.
        ''' </summary>
        Private GDDMBCREADER_ENABLED As Boolean = False

        ''' <summary>
        ''' With TryLoadLib True a failed first call leads to one explicit load and one retry, so
        ''' recursion never goes deeper than two calls; it returns True or throws, and never returns
        ''' False.
        ''' </summary>
        Friend Function EnableBarcodeQRReader(Optional ByVal TryLoadLib As Boolean = True) As Boolean
            Dim NeedToThowError As Boolean = False
            Dim ErrorString As String = ""
            If GDDMBCREADER_ENABLED = False Then
                Try
                    ' The Integer result widens exactly to Double, so a library reporting 200
                    ' matches the constant exactly.
                    Dim InstalledVersion As Double = GDBARCODEQRREADER_GetVersion()
                    If InstalledVersion = GDBARCODEQRREADER_Version Then
                        GDDMBCREADER_ENABLED = True
                    Else
                        NeedToThowError = True
                        ' A mismatched version is not retried; the message names the DLL and its
                        ' location via getModulePath, and the exception is raised after the Try
                        ' block.
                        ErrorString = "The version of " & GetPluginFile() & " is invalid. Please update the following dll to latest version: " & getModulePath(GetPluginFile())
                    End If
                Catch
                    ' Any exception lands here, most often a DLL or entry point that could not be
                    ' found on the first native call.
                    If TryLoadLib Then
                        ' Loading the DLL from the assembly folder before the retry lets the
                        ' Declare-based call find a library that is not on the default search
                        ' path.
                        WinApiInvokes.LoadLibrary(getAssemblyPath() & "\" & GetPluginFile())
                        ' The retry passes False, so a second failure reports the missing DLL
                        ' instead of loading and recursing again.
                        Return EnableBarcodeQRReader(False)
                    Else
                        NeedToThowError = True
                        ' Reached only on the retry; the message names the expected file and the
                        ' assembly folder it should be copied to.
                        ErrorString = "Can not find " & GetPluginFile() & ". Please, copy last version of this dll into your application directory at: " & getAssemblyPath()
                    End If
                End Try
                ' Throwing after End Try keeps this exception out of the Catch above, so a version
                ' mismatch is never mistaken for a missing DLL.
                If NeedToThowError Then
                    Throw New Exception(ErrorString)
                End If
            End If
            ' True here means the version check passed in this call or in an earlier one.
            Return GDDMBCREADER_ENABLED
        End Function

    End Module

End Namespace
#End If
