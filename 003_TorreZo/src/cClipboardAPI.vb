#If Not NOGDIPALL Then

''' <summary>
''' Declare statements are implicitly Shared, so callers use these through the class without an
''' instance; the class exists only when NOGDIPALL is undefined.
''' </summary>
Friend Class cClipboardAPI

    ''' <summary>
    ''' Win32 clipboard calls: OpenClipboard must succeed before Empty/Set/Get, and CloseClipboard
    ''' must follow.
    ''' </summary>
    Public Declare Function OpenClipboard Lib "user32.dll" (ByVal hWnd As IntPtr) As Boolean
    Public Declare Function EmptyClipboard Lib "user32.dll" () As Boolean

    ''' <summary>
    ''' On success the clipboard takes ownership of the passed handle; IntPtr.Zero means failure.
    ''' </summary>
    Public Declare Function SetClipboardData Lib "user32.dll" (ByVal uFormat As Integer, ByVal ByValhWnd As IntPtr) As IntPtr
    Public Declare Function CloseClipboard Lib "user32.dll" () As Boolean
    ''' <summary>
    ''' A zero result means the format is absent; the returned handle stays owned by the clipboard.
    ''' </summary>
    Public Declare Function GetClipboardData Lib "user32.dll" (ByVal uFormat As Integer) As IntPtr
    ''' <summary>
    ''' Nonzero means the format is present.
    ''' </summary>
    Public Declare Function IsClipboardFormatAvailable Lib "user32.dll" (ByVal uFormat As Integer) As Short

End Class

#End If
