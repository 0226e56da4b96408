' Wraps a native TWAIN layer, reached through GdTwainImports.modGdTwain, to give typed get, set
' and enumeration access to the imprinter and image-acquisition capabilities of the current
' source. Each method starts with resetStatus, and most then call EnableGdTWAIN(True) before
' touching the native layer. The per-capability methods go through a few shared helpers.
' TwainGetCapCurrentNumeric and TwainGetCapCurrentString read a value and judge success from
' TwainGetLastResultCode. TwainSetCapCurrentNumeric and TwainSetCapCurrentString write one value,
' and TwainGetCapItemType supplies the item type that a numeric write needs. Enumeration works in
' two steps: GDTWAIN_LoadCapValuesN or GDTWAIN_LoadCapValuesS loads a capability's value list and
' returns its count, then GDTWAIN_GetCapValueFromIdx reads one entry from that list by zero-based
' index.
Partial Public NotInheritable Class GdPictureImaging

#Region "Members & constants"

#End Region

#Region "TWAIN - Imprinter"

    ''' <summary>
    ''' GDTWAIN_RegisterApp is called only while TwainGetState is below 5. At 5 or above nothing is
    ''' sent and m_Stat is set to TwainError. If EnableGdTWAIN returns False, neither branch runs
    ''' and m_Stat is not touched here.
    ''' </summary>
    Public Sub TwainSetApplicationInfo(ByVal MajorNumVersion As Integer, ByVal MinorNumVersion As Integer, ByVal LanguageID As TwainLanguage, ByVal CountryID As TwainCountry, ByVal VersionInfo As String, ByVal CompanyName As String, ByVal ProductFamily As String, ByVal ProductName As String)
        resetStatus()
        If GdTwainImports.modGdTwain.EnableGdTWAIN(True) Then
            Dim State As TwainState = Me.TwainGetState()
            If State < 5 Then
                GdTwainImports.modGdTwain.GDTWAIN_RegisterApp(MajorNumVersion, MinorNumVersion, LanguageID, CountryID, VersionInfo, CompanyName, ProductFamily, ProductName)
            Else
                m_Stat = TorreZoStatus.TwainError
            End If
        End If
    End Sub

    ''' <summary>
    ''' The native layer reports the flag as an integer, and only 1 maps to True. When EnableGdTWAIN
    ''' returns False the function ends without a Return, so VB yields the default False.
    ''' </summary>
    Public Function TwainUserClosedSource() As Boolean
        resetStatus()
        If GdTwainImports.modGdTwain.EnableGdTWAIN(True) Then
            Return (GdTwainImports.modGdTwain.GDTWAIN_UserClosedSource() = 1)
        End If
    End Function

    ''' <summary>
    ''' As with TwainUserClosedSource, only a native result of 1 counts as True, and the default
    ''' False comes back when EnableGdTWAIN fails.
    ''' </summary>
    Public Function TwainLastXferFail() As Boolean
        resetStatus()
        If GdTwainImports.modGdTwain.EnableGdTWAIN(True) Then
            Return (GdTwainImports.modGdTwain.GDTWAIN_XferFail() = 1)
        End If
    End Function

    ''' <summary>
    ''' This method and the next two call the native function directly, without first calling
    ''' EnableGdTWAIN. A native return of 1 is reported as True and anything else as False.
    ''' </summary>
    Public Function TwainEndAllXfers() As Boolean
        resetStatus()
        Return GdTwainImports.modGdTwain.GDTWAIN_AbortAllPendingXfers = 1
    End Function

    Public Function TwainEndXfer() As Boolean
        resetStatus()
        Return GdTwainImports.modGdTwain.GDTWAIN_EndXfer = 1
    End Function

    Public Function TwainStopFeeder() As Boolean
        resetStatus()
        Return GdTwainImports.modGdTwain.GDTWAIN_StopFeeder = 1
    End Function

    ''' <summary>
    ''' Loads the CAP_PRINTER value list and returns how many entries it holds, or 0 when
    ''' EnableGdTWAIN fails. The count is the upper bound for Number in
    ''' TwainGetAvailableImprinterModeNo.
    ''' </summary>
    Public Function TwainGetAvailableImprinterModeCount() As Integer
        resetStatus()
        Dim nRet = 0
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            nRet = GdTwainImports.modGdTwain.GDTWAIN_LoadCapValuesN(TwainCapabilities.CAP_PRINTER, 1)
        End If
        Return nRet
    End Function

    ''' <summary>
    ''' Number is 1-based. The list is reloaded on every call, and the entry at index Number - 1 is
    ''' read only if Number is between 1 and the count. With 3 modes, Number 3 reads index 2, while
    ''' Number 0 or 4 leaves nRet at -1.
    ''' </summary>
    Public Function TwainGetAvailableImprinterModeNo(ByVal Number As Integer) As TwainPrinterMode
        resetStatus()
        Dim nRet As Double, nCount As Integer = 0
        nRet = -1
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            nCount = GdTwainImports.modGdTwain.GDTWAIN_LoadCapValuesN(TwainCapabilities.CAP_PRINTER, 1)
        End If
        If (nCount >= Number And Number > 0) Then
            nRet = GdTwainImports.modGdTwain.GDTWAIN_GetCapValueFromIdx(Number - 1)
        End If
        ' CType on an enum does not check the value against the declared members, so -1 or any
        ' unlisted code passes through as a TwainPrinterMode.
        Return CType(nRet, TwainPrinterMode)
    End Function

    ''' <summary>
    ''' The item type is fetched from the source first because TwainSetCapCurrentNumeric encodes the
    ''' value differently for TWTY_FIX32 than for the other types.
    ''' </summary>
    Public Function TwainSetImprinterMode(ByVal PrinterMode As TwainPrinterMode) As Boolean
        resetStatus()
        Dim eType As TwainItemTypes
        Dim cap As TwainCapabilities = TwainCapabilities.CAP_PRINTER
        eType = TwainGetCapItemType(cap)
        Return TwainSetCapCurrentNumeric(cap, eType, PrinterMode)
    End Function

    ''' <summary>
    ''' Falls back to TWPR_UNSUPPORTED whenever the current value cannot be read, including when
    ''' EnableGdTWAIN fails.
    ''' </summary>
    Public Function TwainGetImprinterMode() As TwainPrinterMode
        resetStatus()
        Dim ret As TwainPrinterMode = TwainPrinterMode.TWPR_UNSUPPORTED
        Dim Value As Double
        If (TwainGetCapCurrentNumeric(TwainCapabilities.CAP_PRINTER, Value)) Then
            ret = CType(Value, TwainPrinterMode)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Only a current value of exactly 1 counts as enabled. A capability that cannot be read also
    ''' yields False.
    ''' </summary>
    Public Function TwainIsImprinterEnabled() As Boolean
        resetStatus()
        Dim Value As Double, nRes As Boolean = False
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            If (TwainGetCapCurrentNumeric(TwainCapabilities.CAP_PRINTERENABLED, Value)) Then nRes = (Value = 1)
        End If
        Return nRes
    End Function

    ''' <summary>
    ''' Availability is judged only by whether the current CAP_PRINTER value can be read, and the
    ''' value itself is discarded. If EnableGdTWAIN fails, the function ends without a Return and
    ''' yields False.
    ''' </summary>
    Public Function TwainIsImprinterAvailable() As Boolean
        resetStatus()
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            Dim Value As Double = 0
            Return TwainGetCapCurrentNumeric(TwainCapabilities.CAP_PRINTER, Value)
        End If
    End Function

    ''' <summary>
    ''' Returns -1 when the index cannot be read. Otherwise the Double is assigned to an Integer
    ''' through implicit conversion, so 2.0 becomes 2.
    ''' </summary>
    Public Function TwainGetImprinterIndex() As Integer
        resetStatus()
        Dim ret As Integer = -1
        Dim Value As Double = 0
        If (TwainGetCapCurrentNumeric(TwainCapabilities.CAP_PRINTERINDEX, Value)) Then
            ret = Value
        End If
        Return ret
    End Function

    Public Function TwainSetImprinterIndex(ByVal Index As Integer) As Boolean
        resetStatus()
        Dim eType As TwainItemTypes = TwainGetCapItemType(TwainCapabilities.CAP_PRINTERINDEX)
        Return TwainSetCapCurrentNumeric(TwainCapabilities.CAP_PRINTERINDEX, eType, Index)
    End Function

    ''' <summary>
    ''' The string is always written as TWTY_STR255, whatever TwainGetCapItemType would report for
    ''' CAP_PRINTERSUFFIX.
    ''' </summary>
    Public Function TwainSetImprinterSuffix(ByVal Suffix As String) As Boolean
        resetStatus()
        Return TwainSetCapCurrentString(TwainCapabilities.CAP_PRINTERSUFFIX, TwainItemTypes.TWTY_STR255, Suffix)
    End Function

    ''' <summary>
    ''' The success flag from TwainGetCapCurrentString is not checked. The caller gets whatever that
    ''' helper left in ret, which is the empty string when EnableGdTWAIN fails.
    ''' </summary>
    Public Function TwainGetImprinterSuffix() As String
        resetStatus()
        Dim ret As String = ""
        TwainGetCapCurrentString(TwainCapabilities.CAP_PRINTERSUFFIX, ret)
        Return ret
    End Function

    ''' <summary>
    ''' Writes CAP_PRINTERSTRING with the same fixed TWTY_STR255 item type that the suffix setter
    ''' uses.
    ''' </summary>
    Public Function TwainSetImprinterString(ByVal Suffix As String) As Boolean
        resetStatus()
        Return TwainSetCapCurrentString(TwainCapabilities.CAP_PRINTERSTRING, TwainItemTypes.TWTY_STR255, Suffix)
    End Function

    Public Function TwainGetImprinterString() As String
        resetStatus()
        Dim ret As String = ""
        TwainGetCapCurrentString(TwainCapabilities.CAP_PRINTERSTRING, ret)
        Return ret
    End Function
