''' <summary>
''' Wraps a native 1D barcode reading library. EnableBarcode1dReader checks that the library loads
''' and reports a version of at least 107, then caches success in a module flag. Any failure is
''' thrown as an exception that carries a message. The Declare entries are the native calls.
''' NewBarScanner returns a scanner handle, and the scanner functions take that handle. GetBarcode
''' turns a scanner and an index into a barcode handle, and the type, value, skew, checksum and
''' coordinate getters take that barcode handle.
''' </summary>
Friend Module modBarcode1DReader

    Public Function EnableBarcode1dReader() As Boolean
        ' True here means an error is pending and must be thrown, not that the reader was enabled.
        Dim result As Boolean = False
        Dim Message As String = ""
        ' Once the flag is set, later calls skip the probe and return True without calling into
        ' the DLL again.
        If Not GD1DBCREADER_ENABLED Then
            Try
                ' This first call into the DLL is where a missing file or missing entry point
                ' raises an exception, which the Catch below handles.
                Dim v As Double = GDBARCODE1DREADER_GetVersion()
                ' Example: a DLL reporting 106 is rejected as obsolete, while 107 or higher
                ' enables the reader.
                If (v >= GDBARCODE1DREADER_Version) Then
                    GD1DBCREADER_ENABLED = True
                Else
                    result = True
                    Message = "The version of TorreZo.NET.barcode.1d.reader.dll is obsolete. Please, copy last version of this dll into your application directory at: " & Application.StartupPath
                End If
            Catch ex As Exception
                result = True
                ' Any exception raised by GetVersion ends up here, not only a missing file.
                Message = "Can not found TorreZo.NET.barcode.1d.reader.dll. Please, copy last version of this dll into your application directory at: " & Application.StartupPath
            End Try
            ' The throw sits outside the Try so that the obsolete-version exception is not
            ' swallowed by the catch-all above.
            If result Then Throw New System.Exception(Message)
        End If
        ' This line only ever returns True, because every failure path throws before reaching it.
        Return GD1DBCREADER_ENABLED
    End Function

    ''' <summary>
    ''' The flag stays False after a failed probe, so each later call probes the DLL again.
    ''' </summary>
    Private GD1DBCREADER_ENABLED As Boolean = False
    Private Const PLUGIN_FILE As String = "TorreZo.NET.barcode.1d.reader.dll"

    Public Const GDBARCODE1DREADER_Version As Integer = 107

    Public Const BARCODE1DREADER_KEY1 As Integer = 39238
    Public Const BARCODE1DREADER_KEY2 As Integer = 434356
    Public Const BARCODE1DREADER_KEY3 As Integer = 324535

    Public Declare Function GDBARCODE1DREADER_InitBarScanner Lib _
      "TorreZo.NET.barcode.1d.reader.dll" (ByVal scanner As IntPtr) As Integer
    Public Declare Function GDBARCODE1DREADER_ScanBar Lib _
      "TorreZo.NET.barcode.1d.reader.dll" (ByVal scanner As IntPtr) As Integer
    Public Declare Function GDBARCODE1DREADER_FreeBarScanner Lib _
      "TorreZo.NET.barcode.1d.reader.dll" (ByVal scanner As IntPtr) As Integer
    Public Declare Function GDBARCODE1DREADER_NewBarScanner Lib _
      "TorreZo.NET.barcode.1d.reader.dll" (ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer) As IntPtr
    Public Declare Sub GDBARCODE1DREADER_SetDibSource Lib _
      "TorreZo.NET.barcode.1d.reader.dll" (ByVal scanner As IntPtr, ByVal dib As IntPtr)
    Public Declare Function GDBARCODE1DREADER_GetDibSource Lib _
      "TorreZo.NET.barcode.1d.reader.dll" (ByVal scanner As IntPtr) As IntPtr
    Public Declare Function GDBARCODE1DREADER_GetVersion Lib _
      "TorreZo.NET.barcode.1d.reader.dll" () As Integer
    Public Declare Function GDBARCODE1DREADER_GetBarcodeCount Lib _
      "TorreZo.NET.barcode.1d.reader.dll" (ByVal scanner As IntPtr) As Byte
    Public Declare Sub GDBARCODE1DREADER_SetPerformance Lib _
      "TorreZo.NET.barcode.1d.reader.dll" (ByVal scanner As IntPtr, ByVal mode As Barcode1DReaderScanMode)
    Public Declare Function GDBARCODE1DREADER_GetBarcodeType Lib _
      "TorreZo.NET.barcode.1d.reader.dll" (ByVal barcode As IntPtr) As Integer
    Public Declare Function GDBARCODE1DREADER_GetSkewAngle Lib _
      "TorreZo.NET.barcode.1d.reader.dll" (ByVal barcode As IntPtr) As Double
    Public Declare Function GDBARCODE1DREADER_HasCheckSum Lib _
      "TorreZo.NET.barcode.1d.reader.dll" (ByVal barcode As IntPtr) As Integer
    Public Declare Function GDBARCODE1DREADER_GetBarcodeValue Lib _
      "TorreZo.NET.barcode.1d.reader.dll" (ByVal barcode As IntPtr) As IntPtr
    Public Declare Function GDBARCODE1DREADER_GetBarcodeX1 Lib _
      "TorreZo.NET.barcode.1d.reader.dll" (ByVal barcode As IntPtr) As Integer
    Public Declare Function GDBARCODE1DREADER_GetBarcodeX2 Lib _
      "TorreZo.NET.barcode.1d.reader.dll" (ByVal barcode As IntPtr) As Integer
    Public Declare Function GDBARCODE1DREADER_GetBarcodeX3 Lib _
      "TorreZo.NET.barcode.1d.reader.dll" (ByVal barcode As IntPtr) As Integer
    Public Declare Function GDBARCODE1DREADER_GetBarcodeX4 Lib _
      "TorreZo.NET.barcode.1d.reader.dll" (ByVal barcode As IntPtr) As Integer
    Public Declare Function GDBARCODE1DREADER_GetBarcodeY1 Lib _
      "TorreZo.NET.barcode.1d.reader.dll" (ByVal barcode As IntPtr) As Integer
    Public Declare Function GDBARCODE1DREADER_GetBarcodeY2 Lib _
      "TorreZo.NET.barcode.1d.reader.dll" (ByVal barcode As IntPtr) As Integer
    Public Declare Function GDBARCODE1DREADER_GetBarcodeY3 Lib _
      "TorreZo.NET.barcode.1d.reader.dll" (ByVal barcode As IntPtr) As Integer
    Public Declare Function GDBARCODE1DREADER_GetBarcodeY4 Lib _
      "TorreZo.NET.barcode.1d.reader.dll" (ByVal barcode As IntPtr) As Integer
    Public Declare Function GDBARCODE1DREADER_GetBarcode Lib _
      "TorreZo.NET.barcode.1d.reader.dll" (ByVal scanner As IntPtr, ByVal index As Integer) As IntPtr
End Module
