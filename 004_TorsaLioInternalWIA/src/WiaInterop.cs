/*
 * Declares the Windows Image Acquisition automation objects as plain C# interfaces and enums. A
 * device manager lists device infos, and a device info connects to a device. Devices and items
 * carry properties and nested items, an item's Transfer returns an object, and the common dialog
 * offers the selection, property and acquisition screens. Each I-prefixed interface holds the
 * members, and a same-named interface without the prefix extends it with nothing; that unprefixed
 * type is what other members return. All of the I-interfaces except IVector carry a Guid
 * attribute.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;

namespace TorsaLio.Internal.WIA
{
	// The WIA automation types the library uses (names and members as in the WIA Automation Layer).
	// The objects behind them come from the classes of the WIA class IDs (modWIA.GetTypeFromCLSID
	// in 005 finds them where there is no COM).

	public enum WiaDeviceType
	{
		/// <summary>
		/// Each member has an explicit number, so renaming or reordering members leaves the
		/// integers exchanged with the automation objects unchanged; ShowAcquireImage and
		/// ShowSelectDevice take this type with UnspecifiedDeviceType as their default.
		/// </summary>
		UnspecifiedDeviceType = 0,
		ScannerDeviceType = 1,
		CameraDeviceType = 2,
		VideoDeviceType = 3
	}

	/// <summary>
	/// The numbers run from 0 to 19 with no gap, so a reported type code maps onto a member by a
	/// plain cast; a code outside that range still casts without error but equals no named member.
	/// </summary>
	public enum WiaPropertyType
	{
		UnsupportedPropertyType = 0,
		BooleanPropertyType = 1,
		BytePropertyType = 2,
		IntegerPropertyType = 3,
		UnsignedIntegerPropertyType = 4,
		LongPropertyType = 5,
		UnsignedLongPropertyType = 6,
		ErrorCodePropertyType = 7,
		LargeIntegerPropertyType = 8,
		UnsignedLargeIntegerPropertyType = 9,
		SinglePropertyType = 10,
		DoublePropertyType = 11,
		CurrencyPropertyType = 12,
		DatePropertyType = 13,
		FileTimePropertyType = 14,
		ClassIDPropertyType = 15,
		StringPropertyType = 16,
		ObjectPropertyType = 17,
		HandlePropertyType = 18,
		VariantPropertyType = 19
	}

	/// <summary>
	/// IProperty.SubType reports one of these, next to the SubTypeDefault, SubTypeValues,
	/// SubTypeMin, SubTypeMax and SubTypeStep members that describe a property's allowed values.
	/// </summary>
	public enum WiaSubType
	{
		UnspecifiedSubType = 0,
		RangeSubType = 1,
		ListSubType = 2,
		FlagSubType = 3
	}

	/// <summary>
	/// A vector can be read by integer index or by enumeration, or taken whole through BinaryData;
	/// Add's Index of 0 is a C# default that is filled in at each call site.
	/// </summary>
	public interface IVector : IEnumerable
	{
		int Count { get; }
		object this[int Index] { get; set; }
		void Add(object Value, int Index = 0);
		object BinaryData { get; set; }
	}

	public interface Vector : IVector { }

	[Guid("706038DC-9F4B-4E45-88E2-5EB7D665B815")]
	public interface IProperty
	{
		/// <summary>
		/// Value is typed only as object, so callers cast it according to Type and IsVector.
		/// </summary>
		object Value { get; set; }
		string Name { get; }
		int PropertyID { get; }
		WiaPropertyType Type { get; }
		bool IsReadOnly { get; }
		bool IsVector { get; }
		WiaSubType SubType { get; }
		object SubTypeDefault { get; }
		Vector SubTypeValues { get; }
		int SubTypeMin { get; }
		int SubTypeMax { get; }
		int SubTypeStep { get; }
	}

	public interface Property : IProperty { }

	[Guid("40571E58-A308-470A-80AA-FA10F88793A0")]
	public interface IProperties : IEnumerable
	{
		/// <summary>
		/// The key is an object, so this interface does not fix which key kinds are accepted;
		/// Exists takes the same key, so a lookup can be checked before the indexer is used.
		/// </summary>
		Property this[object Index] { get; }
		int Count { get; }
		bool Exists(object Index);
	}

	public interface Properties : IProperties { }

	[Guid("F4010B04-5BEE-4B0C-9EC8-8C0A6A1F6F1F")]
	public interface IImageFile
	{
		string FormatID { get; }
		string FileExtension { get; }
		/// <summary>
		/// Image bytes come back as a Vector, so they are read through IVector, either by index or
		/// as one BinaryData object.
		/// </summary>
		Vector FileData { get; }
		int Width { get; }
		int Height { get; }
		double HorizontalResolution { get; }
		double VerticalResolution { get; }
		int PixelDepth { get; }
		Properties Properties { get; }
		void LoadFile(string Filename);
		void SaveFile(string Filename);
	}

	public interface ImageFile : IImageFile { }

	[Guid("68F2BF12-A755-4E2B-9BCD-37A22587D078")]
	public interface IItem
	{
		string ItemID { get; }
		Properties Properties { get; }
		Items Items { get; }
		Vector Formats { get; }
		object Transfer(string FormatID = "{00000000-0000-0000-0000-000000000000}");
		Item ExecuteCommand(string CommandID);
	}

	public interface Item : IItem { }

	[Guid("46102071-60B4-4E58-8620-397D17B0BB5B")]
	public interface IItems : IEnumerable
	{
		Item this[int Index] { get; }
		int Count { get; }
	}

	public interface Items : IItems { }

	[Guid("3714EAC4-F413-426B-B1E8-DEF2BE99EA55")]
	public interface IDevice
	{
		string DeviceID { get; }
		WiaDeviceType Type { get; }
		Properties Properties { get; }
		Items Items { get; }
		Item GetItem(string ItemID);
		Item ExecuteCommand(string CommandID);
	}

	public interface Device : IDevice { }

	[Guid("2A99020A-E325-4454-95E0-136726ED4818")]
	public interface IDeviceInfo
	{
		string DeviceID { get; }
		WiaDeviceType Type { get; }
		Properties Properties { get; }
		Device Connect();
	}

	public interface DeviceInfo : IDeviceInfo { }

	[Guid("FE076B64-8406-4E92-9CAC-9093F378E05F")]
	public interface IDeviceInfos : IEnumerable
	{
		DeviceInfo this[object Index] { get; }
		int Count { get; }
	}

	public interface DeviceInfos : IDeviceInfos { }

	[Guid("73856D9A-2720-487A-A584-21D5774E9D0F")]
	public interface IDeviceManager
	{
		DeviceInfos DeviceInfos { get; }
	}

	public interface DeviceManager : IDeviceManager { }

	[Guid("B4760F13-D9F3-4DF8-94B5-D225F86EE9A1")]
	public interface ICommonDialog
	{
		object ShowAcquisitionWizard(Device Device);
		/// <summary>
		/// C# compiles optional values such as Bias and UseCommonUI into each calling assembly, so
		/// a changed default here reaches a caller only after that caller is rebuilt.
		/// </summary>
		ImageFile ShowAcquireImage(WiaDeviceType DeviceType = WiaDeviceType.UnspecifiedDeviceType, int Intent = 0, int Bias = 131072, string FormatID = "{00000000-0000-0000-0000-000000000000}", bool AlwaysSelectDevice = false, bool UseCommonUI = true, bool CancelError = false);
		Device ShowSelectDevice(WiaDeviceType DeviceType = WiaDeviceType.UnspecifiedDeviceType, bool AlwaysSelectDevice = false, bool CancelError = false);
		void ShowDeviceProperties(Device Device, bool CancelError = false);
		void ShowItemProperties(Item Item, bool CancelError = false);
		object ShowTransfer(Item Item, string FormatID = "{00000000-0000-0000-0000-000000000000}", bool CancelError = false);
	}

	public interface CommonDialog : ICommonDialog { }

	public interface VideoPreview : IVideoPreview { }
}
