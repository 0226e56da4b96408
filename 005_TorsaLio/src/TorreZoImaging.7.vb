' Wraps native GDTWAIN_ calls so a caller can list TWAIN sources, open or select one, and read or
' set capabilities such as scaling, gamma, rotation, orientation and blank-page discarding. Each
' public method starts with resetStatus. Most then call the native function only when
' EnableGdTWAIN(True) succeeds, and return a fixed fallback value when it fails. Source listing
' works as a cursor: a GetFirst call restarts it and each GetNext call moves one entry forward.
' Several methods open the source manager on demand when TwainGetState reports a state below
' TWAIN_SOURCEMANAGEROPEN, and each Integer-handle overload wraps its handle in an IntPtr and
' delegates.
Option Strict Off
Option Explicit On

Imports TorsaLio.GdTwainImports
Imports TorsaLio.TorreZoPhotoFlashImports
Imports TorsaLio.TorreZoDisplayImports
Imports TorsaLio.TorreZoReadBarCodeImports
Imports TorsaLio.TorreZoWebCamImports

Partial Public NotInheritable Class GdPictureImaging

    ''' <exclude />
    Public Function TwainGetCurrentSourceName(ByVal HANDLE As IntPtr) As String
        resetStatus()
        ' Reads the name of the source the native layer currently holds. This is the only getter
        ' here that opens nothing and checks nothing first.
        Return PtrToStr(GdTwainImports.modGdTwain.GDTWAIN_GetCurrentSourceName())
    End Function

    ''' <exclude />
    Public Function TwainGetCurrentSourceName(ByVal HANDLE As Integer) As String
        resetStatus()
        ' Like every Integer-handle overload in this class, this one wraps the handle in a new
        ' IntPtr and forwards the call unchanged.
        Return Me.TwainGetCurrentSourceName(New IntPtr(HANDLE))
    End Function

    ''' <exclude />
    Public Function TwainGetDefaultSourceName(ByVal HANDLE As IntPtr) As String
        resetStatus()
        ' The enum order is what makes this comparison work: any state lower than
        ' TWAIN_SOURCEMANAGEROPEN causes the manager to be opened with HANDLE before the default
        ' source name is read.
        If Me.TwainGetState < TwainStatus.TWAIN_SOURCEMANAGEROPEN Then GDTWAIN_OpenSourceManager(HANDLE)
        Return PtrToStr(GDTWAIN_GetDefaultSourceName())
    End Function

    ''' <exclude />
    Public Function TwainGetDefaultSourceName(ByVal HANDLE As Integer) As String
        resetStatus()
        Return Me.TwainGetDefaultSourceName(New IntPtr(HANDLE))
    End Function

    ''' <exclude />
    Public Function TwainGetDuplexMode() As Integer
        resetStatus()
        If EnableGdTWAIN(True) Then
            Return GDTWAIN_GetDuplexMode()
        Else
            ' Returns 0 when GdTWAIN cannot be enabled, so callers cannot tell that case apart
            ' from a mode value of 0.
            Return 0
        End If
    End Function

    ''' <exclude />
    Public Function TwainGetHideUI() As Boolean
        resetStatus()
        ' The native call returns an integer flag, and only a value of exactly 1 is read as True.
        Return GDTWAIN_GetHideUI() = 1
    End Function

    ''' <exclude />
    Public Function TwainGetModalUI() As Boolean
        resetStatus()
        Return GDTWAIN_GetModalUI() = 1
    End Function

    ''' <exclude />
    Public Function TwainGetLastConditionCode() As TwainConditionCode
        resetStatus()
        ' TWCC_BUMMER is the fallback that is returned when EnableGdTWAIN fails.
        Dim plStat As TwainConditionCode = TwainConditionCode.TWCC_BUMMER
        If EnableGdTWAIN(True) Then
            plStat = CType(GDTWAIN_GetLastConditionCode(), TwainConditionCode)
        End If
        Return plStat
    End Function

    ''' <exclude />
    Public Function TwainGetLastResultCode() As TwainResultCode
        resetStatus()
        ' When GdTWAIN cannot be enabled this reports TWRC_FAILURE.
        Dim plStat As TwainResultCode = TwainResultCode.TWRC_FAILURE
        If EnableGdTWAIN(True) Then plStat = CType(GDTWAIN_GetLastResultCode(), TwainResultCode)
        Return plStat
    End Function

    ''' <exclude />
    Public Function TwainGetPaperSize() As TwainPaperSize
        resetStatus()
        Return CType(GDTWAIN_GetPaperSize(), TwainPaperSize)
    End Function

    ''' <exclude />
    Public Function TwainGetPendingXfersCount() As Integer
        resetStatus()
        Return GDTWAIN_GetPendingXfersCount()
    End Function

    ''' <exclude />
    Public Function TwainGetAvailablePaperSizeCount() As Integer
        resetStatus()
        Dim result = 0
        ' Loads the ICAP_SUPPORTEDSIZES values into the native value buffer and returns how many
        ' it loaded. GetCapValueFromIdx reads from that same buffer.
        If EnableGdTWAIN(True) Then result = GDTWAIN_LoadCapValuesN(TwainCapabilities.ICAP_SUPPORTEDSIZES, 1)
        Return result
    End Function

    ''' <exclude />
    Public Function TwainGetAvailablePaperSizeNo(ByVal Number As Integer) As TwainPaperSize
        resetStatus()
        Dim plValue As Double
        Dim plCount = 0
        If EnableGdTWAIN(True) Then plCount = GDTWAIN_LoadCapValuesN(TwainCapabilities.ICAP_SUPPORTEDSIZES, 1)
        ' Number is 1-based. For example, with 5 sizes loaded and Number = 3, index 2 is read.
        ' When Number is 0, negative, or greater than the count, plValue stays 0 and is returned
        ' cast to TwainPaperSize.
        If plCount >= Number And Number > 0 Then
            plValue = CInt(GDTWAIN_GetCapValueFromIdx(Number - 1))
        End If
        Return CType(plValue, TwainPaperSize)
    End Function

    ''' <exclude />
    Public Function TwainGetPhysicalHeight() As Double
        resetStatus()
        ' Returns -1 when no source is open yet, that is, when the state is below
        ' TWAIN_SOURCEMANAGEROPEN's successor TWAIN_SOURCEOPEN. IIf evaluates both of its
        ' arguments, so the native height call runs whether or not its value is used.
        Return CDbl(IIf(TwainGetState() >= TwainStatus.TWAIN_SOURCEOPEN, GDTWAIN_GetPhysicalHeight(), -1))
    End Function

    ''' <exclude />
    Public Function TwainGetPhysicalWidth() As Double
        resetStatus()
        ' Same -1 rule as TwainGetPhysicalHeight, applied here to the width.
        Return CDbl(IIf(TwainGetState() >= TwainStatus.TWAIN_SOURCEOPEN, GDTWAIN_GetPhysicalWidth(), -1))
    End Function

    ''' <exclude />
    Public Function TwainGetSourceCount(ByVal HANDLE As IntPtr) As Integer
        resetStatus()
        Dim result = 0
        If Me.TwainGetState < TwainStatus.TWAIN_SOURCEMANAGEROPEN Then GDTWAIN_OpenSourceManager(HANDLE)
        ' A blank name, after trimming, marks the end of the list. If the first name is blank, the
        ' count stays 0.
        Dim TwainSource = PtrToStr(GDTWAIN_GetFirstSourceName())
        If Trim(TwainSource) <> "" Then
            result = 1
            TwainSource = PtrToStr(GDTWAIN_GetNextSourceName())
            ' Counts by walking the cursor to its end. For example, with three sources, the first
            ' name sets result to 1, two more non-blank names raise it to 3, and the next blank
            ' name stops the loop. Afterwards the cursor sits at the end.
            Do Until Trim(TwainSource) = ""
                result = result + 1
                TwainSource = PtrToStr(GDTWAIN_GetNextSourceName())
            Loop
        End If
        Return result
    End Function

    ''' <exclude />
    Public Function TwainGetSourceCount(ByVal HANDLE As Integer) As Integer
        resetStatus()
        Return Me.TwainGetSourceCount(New IntPtr(HANDLE))
    End Function

    ''' <exclude />
    Public Function TwainGetSourceName(ByVal HANDLE As IntPtr, ByVal SourceNo As Integer) As String
        resetStatus()
        If Me.TwainGetState < TwainStatus.TWAIN_SOURCEMANAGEROPEN Then GDTWAIN_OpenSourceManager(HANDLE)
        ' SourceNo is 1-based. The count check walks the whole list and leaves the cursor at the
        ' end, which is why the enumeration must be restarted with GetFirstSourceName below. An
        ' out-of-range SourceNo sets m_Stat to TwainError and returns an empty string.
        If (SourceNo < 1) Or (SourceNo > TwainGetSourceCount(HANDLE)) Then
            m_Stat = TorreZoStatus.TwainError
            Return ""
        End If
        Dim TwainSource = PtrToStr(GDTWAIN_GetFirstSourceName())
        ' Moves forward SourceNo - 1 times. For example, SourceNo = 3 reads the first name and
        ' then two next names, so the third entry is returned.
        For A = 1 To SourceNo - 1
            TwainSource = PtrToStr(GDTWAIN_GetNextSourceName())
        Next
        Return TwainSource
    End Function

    ''' <exclude />
    Public Function TwainGetSourceName(ByVal HANDLE As Integer, ByVal SourceNo As Integer) As String
        resetStatus()
        Return Me.TwainGetSourceName(New IntPtr(HANDLE), SourceNo)
    End Function

    ''' <exclude />
    Public Function TwainGetSourceFamily(ByVal HANDLE As IntPtr, ByVal SourceNo As Integer) As String
        resetStatus()
        If Me.TwainGetState < TwainStatus.TWAIN_SOURCEMANAGEROPEN Then GDTWAIN_OpenSourceManager(HANDLE)
        ' Uses the same 1-based check and restart as TwainGetSourceName, here applied to the
        ' family list.
        If (SourceNo < 1) Or (SourceNo > TwainGetSourceCount(HANDLE)) Then
            m_Stat = TorreZoStatus.TwainError
            Return ""
        End If
        ' The family cursor is restarted and moved forward the same way as the name cursor, so
        ' entry N lines up with the Nth source in the count.
        Dim TwainFamily = PtrToStr(GDTWAIN_GetFirstSourceFamily())
        For A = 1 To SourceNo - 1
            TwainFamily = PtrToStr(GDTWAIN_GetNextSourceFamily())
        Next
        Return TwainFamily
    End Function

    ''' <exclude />
    Public Function TwainGetSourceFamily(ByVal HANDLE As Integer, ByVal SourceNo As Integer) As String
        resetStatus()
        Return Me.TwainGetSourceFamily(New IntPtr(HANDLE), SourceNo)
    End Function

    ''' <exclude />
    Public Function TwainGetSourceManufacturer(ByVal HANDLE As IntPtr, ByVal SourceNo As Integer) As String
        resetStatus()
        If Me.TwainGetState < TwainStatus.TWAIN_SOURCEMANAGEROPEN Then GDTWAIN_OpenSourceManager(HANDLE)
        ' Uses the same validation and cursor restart as the name and family lookups.
        If (SourceNo < 1) Or (SourceNo > TwainGetSourceCount(HANDLE)) Then
            m_Stat = TorreZoStatus.TwainError
            Return ""
        End If
        Dim TwainManufact = PtrToStr(GDTWAIN_GetFirstSourceManufacturer())
        For A = 1 To SourceNo - 1
            TwainManufact = PtrToStr(GDTWAIN_GetNextSourceManufacturer())
        Next
        Return TwainManufact
    End Function

    ''' <exclude />
    Public Function TwainGetSourceManufacturer(ByVal HANDLE As Integer, ByVal SourceNo As Integer) As String
        resetStatus()
        Return Me.TwainGetSourceManufacturer(New IntPtr(HANDLE), SourceNo)
    End Function

    ''' <exclude />
    Public Function TwainGetSourceVersionInfo(ByVal HANDLE As IntPtr, ByVal SourceNo As Integer, ByRef MajorNum As Integer, ByRef MinorNum As Integer, ByRef Language As TwainLanguage, ByRef Country As TwainCountry, ByRef Info As String) As TorreZoStatus
        resetStatus()
        ' The state is checked again right after the open attempt. If the source manager still is
        ' not open, the method reports TwainError without listing any sources.
        If Me.TwainGetState < TwainStatus.TWAIN_SOURCEMANAGEROPEN Then GDTWAIN_OpenSourceManager(HANDLE)
        Dim plCountry As Integer, plLanguage As Integer, plInfo As IntPtr
        If Me.TwainGetState < TwainStatus.TWAIN_SOURCEMANAGEROPEN Then
            m_Stat = TorreZoStatus.TwainError
        Else
            If (SourceNo < 1) Or (SourceNo > TwainGetSourceCount(HANDLE)) Then
                m_Stat = TorreZoStatus.TwainError
                Return m_Stat
            End If
            ' MajorNum and MinorNum are passed straight to the native calls by reference. They are
            ' therefore overwritten at every step of the walk, and they keep the last values read
            ' even when the walk fails partway.
            If GDTWAIN_GetFirstSourceVersionInfo(MajorNum, MinorNum, plLanguage, plCountry, plInfo) Then
                For A = 1 To SourceNo - 1
                    ' A native result of 0 at any step ends the walk with TwainError.
                    If GDTWAIN_GetNextSourceVersionInfo(MajorNum, MinorNum, plLanguage, plCountry, plInfo) = 0 Then
                        m_Stat = TorreZoStatus.TwainError
                        Exit For
                    End If
                Next
                ' Language, Country and Info are written only when m_Stat is still OK after the
                ' walk. When it is not, they keep whatever the caller passed in.
                If m_Stat = TorreZoStatus.OK Then
                    Language = CType(plLanguage, TwainLanguage)
                    Country = CType(plCountry, TwainCountry)
                    Info = PtrToStr(plInfo)
                End If
            Else
                m_Stat = TorreZoStatus.TwainError
            End If
        End If
        Return m_Stat
    End Function

    ''' <exclude />
    Public Function TwainGetSourceVersionInfo(ByVal HANDLE As Integer, ByVal SourceNo As Integer, ByRef MajorNum As Integer, ByRef MinorNum As Integer, ByRef Language As TwainLanguage, ByRef Country As TwainCountry, ByRef Info As String) As TorreZoStatus
        resetStatus()
        Return Me.TwainGetSourceVersionInfo(New IntPtr(HANDLE), SourceNo, MajorNum, MinorNum, Language, Country, Info)
    End Function

    ''' <exclude />
    Public Function TwainGetState() As TwainStatus
        resetStatus()
        If EnableGdTWAIN(True) Then
            ' Converts the native state number into TwainStatus. Other methods compare this value
            ' against TWAIN_SOURCEMANAGEROPEN and TWAIN_SOURCEOPEN, so they depend on the enum
            ' values staying in order.
            Return CType(GDTWAIN_State(), TwainStatus)
        Else
            Return TwainStatus.TWAIN_ERROR
        End If
    End Function

    ''' <exclude />
    Public Function TwainIsAvailable() As Boolean
        resetStatus()
        Dim result As Boolean
        If EnableGdTWAIN(True) Then
            result = GDTWAIN_IsAvailable() = 1
        Else
            result = False
        End If
        Return result
    End Function

    ''' <exclude />
    Public Function TwainIsDuplexEnabled() As Boolean
        resetStatus()
        Dim result = False
        If EnableGdTWAIN(True) Then
            Dim Value As Double
            ' Duplex counts as enabled only when the current CAP_DUPLEXENABLED value is exactly 1.
            ' If the read fails, the method returns False.
            If TwainGetCapCurrentNumeric(TwainCapabilities.CAP_DUPLEXENABLED, Value) Then
                result = (Value = 1)
            End If
        End If
        Return result
    End Function

    ''' <exclude />
    Public Function TwainIsFileTransferModeAvailable() As Boolean
        resetStatus()
        Dim result = False
        If EnableGdTWAIN(True) Then
            Dim n As Integer
            Dim Count As Integer
            Dim CapValue As Integer
            Count = GDTWAIN_LoadCapValuesN(TwainCapabilities.CAP_XFERMECH, 1)
            ' Scans every loaded CAP_XFERMECH value and sets the result when any of them equals
            ' TWSX_FILE. The loop does not stop early once a match is found.
            For n = 0 To Count - 1
                CapValue = GDTWAIN_GetCapValueFromIdx(n)
                If CapValue = TwainXferMech.TWSX_FILE Then result = True
            Next
        End If
        Return result
    End Function

    ''' <exclude />
    Public Function TwainIsPixelTypeAvailable(ByVal PixelType As TwainPixelType) As Boolean
        resetStatus()
        Dim result = False
        If EnableGdTWAIN(True) Then
            Dim n As Integer
            Dim CapValue As Integer
            ' Uses the same buffer scan as the transfer-mode check, this time comparing each
            ' ICAP_PIXELTYPE value against the requested PixelType.
            Dim Count = GDTWAIN_LoadCapValuesN(TwainCapabilities.ICAP_PIXELTYPE, 1)
            For n = 0 To Count - 1
                CapValue = GDTWAIN_GetCapValueFromIdx(n)
                If CapValue = PixelType Then result = True
            Next
        End If
        Return result
    End Function

    ''' <exclude />
    Public Function TwainOpenDefaultSource(ByVal HANDLE As IntPtr) As Boolean
        resetStatus()
        ' The license is checked before GdTWAIN is touched. A failed check sets m_Stat to
        ' InvalidLicense and returns False without opening anything.
        If (CheckLicenseTwain() = False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return False
        End If
        If EnableGdTWAIN(True) Then
            Return GDTWAIN_OpenDefaultSource2(HANDLE) = 1
        Else
            Return False
        End If
    End Function

    ''' <exclude />
    Public Function TwainOpenDefaultSource(ByVal HANDLE As Integer) As Boolean
        resetStatus()
        Return Me.TwainOpenDefaultSource(New IntPtr(HANDLE))
    End Function

    ''' <exclude />
    Public Function TwainOpenSource(ByVal HANDLE As IntPtr, ByVal SourceName As String) As Boolean
        resetStatus()
        ' Uses the same license gate as TwainOpenDefaultSource, then opens the source whose name
        ' is given.
        If (CheckLicenseTwain() = False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return False
        End If
        If EnableGdTWAIN(True) Then
            Return GDTWAIN_OpenSource2(HANDLE, SourceName) = 1
        Else
            Return False
        End If
    End Function

    ''' <exclude />
    Public Function TwainOpenSource(ByVal HANDLE As Integer, ByVal SourceName As String) As Boolean
        resetStatus()
        Return Me.TwainOpenSource(New IntPtr(HANDLE), SourceName)
    End Function

    ''' <exclude />
    Public Function TwainResetImageLayout() As Boolean
        resetStatus()
        Return GDTWAIN_ResetImageLayout() = 1
    End Function

    ''' <exclude />
    Public Function TwainSelectSource(ByVal HANDLE As IntPtr) As Boolean
        resetStatus()
        ' When EnableGdTWAIN fails, execution reaches the end of the function, which returns the
        ' Boolean default, False. The same holds for each single-line If Return method below.
        If EnableGdTWAIN(True) Then Return GDTWAIN_SelectImageSource(HANDLE) = 1
    End Function

    ''' <exclude />
    Public Function TwainSelectSource(ByVal HANDLE As Integer) As Boolean
        resetStatus()
        Return Me.TwainSelectSource(New IntPtr(HANDLE))
    End Function

    ''' <exclude />
    Public Function TwainSetAutoBrightness(ByVal AutoBrightness As Boolean) As Boolean
        resetStatus()
        ' CInt of a VB Boolean gives -1 for True and 0 for False, so this call passes -1 rather
        ' than the 1/0 that the other setters build with IIf.
        If EnableGdTWAIN(True) Then Return GDTWAIN_SetAutoBright(CInt(AutoBrightness)) = 1
    End Function

    ''' <exclude />
    Public Function TwainSetAutoFeed(ByVal AutoFeed As Boolean) As Boolean
        resetStatus()
        If EnableGdTWAIN(True) Then
            Dim lAutoFeed As UInteger
            lAutoFeed = CUInt(IIf(AutoFeed, 1, 0))
            Return GDTWAIN_SetAutoFeed(lAutoFeed) = 1
        End If
    End Function

    ''' <exclude />
    Public Function TwainSetAutomaticBorderDetection(ByVal AutoBorderDetect As Boolean) As Boolean
        resetStatus()
        If EnableGdTWAIN(True) Then Return GDTWAIN_AutomaticBorderDetection(CInt(IIf(AutoBorderDetect, 1, 0))) = 1
    End Function

    ''' <exclude />
    Public Function TwainIsAutoSizeAvailable() As Boolean
        resetStatus()
        ' Passing Nothing discards the value that is read. Availability is judged only by whether
        ' reading the current ICAP_AUTOSIZE value succeeds, and the same pattern is used by each
        ' Is...Available method that follows.
        If EnableGdTWAIN(True) Then Return TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_AUTOSIZE, Nothing)
    End Function

    ''' <exclude />
    Public Function TwainIsRotationAvailable() As Boolean
        resetStatus()
        If EnableGdTWAIN(True) Then Return TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_ROTATION, Nothing)
    End Function

    ''' <exclude />
    Public Function TwainSetRotation(ByVal Rotation As Integer) As Boolean
        resetStatus()
        Dim result = False
        If EnableGdTWAIN(True) Then
            ' Rotation is sent as the TWTY_FIX32 item type, just as the X/Y scaling and gamma
            ' setters send their values.
            result = TwainSetCapCurrentNumeric(TwainCapabilities.ICAP_ROTATION, TwainItemTypes.TWTY_FIX32, Rotation)
        End If
        Return result
    End Function

    ''' <exclude />
    Public Function TwainGetRotation() As Double
        resetStatus()
        Dim result = 0.0R
        If EnableGdTWAIN(True) Then
            ' The result starts at 0.0, so a failed read returns 0.
            TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_ROTATION, result)
        End If
        Return result
    End Function

    ''' <exclude />
    Public Function TwainIsOrientationAvailable() As Boolean
        resetStatus()
        If EnableGdTWAIN(True) Then Return TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_ORIENTATION, Nothing)
    End Function

    ''' <exclude />
    Public Function TwainSetOrientation(ByVal Orientation As TwainOrientation) As Boolean
        resetStatus()
        Dim result = False
        If EnableGdTWAIN(True) Then
            result = TwainSetCapCurrentNumeric(TwainCapabilities.ICAP_ORIENTATION, TwainItemTypes.TWTY_UINT16, Orientation)
        End If
        Return result
    End Function

    ''' <exclude />
    Public Function TwainGetOrientation() As TwainOrientation
        resetStatus()
        Dim result = 0.0R
        If EnableGdTWAIN(True) Then
            TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_ORIENTATION, result)
        End If
        ' The current value is read as a Double and then narrowed with CInt. Option Strict Off
        ' allows the implicit conversion to TwainOrientation.
        Return CInt(result)
    End Function

    ''' <exclude />
    Public Function TwainIsAutoSizeEnabled() As Boolean
        resetStatus()
        Dim result = False
        If EnableGdTWAIN(True) Then
            Dim Value As Double
            If TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_AUTOSIZE, Value) Then
                ' Any positive current value counts as enabled. Zero, a negative value, or a
                ' failed read returns False.
                result = CBool(IIf(Value > 0, True, False))
            End If
        End If
        Return result
    End Function

    ''' <exclude />
    Public Function TwainSetAutoSize(ByVal AutoSize As Boolean) As Boolean
        resetStatus()
        Dim result = False
        Dim plSize = CInt(IIf(AutoSize, 1, 0))
        ' Unlike the fixed-type setters, this one asks the source for the ICAP_AUTOSIZE item type
        ' before writing the value 1 or 0.
        If EnableGdTWAIN(True) Then result = TwainSetCapCurrentNumeric(TwainCapabilities.ICAP_AUTOSIZE, TwainGetCapItemType(TwainCapabilities.ICAP_AUTOSIZE), plSize)
        Return result
    End Function

    ''' <exclude />
    Public Function TwainGetXScaling() As Double
        resetStatus()
        Dim result = 0.0R
        If EnableGdTWAIN(True) Then
            TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_XSCALING, result)
        End If
        Return result
    End Function

    ''' <exclude />
    Public Function TwainIsXScalingAvailable() As Boolean
        resetStatus()
        If EnableGdTWAIN(True) Then Return TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_XSCALING, Nothing)
    End Function

    ''' <exclude />
    Public Function TwainSetXScaling(ByVal XScaling As Double) As Boolean
        resetStatus()
        Dim result = False
        If EnableGdTWAIN(True) Then
            result = TwainSetCapCurrentNumeric(TwainCapabilities.ICAP_XSCALING, TwainItemTypes.TWTY_FIX32, XScaling)
        End If
        Return result
    End Function

    ''' <exclude />
    Public Function TwainGetNoiseFilter() As TwainNoiseFilterMode
        resetStatus()
        Dim result = 0.0R
        If EnableGdTWAIN(True) Then
            TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_NOISEFILTER, result)
        End If
        ' Returns 0 cast to the mode when GdTWAIN cannot be enabled or the read fails.
        Return CInt(result)
    End Function

    ''' <exclude />
    Public Function TwainIsNoiseFilterAvailable() As Boolean
        resetStatus()
        If EnableGdTWAIN(True) Then Return TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_NOISEFILTER, Nothing)
    End Function

    ''' <exclude />
    Public Function TwainSetNoiseFilter(ByVal NoiseFilter As TwainNoiseFilterMode) As Boolean
        resetStatus()
        Dim result = False
        If EnableGdTWAIN(True) Then
            ' The noise filter mode is sent as TWTY_UINT16, the same type used for orientation.
            result = TwainSetCapCurrentNumeric(TwainCapabilities.ICAP_NOISEFILTER, TwainItemTypes.TWTY_UINT16, NoiseFilter)
        End If
        Return result
    End Function

    ''' <exclude />
    Public Function TwainGetYScaling() As Double
        resetStatus()
        Dim result = 0.0R
        If EnableGdTWAIN(True) Then
            TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_YSCALING, result)
        End If
        Return result
    End Function

    ''' <exclude />
    Public Function TwainIsYScalingAvailable() As Boolean
        resetStatus()
        If EnableGdTWAIN(True) Then Return TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_YSCALING, Nothing)
    End Function

    ''' <exclude />
    Public Function TwainSetYScaling(ByVal YScaling As Double) As Boolean
        resetStatus()
        Dim result = False
        If EnableGdTWAIN(True) Then
            result = TwainSetCapCurrentNumeric(TwainCapabilities.ICAP_YSCALING, TwainItemTypes.TWTY_FIX32, YScaling)
        End If
        Return result
    End Function

    ''' <exclude />
    Public Function TwainGetGamma() As Double
        resetStatus()
        Dim result = 0.0R
        If EnableGdTWAIN(True) Then
            TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_GAMMA, result)
        End If
        Return result
    End Function

    ''' <exclude />
    Public Function TwainIsGammaAvailable() As Boolean
        resetStatus()
        If EnableGdTWAIN(True) Then Return TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_GAMMA, Nothing)
    End Function

    ''' <exclude />
    Public Function TwainSetGamma(ByVal Gamma As Double) As Boolean
        resetStatus()
        Dim result = False
        If EnableGdTWAIN(True) Then
            result = TwainSetCapCurrentNumeric(TwainCapabilities.ICAP_GAMMA, TwainItemTypes.TWTY_FIX32, Gamma)
        End If
        Return result
    End Function

    ''' <exclude />
    Public Function TwainIsAutomaticBorderDetectionAvailable() As Boolean
        resetStatus()
        If EnableGdTWAIN(True) Then Return TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_AUTOMATICBORDERDETECTION, Nothing)
    End Function

    ''' <exclude />
    Public Function TwainIsAutomaticBorderDetectionEnabled() As Boolean
        resetStatus()
        Dim result As Boolean = False
        If EnableGdTWAIN(True) Then
            Dim isEnabled As Double
            If TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_AUTOMATICBORDERDETECTION, isEnabled) Then
                ' Only a current value of exactly 1 counts as enabled.
                result = CBool(IIf(isEnabled = 1, True, False))
            End If
        End If
        Return result
    End Function

    ''' <exclude />
    Public Function TwainSetBarcodeDetection(ByVal bBarcodeDetection As Boolean) As Boolean
        resetStatus()
        ' The item type is queried from the source, and the flag is written as 1 or 0.
        If EnableGdTWAIN(True) Then Return TwainSetCapCurrentNumeric(TwainCapabilities.ICAP_BARCODEDETECTIONENABLED, TwainGetCapItemType(TwainCapabilities.ICAP_BARCODEDETECTIONENABLED), CInt(IIf(bBarcodeDetection, 1, 0)))
    End Function

    ''' <exclude />
    Public Function TwainSetAutomaticDeskew(ByVal AutoDeskew As Boolean) As Boolean
        resetStatus()
        If EnableGdTWAIN(True) Then Return GDTWAIN_AutomaticDeskew(CInt(IIf(AutoDeskew, 1, 0))) = 1
    End Function

    ''' <exclude />
    Public Function TwainIsAutomaticDeskewAvailable() As Boolean
        resetStatus()
        If EnableGdTWAIN(True) Then Return TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_AUTOMATICDESKEW, Nothing)
    End Function

    ''' <exclude />
    Public Function TwainIsEndorserAvailable() As Boolean
        resetStatus()
        If EnableGdTWAIN(True) Then Return TwainGetCapCurrentNumeric(TwainCapabilities.CAP_ENDORSER, Nothing)
    End Function

    ''' <exclude />
    Public Function TwainSetEndorserNumber(ByVal Number As Integer) As Boolean
        resetStatus()
        ' This method does not check EnableGdTWAIN. The item type is taken from the source and the
        ' number is written as given.
        Return TwainSetCapCurrentNumeric(TwainCapabilities.CAP_ENDORSER, TwainGetCapItemType(TwainCapabilities.CAP_ENDORSER), Number)
    End Function

    ''' <exclude />
    Public Function TwainGetEndorserNumber() As Integer
        resetStatus()
        ' -999999 is the value returned when CAP_ENDORSER cannot be read.
        Dim result = -999999
        Dim Value As Double
        If Me.TwainGetCapCurrentNumeric(TwainCapabilities.CAP_ENDORSER, Value) Then
            result = CInt(Value)
        End If
        Return result
    End Function

    ''' <exclude />
    Public Function TwainIsAutomaticDeskewEnabled() As Boolean
        resetStatus()
        Dim result As Boolean = False
        If EnableGdTWAIN(True) Then
            Dim Value As Double
            If TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_AUTOMATICDESKEW, Value) Then
                result = CBool(IIf(Value = 1, True, False))
            End If
        End If
        Return result
    End Function

    ''' <exclude />
    Public Function TwainIsAutomaticDiscardBlankPagesAvailable() As Boolean
        resetStatus()
        If EnableGdTWAIN(True) Then Return TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_AUTODISCARDBLANKPAGES, Nothing)
    End Function

    ''' <exclude />
    Public Function TwainIsAutomaticDiscardBlankPagesEnabled() As Boolean
        resetStatus()
        Dim result = False
        If EnableGdTWAIN(True) Then
            Dim Value As Double
            If TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_AUTODISCARDBLANKPAGES, Value) Then
                ' For example, a value of -1 or 3 reads as enabled, while -2, 0 or a failed read
                ' gives False.
                result = (Value = -1 Or Value > 0) 'TWBP_AUTO=-1, TWBP_DISABLE=-2
            End If
        End If
        Return result
    End Function

    ''' <exclude />
    Public Function TwainSetAutomaticDiscardBlankPages(ByVal AutoDiscard As Boolean) As Boolean
        resetStatus()
        ' Writes -1 to turn discarding on and -2 to turn it off, the same two values that
        ' TwainIsAutomaticDiscardBlankPagesEnabled checks for. The item type comes from the
        ' source.
        Return TwainSetCapCurrentNumeric(TwainCapabilities.ICAP_AUTODISCARDBLANKPAGES, TwainGetCapItemType(TwainCapabilities.ICAP_AUTODISCARDBLANKPAGES), CInt(IIf(AutoDiscard, -1, -2)))
    End Function

    ''' <exclude />
    Public Function TwainSetAutomaticRotation(ByVal AutoRotate As Boolean) As Boolean
        resetStatus()
        ' Like TwainResetImageLayout, this setter goes straight to the native call without calling
        ' EnableGdTWAIN, and it reports success only when that call returns exactly 1.
        Return GDTWAIN_AutomaticRotate(CInt(IIf(AutoRotate, 1, 0))) = 1
    End Function

End Class
