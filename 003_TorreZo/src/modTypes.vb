''' <summary>
''' Groups value types that mirror native Windows and GDI+ structures, together with small pixel,
''' palette and nine-pixel containers. Each Structure keeps Visual Basic's default sequential
''' layout, so field order and width fix the bytes that native code sees, and reordering or widening
''' a field changes that layout. A structure that declares an array field starts with that array set
''' to Nothing. Its Initialize method must run before the array is indexed.
''' </summary>
Friend Module modTypes
    Public Structure POINTAPI
        Public X As Integer
        Public Y As Integer
    End Structure

    Public Structure Size
        Public cx As Integer
        Public cy As Integer
    End Structure

    ''' <summary>
    ''' The string fields marshal as LPTStr, so their character width follows the CharSet of the
    ''' call that passes this structure. Windows expects cbSize to hold the marshalled size, and
    ''' that size differs between 32- and 64-bit processes because of the IntPtr fields.
    ''' </summary>
    Public Structure SHELLEXECUTEINFO
        Public cbSize As Integer
        Public fMask As Integer
        Public HANDLE As IntPtr
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPTStr)> Public lpVerb As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPTStr)> Public lpFile As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPTStr)> Public lpParameters As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPTStr)> Public lpDirectory As String
        Public nShow As Integer
        Public hInstApp As IntPtr
        Public lpIDList As IntPtr
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPTStr)> Public lpClass As String
        Public hkeyClass As IntPtr
        Public dwHotKey As Integer
        Public hIcon As IntPtr
        Public hProcess As IntPtr
    End Structure

    ''' <summary>
    ''' Integer edges in the order left, top, right, bottom, matching the 16-byte Win32 RECT.
    ''' </summary>
    Public Structure RECT
        Public LeftRect As Integer
        Public Top As Integer
        Public RightRect As Integer
        Public Bottom As Integer
    End Structure

    ''' <summary>
    ''' Same edge order as RECT, with Single fields.
    ''' </summary>
    Public Structure RECTF
        Public LeftRect As Single
        Public Top As Single
        Public RightRect As Single
        Public Bottom As Single
    End Structure

    Public Structure PICTDESC_ICON
        Public cbSizeofStruct As Integer
        Public picType As Integer
        Public hicon As Integer
    End Structure

    Public Structure LOGBRUSH
        Public lbStyle As Integer
        Public lbColor As Integer
        Public lbHatch As Integer
    End Structure

    ''' <summary>
    ''' A pair of 32-bit colour values, mapping oldColor to newColor.
    ''' </summary>
    Public Structure ColorMapStructure
        Public oldColor As Integer
        Public newColor As Integer
    End Structure

    ''' <summary>
    ''' The field widths add up to 22 bytes (4 + 2 + 8 + 2 + 4 + 2). Default sequential layout
    ''' aligns Reserved to a 4-byte boundary, so the marshalled size can be larger than that sum.
    ''' </summary>
    Public Structure WmfPlaceableFileHeader
        Public Key As Integer
        Public Hmf As Short
        Public boundingBox As PWMFRect16
        Public Inch As Short
        Public Reserved As Integer
        Public CheckSum As Short
    End Structure

    ''' <summary>
    ''' Four Shorts, 8 bytes, in the order left, top, right, bottom.
    ''' </summary>
    Public Structure PWMFRect16
        Public LeftRect As Short
        Public Top As Short
        Public RightRect As Short
        Public Bottom As Short
    End Structure

    ''' <summary>
    ''' Count tells how many of the 256 Entries are in use. VBFixedArray(255) fixes indexes 0 to 255
    ''' for Visual Basic file I/O, but the array itself only exists after Initialize runs.
    ''' </summary>
    Public Structure ColorPalette
        Public flags As Imaging.PaletteFlags 'Palette flags.
        Public Count As Integer 'Number of color entries.
        <VBFixedArray(255)>
        Public Entries() As Integer 'Palette color entries.
        ''' <summary>
        ''' ReDim creates 256 zeroed entries, indexed 0 to 255. Calling it again discards any values
        ''' already stored.
        ''' </summary>
        Public Sub Initialize()
            ReDim Entries(255)
        End Sub
    End Structure

    ''' <summary>
    ''' Same shape as ColorPalette, but each entry is a four-byte ColorARGB, so an entry can be read
    ''' channel by channel.
    ''' </summary>
    Public Structure ColorPaletteARGB
        Public flags As Imaging.PaletteFlags 'Palette flags.
        Public Count As Integer 'Number of color entries.
        <VBFixedArray(255)>
        Public Entries() As ColorARGB 'Palette color entries.
        Public Sub Initialize()
            ReDim Entries(255)
        End Sub
    End Structure

    ''' <summary>
    ''' Mirrors the GDI+ lock descriptor. stride is the byte length of one row and can be negative
    ''' for bottom-up images; scan0 points at the first row.
    ''' </summary>
    Public Structure BitmapData
        Public Width As Integer
        Public Height As Integer
        Public stride As Integer
        Public PixelFormat As Imaging.PixelFormat
        Public scan0 As IntPtr
        Public Reserved As Integer
        ' libgdiplus (the GDI+ of Mono) keeps the state of a lock in these further fields of its
        ' BitmapData, written by GdipBitmapLockBits and read back by GdipBitmapUnlockBits; GDI+ on
        ' Windows ignores them.
        Private palette As IntPtr
        Private property_count As Integer
        Private [property] As IntPtr
        Private dpi_horz As Single
        Private dpi_vert As Single
        Private image_flags As Integer
        Private left As Integer
        Private top As Integer
        Private x As Integer
        Private y As Integer
        Private transparent As Integer
    End Structure

    ''' <summary>
    ''' The byte order Blue, Green, Red, Alpha matches a little-endian 32bpp ARGB pixel. For
    ''' example, &amp;HFF102030 reads as Blue &amp;H30, Green &amp;H20, Red &amp;H10, Alpha
    ''' &amp;HFF.
    ''' </summary>
    Public Structure ColorARGB
        Public Blue As Byte
        Public Green As Byte
        Public Red As Byte
        Public Alpha As Byte
    End Structure

    ''' <summary>
    ''' Holds nine ColorARGB values, indexes 0 to 8, once Initialize has run.
    ''' </summary>
    Public Structure Matrix3x3x
        ' ...0..1..2
        ' 3..4..5..6
        ' ...7..8..
        <VBFixedArray(8)>
        Public n3xPixelsMatrix() As ColorARGB
        ''' <summary>
        ''' ReDim with upper bound 8 gives nine elements.
        ''' </summary>
        Public Sub Initialize()
            ReDim n3xPixelsMatrix(8)
        End Sub
    End Structure

    ''' <summary>
    ''' Both inner matrices start with Nothing arrays, so Initialize must be called on each one
    ''' before indexing.
    ''' </summary>
    Public Structure Matrix3x3xFilter
        Public Matrix3x3xIN As Matrix3x3x
        Public Matrix3x3xOUT As Matrix3x3x
    End Structure

    ''' <summary>
    ''' Three bytes in B, G, R order with no alpha, so consecutive pixels are 3 bytes apart rather
    ''' than the 4 of ColorARGB.
    ''' </summary>
    Public Structure ColorRGB
        Public Blue As Byte
        Public Green As Byte
        Public Red As Byte
    End Structure

    ''' <summary>
    ''' Only one colour entry is declared, so any further palette entries of an indexed bitmap are
    ''' not part of this structure.
    ''' </summary>
    Public Structure BITMAPINFO
        Public bmiHeader As BITMAPINFOHEADER
        Public bmiColors As ColorARGB
    End Structure

    ''' <summary>
    ''' The field widths total 40 bytes, the value biSize conventionally carries. A positive
    ''' biHeight marks a bottom-up DIB.
    ''' </summary>
    Public Structure BITMAPINFOHEADER
        Public biSize As Integer
        Public biWidth As Integer
        Public biHeight As Integer
        Public biPlanes As Short
        Public biBitCount As Short
        Public biCompression As Integer
        Public biSizeImage As Integer
        Public biXPelsPerMeter As Integer
        Public biYPelsPerMeter As Integer
        Public biClrUsed As Integer
        Public biClrImportant As Integer
    End Structure

    ''' <summary>
    ''' Single-value wrappers of 1, 2 and 4 bytes follow.
    ''' </summary>
    Public Structure ItemByteType
        Public Value1 As Byte
    End Structure

    Public Structure ItemShortType
        Public Value1 As Short
    End Structure

    Public Structure ItemLongType
        Public Value1 As Integer
    End Structure

    ''' <summary>
    ''' Two Integers, Value1 and Value2, held together as one 8-byte value.
    ''' </summary>
    Public Structure ItemRationalType
        Public Value1 As Integer
        Public Value2 As Integer
    End Structure


    ''' <summary>
    ''' By the GDI+ convention, value points to Length bytes whose format is given by type. The
    ''' memory belongs to whoever allocated it, not to this structure.
    ''' </summary>
    Public Structure PropertyItem
        Public ID As Integer
        Public Length As Integer
        Public type As Short
        Public value As IntPtr
    End Structure

End Module
