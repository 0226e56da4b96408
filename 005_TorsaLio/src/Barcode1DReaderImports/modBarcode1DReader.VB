Imports System.Runtime.InteropServices
Imports TorsaLio.WinApiInvokes
Imports TorsaLio.Barcode1DReaderImports

Namespace Barcode1DReaderImports
''' <summary>
''' Barcode reader private module, do not use.
''' </summary>
''' <remarks>DO NOT USE</remarks>
Module modBarcode1DReader

    Friend Const BARCODE1DREADER_KEY1 As Integer = 39238
    Friend Const BARCODE1DREADER_KEY2 As Integer = 434356 'do not use it
    Friend Const BARCODE1DREADER_KEY3 As Integer = 324535
    Friend Const GDBARCODE1DREADER_Version As Integer = 200

#Region "Private API"

    Private Const BAR1DDLL64 As String = "TorreZo.NET.9.barcode.1d.reader.64.dll"
    Private Const BAR1DDLL32 As String = "TorreZo.NET.9.barcode.1d.reader.dll"

#Region "Dll Import Barcode 1D Reader"

    <DllImport(BAR1DDLL32, EntryPoint:="GDBARCODE1DREADER_ScanBar", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_ScanBar32(ByVal scanner As IntPtr, ByVal traceMode As Integer) As Integer
    End Function

    <DllImport(BAR1DDLL64, EntryPoint:="GDBARCODE1DREADER_ScanBar", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_ScanBar64(ByVal scanner As IntPtr, ByVal traceMode As Integer) As Integer
    End Function

    <DllImport(BAR1DDLL32, EntryPoint:="GDBARCODE1DREADER_SetBarcodeTypes", CharSet:=CharSet.Ansi)>
    Private Sub GDBARCODE1DREADER_SetBarcodeTypes32(ByVal scanner As IntPtr, ByVal type As Integer)
    End Sub

    <DllImport(BAR1DDLL64, EntryPoint:="GDBARCODE1DREADER_SetBarcodeTypes", CharSet:=CharSet.Ansi)>
    Private Sub GDBARCODE1DREADER_SetBarcodeTypes64(ByVal scanner As IntPtr, ByVal type As Integer)
    End Sub

    <DllImport(BAR1DDLL32, EntryPoint:="GDBARCODE1DREADER_FreeBarScanner", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_FreeBarScanner32(ByVal scanner As IntPtr) As Integer
    End Function

    <DllImport(BAR1DDLL64, EntryPoint:="GDBARCODE1DREADER_FreeBarScanner", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_FreeBarScanner64(ByVal scanner As IntPtr) As Integer
    End Function

    <DllImport(BAR1DDLL32, EntryPoint:="GDBARCODE1DREADER_NewBarScanner", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_NewBarScanner32(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer) As IntPtr
    End Function

    <DllImport(BAR1DDLL64, EntryPoint:="GDBARCODE1DREADER_NewBarScanner", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_NewBarScanner64(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer) As IntPtr
    End Function

    <DllImport(BAR1DDLL32, EntryPoint:="GDBARCODE1DREADER_SetDibSource", CharSet:=CharSet.Ansi)>
    Private Sub GDBARCODE1DREADER_SetDibSource32(ByVal scanner As IntPtr, ByVal data As IntPtr, ByVal stride As Integer, ByVal width As Integer, ByVal height As Integer, ByVal photometric As Integer, ByVal resX As Single, ByVal resY As Single)
    End Sub

    <DllImport(BAR1DDLL64, EntryPoint:="GDBARCODE1DREADER_SetDibSource", CharSet:=CharSet.Ansi)>
    Private Sub GDBARCODE1DREADER_SetDibSource64(ByVal scanner As IntPtr, ByVal data As IntPtr, ByVal stride As Integer, ByVal width As Integer, ByVal height As Integer, ByVal photometric As Integer, ByVal resX As Single, ByVal resY As Single)
    End Sub

    <DllImport(BAR1DDLL32, EntryPoint:="GDBARCODE1DREADER_GetVersion", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_GetVersion32() As Integer
    End Function

    <DllImport(BAR1DDLL64, EntryPoint:="GDBARCODE1DREADER_GetVersion", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_GetVersion64() As Integer
    End Function

    <DllImport(BAR1DDLL32, EntryPoint:="GDBARCODE1DREADER_GetBarcodeCount", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_GetBarcodeCount32(ByVal scanner As IntPtr) As Byte
    End Function

    <DllImport(BAR1DDLL64, EntryPoint:="GDBARCODE1DREADER_GetBarcodeCount", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_GetBarcodeCount64(ByVal scanner As IntPtr) As Byte
    End Function

    <DllImport(BAR1DDLL32, EntryPoint:="GDBARCODE1DREADER_GetCorruptedBarcodeCount", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_GetCorruptedBarcodeCount32(ByVal scanner As IntPtr) As Integer
    End Function

    <DllImport(BAR1DDLL64, EntryPoint:="GDBARCODE1DREADER_GetCorruptedBarcodeCount", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_GetCorruptedBarcodeCount64(ByVal scanner As IntPtr) As Integer
    End Function

    <DllImport(BAR1DDLL32, EntryPoint:="GDBARCODE1DREADER_SetPerformance", CharSet:=CharSet.Ansi)>
    Private Sub GDBARCODE1DREADER_SetPerformance32(ByVal scanner As IntPtr, ByVal mode As Barcode1DReaderScanMode)
    End Sub

    <DllImport(BAR1DDLL64, EntryPoint:="GDBARCODE1DREADER_SetPerformance", CharSet:=CharSet.Ansi)>
    Private Sub GDBARCODE1DREADER_SetPerformance64(ByVal scanner As IntPtr, ByVal mode As Barcode1DReaderScanMode)
    End Sub

    <DllImport(BAR1DDLL32, EntryPoint:="GDBARCODE1DREADER_GetBarcodeType", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_GetBarcodeType32(ByVal barcode As IntPtr) As Integer
    End Function

    <DllImport(BAR1DDLL64, EntryPoint:="GDBARCODE1DREADER_GetBarcodeType", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_GetBarcodeType64(ByVal barcode As IntPtr) As Integer
    End Function

    <DllImport(BAR1DDLL32, EntryPoint:="GDBARCODE1DREADER_GetSkewAngle", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_GetSkewAngle32(ByVal barcode As IntPtr) As Double
    End Function

    <DllImport(BAR1DDLL64, EntryPoint:="GDBARCODE1DREADER_GetSkewAngle", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_GetSkewAngle64(ByVal barcode As IntPtr) As Double
    End Function

    <DllImport(BAR1DDLL32, EntryPoint:="GDBARCODE1DREADER_HasCheckSum", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_HasCheckSum32(ByVal barcode As IntPtr) As Integer
    End Function

    <DllImport(BAR1DDLL64, EntryPoint:="GDBARCODE1DREADER_HasCheckSum", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_HasCheckSum64(ByVal barcode As IntPtr) As Integer
    End Function

    <DllImport(BAR1DDLL32, EntryPoint:="GDBARCODE1DREADER_GetBarcodeValue", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_GetBarcodeValue32(ByVal barcode As IntPtr) As IntPtr
    End Function

    <DllImport(BAR1DDLL64, EntryPoint:="GDBARCODE1DREADER_GetBarcodeValue", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_GetBarcodeValue64(ByVal barcode As IntPtr) As IntPtr
    End Function

    <DllImport(BAR1DDLL32, EntryPoint:="GDBARCODE1DREADER_GetBarcodeX1", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_GetBarcodeX132(ByVal barcode As IntPtr) As Integer
    End Function

    <DllImport(BAR1DDLL64, EntryPoint:="GDBARCODE1DREADER_GetBarcodeX1", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_GetBarcodeX164(ByVal barcode As IntPtr) As Integer
    End Function

    <DllImport(BAR1DDLL32, EntryPoint:="GDBARCODE1DREADER_GetBarcodeX2", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_GetBarcodeX232(ByVal barcode As IntPtr) As Integer
    End Function

    <DllImport(BAR1DDLL64, EntryPoint:="GDBARCODE1DREADER_GetBarcodeX2", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_GetBarcodeX264(ByVal barcode As IntPtr) As Integer
    End Function

    <DllImport(BAR1DDLL32, EntryPoint:="GDBARCODE1DREADER_GetBarcodeX3", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_GetBarcodeX332(ByVal barcode As IntPtr) As Integer
    End Function

    <DllImport(BAR1DDLL64, EntryPoint:="GDBARCODE1DREADER_GetBarcodeX3", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_GetBarcodeX364(ByVal barcode As IntPtr) As Integer
    End Function

    <DllImport(BAR1DDLL32, EntryPoint:="GDBARCODE1DREADER_GetBarcodeX4", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_GetBarcodeX432(ByVal barcode As IntPtr) As Integer
    End Function

    <DllImport(BAR1DDLL64, EntryPoint:="GDBARCODE1DREADER_GetBarcodeX4", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_GetBarcodeX464(ByVal barcode As IntPtr) As Integer
    End Function

    <DllImport(BAR1DDLL32, EntryPoint:="GDBARCODE1DREADER_GetBarcodeY1", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_GetBarcodeY132(ByVal barcode As IntPtr) As Integer
    End Function

    <DllImport(BAR1DDLL64, EntryPoint:="GDBARCODE1DREADER_GetBarcodeY1", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_GetBarcodeY164(ByVal barcode As IntPtr) As Integer
    End Function

    <DllImport(BAR1DDLL32, EntryPoint:="GDBARCODE1DREADER_GetBarcodeY2", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_GetBarcodeY232(ByVal barcode As IntPtr) As Integer
    End Function

    <DllImport(BAR1DDLL64, EntryPoint:="GDBARCODE1DREADER_GetBarcodeY2", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_GetBarcodeY264(ByVal barcode As IntPtr) As Integer
    End Function

    <DllImport(BAR1DDLL32, EntryPoint:="GDBARCODE1DREADER_GetBarcodeY3", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_GetBarcodeY332(ByVal barcode As IntPtr) As Integer
    End Function

    <DllImport(BAR1DDLL64, EntryPoint:="GDBARCODE1DREADER_GetBarcodeY3", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_GetBarcodeY364(ByVal barcode As IntPtr) As Integer
    End Function

    <DllImport(BAR1DDLL32, EntryPoint:="GDBARCODE1DREADER_GetBarcodeY4", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_GetBarcodeY432(ByVal barcode As IntPtr) As Integer
    End Function

    <DllImport(BAR1DDLL64, EntryPoint:="GDBARCODE1DREADER_GetBarcodeY4", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_GetBarcodeY464(ByVal barcode As IntPtr) As Integer
    End Function

    <DllImport(BAR1DDLL32, EntryPoint:="GDBARCODE1DREADER_GetBarcode", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_GetBarcode32(ByVal scanner As IntPtr, ByVal index As Integer) As IntPtr
    End Function

    <DllImport(BAR1DDLL64, EntryPoint:="GDBARCODE1DREADER_GetBarcode", CharSet:=CharSet.Ansi)>
    Private Function GDBARCODE1DREADER_GetBarcode64(ByVal scanner As IntPtr, ByVal index As Integer) As IntPtr
    End Function

#End Region

#End Region

#Region "Declaration API"

    Private GD1DBCREADER_ENABLED As Boolean = False

    Private Function GetPluginFile() As String
        If IntPtr.Size = 4 Then
            Return BAR1DDLL32
        End If
        Return BAR1DDLL64
    End Function

    Friend Function GDBARCODE1DREADER_ScanBar(ByVal scanner As IntPtr, ByVal traceMode As Integer) As Integer
        If IntPtr.Size = 4 Then
            Return GDBARCODE1DREADER_ScanBar32(scanner, traceMode)
        End If
        Return GDBARCODE1DREADER_ScanBar64(scanner, traceMode)
    End Function

    Friend Sub GDBARCODE1DREADER_SetBarcodeTypes(ByVal scanner As IntPtr, ByVal type As Integer)
        If IntPtr.Size = 4 Then
            GDBARCODE1DREADER_SetBarcodeTypes32(scanner, type)
            Exit Sub
        End If
        GDBARCODE1DREADER_SetBarcodeTypes64(scanner, type)
    End Sub

    Friend Function GDBARCODE1DREADER_FreeBarScanner(ByVal scanner As IntPtr) As Integer
        If IntPtr.Size = 4 Then
            Return GDBARCODE1DREADER_FreeBarScanner32(scanner)
        End If
        Return GDBARCODE1DREADER_FreeBarScanner64(scanner)
    End Function

    Friend Function GDBARCODE1DREADER_NewBarScanner(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer) As IntPtr
        If IntPtr.Size = 4 Then
            Return GDBARCODE1DREADER_NewBarScanner32(p1, p2, p3)
        End If
        Return GDBARCODE1DREADER_NewBarScanner64(p1, p2, p3)
    End Function

    Friend Sub GDBARCODE1DREADER_SetDibSource(ByVal scanner As IntPtr, ByVal data As IntPtr, ByVal stride As Integer, ByVal width As Integer, ByVal height As Integer, ByVal photometric As Integer, ByVal resX As Single, ByVal resY As Single)
        If IntPtr.Size = 4 Then
            GDBARCODE1DREADER_SetDibSource32(scanner, data, stride, width, height, photometric, resX, resY)
            Exit Sub
        End If
        GDBARCODE1DREADER_SetDibSource64(scanner, data, stride, width, height, photometric, resX, resY)
    End Sub

    Friend Function GDBARCODE1DREADER_GetVersion() As Integer
        If IntPtr.Size = 4 Then
            Return GDBARCODE1DREADER_GetVersion32()
        End If
        Return GDBARCODE1DREADER_GetVersion64()
    End Function

    Friend Function GDBARCODE1DREADER_GetBarcodeCount(ByVal scanner As IntPtr) As Byte
        If IntPtr.Size = 4 Then
            Return GDBARCODE1DREADER_GetBarcodeCount32(scanner)
        End If
        Return GDBARCODE1DREADER_GetBarcodeCount64(scanner)
    End Function

    Friend Function GDBARCODE1DREADER_GetCorruptedBarcodeCount(ByVal scanner As IntPtr) As Integer
        If IntPtr.Size = 4 Then
            Return GDBARCODE1DREADER_GetCorruptedBarcodeCount32(scanner)
        End If
        Return GDBARCODE1DREADER_GetCorruptedBarcodeCount64(scanner)
    End Function

    Friend Sub GDBARCODE1DREADER_SetPerformance(ByVal scanner As IntPtr, ByVal mode As Barcode1DReaderScanMode)
        If IntPtr.Size = 4 Then
            GDBARCODE1DREADER_SetPerformance32(scanner, mode)
            Exit Sub
        End If
        GDBARCODE1DREADER_SetPerformance64(scanner, mode)
    End Sub

    Friend Function GDBARCODE1DREADER_GetBarcodeType(ByVal barcode As IntPtr) As Integer
        If IntPtr.Size = 4 Then
            Return GDBARCODE1DREADER_GetBarcodeType32(barcode)
        End If
        Return GDBARCODE1DREADER_GetBarcodeType64(barcode)
    End Function

    Friend Function GDBARCODE1DREADER_GetSkewAngle(ByVal barcode As IntPtr) As Double
        If IntPtr.Size = 4 Then
            Return GDBARCODE1DREADER_GetSkewAngle32(barcode)
        End If
        Return GDBARCODE1DREADER_GetSkewAngle64(barcode)
    End Function

    Friend Function GDBARCODE1DREADER_HasCheckSum(ByVal barcode As IntPtr) As Integer
        If IntPtr.Size = 4 Then
            Return GDBARCODE1DREADER_HasCheckSum32(barcode)
        End If
        Return GDBARCODE1DREADER_HasCheckSum64(barcode)
    End Function

    Friend Function GDBARCODE1DREADER_GetBarcodeValue(ByVal barcode As IntPtr) As IntPtr
        If IntPtr.Size = 4 Then
            Return GDBARCODE1DREADER_GetBarcodeValue32(barcode)
        End If
        Return GDBARCODE1DREADER_GetBarcodeValue64(barcode)
    End Function

    Friend Function GDBARCODE1DREADER_GetBarcodeX1(ByVal barcode As IntPtr) As Integer
        If IntPtr.Size = 4 Then
            Return GDBARCODE1DREADER_GetBarcodeX132(barcode)
        End If
        Return GDBARCODE1DREADER_GetBarcodeX164(barcode)
    End Function

    Friend Function GDBARCODE1DREADER_GetBarcodeX2(ByVal barcode As IntPtr) As Integer
        If IntPtr.Size = 4 Then
            Return GDBARCODE1DREADER_GetBarcodeX232(barcode)
        End If
        Return GDBARCODE1DREADER_GetBarcodeX264(barcode)
    End Function

    Friend Function GDBARCODE1DREADER_GetBarcodeX3(ByVal barcode As IntPtr) As Integer
        If IntPtr.Size = 4 Then
            Return GDBARCODE1DREADER_GetBarcodeX332(barcode)
        End If
        Return GDBARCODE1DREADER_GetBarcodeX364(barcode)
    End Function

    Friend Function GDBARCODE1DREADER_GetBarcodeX4(ByVal barcode As IntPtr) As Integer
        If IntPtr.Size = 4 Then
            Return GDBARCODE1DREADER_GetBarcodeX432(barcode)
        End If
        Return GDBARCODE1DREADER_GetBarcodeX464(barcode)
    End Function

    Friend Function GDBARCODE1DREADER_GetBarcodeY1(ByVal barcode As IntPtr) As Integer
        If IntPtr.Size = 4 Then
            Return GDBARCODE1DREADER_GetBarcodeY132(barcode)
        End If
        Return GDBARCODE1DREADER_GetBarcodeY164(barcode)
    End Function

    Friend Function GDBARCODE1DREADER_GetBarcodeY2(ByVal barcode As IntPtr) As Integer
        If IntPtr.Size = 4 Then
            Return GDBARCODE1DREADER_GetBarcodeY232(barcode)
        End If
        Return GDBARCODE1DREADER_GetBarcodeY264(barcode)
    End Function

    Friend Function GDBARCODE1DREADER_GetBarcodeY3(ByVal barcode As IntPtr) As Integer
        If IntPtr.Size = 4 Then
            Return GDBARCODE1DREADER_GetBarcodeY332(barcode)
        End If
        Return GDBARCODE1DREADER_GetBarcodeY364(barcode)
    End Function

    Friend Function GDBARCODE1DREADER_GetBarcodeY4(ByVal barcode As IntPtr) As Integer
        If IntPtr.Size = 4 Then
            Return GDBARCODE1DREADER_GetBarcodeY432(barcode)
        End If
        Return GDBARCODE1DREADER_GetBarcodeY464(barcode)
    End Function

    Friend Function GDBARCODE1DREADER_GetBarcode(ByVal scanner As IntPtr, ByVal index As Integer) As IntPtr
        If IntPtr.Size = 4 Then
            Return GDBARCODE1DREADER_GetBarcode32(scanner, index)
        End If
        Return GDBARCODE1DREADER_GetBarcode64(scanner, index)
    End Function

    Friend Function EnableBarcode1dReader(Optional ByVal TryLoadLib As Boolean = True) As Boolean

        Dim hasError As Boolean = False
        Dim sError As String = ""

        If Not GD1DBCREADER_ENABLED Then
            Try
                Dim VERSION As Double = GDBARCODE1DREADER_GetVersion()
                If VERSION = GDBARCODE1DREADER_GetVersion() Then
                    GD1DBCREADER_ENABLED = True
                Else
                    hasError = True
                    sError = "The version of " & GetPluginFile() & " is invalid. Please update the following dll to latest version: " & modHelper.getModulePath(GetPluginFile())
                End If
            Catch
                If TryLoadLib Then
                    LoadLibrary(modHelper.getAssemblyPath() & "\" & GetPluginFile())
                    Return EnableBarcode1dReader(False)
                End If
                hasError = True
                sError = "Can not find " & GetPluginFile() & ". Please, copy last version of this dll into your application directory at: " & modHelper.getAssemblyPath()
            End Try
            If hasError Then Throw New Exception(sError)
        End If

        Return GD1DBCREADER_ENABLED

    End Function

#End Region

End Module
End Namespace
