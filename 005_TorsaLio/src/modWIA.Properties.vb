' The WIA property IDs of the scanner items and documents, the class of a WIA class ID, and the
' per-source look-ups by source number.
Partial Module modWIA
    ' Item properties (WIA_IPA_*, WIA_IPS_*), numbered as the WIA property IDs.
    Friend Const WIA_IPA_DEPTH As Integer = WIA_BitsPerPixel
    Friend Const WIA_IPA_CHANNELS_PER_PIXEL As Integer = WIA_ChannelsPerPixel
    Friend Const WIA_IPS_XRES As Integer = WIA_HorizontalResolution
    Friend Const WIA_IPS_YRES As Integer = WIA_VerticalResolution
    Friend Const WIA_IPS_XPOS As Integer = WIA_HorizontalStartPostion
    Friend Const WIA_IPS_YPOS As Integer = WIA_VerticalStartPosition
    Friend Const WIA_IPS_XEXTENT As Integer = WIA_HorizontalExtent
    Friend Const WIA_IPS_YEXTENT As Integer = WIA_VerticalExtent
    Friend Const WIA_IPS_BRIGHTNESS As Integer = WIA_Brightness
    Friend Const WIA_IPS_CONTRAST As Integer = WIA_Contrast
    ' Document handling properties of a scanner (WIA_DPS_*).
    Friend Const WIA_DPS_HORIZONTAL_BED_SIZE As Integer = WIA_HorizontalBedSize
    Friend Const WIA_DPS_VERTICAL_BED_SIZE As Integer = WIA_VerticalBedSize
    Friend Const WIA_DPS_HORIZONTAL_SHEET_FEED_SIZE As Integer = WIA_HorizontalSheetFeedSize
    Friend Const WIA_DPS_VERTICAL_SHEET_FEED_SIZE As Integer = WIA_VerticalSheetFeedSize
    Friend Const WIA_DPS_DOCUMENT_HANDLING_CAPABILITIES As Integer = WIA_DocumentHandlingCapabilities
    Friend Const WIA_DPS_PAGES As Integer = WIA_Pages
    ' The feeder, flatbed and duplex bits, the same in the capabilities and the selection.
    Friend Const FEEDER As Integer = WIA_DHSEL_FEEDER
    Friend Const FLATBED As Integer = WIA_DHSEL_FLATBED
    Friend Const DUPLEX As Integer = WIA_DHSEL_DUPLEX

    ''' <summary>
    ''' The class of a WIA class ID, as COM registers it. Mono has no COM: there it is the class of a
    ''' loaded assembly whose Guid is that class ID, the way CreateObject finds a class by its ProgId
    ''' (Nothing when no loaded assembly holds one).
    ''' </summary>
    Friend Function GetTypeFromCLSID(ByVal clsid As Guid) As Type
        If Type.GetType("Mono.Runtime") Is Nothing Then Return System.Runtime.InteropServices.Marshal.GetTypeFromCLSID(clsid)
        For Each asm As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
            Try
                For Each t As Type In asm.GetExportedTypes()
                    If t.IsClass AndAlso Attribute.IsDefined(t, GetType(System.Runtime.InteropServices.GuidAttribute), False) AndAlso t.GUID = clsid Then Return t
                Next
            Catch ex As Exception
                ' A dynamic assembly, or one whose types cannot all be loaded, is passed over.
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The device of a source number (1 to WIAGetSourceCount), or Nothing.
    ''' </summary>
    Private Function GetDeviceInfo(ByVal SrcNo As Integer) As Internal.WIA.DeviceInfo
        Try
            Dim objDevMng As Internal.WIA.DeviceManager = CType(Activator.CreateInstance(GetTypeFromCLSID(New Guid("E1C5D730-7E97-4D8A-9E42-BBAE87C2059F"))), Internal.WIA.DeviceManager)
            If SrcNo < 1 OrElse SrcNo > objDevMng.DeviceInfos.Count Then Return Nothing
            Return objDevMng.DeviceInfos(SrcNo)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The value of the property of a source whose name is PropName; "" when there is none.
    ''' </summary>
    Friend Function GetDevicePropNameString(ByVal SrcNo As Integer, ByVal PropName As String) As String
        GetDevicePropNameString = ""
        Try
            Dim info As Internal.WIA.DeviceInfo = GetDeviceInfo(SrcNo)
            If info Is Nothing Then Exit Function
            For Each prop As Internal.WIA.Property In info.Properties
                If prop.Name = PropName Then
                    GetDevicePropNameString = prop.Value.ToString()
                    Exit For
                End If
            Next
        Catch
        End Try
    End Function

    Friend Function WIAGetSourceID(ByVal SrcNo As Integer) As String
        Dim info As Internal.WIA.DeviceInfo = GetDeviceInfo(SrcNo)
        If info Is Nothing Then Return ""
        Return info.DeviceID
    End Function

    Friend Function GetSourceType(ByVal SrcNo As Integer) As WiaSourceType
        Dim info As Internal.WIA.DeviceInfo = GetDeviceInfo(SrcNo)
        If info Is Nothing Then Return WiaSourceType.WiaSourceUnspecified
        Return CType(info.Type, WiaSourceType)
    End Function

    ''' <summary>
    ''' The document format of a file extension ("bmp", ".JPG", "tif"...).
    ''' </summary>
    Friend Function GetDocumentFormatFromExtension(ByVal ext As String) As DocumentFormat
        Select Case UCase(Trim(ext)).TrimStart("."c)
            Case "BMP" : Return DocumentFormat.DocumentFormatBMP
            Case "JPG", "JPEG", "JFIF" : Return DocumentFormat.DocumentFormatJPEG
            Case "PNG" : Return DocumentFormat.DocumentFormatPNG
            Case "GIF" : Return DocumentFormat.DocumentFormatGIF
            Case "TIF", "TIFF" : Return DocumentFormat.DocumentFormatTIFF
            Case Else : Return DocumentFormat.DocumentFormatUNKNOWN
        End Select
    End Function
End Module
