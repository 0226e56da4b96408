Option Strict Off
Option Explicit On

Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports TorreZo

''' <summary>
''' Internet transfer through the WinINet replacement in stubs/ (libcurl), against HTTP and FTP
''' servers the tests start on 127.0.0.1. Downloads use the public calls (they have no licence
''' check); the upload starts behind UploadFileToFTP's check (cInet and FtpPutFile).
''' </summary>
Public Class NativeTests
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own temp folder, named by a fresh GUID, so test instances do not
    ''' share files; Dispose deletes the whole tree.
    ''' </summary>
    Private ReadOnly m_Dir As String = Path.Combine(Path.GetTempPath(), "torrezo_nat_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_Root As String
    ''' <summary>
    ''' Holds the image ids that AssertIsThePng accepts, so Dispose can release each one after the
    ''' test.
    ''' </summary>
    Private ReadOnly m_Images As New List(Of Integer)

    Public Sub New()
        ' The FTP root and its "dir" subfolder are created before any server starts, so RETR and
        ' STOR on "dir/..." find the folder; CreateDirectory also makes the missing parents.
        m_Root = Path.Combine(m_Dir, "ftproot")
        Directory.CreateDirectory(Path.Combine(m_Root, "dir"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each id As Integer In m_Images
            modMain.DisposeImage(id)
        Next
        ' A failed delete, for example a file still held open, is swallowed so that cleanup cannot
        ' fail a test that passed.
        Try
            Directory.Delete(m_Dir, True)
        Catch
        End Try
    End Sub

    ''' <summary>A 30 x 20 PNG: red left half, blue right half.</summary>
    Private Function PngBytes() As Byte()
        ' The two halves give AssertIsThePng different colours at x = 2 and x = 28, so a decode
        ' that drops or mirrors columns shows up.
        Using bmp As New Bitmap(30, 20, Imaging.PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.Red)
                g.FillRectangle(Brushes.Blue, 15, 0, 15, 20)
            End Using
            Using ms As New MemoryStream()
                bmp.Save(ms, Imaging.ImageFormat.Png)
                Return ms.ToArray()
            End Using
        End Using
    End Function

    Private Sub AssertIsThePng(ByVal nImage As Integer)
        ' Zero is the failure id, as the no-server and wrong-password tests expect. The id is
        ' registered before the other checks so that Dispose still frees it if an assertion fails.
        Assert.NotEqual(0, nImage)
        m_Images.Add(nImage)
        Dim w As Integer, c As Color
        modMain.GetWidth(nImage, w)
        Assert.Equal(30, w)
        ' (2, 2) lies in the red half (x < 15) and (28, 2) in the blue half (x >= 15). Comparing
        ' ToArgb values ignores whether a Color is named or built from ARGB.
        modMain.GetPixelColor(nImage, 2, 2, c)
        Assert.Equal(Color.Red.ToArgb(), c.ToArgb())
        modMain.GetPixelColor(nImage, 28, 2, c)
        Assert.Equal(Color.Blue.ToArgb(), c.ToArgb())
    End Sub

    ' ---------------------------------------------------------------- HTTP

    ''' <summary>Serves one body (with its Content-Length) for every GET on a free port.</summary>
    Private Shared Function StartHttp(ByVal body As Byte(), ByRef listener As HttpListener) As Integer
        ' HttpListener needs a concrete port in its prefix, so FreePort picks one first.
        Dim port As Integer = FreePort()
        listener = New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        ' The lambda works on a local copy because VB does not let a lambda use a ByRef parameter.
        Dim l As HttpListener = listener
        Dim t As New Thread(Sub()
                                Try
                                    ' Every request gets the same body whatever its path.
                                    ' GetContext throws once the test closes the listener, and the
                                    ' empty Catch then ends the thread quietly.
                                    While l.IsListening
                                        Dim ctx As HttpListenerContext = l.GetContext()
                                        ctx.Response.ContentLength64 = body.Length
                                        ctx.Response.OutputStream.Write(body, 0, body.Length)
                                        ctx.Response.Close()
                                    End While
                                Catch
                                End Try
                            End Sub)
        ' The thread is a background thread, so a GetContext that is still blocked does not keep
        ' the test process alive.
        t.IsBackground = True
        t.Start()
        Return port
    End Function

    Private Shared Function FreePort() As Integer
        ' Binding to port 0 lets the OS choose an unused port, and Stop releases it for the
        ' caller.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    <Fact>
    Public Sub Http_DownloadsTheImage()
        Dim listener As HttpListener = Nothing
        Dim port As Integer = StartHttp(PngBytes(), listener)
        Try
            Dim imaging As New GdPictureImaging()
            ' The host includes a scheme and the path uses backslashes. The server ignores the
            ' path, so this only checks that the call reaches the port and decodes the body.
            AssertIsThePng(imaging.CreateGdPictureImageFromHTTP("http://127.0.0.1", "\img\a.png", port))
            Assert.Equal(GdPictureStatus.OK, imaging.GetStat())
        Finally
            listener.Close()
        End Try
    End Sub

    <Fact>
    Public Sub Http_NoServer_IsASendRequestError()
        Dim imaging As New GdPictureImaging()
        ' Nothing listens on the freshly released port, so the request fails. The call is expected
        ' to return id 0 and set InternetHttpSendRequestError.
        Assert.Equal(0, imaging.CreateGdPictureImageFromHTTP("127.0.0.1", "/a.png", FreePort()))
        Assert.Equal(GdPictureStatus.InternetHttpSendRequestError, imaging.GetStat())
    End Sub

    ' ---------------------------------------------------------------- FTP

    <Fact>
    Public Sub Ftp_DownloadsTheImage()
        ' The file is placed under root/dir, so the absolute path "/dir/a.png" maps onto it
        ' through MiniFtpServer.Local.
        File.WriteAllBytes(Path.Combine(m_Root, "dir", "a.png"), PngBytes())
        Using server As New MiniFtpServer(m_Root)
            Dim imaging As New GdPictureImaging()
            AssertIsThePng(imaging.CreateGdPictureImageFromFTP("127.0.0.1", "/dir/a.png", "user", "secret", server.Port))
        End Using
    End Sub

    <Fact>
    Public Sub Ftp_WrongPassword_IsAConnectError()
        Using server As New MiniFtpServer(m_Root)
            Dim imaging As New GdPictureImaging()
            ' The server answers 530 to any other password, so the login fails. The call returns 0
            ' and reports InternetConnectError.
            Assert.Equal(0, imaging.CreateGdPictureImageFromFTP("127.0.0.1", "dir/a.png", "user", "wrong", server.Port))
            Assert.Equal(GdPictureStatus.InternetConnectError, imaging.GetStat())
        End Using
    End Sub

    ''' <summary>What UploadFileToFTP does behind its licence check: a session, then FtpPutFile.</summary>
    <Fact>
    Public Sub Ftp_UploadsAFile()
        Dim local As String = Path.Combine(m_Dir, "up.png")
        File.WriteAllBytes(local, PngBytes())
        Using server As New MiniFtpServer(m_Root)
            Dim inet As New cInet()
            ' The port is converted to the library's INETPORT type. A zero handle would mean the
            ' session was not opened.
            Dim hFtp As Integer = inet.FtpOpenSession("127.0.0.1", CType(server.Port, modWiniNet.INETPORT), "user", "secret")
            Assert.NotEqual(0, hFtp)
            ' The relative remote path resolves against the server's starting directory "/" to
            ' root/dir/up.png. The FTP handle is closed before the connection object.
            Assert.True(modWiniNet.FtpPutFile(hFtp, local, "dir/up.png", 0, 0))
            modWiniNet.InternetCloseHandle(hFtp)
            inet.CloseCnx()
        End Using
        ' STOR writes the file before it replies 226, so the copy is complete by the time the
        ' bytes are compared.
        Assert.Equal(File.ReadAllBytes(local), File.ReadAllBytes(Path.Combine(m_Root, "dir", "up.png")))
    End Sub