#End Region

#Region "TWAIN - Advanced Functions"

    ''' <summary>
    ''' Same load-and-count step as the imprinter mode list, applied to ICAP_IMAGEFILEFORMAT. Pair
    ''' it with TwainGetAvailableImageFileFormatNo, which takes a 1-based position up to this count.
    ''' </summary>
    Public Function TwainGetAvailableImageFileFormatCount() As Integer
        resetStatus()
        Dim nRet = 0
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            nRet = GdTwainImports.modGdTwain.GDTWAIN_LoadCapValuesN(TwainCapabilities.ICAP_IMAGEFILEFORMAT, 1)
        End If
        Return nRet
    End Function

    ''' <summary>
    ''' A Number outside 1 through count returns -1 cast to TwainImageFileFormats. This differs from
    ''' TWFF_UNSUPPORTED, which TwainGetImageFileFormat uses for a failed read.
    ''' </summary>
    Public Function TwainGetAvailableImageFileFormatNo(ByVal Number As Integer) As TwainImageFileFormats
        resetStatus()
        Dim nRet As Double, nCount As Integer = 0
        nRet = -1
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            nCount = GdTwainImports.modGdTwain.GDTWAIN_LoadCapValuesN(TwainCapabilities.ICAP_IMAGEFILEFORMAT, 1)
        End If
        If (nCount >= Number And Number > 0) Then
            nRet = GdTwainImports.modGdTwain.GDTWAIN_GetCapValueFromIdx(Number - 1)
        End If
        Return CType(nRet, TwainImageFileFormats)
    End Function

    Public Function TwainSetImageFileFormat(ByVal ImageFileFormat As TwainImageFileFormats) As Boolean
        resetStatus()
        Dim eType As TwainItemTypes
        Dim cap As TwainCapabilities = TwainCapabilities.ICAP_IMAGEFILEFORMAT
        eType = TwainGetCapItemType(cap)
        Return TwainSetCapCurrentNumeric(cap, eType, ImageFileFormat)
    End Function

    Public Function TwainGetImageFileFormat() As TwainImageFileFormats
        resetStatus()
        Dim ret As TwainImageFileFormats = TwainImageFileFormats.TWFF_UNSUPPORTED
        Dim Value As Double
        If (TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_IMAGEFILEFORMAT, Value)) Then
            ret = CType(Value, TwainImageFileFormats)
        End If
        Return ret
    End Function

    Public Function TwainSetBitDepthReduction(ByVal BitDepthReduction As TwainBitDepthReduction) As Boolean
        resetStatus()
        Dim eType As TwainItemTypes
        Dim cap As TwainCapabilities = TwainCapabilities.ICAP_BITDEPTHREDUCTION
        eType = TwainGetCapItemType(cap)
        Return TwainSetCapCurrentNumeric(cap, eType, BitDepthReduction)
    End Function

    Public Function TwainGetBitDepthReduction() As TwainBitDepthReduction
        resetStatus()
        Dim ret As TwainBitDepthReduction = TwainBitDepthReduction.TWBR_UNSUPPORTED
        Dim Value As Double
        If (TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_BITDEPTHREDUCTION, Value)) Then
            ret = CType(Value, TwainBitDepthReduction)
        End If
        Return ret
    End Function

    Public Function TwainSetCompression(ByVal Compression As TwainCompression) As Boolean
        resetStatus()
        Dim eType As TwainItemTypes
        Dim cap As TwainCapabilities = TwainCapabilities.ICAP_COMPRESSION
        eType = TwainGetCapItemType(cap)
        Return TwainSetCapCurrentNumeric(cap, eType, Compression)
    End Function

    Public Function TwainGetCompression() As TwainCompression
        resetStatus()
        Dim ret As TwainCompression = TwainCompression.TWCP_UNSUPPORTED
        Dim Value As Double
        If (TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_COMPRESSION, Value)) Then
            ret = CType(Value, TwainCompression)
        End If
        Return ret
    End Function

    Public Function TwainGetAvailableCompressionCount() As Integer
        resetStatus()
        Dim nRet = 0
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            nRet = GdTwainImports.modGdTwain.GDTWAIN_LoadCapValuesN(TwainCapabilities.ICAP_COMPRESSION, 1)
        End If
        Return nRet
    End Function

    Public Function TwainGetAvailableCompressionNo(ByVal Number As Integer) As TwainCompression
        resetStatus()
        Dim nRet As Double, nCount As Integer = 0
        nRet = -1
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            nCount = GdTwainImports.modGdTwain.GDTWAIN_LoadCapValuesN(TwainCapabilities.ICAP_COMPRESSION, 1)
        End If
        If (nCount >= Number And Number > 0) Then
            nRet = GdTwainImports.modGdTwain.GDTWAIN_GetCapValueFromIdx(Number - 1)
        End If
        Return CType(nRet, TwainCompression)
    End Function

    Public Function TwainGetAvailableBrightnessCount() As Integer
        resetStatus()
        Dim nRet = 0
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            nRet = GdTwainImports.modGdTwain.GDTWAIN_LoadCapValuesN(TwainCapabilities.ICAP_BRIGHTNESS, 1)
        End If
        Return nRet
    End Function

    ''' <summary>
    ''' nRet gets no sentinel, so a Number outside 1 through count returns 0, the Double default. To
    ''' tell this apart from a listed value of 0, check Number against
    ''' TwainGetAvailableBrightnessCount first.
    ''' </summary>
    Public Function TwainGetAvailableBrightnessNo(ByVal Number As Integer) As Double
        resetStatus()
        Dim nRet As Double, nCount As Integer = 0
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            nCount = GdTwainImports.modGdTwain.GDTWAIN_LoadCapValuesN(TwainCapabilities.ICAP_BRIGHTNESS, 1)
        End If
        If (nCount >= Number And Number > 0) Then
            nRet = GdTwainImports.modGdTwain.GDTWAIN_GetCapValueFromIdx(Number - 1)
        End If
        Return nRet
    End Function

    Public Function TwainGetAvailableContrastCount() As Integer
        resetStatus()
        Dim nRet = 0
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            nRet = GdTwainImports.modGdTwain.GDTWAIN_LoadCapValuesN(TwainCapabilities.ICAP_CONTRAST, 1)
        End If
        Return nRet
    End Function

    ''' <summary>
    ''' Follows the brightness reader exactly: the contrast list is reloaded, and a Number out of
    ''' range gives 0.
    ''' </summary>
    Public Function TwainGetAvailableContrastNo(ByVal Number As Integer) As Double
        resetStatus()
        Dim nRet As Double, nCount As Integer = 0
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            nCount = GdTwainImports.modGdTwain.GDTWAIN_LoadCapValuesN(TwainCapabilities.ICAP_CONTRAST, 1)
        End If
        If (nCount >= Number And Number > 0) Then
            nRet = GdTwainImports.modGdTwain.GDTWAIN_GetCapValueFromIdx(Number - 1)
        End If
        Return nRet
    End Function

    Public Function TwainGetAvailableBitDepthCount() As Integer
        resetStatus()
        Dim nRet = 0
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            nRet = GdTwainImports.modGdTwain.GDTWAIN_LoadCapValuesN(TwainCapabilities.ICAP_BITDEPTH, 1)
        End If
        Return nRet
    End Function

    ''' <summary>
    ''' The entry is stored in an Integer, so the value read from the list is converted to a whole
    ''' bit depth. A Number out of range gives 0.
    ''' </summary>
    Public Function TwainGetAvailableBitDepthNo(ByVal Number As Integer) As Integer
        resetStatus()
        Dim nCount = 0
        Dim nRet As Integer = 0
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            nCount = GdTwainImports.modGdTwain.GDTWAIN_LoadCapValuesN(TwainCapabilities.ICAP_BITDEPTH, 1)
        End If
        If (nCount >= Number And Number > 0) Then
            nRet = GdTwainImports.modGdTwain.GDTWAIN_GetCapValueFromIdx(Number - 1)
        End If
        Return nRet
    End Function

    Public Function TwainGetAvailablePixelTypeCount() As Integer
        resetStatus()
        Dim nRet = 0
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            nRet = GdTwainImports.modGdTwain.GDTWAIN_LoadCapValuesN(TwainCapabilities.ICAP_PIXELTYPE, 1)
        End If
        Return nRet
    End Function

    ''' <summary>
    ''' A Number out of range gives 0 cast to TwainPixelType, not the -1 used by the printer-mode
    ''' and file-format readers.
    ''' </summary>
    Public Function TwainGetAvailablePixelTypeNo(ByVal Number As Integer) As TwainPixelType
        resetStatus()
        Dim nRet As Integer, nCount As Integer = 0
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            nCount = GdTwainImports.modGdTwain.GDTWAIN_LoadCapValuesN(TwainCapabilities.ICAP_PIXELTYPE, 1)
        End If
        If (nCount >= Number And Number > 0) Then
            nRet = GdTwainImports.modGdTwain.GDTWAIN_GetCapValueFromIdx(Number - 1)
        End If
        Return CType(nRet, TwainPixelType)
    End Function

    Public Function TwainGetAvailableXResolutionCount() As Integer
        resetStatus()
        Dim nRet = 0
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            nRet = GdTwainImports.modGdTwain.GDTWAIN_LoadCapValuesN(TwainCapabilities.ICAP_XRESOLUTION, 1)
        End If
        Return nRet
    End Function

    ''' <summary>
    ''' No is 1-based, like Number in the other readers. The entry is converted to Integer, and
    ''' out-of-range positions give 0.
    ''' </summary>
    Public Function TwainGetAvailableXResolutionNo(ByVal No As Integer) As Integer
        resetStatus()
        Dim nCount = 0
        Dim nRet As Integer = 0
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            nCount = GdTwainImports.modGdTwain.GDTWAIN_LoadCapValuesN(TwainCapabilities.ICAP_XRESOLUTION, 1)
        End If
        If (nCount >= No And No > 0) Then
            nRet = GdTwainImports.modGdTwain.GDTWAIN_GetCapValueFromIdx(No - 1)
        End If
        Return nRet
    End Function

    Public Function TwainGetAvailableYResolutionCount() As Integer
        resetStatus()
        Dim nRet = 0
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            nRet = GdTwainImports.modGdTwain.GDTWAIN_LoadCapValuesN(TwainCapabilities.ICAP_YRESOLUTION, 1)
        End If
        Return nRet
    End Function

    Public Function TwainGetAvailableYResolutionNo(ByVal No As Integer) As Integer
        resetStatus()
        Dim nCount = 0
        Dim nRet As Integer = 0
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            nCount = GdTwainImports.modGdTwain.GDTWAIN_LoadCapValuesN(TwainCapabilities.ICAP_YRESOLUTION, 1)
        End If
        If (nCount >= No And No > 0) Then
            nRet = GdTwainImports.modGdTwain.GDTWAIN_GetCapValueFromIdx(No - 1)
        End If
        Return nRet
    End Function

    ''' <summary>
    ''' Capabilities in the listed set are counted with GDTWAIN_LoadCapValuesS, and all others with
    ''' GDTWAIN_LoadCapValuesN. Pair the result with TwainGetAvailableCapValueNoString for the
    ''' listed set and with TwainGetAvailableCapValueNoNumeric otherwise, so that the reader reloads
    ''' the same kind of list.
    ''' </summary>
    Public Function TwainGetAvailableCapValuesCount(ByVal Cap As TwainCapabilities) As Integer
        resetStatus()
        Dim nCount As Integer = 0
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            If Cap = TwainCapabilities.ICAP_HALFTONES Or Cap = TwainCapabilities.CAP_AUTHOR Or Cap = TwainCapabilities.CAP_CAPTION Or Cap = TwainCapabilities.CAP_TIMEDATE Or Cap = TwainCapabilities.CAP_DEVICETIMEDATE Or Cap = TwainCapabilities.CAP_PRINTERSTRING Or Cap = TwainCapabilities.CAP_PRINTERSUFFIX Or Cap = TwainCapabilities.CAP_SERIALNUMBER Or Cap = TwainCapabilities.ICAP_HALFTONES Then
                nCount = GdTwainImports.modGdTwain.GDTWAIN_LoadCapValuesS(Cap, 1)
            Else
                nCount = GdTwainImports.modGdTwain.GDTWAIN_LoadCapValuesN(Cap, 1)
            End If
        End If
        Return nCount
    End Function
    ''' <summary>
    ''' A generic 1-based reader for numeric lists. It reloads with GDTWAIN_LoadCapValuesN on each
    ''' call and returns 0 for any Number outside 1 through count.
    ''' </summary>
    Public Function TwainGetAvailableCapValueNoNumeric(ByVal Cap As TwainCapabilities, ByVal Number As Integer) As Double
        resetStatus()
        Dim nCount As Integer = 0
        Dim nRet As Double = 0
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            nCount = GdTwainImports.modGdTwain.GDTWAIN_LoadCapValuesN(Cap, 1)
        End If
        If (nCount >= Number And Number > 0) Then
            nRet = GdTwainImports.modGdTwain.GDTWAIN_GetCapValueFromIdx(Number - 1)
        End If
        Return nRet
    End Function
    ''' <summary>
    ''' The string counterpart: the list is loaded with GDTWAIN_LoadCapValuesS, and the entry comes
    ''' back as a pointer that modHelper.PtrToStr turns into a String. A Number out of range gives
    ''' an empty string.
    ''' </summary>
    Public Function TwainGetAvailableCapValueNoString(ByVal Cap As TwainCapabilities, ByVal Number As Integer) As String
        resetStatus()
        Dim nCount As Integer = 0
        Dim nRet As String = ""
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            nCount = GdTwainImports.modGdTwain.GDTWAIN_LoadCapValuesS(Cap, 1)
        End If
        If (nCount >= Number And Number > 0) Then
            nRet = modHelper.PtrToStr(GdTwainImports.modGdTwain.GDTWAIN_GetCapValueFromIdxS(Number - 1))
        End If
        Return nRet
    End Function


    ''' <summary>
    ''' The native query fills nVal with a bit mask that is split into five flags: 1 for get, 2 for
    ''' set, 4 for get default, 8 for get current and 16 for reset. For example, nVal = 9 sets only
    ''' SupportGet and SupportGetCurrent. When the query fails, the ByRef flags keep whatever the
    ''' caller passed in and False is returned.
    ''' </summary>
    Public Function TwainGetCapQuerySupport(ByVal Cap As TwainCapabilities, ByRef SupportGet As Boolean, ByRef SupportSet As Boolean, ByRef SupportGetDefault As Boolean, ByRef SupportGetCurrent As Boolean, ByRef SupportReset As Boolean) As Boolean
        resetStatus()
        Dim QuerySuppoted As Boolean
        Dim nVal As Integer
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            QuerySuppoted = (GdTwainImports.modGdTwain.GDTWAIN_QuerySupport(Cap, nVal) = 1)
            If (QuerySuppoted) Then
                SupportGet = ((nVal And 1) <> 0)
                SupportSet = ((nVal And 2) <> 0)
                SupportGetDefault = ((nVal And 4) <> 0)
                SupportGetCurrent = ((nVal And 8) <> 0)
                SupportReset = ((nVal And 16) <> 0)
            End If
        End If
        Return QuerySuppoted
    End Function

    ''' <summary>
    ''' CurrentValue is zeroed first, so callers see 0 when EnableGdTWAIN fails. Success comes from
    ''' TwainGetLastResultCode after the native read rather than from the value, because 0 can be a
    ''' real current value.
    ''' </summary>
    Public Function TwainGetCapCurrentNumeric(ByVal Cap As TwainCapabilities, ByRef CurrentValue As Double) As Boolean
        resetStatus()
        CurrentValue = 0
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            CurrentValue = GdTwainImports.modGdTwain.GDTWAIN_GetCapCurrentNumeric(Cap)
            Return (TwainGetLastResultCode() = TwainResultCode.TWRC_SUCCESS)
        End If
    End Function

    ''' <summary>
    ''' Same contract as TwainGetCapCurrentNumeric, except that the native call reads the source's
    ''' default value into the ByRef argument.
    ''' </summary>
    Public Function TwainGetCapDefaultNumeric(ByVal Cap As TwainCapabilities, ByRef CurrentValue As Double) As Boolean
        resetStatus()
        CurrentValue = 0
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            CurrentValue = GdTwainImports.modGdTwain.GDTWAIN_GetCapDefaultNumeric(Cap)
            Return (TwainGetLastResultCode() = TwainResultCode.TWRC_SUCCESS)
        End If
    End Function

    ''' <summary>
    ''' The range is loaded with GDTWAIN_LoadCapValuesRangeN. A positive result means step, min and
    ''' max can then be read from the GetLast accessors. The result is set through the function
    ''' name, so False stands unless the load succeeds, and the three ByRef values are left
    ''' untouched on failure.
    ''' </summary>
    Public Function TwainGetCapRangeNumeric(ByVal Cap As TwainCapabilities, ByRef nMinValue As Double, ByRef nMaxValue As Double, ByRef nStepValue As Double) As Boolean
        resetStatus()
        TwainGetCapRangeNumeric = False
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            If (GdTwainImports.modGdTwain.GDTWAIN_LoadCapValuesRangeN(Cap) > 0) Then
                nStepValue = GdTwainImports.modGdTwain.GDTWAIN_GetLastStepCapValueRange()
                nMinValue = GdTwainImports.modGdTwain.GDTWAIN_GetLastMinCapValueRange()
                nMaxValue = GdTwainImports.modGdTwain.GDTWAIN_GetLastMaxCapValueRange()
                TwainGetCapRangeNumeric = True
            End If
        End If
    End Function

    ''' <summary>
    ''' The string form of TwainGetCapCurrentNumeric: it sets an empty string, does the native read,
    ''' then judges success by the last TWAIN result code.
    ''' </summary>
    Public Function TwainGetCapCurrentString(ByVal Cap As TwainCapabilities, ByRef CurrentValue As String) As Boolean
        resetStatus()
        CurrentValue = ""
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            CurrentValue = GdTwainImports.modGdTwain.GDTWAIN_GetCapCurrentString(Cap)
            Return (TwainGetLastResultCode() = TwainResultCode.TWRC_SUCCESS)
        End If
    End Function

    Public Function TwainGetCapDefaultString(ByVal Cap As TwainCapabilities, ByRef CurrentValue As String) As Boolean
        resetStatus()
        CurrentValue = ""
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            CurrentValue = GdTwainImports.modGdTwain.GDTWAIN_GetCapDefaultString(Cap)
            Return (TwainGetLastResultCode() = TwainResultCode.TWRC_SUCCESS)
        End If
    End Function

    ''' <summary>
    ''' Feeder support is probed by trying to write 1 to CAP_FEEDERENABLED, then writing the saved
    ''' value back whatever the outcome. The source's feeder setting changes briefly during the
    ''' call. The probe runs only if the current value can be read; otherwise False is returned.
    ''' </summary>
    Public Function TwainHasFeeder() As Boolean
        resetStatus()
        Dim bRes As Boolean, CurValue As Double
        bRes = False
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            If (TwainGetCapCurrentNumeric(TwainCapabilities.CAP_FEEDERENABLED, CurValue)) Then
                If (TwainSetCapCurrentNumeric(TwainCapabilities.CAP_FEEDERENABLED, TwainGetCapItemType(TwainCapabilities.CAP_FEEDERENABLED), 1)) Then bRes = True
                ' CInt turns the saved Double back into an integer for the restoring write. The
                ' result of this restore is not checked.
                TwainSetCapCurrentNumeric(TwainCapabilities.CAP_FEEDERENABLED, TwainGetCapItemType(TwainCapabilities.CAP_FEEDERENABLED), CInt(CurValue))
            End If
        End If
        Return bRes
    End Function

    ''' <summary>
    ''' A flatbed is assumed if CAP_FEEDERENABLED can be set to 0, the opposite probe of
    ''' TwainHasFeeder. A source whose feeder capability cannot be read at all is reported as having
    ''' a flatbed.
    ''' </summary>
    Public Function TwainHasFlatBed() As Boolean
        resetStatus()
        Dim bRes As Boolean, CurrentValue As Double, DuplexValue As Double, AutoFeedValue As Double
        bRes = False
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            If (TwainGetCapCurrentNumeric(TwainCapabilities.CAP_FEEDERENABLED, CurrentValue)) Then
                ' The success of these two reads is not checked. Whatever values they leave are
                ' written back after the probe, together with the feeder value.
                TwainGetCapCurrentNumeric(TwainCapabilities.CAP_DUPLEXENABLED, DuplexValue)
                TwainGetCapCurrentNumeric(TwainCapabilities.CAP_AUTOFEED, AutoFeedValue)
                If (TwainSetCapCurrentNumeric(TwainCapabilities.CAP_FEEDERENABLED, TwainGetCapItemType(TwainCapabilities.CAP_FEEDERENABLED), 0)) Then
                    bRes = True
                End If
                ' The restores run in order: feeder first, then duplex, then autofeed. Each uses
                ' the item type queried from the source at that moment.
                TwainSetCapCurrentNumeric(TwainCapabilities.CAP_FEEDERENABLED, TwainGetCapItemType(TwainCapabilities.CAP_FEEDERENABLED), CInt(CurrentValue))
                TwainSetCapCurrentNumeric(TwainCapabilities.CAP_DUPLEXENABLED, TwainGetCapItemType(TwainCapabilities.CAP_DUPLEXENABLED), CInt(DuplexValue))
                TwainSetCapCurrentNumeric(TwainCapabilities.CAP_AUTOFEED, TwainGetCapItemType(TwainCapabilities.CAP_AUTOFEED), CInt(AutoFeedValue))
            Else
                bRes = True
            End If
        End If
        Return bRes
    End Function

    Public Function TwainIsFeederSelected() As Boolean
        resetStatus()
        Dim nVal As Double, bRes As Boolean = False
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            If (TwainGetCapCurrentNumeric(TwainCapabilities.CAP_FEEDERENABLED, nVal)) Then
                bRes = (nVal = 1)
            End If
        End If
        Return bRes
    End Function

    ''' <summary>
    ''' CAP_DEVICEONLINE is read the same way as the feeder flags. A source that cannot report it is
    ''' treated as offline.
    ''' </summary>
    Public Function TwainIsDeviceOnline() As Boolean
        resetStatus()
        Dim nVal As Double, bRes As Boolean = False
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            If (TwainGetCapCurrentNumeric(TwainCapabilities.CAP_DEVICEONLINE, nVal)) Then
                bRes = (nVal = 1)
            End If
        End If
        Return bRes
    End Function

    ''' <summary>
    ''' IIf returns Object, so the CType turns the Boolean choice into the integer 1 or 0 that the
    ''' capability write expects.
    ''' </summary>
    Public Function TwainSelectFeeder(ByVal SelectFeeder As Boolean) As Boolean
        resetStatus()
        Dim boolRet As Boolean = False
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            boolRet = TwainSetCapCurrentNumeric(TwainCapabilities.CAP_FEEDERENABLED, TwainGetCapItemType(TwainCapabilities.CAP_FEEDERENABLED), CType(IIf(SelectFeeder, 1, 0), Integer))
        End If
        Return boolRet
    End Function

    ''' <summary>
    ''' False covers both an empty feeder and a source that cannot report CAP_FEEDERLOADED.
    ''' </summary>
    Public Function TwainIsFeederLoaded() As Boolean
        resetStatus()
        Dim nVal As Double, bRes As Boolean = False
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            If (TwainGetCapCurrentNumeric(TwainCapabilities.CAP_FEEDERLOADED, nVal)) Then
                bRes = (nVal = 1)
            End If
        End If
        Return bRes
    End Function

    ''' <summary>
    ''' Every value reaches the native layer in a 32-bit unsigned container. TWTY_FIX32 items are
    ''' converted with GDTWAIN_ToFix32, and all other types are sent as integer bits.
    ''' </summary>
    Public Function TwainSetCapCurrentNumeric(ByVal Cap As TwainCapabilities, ByVal ItemType As TwainItemTypes, ByVal NewValue As Double) As Boolean
        resetStatus()
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            Dim uValue As UInteger
            If ItemType = TwainItemTypes.TWTY_FIX32 Then
                uValue = GdTwainImports.modGdTwain.GDTWAIN_ToFix32(NewValue)
            Else
                ' Negative values within Int32 range are reinterpreted as their two's-complement
                ' bit pattern, because CUInt would reject them. For example, -1 becomes
                ' 4294967295. Other values go through CUInt, which rounds fractions and raises
                ' OverflowException below Int32.MinValue or above UInt32.MaxValue.
                If NewValue < 0 AndAlso (NewValue >= Integer.MinValue) AndAlso (NewValue <= Int32.MaxValue) Then
                    uValue = BitConverter.ToUInt32(BitConverter.GetBytes(CInt(NewValue)), 0)
                Else
                    uValue = CUInt(NewValue)
                End If
            End If
            ' Any nonzero native result counts as success. When EnableGdTWAIN fails, the function
            ' yields the default False.
            Return GdTwainImports.modGdTwain.GDTWAIN_SetCapOneValue(Cap, ItemType, uValue) <> 0
        End If
    End Function

    ''' <summary>
    ''' The string and item type are passed on unchanged. A nonzero native result means success, and
    ''' the default False comes back when EnableGdTWAIN fails.
    ''' </summary>
    Public Function TwainSetCapCurrentString(ByVal Cap As TwainCapabilities, ByVal ItemType As TwainItemTypes, ByVal NewValue As String) As Boolean
        resetStatus()
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            Return GdTwainImports.modGdTwain.GDTWAIN_SetCapOneValueS(Cap, ItemType, NewValue) <> 0
        End If
    End Function

    ''' <summary>
    ''' Returns whether GDTWAIN_Reset reported a nonzero result for the capability. When
    ''' EnableGdTWAIN fails, the default False comes back.
    ''' </summary>
    Public Function TwainResetCap(ByVal Cap As TwainCapabilities) As Boolean
        resetStatus()
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            Return (GdTwainImports.modGdTwain.GDTWAIN_Reset(Cap) <> 0)
        End If
    End Function

    ''' <summary>
    ''' Returns TWTY_INVALID when EnableGdTWAIN fails. The setters pass this result straight to
    ''' TwainSetCapCurrentNumeric, where any type other than TWTY_FIX32 takes the integer path.
    ''' </summary>
    Public Function TwainGetCapItemType(ByVal Cap As TwainCapabilities) As TwainItemTypes
        resetStatus()
        Dim ret As TwainItemTypes = TwainItemTypes.TWTY_INVALID
        If (GdTwainImports.modGdTwain.EnableGdTWAIN(True)) Then
            ret = CType(GdTwainImports.modGdTwain.GDTWAIN_GetCapItemType(Cap), TwainItemTypes)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' The native value is returned only when TwainGetState is at least 4, and 0 is returned
    ''' otherwise. IIf is an ordinary function, so both the native call and the fallback are
    ''' evaluated before the state test picks one. Only the returned value depends on the state.
    ''' </summary>
    Public Function TwainGetBitDepth() As Integer
        resetStatus()
        Return IIf(4 <= Me.TwainGetState(), GdTwainImports.modGdTwain.GDTWAIN_GetBitDepth(), 0)
    End Function

    ''' <summary>
    ''' -1 means the threshold could not be read. Otherwise the Double is converted to Integer on
    ''' assignment.
    ''' </summary>
    Public Function TwainGetThreshold() As Integer
        resetStatus()
        Dim ret As Integer = -1
        Dim Value As Double
        If (TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_THRESHOLD, Value)) Then
            ret = Value
        End If
        Return ret
    End Function

    Public Function TwainSetThreshold(ByVal Threshold As Integer) As Boolean
        resetStatus()
        Dim eType As TwainItemTypes
        Dim cap As TwainCapabilities = TwainCapabilities.ICAP_THRESHOLD
        eType = TwainGetCapItemType(cap)
        Return TwainSetCapCurrentNumeric(cap, eType, Threshold)
    End Function

    ''' <summary>
    ''' The success flag is not checked, so the result is True only when the read left exactly 1 in
    ''' CurrentValue.
    ''' </summary>
    Public Function TwainHasCameraPreviewUI() As Boolean
        resetStatus()
        Dim CurrentValue As Double
        TwainGetCapCurrentNumeric(TwainCapabilities.CAP_CAMERAPREVIEWUI, CurrentValue)
        Return (CurrentValue = 1)
    End Function

    ''' <summary>
    ''' Returns -1 when ICAP_PLANARCHUNKY cannot be read. Otherwise it returns the current value
    ''' converted to Integer.
    ''' </summary>
    Public Function TwainGetPlanarChunky() As Integer
        resetStatus()
        Dim ret As Integer = -1
        Dim Value As Double
        If (TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_PLANARCHUNKY, Value)) Then
            ret = Value
        End If
        Return ret
    End Function

    Public Function TwainSetPlanarChunky(ByVal PlanarChunky As Integer) As Boolean
        resetStatus()
        Dim eType As TwainItemTypes
        Dim cap As TwainCapabilities = TwainCapabilities.ICAP_PLANARCHUNKY
        eType = TwainGetCapItemType(cap)
        Return TwainSetCapCurrentNumeric(cap, eType, PlanarChunky)
    End Function

    ''' <summary>
    ''' TwainPixelFlavorUndefined is returned when the current flavor cannot be read.
    ''' </summary>
    Public Function TwainGetPixelFlavor() As TwainPixelFlavor
        resetStatus()
        Dim ret As TwainPixelFlavor = TwainPixelFlavor.TwainPixelFlavorUndefined
        Dim Value As Double
        If (TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_PIXELFLAVOR, Value)) Then
            ret = CType(Value, TwainPixelFlavor)
        End If
        Return ret
    End Function

    Public Function TwainSetPixelFlavor(ByVal PixelFlavor As TwainPixelFlavor) As Boolean
        resetStatus()
        Dim eType As TwainItemTypes
        Dim cap As TwainCapabilities = TwainCapabilities.ICAP_PIXELFLAVOR
        eType = TwainGetCapItemType(cap)
        Return TwainSetCapCurrentNumeric(cap, eType, PixelFlavor)
    End Function

    ''' <summary>
    ''' Uses the same state test as TwainGetBitDepth, returning -99999 when the state is below 4.
    ''' TwainGetContrast below uses the same fallback.
    ''' </summary>
    Public Function TwainGetBrightness() As Integer
        resetStatus()
        Return IIf(4 <= Me.TwainGetState(), GdTwainImports.modGdTwain.GDTWAIN_GetBrightness(), -99999)
    End Function

    Public Function TwainGetContrast() As Integer
        resetStatus()
        Return IIf(4 <= Me.TwainGetState(), GdTwainImports.modGdTwain.GDTWAIN_GetContrast(), -99999)
    End Function

    ''' <summary>
    ''' Below state 4, -1 is cast to TwainPixelType as the fallback. Both IIf arguments are
    ''' evaluated before the cast.
    ''' </summary>
    Public Function TwainGetPixelType() As TwainPixelType
        resetStatus()
        Return CType(IIf(4 <= Me.TwainGetState(), GdTwainImports.modGdTwain.GDTWAIN_GetPixelType(), -1), TwainPixelType)
    End Function

    ''' <summary>
    ''' The native resolution is converted to Integer before IIf chooses a result, and -1 is the
    ''' fallback when the state is below 4.
    ''' </summary>
    Public Function TwainGetResolution() As Integer
        resetStatus()
        Return IIf(4 <= Me.TwainGetState(), CType(GdTwainImports.modGdTwain.GDTWAIN_GetCurrentResolution(), Integer), -1)
    End Function
#End Region
End Class
