' Declares the exports of the native Tesseract-based OCR library for both 32-bit and 64-bit
' processes. It exposes one Friend wrapper per export that dispatches on IntPtr.Size, so only the
' DLL matching the process bitness is ever bound. The engine functions all take an IntPtr engine
' handle of the kind NewEngine returns, and DeleteEngine takes the same kind. EnableTesseract
' checks the library's reported version against TESSERACT_VERSION and caches success in
' TESSERACT_ENABLED. If the first probe throws, it loads the DLL from the assembly folder once and
' retries. The structures hold per-character results, size limits and PDF output settings.
Imports System.IO
Imports System.Runtime.InteropServices
Imports TorsaLio.WinApiInvokes

Namespace Tesseract3

Module GdPictureTesseract3Invokes

#Region "GdPicture.NET.9.ocr.tesseract.3.dll"

    ''' <summary>
    ''' EnableTesseract accepts only this exact number from GetVersion. A DLL reporting 306 or 308,
    ''' for example, is rejected with the version message.
    ''' </summary>
    Private Const TESSERACT_VERSION As Short = 307

    ''' <summary>
    ''' Declared without As, so its type is inferred from the literal as String.
    ''' </summary>
    Friend Const OCR_FIXED_FONT = "Courier New"

#Region "Private constants"
    ''' <summary>
    ''' These bare names are what the Windows DLL search resolves on first binding.
    ''' EnableTesseract's fallback loads the same name from the assembly folder.
    ''' </summary>
    Private Const TESSDLL64 As String = "GdPicture.NET.9.ocr.tesseract.3.64.dll"
    Private Const TESSDLL32 As String = "GdPicture.NET.9.ocr.tesseract.3.dll"
#End Region 'Private constants
#Region "Private Declare functions"

#Region "GDPICTURETESS"

    ''' <summary>
    ''' The four integers go straight to the native export, with no checking on either side.
    ''' </summary>
    <DllImport(TESSDLL32, EntryPoint:="GDPICTURETESS_UNLOCK", CharSet:=CharSet.Ansi)>
    Private Sub Unlock32(k1 As Integer, k2 As Integer, k3 As Integer, k4 As Integer)
    End Sub

    <DllImport(TESSDLL64, EntryPoint:="GDPICTURETESS_UNLOCK", CharSet:=CharSet.Ansi)>
    Private Sub Unlock64(k1 As Integer, k2 As Integer, k3 As Integer, k4 As Integer)
    End Sub

    ''' <summary>
    ''' CharSet.Ansi marshals ctx as a single-byte ANSI string, so characters outside the system
    ''' code page do not reach the native code unchanged.
    ''' </summary>
    <DllImport(TESSDLL32, EntryPoint:="GDPICTURETESS_SetOCRContext", CharSet:=CharSet.Ansi)>
    Private Sub SetOCRContext32(engine As IntPtr, ctx As String)
    End Sub

    <DllImport(TESSDLL64, EntryPoint:="GDPICTURETESS_SetOCRContext", CharSet:=CharSet.Ansi)>
    Private Sub SetOCRContext64(engine As IntPtr, ctx As String)
    End Sub

    ''' <summary>
    ''' lang, datapath and charlist are marshaled as ANSI strings. out, ocrerrcode and wcount are
    ''' ByRef outputs filled by the native call, with out receiving a native pointer. res1 through
    ''' res8 are passed through as given.
    ''' </summary>
    <DllImport(TESSDLL32, EntryPoint:="GDPICTURETESS_DoOCR", CharSet:=CharSet.Ansi)>
    Private Function DoOCR32(engine As IntPtr, lang As String, datapath As String, charlist As String, ByRef out As IntPtr, ByRef ocrerrcode As Integer, Width As Integer, Height As Integer, bits As IntPtr, bpp As Integer, stride As Integer, ByRef wcount As Integer, LeftPos As Integer, RightPos As Integer, Top As Integer, Bottom As Integer, res1 As Integer, res2 As Integer, res3 As Integer, res4 As Integer, res5 As Integer, res6 As Integer, res7 As Integer, res8 As Integer) As Integer
    End Function

    <DllImport(TESSDLL64, EntryPoint:="GDPICTURETESS_DoOCR", CharSet:=CharSet.Ansi)>
    Private Function DoOCR64(engine As IntPtr, lang As String, datapath As String, charlist As String, ByRef out As IntPtr, ByRef ocrerrcode As Integer, Width As Integer, Height As Integer, bits As IntPtr, bpp As Integer, stride As Integer, ByRef wcount As Integer, LeftPos As Integer, RightPos As Integer, Top As Integer, Bottom As Integer, res1 As Integer, res2 As Integer, res3 As Integer, res4 As Integer, res5 As Integer, res6 As Integer, res7 As Integer, res8 As Integer) As Integer
    End Function

    ''' <summary>
    ''' Returns the engine handle that every other engine export in this module takes as its first
    ''' argument.
    ''' </summary>
    <DllImport(TESSDLL32, EntryPoint:="GDPICTURETESS_NewEngine", CharSet:=CharSet.Ansi)>
    Private Function NewEngine32() As IntPtr
    End Function

    <DllImport(TESSDLL64, EntryPoint:="GDPICTURETESS_NewEngine", CharSet:=CharSet.Ansi)>
    Private Function NewEngine64() As IntPtr
    End Function

    <DllImport(TESSDLL32, EntryPoint:="GDPICTURETESS_DeleteEngine", CharSet:=CharSet.Ansi)>
    Private Sub DeleteEngine32(engine As IntPtr)
    End Sub

    <DllImport(TESSDLL64, EntryPoint:="GDPICTURETESS_DeleteEngine", CharSet:=CharSet.Ansi)>
    Private Sub DeleteEngine64(engine As IntPtr)
    End Sub

    <DllImport(TESSDLL32, EntryPoint:="GDPICTURETESS_ClearAdaptiveClassifier", CharSet:=CharSet.Ansi)>
    Private Sub ClearAdaptiveClassifier32(engine As IntPtr)
    End Sub

    <DllImport(TESSDLL64, EntryPoint:="GDPICTURETESS_ClearAdaptiveClassifier", CharSet:=CharSet.Ansi)>
    Private Sub ClearAdaptiveClassifier64(engine As IntPtr)
    End Sub

    <DllImport(TESSDLL32, EntryPoint:="GDPICTURETESS_Clear", CharSet:=CharSet.Ansi)>
    Private Sub Clear32(engine As IntPtr)
    End Sub

    <DllImport(TESSDLL64, EntryPoint:="GDPICTURETESS_Clear", CharSet:=CharSet.Ansi)>
    Private Sub Clear64(engine As IntPtr)
    End Sub

    <DllImport(TESSDLL32, EntryPoint:="GDPICTURETESS_SetPassCount", CharSet:=CharSet.Ansi)>
    Private Sub SetPassCount32(engine As IntPtr, PassCount As Integer)
    End Sub

    <DllImport(TESSDLL64, EntryPoint:="GDPICTURETESS_SetPassCount", CharSet:=CharSet.Ansi)>
    Private Sub SetPassCount64(engine As IntPtr, PassCount As Integer)
    End Sub

    <DllImport(TESSDLL32, EntryPoint:="GDPICTURETESS_GetVersion", CharSet:=CharSet.Ansi)>
    Private Function GetVersion32() As Integer
    End Function

    <DllImport(TESSDLL64, EntryPoint:="GDPICTURETESS_GetVersion", CharSet:=CharSet.Ansi)>
    Private Function GetVersion64() As Integer
    End Function

    <DllImport(TESSDLL32, EntryPoint:="GDPICTURETESS_MeanTextConf", CharSet:=CharSet.Ansi)>
    Private Function MeanTextConf32(engine As IntPtr) As Integer
    End Function

    <DllImport(TESSDLL64, EntryPoint:="GDPICTURETESS_MeanTextConf", CharSet:=CharSet.Ansi)>
    Private Function MeanTextConf64(engine As IntPtr) As Integer
    End Function

#End Region 'GDPICTURETESS
#End Region 'Private Declare functions

    ''' <summary>
    ''' Has no StructLayout attribute, but Visual Basic structures default to sequential layout. Its
    ''' fields hold a character code, a line number, a space count, a confidence and the corner
    ''' coordinates x0/y0 to x1/y1.
    ''' </summary>
    Friend Structure TesseractChar
        Public char_code As Integer
        Public line As Integer
        Public spaces As Integer
        Public confidence As Single
        Public x0 As Integer
        Public y0 As Integer
        Public x1 As Integer
        Public y1 As Integer
    End Structure

    ''' <summary>
    ''' Holds minimum and maximum character width and height as four separate Integer limits.
    ''' </summary>
    Friend Structure TESSERACTOCRPLUG_CHAR_FILTERS
        Public MinWidth As Integer
        Public MinHeight As Integer
        Public MaxWidth As Integer
        Public MaxHeight As Integer
    End Structure

    ''' <summary>
    ''' Under Sequential layout the field order is the memory order, so moving or inserting a field
    ''' changes what a marshaled copy reads.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Friend Structure ARRAY_TESSERACTOCRPLUG_CHAR
        Public TESSERACTOCRPLUG_CHARACTER As TESSERACTOCRPLUG_CHAR()
        Public CharCount As Integer
    End Structure

    ''' <summary>
    ''' Field order fixes the memory layout here as well: the code, line and box edges come first,
    ''' followed by the font index, confidence, point size, blank count and formatting value.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Friend Structure TESSERACTOCRPLUG_CHAR
        Public char_code As Integer
        Public Line As Integer
        Public Left As Integer
        Public Right As Integer
        Public Top As Integer
        Public Bottom As Integer
        Public font_index As Integer
        Public confidence As Single
        Public point_size As Integer
        Public blanks As Integer
        Public formatting As Integer
    End Structure

    ''' <summary>
    ''' Groups a PDF target, which can be a document object, a stream or a destination path, with
    ''' its font resource name, encryption, rights and the two passwords.
    ''' </summary>
    Friend Structure TesseractPdfOCR
        Public PDF As GdPicturePDF
        Public Stream As Stream
        Public FileDest As String
        Public FontResName As String
        Public Encryption As PdfEncryption
        Public Rights As PdfRight
        Public UserPassword As String
        Public OwnerPassword As String
    End Structure

    ''' <summary>
    ''' Every wrapper from here on passes its arguments unchanged to the declaration whose DLL
    ''' matches the process, where IntPtr.Size is 4 for 32-bit, and returns that declaration's
    ''' result.
    ''' </summary>
    Friend Sub Unlock(k1 As Integer, k2 As Integer, k3 As Integer, k4 As Integer)
        If IntPtr.Size = 4 Then
            Unlock32(k1, k2, k3, k4)
        Else
            Unlock64(k1, k2, k3, k4)
        End If
    End Sub

    Friend Sub SetOCRContext(engine As IntPtr, ctx As String)
        If IntPtr.Size = 4 Then
            SetOCRContext32(engine, ctx)
        Else
            SetOCRContext64(engine, ctx)
        End If
    End Sub

    ''' <summary>
    ''' out, ocrerrcode and wcount are forwarded ByRef, so the values the native call writes end up
    ''' in the caller's variables.
    ''' </summary>
    Friend Function DoOCR(engine As IntPtr, lang As String, datapath As String, charlist As String, ByRef out As IntPtr, ByRef ocrerrcode As Integer, Width As Integer, Height As Integer, bits As IntPtr, bpp As Integer, stride As Integer, ByRef wcount As Integer, LeftPos As Integer, RightPos As Integer, Top As Integer, Bottom As Integer, res1 As Integer, res2 As Integer, res3 As Integer, res4 As Integer, res5 As Integer, res6 As Integer, res7 As Integer, res8 As Integer) As Integer
        If IntPtr.Size = 4 Then
            Return DoOCR32(engine, lang, datapath, charlist, out, ocrerrcode, Width, Height, bits, bpp, stride, wcount, LeftPos, RightPos, Top, Bottom, res1, res2, res3, res4, res5, res6, res7, res8)
        Else
            Return DoOCR64(engine, lang, datapath, charlist, out, ocrerrcode, Width, Height, bits, bpp, stride, wcount, LeftPos, RightPos, Top, Bottom, res1, res2, res3, res4, res5, res6, res7, res8)
        End If
    End Function

    Friend Function NewEngine() As IntPtr
        If IntPtr.Size = 4 Then
            Return NewEngine32()
        Else
            Return NewEngine64()
        End If
    End Function

    Friend Sub DeleteEngine(engine As IntPtr)
        If IntPtr.Size = 4 Then
            DeleteEngine32(engine)
        Else
            DeleteEngine64(engine)
        End If
    End Sub

    Friend Sub ClearAdaptiveClassifier(engine As IntPtr)
        If IntPtr.Size = 4 Then
            ClearAdaptiveClassifier32(engine)
        Else
            ClearAdaptiveClassifier64(engine)
        End If
    End Sub

    Friend Sub Clear(engine As IntPtr)
        If IntPtr.Size = 4 Then
            Clear32(engine)
        Else
            Clear64(engine)
        End If
    End Sub

    Friend Sub SetPassCount(engine As IntPtr, PassCount As Integer)
        If IntPtr.Size = 4 Then
            SetPassCount32(engine, PassCount)
        Else
            SetPassCount64(engine, PassCount)
        End If
    End Sub

    Friend Function GetVersion() As Integer
        If IntPtr.Size = 4 Then
            Return GetVersion32()
        Else
            Return GetVersion64()
        End If
    End Function

    Friend Function MeanTextConf(engine As IntPtr) As Integer
        If IntPtr.Size = 4 Then
            Return MeanTextConf32(engine)
        Else
            Return MeanTextConf64(engine)
        End If
    End Function


