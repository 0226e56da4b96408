Imports System.Runtime.InteropServices

Module modgdimgplug
#Region "API"

    ''' <summary>
    ''' The alias is the decorated stdcall export name, where the number after @ is the byte size of
    ''' the arguments. Here that is one 4-byte handle, so the declared parameters must keep exactly
    ''' that size or the entry point is not found.
    ''' </summary>
    Public Declare Function GDIMGPLUG_FlipVertical Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_FlipVertical@4" (ByVal dib As IntPtr) As Integer
    Public Declare Function GDIMGPLUG_FlipHorizontal Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_FlipHorizontal@4" (ByVal dib As IntPtr) As Integer
    Public Declare Function GDIMGPLUG_GetColorType Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_GetColorType@4" (ByVal dib As IntPtr) As Integer

    ''' <summary>
    ''' Private. Callers go through _GDIMGPLUG_GetFileType, which also checks the plugin version and
    ''' compares the result with the extension.
    ''' </summary>
    Private Declare Unicode Function GDIMGPLUG_GetFileTypeU Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_GetFileTypeU@8" (<MarshalAs(UnmanagedType.LPWStr)> ByVal FileName As String, Optional ByVal Size As Integer = 0) As Integer
    Public Declare Function GDIMGPLUG_GetVersionEx Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_GetVersionEx@0" () As Integer
    Public Declare Sub GDIMGPLUG_Unload Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_Unload@4" (ByVal dib As IntPtr)

    ''' <summary>
    ''' Declare Unicode passes strings as UTF-16 to the U entry points. Declares without Unicode
    ''' pass ANSI strings, so names outside the code page may not reach the plugin intact.
    ''' </summary>
    Public Declare Unicode Function GDIMGPLUG_LoadU Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_LoadU@12" (ByVal fif As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal FileName As String, Optional ByVal flags As Integer = 0) As IntPtr
    Public Declare Unicode Function GDIMGPLUG_SaveU Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_SaveU@16" (ByVal fif As Integer, ByVal dib As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal FileName As String, Optional ByVal flags As Integer = 0) As Integer

    Public Declare Function GDIMGPLUG_GetPitch Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_GetPitch@4" (ByVal dib As IntPtr) As Integer
    Public Declare Function GDIMGPLUG_GetWidth Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_GetWidth@4" (ByVal dib As IntPtr) As Integer
    Public Declare Function GDIMGPLUG_GetHeight Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_GetHeight@4" (ByVal dib As IntPtr) As Integer
    Public Declare Function GDIMGPLUG_GetBits Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_GetBits@4" (ByVal dib As IntPtr) As IntPtr
    Public Declare Function GDIMGPLUG_GetDotsPerMeterX Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_GetDotsPerMeterX@4" (ByVal dib As IntPtr) As Integer
    Public Declare Function GDIMGPLUG_GetDotsPerMeterY Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_GetDotsPerMeterY@4" (ByVal dib As IntPtr) As Integer
    Public Declare Sub GDIMGPLUG_SetDotsPerMeterX Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_SetDotsPerMeterX@8" (ByVal dib As IntPtr, ByVal res As Integer)
    Public Declare Sub GDIMGPLUG_SetDotsPerMeterY Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_SetDotsPerMeterY@8" (ByVal dib As IntPtr, ByVal res As Integer)

    Public Declare Function GDIMGPLUG_GetMetadataCount Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_GetMetadataCount@8" (ByVal Model As Integer, ByVal dib As IntPtr) As Integer
    Public Declare Function GDIMGPLUG_FindFirstMetadata Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_FindFirstMetadata@12" (ByVal Model As Integer, ByVal dib As IntPtr, ByRef Tag As IntPtr) As Integer
    Public Declare Function GDIMGPLUG_FindNextMetadata Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_FindNextMetadata@8" (ByVal mdhandle As Integer, ByRef Tag As IntPtr) As Integer
    Public Declare Function GDIMGPLUG_GetTagID Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_GetTagID@4" (ByVal Tag As IntPtr) As Integer
    Public Declare Function GDIMGPLUG_GetTagType Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_GetTagType@4" (ByVal Tag As IntPtr) As Integer
    Public Declare Function GDIMGPLUG_GetTagCount Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_GetTagCount@4" (ByVal Tag As IntPtr) As Integer
    Public Declare Function GDIMGPLUG_GetTagLength Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_GetTagLength@4" (ByVal Tag As IntPtr) As Integer
    Public Declare Function GDIMGPLUG_GetTagValue Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_GetTagValue@4" (ByVal Tag As IntPtr) As IntPtr

    Public Declare Sub GDIMGPLUG_FindCloseMetadata Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_FindCloseMetadata@4" (ByVal mdhandle As Integer)

    Public Declare Function GDIMGPLUG_GetInfo Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_GetInfo@4" (ByVal dib As IntPtr) As Integer
    Public Declare Function GDIMGPLUG_GetColorsUsed Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_GetColorsUsed@4" (ByVal dib As IntPtr) As Integer
    ''' <summary>
    ''' The declared name has no U, but the aliased export is the Unicode variant, matching the
    ''' Unicode modifier.
    ''' </summary>
    Private Declare Unicode Function GDIMGPLUG_GetFIFFromFilename Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_GetFIFFromFilenameU@4" (<MarshalAs(UnmanagedType.LPWStr)> ByVal FileName As String) As Integer

    Public Declare Function GDIMGPLUG_ZLibCompress2 Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_ZLibCompress2@16" (ByVal Target As IntPtr, ByVal target_size As Integer, ByVal Source As IntPtr, ByVal source_size As Integer) As Integer
    Public Declare Function GDIMGPLUG_CompressCCITT4 Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_CompressCCITT4@20" (ByVal source As IntPtr, ByVal target As IntPtr, ByVal imwidth As Integer, ByVal imheight As Integer, ByVal imstride As Integer) As Integer
    Public Declare Function GDIMGPLUG_GetBPP Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_GetBPP@4" (ByVal dib As IntPtr) As Integer

    Public Declare Function GDIMGPLUG_ConvertTo24Bits Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_ConvertTo24Bits@4" (ByVal dib As IntPtr) As IntPtr
    Public Declare Function GDIMGPLUG_ConvertTo32Bits Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_ConvertTo32Bits@4" (ByVal dib As IntPtr) As IntPtr
    Public Declare Function GDIMGPLUG_ConvertFromRawBits Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_ConvertFromRawBits@36" (ByVal Bits As IntPtr, ByVal Width As Integer, ByVal Height As Integer, ByVal pitch As Integer, ByVal bpp As Integer, ByVal red_mask As Integer, ByVal green_mask As Integer, ByVal blue_mask As Integer, Optional ByVal topdown As Integer = 0) As IntPtr

    Public Declare Function GDIMGPLUG_GetImageType Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_GetImageType@4" (ByVal dib As IntPtr) As Integer
    Public Declare Function GDIMGPLUG_ConvertToType Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_ConvertToType@12" (ByVal src As IntPtr, ByVal dst_type As Integer, Optional ByVal scale_linear As Integer = 1) As IntPtr

    ''' <summary>
    ''' Declared without Unicode, so the file name is passed as an ANSI string.
    ''' </summary>
    Public Declare Function GDIMGPLUG_OpenMultiBitmap Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_OpenMultiBitmap@24" (ByVal fif As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal FileName As String, ByVal create_new As Integer, ByVal read_only As Integer, Optional ByVal keep_cache_in_memory As Integer = 0, Optional ByVal flags As Integer = 0) As IntPtr
    ''' <summary>
    ''' Takes a handle from GDIMGPLUG_OpenFileU instead of a name. That handle must stay open for as
    ''' long as the multi-page bitmap is in use.
    ''' </summary>
    Public Declare Function GDIMGPLUG_OpenMultiBitmapU Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_OpenMultiBitmapU@12" (ByVal fif As Integer, ByVal flags As Integer, ByVal FileHandle As IntPtr) As IntPtr

    Public Declare Unicode Function GDIMGPLUG_OpenFileU Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_OpenFileU@4" (<MarshalAs(UnmanagedType.LPWStr)> ByVal FileName As String) As IntPtr
    Public Declare Sub GDIMGPLUG_CloseFileHandle Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_CloseFileHandle@4" (ByVal handle As IntPtr)
    Public Declare Function GDIMGPLUG_CloseMultiBitmap Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_CloseMultiBitmap@8" (ByVal Bitmap As IntPtr, Optional ByVal flags As Integer = 0) As Integer
    Public Declare Function GDIMGPLUG_GetPageCount Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_GetPageCount@4" (ByVal Bitmap As IntPtr) As Integer
    Public Declare Sub GDIMGPLUG_AppendPage Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_AppendPage@8" (ByVal Bitmap As IntPtr, ByVal Data As IntPtr)
    Public Declare Function GDIMGPLUG_LockPage Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_LockPage@8" (ByVal Bitmap As IntPtr, ByVal Page As Integer) As IntPtr
    Public Declare Sub GDIMGPLUG_UnlockPage Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_UnlockPage@12" (ByVal Bitmap As IntPtr, ByVal hPagedib As IntPtr, ByVal Changed As Integer)
    Public Declare Function GDIMGPLUG_ConvertToRGBF Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_ConvertToRGBF@4" (ByVal dib As IntPtr) As IntPtr

    Public Declare Function GDIMGPLUG_CreateTag Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_CreateTag@0" () As Integer
    Public Declare Function GDIMGPLUG_SetTagID Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_SetTagID@8" (ByVal Tag As Integer, ByVal TagID As Integer) As Integer
    Public Declare Function GDIMGPLUG_SetTagLength Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_SetTagLength@8" (ByVal Tag As Integer, ByVal TagLength As Integer) As Integer
    Public Declare Function GDIMGPLUG_SetTagType Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_SetTagType@8" (ByVal Tag As Integer, ByVal TagType As Integer) As Integer
    Public Declare Function GDIMGPLUG_SetTagKey Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_SetTagKey@8" (ByVal Tag As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal Key As String) As Integer
    Public Declare Function GDIMGPLUG_SetTagValue Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_SetTagValue@8" (ByVal Tag As Integer, ByVal lpVoidPtr As IntPtr) As Integer
    Public Declare Function GDIMGPLUG_SetMetadata Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_SetMetadata@16" (ByVal Model As Integer, ByVal dib As IntPtr, <MarshalAs(UnmanagedType.LPStr)> ByVal Key As String, ByVal Tag As Integer) As Integer
    Public Declare Sub GDIMGPLUG_DeleteTag Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_DeleteTag@4" (ByVal Tag As Integer)
    Public Declare Function GDIMGPLUG_GetTagKey Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_GetTagKey@4" (ByVal Tag As Integer) As Integer
    Public Declare Function GDIMGPLUG_SetTagCount Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_SetTagCount@8" (ByVal Tag As Integer, ByVal TagCount As Integer) As Integer

    Public Declare Function GDIMGPLUG_GetICCProfile Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_GetICCProfile@4" (ByVal dib As IntPtr) As Integer
    Public Declare Sub GDIMGPLUG_DestroyICCProfile Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_DestroyICCProfile@4" (ByVal dib As IntPtr)
    Public Declare Function GDIMGPLUG_CreateICCProfileFromFile Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_CreateICCProfileFromFile@8" (ByVal dib As IntPtr, <MarshalAs(UnmanagedType.LPStr)> ByVal sFilePath As String) As Integer

    Public Declare Function GDIMGPLUG_Invert Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_Invert@4" (ByVal dib As IntPtr) As Integer

    Public Declare Function GDIMGPLUG_GetPhotoMetric Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_GetPhotoMetric@4" (ByVal dib As IntPtr) As Integer
    Public Declare Function GDIMGPLUG_GetTransparencyCount Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_GetTransparencyCount@4" (ByVal dib As IntPtr) As Integer
    Public Declare Function GDIMGPLUG_IsTransparent Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_IsTransparent@4" (ByVal dib As IntPtr) As Integer
    Public Declare Function GDIMGPLUG_GetPalette Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_GetPalette@4" (ByVal dib As IntPtr) As IntPtr
    ''' <summary>
    ''' 20 bytes is the 4-byte handle plus 8 for each Double. This only adds up while IntPtr is 4
    ''' bytes, so these declarations bind only in a 32-bit process.
    ''' </summary>
    Public Declare Function GDIMGPLUG_TmoDrago03 Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_TmoDrago03@20" (ByVal src As IntPtr, Optional ByVal gamma As Double = 2.2, Optional ByVal exposure As Double = 0) As IntPtr
    Public Declare Function GDIMGPLUG_TmoReinhard05 Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_TmoReinhard05@20" (ByVal src As IntPtr, Optional ByVal intensity As Double = 0, Optional ByVal contrast As Double = 0) As IntPtr
    Public Declare Sub GDIMGPLUG_SetTiffJpegCompression Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_SetTiffJpegCompression@4" (ByVal nLevel As Integer)

    Public Declare Function GDIMGPLUG_ConvertToGreyscale Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_ConvertToGreyscale@4" (ByVal dib As IntPtr) As IntPtr

    Public Declare Function GDIMGPLUG_SetTransparentIndex Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_SetTransparentIndex@8" (ByVal dib As IntPtr, ByVal Index As Integer) As Integer


    Public Declare Sub GDIMGPLUG_WriteFrameDelay Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_WriteFrameDelay@8" (ByVal dib As IntPtr, ByVal nDelay As Integer)
    Public Declare Sub GDIMGPLUG_WriteFrameDisposal Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_WriteFrameDisposal@8" (ByVal dib As IntPtr, ByVal nFrameDisposal As Byte)
    Public Declare Sub GDIMGPLUG_WriteLoopCount Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_WriteLoopCount@8" (ByVal dib As IntPtr, ByVal nLoop As Integer)

    ''' <summary>
    ''' The plugin calls this back with the C calling convention. Dropping the attribute would make
    ''' the delegate use stdcall and unbalance the stack on each message.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)> _
    Private Delegate Sub GDIMGPLUG_CALLBACK(ByVal param As Integer, ByVal Msg As IntPtr)
    Private Declare Sub GDIMGPLUG_SetOutputMessage Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_SetOutputMessageEx@4" (ByVal omf As GDIMGPLUG_CALLBACK)
    Private GDIMGPLUG_MSG_CALLBACK As GDIMGPLUG_CALLBACK = New GDIMGPLUG_CALLBACK(AddressOf CALLBACK_FUNCTION)

    Public Declare Unicode Function GDIMGPLUG_JPEGTransformU Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_JPEGTransformU@16" (<MarshalAs(UnmanagedType.LPWStr)> ByVal FileName As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal FileDest As String, ByVal operation As Integer, ByVal perfect As Integer) As Integer
    Public Declare Unicode Function GDIMGPLUG_JPEGCropU Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_JPEGCropU@24" (<MarshalAs(UnmanagedType.LPWStr)> ByVal FileName As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal FileDest As String, ByVal Left As Integer, ByVal Top As Integer, ByVal Right As Integer, ByVal Bottom As Integer) As Integer

    Public Declare Function GDIMGPLUG_HasICCProfile Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_HasICCProfile@4" (ByVal dib As IntPtr) As Integer
    Public Declare Function GDIMGPLUG_GetICCProfileLength Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_GetICCProfileLength@4" (ByVal dib As IntPtr) As Integer
    Public Declare Function GDIMGPLUG_GetICCProfileData Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_GetICCProfileData@4" (ByVal dib As IntPtr) As IntPtr
    ''' <summary>
    ''' The result is a flag set; test bits such as FIICC_COLOR_IS_CMYK with And rather than
    ''' equality.
    ''' </summary>
    Public Declare Function GDIMGPLUG_GetICCProfileFlags Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_GetICCProfileFlags@4" (ByVal dib As IntPtr) As GDIMGPLUG_ICCFlags
#End Region

#Region "Constants"
    ''' <summary>
    ''' Lowest value GDIMGPLUG_GetVersionEx may return. Anything lower makes EnableGdImgPlug throw.
    ''' </summary>
    Private Const GDIMGPLUG_VERSION As Double = 17026
    ''' <summary>
    ''' Set to True only once, by EnableGdImgPlug, and never reset. While it is False, every public
    ''' entry point makes the native version check again.
    ''' </summary>
    Private GDIMGPLUG_ENABLED As Boolean = False
    ''' <summary>
    ''' Used only in error messages. Every Declare names the library with its own literal, so a
    ''' rename must change all of them as well as this constant.
    ''' </summary>
    Private Const PLUGIN_FILE As String = "TorreZo.NET.image.gdimgplug.dll"

    ''' <summary>
    ''' Save and load flags reuse the same bits across formats, for example TIFF_CMYK and
    ''' BMP_SAVE_RLE are both 1. A flag must be paired with its own format.
    ''' </summary>
    Public Const BMP_DEFAULT = 0
    Public Const BMP_SAVE_RLE = 1
    Public Const CUT_DEFAULT = 0
    Public Const DDS_DEFAULT = 0
    Public Const EXR_DEFAULT = 0
    Public Const EXR_FLOAT = &H1          ' save data as float instead of as half (not recommended)
    Public Const EXR_NONE = &H2           ' save with no compression
    Public Const EXR_ZIP = &H4            ' save with zlib compression, in blocks of 16 scan lines
    Public Const EXR_PIZ = &H8            ' save with piz-based wavelet compression
    Public Const EXR_PXR24 = &H10         ' save with lossy 24-bit float compression
    Public Const EXR_B44 = &H20           ' save with lossy 44% float compression - resulting image has 3/5 of original size
    Public Const EXR_LC = &H40            ' save images with one luminance and two chroma channels, rather than as RGB use about 50% of the storage required for RGB
    Public Const FAXG3_DEFAULT = 0
    Public Const GIF_DEFAULT = 0
    Public Const GIF_LOAD256 = 1          ' Load the image as a 256 color image with ununsed palette entries, if it's 16 or 2 color
    Public Const GIF_PLAYBACK = 2         ' 'Play' the GIF to generate each frame (as 32bpp) instead of returning raw frame data when loading
    Public Const HDR_DEFAULT = 0
    Public Const ICO_DEFAULT = 0
    Public Const ICO_MAKEALPHA = 1        ' convert to 32bpp and create an alpha channel from the AND-mask when loading
    Public Const IFF_DEFAULT = 0
    Public Const J2K_DEFAULT = 0
    Public Const JP2_DEFAULT = 0
    Public Const JPEG_DEFAULT = 0
    Public Const JPEG_FAST = &H1          ' load the file as fast as possible, sacrificing some quality
    Public Const JPEG_ACCURATE = &H2      ' load the file with the best quality, sacrificing some speed
    Public Const JPEG_CMYK = &H4          ' load separated CMYK "as is" (use | to combine with other load flags)

    ' save flags
    Public Const JPEG_QUALITYSUPERB = &H80             ' save with superb quality (100:1)
    Public Const JPEG_QUALITYGOOD = &H100              ' save with good quality (75:1)
    Public Const JPEG_QUALITYNORMAL = &H200            ' save with normal quality (50:1)
    Public Const JPEG_QUALITYAVERAGE = &H400           ' save with average quality (25:1)
    Public Const JPEG_QUALITYBAD = &H800               ' save with bad quality (10:1)
    Public Const JPEG_PROGRESSIVE = &H2000             ' save as a progressive-scan JPEG (use | to combine with other save flags)

    Public Const KOALA_DEFAULT = 0
    Public Const LBM_DEFAULT = 0
    Public Const MNG_DEFAULT = 0
    Public Const PCD_DEFAULT = 0
    Public Const PCD_BASE = 1             ' load the bitmap sized 768 x 512
    Public Const PCD_BASEDIV4 = 2         ' load the bitmap sized 384 x 256
    Public Const PCD_BASEDIV16 = 3        ' load the bitmap sized 192 x 128
    Public Const PCX_DEFAULT = 0
    Public Const PNG_DEFAULT = 0
    Public Const PNG_IGNOREGAMMA = 1      ' avoid gamma correction
    Public Const PNM_DEFAULT = 0
    ''' <summary>
    ''' PNM_SAVE_RAW is 0, so raw output is what the writer produces whenever the ASCII bit is
    ''' absent.
    ''' </summary>
    Public Const PNM_SAVE_RAW = 0       ' If set the writer saves in RAW format (i.e. P4, P5 or P6)
    Public Const PNM_SAVE_ASCII = 1     ' If set the writer saves in ASCII format (i.e. P1, P2 or P3)
    Public Const PSD_DEFAULT = 0
    Public Const RAS_DEFAULT = 0
    Public Const SGI_DEFAULT = 0
    Public Const TARGA_DEFAULT = 0
    Public Const TARGA_LOAD_RGB888 = 1    ' Convert RGB555 to RGB888
    Public Const TIFF_DEFAULT = 0
    Public Const TIFF_CMYK = &H1          ' reads/stores tags for separated CMYK use | to combine with compression flags
    Public Const TIFF_PACKBITS = &H100    ' save using PACKBITS compression
    Public Const TIFF_DEFLATE = &H200     ' save using DEFLATE compression (a.k.a. ZLIB compression)
    Public Const TIFF_ADOBE_DEFLATE = &H400     ' save using ADOBE DEFLATE compression
    Public Const TIFF_NONE = &H800        ' save without any compression
    Public Const TIFF_CCITTFAX3 = &H1000  ' save using CCITT Group 3 fax encoding
    Public Const TIFF_CCITTFAX4 = &H2000  ' save using CCITT Group 4 fax encoding
    Public Const TIFF_LZW = &H4000        ' save using LZW compression
    ''' <summary>
    ''' As an Integer this hex literal is -32768, with every bit from 15 upward set.
    ''' </summary>
    Public Const TIFF_JPEG = &HFFFF8000   ' save using JPEG compression
    Public Const WBMP_DEFAULT = 0
    Public Const XBM_DEFAULT = 0
    Public Const XPM_DEFAULT = 0

#End Region

#Region "Enums"

    Public Enum GDIMGPLUG_COLOR_TYPE
        FIC_MINISWHITE = 0   ' min value is white
        FIC_MINISBLACK = 1   ' min value is black
        FIC_RGB = 2   ' RGB color model
        FIC_PALETTE = 3   ' color map indexed
        FIC_RGBALPHA = 4   ' RGB color model with alpha channel
        FIC_CMYK = 5   ' CMYK color model
    End Enum

    ''' <summary>
    ''' Passed to the plugin as plain integers, so the values must match the plugin's numbering. -1
    ''' is the value the loader and the file-type check test for.
    ''' </summary>
    Public Enum GDIMGPLUG_FORMAT
        FIF_UNKNOWN = -1
        FIF_BMP = 0
        FIF_ICO = 1
        FIF_JPEG = 2
        FIF_JNG = 3
        FIF_KOALA = 4
        FIF_LBM = 5
        ''' <summary>
        ''' Alias of FIF_LBM, not a separate format. A Select Case cannot tell the two apart.
        ''' </summary>
        FIF_IFF = FIF_LBM
        FIF_MNG = 6
        FIF_PBM = 7
        FIF_PBMRAW = 8
        FIF_PCD = 9
        FIF_PCX = 10
        FIF_PGM = 11
        FIF_PGMRAW = 12
        FIF_PNG = 13
        FIF_PPM = 14
        FIF_PPMRAW = 15
        FIF_RAS = 16
        FIF_TARGA = 17
        FIF_TIFF = 18
        FIF_WBMP = 19
        FIF_PSD = 20
        FIF_CUT = 21
        FIF_XBM = 22
        FIF_XPM = 23
        FIF_DDS = 24
        FIF_GIF = 25
        FIF_HDR = 26
        FIF_FAXG3 = 27
        FIF_SGI = 28
        FIF_EXR = 29
        FIF_J2K = 30
        FIF_JP2 = 31
        FIF_PFM = 32
        FIF_PICT = 33
        FIF_RAW = 34
        FIF_JBIG = 35
    End Enum

    Public Enum GDIMGPLUG_MDMODEL
        FIMD_NODATA = -1
        FIMD_COMMENTS = 0
        FIMD_EXIF_MAIN = 1
        FIMD_EXIF_EXIF = 2
        FIMD_EXIF_GPS = 3
        FIMD_EXIF_MAKERNOTE = 4
        FIMD_EXIF_INTEROP = 5
        FIMD_IPTC = 6
        FIMD_XMP = 7
        FIMD_GEOTIFF = 8
        FIMD_ANIMATION = 9
        FIMD_CUSTOM = 10                      'Experimental
    End Enum

    Public Enum GDIMGPLUG_MDTYPE
        FIDT_NOTYPE = 0        'placeholder
        FIDT_BYTE = 1     '8-bit unsigned integer
        FIDT_ASCII = 2     '8-bit bytes w/ last byte null
        FIDT_SHORT = 3     '16-bit unsigned integer
        FIDT_LONG = 4     '32-bit unsigned integer
        FIDT_RATIONAL = 5     '64-bit unsigned fraction
        FIDT_SBYTE = 6     '8-bit signed integer
        FIDT_UNDEFINED = 7 '8-bit untyped data
        FIDT_SSHORT = 8     '16-bit signed integer
        FIDT_SLONG = 9     '32-bit signed integer
        FIDT_SRATIONAL = 10    ' 64-bit signed fraction
        FIDT_FLOAT = 11    ' 32-bit IEEE floating point
        FIDT_DOUBLE = 12    ' 64-bit IEEE floating point
        FIDT_IFD = 13    ' 32-bit unsigned integer (offset)
        FIDT_PALETTE = 14    ' 32-bit RGBQUAD
    End Enum

    ''' <summary>
    ''' Several members share a value across formats, for example FILO_GIF_LOAD256, FILO_JPEG_FAST
    ''' and FISO_TIFF_CMYK are all 1. A value only has meaning together with the format it is passed
    ''' with.
    ''' </summary>
    Public Enum GDIMGPLUG_LOAD_OPTIONS

        FILO_LOAD_DEFAULT = 0            ' load the default options from the current format plugin

        FILO_GIF_DEFAULT = 0            ' Load the GIF file as a 8-bit palletized Bitmap
        FILO_GIF_LOAD256 = 1            ' Load the image as a 256 color image with ununsed palette entries, if it's 16 or 2 color
        FILO_GIF_PLAYBACK = 2           ' 'Play' the GIF to generate each frame (as 32bpp) instead of returning raw frame data when loading

        FILO_ICO_DEFAULT = 0            ' If more than one icon in file, entire file is loaded as a multi-page FIBITMAP
        FILO_ICO_MAKEALPHA = 1          ' If more than one icon in file, convert to 32bpp and makes the alpha channel, entire file is loaded as a multi-page FIBITMAP

        FILO_JPEG_DEFAULT = 0            ' load the file as good as can be, and not worry about perfect progressive scan? (fastest)
        FILO_JPEG_FAST = 1            ' load the file as fast as possible, sacrificing some quality
        FILO_JPEG_ACCURATE = 2            ' load the file with the best quality, sacrificing some speed
        FILO_JPEG_CMYK = 4            ' load separated CMYK "as is" (use | to combine with other load flags)

        FILO_PCD_DEFAULT = 0            ' Load the bitmap sized 768 x 512
        FILO_PCD_BASE = 1            ' Load the bitmap sized 768 x 512
        FILO_PCD_BASEDIV4 = 2            ' Load the bitmap sized 384 x 256
        FILO_PCD_BASEDIV16 = 3            ' Load the bitmap sized 192 x 128

        FILO_PNG_DEFAULT = 0            ' Load as 32-bit
        FILO_PNG_IGNOREGAMMA = 1            ' Avoid gamma correction

        FILO_TARGA_DEFAULT = 0
        FILO_TARGA_LOAD_RGB888 = 1            ' If set the loader converts RGB555 and ARGB8888 -> RGB888.

        FISO_TIFF_DEFAULT = 0            ' Loads the image as-is
        FISO_TIFF_CMYK = 1            ' Reads tags for separated CMYK

    End Enum

    Public Enum GDIMGPLUG_ICCFlags
        FIICC_DEFAULT = &H0
        FIICC_COLOR_IS_CMYK = &H1
    End Enum

    Public Enum GDIMGPLUG_SAVE_OPTIONS

        FISO_SAVE_DEFAULT = 0

        FISO_BMP_DEFAULT = 0            ' Save uncompressed
        FISO_BMP_SAVE_RLE = 1            ' Save with run length encoding

        FISO_EXR_DEFAULT = 0
        FISO_EXR_FLOAT = &H1         ' save data as float instead of as half (not recommended)
        FISO_EXR_NONE = &H2         ' save with no compression
        FISO_EXR_ZIP = &H4         ' save with zlib compression, in blocks of 16 scan lines
        FISO_EXR_PIZ = &H8         ' save with piz-based wavelet compression
        FISO_EXR_PXR24 = &H10        ' save with lossy 24-bit float compression
        FISO_EXR_B44 = &H20        ' save with lossy 44% float compression - resulting image has 3/5 of original size
        FISO_EXR_LC = &H40        ' save images with one luminance and two chroma channels, rather than as RGB use about 50% of the storage required for RGB

        FISO_JPEG_DEFAULT = 0            ' Save with good quality (75:1)

        FISO_JPEG_QUALITYSUPERB = &H80           ' Save with superb quality (100:1)
        FISO_JPEG_QUALITYGOOD = &H100            ' Save with good quality (75:1)
        FISO_JPEG_QUALITYNORMAL = &H200            ' Save with normal quality (50:1)
        FISO_JPEG_QUALITYAVERAGE = &H400            ' Save with average quality (25:1)
        FISO_JPEG_QUALITYBAD = &H800            ' Save with bad quality (10:1)
        FISO_JPEG_PROGRESSIVE = &H2000           ' Save as a progressive-scan JPEG

        FISO_PNM_DEFAULT = 0            ' If set the writer saves in RAW format (i.e. P4, P5 or P6)
        FISO_PNM_SAVE_RAW = 0            ' If set the writer saves in RAW format (i.e. P4, P5 or P6)
        FISO_PNM_SAVE_ASCII = 1            ' If set the writer saves in ASCII format (i.e. P1, P2 or P3)

        FISO_TIFF_DEFAULT = 0              ' Loads the image as-is
        FISO_TIFF_CMYK = 1            ' Reads tags for separated CMYK
        FISO_TIFF_PACKBITS = &H100         ' Save using PACKBITS compression
        FISO_TIFF_DEFLATE = &H200         ' Save using DEFLATE compression
        FISO_TIFF_ADOBE_DEFLATE = &H400         ' Save using ADOBE DEFLATE compression
        FISO_TIFF_NONE = &H800         ' Save without any compression
        FISO_TIFF_CCITTFAX3 = &H1000        ' Save using CCITT Group 3 fax encoding
        FISO_TIFF_CCITTFAX4 = &H2000        ' Save using CCITT Group 4 fax encoding
        FISO_TIFF_LZW = &H4000        ' Save using LZW compression
        FISO_TIFF_JPEG = &HFFFF8000        ' Save using JPEG compression

    End Enum

    ''' <summary>
    ''' No explicit values, so FITMO_DRAGO03 is 0 and FITMO_REINHARD05 is 1.
    ''' </summary>
    Public Enum GDIMGPLUG_TMO
        FITMO_DRAGO03
        FITMO_REINHARD05
    End Enum

    Public Enum GDIMGPLUG_TYPE
        FIT_UNKNOWN = 0      ' unknown type
        FIT_BITMAP = 1      ' standard image       : 1, 4, 8, 16, 24, 32 bpp
        FIT_UINT16 = 2      ' array of unsigned short  : unsigned 16-bit
        FIT_INT16 = 3      ' array of short     : signed 16-bit
        FIT_UINT32 = 4      ' array of unsigned long   : unsigned 32-bit
        FIT_INT32 = 5      ' array of long    : signed 32-bit
        FIT_FLOAT = 6      ' array of float    : 32-bit IEEE floating point
        FIT_DOUBLE = 7      ' array of double    : 64-bit IEEE floating point
        FIT_COMPLEX = 8      ' array of FICOMPLEX   : 2 x 64-bit IEEE floating point
        FIT_RGB16 = 9      ' 48-bit RGB image     : 3 x 16-bit
        FIT_RGBA16 = 10     ' 64-bit RGBA image    : 4 x 16-bit
        FIT_RGBF = 11     ' 96-bit RGB float image   : 3 x 32-bit IEEE floating point
        FIT_RGBAF = 12     ' 128-bit RGBA float image : 4 x 32-bit IEEE floating point
    End Enum

