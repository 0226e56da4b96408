// STAND-IN: a WIA device manager, devices and common dialog with no hardware behind them (created
// through the classes of WiaStandIn.cs). The interfaces are those of TorsaLio.Internal.WIA (004).
// Devices (setting WIA_STANDIN_DEVICES, a comma list of "scanner" and "camera"; unset = both,
// "none" = no device):
//  - scanner: flatbed + document feeder (+ duplex); the feeder is loaded with WIA_STANDIN_FEEDER_PAGES
//    sheets (default 3) each time the device is connected; each transfer hands back a generated page
//    (white page with a frame, lines and the page number) at the item's resolution, extent and bit
//    depth, encoded in the format asked (BMP/PNG/JPEG/GIF/TIFF); an empty feeder raises "paper empty".
//  - camera: holds two pictures; the Take Picture command adds one.
// The dialogs show nothing: they answer as a user pressing OK on the defaults would, or as a user
// pressing Cancel when WIA_STANDIN_CANCEL=1. The acquisition wizard saves the pages it transfers
// into WIA_STANDIN_WIZARD_DIR (default: a "wia-wizard" folder in the temp folder).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

using TorsaLio.Internal.WIA;

namespace WiaStandIn
{
	internal static class WiaErrors
	{
		internal const int PaperEmpty = unchecked((int)0x80210003);
		internal const int NoDevice = unchecked((int)0x80210015);
		internal const int Cancelled = unchecked((int)0x80210064);
		internal const int InvalidArg = unchecked((int)0x80070057);
		internal const int NotFound = unchecked((int)0x80070490);
		internal const int FileExists = unchecked((int)0x80070050);
		internal const int InvalidCommand = unchecked((int)0x8021000B);

		internal static COMException Error(int hr, string msg) { return new COMException(msg, hr); }
	}

	internal static class WiaFormats
	{
		internal const string Undefined = "{00000000-0000-0000-0000-000000000000}";
		internal const string BMP = "{B96B3CAB-0728-11D3-9D7B-0000F81EF32E}";
		internal const string PNG = "{B96B3CAF-0728-11D3-9D7B-0000F81EF32E}";
		internal const string GIF = "{B96B3CB0-0728-11D3-9D7B-0000F81EF32E}";
		internal const string JPEG = "{B96B3CAE-0728-11D3-9D7B-0000F81EF32E}";
		internal const string TIFF = "{B96B3CB1-0728-11D3-9D7B-0000F81EF32E}";

		internal static string Normalize(string formatID)
		{
			Guid g;
			return Guid.TryParse(formatID ?? "", out g) ? g.ToString("B").ToUpperInvariant() : Undefined;
		}

		internal static string FromExtension(string ext)
		{
			switch ((ext ?? "").Trim().TrimStart('.').ToUpperInvariant())
			{
				case "BMP": return BMP;
				case "PNG": return PNG;
				case "GIF": return GIF;
				case "JPG": case "JPEG": return JPEG;
				case "TIF": case "TIFF": return TIFF;
				default: return Undefined;
			}
		}

		internal static string Extension(string formatID)
		{
			switch (Normalize(formatID))
			{
				case BMP: return "bmp";
				case PNG: return "png";
				case GIF: return "gif";
				case JPEG: return "jpg";
				case TIFF: return "tif";
				default: return null;
			}
		}

		internal static ImageFormat Codec(string formatID)
		{
			switch (Normalize(formatID))
			{
				case BMP: return ImageFormat.Bmp;
				case PNG: return ImageFormat.Png;
				case GIF: return ImageFormat.Gif;
				case JPEG: return ImageFormat.Jpeg;
				case TIFF: return ImageFormat.Tiff;
				default: return null;
			}
		}
	}

	internal sealed class VectorClass : Vector
	{
		private readonly List<object> m_Items = new List<object>();

		internal VectorClass() { }
		internal VectorClass(IEnumerable values) { foreach (object v in values) m_Items.Add(v); }

		public int Count { get { return m_Items.Count; } }

		public object this[int Index]
		{
			get { CheckIndex(Index); return m_Items[Index - 1]; }
			set { CheckIndex(Index); m_Items[Index - 1] = value; }
		}

		private void CheckIndex(int Index)
		{
			if (Index < 1 || Index > m_Items.Count) throw WiaErrors.Error(WiaErrors.InvalidArg, "Index out of range");
		}

		public void Add(object Value, int Index = 0)
		{
			if (Index <= 0 || Index > m_Items.Count) m_Items.Add(Value); else m_Items.Insert(Index - 1, Value);
		}

		public object BinaryData
		{
			get { return m_Items.Select(o => Convert.ToByte(o)).ToArray(); }
			set { m_Items.Clear(); foreach (byte b in (byte[])value) m_Items.Add(b); }
		}

		public IEnumerator GetEnumerator() { return m_Items.GetEnumerator(); }
	}

