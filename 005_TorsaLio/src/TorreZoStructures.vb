Imports TorsaLio.Gdiplus

''' <summary>
''' The numbering has a gap: nothing uses 9, and Jbig2Img is 10. Do not loop from 0 to the member
''' count or index an array by these values. A field of this type that was never assigned reads as
''' UnknownSource (0).
''' </summary>
Friend Enum PixelSource
    UnknownSource = 0
    ByteArraySource = 1
    DibSource = 2
    GdImgPlugDibBitmap = 3
    HBitmapSource = 4
    HIconSource = 5
    FileSourceGdip = 6
    MemorySource = 7
    GdImgPlugLockedDibSource = 8
    Jbig2Img = 10
End Enum

''' <summary>
''' In a default instance both resolutions are 0 and tags is Nothing. Code that divides by a
''' resolution, or walks tags, needs to handle that state. Copying the structure shares the tags
''' array instead of duplicating it.
''' </summary>
Friend Structure BitmapProperties
    Friend HorizontalResolution As Single
    Friend VerticalResolution As Single
    Friend tags() As cGDIPPropertyItem
End Structure

''' <summary>
''' Specifies a bitmap scaling operator.
''' </summary>
Public Enum Operators
    ''' <summary>Bitwise AND</summary>
    OperatorAnd = 0
    ''' <summary>Bitwise OR</summary>
    OperatorOr = 1
    ''' <summary>Bitwise XOR</summary>
    OperatorXor = 2
    ''' <summary>Minimum</summary>
    OperatorMin = 3
    ''' <summary>Maximum</summary>
    OperatorMax = 4
    ''' <summary>Absolute</summary>
    OperatorAbs = 5
    ''' <summary>Multiply</summary>
    OperatorMultiply = 6
    ''' <summary>Divide</summary>
    OperatorDivide = 7
    ''' <summary>Add</summary>
    OperatorPlus = 8
    ''' <summary>Minus</summary>
    OperatorLess = 9
End Enum

''' <summary>
''' The default value 0 is CodecProviderUnknown, so a MultiBitmapDescriptor that is never filled in
''' reports an unknown provider rather than a real one.
''' </summary>
Friend Enum CodecProvider
    CodecProviderUnknown = 0
    CodecProviderGdiplus = 1
    CodecProviderGdimgPlug = 2
    CodecProviderJbig2Plug = 3
End Enum

''' <summary>
''' Specifies the OMR recognition method.
''' </summary>
Public Enum OMRMode As Byte
    ''' <summary>Favor quality meaning that results are as should be</summary>
    FavorQuality = 0
    ''' <summary>Favor speed meaning that results may vary slightly but the processing speed is as fast as possible</summary>
    FavorSpeed = 1
End Enum

''' <summary>
''' Dib is a raw pointer. Copying this structure copies only the pointer, never the bitmap it refers
''' to, so every copy refers to the same memory. In a default instance it is IntPtr.Zero, and
''' JpegQuality is 0.
''' </summary>
Friend Structure GdImgplugMultiTiffOutputConf
    Friend Dib As IntPtr
    Friend Compression As TiffCompression
    Friend JpegQuality As Integer
End Structure

''' <summary>
''' This holds only the GDI+ TIFF compression value. The GdImgPlug variant also carries a bitmap
''' pointer and a JPEG quality.
''' </summary>
Friend Structure GdipMultiTiffOutputConf
    Friend Compression As GdiplusGlobals.GdipTiffCompression
End Structure
''' <summary>
''' This describes a multi-frame image: one entry per frame in each array, plus the selection, loop
''' and ownership state. In a default instance every array is Nothing, every count and index is 0,
''' IsReadOnly is False and CodecProvider is CodecProviderUnknown.
''' </summary>
Friend Structure MultiBitmapDescriptor
    ''' <summary>
    ''' This count is stored apart from the per-frame arrays below, and nothing in the structure
    ''' keeps them the same length. When frames are added or removed, the arrays and this count have
    ''' to be updated together.
    ''' </summary>
    Friend BitmapCount As Int32
    ''' <summary>
    ''' Copying the descriptor copies the reference to this array, not the streams inside it. Two
    ''' copies therefore read and move through the same Stream objects.
    ''' </summary>
    Friend BitmapStreams() As IO.Stream
    Friend FrameDelay() As Int32
    Friend FrameDisposal() As Int32
    ''' <summary>
    ''' This is a jagged array: each outer element is a separate byte array and may be Nothing on
    ''' its own, even when the outer array exists.
    ''' </summary>
    Friend XmpField()() As Byte
    ''' <summary>
    ''' IdxSelectedBitmap and SelectedBitmapID are separate fields and are not derived from each
    ''' other, so updating one does not change the other.
    ''' </summary>
    Friend IdxSelectedBitmap As Int32
    Friend SelectedBitmapID As Int32
    Friend IsReadOnly As Boolean
    Friend LoopCount As Int32
    Friend UserComment As String
    Friend CodecProvider As CodecProvider
    ''' <summary>
    ''' The field is typed Object, so the compiler does not check its type. Calls made through it
    ''' are late bound, and the value may be Nothing.
    ''' </summary>
    Friend MultiBitmapHandle As Object
    ''' <summary>
    ''' Like the other arrays, this one is shared by every copy of the descriptor and is Nothing
    ''' until it is assigned.
    ''' </summary>
    Friend OwnerPage As Int32()
End Structure
