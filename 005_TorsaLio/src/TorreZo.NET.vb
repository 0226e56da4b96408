' Exposes scanner acquisition and lossless JPEG editing as thin wrappers over native and device
' objects. TWAIN members call GDTWAIN_ natives and count a return of 1 as success, and most of
' them first gate capability reads on EnableGdTWAIN. WIA members all pass through
' CheckWiaInstance, which creates the shared cWIADevice on first use and repeats the WIA license
' check, and then hand the call to that object or, for source enumeration by number, to modWIA.
' JPEG members verify the input file and pass the work to the GDIMGPLUG_ plug-in or to Gdiplus.
' Most public members call resetStatus first and record failures in the shared m_Stat field, which
' callers read afterwards.
Imports TorsaLio.GdTwainImports
Imports TorsaLio.GdImgPlugImports

Partial Public NotInheritable Class GdPictureImaging



    ' **************************************************
    ' * START setting TWAIN engine functions/methods
    ' **************************************************

    Public Function TwainIsAutomaticRotationAvailable() As Boolean
        ' Support is reported by converting the result of the one-argument
        ' TwainGetCapCurrentNumeric overload to Boolean. When EnableGdTWAIN fails, nothing is
        ' assigned and the function returns the Boolean default, False.
        resetStatus()
        If EnableGdTWAIN(True) Then
            TwainIsAutomaticRotationAvailable = Me.TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_AUTOMATICROTATE)
        End If
    End Function

    Public Function TwainIsAutomaticRotationEnabled() As Boolean
        resetStatus()
        ' The result starts at False and becomes True only when the capability read succeeds and
        ' its current value is exactly 1. A value of 0 or 2, or a failed read, all give False.
        ' TwainIsSetupDialogSourceAvailable is different: it accepts any nonzero value.
        TwainIsAutomaticRotationEnabled = False
        If EnableGdTWAIN(True) Then
            Dim lVal As Double
            If TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_AUTOMATICROTATE, lVal) Then
                TwainIsAutomaticRotationEnabled = IIf(lVal = 1, True, False)
            End If
        End If
    End Function

    Public Function TwainIsAutoScanAvailable() As Boolean
        resetStatus()
        If EnableGdTWAIN(True) Then
            ' This follows the same conversion pattern as TwainIsAutomaticRotationAvailable,
            ' applied to CAP_AUTOSCAN.
            TwainIsAutoScanAvailable = Me.TwainGetCapCurrentNumeric(TwainCapabilities.CAP_AUTOSCAN)
        End If
    End Function

    Public Function TwainIsAutoScanEnabled() As Boolean
        resetStatus()
        ' This uses the same exactly-1 rule as TwainIsAutomaticRotationEnabled, here for
        ' CAP_AUTOSCAN.
        TwainIsAutoScanEnabled = False
        If EnableGdTWAIN(True) Then
            Dim lVal As Double
            If TwainGetCapCurrentNumeric(TwainCapabilities.CAP_AUTOSCAN, lVal) Then
                TwainIsAutoScanEnabled = IIf(lVal = 1, True, False)
            End If
        End If
    End Function

    Public Function TwainIsBarcodeDetectionAvailable() As Boolean
        resetStatus()
        If EnableGdTWAIN(True) Then
            ' This follows the same Available pattern, applied to barcode detection.
            TwainIsBarcodeDetectionAvailable = Me.TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_BARCODEDETECTIONENABLED)
        End If
    End Function

    Public Function TwainIsBarcodeDetectionEnabled() As Boolean
        resetStatus()
        ' This uses the same exactly-1 rule, for ICAP_BARCODEDETECTIONENABLED.
        TwainIsBarcodeDetectionEnabled = False
        If EnableGdTWAIN(True) Then
            Dim lVal As Double
            If TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_BARCODEDETECTIONENABLED, lVal) Then
                TwainIsBarcodeDetectionEnabled = IIf(lVal = 1, True, False)
            End If
        End If
    End Function

    Public Function TwainIsAutoFeedAvailable() As Boolean
        resetStatus()
        If EnableGdTWAIN(True) Then
            ' This follows the same Available pattern, applied to CAP_AUTOFEED.
            TwainIsAutoFeedAvailable = Me.TwainGetCapCurrentNumeric(TwainCapabilities.CAP_AUTOFEED)
        End If
    End Function

    Public Function TwainIsAutoFeedEnabled() As Boolean
        resetStatus()
        ' This uses the same exactly-1 rule, for CAP_AUTOFEED.
        TwainIsAutoFeedEnabled = False
        If EnableGdTWAIN(True) Then
            Dim lVal As Double
            If TwainGetCapCurrentNumeric(TwainCapabilities.CAP_AUTOFEED, lVal) Then
                TwainIsAutoFeedEnabled = IIf(lVal = 1, True, False)
            End If
        End If
    End Function

    Public Function TwainIsAutoBrightnessAvailable() As Boolean
        resetStatus()
        If EnableGdTWAIN(True) Then
            ' This follows the same Available pattern, applied to ICAP_AUTOBRIGHT.
            TwainIsAutoBrightnessAvailable = Me.TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_AUTOBRIGHT)
        End If
    End Function

    Public Function TwainIsAutoBrightnessEnabled() As Boolean
        resetStatus()
        ' This uses the same exactly-1 rule, for ICAP_AUTOBRIGHT.
        TwainIsAutoBrightnessEnabled = False
        If EnableGdTWAIN(True) Then
            Dim lVal As Double
            If TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_AUTOBRIGHT, lVal) Then
                TwainIsAutoBrightnessEnabled = IIf(lVal = 1, True, False)
            End If
        End If
    End Function

    Public Function TwainSetAutoScan(ByVal AutoScan As Boolean) As Boolean
        resetStatus()
        Dim Val As UInteger
        ' True maps to 1 and False to 0 for the native call. Success is reported only when the
        ' native layer returns exactly 1.
        Val = IIf(AutoScan = True, 1, 0)
        TwainSetAutoScan = (GDTWAIN_SetAutoScan(Val) = 1)
    End Function

    Public Function TwainSetBitDepth(ByVal BitDepth As Integer) As Boolean
        resetStatus()
        ' There is no fallback here, unlike brightness and contrast: any native result other than
        ' 1 simply becomes False.
        TwainSetBitDepth = (GDTWAIN_SetBitDepth(BitDepth) = 1)
    End Function

    Public Function TwainSetBrightness(ByVal Brightness As Integer) As Boolean
        resetStatus()
        TwainSetBrightness = (GDTWAIN_SetBrightness(Brightness) = 1)
        ' If the dedicated setter fails, the method retries through the generic capability path.
        ' It first asks the source which item type ICAP_BRIGHTNESS uses, so the value is sent in
        ' that type. The overall result is that of the retry.
        If TwainSetBrightness = False Then TwainSetBrightness = TwainSetCapCurrentNumeric(TwainCapabilities.ICAP_BRIGHTNESS, TwainGetCapItemType(TwainCapabilities.ICAP_BRIGHTNESS), Brightness)
    End Function

    Public Function TwainSetContrast(ByVal Contrast As Integer) As Boolean
        resetStatus()
        TwainSetContrast = (GDTWAIN_SetContrast(Contrast) = 1)
        ' This uses the same two-step fallback as TwainSetBrightness, applied to ICAP_CONTRAST.
        If TwainSetContrast = False Then TwainSetContrast = TwainSetCapCurrentNumeric(TwainCapabilities.ICAP_CONTRAST, TwainGetCapItemType(TwainCapabilities.ICAP_CONTRAST), Contrast)
    End Function

    Public Function TwainSetPixelType(ByVal PixelType As TwainPixelType) As Boolean
        resetStatus()
        ' The enum value goes straight to the native call, and only a return of 1 counts as
        ' success.
        TwainSetPixelType = (GDTWAIN_SetCurrentPixelType(PixelType) = 1)
    End Function

    Public Function TwainSetResolution(ByVal Resolution As Integer) As Boolean
        resetStatus()
        TwainSetResolution = (GDTWAIN_SetCurrentResolution(Resolution) = 1)
    End Function

    Public Sub TwainSetDebugMode(ByVal DebugMode As Boolean)
        ' These Subs skip resetStatus and discard whatever the native call returns, so m_Stat is
        ' left untouched.
        GDTWAIN_SetDebugMode(IIf(DebugMode, 1, 0))
    End Sub

    Public Sub TwainSetDSMPath(ByVal DSMPath As String)
        ' The DSM path is passed on only when EnableGdTWAIN succeeds; otherwise the call does
        ' nothing.
        If EnableGdTWAIN(True) Then GDTWAIN_SetDSMPath(DSMPath)
    End Sub

    Public Sub TwainSetErrorMessage(ByVal ShowErrors As Boolean)
        GDTWAIN_SetShowError(IIf(ShowErrors, 1, 0))
    End Sub

    Public Function TwainSetImageLayout(ByVal Left As Double, ByVal Top As Double, ByVal Right As Double, ByVal Bottom As Double) As Boolean
        resetStatus()
        ' Paper size is set to NONE before the frame is applied. That call's result is ignored, so
        ' the return value reflects only GDTWAIN_SetImageLayout.
        TwainSetPaperSize(TwainPaperSize.NONE)
        TwainSetImageLayout = (GDTWAIN_SetImageLayout(Left, Top, Right, Bottom) = 1)
    End Function

    Public Function TwainGetImageLayout(ByRef Left As Double, ByRef Top As Double, ByRef Right As Double, ByRef Bottom As Double) As Boolean
        resetStatus()
        ' Left, Top, Right and Bottom are passed ByRef to the native call, so check the Boolean
        ' before using them.
        TwainGetImageLayout = (GDTWAIN_GetImageLayout(Left, Top, Right, Bottom) = 1)
    End Function

    Public Sub TwainSetHideUI(ByVal Hide As Boolean)
        GDTWAIN_SetHideUI(IIf(Hide, 1, 0))
    End Sub

    Public Sub TwainSetModalUI(ByVal ModalUI As Boolean)
        GDTWAIN_SetModalUI(IIf(ModalUI, 1, 0))
    End Sub

    Public Function TwainSetIndicators(ByVal ShowIndicator As Boolean) As Boolean
        resetStatus()
        Dim Val As Integer
        Val = IIf(ShowIndicator, 1, 0)
        ' The Boolean becomes 1 or 0, and success requires the native call to return exactly 1.
        TwainSetIndicators = (GDTWAIN_SetIndicators(Val) = 1)
    End Function

    Public Sub TwainSetMultiTransfer(ByVal MultiTransfer As Boolean)
        Dim Val As Integer
        Val = IIf(MultiTransfer, 1, 0)
        ' As with the other UI Subs, the native result is discarded and status is not reset.
        GDTWAIN_SetMultiTransfer(Val)
    End Sub

    Public Function TwainSetPaperSize(ByVal Size As TwainPaperSize) As Boolean
        resetStatus()
        TwainSetPaperSize = (GDTWAIN_SetPaperSize(Size) = 1)
    End Function

    Public Function TwainSetXferCount(ByVal Xfers As Integer) As Boolean
        resetStatus()
        ' Xfers is forwarded unchanged to the native negotiation, and success is reported only on
        ' a return of 1.
        TwainSetXferCount = (GDTWAIN_NegotiateXferCount(Xfers) = 1)
    End Function

    Public Function TwainShowSetupDialogSource(ByVal HANDLE As IntPtr) As Boolean
        resetStatus()
        If EnableGdTWAIN(True) Then
            ' The comparison relies on TwainState values increasing as the session advances. The
            ' setup dialog needs at least an open source; any earlier state sets BadTwainState and
            ' returns False.
            If TwainGetState() >= TwainState.GDTWS_SOURCEOPEN Then
                TwainShowSetupDialogSource = (GDTWAIN_SourceSetup(HANDLE) = 1)
            Else
                TwainShowSetupDialogSource = False
                m_Stat = GdPictureStatus.BadTwainState
            End If
        Else
            ' When the engine cannot be enabled, the result is False and m_Stat is not set here.
            TwainShowSetupDialogSource = False
        End If
    End Function

    Public Function TwainShowSetupDialogSource(ByVal HANDLE As Integer) As Boolean
        resetStatus()
        ' This Integer handle overload wraps the value in an IntPtr and defers to the IntPtr
        ' version, which calls resetStatus again.
        Return TwainShowSetupDialogSource(New IntPtr(HANDLE))
    End Function

    Public Function TwainIsSetupDialogSourceAvailable() As Boolean
        resetStatus()
        Dim lVal As Double = 0
        ' lVal starts at 0, so an engine that cannot be enabled yields False. Any nonzero current
        ' value of CAP_ENABLEDSUIONLY counts as available.
        If EnableGdTWAIN(True) Then TwainGetCapCurrentNumeric(TwainCapabilities.CAP_ENABLEDSUIONLY, lVal)
        Return (lVal <> 0)
    End Function

    Public Function TwainUnloadSourceManager(ByVal HANDLE As IntPtr) As Boolean
        resetStatus()
        If EnableGdTWAIN(True) Then
            ' The native unload runs only when the engine can be enabled; otherwise the result is
            ' False.
            TwainUnloadSourceManager = (GDTWAIN_UnloadSourceManager2(HANDLE) = 1)
        Else
            TwainUnloadSourceManager = False
        End If
    End Function

    Public Function TwainUnloadSourceManager(ByVal HANDLE As Integer) As Boolean
        resetStatus()
        ' Like the setup dialog overload, this wraps the Integer handle in an IntPtr and
        ' delegates.
        Return TwainUnloadSourceManager(New IntPtr(HANDLE))
    End Function
    ' **************************************************
    ' * END of setting TWAIN engine functions/methods
    ' **************************************************

    ' **************************************************
    ' * START of setting WIA engine functions/methods
    ' **************************************************
    Private m_WiaDev As cWIADevice

    Public Function WiaSelectSource(ByVal SourceType As WiaSourceType) As String
        resetStatus()
        ' CheckWiaInstance must run before m_WiaDev is touched. The field is Nothing until the
        ' first WIA call creates it, and the same call repeats the WIA license check every time.
        CheckWiaInstance()
        ' Returns whatever string the device object's SelectSource yields for the requested source
        ' type.
        Return m_WiaDev.SelectSource(SourceType)
    End Function

    Public Function WiaGetSourceCount() As Integer
        resetStatus()
        CheckWiaInstance()
        ' Enumeration by source number goes to the modWIA module, not to m_WiaDev.
        ' CheckWiaInstance still runs first, which includes the license check.
        Return modWIA.WIAGetSourceCount()
    End Function

    Public Function WiaGetSourceName(ByVal SourceNo As Integer) As String
        resetStatus()
        CheckWiaInstance()
        Return modWIA.WIAGetSourceName(SourceNo)
    End Function

    Public Function WiaGetSourceServer(ByVal SourceNo As Integer) As String
        resetStatus()
        CheckWiaInstance()
        Return modWIA.WIAGetSourceServer(SourceNo)
    End Function

    Public Function WiaGetSourceDriverVersion(ByVal SourceNo As Integer) As String
        resetStatus()
        CheckWiaInstance()
        ' Driver and WIA version lookups take the same SourceNo as the modWIA name and description
        ' lookups.
        Return WIAGetDriverVersion(SourceNo)
    End Function

    Public Function WiaGetSourceWIAVersion(ByVal SourceNo As Integer) As String
        resetStatus()
        CheckWiaInstance()
        Return WIAGetWIAVersion(SourceNo)
    End Function

    Public Function WiaGetSourceDescription(ByVal SourceNo As Integer) As String
        resetStatus()
        CheckWiaInstance()
        Return modWIA.WIAGetSourceDescription(SourceNo)
    End Function

    Public Function WiaGetSourceManufacturer(ByVal SourceNo As Integer) As String
        resetStatus()
        CheckWiaInstance()
        Return modWIA.WIAGetSourceManufacturer(SourceNo)
    End Function

    Public Function WiaGetSourceType(ByVal SourceNo As Integer) As WiaSourceType
        resetStatus()
        CheckWiaInstance()
        Return modWIA.GetSourceType(SourceNo)
    End Function

    Public Function WiaGetSourceID(ByVal SourceNo As Integer) As String
        resetStatus()
        CheckWiaInstance()
        Return modWIA.WIAGetSourceID(SourceNo)
    End Function

    Public Function WiaGetCurrentSourceID() As String
        resetStatus()
        CheckWiaInstance()
        ' Reads the ID held by m_WiaDev. WiaGetSourceID, by contrast, looks an ID up by source
        ' number.
        Return m_WiaDev.GetSourceID
    End Function

    Public Function WiaOpenSource(ByVal SourceID As String) As Boolean
        resetStatus()
        CheckWiaInstance()
        ' Opens a source by its ID string, for example one obtained from WiaGetSourceID.
        Return m_WiaDev.OpenSourceByID(SourceID)
    End Function

    Public Sub WiaCloseSource()
        CheckWiaInstance()
        ' This skips resetStatus, so m_Stat keeps the value from the previous call.
        m_WiaDev.CloseSource()
    End Sub

    Public Function WiaAcquireToFile(ByVal FilePath As String, ByVal ImageFormat As WiaImageFormat) As GdPictureStatus
        resetStatus()
        CheckWiaInstance()
        ' The device's status is returned directly and not copied into m_Stat, unlike the
        ' GdPictureImage acquisitions below.
        WiaAcquireToFile = m_WiaDev.AcquireToFile(FilePath, ImageFormat)
    End Function

    Public Function WiaAcquireToFile(ByVal FilePath As String) As GdPictureStatus
        resetStatus()
        CheckWiaInstance()
        ' This overload leaves the choice of format to the device object's one-argument
        ' AcquireToFile.
        WiaAcquireToFile = m_WiaDev.AcquireToFile(FilePath)
    End Function

    Public Function WiaAcquireToGdPictureImage() As Integer
        resetStatus()
        ' The return variable starts at 0 and is itself passed to the device call, so it stays 0
        ' unless that call fills it. The device's status is kept in m_Stat for callers to inspect.
        WiaAcquireToGdPictureImage = 0
        CheckWiaInstance()
        m_Stat = m_WiaDev.AcquireToGdPictureImage(WiaAcquireToGdPictureImage)
    End Function

    Public Function WiaTakePictureToGdPictureImage() As Integer
        resetStatus()
        WiaTakePictureToGdPictureImage = 0
        CheckWiaInstance()
        ' Same pattern as WiaAcquireToGdPictureImage: the image value comes back through the
        ' return variable, and the status goes into m_Stat.
        m_Stat = m_WiaDev.TakePictureToGdPictureImage(WiaTakePictureToGdPictureImage)
    End Function

    Public Function WiaAcquireWizard() As GdPictureStatus
        resetStatus()
        Dim ItemID As Integer = 0
        CheckWiaInstance()
        ' The wizard's status is stored in m_Stat and also returned.
        m_Stat = m_WiaDev.AcquireWizard()
        Return m_Stat
    End Function

    Public Function WiaGetLastError() As WiaStatus
        resetStatus()
        CheckWiaInstance()
        ' Gives the device object's own WiaStatus, which is separate from the GdPictureStatus kept
        ' in m_Stat.
        WiaGetLastError = m_WiaDev.GetLastStatus()
    End Function

    Public Function WiaSelectFeeder(ByVal SelectFeeder As Boolean) As Boolean
        resetStatus()
        CheckWiaInstance()
        WiaSelectFeeder = m_WiaDev.SelectFeeder(SelectFeeder)
    End Function

    Public Function WiaIsFeederLoaded() As Boolean
        resetStatus()
        CheckWiaInstance()
        ' A loaded feeder is reported here as the device's HasMorePage value.
        WiaIsFeederLoaded = m_WiaDev.HasMorePage
    End Function

    Public Function WiaIsFeederSelected() As Boolean
        resetStatus()
        CheckWiaInstance()
        WiaIsFeederSelected = m_WiaDev.IsFeederSelected
    End Function

    Public Function WiaHasFeeder() As Boolean
        resetStatus()
        CheckWiaInstance()
        WiaHasFeeder = m_WiaDev.IsFeederAvailable
    End Function

    Public Function WiaHasFlatBed() As Boolean
        resetStatus()
        CheckWiaInstance()
        WiaHasFlatBed = m_WiaDev.IsFlatBedAvailable
    End Function

    Public Function WiaIsDuplexAvailable() As Boolean
        resetStatus()
        CheckWiaInstance()
        WiaIsDuplexAvailable = m_WiaDev.IsDuplexAvailable
    End Function

    Public Function WiaIsDuplexEnabled() As Boolean
        resetStatus()
        CheckWiaInstance()
        WiaIsDuplexEnabled = m_WiaDev.IsDuplexEnabled
    End Function

    Public Function WiaEnableDuplex(ByVal Enable As Boolean) As Boolean
        resetStatus()
        CheckWiaInstance()
        WiaEnableDuplex = m_WiaDev.EnableDuplex(Enable)
    End Function

    Public Function WiaShowSetupDialogSource() As GdPictureStatus
        resetStatus()
        CheckWiaInstance()
        WiaShowSetupDialogSource = m_WiaDev.ShowSourceSetup
    End Function

    Public Sub WiaSetIndicators(ByVal ShowIndicator As Boolean)
        CheckWiaInstance()
        ' Only sets a property on the device object; no status is reset or returned.
        m_WiaDev.ShowProgressIndicator = ShowIndicator
    End Sub

    Public Function WiaSetVerticalResolution(ByVal Resolution As Integer) As Boolean
        resetStatus()
        CheckWiaInstance()
        WiaSetVerticalResolution = m_WiaDev.SetVerticalResolution(Resolution)
    End Function

    Public Function WiaGetVerticalResolution() As Integer
        resetStatus()
        CheckWiaInstance()
        ' The result starts at -1, and the return variable is handed to the device to fill. A
        ' result of -1 therefore means the device call did not write a value.
        WiaGetVerticalResolution = -1
        m_WiaDev.GetVerticalResolution(WiaGetVerticalResolution)
    End Function

    Public Function WiaGetAvailableVerticalResolutionCount() As Integer
        resetStatus()
        CheckWiaInstance()
        Dim lValues() As Double = m_WiaDev.GetSupportedVerticalRes
        ' When the supported list is Nothing, execution falls off the end and the Integer default
        ' 0 is returned. So 0 means either no list or an empty one.
        If lValues IsNot Nothing Then Return lValues.Length
    End Function

    Public Function WiaGetAvailableVerticalResolutionNo(ByVal ResNo As Integer) As Integer
        resetStatus()
        CheckWiaInstance()
        Dim lValues() As Double = m_WiaDev.GetSupportedVerticalRes()
        ' ResNo is 1-based: ResNo 1 reads lValues(0). A number below 1 or above the count raises
        ' IndexOutOfRangeException. The Double is converted to Integer with VB rounding, so 300.0
        ' gives 300 and 150.5 gives 150.
        If lValues IsNot Nothing Then Return lValues(ResNo - 1)
    End Function

    Public Function WiaSetHorizontalResolution(ByVal Resolution As Integer) As Boolean
        resetStatus()
        CheckWiaInstance()
        WiaSetHorizontalResolution = m_WiaDev.SetHorizontalResolution(Resolution)
    End Function

    Public Function WiaGetHorizontalResolution() As Integer
        resetStatus()
        CheckWiaInstance()
        WiaGetHorizontalResolution = -1
        ' Uses the same -1 default as WiaGetVerticalResolution.
        m_WiaDev.GetHorizontalResolution(WiaGetHorizontalResolution)
    End Function

    Public Function WiaGetAvailableHorizontalResolutionCount() As Integer
        resetStatus()
        CheckWiaInstance()
        Dim lValues() As Double = m_WiaDev.GetSupportedHorizontalRes
        ' Returns 0 when there is no list, as the vertical count does.
        If lValues IsNot Nothing Then Return lValues.Length
    End Function

    Public Function WiaGetAvailableHorizontalResolutionNo(ByVal ResNo As Integer) As Integer
        resetStatus()
        CheckWiaInstance()
        Dim lValues() As Double = m_WiaDev.GetSupportedHorizontalRes
        ' 1-based index with the same rounding and range rules as the vertical lookup.
        If lValues IsNot Nothing Then Return lValues(ResNo - 1)
    End Function

    Public Function WiaGetAvailableBrightnessCount() As Integer
        resetStatus()
        CheckWiaInstance()
        Dim lValues() As Double = m_WiaDev.GetSupportedBrightness
        ' Returns 0 when there is no brightness list.
        If lValues IsNot Nothing Then Return lValues.Length
    End Function

    Public Function WiaGetBrightness() As Double
        resetStatus()
        CheckWiaInstance()
        ' The value is held in an Integer, so the result is a whole number even though the
        ' function returns Double. If the device call does not write to it, -99999 comes back.
        Dim lVal As Integer = -99999
        m_WiaDev.GetBrightness(lVal)
        Return lVal
    End Function

    Public Function WiaSetBrightness(ByVal Brightness As Double) As Boolean
        resetStatus()
        CheckWiaInstance()
        Return m_WiaDev.SetBrightness(Brightness)
    End Function

    Public Function WiaGetAvailableBrightnessNo(ByVal BrightnessNo As Integer) As Double
        resetStatus()
        CheckWiaInstance()
        Dim lValues() As Double = m_WiaDev.GetSupportedBrightness
        ' 1-based like the resolution lists, but the Double is returned without conversion. With
        ' no list, the Double default 0 is returned.
        If lValues IsNot Nothing Then Return lValues(BrightnessNo - 1)
    End Function

    Public Function WiaGetAvailableContrastCount() As Integer
        resetStatus()
        CheckWiaInstance()
        Dim lValues() As Double = m_WiaDev.GetSupportedContrast()
        If lValues IsNot Nothing Then Return lValues.Length
    End Function

    Public Function WiaGetContrast() As Double
        resetStatus()
        CheckWiaInstance()
        ' Uses the same Integer holder and -99999 default as WiaGetBrightness.
        Dim lVal As Integer = -99999
        m_WiaDev.GetContrast(lVal)
        Return lVal
    End Function

    Public Function WiaSetContrast(ByVal Contrast As Double) As Boolean
        resetStatus()
        CheckWiaInstance()
        Return m_WiaDev.SetContrast(Contrast)
    End Function

    Public Function WiaGetAvailableContrastNo(ByVal ContrastNo As Integer) As Double
        resetStatus()
        CheckWiaInstance()
        Dim lValues() As Double = m_WiaDev.GetSupportedContrast
        ' 1-based contrast lookup, returning 0 when there is no list.
        If lValues IsNot Nothing Then Return lValues(ContrastNo - 1)
    End Function

    Public Function WiaGetImageIntent() As WiaImageIntent
        resetStatus()
        CheckWiaInstance()
        ' The return variable is handed to the device to fill. If nothing is written, it stays at
        ' the enum default of zero.
        m_WiaDev.GetImageIntent(WiaGetImageIntent)
    End Function

    Public Function WiaGetImageCount() As Integer
        resetStatus()
        CheckWiaInstance()
        ' The device call writes the count into the return variable, which defaults to 0.
        m_WiaDev.GetImageCount(WiaGetImageCount)
    End Function

    Public Function WiaSelectImageIdx(ByVal ImageIdx As Integer) As GdPictureStatus
        resetStatus()
        CheckWiaInstance()
        ' The status of selecting ImageIdx is stored in m_Stat and also returned.
        m_Stat = m_WiaDev.SelectItemIdx(ImageIdx)
        Return m_Stat
    End Function

    Public Function WiaGetImageExtension() As String
        resetStatus()
        CheckWiaInstance()
        ' The result is set to "" before the device fills it. The status of the lookup goes into
        ' m_Stat rather than being returned.
        WiaGetImageExtension = ""
        m_Stat = m_WiaDev.GetImageExt(WiaGetImageExtension)
    End Function

    Public Function WiaSetImageIntent(ByVal Intent As WiaImageIntent) As Boolean
        resetStatus()
        CheckWiaInstance()
        WiaSetImageIntent = m_WiaDev.SetImageIntent(Intent)
    End Function

    Public Function WiaGetAvailableImageIntentCount() As Integer
        resetStatus()
        CheckWiaInstance()
        Dim lValues() As WiaImageIntent = m_WiaDev.GetSupportedIntent
        ' The intent list is typed as WiaImageIntent, and its length is returned; with no list the
        ' result is 0.
        If lValues IsNot Nothing Then Return lValues.Length
    End Function

    Public Function WiaGetAvailableImageIntentNo(ByVal IntentNo As Integer) As WiaImageIntent
        resetStatus()
        CheckWiaInstance()
        Dim lValues() As WiaImageIntent = m_WiaDev.GetSupportedIntent
        If lValues IsNot Nothing Then Return lValues(IntentNo - 1)
        ' Unlike the other 1-based lookups, a missing list returns WiaImageIntentNone explicitly.
        Return WiaImageIntent.WiaImageIntentNone
    End Function

    Public Function WiaGetBitsPerPixel() As Integer
        resetStatus()
        CheckWiaInstance()
        ' The return variable is filled by the device and stays 0 if not written.
        m_WiaDev.GetBitsPerPixel(WiaGetBitsPerPixel)
    End Function

    Public Function WiaSetBitsPerPixel(ByVal bpp As Integer) As Boolean
        resetStatus()
        CheckWiaInstance()
        WiaSetBitsPerPixel = m_WiaDev.SetBitsPerPixel(bpp)
    End Function

    Public Function WiaGetChannelsPerPixel() As Integer
        resetStatus()
        CheckWiaInstance()
        ' The return variable is filled by the device and stays 0 if not written.
        m_WiaDev.GetChannelsPerPixel(WiaGetChannelsPerPixel)
    End Function

    Public Function WiaSetChannelsPerPixel(ByVal n As Integer) As Boolean
        resetStatus()
        CheckWiaInstance()
        WiaSetChannelsPerPixel = m_WiaDev.SetChannelsPerPixel(n)
    End Function

    Public Function WiaSetImageLayout(ByVal Left As Double, ByVal Top As Double, ByVal Width As Double, ByVal Height As Double) As Boolean
        resetStatus()
        CheckWiaInstance()
        ' The WIA layout takes Width and Height, whereas TwainSetImageLayout takes Right and
        ' Bottom. Convert when switching engines: Left 1 with Right 5 becomes Left 1 with Width 4.
        WiaSetImageLayout = m_WiaDev.SetImageLayout(Left, Top, Width, Height)
    End Function

    Public Function WiaGetPaperSize() As WiaPageSize
        resetStatus()
        CheckWiaInstance()
        ' The device writes the page size into the return variable.
        m_WiaDev.GetPaperSize(WiaGetPaperSize)
    End Function

    Public Function WiaSetPaperSize(ByVal PageSize As WiaPageSize) As Boolean
        resetStatus()
        CheckWiaInstance()
        WiaSetPaperSize = m_WiaDev.SetPaperSize(PageSize)
    End Function

    Public Function WiaGetImageLayout(ByRef Left As Double, ByRef Top As Double, ByRef Width As Double, ByRef Height As Double) As Boolean
        resetStatus()
        CheckWiaInstance()
        ' The four ByRef values are filled by the device, and the Boolean reports whether that
        ' call succeeded.
        WiaGetImageLayout = m_WiaDev.GetImageLayout(Left, Top, Width, Height)
    End Function

    Public Function WiaGetVerticalBedSize() As Double
        resetStatus()
        CheckWiaInstance()
        Dim Res As Integer = 0
        m_WiaDev.GetVerticalBedSize(Res)
        ' The device reports an integer that is divided by 1000 after CDbl, keeping the fraction:
        ' 8500 becomes 8.5. Res stays 0 if the device call does not write it, which gives 0.0.
        Return CDbl(Res) / 1000
    End Function

    Public Function WiaGetHorizontalBedSize() As Double
        resetStatus()
        CheckWiaInstance()
        Dim Res As Integer = 0
        m_WiaDev.GetHorizontalBedSize(Res)
        ' Uses the same divide-by-1000 scaling as WiaGetVerticalBedSize.
        Return CDbl(Res) / 1000
    End Function

    Public Function WiaGetVerticalSheetFeedSize() As Double
        resetStatus()
        CheckWiaInstance()
        Dim Res As Integer = 0
        m_WiaDev.GetVerticalSheetFeedSize(Res)
        ' Uses the same divide-by-1000 scaling, here for the sheet feeder's vertical size.
        Return CDbl(Res) / 1000
    End Function

    Public Function WiaGetHorizontalSheetFeedSize() As Double
        resetStatus()
        CheckWiaInstance()
        Dim Res As Integer = 0
        m_WiaDev.GetHorizontalSheetFeedSize(Res)
        ' Uses the same divide-by-1000 scaling, here for the sheet feeder's horizontal size.
        Return CDbl(Res) / 1000
    End Function

    ''' <summary>
    ''' Creates the shared device object on first use and reuses it afterwards. The WIA license
    ''' check runs on every call, including the first.
    ''' </summary>
    Private Sub CheckWiaInstance()
        If m_WiaDev Is Nothing Then m_WiaDev = New cWIADevice()
        CheckLicenseWIA()
    End Sub

    ' **************************************************
    ' * END of setting WIA engine functions/methods
    ' **************************************************



    Public Function TransformJPEG(ByVal InputFile As String, ByVal OutputFile As String, ByVal Transformation As JPEGTransformation) As GdPictureStatus
        resetStatus()
        ' A failed license check returns InvalidLicense before any file is touched.
        If CheckLicenseImageProc(False) = False Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If
        ' Branches on whether GDI+ is provided by libgdiplus. There the plug-in does the work;
        ' elsewhere Gdiplus.GdiplusGlobals.TransformJPEG handles it, and its status becomes
        ' m_Stat.
        If TorreZo.Gdiplus.GdiplusScan0Shadow.IsLibgdiplus Then
            ' libgdiplus's JPEG encoder ignores the transformation: under Mono the plug-in turns
            ' the file as the JPEGLossless calls do (its codes: rotations 5 to 7, flips 1 and 2).
            Dim Code As Integer = If(Transformation >= JPEGTransformation.JPEGTransformationFlipHorizontal, Transformation - 15, Transformation - 8)
            ' Plug-in success is a return of 1. Any other value sets InvalidParameter, while
            ' success leaves m_Stat as resetStatus left it.
            If GDIMGPLUG_JPEGTransformU(InputFile, OutputFile, Code, 1) <> 1 Then m_Stat = GdPictureStatus.InvalidParameter
        Else
            m_Stat = Gdiplus.GdiplusGlobals.TransformJPEG(InputFile, OutputFile, Transformation)
        End If
        Return m_Stat
    End Function

    Private Function JPEGLosslessFlipX(ByVal SrcFile As String, ByVal DstFile As String) As GdPictureStatus
        CheckLicenseImageProc(False)
        If IO.File.Exists(SrcFile) Then
            If GetDocumentFormatFromFile(SrcFile) = DocumentFormat.DocumentFormatJPEG Then
                ' Code 1 is the horizontal flip code passed to the plug-in; this variant is
                ' Private.
                Dim Res As Integer = GDIMGPLUG_JPEGTransformU(SrcFile, DstFile, 1, 1)
                If Res <> 1 Then m_Stat = GdPictureStatus.InvalidParameter
            Else
                m_Stat = GdPictureStatus.UnsupportedImageFormat
            End If
        Else
            m_Stat = GdPictureStatus.FileNotFound
        End If
        Return m_Stat
    End Function

    Public Function JPEGLosslessFlipY(ByVal SrcFile As String, ByVal DstFile As String) As GdPictureStatus
        resetStatus()
        CheckLicenseImageProc(False)
        ' Each lossless member checks in order. A missing file gives FileNotFound, and a file that
        ' GetDocumentFormatFromFile does not report as JPEG gives UnsupportedImageFormat.
        ' Otherwise the plug-in is called with a fixed operation code, here 2, and any result
        ' other than 1 is reported as InvalidParameter.
        If IO.File.Exists(SrcFile) Then
            If GetDocumentFormatFromFile(SrcFile) = DocumentFormat.DocumentFormatJPEG Then
                Dim Res As Integer = GDIMGPLUG_JPEGTransformU(SrcFile, DstFile, 2, 1)
                If Res <> 1 Then m_Stat = GdPictureStatus.InvalidParameter
            Else
                m_Stat = GdPictureStatus.UnsupportedImageFormat
            End If
        Else
            m_Stat = GdPictureStatus.FileNotFound
        End If
        Return m_Stat
    End Function

    Public Function JPEGLosslessTranspose(ByVal SrcFile As String, ByVal DstFile As String) As GdPictureStatus
        resetStatus()
        CheckLicenseImageProc(False)
        If IO.File.Exists(SrcFile) Then
            If GetDocumentFormatFromFile(SrcFile) = DocumentFormat.DocumentFormatJPEG Then
                ' Code 3 is transpose; the checks run in the same order as in JPEGLosslessFlipY.
                Dim Res As Integer = GDIMGPLUG_JPEGTransformU(SrcFile, DstFile, 3, 1)
                If Res <> 1 Then m_Stat = GdPictureStatus.InvalidParameter
            Else
                m_Stat = GdPictureStatus.UnsupportedImageFormat
            End If
        Else
            m_Stat = GdPictureStatus.FileNotFound
        End If
        Return m_Stat
    End Function

    Public Function JPEGLosslessTransverse(ByVal SrcFile As String, ByVal DstFile As String) As GdPictureStatus
        resetStatus()
        CheckLicenseImageProc(False)
        If IO.File.Exists(SrcFile) Then
            If GetDocumentFormatFromFile(SrcFile) = DocumentFormat.DocumentFormatJPEG Then
                ' Code 4 is transverse, with the same check order.
                Dim Res As Integer = GDIMGPLUG_JPEGTransformU(SrcFile, DstFile, 4, 1)
                If Res <> 1 Then m_Stat = GdPictureStatus.InvalidParameter
            Else
                m_Stat = GdPictureStatus.UnsupportedImageFormat
            End If
        Else
            m_Stat = GdPictureStatus.FileNotFound
        End If
        Return m_Stat
    End Function

    Public Function JPEGLosslessRotate90(ByVal SrcFile As String, ByVal DstFile As String) As GdPictureStatus
        resetStatus()
        CheckLicenseImageProc(False)
        If IO.File.Exists(SrcFile) Then
            If GetDocumentFormatFromFile(SrcFile) = DocumentFormat.DocumentFormatJPEG Then
                ' Codes 5, 6 and 7 are the three rotations, the same range TransformJPEG maps
                ' rotations into under libgdiplus.
                Dim Res As Integer = GDIMGPLUG_JPEGTransformU(SrcFile, DstFile, 5, 1)
                If Res <> 1 Then m_Stat = GdPictureStatus.InvalidParameter
            Else
                m_Stat = GdPictureStatus.UnsupportedImageFormat
            End If
        Else
            m_Stat = GdPictureStatus.FileNotFound
        End If
        Return m_Stat
    End Function

    Public Function JPEGLosslessRotate180(ByVal SrcFile As String, ByVal DstFile As String) As GdPictureStatus
        resetStatus()
        CheckLicenseImageProc(False)
        If IO.File.Exists(SrcFile) Then
            If GetDocumentFormatFromFile(SrcFile) = DocumentFormat.DocumentFormatJPEG Then
                ' Code 6 is the 180-degree rotation.
                Dim Res As Integer = GDIMGPLUG_JPEGTransformU(SrcFile, DstFile, 6, 1)
                If Res <> 1 Then m_Stat = GdPictureStatus.InvalidParameter
            Else
                m_Stat = GdPictureStatus.UnsupportedImageFormat
            End If
        Else
            m_Stat = GdPictureStatus.FileNotFound
        End If
        Return m_Stat
    End Function

    Public Function JPEGLosslessRotate270(ByVal SrcFile As String, ByVal DstFile As String) As GdPictureStatus
        resetStatus()
        CheckLicenseImageProc(False)
        If IO.File.Exists(SrcFile) Then
            If GetDocumentFormatFromFile(SrcFile) = DocumentFormat.DocumentFormatJPEG Then
                ' Code 7 is the 270-degree rotation.
                Dim Res As Integer = GDIMGPLUG_JPEGTransformU(SrcFile, DstFile, 7, 1)
                If Res <> 1 Then m_Stat = GdPictureStatus.InvalidParameter
            Else
                m_Stat = GdPictureStatus.UnsupportedImageFormat
            End If
        Else
            m_Stat = GdPictureStatus.FileNotFound
        End If
        Return m_Stat
    End Function

    Public Function JPEGLosslessCrop(ByVal SrcFile As String, ByVal DstFile As String, ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer) As GdPictureStatus
        resetStatus()
        CheckLicenseImageProc(False)
        If IO.File.Exists(SrcFile) Then
            If GetDocumentFormatFromFile(SrcFile) = DocumentFormat.DocumentFormatJPEG Then
                ' Width and Height become right and bottom edges for the plug-in. Left 10, Top 20,
                ' Width 100 and Height 50 are sent as 10, 20, 110 and 70.
                Dim Res As Integer = GDIMGPLUG_JPEGCropU(SrcFile, DstFile, Left, Top, Left + Width, Top + Height)
                If Res <> 1 Then m_Stat = GdPictureStatus.InvalidParameter
            Else
                m_Stat = GdPictureStatus.UnsupportedImageFormat
            End If
        Else
            m_Stat = GdPictureStatus.FileNotFound
        End If
        Return m_Stat
    End Function

    Public Function GetLastPath() As String
        resetStatus()
        ' Only reads m_LastPath; this member never sets it.
        Return m_LastPath
    End Function

End Class
