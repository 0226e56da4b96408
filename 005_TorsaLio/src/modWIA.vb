' Holds WIA property IDs and document-handling bit flags, plus helpers that query WIA devices
' through the COM automation objects. The source functions take a device index and look properties
' up by their display-name string rather than by the numeric IDs. GeItemPropNameString does the
' same for an item. Image formats, given as an enum or as a file extension, become WIA format GUID
' strings. HResult2WiaStatus turns COM error codes into WiaStatus values.
Imports TorsaLio.WinApiInvokes.modTypes
Imports System.Runtime.InteropServices

Module modWIA
    Friend Const WIA_DPS_DOCUMENT_HANDLING_SELECT_FEEDER As Integer = &H1
    Friend Const WIA_DPS_DOCUMENT_HANDLING_SELECT_FLATBED As Integer = &H2
    ''' <summary>
    ''' Property IDs are built in blocks 1024 apart: DIP starts at 2, DPA at 1026, DPC at 2050 and
    ''' DPS at 3074 (&amp;HC02).
    ''' </summary>
    Friend Const WIA_RESERVED_FOR_NEW_PROPS As Integer = 1024
    Friend Const WIA_DIP_FIRST As Integer = 2
    Friend Const WIA_DPA_FIRST As Integer = WIA_RESERVED_FOR_NEW_PROPS + WIA_DIP_FIRST
    Friend Const WIA_DPC_FIRST As Integer = WIA_RESERVED_FOR_NEW_PROPS + WIA_DPA_FIRST
    Friend Const FEED_READY As Integer = &H1
    Friend Const WIA_DPS_FIRST As Integer = WIA_RESERVED_FOR_NEW_PROPS + WIA_DPC_FIRST
    ''' <summary>
    ''' 3074 + 13 = 3087 = &amp;HC0F and 3074 + 14 = 3088 = &amp;HC10. These equal
    ''' WIA_DocumentHandlingStatus and WIA_DocumentHandlingSelect below, so either name reads the
    ''' same property.
    ''' </summary>
    Friend Const WIA_DPS_DOCUMENT_HANDLING_STATUS As Integer = WIA_DPS_FIRST + 13
    Friend Const WIA_DPS_DOCUMENT_HANDLING_SELECT As Integer = WIA_DPS_FIRST + 14
    ''' <summary>
    ''' The &amp; suffix makes each literal a Long; the value fits, so the constant narrowing to
    ''' Integer is accepted.
    ''' </summary>
    Friend Const WIA_DeviceID As Integer = &H2&
    Friend Const WIA_Manufacturer As Integer = &H3&
    Friend Const WIA_Description As Integer = &H4&
    Friend Const WIA_Type As Integer = &H5&
    Friend Const WIA_Port As Integer = &H6&
    Friend Const WIA_Name As Integer = &H7&
    Friend Const WIA_Server As Integer = &H8&
    Friend Const WIA_RemoteDevID As Integer = &H9&
    Friend Const WIA_UIClassID As Integer = &HA&
    Friend Const WIA_FirmwareVersion As Integer = &H402&
    Friend Const WIA_ConnectStatus As Integer = &H403&
    Friend Const WIA_DeviceTime As Integer = &H404&
    Friend Const WIA_PicturesTaken As Integer = &H802&
    Friend Const WIA_PicturesRemaining As Integer = &H803&
    Friend Const WIA_ExposureMode As Integer = &H804&
    Friend Const WIA_ExposureCompensation As Integer = &H805&
    Friend Const WIA_ExposureTime As Integer = &H806&
    Friend Const WIA_FNumber As Integer = &H807&
    Friend Const WIA_FlashMode As Integer = &H808&
    Friend Const WIA_FocusMode As Integer = &H809&
    Friend Const WIA_FocusManualDist As Integer = &H80A&
    Friend Const WIA_ZoomPosition As Integer = &H80B&
    Friend Const WIA_PanPosition As Integer = &H80C&
    Friend Const WIA_TiltPostion As Integer = &H80D&
    Friend Const WIA_TimerMode As Integer = &H80E&
    Friend Const WIA_TimerValue As Integer = &H80F&
    Friend Const WIA_PowerMode As Integer = &H810&
    Friend Const WIA_BatteryStatus As Integer = &H811&
    Friend Const WIA_Dimension As Integer = &H816&
    ''' <summary>
    ''' Values from &amp;HC02 on sit in the DPS block, so WIA_HorizontalBedSize equals
    ''' WIA_DPS_FIRST.
    ''' </summary>
    Friend Const WIA_HorizontalBedSize As Integer = &HC02
    Friend Const WIA_VerticalBedSize As Integer = &HC03
    Friend Const WIA_HorizontalSheetFeedSize As Integer = &HC04
    Friend Const WIA_VerticalSheetFeedSize As Integer = &HC05
    Friend Const WIA_SheetFeederRegistration As Integer = &HC06
    Friend Const WIA_HorizontalBedRegistration As Integer = &HC07
    Friend Const WIA_VerticalBedRegistraion As Integer = &HC08
    Friend Const WIA_PlatenColor As Integer = &HC09
    Friend Const WIA_PadColor As Integer = &HC0A
    Friend Const WIA_FilterSelect As Integer = &HC0B
    Friend Const WIA_DitherSelect As Integer = &HC0C
    Friend Const WIA_DitherPatternData As Integer = &HC0D
    Friend Const WIA_DocumentHandlingCapabilities As Integer = &HC0E
    Friend Const WIA_DocumentHandlingStatus As Integer = &HC0F
    Friend Const WIA_DocumentHandlingSelect As Integer = &HC10
    Friend Const WIA_DocumentHandlingCapacity As Integer = &HC11
    Friend Const WIA_HorizontalOpticalResolution As Integer = &HC12
    Friend Const WIA_VerticalOpticalResolution As Integer = &HC13
    Friend Const WIA_EndorserCharacters As Integer = &HC14
    Friend Const WIA_EndorserString As Integer = &HC15
    Friend Const WIA_ScanAheadPages As Integer = &HC16
    Friend Const WIA_MaxScanTime As Integer = &HC17
    Friend Const WIA_Pages As Integer = &HC18
    Friend Const WIA_PageSize As Integer = &HC19
    Friend Const WIA_PageWidth As Integer = &HC1A
    Friend Const WIA_PageHeight As Integer = &HC1B
    Friend Const WIA_Preview As Integer = &HC1C
    Friend Const WIA_TransparencyAdapter As Integer = &HC1D
    Friend Const WIA_TransparecnyAdapterSelect As Integer = &HC1E
    ''' <summary>
    ''' Later groups continue the 1024 step: &amp;HC02 + 1024 = &amp;H1002, then &amp;H1402 and
    ''' &amp;H1802.
    ''' </summary>
    Friend Const WIA_ItemName As Integer = &H1002&
    Friend Const WIA_FullItemName As Integer = &H1003&
    Friend Const WIA_ItemTimeStamp As Integer = &H1004&
    Friend Const WIA_ItemFlags As Integer = &H1005&
    Friend Const WIA_AccessRights As Integer = &H1006&
    Friend Const WIA_DataType As Integer = &H1007&
    Friend Const WIA_BitsPerPixel As Integer = &H1008&
    Friend Const WIA_PreferredFormat As Integer = &H1009&
    Friend Const WIA_Format As Integer = &H100A&
    Friend Const WIA_Compression As Integer = &H100B&
    Friend Const WIA_MediaType As Integer = &H100C&
    Friend Const WIA_ChannelsPerPixel As Integer = &H100D&
    Friend Const WIA_BitsPerChannel As Integer = &H100E&
    Friend Const WIA_Planar As Integer = &H100F&
    Friend Const WIA_PixelsPerLine As Integer = &H1010&
    Friend Const WIA_BytesPerLine As Integer = &H1011&
    Friend Const WIA_NumberOfLines As Integer = &H1012&
    Friend Const WIA_GammaCurves As Integer = &H1013&
    Friend Const WIA_ItemSize As Integer = &H1014&
    Friend Const WIA_ColorProfiles As Integer = &H1015&
    Friend Const WIA_BufferSize As Integer = &H1016&
    Friend Const WIA_RegionType As Integer = &H1017&
    Friend Const WIA_ColorProfileName As Integer = &H1018&
    Friend Const WIA_ApplicationAppliesColorMapping As Integer = &H1019&
    Friend Const WIA_StreamCompatibilityID As Integer = &H101A&
    Friend Const WIA_ThumbData As Integer = &H1402&
    Friend Const WIA_ThumbWidth As Integer = &H1403&
    Friend Const WIA_ThumbHeight As Integer = &H1404&
    Friend Const WIA_AudioAvailable As Integer = &H1405&
    Friend Const WIA_AudioFormat As Integer = &H1406&
    Friend Const WIA_AudioData As Integer = &H1407&
    Friend Const WIA_PicturesPerRow As Integer = &H1408&
    Friend Const WIA_SequenceNumber As Integer = &H1409&
    Friend Const WIA_TimeDelay As Integer = &H140A&
    Friend Const WIA_CurrentIntent As Integer = &H1802&
    Friend Const WIA_HorizontalResolution As Integer = &H1803&
    Friend Const WIA_VerticalResolution As Integer = &H1804&
    Friend Const WIA_HorizontalStartPostion As Integer = &H1805&
    Friend Const WIA_VerticalStartPosition As Integer = &H1806&
    Friend Const WIA_HorizontalExtent As Integer = &H1807&
    Friend Const WIA_VerticalExtent As Integer = &H1808&
    Friend Const WIA_PhotometricInterpretation As Integer = &H1809&
    Friend Const WIA_Brightness As Integer = &H180A&
    Friend Const WIA_Contrast As Integer = &H180B&
    Friend Const WIA_Orientation As Integer = &H180C&
    Friend Const WIA_Rotation As Integer = &H180D&
    Friend Const WIA_Mirror As Integer = &H180E&
    Friend Const WIA_Threshold As Integer = &H180F&
    Friend Const WIA_Invert As Integer = &H1810&
    Friend Const WIA_LampWarmUpTime As Integer = &H1811&
    ''' <summary>
    ''' DHC, DHSTAT and DHSEL values are single bits, combined with Or and tested with And against a
    ''' read flag value. For example, a status of &amp;H21 means WIA_DHSTAT_FEED_READY plus
    ''' WIA_DHSTAT_PAPER_JAM.
    ''' </summary>
    Friend Const WIA_DHC_FEED As Integer = &H1
    Friend Const WIA_DHC_FLAT As Integer = &H2
    Friend Const WIA_DHC_DUP As Integer = &H4
    Friend Const WIA_DHC_DETECT_FLAT As Integer = &H8
    Friend Const WIA_DHC_DETECT_SCAN As Integer = &H10
    Friend Const WIA_DHC_DETECT_FEED As Integer = &H20
    Friend Const WIA_DHC_DETECT_DUP As Integer = &H40
    Friend Const WIA_DHC_DETECT_FEED_AVAIL As Integer = &H80
    Friend Const WIA_DHC_DETECT_DUP_AVAIL As Integer = &H100
    Friend Const WIA_DHC_FILM_TPA As Integer = &H200
    Friend Const WIA_DHC_DETECT_FILM_TPA As Integer = &H400
    Friend Const WIA_DHC_STOR As Integer = &H800
    Friend Const WIA_DHC_DETECT_STOR As Integer = &H1000
    Friend Const WIA_DHC_ADVANCED_DUP As Integer = &H2000
    Friend Const WIA_DHC_AUTO_SOURCE As Integer = &H8000
    Friend Const WIA_DHSTAT_FEED_READY As Integer = &H1
    Friend Const WIA_DHSTAT_FLAT_READY As Integer = &H2
    Friend Const WIA_DHSTAT_DUP_READY As Integer = &H4
    Friend Const WIA_DHSTAT_FLAT_COVER_UP As Integer = &H8
    Friend Const WIA_DHSTAT_PATH_COVER_UP As Integer = &H10
    Friend Const WIA_DHSTAT_PAPER_JAM As Integer = &H20
    Friend Const WIA_DHSTAT_FILM_TPA_READY As Integer = &H40
    Friend Const WIA_DHSTAT_STORAGE_READY As Integer = &H80
    Friend Const WIA_DHSTAT_STORAGE_FULL As Integer = &H100
    Friend Const WIA_DHSTAT_MULTIPLE_FEED As Integer = &H200
    Friend Const WIA_DHSTAT_DEVICE_ATTENTION As Integer = &H400
    Friend Const WIA_DHSTAT_LAMP_ERR As Integer = &H800
    Friend Const WIA_DHSEL_FEEDER As Integer = &H1
    Friend Const WIA_DHSEL_FLATBED As Integer = &H2
    Friend Const WIA_DHSEL_DUPLEX As Integer = &H4
    Friend Const WIA_DHSEL_FRONT_FIRST As Integer = &H8
    Friend Const WIA_DHSEL_BACK_FIRST As Integer = &H10
    Friend Const WIA_DHSEL_FRONT_ONLY As Integer = &H20
    Friend Const WIA_DHSEL_BACK_ONLY As Integer = &H40
    Friend Const WIA_DHSEL_NEXT_PAGE As Integer = &H80
    Friend Const WIA_DHSEL_PREFEED As Integer = &H100
    Friend Const WIA_DHSEL_AUTO_ADVANCE As Integer = &H200
    ''' <summary>
    ''' This is the facility code of WIA error codes; HResult2WiaStatus compares bits 16 to 28 of an
    ''' HRESULT with it.
    ''' </summary>
    Private Const WIAFacility As Integer = 33

    ''' <summary>
    ''' Creates a new DeviceManager COM instance from its CLSID on every call and returns how many
    ''' devices it lists. Activation and COM errors are not caught and reach the caller.
    ''' </summary>
    Friend Function WIAGetSourceCount() As Integer
        Dim objDevMng As Internal.WIA.DeviceManager
        Dim WIADevMng As Guid = New Guid("E1C5D730-7E97-4D8A-9E42-BBAE87C2059F")
        objDevMng = CType(Activator.CreateInstance(GetTypeFromCLSID(WIADevMng)), Internal.WIA.DeviceManager)
        WIAGetSourceCount = objDevMng.DeviceInfos.Count
        objDevMng = Nothing
    End Function
    ''' <summary>
    ''' These wrappers differ only in the property name passed to GetDevicePropNameString. SrcNo is
    ''' handed on unchanged, so its base and range are whatever that function expects.
    ''' </summary>
    Friend Function WIAGetSourceDescription(SrcNo As Integer) As String
        Return GetDevicePropNameString(SrcNo, "Description")
    End Function
    Friend Function WIAGetSourceManufacturer(SrcNo As Integer) As String
        Return GetDevicePropNameString(SrcNo, "Manufacturer")
    End Function
    Friend Function WIAGetSourceName(SrcNo As Integer) As String
        Return GetDevicePropNameString(SrcNo, "Name")
    End Function
    Friend Function WIAGetSourceServer(SrcNo As Integer) As String
        Return GetDevicePropNameString(SrcNo, "Server")
    End Function
    Friend Function WIAGetDriverVersion(SrcNo As Integer) As String
        Return GetDevicePropNameString(SrcNo, "Driver Version")
    End Function
    Friend Function WIAGetWIAVersion(SrcNo As Integer) As String
        Return GetDevicePropNameString(SrcNo, "WIA Version")
    End Function
    ''' <summary>
    ''' Scans item.Properties in order and returns the Value text of the first property whose Name
    ''' equals PropName. No match, a Nothing item, or a Nothing Value all leave the empty string set
    ''' on entry. The result is assigned only after ToString succeeds, and the Catch swallows every
    ''' exception.
    ''' </summary>
    Friend Function GeItemPropNameString(item As Internal.WIA.Item, PropName As String) As String
        GeItemPropNameString = ""
        Try
            For Each prop As Internal.WIA.Property In item.Properties
                If prop.Name = PropName Then
                    GeItemPropNameString = prop.Value.ToString()
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Maps the enum to a WIA format GUID string, and any value outside the five listed falls to
    ''' the Case Else string. The GUIDs must stay identical to those in the String overload below.
    ''' </summary>
    Friend Function GetWiaImageFormatString(ImageFormat As WiaImageFormat) As String
        Select Case ImageFormat
            Case WiaImageFormat.WiaImageFormatBMP : Return "{B96B3CAB-0728-11D3-9D7B-0000F81EF32E}"
            Case WiaImageFormat.WiaImageFormatGIF : Return "{B96B3CB0-0728-11D3-9D7B-0000F81EF32E}"
            Case WiaImageFormat.WiaImageFormatJPEG : Return "{B96B3CAE-0728-11D3-9D7B-0000F81EF32E}"
            Case WiaImageFormat.WiaImageFormatPNG : Return "{B96B3CAF-0728-11D3-9D7B-0000F81EF32E}"
            Case WiaImageFormat.WiaImageFormatTIFF : Return "{B96B3CB1-0728-11D3-9D7B-0000F81EF32E}"
            Case Else : Return "{00000000-0000-0000-0000-000000000000}"
        End Select
    End Function
    Friend Function GetWiaImageFormatString(ImageFormat As String) As String
        ' Normalizing first makes matching case- and space-insensitive, so " jpg " becomes "JPG"
        ' and gets the JPEG GUID. A Nothing argument throws at Trim before any match.
        ImageFormat = ImageFormat.Trim().ToUpper()
        Select Case ImageFormat
            Case "BMP" : Return "{B96B3CAB-0728-11D3-9D7B-0000F81EF32E}"
            Case "GIF" : Return "{B96B3CB0-0728-11D3-9D7B-0000F81EF32E}"
            ' Both spellings of the JPEG and TIFF extensions are accepted; anything else, such as
            ' "JFIF", falls to Case Else.
            Case "JPG", "JPEG" : Return "{B96B3CAE-0728-11D3-9D7B-0000F81EF32E}"
            Case "PNG" : Return "{B96B3CAF-0728-11D3-9D7B-0000F81EF32E}"
            Case "TIFF", "TIF" : Return "{B96B3CB1-0728-11D3-9D7B-0000F81EF32E}"
            Case Else : Return "{00000000-0000-0000-0000-000000000000}"
        End Select
    End Function

    Friend Function HResult2WiaStatus(HResult As Integer) As WiaStatus
        ' These known codes are checked before the facility split. The first two would otherwise
        ' become bare low words. &H80070050 is from facility 7, so it would otherwise pass through
        ' whole. VB reads these unsuffixed hex literals as negative Integers, which matches the
        ' signed HResult.
        If HResult = &H80210015 Then Return WiaStatus.WIA_SCANNER_NOT_AVAILABLE
        If HResult = &H80210064 Then Return WiaStatus.WIA_OPERATION_CANCELLED
        If HResult = &H80070050 Then Return WiaStatus.WIA_OUTPUT_FILE_EXISTS

        ' Shift binds tighter than And, so this is (HResult >> 16) And &H1FFF. For &H80210005 the
        ' arithmetic shift gives &HFFFF8021, and the mask leaves &H21 = 33.
        Dim fPos As Integer = (HResult >> 16 And &H1FFF)
        If fPos = WIAFacility Then
            ' For the WIA facility only the low 16 bits are kept, so &H80210005 maps to WiaStatus
            ' 5.
            Return CType(HResult And &HFFFF, WiaStatus)
        End If
        ' Other facilities keep the whole HRESULT, so they cannot collide with a WIA status.
        Return CType(HResult, WiaStatus)
    End Function


End Module
