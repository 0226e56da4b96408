' Declares the Win32 message codes, scroll-bar flags, structures and kernel32, user32, gdi32 and
' shell32 entry points that the rest of the program calls directly, plus one helper built on them.
' UTF8Encode runs a string through MultiByteToWideChar and then WideCharToMultiByte, calling each
' once to size a buffer and once to fill it. The raw RtlMoveMemory copy routines are declared only
' for targets below .NET 6.
Option Explicit On

Module modWinapi

    ''' <summary>
    ''' These are window message numbers that SendMessage can carry. The SB_ values below are the
    ''' request codes for the low word of wParam in these messages.
    ''' </summary>
    Public Const WM_HSCROLL As Int32 = &H114
    Public Const WM_VSCROLL As Int32 = &H115
    Public Const SB_LINELEFT As Integer = 0
    Public Const SB_LINERIGHT As Integer = 1
    Public Const SB_PAGELEFT As Integer = 2
    Public Const SB_PAGERIGHT As Integer = 3
    Public Const SB_THUMBPOSITION As Integer = 4
    Public Const SB_THUMBTRACK As Integer = 5
    Public Const SB_LEFT As Integer = 6
    Public Const SB_RIGHT As Integer = 7
    Public Const SB_ENDSCROLL As Integer = 8
    ''' <summary>
    ''' The SIF_ bits select which SCROLLINFO fields GetScrollInfo fills in.
    ''' </summary>
    Public Const SIF_TRACKPOS As Integer = &H10
    Public Const SIF_RANGE As Integer = &H1
    Public Const SIF_POS As Integer = &H4
    Public Const SIF_PAGE As Integer = &H2
    ''' <summary>
    ''' Combines the four bits: 1 Or 2 Or 4 Or &amp;H10 gives 23 (&amp;H17), so the mask asks for
    ''' range, page, position and track position together.
    ''' </summary>
    Public Const SIF_ALL As Integer = (SIF_RANGE Or SIF_PAGE Or SIF_POS Or SIF_TRACKPOS)
    ''' <summary>
    ''' This is the target code page for the second step of UTF8Encode. CP_ACP below is the source
    ''' code page for the first step.
    ''' </summary>
    Private Const CP_UTF8 As Integer = 65001 'utf-8 code page
    Private Const CP_ACP As Integer = 0

    ''' <summary>
    ''' Passed as fnBar to pick the window's horizontal or vertical bar, or a scroll-bar control.
    ''' </summary>
    Public Enum ScrollBarDirection As Integer
        SB_HORZ = &H0
        SB_VERT = &H1
        SB_CTL = &H2
        SB_BOTH = &H3
    End Enum

    ''' <summary>
    ''' Has seven Int32 fields, so it takes 28 bytes in sequence, which is the value cbSize
    ''' describes.
    ''' </summary>
    Public Structure SCROLLINFO
        Public cbSize As Int32
        Public fMask As Int32
        Public nMin As Int32
        Public nMax As Int32
        Public nPage As Int32
        Public nPos As Int32
        Public nTrackPos As Int32
    End Structure

    ''' <summary>
    ''' The body is empty because the DllImport attribute routes the call to kernel32.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="SetProcessDEPPolicy", ExactSpelling:=True)> _
    Public Function SetProcessDEPPolicy(ByVal flags As Int32) As IntPtr
    End Function
