''' <summary>
''' Wraps a second native barcode reading library with the same gating pattern as the 1D reader.
''' EnableBarcodedmReader probes the library's version once, caches success in a module flag, and
''' throws with a message when loading fails or the version is below 100. Scanner functions take the
''' handle from NewBarScanner, and GetBarcode maps a scanner and an index to a barcode handle. The
''' per-barcode getters read the value, coordinates, columns and rows from that handle.
''' </summary>
Friend Module modBarcodeDMReader

    Public Function EnableBarcodedmReader() As Boolean
        ' True here marks a pending error to throw, not success.
        Dim result As Boolean = False
        Dim Message As String = ""
        ' After one successful probe, later calls return True at once without touching the DLL.
        If Not GDDMBCREADER_ENABLED Then
            Try
                ' A missing DLL or entry point surfaces on this first native call and is caught
                ' below.
                Dim v As Double = GDBARCODEDMREADER_GetVersion()
                ' Example: a reported version of 99 is rejected, while 100 or higher enables the
                ' reader.
                If (v >= GDBARCODEDMREADER_Version) Then
                    GDDMBCREADER_ENABLED = True
                Else
                    result = True
                    Message = "The version of TorreZo.NET.barcode.dm.reader.dll is obsolete. Please, copy last version of this dll into your application directory at: " & Application.StartupPath
                End If
            Catch ex As Exception
                result = True
                ' Every exception from GetVersion is reported with this message, whatever its
                ' actual cause.
                Message = "Can not found TorreZo.NET.barcode.dm.reader.dll. Please, copy last version of this dll into your application directory at: " & Application.StartupPath
            End Try
            ' The throw is outside the Try, so the obsolete-version error is not turned into the
            ' not-found message.
            If result Then Throw New System.Exception(Message)
        End If
        ' This line only returns True, because every failure path throws first.
        Return GDDMBCREADER_ENABLED
    End Function

    ''' <summary>
    ''' The flag remains False after a failure, so the next call retries the probe.
    ''' </summary>
    Private GDDMBCREADER_ENABLED As Boolean = False
    Private Const PLUGIN_FILE As String = "TorreZo.NET.barcode.dm.reader.dll"

    Public Const GDBARCODEDMREADER_Version As Integer = 100

    Public Const BARCODEDMREADER_KEY1 As Integer = 39238
    Public Const BARCODEDMREADER_KEY2 As Integer = 434356
    Public Const BARCODEDMREADER_KEY3 As Integer = 324536

    Public Declare Function GDBARCODEDMREADER_InitBarScanner Lib _
      "TorreZo.NET.barcode.dm.reader.dll" (ByVal scanner As IntPtr) As Integer
    Public Declare Function GDBARCODEDMREADER_ScanBar Lib _
      "TorreZo.NET.barcode.dm.reader.dll" (ByVal scanner As IntPtr) As Integer
    Public Declare Function GDBARCODEDMREADER_FreeBarScanner Lib _
      "TorreZo.NET.barcode.dm.reader.dll" (ByVal scanner As IntPtr) As Integer
    Public Declare Function GDBARCODEDMREADER_NewBarScanner Lib _
      "TorreZo.NET.barcode.dm.reader.dll" (ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer) As IntPtr
    Public Declare Sub GDBARCODEDMREADER_SetDibSource Lib _
      "TorreZo.NET.barcode.dm.reader.dll" (ByVal scanner As IntPtr, ByVal dib As IntPtr)
    Public Declare Function GDBARCODEDMREADER_GetDibSource Lib _
      "TorreZo.NET.barcode.dm.reader.dll" (ByVal scanner As IntPtr) As IntPtr
    Public Declare Function GDBARCODEDMREADER_GetVersion Lib _
      "TorreZo.NET.barcode.dm.reader.dll" () As Integer
    Public Declare Function GDBARCODEDMREADER_GetBarcodeCount Lib _
      "TorreZo.NET.barcode.dm.reader.dll" (ByVal scanner As IntPtr) As Byte
    Public Declare Function GDBARCODEDMREADER_GetBarcodeValue Lib _
      "TorreZo.NET.barcode.dm.reader.dll" (ByVal barcode As IntPtr) As IntPtr
    Public Declare Function GDBARCODEDMREADER_GetBarcodeX1 Lib _
      "TorreZo.NET.barcode.dm.reader.dll" (ByVal barcode As IntPtr) As Integer
    Public Declare Function GDBARCODEDMREADER_GetBarcodeX2 Lib _
      "TorreZo.NET.barcode.dm.reader.dll" (ByVal barcode As IntPtr) As Integer
    Public Declare Function GDBARCODEDMREADER_GetBarcodeX3 Lib _
      "TorreZo.NET.barcode.dm.reader.dll" (ByVal barcode As IntPtr) As Integer
    Public Declare Function GDBARCODEDMREADER_GetBarcodeX4 Lib _
      "TorreZo.NET.barcode.dm.reader.dll" (ByVal barcode As IntPtr) As Integer
    Public Declare Function GDBARCODEDMREADER_GetBarcodeY1 Lib _
      "TorreZo.NET.barcode.dm.reader.dll" (ByVal barcode As IntPtr) As Integer
    Public Declare Function GDBARCODEDMREADER_GetBarcodeY2 Lib _
      "TorreZo.NET.barcode.dm.reader.dll" (ByVal barcode As IntPtr) As Integer
    Public Declare Function GDBARCODEDMREADER_GetBarcodeY3 Lib _
      "TorreZo.NET.barcode.dm.reader.dll" (ByVal barcode As IntPtr) As Integer
    Public Declare Function GDBARCODEDMREADER_GetBarcodeY4 Lib _
      "TorreZo.NET.barcode.dm.reader.dll" (ByVal barcode As IntPtr) As Integer
    Public Declare Function GDBARCODEDMREADER_GetBarcodeColumns Lib _
      "TorreZo.NET.barcode.dm.reader.dll" (ByVal barcode As IntPtr) As Integer
    Public Declare Function GDBARCODEDMREADER_GetBarcodeRows Lib _
      "TorreZo.NET.barcode.dm.reader.dll" (ByVal barcode As IntPtr) As Integer
    Public Declare Function GDBARCODEDMREADER_GetBarcode Lib _
      "TorreZo.NET.barcode.dm.reader.dll" (ByVal scanner As IntPtr, ByVal index As Integer) As IntPtr

End Module
