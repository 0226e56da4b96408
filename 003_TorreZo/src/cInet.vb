''' <summary>
''' Wraps the WinINet API for synchronous HTTP and FTP access. The constructor opens one root
''' internet handle, Request or FtpOpenSession opens a session under it, and SendRequest, QueryInfo
''' and ReadArray then work on the request handle that Request stored. All methods share these
''' handles through private fields, so each new Request closes the previous request and session
''' before opening fresh ones. ReadArray pulls a body of known length into a byte array in chunks,
''' raising PacketReceieved and pumping the message loop after each chunk so that a caller can
''' cancel through bStopReadArray. Failed calls record Err.LastDllError, and TranslateErrorCode
''' turns such codes into readable text.
''' </summary>
Friend Class cInet

    ''' <summary>
    ''' Root handle from InternetOpen; every session below is opened under it.
    ''' </summary>
    Private m_hInternet As Integer
    ''' <summary>
    ''' Connection handle from InternetConnect, replaced by each Request or FtpOpenSession call.
    ''' </summary>
    Private m_hSession As Integer
    ''' <summary>
    ''' HTTP request handle used by SendRequest, QueryInfo and ReadArray, so Request must succeed
    ''' before any of them.
    ''' </summary>
    Private m_hRequest As Integer
    ''' <summary>
    ''' Nonzero when the last HttpSendRequest call succeeded.
    ''' </summary>
    Private m_hSendRequest As Integer
    Private bType(255) As Byte
    ''' <summary>
    ''' Written only when a call fails, so it keeps the last failure's code even after later calls
    ''' succeed.
    ''' </summary>
    Private iErrorCode As Integer

    ''' <summary>
    ''' Cancel flag for ReadArray; it is cleared at the start of each read and can be set by handler
    ''' or UI code that runs during DoEvents.
    ''' </summary>
    Public bStopReadArray As Boolean
    ''' <summary>
    ''' Raised after every chunk with the percentage and byte count still to be read and the total
    ''' length.
    ''' </summary>
    Public Event PacketReceieved(ByRef nPercentProgress As Integer, ByRef nLeftToTransfer As Integer, ByRef nTotalLength As Integer)
    ''' <summary>
    ''' Chunk size in bytes for each InternetReadFile call in ReadArray.
    ''' </summary>
    Public m_BufferSize As Integer = 1024
    ''' <summary>
    ''' When True, FtpOpenSession adds the WinINet passive-mode flag to the connection.
    ''' </summary>
    Public bFtpPassiveMode As Boolean = True

    Public Sub New()

        ' Access type 0 asks WinINet to use the preconfigured proxy settings; a zero handle means
        ' the open failed.
        m_hInternet = InternetOpen("torrezo", 0, vbNullString, vbNullString, 0)
        If m_hInternet = 0 Then iErrorCode = Err.LastDllError

    End Sub

    Public Sub CloseCnx()

        ' Closes only the root handle opened by the constructor.
        If Not m_hInternet = 0 Then Call InternetCloseHandle(m_hInternet)

    End Sub

    ''' <summary>
    ''' Opens an HTTP request and returns its handle, or 0 when either the connection or the request
    ''' could not be opened.
    ''' </summary>
    Public Function Request(ByRef sAction As String, ByRef sHost As String, ByRef sDirAndFile As String, ByVal ePort As INETPORT, ByVal eService As INETSERVICE, Optional ByRef sFileType As String = "*/*") As Integer

        Dim lRequest As Integer, hFlag As Integer

        ' &H800000 is INTERNET_FLAG_SECURE for the HTTPS port, &H80000000 is INTERNET_FLAG_RELOAD
        ' to bypass the cache, and PUT also adds &H4000000 so the response is not written to the
        ' cache; any other action leaves the flags at zero.
        Select Case sAction
            Case "GET"
                If (ePort = INETPORT.INTERNET_DEFAULT_HTTPS_PORT) Then
                    hFlag = &H800000
                Else
                    hFlag = &H80000000
                End If
            Case "PUT"
                If (ePort = INETPORT.INTERNET_DEFAULT_HTTPS_PORT) Then
                    hFlag = &H4800000
                Else
                    hFlag = &H84000000
                End If
        End Select

        ' The old request is closed before its parent session, so repeated calls do not leave
        ' earlier handles open.
        If Not m_hRequest = 0 Then Call InternetCloseHandle(m_hRequest)
        m_hRequest = 0
        If Not m_hSession = 0 Then Call InternetCloseHandle(m_hSession)
        ' No user name or password is passed; eService selects the protocol of the connection.
        m_hSession = InternetConnect(m_hInternet, sHost, ePort, vbNullString, vbNullString, eService, 0, 0)
        If Not m_hSession = 0 Then
            ' The request uses HTTP/1.0 with no referrer and no accept types.
            m_hRequest = HttpOpenRequest(m_hSession, sAction, sDirAndFile, "HTTP/1.0", vbNullString, 0, hFlag, 0)
            lRequest = m_hRequest
            If m_hRequest = 0 Then iErrorCode = Err.LastDllError
        Else
            iErrorCode = Err.LastDllError
        End If

        Return lRequest

    End Function

    ''' <summary>
    ''' Opens an FTP session and returns its handle, or 0 on failure; service 1 is
    ''' INTERNET_SERVICE_FTP and &amp;H8000000 is INTERNET_FLAG_PASSIVE. The handle goes into
    ''' m_hSession, which the next Request call closes.
    ''' </summary>
    Public Function FtpOpenSession(ByVal sHost As String, ByVal ePort As INETPORT, ByVal sLogin As String, ByVal sPassword As String) As Integer

        If bFtpPassiveMode = False Then
            m_hSession = InternetConnect(m_hInternet, sHost, ePort, sLogin, sPassword, 1, 0, 0)
        Else
            m_hSession = InternetConnect(m_hInternet, sHost, ePort, sLogin, sPassword, 1, &H8000000, 0)
        End If

        If m_hSession = 0 Then iErrorCode = Err.LastDllError

        Return m_hSession

    End Function

    Public Function SendRequest(ByRef sHeaders As String, ByRef sData As String) As Integer

        ' Header and body lengths are taken with Len, in characters.
        m_hSendRequest = HttpSendRequest(m_hRequest, sHeaders, Len(sHeaders), sData, Len(sData))
        If m_hSendRequest = 0 Then iErrorCode = Err.LastDllError

        Return m_hSendRequest

    End Function

    Public Function QueryInfo(ByVal eQuery As HTTPQUERY, ByRef sBuffer As String, ByRef lBuffer As Integer) As Integer

        ' With a 4-byte buffer length and lBuffer as the target, the result fits a 32-bit numeric
        ' answer such as a status code; the return value is nonzero on success.
        QueryInfo = HttpQueryInfo(m_hRequest, eQuery, lBuffer, 4, 0)

    End Function

    ''' <summary>
    ''' Reads exactly lLength bytes of the current response into bData, resizing it first, and
    ''' returns False only when the read was cancelled.
    ''' </summary>
    Public Function ReadArray(ByRef bData() As Byte, ByVal lLength As Integer) As Boolean

        bStopReadArray = False

        Dim hTarget As Integer
        Dim lReadCount As Integer
        Dim lBytesRead As Integer

        ' lReadCount holds the bytes still expected, so lLength minus lReadCount is the offset
        ' where the next chunk lands.
        lReadCount = lLength
        ' A zero or negative length skips all reading, leaves bData unchanged and returns True.
        If Not lLength <= 0 Then
            ReDim bData(lLength - 1)
            hTarget = m_BufferSize
            Do
                ' Only the last chunk is shortened: with lLength 2500 and a buffer of 1024, reads
                ' ask for 1024, 1024, then 452 bytes at offsets 0, 1024 and 2048.
                If lReadCount < m_BufferSize Then
                    hTarget = lReadCount
                End If
                ' Writes straight into bData at the pointer from Vb6VarPtr(bData) advanced by the
                ' bytes already read.
                InternetReadFile(m_hRequest, New IntPtr(Vb6VarPtr(bData).ToInt64() + lLength - lReadCount), hTarget, lBytesRead)
                lReadCount = lReadCount - lBytesRead
                ' The percentage is of bytes remaining, not done: 2500 total with 1476 left
                ' reports 59, falling to 0 when the read completes.
                RaiseEvent PacketReceieved(CInt((lReadCount / lLength) * 100), lReadCount, lLength)
                ' Lets queued UI events run between chunks so cancellation and progress display
                ' can happen during the loop.
                System.Windows.Forms.Application.DoEvents()
            Loop Until (lBytesRead <= 0) Or (lReadCount <= 0) Or (bStopReadArray) Or (m_hInternet = 0)
        End If

        ' Also True when the loop ended because a read returned no bytes before lLength was
        ' reached.
        Return Not bStopReadArray

    End Function

    Public ReadOnly Property hInternet() As Integer
        Get
            Return m_hInternet
        End Get
    End Property

    Public ReadOnly Property hSession() As Integer
        Get
            Return m_hSession
        End Get
    End Property

    ''' <summary>
    ''' Sets the same chunk size that the public m_BufferSize field exposes.
    ''' </summary>
    Public WriteOnly Property BufferSize() As Integer
        Set(ByVal Value As Integer)
            m_BufferSize = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns fixed text for the WinINet error range 12001 to 12156 and passes every other code to
    ''' DisplayError.
    ''' </summary>
    Public Function TranslateErrorCode(ByVal lErrorCode As Integer) As String

        Select Case lErrorCode
            Case 12001 : TranslateErrorCode = "No more handles could be generated at this time"
            Case 12002 : TranslateErrorCode = "The request has timed out."
            Case 12003 : TranslateErrorCode = "An extended error was returned from the server."
            Case 12004 : TranslateErrorCode = "An internal error has occurred."
            Case 12005 : TranslateErrorCode = "The URL is invalid."
            Case 12006 : TranslateErrorCode = "The URL scheme could not be recognized, or is not supported."
            Case 12007 : TranslateErrorCode = "The server name could not be resolved."
            Case 12008 : TranslateErrorCode = "The requested protocol could not be located."
            Case 12009 : TranslateErrorCode = "A request to InternetQueryOption or InternetSetOption specified an invalid option value."
            Case 12010 : TranslateErrorCode = "The length of an option supplied to InternetQueryOption or InternetSetOption is incorrect for the type of option specified."
            Case 12011 : TranslateErrorCode = "The request option can not be set, only queried. "
            Case 12012 : TranslateErrorCode = "The Win32 Internet support is being shutdown or unloaded."
            Case 12013 : TranslateErrorCode = "The request to connect and login to an FTP server could not be completed because the supplied user name is incorrect."
            Case 12014 : TranslateErrorCode = "The request to connect and login to an FTP server could not be completed because the supplied password is incorrect. "
            Case 12015 : TranslateErrorCode = "The request to connect to and login to an FTP server failed."
            Case 12016 : TranslateErrorCode = "The requested operation is invalid. "
            Case 12017 : TranslateErrorCode = "The operation was canceled, usually because the handle on which the request was operating was closed before the operation completed."
            Case 12018 : TranslateErrorCode = "The type of handle supplied is incorrect for this operation."
            Case 12019 : TranslateErrorCode = "The requested operation can not be carried out because the handle supplied is not in the correct state."
            Case 12020 : TranslateErrorCode = "The request can not be made via a proxy."
            Case 12021 : TranslateErrorCode = "A required registry value could not be located. "
            Case 12022 : TranslateErrorCode = "A required registry value was located but is an incorrect type or has an invalid value."
            Case 12023 : TranslateErrorCode = "Direct network access cannot be made at this time. "
            Case 12024 : TranslateErrorCode = "An asynchronous request could not be made because a zero context value was supplied."
            Case 12025 : TranslateErrorCode = "An asynchronous request could not be made because a callback function has not been set."
            Case 12026 : TranslateErrorCode = "The required operation could not be completed because one or more requests are pending."
            Case 12027 : TranslateErrorCode = "The format of the request is invalid."
            Case 12028 : TranslateErrorCode = "The requested item could not be located."
            Case 12029 : TranslateErrorCode = "The attempt to connect to the server failed."
            Case 12030 : TranslateErrorCode = "The connection with the server has been terminated."
            Case 12031 : TranslateErrorCode = "The connection with the server has been reset."
            Case 12032 : TranslateErrorCode = "Calls for the Win32 Internet function to redo the request."
            Case 12033 : TranslateErrorCode = "The request to the proxy was invalid."
            Case 12036 : TranslateErrorCode = "The request failed because the handle already exists."
            Case 12037 : TranslateErrorCode = "SSL certificate date that was received from the server is bad. The certificate is expired."
            Case 12038 : TranslateErrorCode = "SSL certificate common name (host name field) is incorrect. For example, if you entered www.server.com and the common name on the certificate says www.different.com."
            Case 12039 : TranslateErrorCode = "The application is moving from a non-SSL to an SSL connection because of a redirect."
            Case 12040 : TranslateErrorCode = "The application is moving from an SSL to an non-SSL connection because of a redirect."
            Case 12041 : TranslateErrorCode = "Indicates that the content is not entirely secure. Some of the content being viewed may have come from unsecured servers."
            Case 12042 : TranslateErrorCode = "The application is posting and attempting to change multiple lines of text on a server that is not secure."
            Case 12043 : TranslateErrorCode = "The application is posting data to a sever that is not secure."
            Case 12110 : TranslateErrorCode = "The requested operation cannot be made on the FTP session handle because an operation is already in progress."
            Case 12111 : TranslateErrorCode = "The FTP operation was not completed because the session was aborted."
            Case 12130 : TranslateErrorCode = "An error was detected while parsing data returned from the gopher server."
            Case 12131 : TranslateErrorCode = "The request must be made for a file locator."
            Case 12132 : TranslateErrorCode = "An error was detected while receiving data from the gopher server."
            Case 12133 : TranslateErrorCode = "The end of the data has been reached."
            Case 12134 : TranslateErrorCode = "The supplied locator is not valid."
            Case 12135 : TranslateErrorCode = "The type of the locator is not correct for this operation."
            Case 12136 : TranslateErrorCode = "The requested operation can only be made against a Gopher+ server or with a locator that specifies a Gopher+ operation."
            Case 12137 : TranslateErrorCode = "The requested attribute could not be located."
            Case 12138 : TranslateErrorCode = "The locator type is unknown."
            Case 12150 : TranslateErrorCode = "The requested header could not be located."
            Case 12151 : TranslateErrorCode = "The server did not return any headers."
            Case 12152 : TranslateErrorCode = "The server response could not be parsed."
            Case 12153 : TranslateErrorCode = "The supplied header is invalid."
            Case 12154 : TranslateErrorCode = "The request made to HttpQueryInfo is invalid."
            Case 12155 : TranslateErrorCode = "The header could not be added because it already exists."
            Case 12156 : TranslateErrorCode = "The redirection failed because either the scheme changed"
            Case Else : TranslateErrorCode = DisplayError(lErrorCode)
        End Select

    End Function

    ''' <summary>
    ''' Asks Windows for the system message text of the code.
    ''' </summary>
    Private Function DisplayError(ByVal lErrorCode As Integer) As String

        Dim sBuffer As String
        Dim lBuffer As Integer

        sBuffer = Space(256)
        ' &H1000 is FORMAT_MESSAGE_FROM_SYSTEM, and the text is written into the 256-character
        ' space-filled buffer.
        lBuffer = FormatMessage(&H1000, 0, lErrorCode, 0, sBuffer, 256, 0)
        ' A buffer that is still blank after trimming means no message was found, so "Unknown
        ' Error" is returned.
        DisplayError = IIf(Not Trim(sBuffer) = "", Trim(sBuffer), "Unknown Error")

    End Function

End Class