	/// <summary>A byte vector (FileData) kept as an array rather than one boxed object per byte.</summary>
	internal sealed class ByteVectorClass : Vector
	{
		private byte[] m_Data;

		internal ByteVectorClass(byte[] data) { m_Data = data; }

		public int Count { get { return m_Data.Length; } }

		/// <summary>
		/// Indexes outside 1..Count go straight to the array and raise IndexOutOfRangeException,
		/// not the COMException that VectorClass raises. WIA's Vector reports a COM error here.
		/// </summary>
		public object this[int Index]
		{
			get { return m_Data[Index - 1]; }
			set { m_Data[Index - 1] = Convert.ToByte(value); }
		}

		public void Add(object Value, int Index = 0)
		{
			var l = new List<byte>(m_Data);
			if (Index <= 0 || Index > l.Count) l.Add(Convert.ToByte(Value)); else l.Insert(Index - 1, Convert.ToByte(Value));
			m_Data = l.ToArray();
		}

		public object BinaryData
		{
			get { return (byte[])m_Data.Clone(); }
			set { m_Data = (byte[])((byte[])value).Clone(); }
		}

		public IEnumerator GetEnumerator() { return m_Data.GetEnumerator(); }
	}

	internal sealed class PropertyClass : Property
	{
		private object m_Value;
		private readonly Action<PropertyClass, object> m_OnChange;

		internal PropertyClass(int id, string name, object value, bool readOnly = true, WiaSubType subType = WiaSubType.UnspecifiedSubType,
			int min = 0, int max = 0, int step = 0, IEnumerable values = null, Action<PropertyClass, object> onChange = null)
		{
			PropertyID = id;
			Name = name;
			m_Value = value;
			IsReadOnly = readOnly;
			SubType = subType;
			SubTypeMin = min;
			SubTypeMax = max;
			SubTypeStep = step;
			SubTypeDefault = value;
			m_SubTypeValues = values == null ? null : new VectorClass(values);
			m_OnChange = onChange;
		}

		private readonly VectorClass m_SubTypeValues;

		public string Name { get; private set; }
		public int PropertyID { get; private set; }
		public bool IsReadOnly { get; private set; }
		public bool IsVector { get { return false; } }
		public WiaSubType SubType { get; private set; }
		public object SubTypeDefault { get; private set; }
		public int SubTypeMin { get; internal set; }
		public int SubTypeMax { get; internal set; }
		public int SubTypeStep { get; private set; }

		public Vector SubTypeValues
		{
			get
			{
				if (m_SubTypeValues == null) throw WiaErrors.Error(WiaErrors.InvalidArg, "The property has no list of values");
				return m_SubTypeValues;
			}
		}

		/// <summary>
		/// Only String and Long are ever reported. WIA also reports other property types, such as a
		/// class ID for the Format property, whose GUID string shows up here as a String.
		/// </summary>
		public WiaPropertyType Type
		{
			get { return m_Value is string ? WiaPropertyType.StringPropertyType : WiaPropertyType.LongPropertyType; }
		}

		public object Value
		{
			get { return m_Value; }
			set
			{
				if (IsReadOnly) throw WiaErrors.Error(WiaErrors.InvalidArg, "Property " + Name + " is read-only");
				object v = value;
				if (!(m_Value is string))
				{
					int n = Convert.ToInt32(value);
					switch (SubType)
					{
						case WiaSubType.RangeSubType:
							if (n < SubTypeMin || n > SubTypeMax || (SubTypeStep > 1 && (n - SubTypeMin) % SubTypeStep != 0))
								throw WiaErrors.Error(WiaErrors.InvalidArg, "Value out of range for " + Name);
							break;
						case WiaSubType.ListSubType:
							if (!m_SubTypeValues.Cast<object>().Any(o => Convert.ToInt32(o) == n))
								throw WiaErrors.Error(WiaErrors.InvalidArg, "Value not in the list for " + Name);
							break;
						case WiaSubType.FlagSubType:
							int all = m_SubTypeValues.Cast<object>().Aggregate(0, (a, o) => a | Convert.ToInt32(o));
							if ((n & ~all) != 0) throw WiaErrors.Error(WiaErrors.InvalidArg, "Flag not supported for " + Name);
							break;
					}
					v = n;
				}
				else v = Convert.ToString(value);
				m_Value = v;
				m_OnChange?.Invoke(this, v);
			}
		}

		internal void SetInternal(object value) { m_Value = value; }
	}

	internal sealed class PropertiesClass : Properties
	{
		private readonly List<PropertyClass> m_List = new List<PropertyClass>();

		internal PropertyClass Add(PropertyClass p) { m_List.Add(p); return p; }

