' Declares entry points into the GDI+ flat API in gdiplus.dll so the rest of the program can
' create, draw with and release native GDI+ objects through raw IntPtr handles. Each function
' returns a GDI+ status code, where 0 means success, and hands back new objects through a ByRef
' IntPtr. Handles move between calls: a graphics handle from GdipCreateFromHDC or
' GdipGetImageGraphicsContext is passed to the Draw and Fill functions, together with pen, brush,
' path, font or image handles made by the Create functions. Each object made this way stays
' allocated until the matching Delete or Dispose function in this module is called on it.
Imports System.Runtime.InteropServices
Imports TorsaLio.Gdiplus

Namespace Gdiplus

''' <summary>
''' Friend keeps these raw declarations inside the assembly; colors are passed as packed ARGB
''' Integers, so opaque red &amp;HFFFF0000 arrives as -65536 because the alpha byte sets the sign
''' bit.
''' </summary>
Friend Module GdiPlusImports

    ''' <summary>
    ''' Angles are in degrees, measured clockwise from the positive x-axis. The arc is fitted inside
    ''' the bounding rectangle given by X, y, Width and Height.
    ''' </summary>
    Friend Declare Function GdipAddPathArc Lib "gdiplus.dll" (ByVal Path As IntPtr, ByVal X As Single, ByVal y As Single, ByVal Width As Single, ByVal Height As Single, ByVal StartAngle As Single, ByVal sweepAngle As Single) As Integer
    Friend Declare Function GdipAddPathEllipseI Lib "gdiplus.dll" (ByVal Path As IntPtr, ByVal X As Integer, ByVal y As Integer, ByVal Width As Integer, ByVal Height As Integer) As Integer
    Friend Declare Function GdipAddPathLine Lib "gdiplus.dll" (ByVal Path As IntPtr, ByVal X1 As Single, ByVal y1 As Single, ByVal X2 As Single, ByVal Y2 As Single) As Integer
    ''' <summary>
    ''' GDI+ reads Count consecutive points starting at the address of Points, so callers pass the
    ''' first element of an array. The polygon is closed automatically.
    ''' </summary>
    Friend Declare Function GdipAddPathPolygonI Lib "gdiplus.dll" (ByVal Path As IntPtr, ByRef Points As Point, ByVal Count As Integer) As Integer

    ''' <summary>
    ''' The color comes back as packed ARGB in the ByRef Integer. Calling this once per pixel is
    ''' slow compared with locking the bits.
    ''' </summary>
    Friend Declare Function GdipBitmapGetPixel Lib "gdiplus.dll" (ByVal Bitmap As IntPtr, ByVal X As Integer, ByVal y As Integer, ByRef color As Integer) As Integer
    ''' <summary>
    ''' GDI+ reads the RECT as x, y, width and height, not as right and bottom edges. flags is an
    ''' ImageLockMode value such as read, write or both. The same BitmapData must later go to
    ''' GdipBitmapUnlockBits.
    ''' </summary>
    Friend Declare Function GdipBitmapLockBits Lib "gdiplus.dll" (ByVal Bitmap As IntPtr, ByRef RECT As RECT, ByVal flags As Integer, ByVal PixelFormat As Integer, ByRef lockedBitmapData As BitmapData) As Integer
    ''' <summary>
    ''' Writes made through the locked buffer become part of the bitmap only once this call
    ''' succeeds. Until then, other operations on the bitmap are not permitted.
    ''' </summary>
    Friend Declare Function GdipBitmapUnlockBits Lib "gdiplus.dll" (ByVal Bitmap As IntPtr, ByRef lockedBitmapData As BitmapData) As Integer
    ''' <summary>
    ''' This fails on indexed pixel formats, because those formats store palette indices rather than
    ''' ARGB values.
    ''' </summary>
    Friend Declare Function GdipBitmapSetPixel Lib "gdiplus.dll" (ByVal Bitmap As IntPtr, ByVal X As Integer, ByVal y As Integer, ByVal color As Integer) As Integer
    ''' <summary>
    ''' The area must lie inside the source bitmap. The clone is a separate image that is released
    ''' with GdipDisposeImage.
    ''' </summary>
    Friend Declare Function GdipCloneBitmapAreaI Lib "gdiplus.dll" (ByVal X As Integer, ByVal y As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal PixelFormat As Integer, ByVal srcBitmap As IntPtr, ByRef dstBitmap As IntPtr) As Integer
    Friend Declare Function GdipCloneImage Lib "gdiplus.dll" (ByVal image As IntPtr, ByRef cloneimage As IntPtr) As Integer
    ''' <summary>
    ''' Declared Unicode because the flat API takes a wide-character path. GDI+ keeps the file open
    ''' and locked until the image is disposed, so the same path cannot be overwritten meanwhile.
    ''' </summary>
    Friend Declare Unicode Function GdipCreateBitmapFromFile Lib "gdiplus.dll" (<MarshalAs(UnmanagedType.LPWStr)> ByVal FilenameW As String, ByRef Bitmap As IntPtr) As Integer

    ''' <summary>
    ''' Behaves like GdipCreateBitmapFromFile, but also applies color management using the profile
    ''' embedded in the file.
    ''' </summary>
    Friend Declare Unicode Function GdipCreateBitmapFromFileICM Lib "gdiplus.dll" (<MarshalAs(UnmanagedType.LPWStr)> ByVal FilenameW As String, ByRef Bitmap As IntPtr) As Integer


    Friend Declare Function GdipCreateBitmapFromGdiDib Lib "gdiplus.dll" (ByVal gdiBitmapInfo As IntPtr, ByVal gdiBitmapData As IntPtr, ByRef Bitmap As IntPtr) As Integer
    Friend Declare Function GdipCreateBitmapFromGraphics Lib "gdiplus.dll" (ByVal Width As Integer, ByVal Height As Integer, ByVal graphics As IntPtr, ByRef Bitmap As IntPtr) As Integer

    ''' <summary>
    ''' The returned bitmap is a separate GDI+ copy. The caller still owns hbm, and an alpha channel
    ''' in the source HBITMAP is not carried over.
    ''' </summary>
    Friend Declare Function GdipCreateBitmapFromHBITMAP Lib "gdiplus.dll" (ByVal hbm As IntPtr, ByVal hpal As IntPtr, ByRef Bitmap As IntPtr) As Integer


    Friend Declare Function GdipCreateBitmapFromHICON Lib "gdiplus.dll" (ByVal hicon As IntPtr, ByRef Bitmap As IntPtr) As Integer
    ''' <summary>
    ''' When scan0 is IntPtr.Zero, GDI+ allocates the pixel memory itself. Otherwise the caller's
    ''' buffer must outlive the bitmap, and stride must be a multiple of 4.
    ''' </summary>
    Friend Declare Function GdipCreateBitmapFromScan0 Lib "gdiplus.dll" (ByVal Width As Integer, ByVal Height As Integer, ByVal stride As Integer, ByVal PixelFormat As Integer, ByVal scan0 As IntPtr, ByRef Bitmap As IntPtr) As Integer

    ''' <summary>
    ''' The stream must stay alive and unchanged for as long as the image exists, because GDI+ may
    ''' decode from it lazily.
    ''' </summary>
    Friend Declare Function GdipLoadImageFromStream Lib "gdiplus.dll" (ByVal Stream As System.Runtime.InteropServices.ComTypes.IStream, ByRef Bitmap As IntPtr) As Integer


    Friend Declare Function GdipCreateImageAttributes Lib "gdiplus.dll" (ByRef imageattr As IntPtr) As Integer

    ''' <summary>
    ''' unit is a GDI+ Unit value, where 2 is pixels and 3 is points. style combines flags such as 1
    ''' for bold and 2 for italic.
    ''' </summary>
    Friend Declare Function GdipCreateFont Lib "gdiplus.dll" (ByVal fontFamily As IntPtr, ByVal emSize As Single, ByVal style As Integer, ByVal unit As Integer, ByRef createdfont As IntPtr) As Integer
    ''' <summary>
    ''' Passing 0 for fontCollection selects the installed system fonts. The family handle is
    ''' released with GdipDeleteFontFamily and may be freed once the fonts made from it exist.
    ''' </summary>
    Friend Declare Unicode Function GdipCreateFontFamilyFromName Lib "gdiplus.dll" (<MarshalAs(UnmanagedType.LPWStr)> ByVal name As String, ByVal fontCollection As Integer, ByRef fontFamily As IntPtr) As Integer

    ''' <summary>
    ''' The graphics handle must be deleted before the device context itself is released or
    ''' destroyed.
    ''' </summary>
    Friend Declare Function GdipCreateFromHDC Lib "gdiplus.dll" (ByVal HDC As IntPtr, ByRef graphics As IntPtr) As Integer


    Friend Declare Function GdipCreateFromHWND Lib "gdiplus.dll" (ByVal HANDLE As IntPtr, ByRef graphics As IntPtr) As Integer

    Friend Declare Function GdipCreateFromHWNDICM Lib "gdiplus.dll" (ByVal HANDLE As IntPtr, ByRef graphics As IntPtr) As Integer
    ''' <summary>
    ''' background is the ARGB color blended under transparent pixels. The returned HBITMAP belongs
    ''' to the caller and is freed with the GDI DeleteObject function.
    ''' </summary>
    Friend Declare Function GdipCreateHBITMAPFromBitmap Lib "gdiplus.dll" (ByVal Bitmap As IntPtr, ByRef hbmReturn As IntPtr, ByVal background As Integer) As Integer
    ''' <summary>
    ''' The returned icon handle belongs to the caller and is freed with DestroyIcon.
    ''' </summary>
    Friend Declare Function GdipCreateHICONFromBitmap Lib "gdiplus.dll" (ByVal Bitmap As IntPtr, ByRef hbmReturn As IntPtr) As Integer
    Friend Declare Function GdipCreateLineBrushI Lib "gdiplus.dll" (ByRef Point1 As Point, ByRef Point2 As Point, ByVal color1 As Integer, ByVal color2 As Integer, ByVal WrapMd As Integer, ByRef lineGradient As IntPtr) As Integer
    ''' <summary>
    ''' Mode selects the gradient direction: 0 horizontal, 1 vertical, 2 forward diagonal and 3
    ''' backward diagonal. WrapMd sets how the gradient repeats outside the rectangle.
    ''' </summary>
    Friend Declare Function GdipCreateLineBrushFromRect Lib "gdiplus.dll" (ByRef RECT As RECTF, ByVal color1 As Integer, ByVal color2 As Integer, ByVal Mode As Integer, ByVal WrapMd As Integer, ByRef lineGradient As IntPtr) As Integer

    ''' <summary>
    ''' A nonzero bDeleteEmf hands ownership of hEmf to the metafile, which then deletes it when
    ''' disposed.
    ''' </summary>
    Friend Declare Function GdipCreateMetafileFromEmf Lib "gdiplus.dll" (ByVal hEmf As IntPtr, ByVal bDeleteEmf As Integer, ByRef metafile As IntPtr) As Integer

    Friend Declare Unicode Function GdipCreateMetafileFromFile Lib "gdiplus.dll" (<MarshalAs(UnmanagedType.LPWStr)> ByVal FilenameW As String, ByRef metafile As IntPtr) As Integer

    Friend Declare Function GdipCreateMetafileFromWmf Lib "gdiplus.dll" (ByVal hWmf As IntPtr, ByVal bDeleteWmf As Integer, ByRef WmfPlaceableFileHdr As System.Drawing.Imaging.WmfPlaceableFileHeader, ByRef metafile As IntPtr) As Integer
    ''' <summary>
    ''' The gradient takes the path's outline as its boundary. The path can be deleted separately
    ''' afterwards.
    ''' </summary>
    Friend Declare Function GdipCreatePathGradientFromPath Lib "gdiplus.dll" (ByVal Path As IntPtr, ByRef polyGradient As IntPtr) As Integer
    Friend Declare Function GdipCreatePen1 Lib "gdiplus.dll" (ByVal color As Integer, ByVal Width As Single, ByVal unit As Integer, ByRef pen As IntPtr) As Integer
    Friend Declare Function GdipCreatePen2 Lib "gdiplus.dll" (ByVal Brush As IntPtr, ByVal Width As Single, ByVal unit As Integer, ByRef pen As IntPtr) As Integer

    ''' <summary>
    ''' ARGB with an alpha byte of 0 gives a fully transparent brush.
    ''' </summary>
    Friend Declare Function GdipCreateSolidFill Lib "gdiplus.dll" (ByVal ARGB As Integer, ByRef Brush As IntPtr) As Integer

    ''' <summary>
    ''' A language of 0 is the neutral language. formatAttributes are StringFormatFlags bits.
    ''' </summary>
    Friend Declare Function GdipCreateStringFormat Lib "gdiplus.dll" (ByVal formatAttributes As Integer, ByVal language As Short, ByRef StringFormat As IntPtr) As Integer
    ''' <summary>
    ''' brushmode is the FillMode: 0 alternate (even-odd) and 1 winding.
    ''' </summary>
    Friend Declare Function GdipCreatePath Lib "gdiplus.dll" (ByVal brushmode As Integer, ByRef Path As IntPtr) As Integer

    Friend Declare Function GdipCreateRegionPath Lib "gdiplus.dll" (ByVal Path As IntPtr, ByRef region As IntPtr) As Integer

    Friend Declare Function GdipCreateTexture Lib "gdiplus.dll" (ByVal image As IntPtr, ByVal WrapMd As Integer, ByRef texture As IntPtr) As Integer

    ''' <summary>
    ''' Frees any brush kind made here: solid, line gradient, path gradient or texture.
    ''' </summary>
    Friend Declare Function GdipDeleteBrush Lib "gdiplus.dll" (ByVal Brush As IntPtr) As Integer

    Friend Declare Function GdipDeleteFont Lib "gdiplus.dll" (ByVal curFont As IntPtr) As Integer
    Friend Declare Function GdipDeleteFontFamily Lib "gdiplus.dll" (ByVal fontFamily As IntPtr) As Integer

    Friend Declare Function GdipDeleteGraphics Lib "gdiplus.dll" (ByVal graphics As IntPtr) As Integer
    Friend Declare Function GdipDeletePath Lib "gdiplus.dll" (ByVal Path As IntPtr) As Integer
    Friend Declare Function GdipDeletePen Lib "gdiplus.dll" (ByVal pen As IntPtr) As Integer

    Friend Declare Function GdipDeleteRegion Lib "gdiplus.dll" (ByVal region As IntPtr) As Integer
    Friend Declare Function GdipDeleteStringFormat Lib "gdiplus.dll" (ByVal StringFormat As IntPtr) As Integer
    ''' <summary>
    ''' Releases handles for bitmaps, metafiles, clones and thumbnails. Disposing an image loaded
    ''' from a file also lets go of that file.
    ''' </summary>
    Friend Declare Function GdipDisposeImage Lib "gdiplus.dll" (ByVal image As IntPtr) As Integer

    Friend Declare Function GdipDisposeImageAttributes Lib "gdiplus.dll" (ByVal imageattr As IntPtr) As Integer
    Friend Declare Function GdipDrawArcI Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal pen As IntPtr, ByVal X As Integer, ByVal y As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal StartAngle As Single, ByVal sweepAngle As Single) As Integer
    Friend Declare Function GdipDrawBezierI Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal pen As IntPtr, ByVal X1 As Integer, ByVal y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer, ByVal X3 As Integer, ByVal Y3 As Integer, ByVal x4 As Integer, ByVal y4 As Integer) As Integer

    Friend Declare Function GdipDrawClosedCurveI Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal pen As IntPtr, ByRef Points As Point, ByVal Count As Integer) As Integer

    Friend Declare Function GdipDrawCurveI Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal pen As IntPtr, ByRef Points As Point, ByVal Count As Integer) As Integer
    Friend Declare Function GdipDrawEllipseI Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal pen As IntPtr, ByVal X As Integer, ByVal y As Integer, ByVal Width As Integer, ByVal Height As Integer) As Integer
    Friend Declare Function GdipDrawImageI Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal image As IntPtr, ByVal X As Integer, ByVal y As Integer) As Integer


    Friend Declare Function GdipDrawImageRect Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal image As IntPtr, ByVal X As Single, ByVal y As Single, ByVal Width As Single, ByVal Height As Single) As Integer
    Friend Declare Function GdipDrawImageRectI Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal image As IntPtr, ByVal X As Integer, ByVal y As Integer, ByVal Width As Integer, ByVal Height As Integer) As Integer
    ''' <summary>
    ''' srcUnit 2 measures the source rectangle in pixels. A callback of 0 means no abort callback,
    ''' and imageAttributes may be IntPtr.Zero for no color adjustment.
    ''' </summary>
    Friend Declare Function GdipDrawImageRectRect Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal image As IntPtr, ByVal dstX As Single, ByVal dstY As Single, ByVal dstWidth As Single, ByVal dstHeight As Single, ByVal srcx As Single, ByVal srcy As Single, ByVal srcwidth As Single, ByVal srcheight As Single, ByVal srcUnit As Integer, ByVal imageAttributes As IntPtr, Optional ByVal callback As Integer = 0, Optional ByVal callbackData As Integer = 0) As Integer

    Friend Declare Function GdipDrawImageRectRectI Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal image As IntPtr, ByVal dstX As Integer, ByVal dstY As Integer, ByVal dstWidth As Integer, ByVal dstHeight As Integer, ByVal srcx As Integer, ByVal srcy As Integer, ByVal srcwidth As Integer, ByVal srcheight As Integer, ByVal srcUnit As Integer, ByVal imageAttributes As IntPtr, Optional ByVal callback As Integer = 0, Optional ByVal callbackData As Integer = 0) As Integer

    Friend Declare Function GdipDrawLineI Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal pen As IntPtr, ByVal X1 As Integer, ByVal y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer) As Integer
    Friend Declare Function GdipDrawPath Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal pen As IntPtr, ByVal Path As IntPtr) As Integer
    Friend Declare Function GdipDrawPie Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal pen As IntPtr, ByVal X As Single, ByVal y As Single, ByVal Width As Single, ByVal Height As Single, ByVal StartAngle As Single, ByVal sweepAngle As Single) As Integer
    Friend Declare Function GdipDrawPolygonI Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal pen As IntPtr, ByRef Points As Point, ByVal Count As Integer) As Integer

    ''' <summary>
    ''' GDI+ accepts a Count of 3 here: the upper-left, upper-right and lower-left corners of the
    ''' destination parallelogram.
    ''' </summary>
    Friend Declare Function GdipDrawImagePoints Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal image As IntPtr, ByRef dstpoints As PointF, ByVal Count As Integer) As Integer

    Friend Declare Function GdipDrawRectangle Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal pen As IntPtr, ByVal X As Single, ByVal y As Single, ByVal Width As Single, ByVal Height As Single) As Integer

    Friend Declare Function GdipDrawRectangleI Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal pen As IntPtr, ByVal X As Integer, ByVal y As Integer, ByVal Width As Integer, ByVal Height As Integer) As Integer
    Friend Declare Function GdipDrawRectangles Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal pen As IntPtr, ByRef rects As RECTF, ByVal Count As Integer) As Integer

    ''' <summary>
    ''' A Length of -1 tells GDI+ to read up to the terminating null. The text is laid out and
    ''' clipped according to layoutRect and StringFormat.
    ''' </summary>
    Friend Declare Unicode Function GdipDrawString Lib "gdiplus.dll" (ByVal graphics As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal sText As String, ByVal Length As Integer, ByVal thefont As IntPtr, ByRef layoutRect As RECTF, ByVal StringFormat As IntPtr, ByVal Brush As IntPtr) As Integer

    ''' <summary>
    ''' tension 0 draws straight segments between the points, while larger values bend the curve
    ''' more. fillMD uses the same FillMode values as GdipCreatePath.
    ''' </summary>
    Friend Declare Function GdipFillClosedCurve2I Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal Brush As IntPtr, ByRef Points As Point, ByVal Count As Integer, ByVal tension As Single, ByVal fillMD As Integer) As Integer

    Friend Declare Function GdipFillEllipseI Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal Brush As IntPtr, ByVal X As Integer, ByVal y As Integer, ByVal Width As Integer, ByVal Height As Integer) As Integer
    Friend Declare Function GdipFillPath Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal Brush As IntPtr, ByVal Path As IntPtr) As Integer
    Friend Declare Function GdipFillPie Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal Brush As IntPtr, ByVal X As Single, ByVal y As Single, ByVal Width As Single, ByVal Height As Single, ByVal StartAngle As Single, ByVal sweepAngle As Single) As Integer
    Friend Declare Function GdipFillPolygonI Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal Brush As IntPtr, ByRef Points As Point, ByVal Count As Integer, ByVal fillMD As Integer) As Integer
    Friend Declare Function GdipFillRectangle Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal Brush As IntPtr, ByVal X As Single, ByVal y As Single, ByVal Width As Single, ByVal Height As Single) As Integer

    Friend Declare Function GdipFillRectangles Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal Brush As IntPtr, ByRef rects As RECTF, ByVal Count As Integer) As Integer

    ''' <summary>
    ''' Between this call and GdipReleaseDC, no GDI+ drawing may be done on the same graphics.
    ''' </summary>
    Friend Declare Function GdipGetDC Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByRef HDC As IntPtr) As Integer

    ''' <summary>
    ''' The flags are ImageFlags bits; for example, bit &amp;H2 reports that the image carries
    ''' alpha.
    ''' </summary>
    Friend Declare Function GdipGetImageFlags Lib "gdiplus.dll" (ByVal image As IntPtr, ByRef flags As Integer) As Integer

    ''' <summary>
    ''' This fails for indexed pixel formats, so such images must be converted before anything is
    ''' drawn on them.
    ''' </summary>
    Friend Declare Function GdipGetImageGraphicsContext Lib "gdiplus.dll" (ByVal image As IntPtr, ByRef graphics As IntPtr) As Integer

    Friend Declare Function GdipGetImageHeight Lib "gdiplus.dll" (ByVal image As IntPtr, ByRef Height As Integer) As Integer
    Friend Declare Function GdipGetImageHorizontalResolution Lib "gdiplus.dll" (ByVal image As IntPtr, ByRef resolution As Single) As Integer
    ''' <summary>
    ''' The size is in bytes and tells the caller how large a buffer to allocate before reading the
    ''' palette.
    ''' </summary>
    Friend Declare Function GdipGetImagePaletteSize Lib "gdiplus.dll" (ByVal image As IntPtr, ByRef Size As Integer) As Integer

    ''' <summary>
    ''' The result maps straight onto System.Drawing.Imaging.PixelFormat, because that enum uses the
    ''' same numeric values as GDI+.
    ''' </summary>
    Friend Declare Function GdipGetImagePixelFormat Lib "gdiplus.dll" (ByVal image As IntPtr, ByRef PixelFormat As System.Drawing.Imaging.PixelFormat) As Integer
    Friend Declare Function GdipGetImageVerticalResolution Lib "gdiplus.dll" (ByVal image As IntPtr, ByRef resolution As Single) As Integer
    Friend Declare Function GdipGetImageWidth Lib "gdiplus.dll" (ByVal image As IntPtr, ByRef Width As Integer) As Integer
    Friend Declare Function GdipGetImageThumbnail Lib "gdiplus.dll" (ByVal image As IntPtr, ByVal thumbWidth As Integer, ByVal thumbHeight As Integer, ByRef thumbimage As IntPtr, Optional ByVal callback As Integer = 0, Optional ByVal callbackData As Integer = 0) As Integer


    Friend Declare Function GdipGraphicsClear Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal lColor As Integer) As Integer


    ''' <summary>
    ''' Forces an image that GDI+ decodes lazily to be decoded now, so decoding errors surface at
    ''' this call instead of at the first draw.
    ''' </summary>
    Friend Declare Function GdipImageForceValidation Lib "gdiplus.dll" (ByVal image As IntPtr) As Integer

    ''' <summary>
    ''' rfType is a RotateFlipType value. Quarter and three-quarter turns swap the reported width
    ''' and height.
    ''' </summary>
    Friend Declare Function GdipImageRotateFlip Lib "gdiplus.dll" (ByVal image As IntPtr, ByVal rfType As Integer) As Integer

    Friend Declare Unicode Function GdipIsStyleAvailable Lib "gdiplus.dll" (ByVal family As IntPtr, ByVal style As Integer, ByRef IsStyleAvailable As Integer) As Integer

    ''' <summary>
    ''' boundingBox receives the space the text needs inside layoutRect. codepointsFitted and
    ''' linesFilled report how much of the string fitted.
    ''' </summary>
    Friend Declare Unicode Function GdipMeasureString Lib "gdiplus.dll" (ByVal graphics As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal sText As String, ByVal Length As Integer, ByVal thefont As IntPtr, ByRef layoutRect As RECTF, ByVal StringFormat As IntPtr, ByRef boundingBox As RECTF, ByRef codepointsFitted As Integer, ByRef linesFilled As Integer) As Integer

    Friend Declare Function GdipReleaseDC Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal HDC As IntPtr) As Integer
    Friend Declare Function GdipRemovePropertyItem Lib "gdiplus.dll" (ByVal image As IntPtr, ByVal propId As Integer) As Integer


    ''' <summary>
    ''' order 0 prepends the rotation to the current world transform and 1 appends it. This changes
    ''' whether the rotation happens before or after an earlier translation.
    ''' </summary>
    Friend Declare Function GdipRotateWorldTransform Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal angle As Single, ByVal order As Integer) As Integer

    ''' <summary>
    ''' CombineMd 0 replaces the current clip and 1 intersects with it.
    ''' </summary>
    Friend Declare Function GdipSetClipRegion Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal region As IntPtr, ByVal CombineMd As Integer) As Integer

    Friend Declare Function GdipSetCompositingQuality Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal CompositingQlty As Integer) As Integer

    Friend Declare Unicode Function GdipSetImageAttributesOutputChannelColorProfile Lib "gdiplus.dll" (ByVal imageattr As IntPtr, ByVal ClrAdjType As Integer, ByVal enableFlag As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal colorProfileFilename As String) As Integer
    ''' <summary>
    ''' Pixels whose every channel lies between colorLow and colorHigh are drawn as transparent. A
    ''' zero enableFlag clears the keys instead.
    ''' </summary>
    Friend Declare Function GdipSetImageAttributesColorKeys Lib "gdiplus.dll" (ByVal imageattr As IntPtr, ByVal ClrAdjType As Integer, ByVal enableFlag As Integer, ByVal colorLow As Integer, ByVal colorHigh As Integer) As Integer

    Friend Declare Function GdipSetImageAttributesGamma Lib "gdiplus.dll" (ByVal imageattr As IntPtr, ByVal ClrAdjType As Integer, ByVal enableFlag As Integer, ByVal gamma As Single) As Integer

    Friend Declare Function GdipSetImageAttributesOutputChannel Lib "gdiplus.dll" (ByVal imageattr As IntPtr, ByVal ClrAdjstType As Integer, ByVal enableFlag As Integer, ByVal channelFlags As Integer) As Integer

    ''' <summary>
    ''' GDI+ reads mapSize color pairs, each an old color and a new color, from consecutive memory
    ''' starting at map.
    ''' </summary>
    Friend Declare Function GdipSetImageAttributesRemapTable Lib "gdiplus.dll" (ByVal imageattr As IntPtr, ByVal ClrAdjType As Integer, ByVal enableFlag As Integer, ByVal mapSize As Integer, ByRef map As ColorMapStructure) As Integer

    ''' <summary>
    ''' argb is the border color used when clamping. WrapMode decides whether sampling outside the
    ''' source tiles, mirrors or clamps.
    ''' </summary>
    Friend Declare Function GdipSetImageAttributesWrapMode Lib "gdiplus.dll" (ByVal imageAttr As IntPtr, ByVal WrapMode As Integer, ByVal argb As Integer, ByVal clamp As Integer) As Integer
    Friend Declare Function GdipSetImagePalette Lib "gdiplus.dll" (ByVal image As IntPtr, ByVal palette As IntPtr) As Integer

    ''' <summary>
    ''' Mode 7 is high-quality bicubic, the smoothest setting when images are scaled.
    ''' </summary>
    Friend Declare Function GdipSetInterpolationMode Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal interpolation As Integer) As Integer

    Friend Declare Function GdipSetPageUnit Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal unit As Integer) As Integer

    Friend Declare Function GdipSetPathGradientCenterColor Lib "gdiplus.dll" (ByVal Brush As IntPtr, ByVal lColors As Integer) As Integer

    Friend Declare Function GdipSetPathGradientCenterPointI Lib "gdiplus.dll" (ByVal Brush As IntPtr, ByRef Points As Point) As Integer

    Friend Declare Function GdipSetPathGradientFocusScales Lib "gdiplus.dll" (ByVal Brush As IntPtr, ByVal xScale As Single, ByVal yScale As Single) As Integer
    ''' <summary>
    ''' Count is passed by reference and may not exceed the number of points in the gradient's path,
    ''' otherwise GDI+ rejects the call.
    ''' </summary>
    Friend Declare Function GdipSetPathGradientSurroundColorsWithCount Lib "gdiplus.dll" (ByVal Brush As IntPtr, ByRef ARGB As Integer, ByRef Count As Integer) As Integer

    Friend Declare Function GdipSetPenEndCap Lib "gdiplus.dll" (ByVal pen As IntPtr, ByVal endCap As Integer) As Integer
    Friend Declare Function GdipSetPixelOffsetMode Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal PixOffsetMode As Integer) As Integer
    Friend Declare Function GdipBitmapSetResolution Lib "gdiplus.dll" (ByVal Bitmap As IntPtr, ByVal xdpi As Single, ByVal ydpi As Single) As Integer

    Friend Declare Unicode Function GdipSetPropertyItem Lib "gdiplus.dll" (ByVal image As IntPtr, ByRef Item As PropertyItem) As Integer
    ''' <summary>
    ''' Mode 4 turns on antialiasing for lines, curves and fill edges, but not for text.
    ''' </summary>
    Friend Declare Function GdipSetSmoothingMode Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal SmoothingMd As Integer) As Integer
    Friend Declare Function GdipSetStringFormatAlign Lib "gdiplus.dll" (ByVal StringFormat As IntPtr, ByVal Align As Integer) As Integer

    ''' <summary>
    ''' Replaces every flag on the format rather than adding to the existing ones.
    ''' </summary>
    Friend Declare Function GdipSetStringFormatFlags Lib "gdiplus.dll" (ByVal StringFormat As IntPtr, ByVal flags As Integer) As Integer
    Friend Declare Function GdipSetStringFormatLineAlign Lib "gdiplus.dll" (ByVal StringFormat As IntPtr, ByVal Align As Integer) As Integer
    ''' <summary>
    ''' Values run from 0 for the system default to 5 for ClearType with grid fitting, and 4 is
    ''' plain antialiasing.
    ''' </summary>
    Friend Declare Function GdipSetTextRenderingHint Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal Mode As Integer) As Integer

    ''' <summary>
    ''' Converts the points in place between world (0), page (1) and device (2) coordinates, using
    ''' the current transforms of the graphics.
    ''' </summary>
    Friend Declare Function GdipTransformPoints Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal destSpace As Integer, ByVal srcSpace As Integer, ByRef Points As PointF, ByVal Count As Integer) As Integer
    Friend Declare Function GdipTranslateWorldTransform Lib "gdiplus.dll" (ByVal graphics As IntPtr, ByVal dx As Single, ByVal dy As Single, ByVal order As Integer) As Integer

    ''' <summary>
    ''' The EntryPoint lets the VB name differ from the export. clsidEncoder picks the image
    ''' encoder, and IntPtr.Zero for encoderParams keeps that encoder's defaults. Saving over a file
    ''' that an image is still loaded from fails while GDI+ holds that file open.
    ''' </summary>
    <DllImport("gdiplus.dll", EntryPoint:="GdipSaveImageToFile", ExactSpelling:=True, CharSet:=CharSet.Unicode)>
    Friend Function GdipSaveImageToFile2(ByVal image As IntPtr, ByVal FileName As String, ByRef clsidEncoder As Guid, ByVal encoderParams As IntPtr) As Integer
    End Function
End Module

End Namespace
