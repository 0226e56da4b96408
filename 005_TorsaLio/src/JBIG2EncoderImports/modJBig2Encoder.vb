' Wraps a native JBIG2 encoder that ships as separate 32-bit and 64-bit DLLs, and picks the
' matching export on each call from the process pointer size. Before encoding, EnableJbig2Encoder
' checks the version the DLL reports, loading the DLL explicitly from the assembly folder if the
' first call fails, and caches success in JBIG2ENCODER_ENABLED. JBIG2ENCODER_SaveAsJB2 takes a
' bitmap's pixel pointer, geometry and resolution from the bitmap manager and passes them to the
' one-shot raw-to-JBIG2 export, which writes a file. JBIG2ENCODER_SaveAsByteArray reuses that path
' through a temporary file and reads the result back into a byte array.
Imports TorsaLio.WinApiInvokes
Imports TorsaLio.Globals
Imports System.Runtime.InteropServices

Namespace JBIG2EncoderImports
Friend Module modJBig2Encoder

    ''' <summary>
    ''' Compared against the integer the DLL reports from GetVersion, and only an exact match
    ''' enables the encoder.
    ''' </summary>
    Private Const JBIG2ENCODER_VERSION As Double = 104
    ''' <summary>
    ''' Passed as the last argument of the raw encode call made from JBIG2ENCODER_SaveAsJB2.
    ''' </summary>
    Friend Const JBIG2ENCODER_LIC As Integer = 15874528


    ''' <summary>
    ''' Both DllImport sets bind by bare file name, so Windows resolves them through its normal DLL
    ''' search unless a module with that name is already loaded. The LoadLibrary retry in
    ''' EnableJbig2Encoder relies on that.
    ''' </summary>
    Private Const JB2ENCDLL64 As String = "TorreZo.NET.9.jbig2.encoder.64.dll"
    Private Const JB2ENCDLL32 As String = "TorreZo.NET.9.jbig2.encoder.dll"
    ''' <summary>
    ''' Cached result of the version check; once True, EnableJbig2Encoder skips the native call for
    ''' the rest of the process.
    ''' </summary>
    Private JBIG2ENCODER_ENABLED As Boolean = False


    'JBIG2ENCODER_GetVersion
    <DllImport(JB2ENCDLL32, EntryPoint:="JBIG2ENCODER_GetVersion", CharSet:=CharSet.Ansi)>
    Private Function JBIG2ENCODER_GetVersion32() As Integer
    End Function
    <DllImport(JB2ENCDLL64, EntryPoint:="JBIG2ENCODER_GetVersion", CharSet:=CharSet.Ansi)>
    Private Function JBIG2ENCODER_GetVersion64() As Integer
    End Function

    'JBIG2ENCODER_RAW2JBG2
    <DllImport(JB2ENCDLL32, EntryPoint:="JBIG2ENCODER_RAW2JBG2", CharSet:=CharSet.Ansi)>
    Private Function JBIG2ENCODER_RAW2JBG232(ByVal data As IntPtr,
                                             ByVal width As Integer, ByVal height As Integer, ByVal stride As Integer,
                                             ByVal xres As Double, ByVal yres As Double, ByVal fileout As String,
                                             ByVal output_threshold As String, ByVal pdfmode As Integer, ByVal symbol_mode As Integer,
                                             ByVal duplicate_line_removal As Integer, ByVal LicCode As Integer) As Integer
    End Function
    ''' <summary>
    ''' fileout and output_threshold are marshaled as ANSI strings here, while NewImage passes its
    ''' path as UTF-16.
    ''' </summary>
    <DllImport(JB2ENCDLL64, EntryPoint:="JBIG2ENCODER_RAW2JBG2", CharSet:=CharSet.Ansi)>
    Private Function JBIG2ENCODER_RAW2JBG264(ByVal data As IntPtr,
                                             ByVal width As Integer, ByVal height As Integer, ByVal stride As Integer,
                                             ByVal xres As Double, ByVal yres As Double, ByVal fileout As String,
                                             ByVal output_threshold As String, ByVal pdfmode As Integer, ByVal symbol_mode As Integer,
                                             ByVal duplicate_line_removal As Integer, ByVal LicCode As Integer) As Integer
    End Function

    'JBIG2ENCODER_NewImage
    <DllImport(JB2ENCDLL32, EntryPoint:="JBIG2ENCODER_NewImage", CharSet:=CharSet.Unicode)>
    Private Function JBIG2ENCODER_NewImage32(ByVal lic As Integer, ByVal FilePath As String, ByVal refine_level As Integer) As IntPtr
    End Function
    ''' <summary>
    ''' The returned IntPtr is the jb2img handle that AppendPage and EndImage take as their first
    ''' argument.
    ''' </summary>
    <DllImport(JB2ENCDLL64, EntryPoint:="JBIG2ENCODER_NewImage", CharSet:=CharSet.Unicode)>
    Private Function JBIG2ENCODER_NewImage64(ByVal lic As Integer, ByVal FilePath As String, ByVal refine_level As Integer) As IntPtr
    End Function

    'JBIG2ENCODER_AppendPage
    <DllImport(JB2ENCDLL32, EntryPoint:="JBIG2ENCODER_AppendPage", CharSet:=CharSet.Unicode)>
    Private Function JBIG2ENCODER_AppendPage32(ByVal jb2img As IntPtr, ByVal data As IntPtr,
                                               ByVal width As Integer, ByVal height As Integer, ByVal stride As Integer,
                                               ByVal xres As Double, ByVal yres As Double) As Integer
    End Function
    <DllImport(JB2ENCDLL64, EntryPoint:="JBIG2ENCODER_AppendPage", CharSet:=CharSet.Unicode)>
    Private Function JBIG2ENCODER_AppendPage64(ByVal jb2img As IntPtr, ByVal data As IntPtr,
                                               ByVal width As Integer, ByVal height As Integer, ByVal stride As Integer,
                                               ByVal xres As Double, ByVal yres As Double) As Integer
    End Function

    'JBIG2ENCODER_EndImage
    <DllImport(JB2ENCDLL32, EntryPoint:="JBIG2ENCODER_EndImage", CharSet:=CharSet.Unicode)>
    Private Function JBIG2ENCODER_EndImage32(ByVal jb2img As IntPtr) As Integer
    End Function
    <DllImport(JB2ENCDLL64, EntryPoint:="JBIG2ENCODER_EndImage", CharSet:=CharSet.Unicode)>
    Private Function JBIG2ENCODER_EndImage64(ByVal jb2img As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' IntPtr.Size is 4 in a 32-bit process and 8 in a 64-bit one, and a process can load only a
    ''' DLL of its own bitness, so every wrapper below branches the same way.
    ''' </summary>
    Private Function GetPluginFile() As String
        If IntPtr.Size = 4 Then Return JB2ENCDLL32
        Return JB2ENCDLL64
    End Function

    ''' <summary>
    ''' Each Friend wrapper hides the bitness split and forwards its arguments unchanged to the
    ''' 32-bit or 64-bit import.
    ''' </summary>
    Friend Function JBIG2ENCODER_GetVersion() As Integer
        If IntPtr.Size = 4 Then Return JBIG2ENCODER_GetVersion32()
        Return JBIG2ENCODER_GetVersion64()
    End Function
    Friend Function JBIG2ENCODER_RAW2JBG2(ByVal data As IntPtr,
                                             ByVal width As Integer, ByVal height As Integer, ByVal stride As Integer,
                                             ByVal xres As Double, ByVal yres As Double, ByVal fileout As String,
                                             ByVal output_threshold As String, ByVal pdfmode As Integer, ByVal symbol_mode As Integer,
                                             ByVal duplicate_line_removal As Integer, ByVal LicCode As Integer) As Integer
        If IntPtr.Size = 4 Then Return JBIG2ENCODER_RAW2JBG232(data, width, height, stride, xres, yres, fileout, output_threshold, pdfmode, symbol_mode, duplicate_line_removal, LicCode)
        Return JBIG2ENCODER_RAW2JBG264(data, width, height, stride, xres, yres, fileout, output_threshold, pdfmode, symbol_mode, duplicate_line_removal, LicCode)
    End Function
    Friend Function JBIG2ENCODER_NewImage(ByVal lic As Integer, ByVal FilePath As String, ByVal refine_level As Integer) As IntPtr
        If IntPtr.Size = 4 Then Return JBIG2ENCODER_NewImage32(lic, FilePath, refine_level)
        Return JBIG2ENCODER_NewImage64(lic, FilePath, refine_level)
    End Function
    Friend Function JBIG2ENCODER_AppendPage(ByVal jb2img As IntPtr, ByVal data As IntPtr,
                                               ByVal width As Integer, ByVal height As Integer, ByVal stride As Integer,
                                               ByVal xres As Double, ByVal yres As Double) As Integer
        If IntPtr.Size = 4 Then Return JBIG2ENCODER_AppendPage32(jb2img, data, width, height, stride, xres, yres)
        Return JBIG2ENCODER_AppendPage64(jb2img, data, width, height, stride, xres, yres)
    End Function
    Friend Function JBIG2ENCODER_EndImage(ByVal jb2img As IntPtr) As Integer
        If IntPtr.Size = 4 Then Return JBIG2ENCODER_EndImage32(jb2img)
        Return JBIG2ENCODER_EndImage64(jb2img)
    End Function


    ''' <summary>
    ''' Returns True or throws. A version mismatch throws with the DLL's module path, and a failed
    ''' native call, such as DllNotFoundException, triggers one explicit load from the assembly
    ''' folder before a not-found message is thrown.
    ''' </summary>
    Private Function EnableJbig2Encoder(Optional TryLoadLib As Boolean = True) As Boolean
        Dim ThrowError As Boolean = False
        Dim ThrowErrorDesc As String = ""
        If Not JBIG2ENCODER_ENABLED Then
            Try
                ' The Integer result widens to Double for the comparison: a DLL reporting 104
                ' enables the encoder, and one reporting 103 raises the update message.
                Dim BuildVersion As Double = modJBig2Encoder.JBIG2ENCODER_GetVersion()
                If BuildVersion = JBIG2ENCODER_VERSION Then
                    JBIG2ENCODER_ENABLED = True
                Else
                    ThrowError = True
                    ThrowErrorDesc = "The version of " & GetPluginFile() & " is invalid. Please update the following dll to latest version: " & modHelper.getModulePath(GetPluginFile())
                End If
            Catch
                If TryLoadLib Then
                    ' Loading by full path puts the module into the process, so the retry's
                    ' by-name P/Invoke binds to it. LoadLibrary's return value is ignored, and
                    ' passing False stops further recursion.
                    modWinapi.LoadLibrary(modHelper.getAssemblyPath() & "\" & GetPluginFile())
                    Return EnableJbig2Encoder(False)
                End If
                ThrowError = True
                ThrowErrorDesc = "Can not find " & GetPluginFile() & ". Please, copy last version of this dll into your application directory at: " & modHelper.getAssemblyPath()
            End Try
            If ThrowError Then
                ' Thrown outside the Try block, so the Catch above cannot swallow it.
                Throw New Exception(ThrowErrorDesc)
            End If
        End If
        Return JBIG2ENCODER_ENABLED
    End Function
    Friend Function JBIG2ENCODER_SaveAsJB2(ImageID As Integer,
                                           DestFile As String,
                                           PDFMode As Boolean,
                                           SymboleMode As Boolean,
                                           DuplicateLineRemoval As Boolean) As TorreZoStatus

        ' Starts as OK, so a zero result from the encoder falls through to the end without an
        ' explicit return.
        JBIG2ENCODER_SaveAsJB2 = TorreZoStatus.OK

        If modJBig2Encoder.EnableJbig2Encoder(True) Then
            If modUnlock.CheckLicenseJbig2(True) Then

                Dim data As IntPtr
                Dim bmptmp, bmpHeight, bmpStride, bmpWidth As Integer
                Dim resX, resY As Single

                TorreZoBitmapManager.GetImageStride(ImageID, bmpStride)
                TorreZoBitmapManager.GetWidth(ImageID, bmpWidth)
                TorreZoBitmapManager.GetHeight(ImageID, bmpHeight)
                ' data is a raw pointer into the bitmap's pixel buffer, and the native call reads
                ' it using width, height and stride, so the buffer must stay valid until the call
                ' returns.
                TorreZoBitmapManager.GetScan0(ImageID, data, True)
                TorreZoBitmapManager.GetHorizontalResolution(ImageID, resX)
                TorreZoBitmapManager.GetVerticalResolution(ImageID, resY)

                ' The Single resolutions widen to Double, an empty string goes in as
                ' output_threshold, and IIf turns each Boolean into 1 or 0. For example, PDFMode
                ' True with the other two False sends 1, 0, 0.
                bmptmp = modJBig2Encoder.JBIG2ENCODER_RAW2JBG2(data, bmpWidth, bmpHeight, bmpStride, resX, resY, DestFile, "",
                                                               CInt(IIf(PDFMode, 1, 0)),
                                                               CInt(IIf(SymboleMode, 1, 0)),
                                                               CInt(IIf(DuplicateLineRemoval, 1, 0)),
                                                               modJBig2Encoder.JBIG2ENCODER_LIC)

                ' Any nonzero native result is reported as GenericError, and the native code
                ' itself is dropped.
                If bmptmp <> 0 Then
                    Return TorreZoStatus.GenericError
                End If
            End If
        Else
            Return TorreZoStatus.InvalidLicense
        End If
    End Function


    Friend Function JBIG2ENCODER_SaveAsByteArray(ImageID As Integer,
                                                 ByRef bBmpBits() As Byte,
                                                 PDFMode As Boolean,
                                                 SymboleMode As Boolean,
                                                 DuplicateLineRemoval As Boolean) As TorreZoStatus

        ' The encoder writes only to a file, so the byte-array form goes through a temporary file.
        Dim tmpFile As String = modHelper.GetNewTmpFile(True)
        JBIG2ENCODER_SaveAsByteArray = JBIG2ENCODER_SaveAsJB2(ImageID, tmpFile, PDFMode, SymboleMode, DuplicateLineRemoval)

        If JBIG2ENCODER_SaveAsByteArray = TorreZoStatus.OK Then
            ' An OK status with no file on disk is treated as GenericError; bBmpBits is assigned
            ' only through FileToByte.
            If IO.File.Exists(tmpFile) Then
                JBIG2ENCODER_SaveAsByteArray = modHelper.FileToByte(tmpFile, bBmpBits)
                ' Deletion is best effort: a failure leaves the temporary file behind but keeps
                ' the status returned by FileToByte.
                Try : IO.File.Delete(tmpFile) : Catch : End Try
            Else
                JBIG2ENCODER_SaveAsByteArray = TorreZoStatus.GenericError
            End If
        End If

    End Function

End Module
End Namespace
