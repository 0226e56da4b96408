' Wraps the native OMR library so one set of calls works in both 32-bit and 64-bit processes. Each
' export is declared twice, once against each DLL file, and a Friend wrapper of the same name
' picks one by checking IntPtr.Size. P/Invoke binds a declaration only when it is first called, so
' the DLL that does not match the process is never loaded. EnableGDOMR calls the version export,
' compares the result with GDOMR_VERSION and records success in the module-level GDOMR_ENABLED
' flag. The handle-returning exports NewAnchorTemplate, OMRNewMarks and NewConfidence each have a
' Delete export that takes an IntPtr of the same kind.
Imports System.Runtime.InteropServices
Imports TorsaLio.WinApiInvokes

Namespace OMRLibImports
Module modOmrDll

    ''' <summary>
    ''' EnableGDOMR accepts only this exact value from the native GetVersion export, so a DLL
    ''' reporting any other number, higher or lower, is rejected.
    ''' </summary>
    Private Const GDOMR_VERSION As Short = 105


#Region "GdPicture.NET.9.omr.dll"
#Region "Private constants"
    ''' <summary>
    ''' Bare file names are resolved by the normal Windows DLL search when a declaration is first
    ''' bound. EnableGDOMR retries with the same name loaded from the assembly folder.
    ''' </summary>
    Private Const FORMSDLL64 As String = "GdPicture.NET.9.omr.64.dll"
    Private Const FORMSDLL32 As String = "GdPicture.NET.9.omr.dll"
#End Region 'Private constants
#Region "Private Declare functions"