#End Region

#Region "Structures"
    ''' <summary>
    ''' Sequential layout keeps the fields in declared order, which any code mapping this structure
    ''' onto plugin memory relies on.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure FITAG
        Dim Key As Integer
        Dim Description As Integer
        Dim ID As Short
        Dim type As Short
        Dim Count As Integer
        Dim Length As Integer
        Dim value As Integer
    End Structure

    Public Structure GDIMGPLUG_TAG
        Dim Model As GDIMGPLUG_MDMODEL
        Dim TagPtr As Integer
        Dim Key As String
        Dim Description As String
        Dim ID As Integer
        Dim type As GDIMGPLUG_MDTYPE
        Dim Count As Integer
        Dim Length As Integer
        Dim StringValue As String
        Dim palette() As modTypes.ColorARGB
        Dim RationalValue() As FIRATIONAL
        Dim value As Object
    End Structure

    Public Structure FIRATIONAL
        Dim Numerator As Object
        Dim Denominator As Object
    End Structure
#End Region

    ''' <summary>
    ''' Shows each plugin message in a modal box. It is only hooked up when DEBUG is set.
    ''' </summary>
    Public Sub CALLBACK_FUNCTION(ByVal Param As Integer, ByVal Msg As IntPtr)
        MsgBox(PtrToStr(Msg))
    End Sub

    ''' <summary>
    ''' Copies a plugin bitmap into a new GDI DIB section and returns its handle, or zero when dib
    ''' or the device context is zero. The caller owns the returned bitmap.
    ''' </summary>
    Public Function GDIMGPLUG_GetBitmap(ByVal dib As System.IntPtr, ByVal hdc As System.IntPtr, Optional ByVal bUnloadSource As [Boolean] = False) As System.IntPtr
        Dim CloseHdc As Boolean
        Dim pvBit As System.IntPtr
        Dim phBmp As System.IntPtr
        If Not dib = Nothing Then
            ' Both statements after Then belong to the If, so only a DC borrowed here is flagged
            ' for release.
            If hdc = Nothing Then hdc = modGdi32.GetDC(Nothing) : CloseHdc = True
            If Not hdc = Nothing Then
                phBmp = modGdi32.CreateDIBSection(hdc, GDIMGPLUG_GetInfo(dib), 0, pvBit, 0, 0)
                ' Copies Height × Pitch bytes, the plugin's whole pixel buffer; for example, 100
                ' rows at a pitch of 300 gives 30000 bytes.
                If Not phBmp = Nothing And Not pvBit = Nothing Then modWinapi.CopyMemoryPtrToPtr(pvBit, GDIMGPLUG_GetBits(dib), GDIMGPLUG_GetHeight(dib) * GDIMGPLUG_GetPitch(dib))
                ' The source is unloaded even when the DIB section could not be created. Either
                ' way, dib must not be used afterwards when bUnloadSource is True.
                If bUnloadSource Then GDIMGPLUG_Unload(dib)
                If CloseHdc Then modWinapi.ReleaseDC(Nothing, hdc)
            End If
        End If
        Return phBmp
    End Function

    Public Function GDIMGPLUG_GetResolutionY(ByVal dib As IntPtr) As Double
        ' Converts dots per metre to dots per inch (0.0254 m per inch), rounded to the nearest
        ' whole number. For example, 11811 × 0.0254 = 299.9994, and adding 0.5 then taking Int
        ' gives 300.
        GDIMGPLUG_GetResolutionY = Int(0.5 + 0.0254 * GDIMGPLUG_GetDotsPerMeterY(dib))
    End Function
    Public Function GDIMGPLUG_GetResolutionX(ByVal dib As IntPtr) As Double
        GDIMGPLUG_GetResolutionX = Int(0.5 + 0.0254 * GDIMGPLUG_GetDotsPerMeterX(dib))
    End Function
    Public Sub GDIMGPLUG_SetResolutionX(ByVal dib As IntPtr, ByVal res As Integer)
        ' Inverse of the getter: 300 / 0.0254 = 11811.02, and adding 0.5 then taking Int gives
        ' 11811. A round trip therefore returns the same whole DPI.
        GDIMGPLUG_SetDotsPerMeterX(dib, Int(res / 0.0254 + 0.5))
    End Sub
    Public Sub GDIMGPLUG_SetResolutionY(ByVal dib As IntPtr, ByVal res As Integer)
        GDIMGPLUG_SetDotsPerMeterY(dib, Int(res / 0.0254 + 0.5))
    End Sub

    ''' <summary>
    ''' Fills Tag with one entry per metadata tag of the given model and returns the count the
    ''' plugin reported. Zero leaves Tag untouched. Key and Description are not filled in.
    ''' </summary>
    Public Function GDIMGPLUG_GetAllMetadataTags2(ByVal Model As modGdImgPlug.GDIMGPLUG_MDMODEL, ByVal dib As IntPtr, ByRef Tag() As modGdImgPlug.FITAG) As Integer
        Dim mdhandle As Integer
        Dim nbrTags As Integer
        Dim iTag As Integer
        Dim phTag As IntPtr

        GDIMGPLUG_GetAllMetadataTags2 = 0
        nbrTags = modGdImgPlug.GDIMGPLUG_GetMetadataCount(Model, dib)
        If nbrTags > 0 Then
            ' Sized from the reported count. The loop writes one entry per enumerated tag, so the
            ' enumeration must not yield more tags than that count.
            ReDim Tag(nbrTags - 1)
            ' The count is returned even if enumeration cannot start, in which case the entries
            ' stay zeroed.
            GDIMGPLUG_GetAllMetadataTags2 = nbrTags
            iTag = 0
            mdhandle = GDIMGPLUG_FindFirstMetadata(Model, dib, phTag)
            If Not mdhandle = 0 Then
                Do
                    Tag(iTag).ID = CShort(GDIMGPLUG_GetTagID(phTag))
                    Tag(iTag).value = GDIMGPLUG_GetTagValue(phTag).ToInt32()
                    Tag(iTag).type = CShort(modGdImgPlug.GDIMGPLUG_GetTagType(phTag))
                    Tag(iTag).Length = GDIMGPLUG_GetTagLength(phTag)
                    Tag(iTag).Count = GDIMGPLUG_GetTagCount(phTag)
                    iTag = iTag + 1
                Loop While GDIMGPLUG_FindNextMetadata(mdhandle, phTag)
                ' Releases the enumeration handle. It is only reached when
                ' GDIMGPLUG_FindFirstMetadata returned a nonzero handle.
                GDIMGPLUG_FindCloseMetadata(mdhandle)
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns True only when the plugin reports 1. Throws through EnableGdImgPlug when the plugin
    ''' is missing or too old.
    ''' </summary>
    Public Function GDIMGPLUG_Save(ByVal fif As modGdImgPlug.GDIMGPLUG_FORMAT, ByVal dib As System.IntPtr, ByVal FileName As String, Optional ByVal flags As Integer = 0) As Boolean
        Dim bSuccess As Boolean
        bSuccess = EnableGdImgPlug()
        If bSuccess Then
            bSuccess = (GDIMGPLUG_SaveU(fif, dib, FileName, flags) = 1)
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Returns a plugin handle, or zero when the format is -1 or loading fails. TIFF and GIF are
    ''' first opened as multi-page images. If they have more than one page, the multi-page handle is
    ''' returned, bMultiBitmap is set and FileHandle stays open. The caller then owns both and must
    ''' close the multi-bitmap before the file handle.
    ''' </summary>
    Public Function GDIMGPLUG_Loader(ByRef nImageFormat As Integer, ByVal sImagePath As String, ByRef bMultiBitmap As Boolean, ByVal bICM As Boolean, ByRef FileHandle As System.IntPtr) As System.IntPtr
        Dim tmpBitmap As System.IntPtr
        Dim nOptions As Integer
        Dim bError As Boolean

        tmpBitmap = IntPtr.Zero

        bError = False

        If EnableGdImgPlug() Then

            ' When DEBUG is set, every plugin message opens a message box through
            ' CALLBACK_FUNCTION and blocks the loading thread until it is dismissed.
            If DEBUG Then modGdImgPlug.GDIMGPLUG_SetOutputMessage(GDIMGPLUG_MSG_CALLBACK)

            If Not (nImageFormat = -1) Then

                ' bICM only changes the options for TIFF, which then reads the separated CMYK
                ' tags. The JPEG family gets the same value 0 as every other format.
                If bICM Then
                    Select Case nImageFormat
                        Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_TIFF
                            nOptions = modGdImgPlug.GDIMGPLUG_LOAD_OPTIONS.FISO_TIFF_CMYK
                        Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_JPEG, modGdImgPlug.GDIMGPLUG_FORMAT.FIF_JP2, modGdImgPlug.GDIMGPLUG_FORMAT.FIF_J2K
                            nOptions = modGdImgPlug.GDIMGPLUG_LOAD_OPTIONS.FILO_JPEG_DEFAULT
                        Case Else
                            nOptions = modGdImgPlug.GDIMGPLUG_LOAD_OPTIONS.FILO_LOAD_DEFAULT
                    End Select
                Else
                    nOptions = modGdImgPlug.GDIMGPLUG_LOAD_OPTIONS.FILO_LOAD_DEFAULT
                End If

                If nImageFormat = modGdImgPlug.GDIMGPLUG_FORMAT.FIF_TIFF Or nImageFormat = modGdImgPlug.GDIMGPLUG_FORMAT.FIF_GIF Then

                    ' GIF always loads with playback, replacing whatever the bICM branch chose, so
                    ' each frame is composed as 32bpp rather than returned as raw frame data.
                    If nImageFormat = modGdImgPlug.GDIMGPLUG_FORMAT.FIF_GIF Then
                        nOptions = modGdImgPlug.GDIMGPLUG_LOAD_OPTIONS.FILO_GIF_PLAYBACK
                    End If

                    Try
                        FileHandle = GDIMGPLUG_OpenFileU(sImagePath)
                        tmpBitmap = GDIMGPLUG_OpenMultiBitmapU(nImageFormat, nOptions, FileHandle)
                    Catch
                        ' bError keeps the single-page fallback at the GDIMGPLUG_LoadU call from
                        ' running, so an exception while opening the multi-page image makes the
                        ' whole load return zero.
                        bError = True
                        tmpBitmap = New IntPtr : FileHandle = New IntPtr
                    End Try

                    If Not tmpBitmap = IntPtr.Zero Then

                        If GDIMGPLUG_GetPageCount(tmpBitmap) > 1 Then
                            ' bMultiBitmap is only ever set to True here, never cleared, so the
                            ' caller must pass it in as False.
                            bMultiBitmap = True
                        Else
                            ' A single page is closed and loaded again below through
                            ' GDIMGPLUG_LoadU, so single-page TIFF and GIF files come back as
                            ' ordinary bitmaps with FileHandle no longer usable.
                            GDIMGPLUG_CloseMultiBitmap(tmpBitmap, 0)
                            GDIMGPLUG_CloseFileHandle(FileHandle)
                            tmpBitmap = New IntPtr
                        End If

                    Else
                        GDIMGPLUG_CloseFileHandle(FileHandle)
                    End If

                End If

                Try
                    ' This also runs for formats that never tried the multi-page path. A GIF
                    ' reaching here still carries the playback option set above.
                    If tmpBitmap = IntPtr.Zero And Not bError Then tmpBitmap = GDIMGPLUG_LoadU(nImageFormat, sImagePath, nOptions)
                Catch
                    tmpBitmap = New IntPtr
                End Try

            End If

        End If

        Return tmpBitmap

    End Function

    ''' <summary>
    ''' Writes palette entries into the image's palette and returns the number of colours the image
    ''' uses. palette should have at least that many entries. Missing entries leave the existing
    ''' colours in place because the index error is swallowed.
    ''' </summary>
    Public Function GDIMGPLUG_SetPalette(ByVal dib As IntPtr, ByVal palette() As modTypes.ColorARGB) As Integer

        Dim cc As Integer
        Dim pPalette As IntPtr
        Dim iX As Integer

        cc = GDIMGPLUG_GetColorsUsed(dib)
        If cc > 0 Then
            pPalette = GDIMGPLUG_GetPalette(dib)
            For iX = 0 To cc - 1
                Try
                    ' Palette entries are 4 bytes each in blue, green, red, alpha order; entry 3,
                    ' for example, starts at byte 12.
                    Runtime.InteropServices.Marshal.WriteByte(pPalette, iX * 4, palette(iX).Blue)
                    Runtime.InteropServices.Marshal.WriteByte(pPalette, iX * 4 + 1, palette(iX).Green)
                    Runtime.InteropServices.Marshal.WriteByte(pPalette, iX * 4 + 2, palette(iX).Red)
                    Runtime.InteropServices.Marshal.WriteByte(pPalette, iX * 4 + 3, palette(iX).Alpha)
                Catch

                End Try
            Next
        End If
        GDIMGPLUG_SetPalette = cc

    End Function

    Public Function GDIMGPLUG_GetPaletteARGB(ByVal dib As IntPtr) As modTypes.ColorPaletteARGB

        Dim iX As Integer
        Dim pPalette As IntPtr

        GDIMGPLUG_GetPaletteARGB = New modTypes.ColorPaletteARGB
        GDIMGPLUG_GetPaletteARGB.Initialize()
        GDIMGPLUG_GetPaletteARGB.Count = GDIMGPLUG_GetColorsUsed(dib)
        ' Only palettes of 1 to 256 colours are read. Count still holds the reported value when it
        ' falls outside that range, but the entries are not filled.
        If GDIMGPLUG_GetPaletteARGB.Count > 0 And GDIMGPLUG_GetPaletteARGB.Count <= 256 Then
            pPalette = GDIMGPLUG_GetPalette(dib)
            For iX = 0 To GDIMGPLUG_GetPaletteARGB.Count - 1
                Try
                    GDIMGPLUG_GetPaletteARGB.Entries(iX).Blue = Runtime.InteropServices.Marshal.ReadByte(pPalette, iX * 4)
                    GDIMGPLUG_GetPaletteARGB.Entries(iX).Green = Runtime.InteropServices.Marshal.ReadByte(pPalette, iX * 4 + 1)
                    GDIMGPLUG_GetPaletteARGB.Entries(iX).Red = Runtime.InteropServices.Marshal.ReadByte(pPalette, iX * 4 + 2)
                Catch

                End Try
                ' The stored fourth byte is never read, so every returned entry is opaque,
                ' including one whose read failed.
                GDIMGPLUG_GetPaletteARGB.Entries(iX).Alpha = 255
            Next
        End If

    End Function

    ''' <summary>
    ''' Maps plugin format numbers to document formats. FIF_IFF has the same value as FIF_LBM, so it
    ''' also maps to DocumentFormatIFF. FIF_UNKNOWN and any unlisted value give
    ''' DocumentFormatUNKNOWN.
    ''' </summary>
    Public Function GdImgPlugFormatToDocumentFormat(ByVal ImageFormat As Integer) As DocumentFormat
        Select Case ImageFormat
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_BMP
                Return DocumentFormat.DocumentFormatBMP
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_ICO
                Return DocumentFormat.DocumentFormatICO
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_JPEG
                Return DocumentFormat.DocumentFormatJPEG
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_JNG
                Return DocumentFormat.DocumentFormatJNG
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_KOALA
                Return DocumentFormat.DocumentFormatKOALA
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_LBM
                Return DocumentFormat.DocumentFormatIFF
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_MNG
                Return DocumentFormat.DocumentFormatMNG
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_PBM
                Return DocumentFormat.DocumentFormatPBM
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_PBMRAW
                Return DocumentFormat.DocumentFormatPBMRAW
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_PCD
                Return DocumentFormat.DocumentFormatPCD
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_PCX
                Return DocumentFormat.DocumentFormatPCX
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_PGM
                Return DocumentFormat.DocumentFormatPGM
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_PGMRAW
                Return DocumentFormat.DocumentFormatPGMRAW
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_PNG
                Return DocumentFormat.DocumentFormatPNG
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_PPM
                Return DocumentFormat.DocumentFormatPPM
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_PPMRAW
                Return DocumentFormat.DocumentFormatPPMRAW
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_RAS
                Return DocumentFormat.DocumentFormatRAS
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_TARGA
                Return DocumentFormat.DocumentFormatTARGA
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_TIFF
                Return DocumentFormat.DocumentFormatTIFF
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_WBMP
                Return DocumentFormat.DocumentFormatWBMP
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_PSD
                Return DocumentFormat.DocumentFormatPSD
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_CUT
                Return DocumentFormat.DocumentFormatCUT
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_XBM
                Return DocumentFormat.DocumentFormatXBM
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_XPM
                Return DocumentFormat.DocumentFormatXPM
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_DDS
                Return DocumentFormat.DocumentFormatDDS
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_GIF
                Return DocumentFormat.DocumentFormatGIF
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_HDR
                Return DocumentFormat.DocumentFormatHDR
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_FAXG3
                Return DocumentFormat.DocumentFormatFAXG3
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_SGI
                Return DocumentFormat.DocumentFormatSGI
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_EXR
                Return DocumentFormat.DocumentFormatEXR
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_J2K
                Return DocumentFormat.DocumentFormatJ2K
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_JP2
                Return DocumentFormat.DocumentFormatJP2
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_PFM
                Return DocumentFormat.DocumentFormatPFM
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_JBIG
                Return DocumentFormat.DocumentFormatJBIG
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_PICT
                Return DocumentFormat.DocumentFormatPICT
            Case modGdImgPlug.GDIMGPLUG_FORMAT.FIF_RAW
                Return DocumentFormat.DocumentFormatRAW
            Case Else : Return DocumentFormat.DocumentFormatUNKNOWN
        End Select
    End Function
    ''' <summary>
    ''' Throws rather than returning False when the plugin cannot be called or reports a version
    ''' below GDIMGPLUG_VERSION. After one successful check, later calls return True without calling
    ''' the plugin. A failed check is repeated on the next call.
    ''' </summary>
    Public Function EnableGdImgPlug() As Boolean
        Dim bError As Boolean
        Dim sMsg As String

        bError = False

        sMsg = ""
        If Not GDIMGPLUG_ENABLED Then
            Try
                Dim dVersion As Double
                dVersion = GDIMGPLUG_GetVersionEx()
                If dVersion >= GDIMGPLUG_VERSION Then
                    GDIMGPLUG_ENABLED = True
                Else
                    bError = True
                    sMsg = "The version of " & PLUGIN_FILE & " is obsolete. Please, copy last version of this dll into your application directory at: " & System.Windows.Forms.Application.StartupPath
                End If
            Catch
                bError = True
                sMsg = "Can not found " & PLUGIN_FILE & ". Please, copy last version of this dll into your application directory at: " & System.Windows.Forms.Application.StartupPath
            End Try
        End If
        If bError Then Throw New Exception(sMsg)
        Return GDIMGPLUG_ENABLED
    End Function
    ''' <summary>
    ''' Picks the plugin format for a file by comparing what the content looks like with what the
    ''' name suggests. Unknown content gives FIF_UNKNOWN whatever the extension is. Unknown
    ''' extension gives the content result. When the two disagree, the extension wins only if it
    ''' says TIFF; otherwise the content wins. For example, content 13 and extension 18 returns 18,
    ''' while content 13 and extension 2 returns 13.
    ''' </summary>
    Public Function _GDIMGPLUG_GetFileType(ByVal FileName As String) As Integer

        Dim FileType1, FileType2 As Integer
        Dim iFifFormat As Integer

        iFifFormat = GDIMGPLUG_FORMAT.FIF_UNKNOWN

        If EnableGdImgPlug() Then
            FileType1 = GDIMGPLUG_GetFileTypeU(FileName)
            FileType2 = GDIMGPLUG_GetFIFFromFilename(FileName)
            ' A file whose content cannot be identified is never accepted on its name alone, so
            ' renaming such a file does not make it loadable.
            If FileType1 = -1 Then
                iFifFormat = FileType1
            ElseIf FileType2 = -1 Then
                iFifFormat = FileType1
            ElseIf Not FileType2 = FileType1 Then
                If FileType2 = GDIMGPLUG_FORMAT.FIF_TIFF Then
                    iFifFormat = FileType2
                Else
                    iFifFormat = FileType1
                End If
            Else
                iFifFormat = FileType2
            End If
        End If
        Return iFifFormat
    End Function

End Module