		internal PropertyClass Find(object Index)
		{
			if (Index is string s)
			{
				int id;
				if (int.TryParse(s, out id)) return m_List.FirstOrDefault(p => p.PropertyID == id);
				return m_List.FirstOrDefault(p => string.Equals(p.Name, s, StringComparison.OrdinalIgnoreCase));
			}
			int n = Convert.ToInt32(Index);
			return m_List.FirstOrDefault(p => p.PropertyID == n);
		}

		public Property this[object Index]
		{
			get
			{
				PropertyClass p = Find(Index);
				if (p == null) throw WiaErrors.Error(WiaErrors.NotFound, "No property " + Index);
				return p;
			}
		}

		public int Count { get { return m_List.Count; } }
		public bool Exists(object Index) { return Find(Index) != null; }
		public IEnumerator GetEnumerator() { return m_List.GetEnumerator(); }
	}

	internal sealed class ItemsClass : Items
	{
		internal readonly List<Item> List = new List<Item>();

		public Item this[int Index]
		{
			get
			{
				if (Index < 1 || Index > List.Count) throw WiaErrors.Error(WiaErrors.InvalidArg, "Index out of range");
				return List[Index - 1];
			}
		}

		public int Count { get { return List.Count; } }
		public IEnumerator GetEnumerator() { return List.GetEnumerator(); }
	}

	internal sealed class ImageFileClass : ImageFile
	{
		private byte[] m_Data;

		internal ImageFileClass() { }
		internal ImageFileClass(byte[] data, string formatID) { SetData(data, formatID); }

		private void SetData(byte[] data, string formatID)
		{
			m_Data = data;
			FormatID = WiaFormats.Normalize(formatID);
			using (var ms = new MemoryStream(data))
			using (var bmp = new Bitmap(ms))
			{
				Width = bmp.Width;
				Height = bmp.Height;
				HorizontalResolution = bmp.HorizontalResolution;
				VerticalResolution = bmp.VerticalResolution;
				PixelDepth = Image.GetPixelFormatSize(bmp.PixelFormat);
			}
		}

		public string FormatID { get; private set; }
		public string FileExtension { get { return WiaFormats.Extension(FormatID); } }
		public Vector FileData { get { return new ByteVectorClass(m_Data); } }
		public int Width { get; private set; }
		public int Height { get; private set; }
		public double HorizontalResolution { get; private set; }
		public double VerticalResolution { get; private set; }
		public int PixelDepth { get; private set; }
		/// <summary>
		/// Each read gives a new, empty collection. WIA's ImageFile lists the image's own
		/// properties here.
		/// </summary>
		public Properties Properties { get { return new PropertiesClass(); } }

		public void LoadFile(string Filename)
		{
			SetData(File.ReadAllBytes(Filename), WiaFormats.FromExtension(Path.GetExtension(Filename)));
		}

		public void SaveFile(string Filename)
		{
			// Like WIA, an existing file is not overwritten.
			if (File.Exists(Filename)) throw WiaErrors.Error(WiaErrors.FileExists, "The file exists");
			File.WriteAllBytes(Filename, m_Data);
		}
	}

	/// <summary>A scanner item (flatbed or feeder page) or a stored camera picture.</summary>
	internal sealed class ItemClass : Item
	{
		// WIA property IDs.
		internal const int ItemName = 4098, FullItemName = 4099, ItemFlags = 4101, BitsPerPixel = 4104, PreferredFormat = 4105,
			Format = 4106, ChannelsPerPixel = 4109, BitsPerChannel = 4110, FilenameExtension = 4123, CurrentIntent = 6146,
			XRes = 6147, YRes = 6148, XPos = 6149, YPos = 6150, XExtent = 6151, YExtent = 6152, Brightness = 6154, Contrast = 6155;

		private readonly DeviceClass m_Device;
		private readonly PropertiesClass m_Props = new PropertiesClass();
		private readonly byte[] m_Picture; // camera: the stored picture (JPEG)

