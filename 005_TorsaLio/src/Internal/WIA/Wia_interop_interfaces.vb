' Declares a COM-imported common-dialog interface and a device-type enumeration for calling
' Windows Image Acquisition dialogs from managed code. Callers get an object implementing
' ICommonDialog from COM and pass WiaDeviceType values into its device-selection call.
' Type-identifier attributes let both types match their COM counterparts by identity.
Namespace Internal.WIA
''' <summary>
''' The GUID is the interface ID used to query a COM object for this interface, so it must stay
''' unchanged.
''' </summary>
<System.Runtime.InteropServices.ComImportAttribute()>
<System.Runtime.InteropServices.GuidAttribute("B4760F13-D9F3-4DF8-94B5-D225F86EE9A1")>
<System.Runtime.InteropServices.TypeIdentifierAttribute()>
Public Interface ICommonDialog
	''' <summary>
	''' The result is marshalled as a VARIANT, so it arrives as Object and callers must cast it
	''' themselves.
	''' </summary>
	<System.Runtime.InteropServices.DispIdAttribute(1)>
	Function ShowAcquisitionWizard(<System.Runtime.InteropServices.InAttribute()> <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)> ByVal Device As Device) As <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)> Object
	
	''' <summary>
	''' Every parameter is optional, so a call with no arguments uses UnspecifiedDeviceType and two
	''' False flags.
	''' </summary>
	<System.Runtime.InteropServices.DispIdAttribute(3)>
	Function ShowSelectDevice(<System.Runtime.InteropServices.InAttribute()> Optional ByVal DeviceType As WiaDeviceType = WiaDeviceType.UnspecifiedDeviceType, <System.Runtime.InteropServices.InAttribute()> Optional ByVal AlwaysSelectDevice As Boolean = False, <System.Runtime.InteropServices.InAttribute()> Optional ByVal CancelError As Boolean = False) As <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)> Device
	
	<System.Runtime.InteropServices.DispIdAttribute(6)>
	Sub ShowItemProperties(<System.Runtime.InteropServices.InAttribute()> <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)> ByVal Item As Item, <System.Runtime.InteropServices.InAttribute()> Optional ByVal CancelError As Boolean = False)
	
	''' <summary>
	''' FormatID crosses as a BSTR and the VARIANT result comes back as Object.
	''' </summary>
	<System.Runtime.InteropServices.DispIdAttribute(7)>
	Function ShowTransfer(<System.Runtime.InteropServices.InAttribute()> <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)> ByVal Item As Item, <System.Runtime.InteropServices.InAttribute()> <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)> Optional ByVal FormatID As String = "{00000000-0000-0000-0000-000000000000}", <System.Runtime.InteropServices.InAttribute()> Optional ByVal CancelError As Boolean = False) As <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)> Object
End Interface

''' <summary>
''' Values are numbered explicitly because the COM side reads them as integers, so renumbering would
''' change which device type is requested.
''' </summary>
<System.Runtime.InteropServices.GuidAttribute("E1FCB780-C848-4076-9637-7609156F47A2")>
<System.Runtime.InteropServices.TypeIdentifierAttribute("94a0e92d-43c0-494e-ac29-fd45948a5221", "TorsaLio.Internal.WIA.WiaDeviceType")>
Public Enum WiaDeviceType
	UnspecifiedDeviceType = 0
	ScannerDeviceType = 1
	CameraDeviceType = 2
	VideoDeviceType = 3
End Enum
End Namespace
