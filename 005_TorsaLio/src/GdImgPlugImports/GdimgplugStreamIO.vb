' Bridges a .NET Stream to a record of native-style I/O callbacks. The constructor stores
' delegates to the four stream methods in io, and the other side calls them with a buffer pointer
' and a handle. Each callback gets its Stream from the handle on every call, so the class keeps no
' stream state of its own. Read and write move whole items of size bytes and return how many
' completed; seek reports 0 or 1, and tell reports the position or -1.
Namespace GdImgPlugImports

    Friend Class GdimgplugStreamIO

        ''' <summary>
        ''' Holding the delegates in this field keeps them reachable for as long as this instance is
        ''' reachable.
        ''' </summary>
        Public ReadOnly io As modGdImgPlug.GdimgplugIO

        Public Sub New()
            io.readProc = New modGdImgPlug.ReadProc(AddressOf streamRead)
            io.writeProc = New modGdImgPlug.WriteProc(AddressOf streamWrite)
            io.seekProc = New modGdImgPlug.SeekProc(AddressOf streamSeek)
            io.tellProc = New modGdImgPlug.TellProc(AddressOf streamTell)
        End Sub

        Public Function streamRead(ByVal buffer As IntPtr, ByVal size As UInt32, ByVal count As UInt32, ByVal handle As modGdImgPlug.GdimgplugStreamHandler) As UInt32
            Dim s As IO.Stream = handle.GetStream()
            If s Is Nothing Then Return 0L
            If Not s.CanRead Then Return 0L
            Dim len As Integer = 0
            Dim ReadData() As Byte
            ReDim ReadData(CInt(size - 1UL))

            For i As Integer = 0 To CInt(count) - 1
                Try
                    Dim got As Integer = 0
                    ' Stream.Read may return fewer bytes than asked, so this loops until one item
                    ' is full. A return of 0 means the stream ended, and any partial item is
                    ' dropped. For example, with size 4, count 3 and 10 bytes left, two items are
                    ' copied and the call returns 2.
                    Do While got < CInt(size)
                        Dim n As Integer = s.Read(ReadData, got, CInt(size) - got)
                        If n <= 0 Then Return CUInt(len)
                        got += n
                    Loop
                    ' Item i is copied to buffer plus size times i, computed in 64 bits; with size
                    ' 4, item 2 starts at byte 8.
                    System.Runtime.InteropServices.Marshal.Copy(ReadData, 0, New IntPtr(buffer.ToInt64() + (CLng(size) * i)), CInt(size))
                    len += 1
                Catch ex As Exception
                    Return CUInt(len)
                End Try
            Next

            Return CUInt(len)
        End Function

        Public Function streamWrite(ByVal buffer As IntPtr, ByVal size As UInt32, ByVal count As UInt32, ByVal handle As modGdImgPlug.GdimgplugStreamHandler) As UInt32
            Dim s As IO.Stream = handle.GetStream()
            If s Is Nothing Then Return 0L
            If Not s.CanWrite Then Return 0L

            Dim len As Integer = 0
            Dim WriteData() As Byte = Nothing

            For i As Integer = 0 To CInt(count) - 1
                Try
                    ' An item is skipped and not counted when PtrToBytes does not report OK, but
                    ' the items after it are still written.
                    If PtrToBytes(New IntPtr(buffer.ToInt64() + (CLng(size) * i)), CInt(size), WriteData, False) = TorreZoStatus.OK Then
                        s.Write(WriteData, 0, CInt(size))
                        len += 1
                    End If
                Catch ex As Exception
                    Return CUInt(len)
                End Try
            Next

            Return CUInt(len)
        End Function

        ''' <summary>
        ''' Returns 0 on success and 1 when there is no stream or Seek throws. The new position is
        ''' not returned; streamTell gives it.
        ''' </summary>
        Public Function streamSeek(ByVal handle As modGdImgPlug.GdimgplugStreamHandler, ByVal offset As Integer, ByVal origin As IO.SeekOrigin) As Integer
            Dim s As IO.Stream = handle.GetStream()
            If s Is Nothing Then Return 1
            Try
                s.Seek(offset, origin)
            Catch ex As Exception
                Return 1
            End Try

            Return 0
        End Function

        Public Function streamTell(ByVal handle As modGdImgPlug.GdimgplugStreamHandler) As Integer
            Dim s As IO.Stream = handle.GetStream()
            If s Is Nothing Then Return -1
            Return CInt(s.Position)
        End Function

    End Class

End Namespace
