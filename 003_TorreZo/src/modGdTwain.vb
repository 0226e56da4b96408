''' <summary>
''' Exposes a native TWAIN scanning DLL to the rest of the program as Declare and DllImport entry
''' points, together with a one-time guard that checks the DLL can be loaded and is new enough.
''' EnableGdTWAIN calls GDTWAIN_GetVersion, latches a module-private flag on success and throws
''' otherwise. Many entry points take no arguments and return values left by an earlier native call,
''' such as loaded capability values, details of the last raw transfer, result codes and barcode
''' results, so the native side holds state between calls and their order matters. Strings go out as
''' ANSI except in the two custom-data file functions, which use Unicode.
''' </summary>
Friend Module modGdTwain

#Region "GdTwain Enums"
    ''' <summary>
    ''' Used only by the DllImport attribute below; the Declare statements repeat the same file name
    ''' as a literal, so renaming the DLL means changing every one of them.
    ''' </summary>
    Private Const PLUGIN_FILE As String = "GdPicture.NET.twain.gdtwain.dll"
    ''' <summary>
    ''' Lowest version number EnableGdTWAIN accepts from GDTWAIN_GetVersion: a DLL reporting 643 is
    ''' rejected, while 644 or higher enables the module.
    ''' </summary>
    Public Const GDTWAIN_VERSION As Short = 644
    ''' <summary>
    ''' Values 1 to 8 match the TWAIN MSG codes for getting, setting, resetting and querying a
    ''' capability, and fit the Integer Msg argument of GDTWAIN_LoadCapValuesN and
    ''' GDTWAIN_LoadCapValuesS.
    ''' </summary>
    Public Enum TwainMSG As Integer
        MSG_GET = 1
        MSG_GETCURRENT = 2
        MSG_GETDEFAULT = 3
        MSG_GETFIRST = 4
        MSG_GETNEXT = 5
        MSG_SET = 6
        MSG_RESET = 7
        MSG_QUERYSUPPORT = 8
    End Enum


#End Region