		internal ItemClass(DeviceClass device, string name, byte[] picture = null)
		{
			m_Device = device;
			m_Picture = picture;
			ItemID = device.DeviceID + "\\" + name;
			m_Props.Add(new PropertyClass(ItemName, "Item Name", name));
			m_Props.Add(new PropertyClass(FullItemName, "Full Item Name", ItemID));
			m_Props.Add(new PropertyClass(ItemFlags, "Item Flags", 0x3)); // image | file
			if (picture != null)
			{
				m_Props.Add(new PropertyClass(FilenameExtension, "Filename extension", "JPG"));
				m_Props.Add(new PropertyClass(Format, "Format", WiaFormats.JPEG));
				m_Props.Add(new PropertyClass(PreferredFormat, "Preferred Format", WiaFormats.JPEG));
				return;
			}
			int res = 100;
			m_Props.Add(new PropertyClass(FilenameExtension, "Filename extension", "BMP"));
			m_Props.Add(new PropertyClass(Format, "Format", WiaFormats.BMP, false, WiaSubType.ListSubType,
				values: new[] { WiaFormats.BMP, WiaFormats.PNG, WiaFormats.GIF, WiaFormats.JPEG, WiaFormats.TIFF }, onChange: OnFormat));
			m_Props.Add(new PropertyClass(PreferredFormat, "Preferred Format", WiaFormats.BMP));
			m_Props.Add(new PropertyClass(CurrentIntent, "Current Intent", 0, false, WiaSubType.FlagSubType, values: new[] { 0, 1, 2, 4, 0x10000, 0x20000 }, onChange: OnIntent));
			m_Props.Add(new PropertyClass(BitsPerPixel, "Bits Per Pixel", 24, false, WiaSubType.ListSubType, values: new[] { 1, 8, 24 }, onChange: OnDepth));
			m_Props.Add(new PropertyClass(ChannelsPerPixel, "Channels Per Pixel", 3, false, WiaSubType.ListSubType, values: new[] { 1, 3 }, onChange: OnChannels));
			m_Props.Add(new PropertyClass(BitsPerChannel, "Bits Per Channel", 8));
			var resList = new[] { 75, 100, 150, 200, 300, 600 };
			m_Props.Add(new PropertyClass(XRes, "Horizontal Resolution", res, false, WiaSubType.ListSubType, values: resList, onChange: OnResolution));
			m_Props.Add(new PropertyClass(YRes, "Vertical Resolution", res, false, WiaSubType.ListSubType, values: resList, onChange: OnResolution));
			m_Props.Add(new PropertyClass(XPos, "Horizontal Start Position", 0, false, WiaSubType.RangeSubType, 0, 0, 1));
			m_Props.Add(new PropertyClass(YPos, "Vertical Start Position", 0, false, WiaSubType.RangeSubType, 0, 0, 1));
			m_Props.Add(new PropertyClass(XExtent, "Horizontal Extent", 0, false, WiaSubType.RangeSubType, 1, 1, 1));
			m_Props.Add(new PropertyClass(YExtent, "Vertical Extent", 0, false, WiaSubType.RangeSubType, 1, 1, 1));
			m_Props.Add(new PropertyClass(Brightness, "Brightness", 0, false, WiaSubType.RangeSubType, -1000, 1000, 1));
			m_Props.Add(new PropertyClass(Contrast, "Contrast", 0, false, WiaSubType.RangeSubType, -1000, 1000, 1));
			ResetLayout();
		}

		internal PropertyClass Prop(int id) { return m_Props.Find(id); }
		private int Int(int id) { return Convert.ToInt32(Prop(id).Value); }

		// A new resolution puts the layout back to the whole bed at that resolution, as drivers do.
		private void ResetLayout()
		{
			int w = m_Device.BedWidth * Int(XRes) / 1000, h = m_Device.BedHeight * Int(YRes) / 1000;
			Prop(XPos).SubTypeMax = w - 1; Prop(XPos).SetInternal(0);
			Prop(YPos).SubTypeMax = h - 1; Prop(YPos).SetInternal(0);
			Prop(XExtent).SubTypeMax = w; Prop(XExtent).SetInternal(w);
			Prop(YExtent).SubTypeMax = h; Prop(YExtent).SetInternal(h);
		}

		private void OnResolution(PropertyClass p, object v) { ResetLayout(); }

		private void OnFormat(PropertyClass p, object v)
		{
			Prop(FilenameExtension).SetInternal(WiaFormats.Extension((string)v).ToUpperInvariant());
		}

		private void OnDepth(PropertyClass p, object v)
		{
			Prop(ChannelsPerPixel).SetInternal((int)v == 24 ? 3 : 1);
			Prop(BitsPerChannel).SetInternal((int)v == 1 ? 1 : 8);
		}

		private void OnChannels(PropertyClass p, object v) { OnDepthFromChannels((int)v); }
		private void OnDepthFromChannels(int channels) { Prop(BitsPerPixel).SetInternal(channels == 3 ? 24 : 8); Prop(BitsPerChannel).SetInternal(8); }

		// Intent: 1 colour, 2 greyscale, 4 text (black and white); 0x10000/0x20000 size hints.
		private void OnIntent(PropertyClass p, object v)
		{
			int intent = (int)v;
			if ((intent & 1) != 0) { Prop(BitsPerPixel).SetInternal(24); Prop(ChannelsPerPixel).SetInternal(3); Prop(BitsPerChannel).SetInternal(8); }
			else if ((intent & 2) != 0) { Prop(BitsPerPixel).SetInternal(8); Prop(ChannelsPerPixel).SetInternal(1); Prop(BitsPerChannel).SetInternal(8); }
			else if ((intent & 4) != 0) { Prop(BitsPerPixel).SetInternal(1); Prop(ChannelsPerPixel).SetInternal(1); Prop(BitsPerChannel).SetInternal(1); }
		}

