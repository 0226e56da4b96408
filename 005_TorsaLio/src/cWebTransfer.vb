' Moves byte arrays to and from HTTP and FTP servers in fixed-size chunks, either on the calling
' thread or on a BackgroundWorker. Each setup function first calls CancelTransfer, which stops any
' running worker and releases the request, response and streams held in the shared fields. It then
' opens a new request and hands the work to one of four process functions. Those loops read or
' write m_DefaultChunckSize bytes at a time, report through the Progress event, and end by raising
' EndTransfser with the final status and, for downloads, the data. The fields hold one transfer at
' a time, so starting a new transfer ends the previous one.
Imports System.Net
Imports System.Threading
Imports System.IO
Imports System.ComponentModel

Friend NotInheritable Class cWebTransfer

    ''' <summary>
    ''' Boxed into the UserState of ReportProgress so BackgroundWorkerProgressChanged can rebuild
    ''' the byte counts for the Progress event; LeftToTransfer is -1 when an HTTP download has no
    ''' known length.
    ''' </summary>
    Private Structure TransferState
        Public LeftToTransfer As Integer
        Public TotalLength As Integer

        Friend Sub New(ByVal LeftToTransfer As Integer, ByVal TotalLength As Integer)
            Me.LeftToTransfer = LeftToTransfer
            Me.TotalLength = TotalLength
        End Sub
    End Structure

    ''' <summary>
    ''' Matches the DoWork handler signature. The process functions bound to it return a status,
    ''' which VB's relaxed delegate conversion drops, so an async transfer reports its outcome only
    ''' through EndTransfser.
    ''' </summary>
    Private Delegate Sub WorkerInstructions(ByVal sender As Object, ByVal e As DoWorkEventArgs)

    ''' <summary>
    ''' Percent runs from 0 to 100 as bytes are done over the total; for an HTTP download of unknown
    ''' length it stays 0 and LeftToTransfer is -1.
    ''' </summary>
    Friend Event Progress(ByVal Percent As Integer, ByVal LeftToTransfer As Integer, ByVal TotalLength As Integer)
    ''' <summary>
    ''' Raised once at the end of each process function, with Data filled only for downloads and
    ''' Download telling the direction. In async mode it is raised from the worker's DoWork thread,
    ''' not through ProgressChanged.
    ''' </summary>
    Friend Event EndTransfser(ByVal status As GdPictureStatus, ByVal Data As Byte(), ByVal Download As Boolean)
    ''' <summary>
    ''' Bytes per read or write in every transfer loop; the ChunkSize setter keeps it positive so
    ''' each loop step can move at least one byte.
    ''' </summary>
    Private m_DefaultChunckSize As Integer = 4096
    ''' <summary>
    ''' Each stored message ends with a bracketed number that tells which catch or check set it.
    ''' </summary>
    Private m_LastError As String = ""
    Private m_BackgroundWorker As BackgroundWorker
    ''' <summary>
    ''' These fields describe the single current transfer. The process functions read them instead
    ''' of taking parameters, so they must be set before a process runs; Close releases and clears
    ''' them.
    ''' </summary>
    Private m_FtpWebRequest As FtpWebRequest
    Private m_FtpWebResponse As FtpWebResponse
    Private m_FtpGetRequestStream As Stream
    Private m_HttpGetRequestStream As Stream
    ''' <summary>
    ''' Upload payload, set by the upload setup functions and read by the upload loops.
    ''' </summary>
    Private m_Buffer As Byte()
    ''' <summary>
    ''' Copied into each FtpWebRequest when it is created.
    ''' </summary>
    Private m_FtpPassiveMode As Boolean = True
    Private m_HttpWebRequest As HttpWebRequest
    Private m_HttpWebResponse As HttpWebResponse

    Friend Property ChunkSize() As Integer
        Get
            Return m_DefaultChunckSize
        End Get
        Set(ByVal value As Integer)
            ' Zero or negative values are ignored, which keeps the ReDim sizes and loop steps
            ' valid.
            If value > 0 Then m_DefaultChunckSize = value
        End Set
    End Property

    ''' <summary>
    ''' Read only when an FTP request is created, so a change affects the next transfer, not a
    ''' running one.
    ''' </summary>
    Friend Property FtpPassiveMode() As Boolean
        Get
            Return m_FtpPassiveMode
        End Get
        Set(ByVal value As Boolean)
            m_FtpPassiveMode = value
        End Set
    End Property

    Private Sub clearLastError()
        m_LastError = ""
    End Sub

    ''' <summary>
    ''' Cleared at the start of the FTP entry points only; the HTTP entry points overwrite it on
    ''' failure but otherwise leave an earlier message in place.
    ''' </summary>
    Friend Function getLastError() As String
        getLastError = m_LastError
    End Function

    ''' <summary>
    ''' Releases the current transfer's resources in a fixed order: open streams first, then the
    ''' worker, then the requests are aborted and the responses closed. Each field is set to
    ''' Nothing, so repeated calls do nothing. It does not wait for the worker; CancelTransfer does
    ''' that first.
    ''' </summary>
    Friend Sub Close()
        If Not m_FtpGetRequestStream Is Nothing Then
            m_FtpGetRequestStream.Close()
            m_FtpGetRequestStream.Dispose()
            m_FtpGetRequestStream = Nothing
        End If

        If Not m_HttpGetRequestStream Is Nothing Then
            m_HttpGetRequestStream.Close()
            m_HttpGetRequestStream.Dispose()
            m_HttpGetRequestStream = Nothing
        End If

        If Not m_BackgroundWorker Is Nothing Then
            m_BackgroundWorker.Dispose()
            m_BackgroundWorker = Nothing
        End If

        If Not m_FtpWebRequest Is Nothing Then
            Try
                m_FtpWebRequest.Abort()
            Finally
                ' The field is cleared even when Abort throws.
                m_FtpWebRequest = Nothing
            End Try
        End If

        If Not m_FtpWebResponse Is Nothing Then
            m_FtpWebResponse.Close()
            m_FtpWebResponse = Nothing
        End If

        If Not m_HttpWebRequest Is Nothing Then
            Try
                m_HttpWebRequest.Abort()
            Finally
                m_HttpWebRequest = Nothing
            End Try
        End If

        If Not m_HttpWebResponse Is Nothing Then
            m_HttpWebResponse.Close()
            m_HttpWebResponse = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Downloads synchronously. The response is opened here on the calling thread, then
    ''' HttpDownloadProcess runs directly with a Nothing sender, so progress arrives as Progress
    ''' events. The body comes back through downloadEventArgs.Result; if the response cannot be
    ''' opened, the process never runs, EndTransfser is not raised and Data is set to Nothing.
    ''' </summary>
    Friend Function HTTPDownload(ByVal SourceUri As String, ByVal Login As String, ByVal Password As String, ByRef Data As Byte()) As GdPictureStatus
        CancelTransfer()
        HTTPDownload = GdPictureStatus.OK
        m_HttpWebRequest = CType(WebRequest.Create(SourceUri), HttpWebRequest)
        m_HttpWebRequest.KeepAlive = False
        If Login <> "" Then m_HttpWebRequest.Credentials = New NetworkCredential(Login, Password)
        Dim downloadEventArgs As New DoWorkEventArgs(Nothing)
        Try
            m_HttpWebResponse = CType(m_HttpWebRequest.GetResponse, HttpWebResponse)
        Catch ex As Exception
            m_LastError = ex.Message & " (0)"
            HTTPDownload = GdPictureStatus.InternetHttpOpenRequestError
        End Try
        If HTTPDownload = GdPictureStatus.OK Then HTTPDownload = HttpDownloadProcess(Nothing, downloadEventArgs)
        ' The response is closed here after the synchronous read; in async mode it stays open for
        ' the worker until Close.
        If m_HttpWebResponse IsNot Nothing Then m_HttpWebResponse.Close()
        Data = CType(downloadEventArgs.Result, Byte())
    End Function

    ''' <summary>
    ''' Opens the response on the calling thread, so connection and authentication failures come
    ''' back as the return value; only the body read runs on the worker. OK means the worker was
    ''' started, not that the download finished.
    ''' </summary>
    Friend Function HTTPDownloadAsync(ByVal SourceUri As String, ByVal Login As String, ByVal Password As String) As GdPictureStatus
        CancelTransfer()
        HTTPDownloadAsync = GdPictureStatus.OK
        m_HttpWebRequest = CType(WebRequest.Create(SourceUri), HttpWebRequest)
        m_HttpWebRequest.KeepAlive = False
        If Login <> "" Then m_HttpWebRequest.Credentials = New NetworkCredential(Login, Password)
        Try
            m_HttpWebResponse = CType(m_HttpWebRequest.GetResponse, HttpWebResponse)
        Catch ex As Exception
            m_LastError = ex.Message & " (1)"
            HTTPDownloadAsync = GdPictureStatus.InternetHttpOpenRequestError
        End Try
        If HTTPDownloadAsync = GdPictureStatus.OK Then InitBackroundWorker(AddressOf HttpDownloadProcess)
    End Function

    ''' <summary>
    ''' Reads the body of m_HttpWebResponse in chunks. With a positive ContentLength the array is
    ''' sized up front and the loop stops when lLeft reaches zero. With zero or no length the array
    ''' starts empty and grows by each read until the stream returns 0 bytes. A non-Nothing sender
    ''' means it runs as DoWork and reports through the worker; Nothing means a direct call that
    ''' raises Progress itself.
    ''' </summary>
    Private Function HttpDownloadProcess(ByVal sender As Object, ByVal e As DoWorkEventArgs) As GdPictureStatus
        HttpDownloadProcess = GdPictureStatus.OK
        Dim data(-1) As Byte
        Dim lBytesRead As Integer
        Dim lContentLength As Long = m_HttpWebResponse.ContentLength
        ' Same guard as the FTP path. The zeroed length still lets EndTransfser fire with an empty
        ' array and the error status.
        If lContentLength > Integer.MaxValue Then
            m_LastError = "Content length exceeds the supported size (14)"
            HttpDownloadProcess = GdPictureStatus.InternetHttpSendRequestError
            lContentLength = 0
        End If
        Dim lBytes As Integer = CInt(lContentLength)
        Dim lUndefinedLength As Boolean = lBytes <= 0
        Dim lByteCounter As Integer
        Dim adia As Byte()
        Dim lLeft As Integer
        Dim lReadLength As Integer
        If Not lUndefinedLength Then Array.Resize(data, lBytes)
        If HttpDownloadProcess = GdPictureStatus.OK Then
            lLeft = lBytes
            lByteCounter = 0
            While HttpDownloadProcess = GdPictureStatus.OK
                ' Example with ContentLength 10000 and chunk 4096: reads ask for 4096, 4096, then
                ' 1808 bytes; Read may return fewer, and the loop then simply asks again for what
                ' is left.
                lReadLength = m_DefaultChunckSize
                If Not lUndefinedLength AndAlso lLeft < m_DefaultChunckSize Then
                    lReadLength = lLeft
                End If
                ReDim adia(lReadLength - 1)
                Try
                    lBytesRead = m_HttpWebResponse.GetResponseStream.Read(adia, 0, lReadLength)
                    ' Growing the array before the copy keeps Array.Copy at offset lByteCounter
                    ' within bounds.
                    If lUndefinedLength And (lBytesRead <> 0) Then Array.Resize(data, data.Length + lBytesRead)
                Catch ex As Exception
                    ' In undefined-length mode, a read failure after some bytes have arrived is
                    ' only recorded in the last error and does not change the status; the read
                    ' loop then ends. With a known length, any failure stops the transfer.
                    lBytesRead = 0
                    If Not lUndefinedLength Then
                        HttpDownloadProcess = GdPictureStatus.InternetHttpSendRequestError
                    ElseIf lByteCounter = 0 Then
                        HttpDownloadProcess = GdPictureStatus.InternetHttpSendRequestError
                    End If
                    m_LastError = ex.Message & " (2)"
                End Try
                ' A zero-byte read ends an unknown-length download normally; with a known length
                ' it means the stream ended early and becomes error 17 below.
                If (lBytesRead = 0) And lUndefinedLength Then Exit While
                If lBytesRead = 0 AndAlso HttpDownloadProcess = GdPictureStatus.OK Then
                    m_LastError = "Connection closed before all data was received (17)"
                    HttpDownloadProcess = GdPictureStatus.InternetHttpSendRequestError
                End If
                If HttpDownloadProcess <> GdPictureStatus.OK Then
                    'GdPictureStatus has changed and not is OK.
                    Exit While
                Else
                    Array.Copy(adia, 0, data, lByteCounter, lBytesRead)
                    lByteCounter += lBytesRead
                    lLeft -= lBytesRead
                    If lLeft < 0 Then lLeft = 0
                    If Not sender Is Nothing Then
                        ' A cancel request is checked only between chunks; the chunk already read
                        ' is kept, but the status becomes Aborted and the loop ends.
                        If Not m_BackgroundWorker Is Nothing AndAlso Not m_BackgroundWorker.CancellationPending Then
                            If lUndefinedLength Then
                                m_BackgroundWorker.ReportProgress(0, New TransferState(-1, lBytes))
                            Else
                                ' Example: lBytes 10000 and lLeft 5904 give CInt(100 - 0.01 *
                                ' 5904) = CInt(40.96) = 41 percent; lLeft 0 gives 100.
                                m_BackgroundWorker.ReportProgress(CInt(100 - (100 / lBytes) * lLeft), New TransferState(lLeft, lBytes))
                            End If
                        Else
                            HttpDownloadProcess = GdPictureStatus.Aborted
                        End If
                    Else 'old legacy type
                        If lUndefinedLength Then
                            RaiseEvent Progress(0, -1, -1)
                        Else
                            RaiseEvent Progress(CInt(100 - ((100 / lBytes) * lLeft)), lLeft, lBytes)
                        End If
                    End If
                    ' With a known length the loop stops without another Read once every byte is
                    ' in.
                    If Not lUndefinedLength And (lLeft = 0) Then Exit While
                End If
            End While
        End If
        ' Raised on every path through this function, errors included, with whatever bytes were
        ' copied.
        RaiseEvent EndTransfser(HttpDownloadProcess, data, True)
        ' e.Result is how the synchronous callers get the array back.
        e.Result = data
    End Function

    ''' <summary>
    ''' Loads the file through modHelper.FileToByte and passes its bytes to the array overload; if
    ''' loading fails, its status is returned with no network activity.
    ''' </summary>
    Friend Function HTTPUpload(ByVal FileSource As String, ByVal DestinationURI As String, ByVal Login As String, ByVal password As String) As GdPictureStatus
        Dim buff As Byte() = Nothing
        HTTPUpload = modHelper.FileToByte(FileSource, buff)
        If HTTPUpload = GdPictureStatus.OK Then
            HTTPUpload = HTTPUpload(buff, DestinationURI, Login, password)
        End If
    End Function

    Friend Function HTTPUpload(ByVal Data As Byte(), ByVal DestinationUri As String, ByVal Login As String, ByVal Password As String) As GdPictureStatus
        HTTPUpload = HTTPUpload_Internal(Data, DestinationUri, Login, Password)
    End Function

    Friend Function HTTPUploadAsync(ByVal FileSource As String, ByVal DestinationURI As String, ByVal Login As String, ByVal password As String) As GdPictureStatus
        Dim buff As Byte() = Nothing
        HTTPUploadAsync = modHelper.FileToByte(FileSource, buff)
        If HTTPUploadAsync = GdPictureStatus.OK Then
            HTTPUploadAsync = HTTPUploadAsync(buff, DestinationURI, Login, password)
        End If
    End Function

    Friend Function HTTPUploadAsync(ByVal Data As Byte(), ByVal DestinationUri As String, ByVal Login As String, ByVal Password As String) As GdPictureStatus
        HTTPUploadAsync = HTTPUploadAsync_Internal(Data, DestinationUri, Login, Password)
    End Function

    ''' <summary>
    ''' Prepares a PUT and opens the request stream on the calling thread, then lets the worker
    ''' write the chunks. Empty or Nothing data returns InvalidParameter, though the previous
    ''' transfer has already been cancelled by then.
    ''' </summary>
    Private Function HTTPUploadAsync_Internal(ByVal Data As Byte(), ByVal DestinationUri As String, ByVal Login As String, ByVal Password As String) As GdPictureStatus
        CancelTransfer()
        HTTPUploadAsync_Internal = GdPictureStatus.OK
        If Data IsNot Nothing AndAlso Data.Length > 0 Then
            m_Buffer = Data
            'Create request
            m_HttpWebRequest = CType(WebRequest.Create(DestinationUri), HttpWebRequest)
            ' Unlike the downloads, credentials are set even when Login is empty.
            m_HttpWebRequest.Credentials = New NetworkCredential(Login, Password)
            m_HttpWebRequest.Method = "PUT"
            Try
                m_HttpWebRequest.KeepAlive = False
                ' The upload loop closes the request stream once all bytes are written. Otherwise
                ' Close, or the next transfer's CancelTransfer, closes it.
                m_HttpGetRequestStream = m_HttpWebRequest.GetRequestStream()
            Catch ex As Exception
                HTTPUploadAsync_Internal = GdPictureStatus.InternetConnectError
                m_LastError = ex.Message & " (3)"
            End Try
            If HTTPUploadAsync_Internal = GdPictureStatus.OK Then InitBackroundWorker(AddressOf HTTPUploadProcess)
        Else
            HTTPUploadAsync_Internal = GdPictureStatus.InvalidParameter
        End If
    End Function

    ''' <summary>
    ''' Same setup as the async version, but HTTPUploadProcess runs on the calling thread and its
    ''' status is returned directly.
    ''' </summary>
    Private Function HTTPUpload_Internal(ByVal Data As Byte(), ByVal DestinationUri As String, ByVal Login As String, ByVal Password As String) As GdPictureStatus
        CancelTransfer()
        HTTPUpload_Internal = GdPictureStatus.OK
        If Data IsNot Nothing AndAlso Data.Length > 0 Then
            m_Buffer = Data
            'Create request
            m_HttpWebRequest = CType(WebRequest.Create(DestinationUri), HttpWebRequest)
            m_HttpWebRequest.Credentials = New NetworkCredential(Login, Password)
            m_HttpWebRequest.Method = "PUT"
            Try
                m_HttpWebRequest.KeepAlive = False
                m_HttpGetRequestStream = m_HttpWebRequest.GetRequestStream()
            Catch ex As Exception
                HTTPUpload_Internal = GdPictureStatus.InternetConnectError
                m_LastError = ex.Message & " (4)"
            End Try
            If HTTPUpload_Internal = GdPictureStatus.OK Then HTTPUpload_Internal = HTTPUploadProcess(Nothing, Nothing)
        Else
            HTTPUpload_Internal = GdPictureStatus.InvalidParameter
        End If
    End Function

    ''' <summary>
    ''' Writes m_Buffer to m_HttpGetRequestStream in chunks, then closes the stream and fetches the
    ''' response. A server rejection therefore shows up as InternetHTTPWriteFileError with message
    ''' (18), not during the writes.
    ''' </summary>
    Private Function HTTPUploadProcess(ByVal sender As Object, ByVal e As DoWorkEventArgs) As GdPictureStatus
        HTTPUploadProcess = GdPictureStatus.OK
        Dim byteCount As Integer = m_Buffer.Length
        Dim byteLeftToTransfer As Integer = byteCount
        Dim transByte As Integer
        While byteLeftToTransfer > 0 AndAlso HTTPUploadProcess = GdPictureStatus.OK
            'Step 1=determines the size of the data to be uploaded
            transByte = m_DefaultChunckSize
            If byteLeftToTransfer < m_DefaultChunckSize Then transByte = byteLeftToTransfer
            'Step 2=writes the data stream  
            Try
                ' The offset is the count of bytes already written: with 10000 bytes and chunk
                ' 4096 the writes start at 0, 4096 and 8192, the last one 1808 bytes long.
                m_HttpGetRequestStream.Write(m_Buffer, byteCount - byteLeftToTransfer, transByte)
            Catch ex As Exception
                m_LastError = ex.Message & " (5)"
                HTTPUploadProcess = GdPictureStatus.InternetHTTPWriteFileError
            End Try
            If HTTPUploadProcess = GdPictureStatus.OK Then
                ' On the final, shorter chunk this goes negative, and the clamp sets it to 0 so
                ' the loop ends.
                byteLeftToTransfer -= m_DefaultChunckSize
                If byteLeftToTransfer < 0 Then byteLeftToTransfer = 0
                If Not sender Is Nothing Then
                    ' A pending cancel is seen only after a chunk is written; the status becomes
                    ' Aborted, the loop stops, and the stream is neither closed nor answered here.
                    If Not m_BackgroundWorker Is Nothing AndAlso Not m_BackgroundWorker.CancellationPending Then m_BackgroundWorker.ReportProgress(CInt(100 - (100 / byteCount) * byteLeftToTransfer), New TransferState(byteLeftToTransfer, byteCount)) Else HTTPUploadProcess = GdPictureStatus.Aborted
                Else 'old legacy type
                    RaiseEvent Progress(CInt(100 - ((100 / byteCount) * byteLeftToTransfer)), byteLeftToTransfer, byteCount)
                End If
            End If
        End While
        ' Closing the request stream completes the PUT body before GetResponse; only then is
        ' m_HttpWebResponse set.
        If HTTPUploadProcess = GdPictureStatus.OK Then
            Try
                m_HttpGetRequestStream.Close()
                m_HttpWebResponse = CType(m_HttpWebRequest.GetResponse(), HttpWebResponse)
            Catch ex As Exception
                m_LastError = ex.Message & " (18)"
                HTTPUploadProcess = GdPictureStatus.InternetHTTPWriteFileError
            End Try
        End If
        ' Raised with no data and Download False on every exit, including failures and cancels.
        RaiseEvent EndTransfser(HTTPUploadProcess, Nothing, False)
    End Function

    ''' <summary>
    ''' Synchronous FTP download. URI parsing and GetResponse both run here, and a failure in either
    ''' is InternetConnectError. If Create fails, Data is not assigned at all; if only GetResponse
    ''' fails, Data gets Nothing from the unset Result.
    ''' </summary>
    Friend Function FTPDownload(ByVal SourceUri As String, ByVal Login As String, ByVal Password As String, ByRef Data As Byte()) As GdPictureStatus
        CancelTransfer()
        clearLastError()
        FTPDownload = GdPictureStatus.OK
        Try
            m_FtpWebRequest = CType(WebRequest.Create(SourceUri), FtpWebRequest)
        Catch ex As Exception
            m_LastError = ex.Message & " (6)"
            FTPDownload = GdPictureStatus.InternetConnectError
        End Try
        If FTPDownload = GdPictureStatus.OK Then
            m_FtpWebRequest.KeepAlive = False
            ' Passive mode is taken from the property at this moment.
            m_FtpWebRequest.UsePassive = m_FtpPassiveMode
            If Login <> "" Then m_FtpWebRequest.Credentials = New NetworkCredential(Login, Password)
            Try
                m_FtpWebResponse = CType(m_FtpWebRequest.GetResponse(), FtpWebResponse)
            Catch ex As Exception
                m_LastError = ex.Message & " (7)"
                FTPDownload = GdPictureStatus.InternetConnectError
            End Try

            Dim myDoWorkEventArgs As New System.ComponentModel.DoWorkEventArgs(Nothing)
            If FTPDownload = GdPictureStatus.OK Then FTPDownload = FtpDownloadProcess(Nothing, myDoWorkEventArgs)
            Data = CType(myDoWorkEventArgs.Result, Byte())
        End If
    End Function

    ''' <summary>
    ''' Like FTPDownload, but once the response opens, the read loop moves to the worker and the
    ''' return value covers only the setup.
    ''' </summary>
    Friend Function FTPDownloadAsync(ByVal SourceUri As String, ByVal Login As String, ByVal Password As String) As GdPictureStatus
        CancelTransfer()
        clearLastError()
        FTPDownloadAsync = GdPictureStatus.OK
        Try
            m_FtpWebRequest = CType(WebRequest.Create(SourceUri), FtpWebRequest)
        Catch ex As Exception
            m_LastError = ex.Message & " (8)"
            FTPDownloadAsync = GdPictureStatus.InternetConnectError
        End Try
        If FTPDownloadAsync = GdPictureStatus.OK Then
            m_FtpWebRequest.KeepAlive = False
            m_FtpWebRequest.UsePassive = m_FtpPassiveMode
            If Login <> "" Then m_FtpWebRequest.Credentials = New NetworkCredential(Login, Password)
            Try
                m_FtpWebResponse = CType(m_FtpWebRequest.GetResponse(), FtpWebResponse)
            Catch ex As Exception
                m_LastError = ex.Message & " (9)"
                FTPDownloadAsync = GdPictureStatus.InternetConnectError
            End Try
            If FTPDownloadAsync = GdPictureStatus.OK Then InitBackroundWorker(AddressOf FtpDownloadProcess)
        End If
    End Function

    ''' <summary>
    ''' Reads m_FtpWebResponse into an array sized from ContentLength. The loop pulls at most one
    ''' chunk per Read, copies it at the offset of bytes already received, and treats an early end
    ''' of stream as error 16. With a length of 0 the array is empty, the loop does not run and
    ''' EndTransfser reports OK.
    ''' </summary>
    Private Function FtpDownloadProcess(ByVal sender As Object, ByVal e As DoWorkEventArgs) As GdPictureStatus
        FtpDownloadProcess = GdPictureStatus.OK
        Dim lContentLength As Long = m_FtpWebResponse.ContentLength
        Dim source As IO.Stream = m_FtpWebResponse.GetResponseStream
        ' A length of -1 means the server named none (Mono's client never reads one): the data is
        ' then read to its end first and the chunks below are taken from that copy.
        If lContentLength < 0 Then
            Dim whole As New IO.MemoryStream()
            Try
                source.CopyTo(whole)
            Catch ex As Exception
                m_LastError = ex.Message & " (10)"
                FtpDownloadProcess = GdPictureStatus.InternetFtpGetFileError
            End Try
            ' Rewinding lets the chunk loop read the buffered copy from the start, just like the
            ' network stream.
            whole.Position = 0
            source = whole
            lContentLength = whole.Length
        End If
        If lContentLength > Integer.MaxValue Then
            m_LastError = "Content length exceeds the supported size (15)"
            FtpDownloadProcess = GdPictureStatus.InternetFtpGetFileError
            lContentLength = 0
        End If
        Dim totalByteCount As Integer = CInt(lContentLength)
        ' Sized exactly to the expected length, so the loop never grows it; a length of 0 gives an
        ' empty array.
        Dim data(totalByteCount - 1) As Byte
        Dim byteLeftToTransfer As Integer = totalByteCount
        Dim transByte As Integer
        Dim lBytesRead As Integer
        If FtpDownloadProcess = GdPictureStatus.OK Then
            While byteLeftToTransfer > 0 AndAlso FtpDownloadProcess = GdPictureStatus.OK
                'Determines the size of the data to be downloaded
                transByte = m_DefaultChunckSize
                If byteLeftToTransfer < m_DefaultChunckSize Then transByte = byteLeftToTransfer
                'reads the data stream  
                Dim ftpBuffer(transByte - 1) As Byte
                Try
                    lBytesRead = source.Read(ftpBuffer, 0, transByte)
                Catch ex As Exception
                    m_LastError = ex.Message & " (10)"
                    FtpDownloadProcess = GdPictureStatus.InternetFtpGetFileError
                End Try
                If lBytesRead = 0 AndAlso FtpDownloadProcess = GdPictureStatus.OK Then
                    m_LastError = "Connection closed before all data was received (16)"
                    FtpDownloadProcess = GdPictureStatus.InternetFtpGetFileError
                End If
                If FtpDownloadProcess = GdPictureStatus.OK Then
                    ' Offset example: with a total of 10000 and 5904 bytes left after a 4096-byte
                    ' read, the next chunk lands at 10000 - 5904 = 4096.
                    Array.Copy(ftpBuffer, 0, data, totalByteCount - byteLeftToTransfer, lBytesRead)
                    byteLeftToTransfer -= lBytesRead
                    If byteLeftToTransfer < 0 Then byteLeftToTransfer = 0
                    If Not sender Is Nothing Then
                        ' Cancellation is checked only between chunks; bytes already copied stay
                        ' in data, which EndTransfser still receives.
                        If Not m_BackgroundWorker Is Nothing AndAlso Not m_BackgroundWorker.CancellationPending Then
                            m_BackgroundWorker.ReportProgress(CInt(100 - (100 / totalByteCount) * byteLeftToTransfer), New TransferState(byteLeftToTransfer, totalByteCount))
                        Else
                            FtpDownloadProcess = GdPictureStatus.Aborted
                        End If
                    Else 'old legacy type
                        RaiseEvent Progress(CInt(100 - ((100 / totalByteCount) * byteLeftToTransfer)), byteLeftToTransfer, totalByteCount)
                    End If
                End If
            End While
        End If
        RaiseEvent EndTransfser(FtpDownloadProcess, data, True)
        e.Result = data
    End Function

    ''' <summary>
    ''' Loads the file through modHelper.FileToByte and uploads its bytes; a load failure is
    ''' returned before any FTP request is made.
    ''' </summary>
    Friend Function FtpUpload(ByVal FileSource As String, ByVal DestinationURI As String, ByVal Login As String, ByVal password As String) As GdPictureStatus
        Dim buff As Byte() = Nothing
        FtpUpload = modHelper.FileToByte(FileSource, buff)
        If FtpUpload = GdPictureStatus.OK Then
            FtpUpload = FtpUpload(buff, DestinationURI, Login, password)
        End If
    End Function

    Friend Function FtpUpload(ByVal Data As Byte(), ByVal DestinationUri As String, ByVal Login As String, ByVal Password As String) As GdPictureStatus
        FtpUpload = FtpUpload_Internal(Data, DestinationUri, Login, Password)
    End Function

    Friend Function FtpUploadAsync(ByVal FileSource As String, ByVal DestinationURI As String, ByVal Login As String, ByVal password As String) As GdPictureStatus
        Dim buff As Byte() = Nothing
        FtpUploadAsync = modHelper.FileToByte(FileSource, buff)
        If FtpUploadAsync = GdPictureStatus.OK Then
            FtpUploadAsync = FtpUploadAsync(buff, DestinationURI, Login, password)
        End If
    End Function

    Friend Function FtpUploadAsync(ByVal Data As Byte(), ByVal DestinationUri As String, ByVal Login As String, ByVal Password As String) As GdPictureStatus
        FtpUploadAsync = FtpUploadAsync_Internal(Data, DestinationUri, Login, Password)
    End Function

    ''' <summary>
    ''' Sets up an FTP STOR on the calling thread: it creates the request with the current passive
    ''' mode and opens the request stream, where connection and login failures surface as
    ''' InternetConnectError (11). The chunk writes then run on the worker.
    ''' </summary>
    Private Function FtpUploadAsync_Internal(ByVal Data As Byte(), ByVal DestinationUri As String, ByVal Login As String, ByVal Password As String) As GdPictureStatus
        CancelTransfer()
        clearLastError()
        'data upload
        FtpUploadAsync_Internal = GdPictureStatus.OK
        If Data IsNot Nothing AndAlso Data.Length > 0 Then
            m_Buffer = Data
            'Create request
            m_FtpWebRequest = CType(WebRequest.Create(DestinationUri), FtpWebRequest)
            m_FtpWebRequest.Credentials = New NetworkCredential(Login, Password)
            m_FtpWebRequest.Method = "STOR"
            m_FtpWebRequest.UsePassive = m_FtpPassiveMode
            Try
                m_FtpWebRequest.KeepAlive = False
                m_FtpGetRequestStream = m_FtpWebRequest.GetRequestStream()
            Catch ex As Exception
                FtpUploadAsync_Internal = GdPictureStatus.InternetConnectError
                m_LastError = ex.Message & " (11)"
            End Try
            If FtpUploadAsync_Internal = GdPictureStatus.OK Then
                InitBackroundWorker(AddressOf FtpUploadProcess)
            End If
        Else
            FtpUploadAsync_Internal = GdPictureStatus.InvalidParameter
        End If
    End Function

    ''' <summary>
    ''' Same setup as FtpUploadAsync_Internal, but FtpUploadProcess runs on the calling thread and
    ''' its status is returned directly.
    ''' </summary>
    Private Function FtpUpload_Internal(ByVal Data As Byte(), ByVal DestinationUri As String, ByVal Login As String, ByVal Password As String) As GdPictureStatus
        CancelTransfer()
        clearLastError()
        'data upload
        FtpUpload_Internal = GdPictureStatus.OK
        If Data IsNot Nothing AndAlso Data.Length > 0 Then
            m_Buffer = Data
            'Create request
            m_FtpWebRequest = CType(WebRequest.Create(DestinationUri), FtpWebRequest)
            m_FtpWebRequest.Credentials = New NetworkCredential(Login, Password)
            m_FtpWebRequest.Method = "STOR"
            m_FtpWebRequest.UsePassive = m_FtpPassiveMode
            Try
                m_FtpWebRequest.KeepAlive = False
                m_FtpGetRequestStream = m_FtpWebRequest.GetRequestStream()
            Catch ex As Exception
                FtpUpload_Internal = GdPictureStatus.InternetConnectError
                m_LastError = ex.Message & " (12)"
            End Try
            If FtpUpload_Internal = GdPictureStatus.OK Then
                FtpUpload_Internal = FtpUploadProcess(Nothing, Nothing)
            End If
        Else
            FtpUpload_Internal = GdPictureStatus.InvalidParameter
        End If
    End Function

    ''' <summary>
    ''' Writes m_Buffer to m_FtpGetRequestStream in chunks, stepping offsets and clamping the
    ''' remainder as HTTPUploadProcess does. The request stream stays open here; Close, or the next
    ''' transfer's CancelTransfer, closes it.
    ''' </summary>
    Private Function FtpUploadProcess(ByVal sender As Object, ByVal e As DoWorkEventArgs) As GdPictureStatus
        FtpUploadProcess = GdPictureStatus.OK
        Dim byteCount As Integer = m_Buffer.Length
        Dim byteLeftToTransfer As Integer = byteCount
        Dim transByte As Integer
        While byteLeftToTransfer > 0 AndAlso FtpUploadProcess = GdPictureStatus.OK
            'Step 1=determines the size of the data to be uploaded
            transByte = m_DefaultChunckSize
            If byteLeftToTransfer < m_DefaultChunckSize Then transByte = byteLeftToTransfer
            'Step 2=writes the data stream  
            Try
                m_FtpGetRequestStream.Write(m_Buffer, byteCount - byteLeftToTransfer, transByte)
            Catch ex As Exception
                m_LastError = ex.Message & " (13)"
                FtpUploadProcess = GdPictureStatus.InternetFtpWriteFileError
            End Try
            If FtpUploadProcess = GdPictureStatus.OK Then
                byteLeftToTransfer -= m_DefaultChunckSize
                If byteLeftToTransfer < 0 Then byteLeftToTransfer = 0
                If Not sender Is Nothing Then
                    ' A pending cancel is seen only after a chunk is written, and it turns the
                    ' status into Aborted so the loop ends.
                    If Not m_BackgroundWorker Is Nothing AndAlso Not m_BackgroundWorker.CancellationPending Then m_BackgroundWorker.ReportProgress(CInt(100 - (100 / byteCount) * byteLeftToTransfer), New TransferState(byteLeftToTransfer, byteCount)) Else FtpUploadProcess = GdPictureStatus.Aborted
                Else 'old legacy type
                    RaiseEvent Progress(CInt(100 - ((100 / byteCount) * byteLeftToTransfer)), byteLeftToTransfer, byteCount)
                End If
            End If
        End While
        RaiseEvent EndTransfser(FtpUploadProcess, Nothing, False)
    End Function

    ''' <summary>
    ''' Asks a running worker to stop, then pumps the message loop with DoEvents until it has
    ''' finished. This lets ProgressChanged callbacks queued for this thread still run, and keeps
    ''' the worker from using streams that Close is about to dispose. Every setup function calls it
    ''' first.
    ''' </summary>
    Friend Sub CancelTransfer()
        If IsBusy() Then
            If Not m_BackgroundWorker.CancellationPending Then m_BackgroundWorker.CancelAsync()
            ' Waits for the worker to see CancellationPending and finish before Close tears down
            ' the streams it reads or writes. Its events are handled meanwhile.
            Do While IsBusy()
                System.Windows.Forms.Application.DoEvents()
            Loop
        End If
        Close()
    End Sub

    Friend Function IsBusy() As Boolean
        ' A missing worker counts as idle.
        Return Not (m_BackgroundWorker Is Nothing) AndAlso m_BackgroundWorker.IsBusy
    End Function

    ''' <summary>
    ''' Creates a fresh worker for each transfer with progress and cancellation enabled, binds the
    ''' chosen process function as DoWork, and starts it; the fields that function reads must
    ''' already be set.
    ''' </summary>
    Private Sub InitBackroundWorker(ByVal WorkDelegate As WorkerInstructions)
        m_BackgroundWorker = New BackgroundWorker()
        m_BackgroundWorker.WorkerReportsProgress = True
        m_BackgroundWorker.WorkerSupportsCancellation = True
        AddHandler m_BackgroundWorker.DoWork, New DoWorkEventHandler(AddressOf WorkDelegate.Invoke)
        AddHandler m_BackgroundWorker.ProgressChanged, New ProgressChangedEventHandler(AddressOf BackgroundWorkerProgressChanged)
        m_BackgroundWorker.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Unboxes the TransferState passed to ReportProgress and raises Progress with its counts,
    ''' wherever the worker delivers ProgressChanged.
    ''' </summary>
    Private Sub BackgroundWorkerProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        RaiseEvent Progress(e.ProgressPercentage, CType(e.UserState, TransferState).LeftToTransfer, CType(e.UserState, TransferState).TotalLength)
    End Sub
End Class