#Region "GdTwain Function"

    ''' <summary>
    ''' Declare without a charset modifier marshals strings as ANSI, and the LPStr attributes make
    ''' that explicit for the four identity strings handed to the native side.
    ''' </summary>
    Public Declare Sub GDTWAIN_RegisterApp Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal nMajorNum As Integer, ByVal nMinorNum As Integer, ByVal nLanguage As Integer, ByVal nCountry As Integer, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal sVersion As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal sCompanyName As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal sFamilyName As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal sProductName As String)
    Public Declare Sub GDTWAIN_SetHideUI Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal bHide As Integer)
    Public Declare Sub GDTWAIN_SetModalUI Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal bHide As Integer)
    Public Declare Function GDTWAIN_IsAvailable Lib "GdPicture.NET.twain.gdtwain.dll" () As Integer
    Public Declare Sub GDTWAIN_SetDebugMode Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal bDebugMode As Integer)
    Public Declare Sub GDTWAIN_SetShowUnknownMessages Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal bShowUMsg As Integer)
    Public Declare Sub GDTWAIN_SetShowError Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal nShowError As Integer)
    Public Declare Sub GDTWAIN_Unlock Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal code1 As Double, ByVal code2 As Double, ByVal code3 As Double, ByVal code4 As Double)
    Public Declare Sub GDTWAIN_SetMultiTransfer Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal nMultiTransfer As Integer)
    Public Declare Sub GDTWAIN_AutoSourceClose Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal nAutoSourceC As Integer)
    ''' <summary>
    ''' Takes an IntPtr of the same type GDTWAIN_AcquireNative returns.
    ''' </summary>
    Public Declare Sub GDTWAIN_FreeNative Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal hDib As IntPtr)

    Public Declare Function GDTWAIN_SelectImageSource Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal HANDLE As IntPtr) As Integer
    Public Declare Function GDTWAIN_CloseSourceManager Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal HANDLE As IntPtr) As Integer
    Public Declare Function GDTWAIN_UnloadSourceManager2 Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal HANDLE As IntPtr) As Integer
    Public Declare Function GDTWAIN_CloseSource Lib "GdPicture.NET.twain.gdtwain.dll" () As Integer
    Public Declare Function GDTWAIN_SetIndicators Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal nIndicator As Integer) As Integer
    Public Declare Function GDTWAIN_SetAutoFeed Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal nAutoFeed As Integer) As Integer
    Public Declare Function GDTWAIN_SetAutoScan Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal nAutoFeed As Integer) As Integer
    Public Declare Function GDTWAIN_EnableDuplex Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal nDuplex As Integer) As Integer
    ''' <summary>
    ''' Returns a native handle as IntPtr rather than a managed image, so the caller must convert it
    ''' itself; GDTWAIN_FreeNative accepts the same IntPtr type.
    ''' </summary>
    Public Declare Function GDTWAIN_AcquireNative Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal hwndApp As IntPtr) As IntPtr
    ''' <summary>
    ''' The only entry point bound through DllImport instead of Declare: in a Module the
    ''' empty-bodied function is implicitly Shared, and the runtime replaces its body with the
    ''' native export named by EntryPoint. ExactSpelling stops the runtime from also trying A or W
    ''' suffixed names.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport(PLUGIN_FILE, EntryPoint:="GDTWAIN_OpenDefaultSource2", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi)>
    Public Function GDTWAIN_OpenDefaultSource2(ByVal HANDLE As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' Both arguments are ByRef, so the native side writes the data length and a pointer to the
    ''' data back into the caller's variables; GDTWAIN_SetCustomDSData takes the same pair by value.
    ''' </summary>
    Public Declare Function GDTWAIN_GetCustomDSData Lib "GdPicture.NET.twain.gdtwain.dll" (ByRef length As Integer, ByRef data As IntPtr) As Integer
    Public Declare Function GDTWAIN_SetCustomDSData Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal length As Integer, ByVal data As IntPtr) As Integer
    ''' <summary>
    ''' Declare Unicode with LPWStr sends the path as UTF-16, unlike the ANSI strings elsewhere in
    ''' this module, so characters outside the ANSI code page reach the native side intact.
    ''' </summary>
    Public Declare Unicode Function GDTWAIN_GetCustomDSDataToFile Lib "GdPicture.NET.twain.gdtwain.dll" (<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> ByVal FileDest As String) As Integer
    Public Declare Unicode Function GDTWAIN_SetCustomDSDataFromFile Lib "GdPicture.NET.twain.gdtwain.dll" (<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> ByVal FileSrc As String) As Integer
    Public Declare Function GDTWAIN_OpenSource2 Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal HANDLE As IntPtr, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal sSourceName As String) As Integer

    ''' <summary>
    ''' Resolution, physical size, contrast and brightness cross the boundary as Double, while
    ''' units, pixel type, bit depth and paper size are Integer codes.
    ''' </summary>
    Public Declare Function GDTWAIN_SetCurrentResolution Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal nRes As Double) As Integer
    Public Declare Function GDTWAIN_GetCurrentResolution Lib "GdPicture.NET.twain.gdtwain.dll" () As Double
    Public Declare Function GDTWAIN_GetPhysicalWidth Lib "GdPicture.NET.twain.gdtwain.dll" () As Double
    Public Declare Function GDTWAIN_GetPhysicalHeight Lib "GdPicture.NET.twain.gdtwain.dll" () As Double
    Public Declare Function GDTWAIN_GetCurrentUnits Lib "GdPicture.NET.twain.gdtwain.dll" () As Integer
    Public Declare Function GDTWAIN_SetCurrentUnits Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal nUnits As Integer) As Integer
    Public Declare Function GDTWAIN_GetHideUI Lib "GdPicture.NET.twain.gdtwain.dll" () As Integer
    Public Declare Function GDTWAIN_GetModalUI Lib "GdPicture.NET.twain.gdtwain.dll" () As Integer
    Public Declare Function GDTWAIN_GetPixelType Lib "GdPicture.NET.twain.gdtwain.dll" () As Integer
    Public Declare Function GDTWAIN_SetCurrentPixelType Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal nPixType As Integer) As Integer
    Public Declare Function GDTWAIN_SetBitDepth Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal nBits As Integer) As Integer
    Public Declare Function GDTWAIN_GetBitDepth Lib "GdPicture.NET.twain.gdtwain.dll" () As Integer
    Public Declare Function GDTWAIN_SetImageLayout Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal l As Double, ByVal t As Double, ByVal R As Double, ByVal b As Double) As Integer
    ''' <summary>
    ''' The four ByRef Doubles l, t, R and b are filled by the native side, in the same order
    ''' GDTWAIN_SetImageLayout takes them.
    ''' </summary>
    Public Declare Function GDTWAIN_GetImageLayout Lib "GdPicture.NET.twain.gdtwain.dll" (ByRef l As Double, ByRef t As Double, ByRef R As Double, ByRef b As Double) As Integer
    Public Declare Function GDTWAIN_SetPaperSize Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal nSize As Integer) As Integer
    Public Declare Function GDTWAIN_GetPaperSize Lib "GdPicture.NET.twain.gdtwain.dll" () As Integer
    Public Declare Function GDTWAIN_State Lib "GdPicture.NET.twain.gdtwain.dll" () As Integer
    Public Declare Function GDTWAIN_GetVersion Lib "GdPicture.NET.twain.gdtwain.dll" () As Integer

    Public Declare Function GDTWAIN_SetContrast Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal dCon As Double) As Integer
    Public Declare Function GDTWAIN_GetContrast Lib "GdPicture.NET.twain.gdtwain.dll" () As Double
    Public Declare Function GDTWAIN_SetBrightness Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal dBri As Double) As Integer
    Public Declare Function GDTWAIN_GetBrightness Lib "GdPicture.NET.twain.gdtwain.dll" () As Double
    Public Declare Function GDTWAIN_SetAutoBright Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal nAutoBright As Integer) As Integer
    Public Declare Function GDTWAIN_SourceSetup Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal HANDLE As IntPtr) As Integer
    Public Declare Function GDTWAIN_NegotiateXferCount Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal nXfers As Integer) As Integer
    Public Declare Function GDTWAIN_EndXfer Lib "GdPicture.NET.twain.gdtwain.dll" () As Integer
    Public Declare Function GDTWAIN_AbortAllPendingXfers Lib "GdPicture.NET.twain.gdtwain.dll" () As Integer
    Public Declare Function GDTWAIN_DisableSource Lib "GdPicture.NET.twain.gdtwain.dll" () As Integer
    ''' <summary>
    ''' Source names come back as raw IntPtr pointers that callers convert to strings themselves;
    ''' GetFirstSourceName and GetNextSourceName take no arguments, so enumeration relies on the
    ''' native side keeping its position between calls.
    ''' </summary>
    Public Declare Function GDTWAIN_GetFirstSourceName Lib "GdPicture.NET.twain.gdtwain.dll" () As IntPtr
    Public Declare Function GDTWAIN_GetNextSourceName Lib "GdPicture.NET.twain.gdtwain.dll" () As IntPtr
    Public Declare Function GDTWAIN_GetDefaultSourceName Lib "GdPicture.NET.twain.gdtwain.dll" () As IntPtr
    Public Declare Function GDTWAIN_GetCurrentSourceName Lib "GdPicture.NET.twain.gdtwain.dll" () As IntPtr
    Public Declare Function GDTWAIN_LoadSourceManager Lib "GdPicture.NET.twain.gdtwain.dll" () As Integer
    Public Declare Function GDTWAIN_OpenSourceManager Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal HANDLE As IntPtr) As Integer
    Public Declare Function GDTWAIN_GetDuplexMode Lib "GdPicture.NET.twain.gdtwain.dll" () As Integer
    Public Declare Function GDTWAIN_AutomaticBorderDetection Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal nAuto As Integer) As Integer
    Public Declare Function GDTWAIN_AutomaticDeskew Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal nAuto As Integer) As Integer
    Public Declare Function GDTWAIN_AutomaticRotate Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal nAuto As Integer) As Integer

    ' Capabilities Support routines
    Public Declare Function GDTWAIN_LoadCapValuesN Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal nCap As Integer, ByVal Msg As Integer) As Integer
    ''' <summary>
    ''' The getters below take no capability argument, so they read whatever the latest
    ''' GDTWAIN_LoadCapValuesN, LoadCapValuesRangeN or LoadCapValuesS call left on the native side;
    ''' calling them before a load, or after loading a different capability, returns values for that
    ''' other state.
    ''' </summary>
    Public Declare Function GDTWAIN_LoadCapValuesRangeN Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal nCap As Integer) As Integer
    Public Declare Function GDTWAIN_LoadCapValuesS Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal nCap As Integer, ByVal Msg As Integer) As Integer
    Public Declare Function GDTWAIN_GetCapValueFromIdx Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal nIdx As Integer) As Double
    Public Declare Function GDTWAIN_GetLastMaxCapValueRange Lib "GdPicture.NET.twain.gdtwain.dll" () As Double
    Public Declare Function GDTWAIN_GetLastMinCapValueRange Lib "GdPicture.NET.twain.gdtwain.dll" () As Double
    Public Declare Function GDTWAIN_GetLastStepCapValueRange Lib "GdPicture.NET.twain.gdtwain.dll" () As Double
    ''' <summary>
    ''' String form of GDTWAIN_GetCapValueFromIdx, returning a pointer the caller must convert.
    ''' </summary>
    Public Declare Function GDTWAIN_GetCapValueFromIdxS Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal nIdx As Integer) As IntPtr
    Public Declare Function GDTWAIN_GetLastCapValueCurrent Lib "GdPicture.NET.twain.gdtwain.dll" () As Double
    Public Declare Function GDTWAIN_GetLastCapValueCurrentS Lib "GdPicture.NET.twain.gdtwain.dll" () As IntPtr
    ' Error Handling
    Public Declare Function GDTWAIN_GetLastConditionCode Lib "GdPicture.NET.twain.gdtwain.dll" () As Integer
    ''' <summary>
    ''' Like the condition code, this takes no arguments and reports on a previous native operation,
    ''' so it is read right after the call it concerns.
    ''' </summary>
    Public Declare Function GDTWAIN_GetLastResultCode Lib "GdPicture.NET.twain.gdtwain.dll" () As Integer
    Public Declare Function GDTWAIN_ResetImageLayout Lib "GdPicture.NET.twain.gdtwain.dll" () As Integer
    Public Declare Function GDTWAIN_GetCapItemType Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal nCap As Integer) As Integer
    Public Declare Function GDTWAIN_SetCapOneValue Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal Cap As Integer, ByVal ItemType As Integer, ByVal ItemVal As Integer) As Integer
    ''' <summary>
    ''' String variant of GDTWAIN_SetCapOneValue, sending ItemVal as an ANSI string.
    ''' </summary>
    Public Declare Function GDTWAIN_SetCapOneValueS Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal Cap As Integer, ByVal ItemType As Integer, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal ItemVal As String) As Integer
    Public Declare Function GDTWAIN_Reset Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal Cap As Integer) As Integer
    Public Declare Function GDTWAIN_ToFix32 Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal d As Double) As Integer
    Public Declare Function GDTWAIN_UserClosedSource Lib "GdPicture.NET.twain.gdtwain.dll" () As Integer
    Public Declare Function GDTWAIN_XferFail Lib "GdPicture.NET.twain.gdtwain.dll" () As Integer
    Public Declare Function GDTWAIN_StartLog Lib "GdPicture.NET.twain.gdtwain.dll" (<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal sFileLog As String) As Integer
    Public Declare Sub GDTWAIN_StopLog Lib "GdPicture.NET.twain.gdtwain.dll" ()
    ''' <summary>
    ''' The LastRAW getters take no arguments and describe the image from the latest transfer, so
    ''' they are read before the next acquisition.
    ''' </summary>
    Public Declare Function GDTWAIN_LastDibIsRAW Lib "GdPicture.NET.twain.gdtwain.dll" () As Integer
    Public Declare Function GDTWAIN_LastRAWHeight Lib "GdPicture.NET.twain.gdtwain.dll" () As Integer
    Public Declare Function GDTWAIN_LastRAWWidth Lib "GdPicture.NET.twain.gdtwain.dll" () As Integer
    Public Declare Function GDTWAIN_LastRAWStride Lib "GdPicture.NET.twain.gdtwain.dll" () As Integer
    Public Declare Function GDTWAIN_LastRAWBPP Lib "GdPicture.NET.twain.gdtwain.dll" () As Integer
    Public Declare Function GDTWAIN_LastRAWResX Lib "GdPicture.NET.twain.gdtwain.dll" () As Double
    Public Declare Function GDTWAIN_LastRAWResY Lib "GdPicture.NET.twain.gdtwain.dll" () As Double
    Public Declare Function GDTWAIN_LastTransferMode Lib "GdPicture.NET.twain.gdtwain.dll" () As Integer
    Public Declare Sub GDTWAIN_SetFilePathTransfer Lib "GdPicture.NET.twain.gdtwain.dll" (<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal sFilePath As String)
    Public Declare Function GDTWAIN_GetFilePathTransfer Lib "GdPicture.NET.twain.gdtwain.dll" () As IntPtr
    Public Declare Sub GDTWAIN_SetTransferMode Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal nTransferMode As Integer)

    ' BarCode extension
    Public Declare Function GDTWAIN_BarCodeCount Lib "GdPicture.NET.twain.gdtwain.dll" () As Integer
    Public Declare Function GDTWAIN_BarCodeType Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal BarCodeNo As Integer) As Integer
    Public Declare Function GDTWAIN_BarCodeX Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal BarCodeNo As Integer) As Integer
    Public Declare Function GDTWAIN_BarCodeY Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal BarCodeNo As Integer) As Integer
    Public Declare Function GDTWAIN_BarCodeConfidence Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal BarCodeNo As Integer) As Integer
    Public Declare Function GDTWAIN_BarCodeRotation Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal BarCodeNo As Integer) As Integer
    Public Declare Function GDTWAIN_BarCodeValue Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal BarCodeNo As Integer) As IntPtr
    Public Declare Sub GDTWAIN_EnableDirectTransfer Lib "GdPicture.NET.twain.gdtwain.dll" (ByVal nDirectT As Integer)
    Public Declare Sub GDTWAIN_SetDSMPath Lib "GdPicture.NET.twain.gdtwain.dll" (<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal sDSMPath As String)

#End Region

    ''' <summary>
    ''' Module-level flag shared by all callers; it latches True after the first successful version
    ''' check and nothing here resets it, so later calls skip the native check.
    ''' </summary>
    Private GDTWAIN_ENABLED As Boolean = False

    ''' <summary>
    ''' Returns True or throws: when the flag is False the method either sets it or raises
    ''' System.Exception, so it never returns False.
    ''' </summary>
    Public Function EnableGdTWAIN() As Boolean

        ' Failure details are collected inside the Try and thrown after it, because a Throw inside
        ' the Try would be caught by the bare Catch and its message replaced with the missing-DLL
        ' text.
        Dim bThrowError As Boolean = False
        Dim sError As String = ""

        ' A failed check leaves the flag False, so the next call probes the DLL again and throws
        ' again if nothing changed.
        If GDTWAIN_ENABLED = False Then
            Try
                ' First call into the DLL: if the file or its export cannot be loaded, the runtime
                ' throws here and control goes to the Catch. The Integer result widens to Double
                ' for the comparison.
                Dim dTwainVersion As Double = GDTWAIN_GetVersion()
                ' A reported version of 650 passes and sets the flag; 600 falls to the Else branch
                ' with the obsolete-version message.
                If dTwainVersion >= GDTWAIN_VERSION Then
                    GDTWAIN_ENABLED = True
                Else
                    bThrowError = True
                    ' Both messages append Application.StartupPath, the folder the executable
                    ' started from, so the user sees where to copy the DLL.
                    sError = "The version of GdPicture.NET.twain.gdtwain.dll is obsolete. Please, copy last version of this dll into your application directory at: " & System.Windows.Forms.Application.StartupPath

                End If
            Catch
                ' The bare Catch takes any exception raised by GDTWAIN_GetVersion, not only a
                ' missing file, and reports each one with the same message.
                bThrowError = True
                sError = "Can not found GdPicture.NET.twain.gdtwain.dll. Please, copy last version of this dll into your application directory at: " & System.Windows.Forms.Application.StartupPath
            End Try
            If bThrowError Then
                Throw New System.Exception(sError)
            End If
        End If

        Return GDTWAIN_ENABLED

    End Function

End Module
