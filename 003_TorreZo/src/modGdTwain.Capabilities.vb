' TWAIN plug-in entry points and helpers that TorsaLio calls: memory, internal behaviour, feeder, pending transfers, capability values and source identity.
Partial Friend Module modGdTwain

    Public Declare Sub GDTWAIN_Free Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal hMem As IntPtr)
    Public Declare Function GDTWAIN_SetInternalBehaviour Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal OptionID As Integer, ByVal Enable As Integer) As Integer
    Public Declare Function GDTWAIN_StopFeeder Lib "GdPicture.NET.twain.gdtwain.dll" () As Integer
    Public Declare Function GDTWAIN_GetPendingXfersCount Lib "GdPicture.NET.twain.gdtwain.dll" () As Integer
    ''' <summary>
    ''' Which operations a capability supports, as the TWAIN QuerySupport bits (1 get, 2 set,
    ''' 4 get default, 8 get current, 16 reset) in nVal; 1 when the answer came.
    ''' </summary>
    Public Declare Function GDTWAIN_QuerySupport Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal nCap As Integer, ByRef nVal As Integer) As Integer
    Public Declare Function GDTWAIN_GetCapCurrentNumeric Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal nCap As Integer) As Double
    Public Declare Function GDTWAIN_GetCapDefaultNumeric Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal nCap As Integer) As Double
    Private Declare Function GDTWAIN_GetCapCurrentS Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal nCap As Integer) As IntPtr
    Private Declare Function GDTWAIN_GetCapDefaultS Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal nCap As Integer) As IntPtr
    ' The identity of the sources, walked like GDTWAIN_GetFirstSourceName / GetNextSourceName.
    Public Declare Function GDTWAIN_GetFirstSourceFamily Lib "GdPicture.NET.twain.gdtwain.dll" () As IntPtr
    Public Declare Function GDTWAIN_GetNextSourceFamily Lib "GdPicture.NET.twain.gdtwain.dll" () As IntPtr
    Public Declare Function GDTWAIN_GetFirstSourceManufacturer Lib "GdPicture.NET.twain.gdtwain.dll" () As IntPtr
    Public Declare Function GDTWAIN_GetNextSourceManufacturer Lib "GdPicture.NET.twain.gdtwain.dll" () As IntPtr
    Public Declare Function GDTWAIN_GetFirstSourceVersionInfo Lib "GdPicture.NET.twain.gdtwain.dll" (ByRef MajorNum As Integer, ByRef MinorNum As Integer, ByRef Language As Integer, ByRef Country As Integer, ByRef Info As IntPtr) As Integer
    Public Declare Function GDTWAIN_GetNextSourceVersionInfo Lib "GdPicture.NET.twain.gdtwain.dll" (ByRef MajorNum As Integer, ByRef MinorNum As Integer, ByRef Language As Integer, ByRef Country As Integer, ByRef Info As IntPtr) As Integer

    ''' <summary>
    ''' The Boolean form used by the newer callers: with NoThrow a missing or outdated plug-in
    ''' answers False instead of throwing.
    ''' </summary>
    Public Function EnableGdTWAIN(ByVal NoThrow As Boolean) As Boolean
        If Not NoThrow Then Return EnableGdTWAIN()
        Try
            Return EnableGdTWAIN()
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The current value of a string capability ("" when there is none).
    ''' </summary>
    Public Function GDTWAIN_GetCapCurrentString(ByVal nCap As Integer) As String
        Return PtrToStr(GDTWAIN_GetCapCurrentS(nCap))
    End Function

    Public Function GDTWAIN_GetCapDefaultString(ByVal nCap As Integer) As String
        Return PtrToStr(GDTWAIN_GetCapDefaultS(nCap))
    End Function

End Module
