Imports System.IO

''' <summary>
''' Makes any readable stream seekable for the format detection and the loaders, which read the
''' head of a document and then go back. A stream that can seek is used as it is; from one that
''' cannot (a network or pipe stream), the bytes read so far are kept in memory so that any
''' position already reached can be read again. The wrapped stream stays the caller's: disposing
''' the adapter drops the copy but does not close it.
''' </summary>
Friend NotInheritable Class SeekableStreamAdapter
    Inherits Stream

    Private m_Inner As Stream
    Private m_Buffer As MemoryStream ' Nothing when m_Inner can seek
    Private m_Position As Long
    Private m_InnerEnded As Boolean

    Friend Sub New(ByVal Stream As Stream)
        If Stream Is Nothing Then Throw New ArgumentNullException("Stream")
        m_Inner = Stream
        If Not Stream.CanSeek Then m_Buffer = New MemoryStream()
    End Sub

    Public Overrides ReadOnly Property CanRead As Boolean
        Get
            Return m_Inner IsNot Nothing AndAlso m_Inner.CanRead
        End Get
    End Property

    Public Overrides ReadOnly Property CanSeek As Boolean
        Get
            Return m_Inner IsNot Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property CanWrite As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Length As Long
        Get
            If m_Buffer Is Nothing Then Return m_Inner.Length
            Fill(Long.MaxValue)
            Return m_Buffer.Length
        End Get
    End Property

    Public Overrides Property Position As Long
        Get
            If m_Buffer Is Nothing Then Return m_Inner.Position
            Return m_Position
        End Get
        Set(ByVal value As Long)
            Seek(value, SeekOrigin.Begin)
        End Set
    End Property

    ''' <summary>
    ''' Copies from the wrapped stream into the buffer until it holds Target bytes or the stream ends.
    ''' </summary>
    Private Sub Fill(ByVal Target As Long)
        If m_InnerEnded Then Return
        Dim chunk(81919) As Byte
        m_Buffer.Seek(0, SeekOrigin.End)
        While m_Buffer.Length < Target
            Dim n As Integer = m_Inner.Read(chunk, 0, chunk.Length)
            If n <= 0 Then
                m_InnerEnded = True
                Exit While
            End If
            m_Buffer.Write(chunk, 0, n)
        End While
    End Sub

    Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
        If m_Buffer Is Nothing Then Return m_Inner.Read(buffer, offset, count)
        Fill(m_Position + count)
        If m_Position >= m_Buffer.Length Then Return 0
        m_Buffer.Position = m_Position
        Dim n As Integer = m_Buffer.Read(buffer, offset, count)
        m_Position += n
        Return n
    End Function

    Public Overrides Function Seek(ByVal offset As Long, ByVal origin As SeekOrigin) As Long
        If m_Buffer Is Nothing Then Return m_Inner.Seek(offset, origin)
        Dim target As Long
        Select Case origin
            Case SeekOrigin.Begin : target = offset
            Case SeekOrigin.Current : target = m_Position + offset
            Case Else : target = Length + offset
        End Select
        If target < 0 Then Throw New IOException("An attempt was made to move the position before the beginning of the stream.")
        m_Position = target
        Return m_Position
    End Function

    Public Overrides Sub Flush()
    End Sub

    Public Overrides Sub SetLength(ByVal value As Long)
        Throw New NotSupportedException()
    End Sub

    Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
        Throw New NotSupportedException()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso m_Buffer IsNot Nothing Then m_Buffer.Dispose()
        m_Buffer = Nothing
        m_Inner = Nothing
        MyBase.Dispose(disposing)
    End Sub
End Class
