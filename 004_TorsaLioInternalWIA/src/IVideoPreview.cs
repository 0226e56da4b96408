/*
 * Declares a COM interop interface whose only member passes a Device object to the underlying COM
 * object through a write-only accessor.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace TorsaLio.Internal.WIA
{
	
	[Guid("4DDC737E-B426-4FB7-AD48-7448F53E5CB6")]
	[ComImport]
	[TypeLibType(4160)]
	public interface IVideoPreview
	{
		/// <summary>
		/// The call has no managed body and goes straight to the COM object.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[SpecialName]
		[DispId(1)]
		[TypeLibFunc(1024)]
		void let_Device([In] [MarshalAs(UnmanagedType.Interface)] Device ppResult);
	}
}
