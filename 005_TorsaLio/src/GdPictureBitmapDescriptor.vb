' Holds the state of one loaded image as plain fields. It keeps native handles (DIB bitmaps,
' device context, graphics, memory) alongside the managed GDI+ bitmap. It records where the image
' came from: a file path, a byte array, a pixel source or a stream. It also carries flags for
' removing those sources, format and encryption flags, IPTC records and bookkeeping for multi-page
' TIFF, GIF and JB2 images.
Imports TorsaLio.GdImgPlugImports.modGDIPlus
Imports System.Drawing.Imaging

Friend NotInheritable Class GdPictureBitmapDescriptor
    Friend MultiPageTiffLock As Boolean
    Friend GdiPlusFlateImage As IntPtr
    Friend GdImgPlugDibBitmap As IntPtr
    Friend Jbig2Image As IntPtr
    Friend GdImgPlugLockedDibSource As IntPtr
    Friend DibSource As IntPtr
    Friend MemoryHandle As IntPtr
    Friend MultiJB2Output As IntPtr
    Friend DC As IntPtr
    Friend graphics As IntPtr
    Friend PixelSource As PixelSource
    Friend BytesSource() As Byte
    Friend Encrypted As Boolean
    Friend GdiPlusBitmap As System.Drawing.Bitmap
    Friend MultiTiffGdimgplugOutput As Boolean
    Friend GdImgplugMultiTiffOutputConf As GdImgplugMultiTiffOutputConf
    Friend GdipMultiTiffOutputConf As GdipMultiTiffOutputConf
    Friend FileSource As String
    Friend RemoveFileSource As Boolean
    Friend RemoveMemorySource As Boolean
    Friend ImageFormat As DocumentFormat
    Friend IsMultiBitmapTiff As Boolean
    Friend IsMultiBitmapGif As Boolean
    Friend IsMultiBitmapJB2 As Boolean
    Friend MultiBitmap As MultiBitmapDescriptor
    Friend IPTC() As IPTC
    Friend IPTCcount As Integer
    Friend HasEdited As Boolean

    Friend streamHandler As modgdimgplug.GdimgplugStreamHandler
    Friend backStream As System.IO.Stream
End Class