		public string ItemID { get; private set; }
		public Properties Properties { get { return m_Props; } }
		public Items Items { get { return new ItemsClass(); } }

		public Vector Formats
		{
			get { return m_Picture != null ? new VectorClass(new[] { WiaFormats.JPEG }) : new VectorClass(new[] { WiaFormats.BMP, WiaFormats.PNG, WiaFormats.GIF, WiaFormats.JPEG, WiaFormats.TIFF }); }
		}

		public Item ExecuteCommand(string CommandID) { throw WiaErrors.Error(WiaErrors.InvalidCommand, "Command not supported"); }

		public object Transfer(string FormatID = WiaFormats.Undefined)
		{
			if (m_Picture != null) return new ImageFileClass(m_Picture, WiaFormats.JPEG);
			string fmt = WiaFormats.Normalize(FormatID);
			if (fmt == WiaFormats.Undefined) fmt = WiaFormats.Normalize((string)Prop(Format).Value);
			ImageFormat codec = WiaFormats.Codec(fmt);
			if (codec == null) throw WiaErrors.Error(WiaErrors.InvalidArg, "Format not supported");
			string side = m_Device.FeedPage(); // raises paper empty when the feeder is empty
			// The page's size comes only from the extents, resolutions and bit depth. Position,
			// Brightness, Contrast and Page Size can be set and are range-checked, but they do not
			// change the generated page. A WIA scanner scans the chosen region with those
			// settings.
			using (Bitmap page = PageGenerator.Draw(Int(XExtent), Int(YExtent), Int(XRes), Int(YRes), Int(BitsPerPixel), m_Device.Name, side))
			using (var ms = new MemoryStream())
			{
				page.Save(ms, codec);
				byte[] data = ms.ToArray();
				// libgdiplus writes every BMP at 96 dpi: the page's resolution goes in (pixels a metre).
				if (fmt == WiaFormats.BMP)
				{
					BitConverter.GetBytes((int)Math.Round(Int(XRes) / 0.0254)).CopyTo(data, 38);
					BitConverter.GetBytes((int)Math.Round(Int(YRes) / 0.0254)).CopyTo(data, 42);
				}
				return new ImageFileClass(data, fmt);
			}
		}
	}

	internal static class PageGenerator
	{
		/// <summary>Draws a scanned page: white sheet, frame, a title and ruled lines, then converts to the bit depth.</summary>
		internal static Bitmap Draw(int width, int height, int xres, int yres, int bpp, string device, string label)
		{
			var bmp = new Bitmap(Math.Max(width, 1), Math.Max(height, 1), PixelFormat.Format24bppRgb);
			bmp.SetResolution(xres, yres);
			using (Graphics g = Graphics.FromImage(bmp))
			{
				g.Clear(Color.White);
				float m = xres / 4f;
				using (var pen = new Pen(Color.Black, Math.Max(1f, xres / 50f)))
					g.DrawRectangle(pen, m, m, width - 2 * m, height - 2 * m);
				using (var font = new Font(FontFamily.GenericSansSerif, 14f * yres / 72f, GraphicsUnit.Pixel))
				{
					g.DrawString(label, font, Brushes.Black, m * 1.5f, m * 1.5f);
					g.DrawString(device, font, Brushes.DarkBlue, m * 1.5f, m * 1.5f + font.Height * 1.2f);
				}
				using (var pen = new Pen(Color.Gray, Math.Max(1f, xres / 100f)))
					for (float y = m * 1.5f + yres; y < height - m * 1.5f; y += yres / 3f)
						g.DrawLine(pen, m * 1.5f, y, width - m * 1.5f, y);
				g.FillEllipse(Brushes.Red, width - m * 3, m * 1.5f, m, m);
			}
			if (bpp == 24) return bmp;
			Bitmap converted = bpp == 1 ? ToBitonal(bmp) : ToGray(bmp);
			bmp.Dispose();
			return converted;
		}

		private static Bitmap ToGray(Bitmap src)
		{
			var dst = new Bitmap(src.Width, src.Height, PixelFormat.Format8bppIndexed);
			dst.SetResolution(src.HorizontalResolution, src.VerticalResolution);
			ColorPalette pal = dst.Palette;
			for (int i = 0; i < 256; i++) pal.Entries[i] = Color.FromArgb(i, i, i);
			dst.Palette = pal;
			Copy(src, dst, (r, g, b) => (byte)((r * 299 + g * 587 + b * 114) / 1000), false);
			return dst;
		}

		private static Bitmap ToBitonal(Bitmap src)
		{
			var dst = new Bitmap(src.Width, src.Height, PixelFormat.Format1bppIndexed);
			dst.SetResolution(src.HorizontalResolution, src.VerticalResolution);
			Copy(src, dst, (r, g, b) => (byte)((r * 299 + g * 587 + b * 114) / 1000 >= 128 ? 1 : 0), true);
			return dst;
		}