End Class

''' <summary>
''' A small FTP server on 127.0.0.1 for the tests: one user (any name, password "secret"),
''' passive mode (PASV/EPSV), binary RETR, STOR, SIZE, CWD, PWD, TYPE, QUIT.
''' </summary>
Friend Class MiniFtpServer
    Implements IDisposable

    Private ReadOnly m_Root As String
    Private ReadOnly m_Listener As TcpListener

    Public Sub New(ByVal root As String)
        m_Root = root
        ' Port 0 lets the OS choose a free loopback port, which tests read through Port.
        m_Listener = New TcpListener(IPAddress.Loopback, 0)
        m_Listener.Start()
        Dim t As New Thread(AddressOf AcceptLoop)
        t.IsBackground = True
        t.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(m_Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopping the listener makes AcceptTcpClient throw, which ends AcceptLoop through its
        ' Catch. Sessions already open keep running on their own threads.
        m_Listener.Stop()
    End Sub

    Private Sub AcceptLoop()
        Try
            While True
                Dim c As TcpClient = m_Listener.AcceptTcpClient()
                ' Each control connection gets its own thread, so the accept loop can keep taking
                ' clients.
                Dim t As New Thread(Sub() Serve(c))
                t.IsBackground = True
                t.Start()
            End While
        Catch
        End Try
    End Sub

    Private Function Local(ByVal cwd As String, ByVal arg As String) As String
        ' An absolute argument is used as it stands, and a relative one is appended to cwd. For
        ' example, cwd "/" with "dir/up.png" gives "/dir/up.png", which becomes root plus that
        ' path with the separators swapped.
        Dim p As String = If(arg.StartsWith("/"), arg, cwd.TrimEnd("/"c) & "/" & arg)
        Return m_Root & p.Replace("/"c, Path.DirectorySeparatorChar)
    End Function

    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Dim s As NetworkStream = client.GetStream()
            Dim rd As New StreamReader(s, Text.Encoding.ASCII)
            ' FTP replies end with CRLF, and AutoFlush sends each reply at once.
            Dim wr As New StreamWriter(s, Text.Encoding.ASCII) With {.NewLine = vbCrLf, .AutoFlush = True}
            Dim pasv As TcpListener = Nothing
            Dim cwd As String = "/"
            wr.WriteLine("220 ready")
            Try
                Dim line As String = rd.ReadLine()
                While line IsNot Nothing
                    ' The command is the text before the first space, upper-cased. The rest is the
                    ' argument, which is empty when the line has no space.
                    Dim sp As Integer = line.IndexOf(" "c)
                    Dim cmd As String = If(sp < 0, line, line.Substring(0, sp)).ToUpperInvariant()
                    Dim arg As String = If(sp < 0, "", line.Substring(sp + 1))
                    Select Case cmd
                        Case "USER" : wr.WriteLine("331 password please")
                        ' USER accepts any name; only PASS checks anything.
                        Case "PASS" : wr.WriteLine(If(arg = "secret", "230 logged in", "530 login incorrect"))
                        Case "PWD" : wr.WriteLine("257 """ & cwd & """")
                        Case "CWD"
                            If Directory.Exists(Local(cwd, arg)) Then
                                cwd = If(arg.StartsWith("/"), arg, cwd.TrimEnd("/"c) & "/" & arg)
                                wr.WriteLine("250 ok")
                            Else
                                wr.WriteLine("550 no such directory")
                            End If
                        Case "TYPE" : wr.WriteLine("200 ok")
                        Case "EPSV", "PASV"
                            ' Each EPSV or PASV opens a new data listener. EPSV reports only the
                            ' port, while PASV splits it into high and low bytes: 50000 gives
                            ' 195,80 (195 × 256 + 80).
                            pasv = New TcpListener(IPAddress.Loopback, 0)
                            pasv.Start()
                            Dim p As Integer = CType(pasv.LocalEndpoint, IPEndPoint).Port
                            If cmd = "EPSV" Then
                                wr.WriteLine("229 Entering Extended Passive Mode (|||" & p & "|)")
                            Else
                                wr.WriteLine("227 Entering Passive Mode (127,0,0,1," & (p \ 256) & "," & (p Mod 256) & ")")
                            End If
                        Case "SIZE"
                            Dim f As String = Local(cwd, arg)
                            wr.WriteLine(If(File.Exists(f), "213 " & New FileInfo(f).Length, "550 no such file"))
                        Case "RETR"
                            Dim f As String = Local(cwd, arg)
                            If File.Exists(f) Then
                                wr.WriteLine("150 sending")
                                ' This waits for the client's data connection. Closing the
                                ' connection after the write marks the end of the file for the
                                ' client.
                                Using dc As TcpClient = pasv.AcceptTcpClient()
                                    Dim b() As Byte = File.ReadAllBytes(f)
                                    dc.GetStream().Write(b, 0, b.Length)
                                End Using
                                wr.WriteLine("226 done")
                            Else
                                wr.WriteLine("550 no such file")
                            End If
                            ' The passive listener is stopped after each transfer, so every RETR
                            ' or STOR needs a fresh PASV or EPSV first.
                            pasv.Stop()
                        Case "STOR"
                            wr.WriteLine("150 receiving")
                            Using dc As TcpClient = pasv.AcceptTcpClient(), ms As New MemoryStream()
                                ' CopyTo reads until the client closes its side of the data
                                ' connection, which marks the end of the upload.
                                dc.GetStream().CopyTo(ms)
                                File.WriteAllBytes(Local(cwd, arg), ms.ToArray())
                            End Using
                            pasv.Stop()
                            wr.WriteLine("226 done")
                        Case "QUIT"
                            wr.WriteLine("221 bye")
                            ' Return leaves through the Using block, which closes the control
                            ' connection.
                            Return
                        Case Else : wr.WriteLine("502 not implemented")
                    End Select
                    line = rd.ReadLine()
                End While
            Catch
            End Try
        End Using
    End Sub
End Class
