Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes

''' <summary>
''' A .NET Stream over a COM IStream, so that COM callers' streams go through the regular stream
''' loaders and savers. The IStream stays the caller's: closing this stream does not release it.
''' </summary>
Friend NotInheritable Class ComStream
    Inherits Stream

    ''' <summary>
    ''' Dispose sets this to Nothing, after which CanRead, CanSeek and CanWrite return False.
    ''' </summary>
    Private m_Stream As IStream

    Friend Sub New(ByVal Stream As IStream)
        If Stream Is Nothing Then Throw New ArgumentNullException("Stream")
        m_Stream = Stream
    End Sub

    Public Overrides ReadOnly Property CanRead As Boolean
        Get
            Return m_Stream IsNot Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property CanSeek As Boolean
        Get
            Return m_Stream IsNot Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property CanWrite As Boolean
        Get
            Return m_Stream IsNot Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property Length As Long
        Get
            ' Stat fills a STATSTG whose cbSize is the stream length in bytes; the flag skips
            ' allocating the name.
            Dim stat As ComTypes.STATSTG
            m_Stream.Stat(stat, 1) ' STATFLAG_NONAME
            Return stat.cbSize
        End Get
    End Property

    Public Overrides Property Position As Long
        Get
            ' Seeking by 0 from the current position reads the position without moving it.
            Return Seek(0, SeekOrigin.Current)
        End Get
        Set(ByVal value As Long)
            Seek(value, SeekOrigin.Begin)
        End Set
    End Property

    Public Overrides Sub Flush()
        m_Stream.Commit(0)
    End Sub

    Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
        ' Non-positive counts return 0 without a COM call.
        If count <= 0 Then Return 0
        Dim tmp(count - 1) As Byte
        ' IStream.Read fills its array from index 0, so bytes land in a temporary array and the
        ' count written to the 4-byte cell pRead is copied to offset; the cell is freed in
        ' Finally.
        Dim pRead As IntPtr = Marshal.AllocHGlobal(4)
        Try
            m_Stream.Read(tmp, count, pRead)
            Dim nRead As Integer = Marshal.ReadInt32(pRead)
            Array.Copy(tmp, 0, buffer, offset, nRead)
            Return nRead
        Finally
            Marshal.FreeHGlobal(pRead)
        End Try
    End Function

    Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
        If count <= 0 Then Return
        ' The slice from offset is copied into its own array because IStream.Write reads from
        ' index 0; IntPtr.Zero skips reporting the written count.
        Dim tmp(count - 1) As Byte
        Array.Copy(buffer, offset, tmp, 0, count)
        m_Stream.Write(tmp, count, IntPtr.Zero)
    End Sub

    Public Overrides Function Seek(ByVal offset As Long, ByVal origin As SeekOrigin) As Long
        ' SeekOrigin and the STREAM_SEEK values are the same numbers (SET 0, CUR 1, END 2).
        Dim pPos As IntPtr = Marshal.AllocHGlobal(8)
        ' Seek writes the new position as a 64-bit value into the 8-byte cell pPos, which is freed
        ' even when Seek throws.
        Try
            m_Stream.Seek(offset, CInt(origin), pPos)
            Return Marshal.ReadInt64(pPos)
        Finally
            Marshal.FreeHGlobal(pPos)
        End Try
    End Function

    Public Overrides Sub SetLength(ByVal value As Long)
        ' Resizes the COM stream to value bytes.
        m_Stream.SetSize(value)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        m_Stream = Nothing
        MyBase.Dispose(disposing)
    End Sub
End Class