		private static void Copy(Bitmap src, Bitmap dst, Func<int, int, int, byte> f, bool bits)
		{
			var rs = src.LockBits(new Rectangle(0, 0, src.Width, src.Height), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb);
			var rd = dst.LockBits(new Rectangle(0, 0, dst.Width, dst.Height), ImageLockMode.WriteOnly, dst.PixelFormat);
			var line = new byte[rs.Stride];
			var outLine = new byte[rd.Stride];
			for (int y = 0; y < src.Height; y++)
			{
				Marshal.Copy(rs.Scan0 + y * rs.Stride, line, 0, rs.Stride);
				Array.Clear(outLine, 0, outLine.Length);
				for (int x = 0; x < src.Width; x++)
				{
					byte v = f(line[x * 3 + 2], line[x * 3 + 1], line[x * 3]);
					if (bits) { if (v != 0) outLine[x >> 3] |= (byte)(0x80 >> (x & 7)); }
					else outLine[x] = v;
				}
				Marshal.Copy(outLine, 0, rd.Scan0 + y * rd.Stride, rd.Stride);
			}
			src.UnlockBits(rs);
			dst.UnlockBits(rd);
		}
	}

	internal sealed class DeviceClass : Device
	{
		// WIA device property IDs.
		internal const int HorizontalBedSize = 3074, VerticalBedSize = 3075, HorizontalSheetFeedSize = 3076, VerticalSheetFeedSize = 3077,
			DocumentHandlingCapabilities = 3086, DocumentHandlingStatus = 3087, DocumentHandlingSelect = 3088, Pages = 3096, PageSize = 3097;
		internal const int FEEDER = 1, FLATBED = 2, DUPLEX = 4, FEED_READY = 1, FLAT_READY = 2;
		internal const string TakePicture = "{AF933CAC-ACAD-11D2-A093-00C04F72DC3C}";

		private readonly PropertiesClass m_Props = new PropertiesClass();
		private readonly ItemsClass m_Items = new ItemsClass();
		private int m_SheetsLeft;
		private int m_PageNo;
		private bool m_BackNext; // duplex: the next transfer is the back of the sheet just fed

		internal DeviceClass(DeviceInfoClass info)
		{
			DeviceID = info.DeviceID;
			Type = info.Type;
			Name = info.Name;
			foreach (PropertyClass p in info.Properties) m_Props.Add(p);
			BedWidth = 8500; // thousandths of an inch
			BedHeight = 11690;
			if (Type == WiaDeviceType.ScannerDeviceType)
			{
				m_SheetsLeft = FeederPages();
				m_Props.Add(new PropertyClass(HorizontalBedSize, "Horizontal Bed Size", BedWidth));
				m_Props.Add(new PropertyClass(VerticalBedSize, "Vertical Bed Size", BedHeight));
				m_Props.Add(new PropertyClass(HorizontalSheetFeedSize, "Horizontal Sheet Feed Size", BedWidth));
				m_Props.Add(new PropertyClass(VerticalSheetFeedSize, "Vertical Sheet Feed Size", BedHeight));
				m_Props.Add(new PropertyClass(DocumentHandlingCapabilities, "Document Handling Capabilities", FEEDER | FLATBED | DUPLEX));
				m_Props.Add(new PropertyClass(DocumentHandlingStatus, "Document Handling Status", 0));
				m_Props.Add(new PropertyClass(DocumentHandlingSelect, "Document Handling Select", FLATBED, false, WiaSubType.FlagSubType,
					values: new[] { FEEDER, FLATBED, DUPLEX }, onChange: (p, v) => m_BackNext = false));
				m_Props.Add(new PropertyClass(Pages, "Pages", 1, false, WiaSubType.RangeSubType, 0, 100, 1));
				m_Props.Add(new PropertyClass(PageSize, "Page Size", 0, false, WiaSubType.ListSubType, values: new[] { 0, 1, 2, 100 }));
				m_Items.List.Add(new ItemClass(this, "Top"));
				UpdateStatus();
			}
			else
			{
				m_Items.List.Add(new ItemClass(this, "Picture1", CameraPicture(1)));
				m_Items.List.Add(new ItemClass(this, "Picture2", CameraPicture(2)));
			}
		}

		internal string Name { get; private set; }
		internal int BedWidth { get; private set; }
		internal int BedHeight { get; private set; }

		private static int FeederPages()
		{
			int n;
			return int.TryParse(Environment.GetEnvironmentVariable("WIA_STANDIN_FEEDER_PAGES"), out n) && n >= 0 ? n : 3;
		}

		private byte[] CameraPicture(int n)
		{
			using (Bitmap b = PageGenerator.Draw(320, 240, 72, 72, 24, Name, "Picture " + n))
			using (var ms = new MemoryStream())
			{
				b.Save(ms, ImageFormat.Jpeg);
				return ms.ToArray();
			}
		}

