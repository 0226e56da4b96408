/*
 * Declares the COM class by its GUID so managed code can create it and call let_Device through
 * IVideoPreview or VideoPreview.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace TorsaLio.Internal.WIA
{
	
	[Guid("0B5F2CC8-5E1E-44F9-899B-3B789705AFCA")]
	[TypeLibType(2)]
	[ClassInterface(ClassInterfaceType.None)]
	[ComImport]
	public class VideoPreviewClass : IVideoPreview, VideoPreview
	{
		/// <summary>
		/// The extern method has no managed body; the runtime forwards the call to COM and passes
		/// the Device as an interface pointer.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[SpecialName]
		[TypeLibFunc(1024)]
		[DispId(1)]
		public virtual extern void let_Device([In] [MarshalAs(UnmanagedType.Interface)]
			Device ppResult);
	}
}
