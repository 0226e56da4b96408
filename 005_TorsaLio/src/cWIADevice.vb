' Wraps a WIA scanner or camera: it picks a device, reads and writes integer properties on the
' device and on its first item, and transfers images to a file or into a newly loaded image. The
' public getters and setters are thin layers over a few helpers that scan property collections by
' numeric id. Along the way they convert between units and pixels, set or clear flag bits, or cast
' to enum values. Every device operation depends on m_SourceOpen and m_CurrentSource. If the
' source is not open, the method returns WIAGenericError or False and sets WIA_OPEN_SOURCE_FIRST.
' Acquisition runs from AcquireNative or TakePicture to an ImageFile, and then to SaveFile or
' ImageFile2GdPictureImage. m_LastWiaStatus records the outcome of each step for GetLastStatus.
Imports System.Runtime.InteropServices
Imports TorsaLio.Internal.WIA


Partial Friend NotInheritable Class cWIADevice
    ''' <summary>
    ''' The device used by every property read, transfer and item lookup. CloseSource drops it, and
    ''' SelectSource never assigns it; it only returns an ID.
    ''' </summary>
    Private m_CurrentSource As TorsaLio.Internal.WIA.Device
    ''' <summary>
    ''' Checked before m_CurrentSource is touched. When it is False, device methods return
    ''' WIAGenericError or False and set WIA_OPEN_SOURCE_FIRST instead of dereferencing the device.
    ''' </summary>
    Private m_SourceOpen As Boolean
    Private m_ShowProgressIndicator As Boolean
    ''' <summary>
    ''' Holds the outcome of the most recent operation and is read back by GetLastStatus. Many
    ''' methods preset it to WIA_GENERIC_ERROR and switch it to WIA_OK only after the COM call
    ''' returns. An exception therefore leaves the value mapped from the HRESULT.
    ''' </summary>
    Private m_LastWiaStatus As WiaStatus
    ''' <summary>
    ''' Created once in New and reused for the acquisition wizard, the item-properties dialog and
    ''' transfers that show progress.
    ''' </summary>
    Private m_CommonDialog As TorsaLio.Internal.WIA.CommonDialog
    ''' <summary>
    ''' One-based index into m_CurrentSource.Items, used by AcquireNative and GetImageExt.
    ''' CloseSource resets it to 1, and SelectItemIdx changes it only within range.
    ''' </summary>
    Private m_ItemIdx As Integer
    ''' <summary>
    ''' Bookkeeping for the most recent capability load. ClearLastCapArray zeroes these counters and
    ''' drops both arrays.
    ''' </summary>
    Private m_LastLoadedCAPArrayStr As Integer
    Private m_LastLoadedCAPArrayNum As Integer
    ''' <summary>
    ''' Filled by LoadItemCapArrayNum and handed back by reference by the GetSupported functions.
    ''' </summary>
    Private m_LastLoadedCAPNum() As Double
    Private m_LastLoadedCAPStr() As String


    Friend Sub New()
        ' COM class identifier whose instance is created through Activator and cast to
        ' CommonDialog.
        Dim wiaid As New Guid("850D1D11-70F3-4BE5-9A11-77AA6B2BB201")
        m_CommonDialog = CType(Activator.CreateInstance(GetTypeFromCLSID(wiaid)), TorsaLio.Internal.WIA.CommonDialog)
        m_ShowProgressIndicator = False
    End Sub

    Friend Property ShowProgressIndicator() As Boolean
        Get
            Return m_ShowProgressIndicator
        End Get
        Set(ByVal value As Boolean)
            m_ShowProgressIndicator = value
        End Set
    End Property

    Friend Sub CloseSource()
        ' Item indexes are one-based, so the first item is 1.
        m_ItemIdx = 1
        m_CurrentSource = Nothing
        m_ShowProgressIndicator = False
        m_SourceOpen = False
        ' The cached capability values were loaded from the device being closed, so they are
        ' cleared along with it.
        Call ClearLastCapArray()
        Call ClearLastError()
    End Sub

    ''' <summary>
    ''' Shows the device picker filtered by SrcType and returns the chosen DeviceID. It returns an
    ''' empty string when no device comes back or the dialog throws, and in the throw case the
    ''' HRESULT is mapped into m_LastWiaStatus. The chosen device is not opened or stored here.
    ''' </summary>
    Friend Function SelectSource(ByVal SrcType As WiaSourceType) As String
        SelectSource = ""
        Dim wiaDialog As TorsaLio.Internal.WIA.CommonDialog
        Dim CurrentSource As TorsaLio.Internal.WIA.Device
        Dim wiaid As New Guid("850D1D11-70F3-4BE5-9A11-77AA6B2BB201")
        ' A separate dialog instance from m_CommonDialog, created and released within this call.
        wiaDialog = CType(Activator.CreateInstance(GetTypeFromCLSID(wiaid)), TorsaLio.Internal.WIA.CommonDialog)
        Try
            ' SrcType is cast straight to WiaDeviceType, so the two enums must share numeric
            ' values for the filter to mean the same device kind.
            CurrentSource = CType(wiaDialog, TorsaLio.Internal.WIA.ICommonDialog).ShowSelectDevice(CType(SrcType, WiaDeviceType), True, False)
            If Not CurrentSource Is Nothing Then SelectSource = CurrentSource.DeviceID
            CurrentSource = Nothing
        Catch
            m_LastWiaStatus = modWIA.HResult2WiaStatus(Err.Number)
        End Try
        wiaDialog = Nothing
    End Function

    Friend Function GetSourceType() As WiaSourceType
        GetSourceType = WiaSourceType.WiaSourceUnspecified
        ' Device.Type is cast directly to WiaSourceType, which relies on matching numbers. With no
        ' device the result stays WiaSourceUnspecified.
        If m_CurrentSource Is Nothing = False Then GetSourceType = CType(m_CurrentSource.Type, WiaSourceType)
    End Function

    Friend Function GetSourceID() As String
        GetSourceID = ""
        If m_CurrentSource Is Nothing = False Then GetSourceID = CStr(m_CurrentSource.DeviceID)
    End Function

    ''' <summary>
    ''' Rewrites the document-handling selection so that exactly one of FEEDER or FLATBED is set,
    ''' while other bits such as DUPLEX are kept. For example, FLATBED Or DUPLEX with Sel True
    ''' becomes FEEDER Or DUPLEX. If the current value cannot be read, nothing is written and False
    ''' is returned.
    ''' </summary>
    Friend Function SelectFeeder(ByVal Sel As Boolean) As Boolean
        Dim PropVal As Integer
        Call ClearLastError()
        PropVal = 0
        SelectFeeder = GetDevicePropertyInt(WIA_DPS_DOCUMENT_HANDLING_SELECT, PropVal)
        If SelectFeeder = True Then
            PropVal = RemoveFlag(PropVal, FEEDER)
            PropVal = RemoveFlag(PropVal, FLATBED)
            If Sel = True Then PropVal = PropVal Or FEEDER Else PropVal = PropVal Or FLATBED
            ' The page count is set to 1 before switching to the feeder. Its result is not
            ' checked, so only the final selection write decides the return value.
            If Sel = True Then SetDevicePropertyInt(WIA_DPS_PAGES, 1)
            SelectFeeder = SetDevicePropertyInt(WIA_DPS_DOCUMENT_HANDLING_SELECT, PropVal)
        End If
    End Function

    ''' <summary>
    ''' If the source is closed or the property is absent, PropVal stays 0 and the answer is False.
    ''' Only the closed case changes the status, to WIA_OPEN_SOURCE_FIRST.
    ''' </summary>
    Friend Function IsFeederSelected() As Boolean
        Dim PropVal As Integer
        Call ClearLastError()
        PropVal = 0
        Call GetDevicePropertyInt(WIA_DPS_DOCUMENT_HANDLING_SELECT, PropVal)
        IsFeederSelected = ((PropVal And FEEDER) <> 0)
    End Function

    ''' <summary>
    ''' The availability checks for feeder, duplex and flatbed each test one bit of the capabilities
    ''' property. The "selected" and "enabled" checks test the selection property instead.
    ''' </summary>
    Friend Function IsFeederAvailable() As Boolean
        Dim PropVal As Integer
        Call ClearLastError()
        PropVal = 0
        Call GetDevicePropertyInt(WIA_DPS_DOCUMENT_HANDLING_CAPABILITIES, PropVal)
        IsFeederAvailable = ((PropVal And FEEDER) <> 0)
    End Function

    ''' <summary>
    ''' Sets or clears only the DUPLEX bit of the selection. The read result is ignored, so if the
    ''' read fails PropVal stays 0 and the write carries DUPLEX alone or nothing at all.
    ''' </summary>
    Friend Function EnableDuplex(ByVal Sel As Boolean) As Boolean
        Dim PropVal As Integer
        Call ClearLastError()
        PropVal = 0
        Call GetDevicePropertyInt(WIA_DPS_DOCUMENT_HANDLING_SELECT, PropVal)
        If Sel = True Then PropVal = PropVal Or DUPLEX Else PropVal = RemoveFlag(PropVal, DUPLEX)
        EnableDuplex = SetDevicePropertyInt(WIA_DPS_DOCUMENT_HANDLING_SELECT, PropVal)
    End Function

    Friend Function IsDuplexAvailable() As Boolean
        Dim PropVal As Integer
        Call ClearLastError()
        PropVal = 0
        Call GetDevicePropertyInt(WIA_DPS_DOCUMENT_HANDLING_CAPABILITIES, PropVal)
        IsDuplexAvailable = ((PropVal And DUPLEX) <> 0)
    End Function

    Friend Function IsDuplexEnabled() As Boolean
        Dim PropVal As Integer
        Call ClearLastError()
        PropVal = 0
        Call GetDevicePropertyInt(WIA_DPS_DOCUMENT_HANDLING_SELECT, PropVal)
        IsDuplexEnabled = ((PropVal And DUPLEX) <> 0)
    End Function

    Friend Function IsFlatBedAvailable() As Boolean
        Dim PropVal As Integer
        Call ClearLastError()
        PropVal = 0
        Call GetDevicePropertyInt(WIA_DPS_DOCUMENT_HANDLING_CAPABILITIES, PropVal)
        IsFlatBedAvailable = ((PropVal And FLATBED) <> 0)
    End Function

    ''' <summary>
    ''' Converts the region from resolution units to pixels using the item's current horizontal and
    ''' vertical resolution. It then writes X position, Y position, X extent and Y extent in that
    ''' order and stops at the first failure, so a late failure can leave the position written but
    ''' the extents unchanged. Example: Left 0.5 and Width 8.5 at a horizontal resolution of 300
    ''' give XPOS 150 and XEXTENT 2550.
    ''' </summary>
    Friend Function SetImageLayout(ByVal Left As Double, ByVal Top As Double, ByVal Width As Double, ByVal Height As Double) As Boolean
        Dim HResolution As Integer
        Dim VResolution As Integer
        SetImageLayout = GetVerticalResolution(VResolution)
        If SetImageLayout = True Then
            SetImageLayout = GetHorizontalResolution(HResolution)
            If SetImageLayout = True Then
                Dim RightMarginPixel As Integer
                Dim BottomMarginPixel As Integer
                Dim TopMarginPixel As Integer
                Dim LeftMarginPixel As Integer
                ' These values are extents measured from the position, not edge coordinates. CInt
                ' rounds to the nearest integer, with halves going to the even value.
                RightMarginPixel = CInt(Width * HResolution)
                BottomMarginPixel = CInt(Height * VResolution)
                TopMarginPixel = CInt(Top * VResolution)
                LeftMarginPixel = CInt(Left * HResolution)
                SetImageLayout = SetItemPropertyInt(WIA_IPS_XPOS, LeftMarginPixel)
                If SetImageLayout = True Then
                    SetImageLayout = SetItemPropertyInt(WIA_IPS_YPOS, TopMarginPixel)
                    If SetImageLayout = True Then
                        SetImageLayout = SetItemPropertyInt(WIA_IPS_XEXTENT, RightMarginPixel)
                        If SetImageLayout = True Then SetImageLayout = SetItemPropertyInt(WIA_IPS_YEXTENT, BottomMarginPixel)
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Reverses SetImageLayout by dividing each pixel value by its resolution; for example, XEXTENT
    ''' 2550 at 300 gives Width 8.5. Each output is assigned right after its read, even when that
    ''' read finds nothing, in which case the output becomes 0. Outputs after that point are left
    ''' untouched. Because / is floating division, a zero resolution gives Infinity or NaN rather
    ''' than an exception.
    ''' </summary>
    Friend Function GetImageLayout(ByRef Left As Double, ByRef Top As Double, ByRef Width As Double, ByRef Height As Double) As Boolean
        Dim HResolution As Integer
        Dim VResolution As Integer
        GetImageLayout = GetVerticalResolution(VResolution)
        If GetImageLayout = True Then
            GetImageLayout = GetHorizontalResolution(HResolution)
            If GetImageLayout = True Then
                Dim WidthPixel, HeightPixel, XPosPixel, YPosPixel As Integer
                WidthPixel = 0
                HeightPixel = 0
                YPosPixel = 0
                XPosPixel = 0
                GetImageLayout = GetItemPropertyInt(WIA_IPS_XPOS, XPosPixel)
                Left = (XPosPixel / HResolution)
                If GetImageLayout = True Then
                    GetImageLayout = GetItemPropertyInt(WIA_IPS_YPOS, YPosPixel)
                    Top = (YPosPixel / VResolution)
                    If GetImageLayout = True Then
                        GetImageLayout = GetItemPropertyInt(WIA_IPS_XEXTENT, WidthPixel)
                        Width = CDbl(WidthPixel / HResolution)
                        If GetImageLayout = True Then
                            GetImageLayout = GetItemPropertyInt(WIA_IPS_YEXTENT, HeightPixel)
                            Height = CDbl(HeightPixel / VResolution)
                        End If
                    End If
                End If
            End If
        End If
    End Function

    Friend Function GetImageIntent(ByRef Intent As WiaImageIntent) As Boolean
        Dim itnt As Integer
        ' Property 6146 is read from the first item. The cast to WiaImageIntent happens even when
        ' the read fails, which yields the enum value 0.
        GetImageIntent = GetItemPropertyInt(6146, itnt)
        Intent = CType(itnt, WiaImageIntent)
    End Function

    Friend Function SetImageIntent(ByVal Intent As WiaImageIntent) As Boolean
        SetImageIntent = SetItemPropertyInt(6146, CInt(Intent))
    End Function

    Friend Function SetBitsPerPixel(ByVal bpp As Integer) As Boolean
        SetBitsPerPixel = SetItemPropertyInt(WIA_IPA_DEPTH, bpp)
    End Function

    Friend Function GetChannelsPerPixel(ByRef n As Integer) As Boolean
        GetChannelsPerPixel = GetItemPropertyInt(WIA_IPA_CHANNELS_PER_PIXEL, n)
    End Function

    Friend Function SetChannelsPerPixel(ByVal n As Integer) As Boolean
        SetChannelsPerPixel = SetItemPropertyInt(WIA_IPA_CHANNELS_PER_PIXEL, n)
    End Function

    Friend Function GetBitsPerPixel(ByRef bpp As Integer) As Boolean
        GetBitsPerPixel = GetItemPropertyInt(WIA_IPA_DEPTH, bpp)
    End Function

    Friend Function SetVerticalResolution(ByVal Res As Integer) As Boolean
        SetVerticalResolution = SetItemPropertyInt(WIA_IPS_YRES, Res)
    End Function

    Friend Function GetVerticalResolution(ByRef res As Integer) As Boolean
        GetVerticalResolution = GetItemPropertyInt(WIA_IPS_YRES, res)
    End Function

    Friend Function SetHorizontalResolution(ByVal Res As Integer) As Boolean
        SetHorizontalResolution = SetItemPropertyInt(WIA_IPS_XRES, Res)
    End Function

    Friend Function GetHorizontalResolution(ByRef res As Integer) As Boolean
        GetHorizontalResolution = GetItemPropertyInt(WIA_IPS_XRES, res)
    End Function

    ''' <summary>
    ''' Bed and sheet-feed sizes come from device properties, not item properties, and are returned
    ''' as the device reports them, with no unit conversion.
    ''' </summary>
    Friend Function GetHorizontalBedSize(ByRef size As Integer) As Boolean
        GetHorizontalBedSize = GetDevicePropertyInt(WIA_DPS_HORIZONTAL_BED_SIZE, size)
    End Function

    Friend Function GetVerticalBedSize(ByRef size As Integer) As Boolean
        GetVerticalBedSize = GetDevicePropertyInt(WIA_DPS_VERTICAL_BED_SIZE, size)
    End Function

    Friend Function GetHorizontalSheetFeedSize(ByRef size As Integer) As Boolean
        GetHorizontalSheetFeedSize = GetDevicePropertyInt(WIA_DPS_HORIZONTAL_SHEET_FEED_SIZE, size)
    End Function

    Friend Function GetVerticalSheetFeedSize(ByRef size As Integer) As Boolean
        GetVerticalSheetFeedSize = GetDevicePropertyInt(WIA_DPS_VERTICAL_SHEET_FEED_SIZE, size)
    End Function

    ''' <summary>
    ''' Returns the field array itself when the load succeeds. On failure the function result is
    ''' never assigned, so the caller gets Nothing.
    ''' </summary>
    Friend Function GetSupportedContrast() As Double()
        If LoadItemCapArrayNum(WIA_IPS_CONTRAST) Then GetSupportedContrast = m_LastLoadedCAPNum
    End Function

    Friend Function SetContrast(ByVal Contrast As Double) As Boolean
        SetContrast = SetItemPropertyInt(WIA_IPS_CONTRAST, Contrast)
    End Function

    Friend Function GetContrast(ByRef Contrast As Integer) As Boolean
        GetContrast = GetItemPropertyInt(WIA_IPS_CONTRAST, Contrast)
    End Function

    Friend Function SetPaperSize(ByVal PaperSize As WiaPageSize) As Boolean
        SetPaperSize = SetItemPropertyInt(3097, CInt(PaperSize))
    End Function

    Friend Function GetPaperSize(ByRef PaperSize As WiaPageSize) As Boolean
        Dim PropValue As Integer
        GetPaperSize = GetItemPropertyInt(3097, PropValue)
        ' On failure PaperSize is forced to WiaPageSizeUnknown rather than left as the caller
        ' passed it.
        If GetPaperSize = True Then PaperSize = CType(PropValue, WiaPageSize) Else PaperSize = WiaPageSize.WiaPageSizeUnknown
    End Function

    Friend Function SetAutoScantmp(ByVal AutoScan As Boolean) As Boolean
        ' AutoScan is written to property 3094 as 1 or 0. IIf returns an Object, which is
        ' converted when the call is made.
        SetAutoScantmp = SetItemPropertyInt(3094, IIf(AutoScan, 1, 0))
    End Function

    Friend Function GetSupportedBrightness() As Double()
        If LoadItemCapArrayNum(WIA_IPS_BRIGHTNESS) Then GetSupportedBrightness = m_LastLoadedCAPNum
    End Function

    Friend Function SetBrightness(ByVal Brightness As Double) As Boolean
        SetBrightness = SetItemPropertyInt(WIA_IPS_BRIGHTNESS, Brightness)
    End Function

    Friend Function GetBrightness(ByRef Brightness As Integer) As Boolean
        GetBrightness = GetItemPropertyInt(WIA_IPS_BRIGHTNESS, Brightness)
    End Function

    Friend Function GetSupportedVerticalRes() As Double()
        If LoadItemCapArrayNum(WIA_IPS_YRES) Then GetSupportedVerticalRes = m_LastLoadedCAPNum
    End Function

    Friend Function GetSupportedHorizontalRes() As Double()
        If LoadItemCapArrayNum(WIA_IPS_XRES) Then GetSupportedHorizontalRes = m_LastLoadedCAPNum
    End Function

    ''' <summary>
    ''' Converts each loaded Double to Integer and then to WiaImageIntent; for example, a loaded 2.0
    ''' becomes intent value 2. An empty load yields an empty array, because Dim Arr(-1) has no
    ''' elements. A failed load returns Nothing.
    ''' </summary>
    Friend Function GetSupportedIntent() As WiaImageIntent()
        If LoadItemCapArrayNum(6146) = True Then
            Dim i As Integer
            Dim Arr(m_LastLoadedCAPNum.Length - 1) As WiaImageIntent
            For i = 0 To m_LastLoadedCAPNum.Length - 1
                Arr(i) = CType(CInt(m_LastLoadedCAPNum(i)), WiaImageIntent)
            Next i
            GetSupportedIntent = Arr
        End If
    End Function

    ''' <summary>
    ''' Scans the device properties once to find both the selection and the status. More pages are
    ''' reported only when the feeder is selected and the status has FEED_READY. A flatbed
    ''' selection, a missing property or a closed source all give False.
    ''' </summary>
    Friend Function HasMorePage() As Boolean
        Dim oProp, oProp2 As TorsaLio.Internal.WIA.Property
        HasMorePage = False
        If m_SourceOpen = True Then
            oProp = Nothing
            oProp2 = Nothing
            For Each op As TorsaLio.Internal.WIA.Property In m_CurrentSource.Properties
                If op.PropertyID = WIA_DPS_DOCUMENT_HANDLING_SELECT Then
                    oProp = op
                ElseIf op.PropertyID = WIA_DPS_DOCUMENT_HANDLING_STATUS Then
                    oProp2 = op
                End If
            Next
            If oProp Is Nothing = False Then
                If (CInt(oProp.Value) And FEEDER) <> 0 AndAlso oProp2 IsNot Nothing Then HasMorePage = ((CInt(oProp2.Value) And FEED_READY) <> 0)
            End If
        End If
    End Function

    ''' <summary>
    ''' Runs the dialog's acquisition wizard on the open device. Any COM error becomes
    ''' WIAGenericError, with its HRESULT mapped into the status.
    ''' </summary>
    Friend Function AcquireWizard() As GdPictureStatus
        AcquireWizard = GdPictureStatus.OK
        If m_SourceOpen = True Then
            m_LastWiaStatus = WiaStatus.WIA_GENERIC_ERROR
            Try
                m_CommonDialog.ShowAcquisitionWizard(m_CurrentSource)
                m_LastWiaStatus = WiaStatus.WIA_OK
            Catch
                m_LastWiaStatus = modWIA.HResult2WiaStatus(Err.Number)
                AcquireWizard = GdPictureStatus.WIAGenericError
            End Try
        Else
            AcquireWizard = GdPictureStatus.WIAGenericError
            m_LastWiaStatus = WiaStatus.WIA_OPEN_SOURCE_FIRST
        End If
    End Function

    ''' <summary>
    ''' Transfers the selected item in its native format and saves it to FilePath. AcquireNative can
    ''' return OK with no image when the device reports an empty feeder, so the image is checked
    ''' before saving. A save error changes only m_LastWiaStatus and the return stays OK, so callers
    ''' also need to check GetLastStatus.
    ''' </summary>
    Friend Function AcquireToFile(ByRef FilePath As String) As GdPictureStatus
        AcquireToFile = GdPictureStatus.OK
        Dim img As TorsaLio.Internal.WIA.ImageFile = Nothing
        AcquireToFile = AcquireNative(img, DocumentFormat.DocumentFormatUNKNOWN)
        If AcquireToFile = GdPictureStatus.OK AndAlso img IsNot Nothing Then
            Try
                img.SaveFile(FilePath)
            Catch
                m_LastWiaStatus = modWIA.HResult2WiaStatus(Err.Number)
            Finally
                img = Nothing
            End Try
        End If
    End Function

    ''' <summary>
    ''' Opens the properties dialog for item 1, whatever m_ItemIdx holds. On failure the
    ''' HRESULT-mapped status replaces the preset generic error.
    ''' </summary>
    Friend Function ShowSourceSetup() As GdPictureStatus
        ShowSourceSetup = GdPictureStatus.OK
        If Not m_SourceOpen Then
            ShowSourceSetup = GdPictureStatus.WIAGenericError
            m_LastWiaStatus = WiaStatus.WIA_OPEN_SOURCE_FIRST
            Exit Function
        End If

        m_LastWiaStatus = WiaStatus.WIA_GENERIC_ERROR
        Dim Item As TorsaLio.Internal.WIA.Item = m_CurrentSource.Items(1)
        Try
            CType(m_CommonDialog, TorsaLio.Internal.WIA.ICommonDialog).ShowItemProperties(Item, True)
            m_LastWiaStatus = WiaStatus.WIA_OK
        Catch
            m_LastWiaStatus = modWIA.HResult2WiaStatus(Err.Number)
            ShowSourceSetup = GdPictureStatus.WIAGenericError
        Finally
            Item = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The acquired bytes are loaded as a new image through ImageFile2GdPictureImage. A load
    ''' failure is returned; when no image was acquired, the acquisition result is returned.
    ''' </summary>
    Friend Function AcquireToGdPictureImage(ByRef ImageID As Integer) As GdPictureStatus
        AcquireToGdPictureImage = GdPictureStatus.OK
        Dim DocumentFormat As DocumentFormat
        Dim img As TorsaLio.Internal.WIA.ImageFile = Nothing
        AcquireToGdPictureImage = AcquireNative(img, DocumentFormat)
        If AcquireToGdPictureImage = GdPictureStatus.OK AndAlso img IsNot Nothing Then AcquireToGdPictureImage = ImageFile2GdPictureImage(img, ImageID, DocumentFormat)
    End Function

    Friend Function TakePictureToGdPictureImage(ByRef ImageID As Integer) As GdPictureStatus
        TakePictureToGdPictureImage = GdPictureStatus.OK
        Dim DocumentFormat As DocumentFormat
        Dim img As TorsaLio.Internal.WIA.ImageFile = Nothing
        TakePictureToGdPictureImage = TakePicture(img, DocumentFormat)
        ' There is no Nothing check here because ImageFile2GdPictureImage itself returns
        ' WIAGenericError when img is Nothing.
        If TakePictureToGdPictureImage = GdPictureStatus.OK Then TakePictureToGdPictureImage = ImageFile2GdPictureImage(img, ImageID, DocumentFormat)
    End Function

    ''' <summary>
    ''' Returns a GdPictureStatus value typed as Integer and passes the item count out through
    ''' ImageCount. Zero items is reported as an empty feeder.
    ''' </summary>
    Friend Function GetImageCount(ByRef ImageCount As Integer) As Integer
        GetImageCount = GdPictureStatus.OK
        ImageCount = 0
        If m_SourceOpen Then
            m_LastWiaStatus = WiaStatus.WIA_GENERIC_ERROR
            If m_CurrentSource.Items.Count > 0 Then
                ImageCount = m_CurrentSource.Items.Count
                m_LastWiaStatus = WiaStatus.WIA_OK
            Else
                GetImageCount = GdPictureStatus.WIAGenericError
                m_LastWiaStatus = WiaStatus.WIA_ERROR_PAPER_EMPTY
            End If
        Else
            GetImageCount = GdPictureStatus.WIAGenericError
            m_LastWiaStatus = WiaStatus.WIA_OPEN_SOURCE_FIRST
        End If
    End Function

    Friend Function GetLastStatus() As WiaStatus
        GetLastStatus = m_LastWiaStatus
    End Function

    ''' <summary>
    ''' Accepts only 1 through Items.Count. For example, with 3 items, both 0 and 4 return
    ''' InvalidParameter, leave m_ItemIdx unchanged and leave the status at WIA_GENERIC_ERROR.
    ''' </summary>
    Friend Function SelectItemIdx(ByVal ItemIdx As Integer) As GdPictureStatus
        SelectItemIdx = GdPictureStatus.OK
        If m_SourceOpen Then
            m_LastWiaStatus = WiaStatus.WIA_GENERIC_ERROR
            If m_CurrentSource.Items.Count > 0 Then
                If (ItemIdx > 0) And (ItemIdx <= m_CurrentSource.Items.Count) Then
                    m_ItemIdx = ItemIdx
                    m_LastWiaStatus = WiaStatus.WIA_OK
                Else
                    SelectItemIdx = GdPictureStatus.InvalidParameter
                End If
            Else
                SelectItemIdx = GdPictureStatus.WIAGenericError
                m_LastWiaStatus = WiaStatus.WIA_ERROR_PAPER_EMPTY
            End If
        Else
            SelectItemIdx = GdPictureStatus.WIAGenericError
            m_LastWiaStatus = WiaStatus.WIA_OPEN_SOURCE_FIRST
        End If

    End Function

    Friend Function GetImageExt(ByRef Ext As String) As GdPictureStatus
        GetImageExt = GdPictureStatus.OK
        If m_SourceOpen = True Then
            m_LastWiaStatus = WiaStatus.WIA_GENERIC_ERROR
            If m_CurrentSource.Items.Count > 0 Then
                Dim Item As TorsaLio.Internal.WIA.Item = m_CurrentSource.Items(m_ItemIdx)
                ' The extension is looked up by property name through GeItemPropNameString, on the
                ' item chosen by m_ItemIdx.
                Ext = GeItemPropNameString(Item, "Filename extension")
                m_LastWiaStatus = WiaStatus.WIA_OK
            Else
                GetImageExt = GdPictureStatus.WIAGenericError
                m_LastWiaStatus = WiaStatus.WIA_ERROR_PAPER_EMPTY
            End If
        Else
            GetImageExt = GdPictureStatus.WIAGenericError
            m_LastWiaStatus = WiaStatus.WIA_OPEN_SOURCE_FIRST
        End If
    End Function

    Private Sub ClearLastError()
        m_LastWiaStatus = WiaStatus.WIA_OK
    End Sub

    Private Sub ClearLastCapArray()
        m_LastLoadedCAPArrayNum = 0
        m_LastLoadedCAPArrayStr = 0
        m_LastLoadedCAPStr = Nothing
        m_LastLoadedCAPNum = Nothing
    End Sub

    Private Function RemoveFlag(ByVal val As Integer, ByVal flag As Integer) As Integer
        ' Subtracts the flag only when one of its bits is present, so clearing a bit that is
        ' already clear does nothing. For example, val 5 with flag 1 gives 4, while val 4 with
        ' flag 1 stays 4.
        RemoveFlag = IIf((val And flag) <> 0, val - flag, val)
    End Function

    ''' <summary>
    ''' Copies the image's file bytes into a managed array and loads them as a new image, returning
    ''' the loader's status and ImageID. If the byte copy fails, the result is OutOfMemory and
    ''' loading is skipped. m_LastWiaStatus becomes WIA_OK whenever img is present, whatever the
    ''' load outcome.
    ''' </summary>
    Private Function ImageFile2GdPictureImage(ByVal img As TorsaLio.Internal.WIA.ImageFile, ByRef ImageID As Integer, ByVal DocumentFormat As DocumentFormat) As GdPictureStatus
        ImageFile2GdPictureImage = GdPictureStatus.OK
        If img IsNot Nothing Then
            Dim BinaryData As Byte() = Nothing
            Try
                BinaryData = CType(img.FileData.BinaryData, Byte())
            Catch
                ImageFile2GdPictureImage = GdPictureStatus.OutOfMemory
            End Try
            img = Nothing
            If ImageFile2GdPictureImage = GdPictureStatus.OK Then
                ImageFile2GdPictureImage = GdPictureBitmapManager.LoadFromByteArray(ImageID, BinaryData, False, True, True, False, False, DocumentFormat)
            End If
            m_LastWiaStatus = WiaStatus.WIA_OK
        Else
            ImageFile2GdPictureImage = GdPictureStatus.WIAGenericError
        End If
    End Function

    ''' <summary>
    ''' Transfers item m_ItemIdx, requesting the format that matches the item's own file extension,
    ''' and returns the image through img. m_ShowProgressIndicator decides whether the transfer runs
    ''' through the progress dialog or silently.
    ''' </summary>
    Private Function AcquireNative(ByRef img As TorsaLio.Internal.WIA.ImageFile, ByRef DocumentFormat As DocumentFormat) As GdPictureStatus
        AcquireNative = GdPictureStatus.OK
        If m_SourceOpen = True Then
            m_LastWiaStatus = WiaStatus.WIA_OK
            If m_CurrentSource.Items.Count > 0 Then
                Dim Item As TorsaLio.Internal.WIA.Item
                Try
                    Item = m_CurrentSource.Items(m_ItemIdx)
                    Dim ext As String = GeItemPropNameString(Item, "Filename extension")
                    Dim o As Object
                    If m_ShowProgressIndicator Then
                        o = CType(m_CommonDialog, TorsaLio.Internal.WIA.ICommonDialog).ShowTransfer(Item, GetWiaImageFormatString(ext), True)
                    Else
                        o = CType(Item, TorsaLio.Internal.WIA.IItem).Transfer(GetWiaImageFormatString(ext))
                    End If
                    If o IsNot Nothing Then
                        img = CType(o, TorsaLio.Internal.WIA.ImageFile)
                    Else
                        AcquireNative = GdPictureStatus.WIAGenericError
                    End If
                Catch
                    m_LastWiaStatus = modWIA.HResult2WiaStatus(Err.Number)
                    ' A paper-empty error keeps the OK result and leaves img as it was. This is
                    ' why callers test img IsNot Nothing rather than relying on the result alone.
                    If Not (m_LastWiaStatus = WiaStatus.WIA_ERROR_PAPER_EMPTY) Then AcquireNative = GdPictureStatus.WIAGenericError
                Finally
                    Item = Nothing
                End Try
            Else
                AcquireNative = GdPictureStatus.WIAGenericError
                m_LastWiaStatus = WiaStatus.WIA_ERROR_PAPER_EMPTY
            End If
        Else
            AcquireNative = GdPictureStatus.WIAGenericError
            m_LastWiaStatus = WiaStatus.WIA_OPEN_SOURCE_FIRST
        End If
    End Function

    ''' <summary>
    ''' Runs the device command given by the GUID string, which returns an item, and derives
    ''' DocumentFormat from that item's extension. The transfer always goes through the progress
    ''' dialog, whatever m_ShowProgressIndicator says. Any failure, including a Nothing transfer
    ''' result, gives WIAGenericError.
    ''' </summary>
    Private Function TakePicture(ByRef img As TorsaLio.Internal.WIA.ImageFile, ByRef DocumentFormat As DocumentFormat) As GdPictureStatus
        TakePicture = GdPictureStatus.OK
        If m_SourceOpen = True Then
            m_LastWiaStatus = WiaStatus.WIA_GENERIC_ERROR
            Dim Item As TorsaLio.Internal.WIA.Item
            Try
                Item = m_CurrentSource.ExecuteCommand("{AF933CAC-ACAD-11D2-A093-00C04F72DC3C}")
                Dim ext As String = GeItemPropNameString(Item, "Filename extension")
                DocumentFormat = GetDocumentFormatFromExtension(ext)
                Dim o As Object = CType(m_CommonDialog, TorsaLio.Internal.WIA.ICommonDialog).ShowTransfer(Item, GetWiaImageFormatString(ext), True)
                If o IsNot Nothing Then
                    img = CType(o, TorsaLio.Internal.WIA.ImageFile)
                Else
                    TakePicture = GdPictureStatus.WIAGenericError
                End If
            Catch
                m_LastWiaStatus = HResult2WiaStatus(Err.Number)
                TakePicture = GdPictureStatus.WIAGenericError
            Finally
                Item = Nothing
            End Try
        Else
            TakePicture = GdPictureStatus.WIAGenericError
            m_LastWiaStatus = WiaStatus.WIA_OPEN_SOURCE_FIRST
        End If
    End Function

    ''' <summary>
    ''' Scans the device properties linearly and returns the first match. A missing property returns
    ''' False and leaves m_LastWiaStatus untouched. COM or conversion errors during the scan are
    ''' caught and mapped into the status.
    ''' </summary>
    Private Function GetDevicePropertyInt(ByVal PropertyID As Integer, ByRef PropertyValue As Integer) As Boolean
        GetDevicePropertyInt = False
        Try
            If m_SourceOpen Then
                For Each p As TorsaLio.Internal.WIA.Property In m_CurrentSource.Properties
                    If p.PropertyID = PropertyID Then
                        PropertyValue = CInt(p.Value)
                        GetDevicePropertyInt = True
                        Exit For
                    End If
                Next
            Else
                m_LastWiaStatus = WiaStatus.WIA_OPEN_SOURCE_FIRST
            End If
        Catch
            GetDevicePropertyInt = False
            m_LastWiaStatus = HResult2WiaStatus(Err.Number)
        End Try
    End Function

    ''' <summary>
    ''' Performs the same scan over the properties of item 1, never m_ItemIdx. It has no Try block,
    ''' so a COM or conversion error propagates to the caller.
    ''' </summary>
    Private Function GetItemPropertyInt(ByVal PropertyID As Integer, ByRef PropertyValue As Integer) As Boolean
        GetItemPropertyInt = False
        If m_SourceOpen Then
            For Each p As TorsaLio.Internal.WIA.Property In m_CurrentSource.Items(1).Properties
                If p.PropertyID = PropertyID Then
                    PropertyValue = CInt(p.Value)
                    GetItemPropertyInt = True
                    Exit For
                End If
            Next
        Else
            m_LastWiaStatus = WiaStatus.WIA_OPEN_SOURCE_FIRST
        End If
    End Function

End Class