		private int Select { get { return Convert.ToInt32(m_Props.Find(DocumentHandlingSelect).Value); } }

		private void UpdateStatus()
		{
			m_Props.Find(DocumentHandlingStatus).SetInternal(FLAT_READY | (m_SheetsLeft > 0 || m_BackNext ? FEED_READY : 0));
		}

		/// <summary>Takes the next page from the feeder (or the flatbed) and names it.</summary>
		internal string FeedPage()
		{
			int sel = Select;
			m_PageNo++;
			if ((sel & FEEDER) == 0) return "Page " + m_PageNo + " (flatbed)";
			if (m_BackNext)
			{
				m_BackNext = false;
				UpdateStatus();
				return "Page " + m_PageNo + " (back)";
			}
			if (m_SheetsLeft <= 0)
			{
				m_PageNo--;
				throw WiaErrors.Error(WiaErrors.PaperEmpty, "The document feeder is empty");
			}
			m_SheetsLeft--;
			m_BackNext = (sel & DUPLEX) != 0;
			UpdateStatus();
			return "Page " + m_PageNo + ((sel & DUPLEX) != 0 ? " (front)" : " (feeder)");
		}

		public string DeviceID { get; private set; }
		public WiaDeviceType Type { get; private set; }
		public Properties Properties { get { return m_Props; } }
		public Items Items { get { return m_Items; } }

		public Item GetItem(string ItemID)
		{
			Item it = m_Items.List.FirstOrDefault(i => i.ItemID == ItemID);
			if (it == null) throw WiaErrors.Error(WiaErrors.NotFound, "No item " + ItemID);
			return it;
		}

		public Item ExecuteCommand(string CommandID)
		{
			if (Type == WiaDeviceType.CameraDeviceType && string.Equals(WiaFormats.Normalize(CommandID), TakePicture, StringComparison.OrdinalIgnoreCase))
			{
				var it = new ItemClass(this, "Picture" + (m_Items.Count + 1), CameraPicture(m_Items.Count + 1));
				m_Items.List.Add(it);
				return it;
			}
			throw WiaErrors.Error(WiaErrors.InvalidCommand, "Command not supported");
		}
	}

	internal sealed class DeviceInfoClass : DeviceInfo
	{
		internal DeviceInfoClass(int n, WiaDeviceType type)
		{
			Type = type;
			bool scanner = type == WiaDeviceType.ScannerDeviceType;
			Name = scanner ? "TorsaLio Stand-in Scanner" : "TorsaLio Stand-in Camera";
			DeviceID = "{6BDD1FC6-810F-11D0-BEC7-08002BE2092F}\\" + n.ToString("0000");
			m_Props.Add(new PropertyClass(2, "Unique Device ID", DeviceID));
			m_Props.Add(new PropertyClass(3, "Manufacturer", "TorsaLio Stand-ins"));
			m_Props.Add(new PropertyClass(4, "Description", scanner ? "Flatbed and document feeder scanner (stand-in)" : "Digital camera (stand-in)"));
			m_Props.Add(new PropertyClass(5, "Type", (int)type << 16));
			m_Props.Add(new PropertyClass(6, "Port", "\\\\.\\Usbscan" + n));
			m_Props.Add(new PropertyClass(7, "Name", Name));
			m_Props.Add(new PropertyClass(8, "Server", "local"));
			m_Props.Add(new PropertyClass(9, "Remote Device ID", ""));
			m_Props.Add(new PropertyClass(10, "UI Class ID", "{4DB1AD10-3391-11D2-9A33-00C04FA36145}"));
			m_Props.Add(new PropertyClass(1026, "Firmware Version", "1.0"));
			m_Props.Add(new PropertyClass(1029, "WIA Version", "2.0"));
			m_Props.Add(new PropertyClass(1030, "Driver Version", "1.0.0.1"));
		}

		private readonly PropertiesClass m_Props = new PropertiesClass();
		internal string Name { get; private set; }

		public string DeviceID { get; private set; }
		public WiaDeviceType Type { get; private set; }
		public Properties Properties { get { return m_Props; } }
		public Device Connect() { return new DeviceClass(this); }

		/// <summary>The devices the stand-in offers (setting WIA_STANDIN_DEVICES).</summary>
		internal static List<DeviceInfoClass> All()
		{
			string s = Environment.GetEnvironmentVariable("WIA_STANDIN_DEVICES");
			var names = string.IsNullOrEmpty(s) ? new[] { "scanner", "camera" } : s.ToLowerInvariant().Split(',').Select(x => x.Trim());
			var list = new List<DeviceInfoClass>();
			foreach (string n in names)
			{
				if (n == "scanner") list.Add(new DeviceInfoClass(list.Count, WiaDeviceType.ScannerDeviceType));
				else if (n == "camera") list.Add(new DeviceInfoClass(list.Count, WiaDeviceType.CameraDeviceType));
			}
			return list;
		}
	}

