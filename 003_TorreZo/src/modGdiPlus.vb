' Declares the GDI+ flat API from gdiplus.dll as P/Invoke functions, along with brace-form GUID
' strings and two GDI+ enums. Native objects such as images, graphics, pens, brushes, paths,
' regions, fonts and string formats are returned as IntPtr handles through a ByRef out parameter.
' Those handles are passed to the draw, fill, query and set calls, and each one must be released
' with its matching delete or dispose function. Every function except GdipAlloc and GdipFree
' returns a GDI+ Status code, where 0 means Ok, so callers check that value rather than catching
' exceptions. GdiplusStartup has to have run before any of these calls succeed.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles
''' <summary>
''' Friend limits these declarations to this assembly, and because this is a Module its members can
''' be called without naming it.
''' </summary>
Friend Module modGdiPlus
    ''' <summary>
    ''' The format identifiers are kept as strings because a VB Const cannot hold a Guid structure;
    ''' wrap one in New Guid(...) wherever a Guid value is required.
    ''' </summary>
    Public Const ImageFormatUndefined As String = "{B96B3CA9-0728-11D3-9D7B-0000F81EF32E}"
    Public Const ImageFormatMemoryBMP As String = "{B96B3CAA-0728-11D3-9D7B-0000F81EF32E}"
    Public Const ImageFormatBMP As String = "{B96B3CAB-0728-11D3-9D7B-0000F81EF32E}"
    Public Const ImageFormatEMF As String = "{B96B3CAC-0728-11D3-9D7B-0000F81EF32E}"
    Public Const ImageFormatWMF As String = "{B96B3CAD-0728-11D3-9D7B-0000F81EF32E}"
    Public Const ImageFormatJPEG As String = "{B96B3CAE-0728-11D3-9D7B-0000F81EF32E}"
    Public Const ImageFormatPNG As String = "{B96B3CAF-0728-11D3-9D7B-0000F81EF32E}"
    Public Const ImageFormatGIF As String = "{B96B3CB0-0728-11D3-9D7B-0000F81EF32E}"
    Public Const ImageFormatTIFF As String = "{B96B3CB1-0728-11D3-9D7B-0000F81EF32E}"
    Public Const ImageFormatEXIF As String = "{B96B3CB2-0728-11D3-9D7B-0000F81EF32E}"
    Public Const ImageFormatIcon As String = "{B96B3CB5-0728-11D3-9D7B-0000F81EF32E}"
    ''' <summary>
    ''' These strings are named after encoder parameter categories; each needs New Guid(...) before
    ''' it can go into an encoder parameter block passed as encoderParams.
    ''' </summary>
    Public Const GUID_Compress As String = "{e09d739d-ccd4-44ee-8eba-3fbf8be4fc58}"
    Public Const GUID_ColorDepth As String = "{66087055-ad66-4c7c-9a18-38a2310b8337}"
    Public Const GUID_Quality As String = "{1d5be4b5-fa4a-452d-9cdd-5db35105e7eb}"
    Public Const GUID_Transform As String = "{8d0eb2d1-a58e-4ea8-aa14-108074b7b6f9}"
    Public Const GUID_SaveFlag As String = "{292266fc-ac40-47bf-8cfc-a85b89a655de}"
    Public Const GUID_RenderMethod As String = "{6D42C53A-229A-4825-8BB7-5C99E2B9A8B8}"
    Public Const GUID_Time As String = "{6aedbd6d-3fb5-418a-83a6-7f45229dc872}"
    Public Const GUID_Page As String = "{7462dc86-6180-4c7e-8e3f-ee7333a7a483}"
    ''' <summary>
    ''' This is declared as a signed Integer, so assign it to 32-bit fields as it stands; the name
    ''' ties it to the WmfPlaceableFileHeader that GdipCreateMetafileFromWmf takes.
    ''' </summary>
    Public Const GDIP_WMF_PLACEABLEKEY As Integer = -1698247209

    ''' <summary>
    ''' The underlying type is Integer, which matches the 32-bit value GDI+ expects for an encoder
    ''' compression parameter.
    ''' </summary>
    Public Enum GdipTiffCompression
        ' Compress using LZW
        GdipTiffCompressionLZW = 2
        ' Compress to CCITT3
        GdipTiffCompressionCCITT3 = 3
        ' Compress to CCITT4
        GdipTiffCompressionCCITT4 = 4
        ' Compress to RLE
        GdipTiffCompressionRLE = 5
        ' No compression at all
        GdipTiffCompressionNone = 6
        ''' <summary>
        ''' The &amp; suffix makes the literal a Long, but 65536 still fits the Integer enum; it
        ''' sits apart from the 2 to 6 range of the other members.
        ''' </summary>
        GdipTiffCompressionAUTO = 65536&
    End Enum

    ''' <summary>
    ''' These values are passed as the Integer Mode argument of GdipSetTextRenderingHint.
    ''' </summary>
    Public Enum TextRenderingHint
        TextRenderingHintSystemDefault = 0 ' Glyph with system default rendering hint
        TextRenderingHintSingleBitPerPixelGridFit = 1 ' Glyph bitmap with hinting
        TextRenderingHintSingleBitPerPixel = 2 ' Glyph bitmap without hinting
        TextRenderingHintAntiAliasGridFit = 3 ' Glyph anti-alias bitmap with hinting
        TextRenderingHintAntiAlias = 4 ' Glyph anti-alias bitmap without hinting
        TextRenderingHintClearTypeGridFit = 5 ' Glyph CT bitmap with hinting
    End Enum

    ''' <summary>
    ''' Appends an arc to a path created by GdipCreatePath. Angles are in degrees, clockwise from
    ''' the x axis, so StartAngle 0 with sweepAngle 90 traces the lower-right quarter of the
    ''' bounding ellipse.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipAddPathArc(ByVal Path As IntPtr, ByVal X As Single, ByVal y As Single, ByVal Width As Single, ByVal Height As Single, ByVal StartAngle As Single, ByVal sweepAngle As Single) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipAddPathEllipseI(ByVal Path As IntPtr, ByVal X As Integer, ByVal y As Integer, ByVal Width As Integer, ByVal Height As Integer) As Integer
    End Function

    ''' <summary>
    ''' Adds a straight segment from X1,y1 to X2,Y2. If the path's current figure is still open,
    ''' GDI+ joins it to the previous point.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipAddPathLine(ByVal Path As IntPtr, ByVal X1 As Single, ByVal y1 As Single, ByVal X2 As Single, ByVal Y2 As Single) As Integer
    End Function

    ''' <summary>
    ''' GDI+ reads Count points starting at Points, so pass the first element of a Point array
    ''' together with its length. The figure is closed automatically.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipAddPathPolygonI(ByVal Path As IntPtr, ByRef Points As Point, ByVal Count As Integer) As Integer
    End Function

    ''' <summary>
    ''' Memory from GdipAlloc must go back through GdipFree and not through a Marshal free method.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipAlloc(ByVal Size As Integer) As IntPtr
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Sub GdipFree(ByVal hmem As IntPtr)
    End Sub

    ''' <summary>
    ''' The colour is written out as packed ARGB; for example, opaque red returns &amp;HFFFF0000,
    ''' which reads as -65536 in a signed Integer.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipBitmapGetPixel(ByVal Bitmap As IntPtr, ByVal X As Integer, ByVal y As Integer, ByRef color As Integer) As Integer
    End Function

    ''' <summary>
    ''' On success, lockedBitmapData holds Scan0 and Stride for the locked rectangle.
    ''' GdipBitmapUnlockBits must receive that same BitmapData before the bitmap is drawn, drawn on
    ''' or disposed.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipBitmapLockBits(ByVal Bitmap As IntPtr, ByRef RECT As RECT, ByVal flags As Integer, ByVal PixelFormat As Integer, ByRef lockedBitmapData As BitmapData) As Integer
    End Function

    ''' <summary>
    ''' Unlocking copies any writes made through Scan0 back into the bitmap when the lock flags
    ''' included write access.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipBitmapUnlockBits(ByVal Bitmap As IntPtr, ByRef lockedBitmapData As BitmapData) As Integer
    End Function

    ''' <summary>
    ''' Each pixel costs one native call, so for large areas GdipBitmapLockBits avoids that per-call
    ''' overhead.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipBitmapSetPixel(ByVal Bitmap As IntPtr, ByVal X As Integer, ByVal y As Integer, ByVal color As Integer) As Integer
    End Function

    ''' <summary>
    ''' The area is copied into a new bitmap in the given PixelFormat; dstBitmap is a new handle
    ''' that the caller frees with GdipDisposeImage.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipCloneBitmapAreaI(ByVal X As Integer, ByVal y As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal PixelFormat As Integer, ByVal srcBitmap As IntPtr, ByRef dstBitmap As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' cloneimage is a separate handle that must be disposed on its own, independently of the
    ''' source image.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipCloneImage(ByVal image As IntPtr, ByRef cloneimage As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' The path goes as a UTF-16 string (LPWStr, which Mono marshals as such; its VBByRefStr sends
    ''' ANSI bytes whatever the CharSet). GDI+ keeps the file open until the
    ''' image is disposed, so the file cannot be overwritten or deleted before then.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Function GdipCreateBitmapFromFile(<MarshalAs(UnmanagedType.LPWStr)> ByVal FilenameW As String, ByRef Bitmap As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' The path is marshalled the same way as in GdipCreateBitmapFromFile, but GDI+ also applies
    ''' the colour profile embedded in the file.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Function GdipCreateBitmapFromFileICM(<MarshalAs(UnmanagedType.LPWStr)> ByVal FilenameW As String, ByRef Bitmap As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Takes pointers to a BITMAPINFO header and to its pixel bits, and builds a GDI+ bitmap from
    ''' them.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipCreateBitmapFromGdiDib(ByVal gdiBitmapInfo As IntPtr, ByVal gdiBitmapData As IntPtr, ByRef Bitmap As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Creates a blank bitmap of the given size that takes its resolution from the graphics handle.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipCreateBitmapFromGraphics(ByVal Width As Integer, ByVal Height As Integer, ByVal graphics As IntPtr, ByRef Bitmap As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Pass IntPtr.Zero for hpal when the HBITMAP needs no palette. The source HBITMAP stays owned
    ''' by the caller.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipCreateBitmapFromHBITMAP(ByVal hbm As IntPtr, ByVal hpal As IntPtr, ByRef Bitmap As IntPtr) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipCreateBitmapFromHICON(ByVal hicon As IntPtr, ByRef Bitmap As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' With scan0 set to IntPtr.Zero, GDI+ allocates the pixel buffer itself. With a caller buffer,
    ''' stride is the bytes per row and must be a multiple of 4; for example, width 10 at 32 bits
    ''' per pixel gives 40.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipCreateBitmapFromScan0(ByVal Width As Integer, ByVal Height As Integer, ByVal stride As Integer, ByVal PixelFormat As Integer, ByVal scan0 As IntPtr, ByRef Bitmap As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' GDI+ can keep reading from the stream after this returns, so the IStream must stay alive
    ''' until the image is disposed.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipLoadImageFromStream(ByVal Stream As System.Runtime.InteropServices.ComTypes.IStream, ByRef Bitmap As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Release the handle with GdipDisposeImageAttributes.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipCreateImageAttributes(ByRef imageattr As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' emSize is measured in the given unit, and style is a combination of FontStyle flags. Release
    ''' the font with GdipDeleteFont.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipCreateFont(ByVal fontFamily As IntPtr, ByVal emSize As Single, ByVal style As Integer, ByVal unit As Integer, ByRef createdfont As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Passing 0 for fontCollection gives GDI+ a null collection, which it reads as the installed
    ''' system fonts. The family is released with GdipDeleteFontFamily.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Function GdipCreateFontFamilyFromName(<MarshalAs(UnmanagedType.LPWStr)> ByVal name As String, ByVal fontCollection As Integer, ByRef fontFamily As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' The resulting graphics draws onto the device context, which must stay valid until
    ''' GdipDeleteGraphics is called.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipCreateFromHDC(ByVal HDC As IntPtr, ByRef graphics As IntPtr) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipCreateFromHWND(ByVal HANDLE As IntPtr, ByRef graphics As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Same as GdipCreateFromHWND, but with colour management applied to output.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipCreateFromHWNDICM(ByVal HANDLE As IntPtr, ByRef graphics As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' background is an ARGB colour used behind transparent pixels. The returned HBITMAP is a GDI
    ''' handle, so it is freed by GDI and not by GdipDisposeImage.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipCreateHBITMAPFromBitmap(ByVal Bitmap As IntPtr, ByRef hbmReturn As IntPtr, ByVal background As Integer) As Integer
    End Function

    ''' <summary>
    ''' The returned HICON is a Win32 icon handle, released with DestroyIcon.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipCreateHICONFromBitmap(ByVal Bitmap As IntPtr, ByRef hbmReturn As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' The gradient runs from color1 at Point1 to color2 at Point2, and WrapMd controls how it
    ''' repeats outside that span.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipCreateLineBrushI(ByRef Point1 As Point, ByRef Point2 As Point, ByVal color1 As Integer, ByVal color2 As Integer, ByVal WrapMd As Integer, ByRef lineGradient As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Mode picks the gradient direction within the RECTF, for example horizontal, vertical or one
    ''' of the diagonals.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipCreateLineBrushFromRect(ByRef RECT As RECTF, ByVal color1 As Integer, ByVal color2 As Integer, ByVal Mode As Integer, ByVal WrapMd As Integer, ByRef lineGradient As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' When bDeleteEmf is nonzero, disposing the metafile also deletes hEmf, so the caller must not
    ''' delete it as well.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipCreateMetafileFromEmf(ByVal hEmf As IntPtr, ByVal bDeleteEmf As Integer, ByRef metafile As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Loads an EMF or WMF file by UTF-16 path; dispose the result with GdipDisposeImage.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Function GdipCreateMetafileFromFile(<MarshalAs(UnmanagedType.LPWStr)> ByVal FilenameW As String, ByRef metafile As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' The placeable header supplies the bounds and resolution that a bare WMF handle lacks.
    ''' bDeleteWmf transfers ownership of hWmf in the same way as bDeleteEmf.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipCreateMetafileFromWmf(ByVal hWmf As IntPtr, ByVal bDeleteWmf As Integer, ByRef WmfPlaceableFileHdr As WmfPlaceableFileHeader, ByRef metafile As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' The brush shades outward from the path's centre to its boundary. Centre colour, centre
    ''' point, focus scales and surround colours are set through the GdipSetPathGradient* calls
    ''' below.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipCreatePathGradientFromPath(ByVal Path As IntPtr, ByRef polyGradient As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' color is ARGB and Width is in the given unit; the pen is released with GdipDeletePen.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipCreatePen1(ByVal color As Integer, ByVal Width As Single, ByVal unit As Integer, ByRef pen As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Builds a pen that paints its stroke with a brush.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipCreatePen2(ByVal Brush As System.IntPtr, ByVal Width As Single, ByVal unit As Integer, ByRef pen As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Solid, gradient and texture brushes are all released through GdipDeleteBrush.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipCreateSolidFill(ByVal ARGB As Integer, ByRef Brush As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' language is a Win32 LANGID. Release the format with GdipDeleteStringFormat.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipCreateStringFormat(ByVal formatAttributes As Integer, ByVal language As Short, ByRef StringFormat As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' brushmode is the fill mode: 0 gives alternate filling and 1 gives winding. It decides how
    ''' overlapping figures are filled.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipCreatePath(ByVal brushmode As Integer, ByRef Path As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' The region is built from the path's outline, so the path can be deleted afterwards without
    ''' affecting the region.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipCreateRegionPath(ByVal Path As IntPtr, ByRef region As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' WrapMd decides how the image tiles when the filled area is larger than the image.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipCreateTexture(ByVal image As IntPtr, ByVal WrapMd As Integer, ByRef texture As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Each delete and dispose call below releases the handle type made by the matching create
    ''' call. A handle must not be used after its release.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipDeleteBrush(ByVal Brush As IntPtr) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipDeleteFont(ByVal curFont As IntPtr) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipDeleteFontFamily(ByVal fontFamily As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Releasing a graphics created from an image does not release the image itself.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipDeleteGraphics(ByVal graphics As IntPtr) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipDeletePath(ByVal Path As IntPtr) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipDeletePen(ByVal pen As IntPtr) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipDeleteRegion(ByVal region As IntPtr) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipDeleteStringFormat(ByVal StringFormat As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' This releases bitmaps and metafiles alike, including the results of clone, thumbnail and
    ''' load calls.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipDisposeImage(ByVal image As IntPtr) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipDisposeImageAttributes(ByVal imageattr As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' As in GdipAddPathArc, angles are clockwise degrees, and the arc lies on the ellipse
    ''' inscribed in the integer rectangle.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipDrawArcI(ByVal graphics As IntPtr, ByVal pen As IntPtr, ByVal X As Integer, ByVal y As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal StartAngle As Single, ByVal sweepAngle As Single) As Integer
    End Function

    ''' <summary>
    ''' Draws a cubic Bezier curve: X1,y1 is the start, the next two points are control points, and
    ''' x4,y4 is the end.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipDrawBezierI(ByVal graphics As IntPtr, ByVal pen As IntPtr, ByVal X1 As Integer, ByVal y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer, ByVal X3 As Integer, ByVal Y3 As Integer, ByVal x4 As Integer, ByVal y4 As Integer) As Integer
    End Function

    ''' <summary>
    ''' Draws a cardinal spline through Count points and closes it back to the first point.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipDrawClosedCurveI(ByVal graphics As IntPtr, ByVal pen As IntPtr, ByRef Points As Point, ByVal Count As Integer) As Integer
    End Function

    ''' <summary>
    ''' Draws an open cardinal spline through Count points, read from Points onward.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipDrawCurveI(ByVal graphics As IntPtr, ByVal pen As IntPtr, ByRef Points As Point, ByVal Count As Integer) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipDrawEllipseI(ByVal graphics As IntPtr, ByVal pen As IntPtr, ByVal X As Integer, ByVal y As Integer, ByVal Width As Integer, ByVal Height As Integer) As Integer
    End Function

    ''' <summary>
    ''' Draws the image at its own size, scaled by its resolution against the graphics resolution.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipDrawImageI(ByVal graphics As IntPtr, ByVal image As IntPtr, ByVal X As Integer, ByVal y As Integer) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipDrawImageRect(ByVal graphics As IntPtr, ByVal image As IntPtr, ByVal X As Single, ByVal y As Single, ByVal Width As Single, ByVal Height As Single) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipDrawImageRectI(ByVal graphics As IntPtr, ByVal image As IntPtr, ByVal X As Integer, ByVal y As Integer, ByVal Width As Integer, ByVal Height As Integer) As Integer
    End Function

    ''' <summary>
    ''' The source rectangle is measured in srcUnit, where 2 is pixels in GDI+. imageAttributes may
    ''' be IntPtr.Zero, and the optional callback arguments default to 0, meaning none.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipDrawImageRectRectI(ByVal graphics As IntPtr, ByVal image As IntPtr, ByVal dstX As Integer, ByVal dstY As Integer, ByVal dstWidth As Integer, ByVal dstHeight As Integer, ByVal srcx As Integer, ByVal srcy As Integer, ByVal srcwidth As Integer, ByVal srcheight As Integer, ByVal srcUnit As Integer, ByVal imageAttributes As IntPtr, Optional callback As Integer = 0, Optional callbackData As Integer = 0) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipDrawLineI(ByVal graphics As IntPtr, ByVal pen As IntPtr, ByVal X1 As Integer, ByVal y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer) As Integer
    End Function

    ''' <summary>
    ''' Strokes every figure in the path with the pen.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipDrawPath(ByVal graphics As IntPtr, ByVal pen As IntPtr, ByVal Path As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Outlines the wedge formed by the arc plus the two radii back to the ellipse centre.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipDrawPie(ByVal graphics As IntPtr, ByVal pen As IntPtr, ByVal X As Single, ByVal y As Single, ByVal Width As Single, ByVal Height As Single, ByVal StartAngle As Single, ByVal sweepAngle As Single) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipDrawPolygonI(ByVal graphics As IntPtr, ByVal pen As IntPtr, ByRef Points As Point, ByVal Count As Integer) As Integer
    End Function

    ''' <summary>
    ''' Count is 3: the points map to the image's upper-left, upper-right and lower-left corners, so
    ''' a parallelogram can skew or rotate the image.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipDrawImagePoints(ByVal graphics As IntPtr, ByVal image As IntPtr, ByRef dstpoints As PointF, ByVal Count As Integer) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipDrawRectangle(ByVal graphics As IntPtr, ByVal pen As IntPtr, ByVal X As Single, ByVal y As Single, ByVal Width As Single, ByVal Height As Single) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipDrawRectangleI(ByVal graphics As IntPtr, ByVal pen As IntPtr, ByVal X As Integer, ByVal y As Integer, ByVal Width As Integer, ByVal Height As Integer) As Integer
    End Function

    ''' <summary>
    ''' Strokes Count RECTF entries read from rects onward.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipDrawRectangles(ByVal graphics As IntPtr, ByVal pen As IntPtr, ByRef rects As RECTF, ByVal Count As Integer) As Integer
    End Function

    ''' <summary>
    ''' Passing -1 as Length makes GDI+ read up to the string's terminating null. The text wraps
    ''' within layoutRect according to StringFormat.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Function GdipDrawString(ByVal graphics As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal sText As String, ByVal Length As Integer, ByVal thefont As IntPtr, ByRef layoutRect As RECTF, ByVal StringFormat As IntPtr, ByVal Brush As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' fillMD takes the same fill mode as GdipCreatePath, and tension bends the spline, where 0
    ''' gives straight segments.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipFillClosedCurve2I(ByVal graphics As IntPtr, ByVal Brush As IntPtr, ByRef Points As Point, ByVal Count As Integer, ByVal tension As Single, ByVal fillMD As Integer) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipFillEllipseI(ByVal graphics As IntPtr, ByVal Brush As IntPtr, ByVal X As Integer, ByVal y As Integer, ByVal Width As Integer, ByVal Height As Integer) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipFillPath(ByVal graphics As IntPtr, ByVal Brush As IntPtr, ByVal Path As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Fills the wedge described in GdipDrawPie.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipFillPie(ByVal graphics As IntPtr, ByVal Brush As IntPtr, ByVal X As Single, ByVal y As Single, ByVal Width As Single, ByVal Height As Single, ByVal StartAngle As Single, ByVal sweepAngle As Single) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipFillPolygonI(ByVal graphics As IntPtr, ByVal Brush As IntPtr, ByRef Points As Point, ByVal Count As Integer, ByVal fillMD As Integer) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipFillRectangle(ByVal graphics As IntPtr, ByVal Brush As IntPtr, ByVal X As Single, ByVal y As Single, ByVal Width As Single, ByVal Height As Single) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipFillRectangles(ByVal graphics As IntPtr, ByVal Brush As IntPtr, ByRef rects As RECTF, ByVal Count As Integer) As Integer
    End Function

    ''' <summary>
    ''' While the HDC is held, GDI+ drawing on this graphics is not allowed; GdipReleaseDC must be
    ''' called before any more GDI+ calls on it.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipGetDC(ByVal graphics As IntPtr, ByRef HDC As IntPtr) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipGetImageFlags(ByVal image As IntPtr, ByRef flags As Integer) As Integer
    End Function

    ''' <summary>
    ''' Returns a graphics handle that draws onto the image; release it with GdipDeleteGraphics
    ''' before disposing the image.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipGetImageGraphicsContext(ByVal image As IntPtr, ByRef graphics As IntPtr) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipGetImageHeight(ByVal image As IntPtr, ByRef Height As Integer) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipGetImageHorizontalResolution(ByVal image As IntPtr, ByRef resolution As Single) As Integer
    End Function

    ''' <summary>
    ''' Size is the palette size in bytes, which suits buffer allocation.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipGetImagePaletteSize(ByVal image As IntPtr, ByRef Size As Integer) As Integer
    End Function

    ''' <summary>
    ''' The PixelFormat enum has an Integer underlying type, so it lines up with the 32-bit native
    ''' value.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipGetImagePixelFormat(ByVal image As IntPtr, ByRef PixelFormat As System.Drawing.Imaging.PixelFormat) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipGetImageVerticalResolution(ByVal image As IntPtr, ByRef resolution As Single) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipGetImageWidth(ByVal image As IntPtr, ByRef Width As Integer) As Integer
    End Function

    ''' <summary>
    ''' thumbimage is a new image to dispose separately. A thumbnail embedded in the file may be
    ''' returned in place of a scaled copy.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipGetImageThumbnail(ByVal image As IntPtr, ByVal thumbWidth As Integer, ByVal thumbHeight As Integer, ByRef thumbimage As IntPtr, Optional callback As Integer = 0, Optional callbackData As Integer = 0) As Integer
    End Function

    ''' <summary>
    ''' Fills the whole drawing surface with the ARGB colour and ignores any clip.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipGraphicsClear(ByVal graphics As IntPtr, ByVal lColor As Integer) As Integer
    End Function

    ''' <summary>
    ''' Makes GDI+ decode the image now, so format errors show up here instead of at a later draw.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipImageForceValidation(ByVal image As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' rfType takes RotateFlipType values, and the bitmap is changed in place.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipImageRotateFlip(ByVal image As IntPtr, ByVal rfType As Integer) As Integer
    End Function

    ''' <summary>
    ''' IsStyleAvailable is set nonzero when the family supports the style.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Function GdipIsStyleAvailable(ByVal family As IntPtr, ByVal style As Integer, ByRef IsStyleAvailable As Integer) As Integer
    End Function

    ''' <summary>
    ''' Returns the layout size in boundingBox, plus how many characters fitted and how many lines
    ''' they filled within layoutRect.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Function GdipMeasureString(ByVal graphics As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal sText As String, ByVal Length As Integer, ByVal thefont As IntPtr, ByRef layoutRect As RECTF, ByVal StringFormat As IntPtr, ByRef boundingBox As RECTF, ByRef codepointsFitted As Integer, ByRef linesFilled As Integer) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipReleaseDC(ByVal graphics As IntPtr, ByVal HDC As IntPtr) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipRemovePropertyItem(ByVal image As IntPtr, ByVal propId As Integer) As Integer
    End Function

    ''' <summary>
    ''' order 0 prepends the rotation to the current world transform and 1 appends it, which changes
    ''' whether the rotation happens before or after existing translations.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipRotateWorldTransform(ByVal graphics As IntPtr, ByVal angle As Single, ByVal order As Integer) As Integer
    End Function

    ''' <summary>
    ''' CombineMd 0 replaces the current clip, while the other modes intersect it, union it and so
    ''' on.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipSetClipRegion(ByVal graphics As IntPtr, ByVal region As IntPtr, ByVal CombineMd As Integer) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipSetCompositingQuality(ByVal graphics As IntPtr, ByVal CompositingQlty As Integer) As Integer
    End Function

    ''' <summary>
    ''' The colour profile file name is passed as UTF-16.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Function GdipSetImageAttributesOutputChannelColorProfile(ByVal imageattr As IntPtr, ByVal ClrAdjType As Integer, ByVal enableFlag As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal colorProfileFilename As String) As Integer
    End Function

    ''' <summary>
    ''' Pixels whose channels lie between colorLow and colorHigh are made transparent when the image
    ''' is drawn with these attributes.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipSetImageAttributesColorKeys(ByVal imageattr As IntPtr, ByVal ClrAdjType As Integer, ByVal enableFlag As Integer, ByVal colorLow As Integer, ByVal colorHigh As Integer) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipSetImageAttributesGamma(ByVal imageattr As IntPtr, ByVal ClrAdjType As Integer, ByVal enableFlag As Integer, ByVal gamma As Single) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipSetImageAttributesOutputChannel(ByVal imageattr As IntPtr, ByVal ClrAdjstType As Integer, ByVal enableFlag As Integer, ByVal channelFlags As Integer) As Integer
    End Function

    ''' <summary>
    ''' GDI+ reads mapSize ColorMapStructure entries starting at map, each replacing one old colour
    ''' with a new one.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipSetImageAttributesRemapTable(ByVal imageattr As IntPtr, ByVal ClrAdjType As Integer, ByVal enableFlag As Integer, ByVal mapSize As Integer, ByRef map As ColorMapStructure) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipSetImagePalette(ByVal image As IntPtr, ByVal palette As IntPtr) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipSetInterpolationMode(ByVal graphics As IntPtr, ByVal interpolation As Integer) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipSetPageUnit(ByVal graphics As IntPtr, ByVal unit As Integer) As Integer
    End Function

    ''' <summary>
    ''' Sets the colour at the path gradient's centre point.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipSetPathGradientCenterColor(ByVal Brush As IntPtr, ByVal lColors As Integer) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipSetPathGradientCenterPointI(ByVal Brush As IntPtr, ByRef Points As Point) As Integer
    End Function

    ''' <summary>
    ''' The scales shrink the area around the centre that is filled solidly with the centre colour.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipSetPathGradientFocusScales(ByVal Brush As IntPtr, ByVal xScale As Single, ByVal yScale As Single) As Integer
    End Function

    ''' <summary>
    ''' Count is passed by reference because GDI+ writes back the number of surround colours it
    ''' actually applied.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipSetPathGradientSurroundColorsWithCount(ByVal Brush As IntPtr, ByRef ARGB As Integer, ByRef Count As Integer) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipSetPenEndCap(ByVal pen As IntPtr, ByVal endCap As Integer) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipSetPixelOffsetMode(ByVal graphics As IntPtr, ByVal PixOffsetMode As Integer) As Integer
    End Function

    ''' <summary>
    ''' Changes only the stored DPI; the pixel data stays the same.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipBitmapSetResolution(ByVal Bitmap As IntPtr, ByVal xdpi As Single, ByVal ydpi As Single) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipSetPropertyItem(ByVal image As IntPtr, ByRef Item As PropertyItem) As Integer
    End Function

    ''' <summary>
    ''' The smoothing mode here covers lines and shape edges; text uses GdipSetTextRenderingHint.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipSetSmoothingMode(ByVal graphics As IntPtr, ByVal SmoothingMd As Integer) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipSetStringFormatAlign(ByVal StringFormat As IntPtr, ByVal Align As Integer) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipSetStringFormatFlags(ByVal StringFormat As IntPtr, ByVal flags As Integer) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipSetStringFormatLineAlign(ByVal StringFormat As IntPtr, ByVal Align As Integer) As Integer
    End Function

    ''' <summary>
    ''' Mode takes a TextRenderingHint value from the enum above.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipSetTextRenderingHint(ByVal graphics As IntPtr, ByVal Mode As Integer) As Integer
    End Function

    ''' <summary>
    ''' Points are converted in place from srcSpace to destSpace, for Count entries starting at
    ''' Points.
    ''' </summary>
    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipTransformPoints(ByVal graphics As IntPtr, ByVal destSpace As Integer, ByVal srcSpace As Integer, ByRef Points As PointF, ByVal Count As Integer) As Integer
    End Function

    <DllImport("gdiplus.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GdipTranslateWorldTransform(ByVal graphics As IntPtr, ByVal dx As Single, ByVal dy As Single, ByVal order As Integer) As Integer
    End Function

    ''' <summary>
    ''' EntryPoint binds this name to the native GdipSaveImageToFile, and ExactSpelling stops the
    ''' runtime from also probing A or W suffixed names. clsidEncoder picks the encoder, and
    ''' encoderParams may be IntPtr.Zero.
    ''' </summary>
    <DllImport("gdiplus.dll", EntryPoint:="GdipSaveImageToFile", ExactSpelling:=True, CharSet:=CharSet.Unicode)>
    Public Function GdipSaveImageToFile2(ByVal image As IntPtr, ByVal FileName As String, ByRef clsidEncoder As Guid, ByVal encoderParams As IntPtr) As Integer
    End Function

End Module
