' Declares part of the GdViewer user control and a stream bridge for native code. Inside GdViewer
' there is a private Rectangle with Double bounds and a border width, several event delegate
' signatures, and structures describing regions and PDF links. IStreamAdapter exposes a .NET
' Stream through the COM IStream interface, so native callers can read, write, seek, resize, flush
' and copy it. Its shared CopyTo moves data in chunks of at most 4096 bytes and reads back each
' chunk's written count through a pinned box.
Imports System.IO
Imports System.Runtime.InteropServices

Partial Public Class GdViewer
    Inherits System.Windows.Forms.UserControl

    Partial Private Class Rectangle
        Private m_BorderWidth As Integer
        Private m_Left As Double
        Private m_Top As Double
        Private m_Width As Double
        Private m_Height As Double

        Public Property BorderWidth() As Integer
            Get
                Return m_BorderWidth
            End Get
            Set(ByVal value As Integer)
                m_BorderWidth = value
            End Set
        End Property

        Public Property Left() As Double
            Get
                Return m_Left
            End Get
            Set(ByVal value As Double)
                m_Left = value
            End Set
        End Property

        Public Property Top() As Double
            Get
                Return m_Top
            End Get
            Set(ByVal value As Double)
                m_Top = value
            End Set
        End Property

        Public Property Width() As Double
            Get
                Return m_Width
            End Get
            Set(ByVal value As Double)
                m_Width = value
            End Set
        End Property

        Public Property Height() As Double
            Get
                Return m_Height
            End Get
            Set(ByVal value As Double)
                m_Height = value
            End Set
        End Property

        ''' <summary>
        ''' Sets all four bounds in one call and leaves BorderWidth unchanged.
        ''' </summary>
        Public Sub SetBounds(ByVal nLeft As Double, ByVal nTop As Double, ByVal nWidth As Double, ByVal nHeight As Double)
            m_Left = nLeft
            m_Top = nTop
            m_Width = nWidth
            m_Height = nHeight
        End Sub
    End Class

    Public Delegate Sub AfterDocumentChangeEventHandler()
    Public Delegate Sub AfterPrintPageEventHandler(ByVal Page As Integer, ByVal PageLeft As Integer)
    Public Delegate Sub AfterZoomChangeEventHandler()
    Public Delegate Sub BeforeDocumentChangeEventHandler()
    Public Delegate Sub BeforePrintPageEventHandler(ByVal Page As Integer, ByVal PageLeft As Integer)
    Public Delegate Sub BeforeZoomChangeEventHandler()
    Public Delegate Sub ClickMenuEventHandler(ByVal MenuItem As Integer)
    Public Delegate Sub DataReceivedEventHandler(ByVal PercentProgress As Single, ByVal SizeLeft As Integer, ByVal TotalLength As Integer)

    ''' <summary>
    ''' Its position and size fields are Single, unlike the Double fields of Rectangle.
    ''' </summary>
    Private Structure HRegion
        Dim BgColor As Color
        Dim BgColorSelected As Color
        Dim Page As Integer
        Dim Left As Single
        Dim Top As Single
        Dim Width As Single
        Dim Height As Single
        Dim Name As String
        Dim ID As Integer
        Dim MixMode As ForegroundMixMode
        Dim Selected As Boolean
        Dim BorderWidth As Integer
        Dim BorderColor As Color
        Dim Editable As Boolean
    End Structure

    Private Structure PDFLink
        ''' <summary>
        ''' This is a native pointer stored as-is, and nothing in this structure frees it.
        ''' </summary>
        Dim Destination As IntPtr
        Dim X As Double
        Dim Y As Double
        Dim Width As Double
        Dim Height As Double
    End Structure

    Public Delegate Sub PageChangedEventHandler()
    Public Delegate Sub PageDisplayedEventHandler()
    ''' <summary>
    ''' PassWord is ByRef, so an assignment made by a handler reaches the code that raised the
    ''' event.
    ''' </summary>
    Public Delegate Sub PdfPasswordRequestEventHandler(ByRef PassWord As String)
    Public Delegate Sub RectEditedByUserEventHandler()
    Public Delegate Sub RegionEditedByUserEventHandler(ByVal RegionID As Integer)
    Public Delegate Sub RotationEventHandler(ByVal Rotation As System.Drawing.RotateFlipType)
    Public Delegate Sub ScrollViewerEventHandler()
End Class

#Region "IStreamAdapter class"
Public Class IStreamAdapter
    Implements IDisposable
    Implements System.Runtime.InteropServices.ComTypes.IStream

    ''' <summary>
    ''' Stays Nothing after Dispose, which the Read, Write and CopyTo checks rely on.
    ''' </summary>
    Private _stream As Stream
    Public Sub New(ByVal stream As Stream)
        If (stream Is Nothing) Then Throw New ArgumentNullException("stream")
        _stream = stream
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' Only drops the reference: the wrapped stream is neither closed nor disposed, so it stays
        ' the caller's to release.
        _stream = Nothing
    End Sub

    Public ReadOnly Property Stream() As System.IO.Stream
        Get
            Stream = _stream
        End Get
    End Property

    ''' <summary>
    ''' Copies up to count bytes and reports the totals in read and written. It stops at the end of
    ''' the source, on a non-positive written count, or when a chunk is written short. Example:
    ''' count 10000 with a long enough source reads 4096, 4096, then 1808 bytes.
    ''' </summary>
    Public Shared Sub CopyTo(ByVal stream As System.IO.Stream, ByVal dst As System.Runtime.InteropServices.ComTypes.IStream, ByVal count As Long, ByRef read As Long, ByRef written As Long)
        If (stream Is Nothing) Then Throw New ArgumentNullException("stream")
        If (dst Is Nothing) Then Throw New ArgumentNullException("destination")
        Dim cb As Integer = 0
        Dim ipdw As Integer = 0
        ' The boxed Integer is pinned so that dst.Write can store its written count at a fixed
        ' address, which is read back after each write.
        Dim pcb As Object = 0
        Dim hdl As System.Runtime.InteropServices.GCHandle = System.Runtime.InteropServices.GCHandle.Alloc(pcb, System.Runtime.InteropServices.GCHandleType.Pinned)

        Try
            Dim ipb As IntPtr = hdl.AddrOfPinnedObject()
            Dim b(4095) As Byte
            Dim toRead As Long = count
            read = 0
            written = 0
            Do While (toRead > 0)
                ' Caps each read at the buffer size. The final partial chunk is cast to Integer
                ' only once it is known to be 4096 or less.
                If (toRead > 4096) Then
                    cb = stream.Read(b, 0, 4096)
                Else
                    cb = stream.Read(b, 0, CInt(toRead))
                End If
                ' A read of zero means the source is exhausted, so the loop ends even if toRead is
                ' still positive.
                If (cb <= 0) Then Exit Do

                toRead -= cb
                read += cb

                dst.Write(b, cb, ipb)
                ' Unboxes the count that the destination wrote through ipb during the Write call
                ' just before.
                ipdw = CInt(pcb)
                If (ipdw <= 0) Then Exit Do
                written += ipdw

                ' A short write ends the copy, and the unwritten bytes of this chunk are counted
                ' in read but not in written.
                If (cb <> ipdw) Then
                    ' written less than read
                    Exit Do
                End If
            Loop
        Finally
            ' Freeing the handle in Finally keeps the box from staying pinned if Read or Write
            ' throws.
            If hdl.IsAllocated Then hdl.Free()
        End Try
    End Sub

    Public Sub Read(ByVal buffer() As Byte, ByVal count As Integer, ByVal pRead As IntPtr) Implements System.Runtime.InteropServices.ComTypes.IStream.Read
        If (_stream Is Nothing) Then Throw New ObjectDisposedException("Stream")
        ' Always fills from offset 0 of buffer, and may return fewer than count bytes, or 0 at the
        ' end of the stream.
        Dim sRead As Integer = _stream.Read(buffer, 0, count)
        ' The count is written as a 4-byte Integer, and a zero pointer means the caller does not
        ' want it.
        If (pRead <> System.IntPtr.Zero) Then Marshal.StructureToPtr(sRead, pRead, False)
    End Sub

    Public Sub Write(ByVal buffer() As Byte, ByVal count As Integer, ByVal pWritten As IntPtr) Implements System.Runtime.InteropServices.ComTypes.IStream.Write
        If (_stream Is Nothing) Then Throw New ObjectDisposedException("Stream")
        _stream.Write(buffer, 0, count)
        ' Reports count as written, since Stream.Write either writes everything or throws.
        If (pWritten <> System.IntPtr.Zero) Then Marshal.StructureToPtr(count, pWritten, False)
    End Sub

    Public Sub Clone(ByRef stream As System.Runtime.InteropServices.ComTypes.IStream) Implements System.Runtime.InteropServices.ComTypes.IStream.Clone
        Throw New NotImplementedException()
    End Sub

    Public Sub Revert() Implements System.Runtime.InteropServices.ComTypes.IStream.Revert
        Throw New NotImplementedException()
    End Sub

    Public Sub CopyTo(ByVal stream As System.Runtime.InteropServices.ComTypes.IStream, ByVal count As Long, ByVal pRead As IntPtr, ByVal pWritten As IntPtr) Implements System.Runtime.InteropServices.ComTypes.IStream.CopyTo
        If (_stream Is Nothing) Then Throw New ObjectDisposedException("Stream")
        Dim br As Long
        Dim bw As Long
        ' Delegates to the shared chunked copy starting at the wrapped stream's current position.
        CopyTo(_stream, stream, count, br, bw)
        ' The totals are written as 8-byte Long values, unlike the 4-byte counts in Read and
        ' Write.
        If (pRead <> System.IntPtr.Zero) Then Marshal.StructureToPtr(br, pRead, False)
        If (pWritten <> System.IntPtr.Zero) Then Marshal.StructureToPtr(bw, pWritten, False)
    End Sub

    Public Sub Seek(ByVal move As Long, ByVal origin As Integer, ByVal pNewPosition As IntPtr) Implements System.Runtime.InteropServices.ComTypes.IStream.Seek
        Dim n As Long
        ' origin is compared against SeekOrigin values 0, 1 and 2, which match the COM seek
        ' constants, and any other value throws.
        Select Case origin
            Case System.IO.SeekOrigin.Begin
                n = _stream.Seek(move, System.IO.SeekOrigin.Begin)

            Case System.IO.SeekOrigin.Current
                n = _stream.Seek(move, System.IO.SeekOrigin.Current)

            Case System.IO.SeekOrigin.End
                n = _stream.Seek(move, System.IO.SeekOrigin.End)

            Case Else
                Throw New ArgumentException("origin")
        End Select
        ' The new absolute position is written as an 8-byte Long when a pointer is supplied.
        If (pNewPosition <> System.IntPtr.Zero) Then Marshal.StructureToPtr(n, pNewPosition, False)
    End Sub

    Public Sub SetSize(ByVal newSize As Long) Implements System.Runtime.InteropServices.ComTypes.IStream.SetSize
        _stream.SetLength(newSize)
    End Sub

    Public Sub LockRegion(ByVal offset As Long, ByVal count As Long, ByVal dwLockType As Integer) Implements System.Runtime.InteropServices.ComTypes.IStream.LockRegion
        Throw New NotImplementedException()
    End Sub

    Public Sub UnlockRegion(ByVal offset As Long, ByVal count As Long, ByVal dwLockType As Integer) Implements System.Runtime.InteropServices.ComTypes.IStream.UnlockRegion
        Throw New NotImplementedException()
    End Sub

    Public Sub Stat(ByRef pstatstg As System.Runtime.InteropServices.ComTypes.STATSTG, ByVal grfStatFlag As Integer) Implements System.Runtime.InteropServices.ComTypes.IStream.Stat
        Throw New NotImplementedException()
    End Sub

    Public Sub Commit(ByVal grfCommitFlags As Integer) Implements System.Runtime.InteropServices.ComTypes.IStream.Commit
        ' The commit flags are ignored, and every commit just flushes the wrapped stream.
        _stream.Flush()
    End Sub
End Class
#End Region
