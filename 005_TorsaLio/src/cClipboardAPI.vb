' Declares user32 clipboard functions for calling from managed code. Win32 expects OpenClipboard
' to succeed before EmptyClipboard, SetClipboardData or GetClipboardData, and CloseClipboard
' afterwards. SetLastError is set on each declaration, so Marshal.GetLastWin32Error reports the
' cause after a failure.
Imports System.Runtime.InteropServices

Friend NotInheritable Class cClipboardAPI
    <System.Runtime.InteropServices.DllImportAttribute("user32.dll", EntryPoint:="OpenClipboard", ExactSpelling:=True, SetLastError:=True, CallingConvention:=System.Runtime.InteropServices.CallingConvention.StdCall)>
    Friend Shared Function OpenClipboard(ByVal hWnd As System.IntPtr) As Boolean
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("user32.dll", EntryPoint:="EmptyClipboard", ExactSpelling:=True, SetLastError:=True, CallingConvention:=System.Runtime.InteropServices.CallingConvention.StdCall)>
    Friend Shared Function EmptyClipboard() As Boolean
    End Function

    ''' <summary>
    ''' After a successful call the system owns the data handle passed in, so the caller must not
    ''' free it.
    ''' </summary>
    <System.Runtime.InteropServices.DllImportAttribute("user32.dll", EntryPoint:="SetClipboardData", ExactSpelling:=True, SetLastError:=True, CallingConvention:=System.Runtime.InteropServices.CallingConvention.StdCall)>
    Friend Shared Function SetClipboardData(ByVal uFormat As Integer, ByValhWnd As System.IntPtr) As System.IntPtr
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("user32.dll", EntryPoint:="CloseClipboard", ExactSpelling:=True, SetLastError:=True, CallingConvention:=System.Runtime.InteropServices.CallingConvention.StdCall)>
    Friend Shared Function CloseClipboard() As Boolean
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("user32.dll", EntryPoint:="GetClipboardData", ExactSpelling:=True, SetLastError:=True, CallingConvention:=System.Runtime.InteropServices.CallingConvention.StdCall)>
    Friend Shared Function GetClipboardData(ByVal uFormat As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' A nonzero result means data in that format is on the clipboard.
    ''' </summary>
    <System.Runtime.InteropServices.DllImportAttribute("user32.dll", EntryPoint:="IsClipboardFormatAvailable", ExactSpelling:=True, SetLastError:=True, CallingConvention:=System.Runtime.InteropServices.CallingConvention.StdCall)>
    Friend Shared Function IsClipboardFormatAvailable(ByVal uFormat As Integer) As Short
    End Function

    Public Sub New()
        MyBase.New()
    End Sub

End Class
