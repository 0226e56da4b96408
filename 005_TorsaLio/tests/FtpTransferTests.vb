Option Strict Off
Option Explicit On

Imports System.Net
Imports System.Net.Sockets
Imports GdPictureStatus = TorreZo.GdPictureStatus
Imports DocumentFormat = TorreZo.DocumentFormat

''' <summary>
''' FTP transfer (cWebTransfer) against a small FTP server the test runs on 127.0.0.1: an image is
''' uploaded with SaveToFTP and read back with CreateGdPictureImageFromFTP. Neither call shows a
''' licence message without a key.
''' </summary>
Public Class FtpTransferTests

    ''' <summary>
    ''' Serves one FTP session per call of Serve on a loopback port: login, PASV data connections,
    ''' STOR into Files and RETR from Files (the 150 reply names the size, which the client takes as
    ''' the content length).
    ''' </summary>
    Private NotInheritable Class TinyFtpServer
        Implements IDisposable

        ''' <summary>
        ''' Port 0 lets the system pick a free loopback port, which Port reads back after Start, so
        ''' the test never needs a fixed number.
        ''' </summary>
        Private ReadOnly m_Listener As New TcpListener(IPAddress.Loopback, 0)
        ''' <summary>
        ''' Keys are paths without a leading slash, such as up/a.png. STOR overwrites an existing
        ''' key, and SIZE and RETR only read one.
        ''' </summary>
        Friend ReadOnly Files As New Dictionary(Of String, Byte())

        Friend Sub New()
            m_Listener.Start()
        End Sub

        Friend ReadOnly Property Port As Integer
            Get
                Return CType(m_Listener.LocalEndpoint, IPEndPoint).Port
            End Get
        End Property

        Friend Sub Serve()
            ' Accepts exactly one control connection and blocks until it arrives. The session ends
            ' on QUIT or when the client closes the connection, at which point ReadLine returns
            ' Nothing.
            Using client As TcpClient = m_Listener.AcceptTcpClient(), s As NetworkStream = client.GetStream()
                Dim reader As New StreamReader(s, Text.Encoding.ASCII)
                Dim writer As New StreamWriter(s, Text.Encoding.ASCII) With {.NewLine = vbCrLf, .AutoFlush = True}
                Dim data As TcpListener = Nothing
                Dim cwd As String = ""
                writer.WriteLine("220 ready")
                Do
                    Dim line As String = reader.ReadLine()
                    If line Is Nothing Then Exit Do
                    ' The verb is the text before the first space, upper-cased. The argument is
                    ' everything after that one space, or empty when the line is the bare verb.
                    Dim verb As String = line.Split(" "c)(0).ToUpperInvariant()
                    Dim arg As String = If(line.Length > verb.Length, line.Substring(verb.Length + 1), "")
                    ' Names resolve against the directory set by CWD: /up/a.png becomes up/a.png,
                    ' and a.png after CWD up also becomes up/a.png. With no CWD, a leading slash
                    ' is only trimmed.
                    Dim name As String = If(arg.StartsWith("/") OrElse cwd = "", arg.TrimStart("/"c), cwd & "/" & arg)
                    Select Case verb
                        Case "USER" : writer.WriteLine("331 password")
                        Case "PASS" : writer.WriteLine("230 logged in")
                        Case "PWD" : writer.WriteLine("257 ""/""")
                        Case "CWD"
                            ' Trailing slashes are dropped so that the join in the name step never
                            ' doubles the separator.
                            cwd = name.TrimEnd("/"c)
                            writer.WriteLine("250 ok")
                        Case "TYPE" : writer.WriteLine("200 ok")
                        Case "PASV"
                            ' Each PASV opens a fresh data listener, and each RETR or STOR stops
                            ' it afterwards, so every transfer needs its own PASV first.
                            data = New TcpListener(IPAddress.Loopback, 0)
                            data.Start()
                            Dim p As Integer = CType(data.LocalEndpoint, IPEndPoint).Port
                            ' The port goes out as two bytes. For port 50000, 50000 \ 256 = 195
                            ' and 50000 Mod 256 = 80, and the client recombines them as 195 * 256
                            ' + 80.
                            writer.WriteLine("227 Entering Passive Mode (127,0,0,1," & (p \ 256) & "," & (p Mod 256) & ")")
                        Case "SIZE"
                            If Files.ContainsKey(name) Then writer.WriteLine("213 " & Files(name).Length) Else writer.WriteLine("550 no such file")
                        Case "RETR"
                            If Not Files.ContainsKey(name) Then
                                writer.WriteLine("550 no such file")
                            Else
                                writer.WriteLine("150 Opening BINARY mode data connection for " & name & " (" & Files(name).Length & " bytes)")
                                Using dc As TcpClient = data.AcceptTcpClient()
                                    dc.GetStream().Write(Files(name), 0, Files(name).Length)
                                End Using
                                data.Stop()
                                writer.WriteLine("226 done")
                            End If
                        Case "STOR"
                            writer.WriteLine("150 Opening BINARY mode data connection for " & name)
                            ' The upload is read until the client closes the data connection; only
                            ' then is the whole file stored and 226 sent.
                            Using dc As TcpClient = data.AcceptTcpClient(), ms As New MemoryStream()
                                dc.GetStream().CopyTo(ms)
                                Files(name) = ms.ToArray()
                            End Using
                            data.Stop()
                            writer.WriteLine("226 done")
                        Case "QUIT"
                            writer.WriteLine("221 bye")
                            Exit Do
                        ' Any other command is accepted with 200, so extra client commands don't
                        ' end the session.
                        Case Else : writer.WriteLine("200 ok")
                    End Select
                Loop
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Listener.Stop()
        End Sub
    End Class

    <Fact>
    Public Sub Ftp_ImageIsUploadedAndDownloaded_AMissingOneIsNotLoaded()
        Dim img As New GdPictureImaging()
        Dim id As Integer
        Using bmp As New Bitmap(6, 5)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.Blue)
            End Using
            id = img.CreateGdPictureImageFromBitmap(bmp)
        End Using
        Using server As New TinyFtpServer()
            Dim serve As Threading.Tasks.Task = Threading.Tasks.Task.Run(
                Sub()
                    ' Three sessions, one for each FTP call the test makes: the upload, the
                    ' download and the download of a missing file.
                    For i As Integer = 1 To 3
                        server.Serve()
                    Next
                End Sub)
            Try
                Assert.Equal(GdPictureStatus.OK, img.SaveToFTP(id, DocumentFormat.DocumentFormatPNG, 0, "ftp://127.0.0.1", "\up\a.png", "user", "pw", server.Port))
                ' The backslash path given to SaveToFTP ends up stored under the forward-slash key
                ' up/a.png.
                Assert.True(server.Files.ContainsKey("up/a.png"))
                Dim back As Integer = img.CreateGdPictureImageFromFTP("ftp://127.0.0.1/", "up/a.png", "user", "pw", server.Port)
                Assert.Equal(GdPictureStatus.OK, img.GetStat())
                Assert.Equal(6, img.GetWidth(back))
                ' Pixel 3,2 lies inside the 6 x 5 blue bitmap, so the PNG round trip must bring
                ' back the exact colour.
                Assert.Equal(Color.Blue.ToArgb(), img.PixelGetColor(back, 3, 2).ToArgb())
                img.ReleaseGdPictureImage(back)
                ' none.png was never stored, so RETR answers 550 and the call returns id 0 with a
                ' failing status.
                Assert.Equal(0, img.CreateGdPictureImageFromFTP("ftp://127.0.0.1", "none.png", "user", "pw", server.Port))
                Assert.NotEqual(GdPictureStatus.OK, img.GetStat())
                ' Waiting on the server task shows that all three sessions ended within ten
                ' seconds.
                Assert.True(serve.Wait(10000))
            Finally
                img.ReleaseGdPictureImage(id)
            End Try
        End Using
    End Sub
End Class