#If NET6_0_OR_GREATER = True Then
    ''' <summary>
    ''' Both branches of the conditional declare the same signature.
    ''' </summary>
    Public Declare Function GetScrollInfo Lib "user32.dll" Alias "GetScrollInfo" (ByVal hWnd As IntPtr, ByVal fnBar As ScrollBarDirection, ByRef lpsi As SCROLLINFO) As Integer
#Else
    Public Declare Function GetScrollInfo Lib "user32.dll" Alias "GetScrollInfo" (ByVal hWnd As IntPtr, ByVal fnBar As ScrollBarDirection, ByRef lpsi As SCROLLINFO) As Integer
#End If

    ''' <summary>
    ''' This Declare and the next one have no Ansi, Unicode or Auto modifier, so Visual Basic
    ''' marshals their String arguments with the default ANSI setting.
    ''' </summary>
    Private Declare Function MultiByteToWideChar Lib "kernel32" (
    ByVal CodePage As Integer,
    ByVal dwFlags As Integer,
    ByVal lpMultiByteStr As String,
    ByVal cchMultiByte As Integer,
    ByVal lpWideCharStr As String,
    ByVal cchWideChar As Integer) As Integer

    Private Declare Function WideCharToMultiByte Lib "kernel32" (
    ByVal CodePage As Integer,
    ByVal dwFlags As Integer,
    ByVal lpWideCharStr As String,
    ByVal cchWideChar As Integer,
    ByVal lpMultiByteStr As String,
    ByVal cchMultiByte As Integer,
    ByVal lpDefaultChar As IntPtr,
    ByVal lpUsedDefaultChar As Integer) As Integer

#If NET6_0_OR_GREATER = True Then
#Else
    ''' <summary>
    ''' RtlMoveMemory appears under four aliases so that it can copy between bytes, Int32 values,
    ''' strings and raw pointers, with ByteLen giving the number of bytes copied.
    ''' </summary>
    Public Declare Sub CopyMemoryByteToInteger Lib "kernel32" Alias "RtlMoveMemory" (ByRef pDst As Int32, ByRef pSrc As Byte, ByVal ByteLen As Int32)
    Public Declare Sub CopyMemoryPtrToPtr Lib "kernel32" Alias "RtlMoveMemory" (ByVal pDst As IntPtr, ByVal pSrc As IntPtr, ByVal ByteLen As Int32)
    Public Declare Sub CopyMemoryByteToPtr Lib "kernel32" Alias "RtlMoveMemory" (ByVal pDst As IntPtr, ByRef pSrc As Byte, ByVal ByteLen As Int32)
    Public Declare Sub CopyMemoryStringToPtr Lib "kernel32" Alias "RtlMoveMemory" (ByVal pDst As IntPtr, ByVal pSrc As String, ByVal ByteLen As Int32)
#End If
    ''' <summary>
    ''' Auto lets the runtime pick the A or W form of ShellExecuteEx to match how SHELLEXECUTEINFO
    ''' is marshalled.
    ''' </summary>
    Public Declare Auto Function ShellExecuteEx Lib "Shell32" Alias "ShellExecuteEx" (ByRef lpExecInfo As SHELLEXECUTEINFO) As Boolean
    Public Declare Function CreateDC Lib "gdi32" Alias "CreateDCA" (ByVal lpDriverName As String, ByVal lpDeviceName As String, ByVal lpOutput As String, ByRef lpInitData As Int32) As Int32
    Public Declare Function FreeLibrary Lib "kernel32" (ByVal ModuleHandle As IntPtr) As Int32
    Public Declare Function GetActiveWindow Lib "user32" () As IntPtr
    Public Declare Function GetDesktopWindow Lib "user32" () As IntPtr
    Public Declare Function GetProcAddress Lib "kernel32" (ByVal ModuleHandle As IntPtr, ByVal ProcName As String) As IntPtr
    Public Declare Function GetTickCount Lib "kernel32" () As Int32
    Public Declare Function GetWindowDC Lib "user32" (ByVal HANDLE As IntPtr) As IntPtr
    Public Declare Function GetWindowRect Lib "user32" (ByVal HANDLE As IntPtr, ByRef lpRect As modTypes.RECT) As Integer
    ''' <summary>
    ''' The Global* functions work on handles from GlobalAlloc, and GlobalLock gives the pointer
    ''' that the copy routines and lstrlen can use.
    ''' </summary>
    Public Declare Function GlobalAlloc Lib "kernel32" (ByVal wFlags As Int32, ByVal dwBytes As Int32) As IntPtr
    Public Declare Function GlobalFree Lib "kernel32" (ByVal hMem As IntPtr) As Int32
    Public Declare Function GlobalLock Lib "kernel32" (ByVal hMem As IntPtr) As IntPtr
    Public Declare Function GlobalSize Lib "kernel32" (ByVal hMem As IntPtr) As Int32
    Public Declare Function GlobalUnlock Lib "kernel32" (ByVal hMem As IntPtr) As Int32
    Public Declare Function lstrcpy Lib "kernel32" Alias "lstrcpyA" (ByVal lpString1 As String, ByVal lpString2 As IntPtr) As Int32
    Public Declare Function lstrcpyW Lib "kernel32" (ByVal lpszDest As String, ByVal lpszSrc As IntPtr) As Int32
    Public Declare Auto Function LoadLibrary Lib "kernel32.dll" (ByVal lpFileName As String) As IntPtr
    Public Declare Function lstrlen Lib "kernel32" Alias "lstrlenA" (ByVal lpString As IntPtr) As Int32
    Public Declare Function lstrlenW Lib "kernel32" (ByVal lpString As IntPtr) As Int32
    Public Declare Auto Function SendMessage Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal Msg As UInteger, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

    Public Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Int32)
    Public Declare Function ReleaseDC Lib "user32" (ByVal HANDLE As IntPtr, ByVal hdc As IntPtr) As Integer

    ''' <summary>
    ''' Returns "" for an empty input and also for any exception raised during the two conversions.
    ''' </summary>
    Public Function UTF8Encode(str As String) As String

        If Len(str) > 0 Then

            Try

                ' Len returns the count of .NET characters, and this count is passed as the source
                ' length of the first conversion.
                Dim wLen As Int32 = Len(str)
                Dim wStr As String
                ' An empty buffer with zero length makes the call return only the UTF-16 length it
                ' needs, so the buffer can be sized before the real conversion (a null String is
                ' refused by Mono's marshalling of these in/out Strings).
                Dim wLenW As Int32 = MultiByteToWideChar(CP_ACP, 0, str, wLen, "", 0)

                ' The buffer gets twice the reported UTF-16 length, while the next call is still
                ' told it holds only wLenW characters.
                wStr = Space(wLenW * 2)

                MultiByteToWideChar(CP_ACP, 0, str, wLen, wStr, wLenW)

                ' The same size-then-fill pattern applies here: the first call returns the UTF-8
                ' length, and that length sizes utfStr.
                Dim wLenU As Int32 = WideCharToMultiByte(CP_UTF8, 0, wStr, wLenW, "", 0, Nothing, 0)
                Dim utfStr As String = Space(wLenU)

                ' With lpDefaultChar set to Nothing and lpUsedDefaultChar set to 0, no substitute
                ' character is supplied and no report of substitution is asked for.
                WideCharToMultiByte(CP_UTF8, 0, wStr, wLenW, utfStr, wLenU, Nothing, 0)

                Return utfStr

            Catch

                Return ""

            End Try

        Else

            Return ""

        End If

    End Function

End Module