#Region "GDPICTUREOMR"

    ''' <summary>
    ''' From here on, every export is declared as a 32/64 pair with the same EntryPoint. The suffix
    ''' only separates the .NET names, and the Friend wrappers further down choose between them.
    ''' </summary>
    <DllImport(FORMSDLL32, EntryPoint:="GDPICTUREOMR_AnchorDumpRegion", CharSet:=CharSet.Ansi)>
    Private Function GDPICTUREOMR_AnchorDumpRegion32(anchor_template As IntPtr, imgdata As IntPtr, imgbitdepth As Integer, imgwidth As Integer, imgheight As Integer, imgstride As Integer, search_left As Integer, search_top As Integer, search_width As Integer, search_height As Integer) As IntPtr
    End Function

    <DllImport(FORMSDLL64, EntryPoint:="GDPICTUREOMR_AnchorDumpRegion", CharSet:=CharSet.Ansi)>
    Private Function GDPICTUREOMR_AnchorDumpRegion64(anchor_template As IntPtr, imgdata As IntPtr, imgbitdepth As Integer, imgwidth As Integer, imgheight As Integer, imgstride As Integer, search_left As Integer, search_top As Integer, search_width As Integer, search_height As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' The ByRef parameters are outputs written by the native code: the found anchor rectangle
    ''' (left, top, width, height) and an accuracy value. The Integer return comes straight from the
    ''' export.
    ''' </summary>
    <DllImport(FORMSDLL32, EntryPoint:="GDPICTUREOMR_Anchor", CharSet:=CharSet.Ansi)>
    Private Function GDPICTUREOMR_Anchor32(anchor_template As IntPtr, imgdata As IntPtr, imgbitdepth As Integer, imgwidth As Integer, imgheight As Integer, imgstride As Integer, search_left As Integer, search_top As Integer, search_width As Integer, search_height As Integer, ByRef anchor_left As Integer, ByRef anchor_top As Integer, ByRef anchor_width As Integer, ByRef anchor_height As Integer, ByRef accuracy As Double, mode As Integer) As Integer
    End Function

    <DllImport(FORMSDLL64, EntryPoint:="GDPICTUREOMR_Anchor", CharSet:=CharSet.Ansi)>
    Private Function GDPICTUREOMR_Anchor64(anchor_template As IntPtr, imgdata As IntPtr, imgbitdepth As Integer, imgwidth As Integer, imgheight As Integer, imgstride As Integer, search_left As Integer, search_top As Integer, search_width As Integer, search_height As Integer, ByRef anchor_left As Integer, ByRef anchor_top As Integer, ByRef anchor_width As Integer, ByRef anchor_height As Integer, ByRef accuracy As Double, mode As Integer) As Integer
    End Function

    ''' <summary>
    ''' Returns a native template handle built from the given pixel buffer. That handle is what
    ''' Anchor and AnchorDumpRegion take as anchor_template, and DeleteAnchorTemplate releases it.
    ''' </summary>
    <DllImport(FORMSDLL32, EntryPoint:="GDPICTUREOMR_NewAnchorTemplate", CharSet:=CharSet.Ansi)>
    Private Function GDPICTUREOMR_NewAnchorTemplate32(img_data As IntPtr, imgstride As Integer, imgwidth As Integer, imgheight As Integer) As IntPtr
    End Function

    <DllImport(FORMSDLL64, EntryPoint:="GDPICTUREOMR_NewAnchorTemplate", CharSet:=CharSet.Ansi)>
    Private Function GDPICTUREOMR_NewAnchorTemplate64(img_data As IntPtr, imgstride As Integer, imgwidth As Integer, imgheight As Integer) As IntPtr
    End Function

    <DllImport(FORMSDLL32, EntryPoint:="GDPICTUREOMR_DeleteAnchorTemplate", CharSet:=CharSet.Ansi)>
    Private Sub GDPICTUREOMR_DeleteAnchorTemplate32(anchor_template As IntPtr)
    End Sub

    <DllImport(FORMSDLL64, EntryPoint:="GDPICTUREOMR_DeleteAnchorTemplate", CharSet:=CharSet.Ansi)>
    Private Sub GDPICTUREOMR_DeleteAnchorTemplate64(anchor_template As IntPtr)
    End Sub

    <DllImport(FORMSDLL32, EntryPoint:="GDPICTUROMR_DeleteMarks", CharSet:=CharSet.Ansi)>
    Private Sub GDPICTUROMR_DeleteMarks32(marks As IntPtr)
    End Sub

    <DllImport(FORMSDLL64, EntryPoint:="GDPICTUROMR_DeleteMarks", CharSet:=CharSet.Ansi)>
    Private Sub GDPICTUROMR_DeleteMarks64(marks As IntPtr)
    End Sub

    <DllImport(FORMSDLL32, EntryPoint:="GDPICTUROMR_DeleteConfidence", CharSet:=CharSet.Ansi)>
    Private Sub GDPICTUROMR_DeleteConfidence32(items As IntPtr)
    End Sub

    <DllImport(FORMSDLL64, EntryPoint:="GDPICTUROMR_DeleteConfidence", CharSet:=CharSet.Ansi)>
    Private Sub GDPICTUROMR_DeleteConfidence64(items As IntPtr)
    End Sub

    ''' <summary>
    ''' AreaCount sizes the native collection that SetMarkItemArea and GetMarkItemResult later
    ''' address by idx.
    ''' </summary>
    <DllImport(FORMSDLL32, EntryPoint:="GDPICTUROMR_OMRNewMarks", CharSet:=CharSet.Ansi)>
    Private Function GDPICTUROMR_OMRNewMarks32(AreaCount As Integer) As IntPtr
    End Function

    <DllImport(FORMSDLL64, EntryPoint:="GDPICTUROMR_OMRNewMarks", CharSet:=CharSet.Ansi)>
    Private Function GDPICTUROMR_OMRNewMarks64(AreaCount As Integer) As IntPtr
    End Function

    <DllImport(FORMSDLL32, EntryPoint:="GDPICTUROMR_NewConfidence", CharSet:=CharSet.Ansi)>
    Private Function GDPICTUROMR_NewConfidence32(AreaCount As Integer) As IntPtr
    End Function

    <DllImport(FORMSDLL64, EntryPoint:="GDPICTUROMR_NewConfidence", CharSet:=CharSet.Ansi)>
    Private Function GDPICTUROMR_NewConfidence64(AreaCount As Integer) As IntPtr
    End Function

    <DllImport(FORMSDLL32, EntryPoint:="GDPICTUROMR_GetMarkItemResult", CharSet:=CharSet.Ansi)>
    Private Function GDPICTUROMR_GetMarkItemResult32(marks As IntPtr, idx As Integer) As Integer
    End Function

    <DllImport(FORMSDLL64, EntryPoint:="GDPICTUROMR_GetMarkItemResult", CharSet:=CharSet.Ansi)>
    Private Function GDPICTUROMR_GetMarkItemResult64(marks As IntPtr, idx As Integer) As Integer
    End Function

    <DllImport(FORMSDLL32, EntryPoint:="GDPICTUROMR_GetItemConfidence", CharSet:=CharSet.Ansi)>
    Private Function GDPICTUROMR_GetItemConfidence32(item As IntPtr, idx As Integer) As Integer
    End Function

    <DllImport(FORMSDLL64, EntryPoint:="GDPICTUROMR_GetItemConfidence", CharSet:=CharSet.Ansi)>
    Private Function GDPICTUROMR_GetItemConfidence64(item As IntPtr, idx As Integer) As Integer
    End Function

    ''' <summary>
    ''' This .NET name drops the Ex suffix of the export it binds to, so callers only ever see the
    ''' name without Ex.
    ''' </summary>
    <DllImport(FORMSDLL32, EntryPoint:="GDPICTUROMR_SetMarkItemAreaEx", CharSet:=CharSet.Ansi)>
    Private Sub GDPICTUROMR_SetMarkItemArea32(marks As IntPtr, idx As Integer, left As Integer, top As Integer, right As Integer, bottom As Integer, maxright As Integer, maxbottom As Integer)
    End Sub

    <DllImport(FORMSDLL64, EntryPoint:="GDPICTUROMR_SetMarkItemAreaEx", CharSet:=CharSet.Ansi)>
    Private Sub GDPICTUROMR_SetMarkItemArea64(marks As IntPtr, idx As Integer, left As Integer, top As Integer, right As Integer, bottom As Integer, maxright As Integer, maxbottom As Integer)
    End Sub

    ''' <summary>
    ''' Takes a marks handle and a confidence handle of the kinds returned by OMRNewMarks and
    ''' NewConfidence, plus a bitmap handle in hBMP. Sensitivity is marshaled as a native double.
    ''' </summary>
    <DllImport(FORMSDLL32, EntryPoint:="GDPICTUREOMR_OMRDetectMarks", CharSet:=CharSet.Ansi)>
    Private Function GDPICTUREOMR_OMRDetectMarks32(marks As IntPtr, hBMP As IntPtr, Sensitivity As [Double], c_Confidence As IntPtr, HasChar As Integer) As Integer
    End Function

    <DllImport(FORMSDLL64, EntryPoint:="GDPICTUREOMR_OMRDetectMarks", CharSet:=CharSet.Ansi)>
    Private Function GDPICTUREOMR_OMRDetectMarks64(marks As IntPtr, hBMP As IntPtr, Sensitivity As [Double], c_Confidence As IntPtr, HasChar As Integer) As Integer
    End Function

    <DllImport(FORMSDLL32, EntryPoint:="GDPICTUREOMR_OMRDetectOvalMarks", CharSet:=CharSet.Ansi)>
    Private Function GDPICTUREOMR_OMRDetectOvalMarks32(marks As IntPtr, hBMP As IntPtr, Sensitivity As [Double], c_Confidence As IntPtr, HasChar As Integer) As Integer
    End Function

    <DllImport(FORMSDLL64, EntryPoint:="GDPICTUREOMR_OMRDetectOvalMarks", CharSet:=CharSet.Ansi)>
    Private Function GDPICTUREOMR_OMRDetectOvalMarks64(marks As IntPtr, hBMP As IntPtr, Sensitivity As [Double], c_Confidence As IntPtr, HasChar As Integer) As Integer
    End Function

    ''' <summary>
    ''' EnableGDOMR uses this export as its probe. Its first call is what makes the runtime load the
    ''' DLL, so a missing file surfaces here as an exception.
    ''' </summary>
    <DllImport(FORMSDLL32, EntryPoint:="GDPICTUREOMR_GetVersion", CharSet:=CharSet.Ansi)>
    Private Function GDPICTUREOMR_GetVersion32() As Integer
    End Function

    <DllImport(FORMSDLL64, EntryPoint:="GDPICTUREOMR_GetVersion", CharSet:=CharSet.Ansi)>
    Private Function GDPICTUREOMR_GetVersion64() As Integer
    End Function
#End Region 'GDPICTUREOMR
#End Region 'Private Declare functions

    ''' <summary>
    ''' Shared by every caller of EnableGDOMR. It is only ever set to True, after a version match,
    ''' so once set the probe is skipped for the rest of the process.
    ''' </summary>
    Private GDOMR_ENABLED As Boolean = False

    ''' <summary>
    ''' Feeds both the error messages and the explicit load path, so both always name the file that
    ''' matches the process bitness.
    ''' </summary>
    Private Function GetPluginFile() As String
        ' IntPtr.Size is 4 in a 32-bit process and 8 in a 64-bit one; every wrapper below uses the
        ' same test.
        If IntPtr.Size = 4 Then Return FORMSDLL32 Else Return FORMSDLL64
    End Function

    ''' <summary>
    ''' Every wrapper from here on follows this shape: the same arguments go unchanged to the
    ''' declaration whose DLL matches the process bitness, and its result comes back unchanged.
    ''' </summary>
    Friend Function GDPICTUREOMR_AnchorDumpRegion(anchor_template As IntPtr, imgdata As IntPtr, imgbitdepth As Integer, imgwidth As Integer, imgheight As Integer, imgstride As Integer, search_left As Integer, search_top As Integer, search_width As Integer, search_height As Integer) As IntPtr
        If IntPtr.Size = 4 Then
            Return GDPICTUREOMR_AnchorDumpRegion32(anchor_template, imgdata, imgbitdepth, imgwidth, imgheight, imgstride, search_left, search_top, search_width, search_height)
        Else
            Return GDPICTUREOMR_AnchorDumpRegion64(anchor_template, imgdata, imgbitdepth, imgwidth, imgheight, imgstride, search_left, search_top, search_width, search_height)
        End If
    End Function

    ''' <summary>
    ''' The ByRef outputs are passed on ByRef, so the values the native code writes reach the
    ''' caller's variables directly.
    ''' </summary>
    Friend Function GDPICTUREOMR_Anchor(anchor_template As IntPtr, imgdata As IntPtr, imgbitdepth As Integer, imgwidth As Integer, imgheight As Integer, imgstride As Integer, search_left As Integer, search_top As Integer, search_width As Integer, search_height As Integer, ByRef anchor_left As Integer, ByRef anchor_top As Integer, ByRef anchor_width As Integer, ByRef anchor_height As Integer, ByRef accuracy As Double, mode As Integer) As Integer
        If IntPtr.Size = 4 Then
            Return GDPICTUREOMR_Anchor32(anchor_template, imgdata, imgbitdepth, imgwidth, imgheight, imgstride, search_left, search_top, search_width, search_height, anchor_left, anchor_top, anchor_width, anchor_height, accuracy, mode)
        Else
            Return GDPICTUREOMR_Anchor64(anchor_template, imgdata, imgbitdepth, imgwidth, imgheight, imgstride, search_left, search_top, search_width, search_height, anchor_left, anchor_top, anchor_width, anchor_height, accuracy, mode)
        End If
    End Function

    Friend Function GDPICTUREOMR_NewAnchorTemplate(img_data As IntPtr, imgstride As Integer, imgwidth As Integer, imgheight As Integer) As IntPtr
        If IntPtr.Size = 4 Then
            Return GDPICTUREOMR_NewAnchorTemplate32(img_data, imgstride, imgwidth, imgheight)
        Else
            Return GDPICTUREOMR_NewAnchorTemplate64(img_data, imgstride, imgwidth, imgheight)
        End If
    End Function

    Friend Sub GDPICTUREOMR_DeleteAnchorTemplate(anchor_template As IntPtr)
        If IntPtr.Size = 4 Then
            GDPICTUREOMR_DeleteAnchorTemplate32(anchor_template)
        Else
            GDPICTUREOMR_DeleteAnchorTemplate64(anchor_template)
        End If
    End Sub

    Friend Sub GDPICTUROMR_DeleteMarks(marks As IntPtr)
        If IntPtr.Size = 4 Then
            GDPICTUROMR_DeleteMarks32(marks)
        Else
            GDPICTUROMR_DeleteMarks64(marks)
        End If
    End Sub

    Friend Sub GDPICTUROMR_DeleteConfidence(items As IntPtr)
        If IntPtr.Size = 4 Then
            GDPICTUROMR_DeleteConfidence32(items)
        Else
            GDPICTUROMR_DeleteConfidence64(items)
        End If
    End Sub

    Friend Function GDPICTUROMR_OMRNewMarks(AreaCount As Integer) As IntPtr
        If IntPtr.Size = 4 Then
            Return GDPICTUROMR_OMRNewMarks32(AreaCount)
        Else
            Return GDPICTUROMR_OMRNewMarks64(AreaCount)
        End If
    End Function

    Friend Function GDPICTUROMR_NewConfidence(AreaCount As Integer) As IntPtr
        If IntPtr.Size = 4 Then
            Return GDPICTUROMR_NewConfidence32(AreaCount)
        Else
            Return GDPICTUROMR_NewConfidence64(AreaCount)
        End If
    End Function

    Friend Function GDPICTUROMR_GetMarkItemResult(marks As IntPtr, idx As Integer) As Integer
        If IntPtr.Size = 4 Then
            Return GDPICTUROMR_GetMarkItemResult32(marks, idx)
        Else
            Return GDPICTUROMR_GetMarkItemResult64(marks, idx)
        End If
    End Function

    Friend Function GDPICTUROMR_GetItemConfidence(item As IntPtr, idx As Integer) As Integer
        If IntPtr.Size = 4 Then
            Return GDPICTUROMR_GetItemConfidence32(item, idx)
        Else
            Return GDPICTUROMR_GetItemConfidence64(item, idx)
        End If
    End Function

    Friend Sub GDPICTUROMR_SetMarkItemArea(marks As IntPtr, idx As Integer, left As Integer, top As Integer, right As Integer, bottom As Integer, maxright As Integer, maxbottom As Integer)
        If IntPtr.Size = 4 Then
            GDPICTUROMR_SetMarkItemArea32(marks, idx, left, top, right, bottom, maxright, maxbottom)
        Else
            GDPICTUROMR_SetMarkItemArea64(marks, idx, left, top, right, bottom, maxright, maxbottom)
        End If
    End Sub

    Friend Function GDPICTUREOMR_OMRDetectMarks(marks As IntPtr, hBMP As IntPtr, Sensitivity As [Double], c_Confidence As IntPtr, HasChar As Integer) As Integer
        If IntPtr.Size = 4 Then
            Return GDPICTUREOMR_OMRDetectMarks32(marks, hBMP, Sensitivity, c_Confidence, HasChar)
        Else
            Return GDPICTUREOMR_OMRDetectMarks64(marks, hBMP, Sensitivity, c_Confidence, HasChar)
        End If
    End Function

    Friend Function GDPICTUREOMR_OMRDetectOvalMarks(marks As IntPtr, hBMP As IntPtr, Sensitivity As [Double], c_Confidence As IntPtr, HasChar As Integer) As Integer
        If IntPtr.Size = 4 Then
            Return GDPICTUREOMR_OMRDetectOvalMarks32(marks, hBMP, Sensitivity, c_Confidence, HasChar)
        Else
            Return GDPICTUREOMR_OMRDetectOvalMarks64(marks, hBMP, Sensitivity, c_Confidence, HasChar)
        End If
    End Function

    Friend Function GDPICTUREOMR_GetVersion() As Integer
        If IntPtr.Size = 4 Then
            Return GDPICTUREOMR_GetVersion32()
        Else
            Return GDPICTUREOMR_GetVersion64()
        End If
    End Function

    ''' <summary>
    ''' Returns True once the loaded library reports GDOMR_VERSION, and throws otherwise. When the
    ''' first probe throws, it loads the DLL from the assembly folder and calls itself once with
    ''' TryLoadLib False. Because of that flag, the recursion never goes deeper than one retry.
    ''' </summary>
    Friend Function EnableGDOMR(Optional ByVal TryLoadLib As Boolean = True) As Boolean
        Dim IsError As Boolean = False
        Dim ErrMessage As String = ""
        ' Once the flag is True, the function returns True at once without calling into the native
        ' library.
        If GDOMR_ENABLED = False Then
            Try
                ' The Integer result widens to Double and is compared with the Short constant as a
                ' number. For example, a reported 105 gives 105.0 and is accepted, while 104 gives
                ' 104.0 and is rejected.
                Dim v As Double = GDPICTUREOMR_GetVersion()
                If v = GDOMR_VERSION Then
                    GDOMR_ENABLED = True
                Else
                    ' On a mismatch the flag stays False, so every later call probes again and
                    ' throws this same message again.
                    IsError = True
                    ErrMessage = "The version of " & GetPluginFile() & " is invalid. Please update the following dll to latest version: " & modHelper.getModulePath(GetPluginFile())
                End If
            Catch
                If TryLoadLib Then
                    ' The return value of LoadLibrary is ignored. The retry below decides whether
                    ' the load helped, because its own probe either succeeds or throws.
                    LoadLibrary(getAssemblyPath() & "\" & GetPluginFile())
                    ' The retry's outcome replaces this call's: its True, its version message or
                    ' its not-found message is what the caller receives.
                    Return EnableGDOMR(False)
                End If
                IsError = True
                ErrMessage = "Can not find " & GetPluginFile() & ". Please, copy last version of this dll into your application directory at: " & getAssemblyPath()
            End Try
        End If
        ' Raised as a plain Exception carrying only the message, so callers cannot tell a version
        ' mismatch from a missing file by exception type.
        If IsError Then Throw New Exception(ErrMessage)
        Return GDOMR_ENABLED
    End Function
#End Region

End Module
End Namespace