#End Region

    ''' <summary>
    ''' Only ever set to True, after a version match. Once set, EnableTesseract skips the probe for
    ''' the rest of the process.
    ''' </summary>
    Private TESSERACT_ENABLED As Boolean = False

    ''' <summary>
    ''' Used both in the error messages and in the explicit load path, so both name the file for the
    ''' current bitness.
    ''' </summary>
    Private Function GetPluginFile() As String
        If IntPtr.Size = 4 Then Return TESSDLL32 Else Return TESSDLL64
    End Function

    ''' <summary>
    ''' Returns True once GetVersion reports TESSERACT_VERSION and throws otherwise. If the first
    ''' probe throws, it loads the DLL from the assembly folder and calls itself once with
    ''' TryLoadLib False, so there is never more than one retry.
    ''' </summary>
    Friend Function EnableTesseract(Optional ByVal TryLoadLib As Boolean = True) As Boolean
        Dim IsError As Boolean = False
        Dim ErrMessage As String = ""
        If TESSERACT_ENABLED = False Then
            Try
                ' The Integer widens to Double before the comparison, which is exact: a reported
                ' 307 gives 307.0 and sets the flag.
                Dim v As Double = GetVersion()
                If v = TESSERACT_VERSION Then
                    TESSERACT_ENABLED = True
                Else
                    ' The flag stays False after a mismatch, so each later call probes again and
                    ' throws the same message.
                    IsError = True
                    ErrMessage = "The version of " & GetPluginFile() & " is invalid. Please update the following dll to latest version: " & modHelper.getModulePath(GetPluginFile())
                End If
            Catch
                If TryLoadLib Then
                    LoadLibrary(getAssemblyPath() & "\" & GetPluginFile())
                    ' The retry's True or its exception is what this call passes back. A failed
                    ' load simply makes the retry's probe throw, which ends in the not-found
                    ' message.
                    Return EnableTesseract(False)
                End If
                IsError = True
                ErrMessage = "Can not find " & GetPluginFile() & ". Please, copy last version of this dll into your application directory at: " & getAssemblyPath()
            End Try

        End If
        ' A plain Exception with only a message, so callers cannot separate a version mismatch
        ' from a missing file by exception type.
        If IsError Then Throw New Exception(ErrMessage)
        Return TESSERACT_ENABLED
    End Function

End Module

End Namespace
