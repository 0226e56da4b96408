''' <summary>
''' Declares fixed-layout structures for pixels, palettes, image property values and rectangles,
''' with field orders that mirror GDI+ and Win32 records. Field order and width matter more than
''' names, because each structure is meant to be read or written as raw memory.
''' </summary>
Friend Module modTypes

    ''' <summary>
    ''' The first six fields follow the GDI+ lock record, so scan0 points at the first pixel row and
    ''' stride is the byte step from one row to the next.
    ''' </summary>
    Friend Structure BitmapData
        Dim Width As Integer
        Dim Height As Integer
        Dim stride As Integer
        Dim PixelFormat As System.Drawing.Imaging.PixelFormat
        Dim scan0 As IntPtr
        Dim Reserved As Integer
        ' libgdiplus (GDI+ under Mono) fills a longer lock record than Windows GDI+: these
        ' trailing fields give it the room it writes into (as Mono's own BitmapData does).
        Dim palette As IntPtr
        Dim property_count As Integer
        Dim [property] As IntPtr
        Dim dpi_horz As Single
        Dim dpi_vert As Single
        Dim image_flags As Integer
        Dim left As Integer
        Dim top As Integer
        Dim x As Integer
        Dim y As Integer
        Dim transparent As Integer
    End Structure

    Friend Structure ColorARGB
        ''' <summary>
        ''' Blue comes first because a 32-bit pixel stored little-endian puts blue in its lowest
        ''' byte, so the four bytes read as the integer 0xAARRGGBB.
        ''' </summary>
        Dim Blue As Byte
        Dim Green As Byte
        Dim Red As Byte
        Dim Alpha As Byte
    End Structure

    Friend Structure ItemByteType
        Dim Value1 As Byte
    End Structure

    Friend Structure ItemShortType
        Dim Value1 As UShort
    End Structure

    ''' <summary>
    ''' Two signed 32-bit integers, eight bytes per item, as used by signed rational property
    ''' values.
    ''' </summary>
    Friend Structure ItemSRationalType
        Dim Value1 As Integer
        Dim Value2 As Integer
    End Structure

    Friend Structure ItemRationalType
        Dim Value1 As UInteger
        Dim Value2 As UInteger
    End Structure

    Friend Structure PICTDESC_ICON
        Dim cbSizeofStruct As Integer
        Dim picType As Integer
        Dim hicon As Integer
    End Structure

    Friend Structure PropertyItem
        Dim ID As Integer
        Dim Length As Integer
        Dim type As Short
        Dim value As IntPtr
    End Structure

    Friend Structure ColorMapStructure
        Dim oldColor As Integer
        Dim newColor As Integer
    End Structure

    Friend Structure PWMFRect16
        ''' <summary>
        ''' Four Shorts make an 8-byte rectangle with 16-bit coordinates.
        ''' </summary>
        Dim LeftRect As Short
        Dim Top As Short
        Dim RightRect As Short
        Dim Bottom As Short
    End Structure

    Friend Structure Size
        Dim cx As Integer
        Dim cy As Integer
    End Structure

    Friend Structure ColorRGB
        ''' <summary>
        ''' Three bytes in blue, green, red order, the byte order of one pixel in a 24-bit bitmap
        ''' row.
        ''' </summary>
        Dim Blue As Byte
        Dim Green As Byte
        Dim Red As Byte
    End Structure

    Friend Structure LOGBRUSH
        Dim lbStyle As Integer
        Dim lbColor As Integer
        Dim lbHatch As Integer
    End Structure

    Friend Structure POINTAPI
        Dim X As Integer
        Dim Y As Integer
    End Structure

    Friend Structure ColorPalette
        Dim flags As System.Drawing.Imaging.PaletteFlags
        Dim Count As Integer
        ''' <summary>
        ''' VBFixedArray(255) sets an upper bound of 255, giving 256 entries, but it does not
        ''' allocate anything, so Entries stays Nothing until Initialize runs.
        ''' </summary>
        <VBFixedArray(255)> Dim Entries() As Integer
        Friend Sub Initialize()
            ReDim Entries(255)
        End Sub
    End Structure

    Friend Structure ColorPaletteARGB
        Dim flags As System.Drawing.Imaging.PaletteFlags
        Dim Count As Integer
        ''' <summary>
        ''' Initialize must be called before any entry is indexed, or the access fails on a Nothing
        ''' array.
        ''' </summary>
        <VBFixedArray(255)> Dim Entries() As ColorARGB
        Friend Sub Initialize()
            ReDim Entries(255)
        End Sub
    End Structure

    Friend Structure Matrix3x3x
        ''' <summary>
        ''' Nine entries, indexes 0 to 8, one for each pixel of a 3x3 block.
        ''' </summary>
        <VBFixedArray(8)> Dim n3xPixelsMatrix() As ColorARGB
        Friend Sub Initialize()
            ReDim n3xPixelsMatrix(8)
        End Sub
    End Structure

    Friend Structure Matrix3x3xFilter
        ''' <summary>
        ''' Each inner block needs its own Initialize call before its array can be used.
        ''' </summary>
        Dim Matrix3x3xIN As Matrix3x3x
        Dim Matrix3x3xOUT As Matrix3x3x
    End Structure

    Friend Structure RECT
        Dim LeftRect As Integer
        Dim Top As Integer
        Dim RightRect As Integer
        Dim Bottom As Integer
    End Structure

    Friend Structure RECTF
        Dim LeftRect As Single
        Dim Top As Single
        Dim RightRect As Single
        Dim Bottom As Single
    End Structure


    Friend Structure BITMAPINFO
        Dim bmiHeader As BITMAPINFOHEADER
        ''' <summary>
        ''' Only one colour entry follows the header, so this structure holds a single palette slot.
        ''' </summary>
        Dim bmiColors As ColorARGB
    End Structure

    Friend Structure BITMAPINFOHEADER
        ''' <summary>
        ''' The fields add up to 40 bytes (nine Integers and two Shorts), which is the size biSize
        ''' carries under the Win32 convention.
        ''' </summary>
        Dim biSize As Integer
        Dim biWidth As Integer
        Dim biHeight As Integer
        Dim biPlanes As Short
        Dim biBitCount As Short
        Dim biCompression As Integer
        Dim biSizeImage As Integer
        Dim biXPelsPerMeter As Integer
        Dim biYPelsPerMeter As Integer
        Dim biClrUsed As Integer
        Dim biClrImportant As Integer
    End Structure

End Module
