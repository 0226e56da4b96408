' Gathers Win32 declarations for scroll bars, device contexts, global memory, window rectangles
' and message sending, with the SCROLLINFO layout that GetScrollInfo fills. Two helpers wrap
' native calls. CopyMemory turns a failing RtlMoveMemory into a status value instead of an
' exception. UTF8Encode converts text from the ANSI code page to UTF-8 by way of wide characters.
Imports System.Runtime.ExceptionServices
Imports TorsaLio.WinApiInvokes.modTypes

Namespace WinApiInvokes
Module modWinapi

#Region "ScrollInfo API Definitions"

    Friend Const WM_HSCROLL = &H114
    Friend Const WM_VSCROLL = &H115
    Friend Const WM_MOUSEWHEEL As Integer = &H20A
    Friend Const SB_LINELEFT = 0
    Friend Const SB_LINERIGHT = 1
    Friend Const SB_PAGELEFT = 2
    Friend Const SB_PAGERIGHT = 3
    Friend Const SB_THUMBPOSITION = 4
    Friend Const SB_THUMBTRACK = 5
    Friend Const SB_ENDSCROLL = 8
    ''' <summary>
    ''' SIF_ flags go in SCROLLINFO.fMask to choose which fields GetScrollInfo fills; SIF_ALL
    ''' combines the four, 1 Or 2 Or 4 Or &amp;H10 = &amp;H17.
    ''' </summary>
    Friend Const SIF_TRACKPOS = &H10
    Friend Const SIF_RANGE = &H1
    Friend Const SIF_POS = &H4
    Friend Const SIF_PAGE = &H2
    Friend Const SIF_ALL = (SIF_RANGE Or SIF_POS Or SIF_PAGE Or SIF_TRACKPOS)

    ''' <summary>
    ''' Implicit values run from SB_HORZ = 0 to SB_BOTH = 3, while SB_LEFT and SB_RIGHT are set
    ''' apart at 6 and 7.
    ''' </summary>
    Friend Enum ScrollBarDirection
        SB_HORZ
        SB_VERT
        SB_CTL
        SB_BOTH
        SB_LEFT = 6
        SB_RIGHT = 7
    End Enum

    ''' <summary>
    ''' Holds seven Integer fields in native order. Before GetScrollInfo, cbSize must hold the
    ''' structure's byte size (7 × 4 = 28) and fMask the wanted SIF_ flags. Only the masked fields
    ''' are written back through the ByRef argument.
    ''' </summary>
    Friend Structure SCROLLINFO
        Friend cbSize As Integer
        Friend fMask As Integer
        Friend nMin As Integer
        Friend nMax As Integer
        Friend nPage As Integer
        Friend nPos As Integer
        Friend nTrackPos As Integer
    End Structure

#End Region

#Region "Ansi String conversion To And From UTF8"

    Private Const CP_ACP As Integer = 0
    Private Const CP_UTF8 As Integer = 65001

    Private Declare Function MultiByteToWideChar Lib "kernel32" (ByVal CodePage As Integer, ByVal dwFlags As Integer, ByVal lpMultiByteStr As String, ByVal cchMultiByte As Integer, ByVal lpWideCharStr As String, ByVal cchWideChar As Integer) As Integer
    Private Declare Function WideCharToMultiByte Lib "kernel32" (ByVal CodePage As Integer, ByVal dwFlags As Integer, ByVal lpWideCharStr As String, ByVal cchWideChar As Integer, ByVal lpMultiByteStr As String, ByVal cchMultiByte As Integer, ByVal lpDefaultChar As IntPtr, ByVal lpUsedDefaultChar As Integer) As Integer
    Private Declare Sub RtlMoveMemory Lib "kernel32" (ByVal pDst As IntPtr, ByVal pSrc As IntPtr, ByVal ByteLen As Integer)
    Friend Declare Function GetScrollInfo Lib "user32.dll" (hWnd As IntPtr, fnBar As ScrollBarDirection, ByRef lpsi As SCROLLINFO) As Integer
    Friend Declare Function CreateDC Lib "gdi32" Alias "CreateDCA" (ByVal lpDriverName As String, ByVal lpDeviceName As String, ByVal lpOutput As String, ByRef lpInitData As Integer) As Integer
    Friend Declare Function GetDesktopWindow Lib "user32" () As IntPtr
    Friend Declare Function GetTickCount Lib "kernel32" () As Integer
    Friend Declare Function GetWindowDC Lib "user32" (ByVal HANDLE As IntPtr) As IntPtr
    Friend Declare Function GetWindowRect Lib "user32" (ByVal HANDLE As IntPtr, ByRef lpRect As RECT) As Integer
    ''' <summary>
    ''' A GlobalAlloc handle is not an address: GlobalLock yields the usable pointer, and
    ''' GlobalUnlock belongs before GlobalFree.
    ''' </summary>
    Friend Declare Function GlobalAlloc Lib "kernel32" (ByVal wFlags As Integer, ByVal dwBytes As Integer) As IntPtr
    Friend Declare Function GlobalFree Lib "kernel32" (ByVal hMem As IntPtr) As Integer
    Friend Declare Function GlobalLock Lib "kernel32" (ByVal hMem As IntPtr) As IntPtr
    Friend Declare Function GlobalUnlock Lib "kernel32" (ByVal hMem As IntPtr) As Integer
    Friend Declare Auto Function LoadLibrary Lib "kernel32.dll" Alias "LoadLibrary" (ByVal lpFileName As String) As IntPtr
    Friend Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As Object) As Integer
    Friend Declare Function ReleaseDC Lib "user32" (ByVal HANDLE As IntPtr, ByVal hdc As IntPtr) As Integer

    ''' <summary>
    ''' HandleProcessCorruptedStateExceptions lets the Catch see access violations caused by a bad
    ''' pointer or length, so callers get Win32Error instead of an unhandled fault; success returns
    ''' OK.
    ''' </summary>
    <HandleProcessCorruptedStateExceptions()> Friend Function CopyMemory(pDst As IntPtr, pSrc As IntPtr, ByteLen As Integer) As GdPictureStatus
        Try
            RtlMoveMemory(pDst, pSrc, ByteLen)
            Return GdPictureStatus.OK
        Catch ex As Exception
            Return GdPictureStatus.Win32Error
        End Try
    End Function
    Friend Function UTF8Encode(str As String) As String
        If Len(str) > 0 Then
            Try
                Dim iTCount As Integer = Len(str)
                'Switch the source text to wideChar (an empty buffer with 0 measures: Mono refuses a null String here)
                Dim iTChars As Integer = MultiByteToWideChar(CP_ACP, 0, str, iTCount, "", 0)
                ' Each conversion runs twice: a call with a zero-length output returns the needed
                ' count, the buffer is sized from that count with Space, and the second call fills
                ' it.
                Dim wString As String = Space(iTChars * 2)
                MultiByteToWideChar(CP_ACP, 0, str, iTCount, wString, iTChars)
                'Switch the wideChar wString to UTF8
                Dim iUChars As Integer = WideCharToMultiByte(CP_UTF8, 0, wString, iTChars, "", 0, Nothing, 0)
                Dim uString As String = Space(iUChars)
                WideCharToMultiByte(CP_UTF8, 0, wString, iTChars, uString, iUChars, Nothing, 0)
                Return uString

            Catch
                ' Any native or marshaling failure yields an empty string, the same result as
                ' empty or Nothing input, since Len(Nothing) is 0.
                Return ""
            End Try
        Else
            Return ""
        End If
    End Function

#End Region


End Module
End Namespace