	internal sealed class DeviceInfosClass : DeviceInfos
	{
		private readonly List<DeviceInfoClass> m_List = DeviceInfoClass.All();

		public DeviceInfo this[object Index]
		{
			get
			{
				DeviceInfo d = Index is string s ? m_List.FirstOrDefault(x => x.DeviceID == s) : (Convert.ToInt32(Index) >= 1 && Convert.ToInt32(Index) <= m_List.Count ? m_List[Convert.ToInt32(Index) - 1] : null);
				if (d == null) throw WiaErrors.Error(WiaErrors.InvalidArg, "No device " + Index);
				return d;
			}
		}

		public int Count { get { return m_List.Count; } }
		public IEnumerator GetEnumerator() { return m_List.GetEnumerator(); }
	}

	internal sealed class DeviceManagerClass : DeviceManager
	{
		public DeviceInfos DeviceInfos { get { return new DeviceInfosClass(); } }
	}

	internal sealed class CommonDialogClass : CommonDialog
	{
		private static bool Cancelled { get { return Environment.GetEnvironmentVariable("WIA_STANDIN_CANCEL") == "1"; } }

		public Device ShowSelectDevice(WiaDeviceType DeviceType = WiaDeviceType.UnspecifiedDeviceType, bool AlwaysSelectDevice = false, bool CancelError = false)
		{
			// The first device of the asked type is taken and AlwaysSelectDevice is not used. WIA
			// shows its selection dialog when there are several devices or when AlwaysSelectDevice
			// is true.
			DeviceInfoClass info = DeviceInfoClass.All().FirstOrDefault(d => DeviceType == WiaDeviceType.UnspecifiedDeviceType || d.Type == DeviceType);
			if (info == null) throw WiaErrors.Error(WiaErrors.NoDevice, "No WIA device of this type is available");
			if (Cancelled)
			{
				if (CancelError) throw WiaErrors.Error(WiaErrors.Cancelled, "The user cancelled");
				return null;
			}
			return info.Connect();
		}

		public object ShowAcquisitionWizard(Device Device)
		{
			if (Cancelled) throw WiaErrors.Error(WiaErrors.Cancelled, "The user cancelled");
			string dir = Environment.GetEnvironmentVariable("WIA_STANDIN_WIZARD_DIR");
			if (string.IsNullOrEmpty(dir)) dir = Path.Combine(Path.GetTempPath(), "wia-wizard");
			Directory.CreateDirectory(dir);
			Item item = Device.Items[1];
			do
			{
				ImageFile img;
				try { img = (ImageFile)item.Transfer(WiaFormats.Undefined); }
				catch (COMException e) when (e.ErrorCode == WiaErrors.PaperEmpty) { break; }
				string name;
				int i = 1;
				do name = Path.Combine(dir, "Picture " + i++ + "." + img.FileExtension); while (File.Exists(name));
				img.SaveFile(name);
			} while (Device.Type == WiaDeviceType.ScannerDeviceType && (Convert.ToInt32(Device.Properties[DeviceClass.DocumentHandlingSelect].Value) & DeviceClass.FEEDER) != 0);
			return null;
		}

		public ImageFile ShowAcquireImage(WiaDeviceType DeviceType = WiaDeviceType.UnspecifiedDeviceType, int Intent = 0, int Bias = 131072, string FormatID = WiaFormats.Undefined, bool AlwaysSelectDevice = false, bool UseCommonUI = true, bool CancelError = false)
		{
			// Bias and UseCommonUI have no effect here. Only a non-zero Intent reaches the scanner
			// item, while WIA combines Bias with Intent to favour quality or size.
			Device d = ShowSelectDevice(DeviceType, AlwaysSelectDevice, CancelError);
			if (d == null) return null;
			if (Intent != 0 && d.Type == WiaDeviceType.ScannerDeviceType) d.Items[1].Properties[ItemClass.CurrentIntent].Value = Intent;
			return (ImageFile)d.Items[1].Transfer(FormatID);
		}

		public void ShowDeviceProperties(Device Device, bool CancelError = false)
		{
			// No property is ever changed here, whereas WIA lets the user edit the device's
			// properties in its dialog.
			if (Cancelled && CancelError) throw WiaErrors.Error(WiaErrors.Cancelled, "The user cancelled");
		}

		public void ShowItemProperties(Item Item, bool CancelError = false)
		{
			if (Cancelled && CancelError) throw WiaErrors.Error(WiaErrors.Cancelled, "The user cancelled");
		}

		public object ShowTransfer(Item Item, string FormatID = WiaFormats.Undefined, bool CancelError = false)
		{
			if (Cancelled)
			{
				if (CancelError) throw WiaErrors.Error(WiaErrors.Cancelled, "The user cancelled");
				return null;
			}
			return Item.Transfer(FormatID);
		}
	}
}
