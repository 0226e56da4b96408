''' <summary>
''' WinINet declarations used by cInet and the FTP/HTTP transfer methods. Handles are 32-bit
''' integers, as the callers keep them. The library is mapped onto the stand-in in stubs/ by
''' TorreZo.dll.config.
''' </summary>
Friend Module modWiniNet

    ''' <summary>
    ''' Well-known default ports, passed as nServerPort to InternetConnect. WinINet takes
    ''' INTERNET_INVALID_PORT_NUMBER (zero) to mean the default port of the chosen service.
    ''' </summary>
    Public Enum INETPORT As Integer
        INTERNET_INVALID_PORT_NUMBER = 0
        INTERNET_DEFAULT_FTP_PORT = 21
        INTERNET_DEFAULT_GOPHER_PORT = 70
        INTERNET_DEFAULT_HTTP_PORT = 80
        INTERNET_DEFAULT_HTTPS_PORT = 443
        INTERNET_DEFAULT_SOCKS_PORT = 1080
    End Enum

    ''' <summary>
    ''' Values for lService of InternetConnect. An FTP connection is the hConnect that FtpGetFile
    ''' and FtpPutFile take; an HTTP connection is the one that HttpOpenRequest takes.
    ''' </summary>
    Public Enum INETSERVICE As Integer
        INTERNET_SERVICE_FTP = 1
        INTERNET_SERVICE_GOPHER = 2
        INTERNET_SERVICE_HTTP = 3
    End Enum

    ''' <summary>
    ''' Info levels for HttpQueryInfo.
    ''' </summary>
    Public Enum HTTPQUERY As Integer
        HTTP_QUERY_CONTENT_TYPE = 1
        HTTP_QUERY_CONTENT_LENGTH = 5
        HTTP_QUERY_STATUS_CODE = 19
        ''' <summary>
        ''' This is a flag ORed onto a level, not a level of its own. For example,
        ''' HTTP_QUERY_STATUS_CODE Or HTTP_QUERY_FLAG_NUMBER = &amp;H20000013 asks for the status as
        ''' a 32-bit number rather than as text.
        ''' </summary>
        HTTP_QUERY_FLAG_NUMBER = &H20000000
    End Enum

    ' Strings go ByVal as plain ANSI C strings: the VBByRefStr marshalling that Declare gives
    ' them by default fails under Mono when a string is Nothing (vbNullString).
    Public Declare Ansi Function InternetOpen Lib "wininet.dll" Alias "InternetOpenA" (<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal sAgent As String, ByVal lAccessType As Integer, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal sProxyName As String, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal sProxyBypass As String, ByVal lFlags As Integer) As Integer
    ''' <summary>
    ''' hInternet is the handle from InternetOpen. The connection handle returned here is what the
    ''' request and FTP calls take, and zero means failure.
    ''' </summary>
    Public Declare Ansi Function InternetConnect Lib "wininet.dll" Alias "InternetConnectA" (ByVal hInternet As Integer, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal sServerName As String, ByVal nServerPort As Integer, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal sUserName As String, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal sPassword As String, ByVal lService As Integer, ByVal lFlags As Integer, ByVal lContext As Integer) As Integer
    ''' <summary>
    ''' An Integer stands where WinINet takes an array of accept-type strings; passing 0 sends no
    ''' list.
    ''' </summary>
    Public Declare Ansi Function HttpOpenRequest Lib "wininet.dll" Alias "HttpOpenRequestA" (ByVal hConnect As Integer, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal sVerb As String, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal sObjectName As String, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal sVersion As String, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal sReferer As String, ByVal lAcceptTypes As Integer, ByVal lFlags As Integer, ByVal lContext As Integer) As Integer
    ''' <summary>
    ''' lHeadersLength and lOptionalLength are the lengths of the two ANSI strings passed with the
    ''' request.
    ''' </summary>
    Public Declare Ansi Function HttpSendRequest Lib "wininet.dll" Alias "HttpSendRequestA" (ByVal hRequest As Integer, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal sHeaders As String, ByVal lHeadersLength As Integer, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal sOptional As String, ByVal lOptionalLength As Integer) As Integer
    ''' <summary>
    ''' lBuffer is a single Integer, so this form suits levels ORed with HTTP_QUERY_FLAG_NUMBER.
    ''' lBufferLength goes in as the buffer size in bytes (4) and comes back as the count written.
    ''' </summary>
    Public Declare Ansi Function HttpQueryInfo Lib "wininet.dll" Alias "HttpQueryInfoA" (ByVal hRequest As Integer, ByVal lInfoLevel As Integer, ByRef lBuffer As Integer, ByRef lBufferLength As Integer, ByRef lIndex As Integer) As Integer
    ''' <summary>
    ''' Bytes land in unmanaged memory at lpBuffer. A nonzero return with lNumberOfBytesRead = 0
    ''' marks the end of the data.
    ''' </summary>
    Public Declare Function InternetReadFile Lib "wininet.dll" (ByVal hFile As Integer, ByVal lpBuffer As IntPtr, ByVal lNumberOfBytesToRead As Integer, ByRef lNumberOfBytesRead As Integer) As Integer
    ''' <summary>
    ''' Each handle from InternetOpen, InternetConnect and HttpOpenRequest is released here.
    ''' </summary>
    Public Declare Function InternetCloseHandle Lib "wininet.dll" (ByVal hInternet As Integer) As Integer
    ''' <summary>
    ''' With bFailIfExists True, the download fails when sNewFile already exists. Both FTP calls
    ''' answer False on failure.
    ''' </summary>
    Public Declare Ansi Function FtpGetFile Lib "wininet.dll" Alias "FtpGetFileA" (ByVal hConnect As Integer, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal sRemoteFile As String, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal sNewFile As String, ByVal bFailIfExists As Boolean, ByVal lFlagsAndAttributes As Integer, ByVal lFlags As Integer, ByVal lContext As Integer) As Boolean
    Public Declare Ansi Function FtpPutFile Lib "wininet.dll" Alias "FtpPutFileA" (ByVal hConnect As Integer, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal sLocalFile As String, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal sNewRemoteFile As String, ByVal lFlags As Integer, ByVal lContext As Integer) As Boolean

    ''' <summary>
    ''' FormatMessage for system error codes (FORMAT_MESSAGE_FROM_SYSTEM): writes the message of
    ''' dwMessageId into lpBuffer and returns its length.
    ''' </summary>
    Public Function FormatMessage(ByVal dwFlags As Integer, ByVal lpSource As Integer, ByVal dwMessageId As Integer, ByVal dwLanguageId As Integer, ByRef lpBuffer As String, ByVal nSize As Integer, ByVal Arguments As Integer) As Integer
        ' The system text comes from Win32Exception. dwFlags, lpSource, dwLanguageId and Arguments
        ' are not read.
        Dim sMessage As String = New System.ComponentModel.Win32Exception(dwMessageId).Message
        ' The text is cut to nSize characters. For example, nSize 10 with a 30-character message
        ' keeps the first 10 characters and returns 10.
        If sMessage.Length > nSize Then sMessage = sMessage.Substring(0, nSize)
        lpBuffer = sMessage
        ' The returned length counts characters only, with no terminating null.
        Return sMessage.Length
    End Function

End Module
