Imports System.Runtime.InteropServices

' Image plug-in members that TorsaLio calls: file types, loading and saving through files and streams
' (stream I/O through callbacks; TorsaLio's GdImgPlugImports.GdimgplugStreamIO supplies the procedures).
Partial Friend Module modgdimgplug

    ''' <summary>
    ''' The handle the plug-in hands back to the stream procedures: one pointer-sized value that
    ''' keeps the .NET stream reachable (a GCHandle), so it crosses the native boundary as is.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure GdimgplugStreamHandler
        Implements IDisposable

        Private m_Handle As IntPtr

        Public Sub New(ByVal Stream As IO.Stream)
            m_Handle = GCHandle.ToIntPtr(GCHandle.Alloc(Stream))
        End Sub

        Public Function GetStream() As IO.Stream
            If m_Handle = IntPtr.Zero Then Return Nothing
            Return TryCast(GCHandle.FromIntPtr(m_Handle).Target, IO.Stream)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If m_Handle <> IntPtr.Zero Then
                GCHandle.FromIntPtr(m_Handle).Free()
                m_Handle = IntPtr.Zero
            End If
        End Sub
    End Structure

    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Public Delegate Function ReadProc(ByVal buffer As IntPtr, ByVal size As UInt32, ByVal count As UInt32, ByVal handle As GdimgplugStreamHandler) As UInt32
    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Public Delegate Function WriteProc(ByVal buffer As IntPtr, ByVal size As UInt32, ByVal count As UInt32, ByVal handle As GdimgplugStreamHandler) As UInt32
    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Public Delegate Function SeekProc(ByVal handle As GdimgplugStreamHandler, ByVal offset As Integer, ByVal origin As IO.SeekOrigin) As Integer
    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Public Delegate Function TellProc(ByVal handle As GdimgplugStreamHandler) As Integer

    ''' <summary>
    ''' The four stream procedures, in the order the plug-in reads them.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure GdimgplugIO
        Public readProc As ReadProc
        Public writeProc As WriteProc
        Public seekProc As SeekProc
        Public tellProc As TellProc
    End Structure

    ''' <summary>
    ''' Save flags for TIFF compression (the plug-in's TIFF save options).
    ''' </summary>
    Public Enum GDIMGPLUG_TIFF_COMP
        TIFF_DEFAULT = 0
        TIFF_CMYK = &H1
        TIFF_RLE = &H100
        TIFF_DEFLATE = &H200
        TIFF_ADOBE_DEFLATE = &H400
        TIFF_NONE = &H800
        TIFF_CCITT3 = &H1000
        TIFF_CCITT4 = &H2000
        TIFF_LZW = &H4000
        TIFF_JPEG = &H8000
    End Enum

    ''' <summary>
    ''' Save flags for JPEG quality (the plug-in's JPEG save options).
    ''' </summary>
    Public Enum GDIMGPLUG_JPEG_OPTION
        JPEG_DEFAULT = 0
        JPEG_QUALITYSUPERB = &H80
        JPEG_QUALITYGOOD = &H100
        JPEG_QUALITYNORMAL = &H200
        JPEG_QUALITYAVERAGE = &H400
        JPEG_QUALITYBAD = &H800
        JPEG_PROGRESSIVE = &H2000
    End Enum

    ''' <summary>
    ''' Metadata tag types (the TIFF/EXIF field types as the plug-in numbers them).
    ''' </summary>
    Public Enum FREE_IMAGE_MDTYPE
        FIDT_NOTYPE = 0
        FIDT_BYTE = 1
        FIDT_ASCII = 2
        FIDT_SHORT = 3
        FIDT_LONG = 4
        FIDT_RATIONAL = 5
        FIDT_SBYTE = 6
        FIDT_UNDEFINED = 7
        FIDT_SSHORT = 8
        FIDT_SLONG = 9
        FIDT_SRATIONAL = 10
        FIDT_FLOAT = 11
        FIDT_DOUBLE = 12
        FIDT_IFD = 13
        FIDT_PALETTE = 14
    End Enum

    ' Stream I/O: the plug-in reads and writes through the four procedures of a GdimgplugIO and
    ' hands the GdimgplugStreamHandler back to them.
    Private Declare Function GDIMGPLUG_GetFileTypeFromHandle Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_GetFileTypeFromHandle@12" (ByRef io As GdimgplugIO, ByVal handle As GdimgplugStreamHandler, ByVal size As Integer) As Integer
    Private Declare Function GDIMGPLUG_LoadFromHandle Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_LoadFromHandle@16" (ByVal fif As Integer, ByRef io As GdimgplugIO, ByVal handle As GdimgplugStreamHandler, ByVal flags As Integer) As IntPtr
    Private Declare Function GDIMGPLUG_SaveToHandle Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_SaveToHandle@20" (ByVal fif As Integer, ByVal dib As IntPtr, ByRef io As GdimgplugIO, ByVal handle As GdimgplugStreamHandler, ByVal flags As Integer) As Integer
    Private Declare Function GDIMGPLUG_OpenMultiBitmapFromHandle Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_OpenMultiBitmapFromHandle@16" (ByVal fif As Integer, ByRef io As GdimgplugIO, ByVal handle As GdimgplugStreamHandler, ByVal flags As Integer) As IntPtr
    ' Colour conversion, TIFF compression query and the JBIG2 decoder of the plug-in.
    Public Declare Function GDIMGPLUG_TmoReinhard05 Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_TmoReinhard05Ex@36" (ByVal src As IntPtr, ByVal intensity As Double, ByVal contrast As Double, ByVal adaptation As Double, ByVal color_correction As Double) As IntPtr
    Public Declare Function GDIMGPLUG_ConvertToCMYK Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_ConvertToCMYK@4" (ByVal dib As IntPtr) As IntPtr
    Public Declare Function GDIMGPLUG_GetTiffCompression Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_GetTiffCompression@4" (ByVal dib As IntPtr) As Integer
    Public Declare Unicode Function GDIMGPLUG_JB2_IsJB2File Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_JB2_IsJB2File@4" (<MarshalAs(UnmanagedType.LPWStr)> ByVal FileName As String) As Integer
    Public Declare Unicode Function GDIMGPLUG_JB2_LoadFromFile Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_JB2_LoadFromFile@4" (<MarshalAs(UnmanagedType.LPWStr)> ByVal FileName As String) As IntPtr
    Public Declare Function GDIMGPLUG_JB2_GetPageCount Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_JB2_GetPageCount@4" (ByVal img As IntPtr) As Integer
    Public Declare Function GDIMGPLUG_JB2_SelectPage Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_JB2_SelectPage@8" (ByVal img As IntPtr, ByVal PageNo As Integer) As Integer
    Public Declare Function GDIMGPLUG_JB2PDF_GetImageWidth Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_JB2PDF_GetImageWidth@4" (ByVal img As IntPtr) As Integer
    Public Declare Function GDIMGPLUG_JB2PDF_GetImageHeight Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_JB2PDF_GetImageHeight@4" (ByVal img As IntPtr) As Integer
    Public Declare Function GDIMGPLUG_JB2PDF_GetImageStride Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_JB2PDF_GetImageStride@4" (ByVal img As IntPtr) As Integer
    Public Declare Function GDIMGPLUG_JB2PDF_GetImageData Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_JB2PDF_GetImageData@4" (ByVal img As IntPtr) As IntPtr
    Public Declare Function GDIMGPLUG_JB2PDF_GetImageHorizontalResolution Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_JB2PDF_GetImageHorizontalResolution@4" (ByVal img As IntPtr) As Single
    Public Declare Function GDIMGPLUG_JB2PDF_GetImageVerticalResolution Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_JB2PDF_GetImageVerticalResolution@4" (ByVal img As IntPtr) As Single
    Public Declare Sub GDIMGPLUG_JB2PDF_ReleaseImage Lib "TorreZo.NET.image.gdimgplug.dll" Alias "_GDIMGPLUG_JB2PDF_ReleaseImage@4" (ByVal img As IntPtr)

    ''' <summary>
    ''' The Boolean form used by the newer callers: with NoThrow a missing or outdated plug-in
    ''' answers False instead of throwing, so the caller can go on with GDI+.
    ''' </summary>
    Public Function EnableGdImgPlug(ByVal NoThrow As Boolean) As Boolean
        If Not NoThrow Then Return EnableGdImgPlug()
        Try
            Return EnableGdImgPlug()
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The plug-in format of a file, from its content and its name (see _GDIMGPLUG_GetFileType).
    ''' FIF_UNKNOWN when the plug-in is not there.
    ''' </summary>
    Public Function GDIMGPLUG_GetFileType(ByVal FilePath As String) As GDIMGPLUG_FORMAT
        If Not EnableGdImgPlug(True) Then Return GDIMGPLUG_FORMAT.FIF_UNKNOWN
        Return CType(_GDIMGPLUG_GetFileType(FilePath), GDIMGPLUG_FORMAT)
    End Function

    ''' <summary>
    ''' The plug-in format of the document a stream holds; the stream position is put back.
    ''' </summary>
    Public Function GDIMGPLUG_GetFileType(ByVal Handler As GdimgplugStreamHandler) As GDIMGPLUG_FORMAT
        Dim s As IO.Stream = Handler.GetStream()
        If s Is Nothing OrElse Not EnableGdImgPlug(True) Then Return GDIMGPLUG_FORMAT.FIF_UNKNOWN
        Dim pos As Long = s.Position
        Try
            Return CType(GDIMGPLUG_GetFileTypeFromHandle(m_StreamProcs, Handler, 0), GDIMGPLUG_FORMAT)
        Finally
            s.Position = pos
        End Try
    End Function

    ''' <summary>
    ''' The plug-in format the name of a file suggests (its extension).
    ''' </summary>
    Public Function GDIMGPLUG_GetFIFFromFilenameU(ByVal FilePath As String) As GDIMGPLUG_FORMAT
        If Not EnableGdImgPlug(True) Then Return GDIMGPLUG_FORMAT.FIF_UNKNOWN
        Return CType(GDIMGPLUG_GetFIFFromFilename(FilePath), GDIMGPLUG_FORMAT)
    End Function

    Public Function GDIMGPLUG_ImageFormatToDocumentFormat(ByVal ImageFormat As GDIMGPLUG_FORMAT) As DocumentFormat
        Return GdImgPlugFormatToDocumentFormat(ImageFormat)
    End Function

    ''' <summary>
    ''' The plug-in numbers its formats like DocumentFormat 0 to 35; the others are not its own.
    ''' </summary>
    Public Function GDIMGPLUG_DocumentFormatToImageFormat(ByVal Format As DocumentFormat) As GDIMGPLUG_FORMAT
        If Format >= DocumentFormat.DocumentFormatBMP AndAlso Format <= DocumentFormat.DocumentFormatJBIG Then Return CType(CInt(Format), GDIMGPLUG_FORMAT)
        Return GDIMGPLUG_FORMAT.FIF_UNKNOWN
    End Function

    ''' <summary>
    ''' Load flag asking the plug-in for the rows top row first. The newer callers take TIFF, JPEG,
    ''' PNG and JPEG 2000 bitmaps in that order (GdImgPlugDibToGdPictureImage flips only the others).
    ''' </summary>
    Private Const LOAD_TOPDOWN As Integer = &H40000000

    ''' <summary>
    ''' Load options for a format: TIFF and JPEG read CMYK separations when ICM is asked, GIF composes frames;
    ''' TIFF, JPEG, PNG, J2K and JP2 come top row first.
    ''' </summary>
    Private Function LoadFlags(ByVal fif As GDIMGPLUG_FORMAT, ByVal bICM As Boolean) As Integer
        If fif = GDIMGPLUG_FORMAT.FIF_GIF Then Return GDIMGPLUG_LOAD_OPTIONS.FILO_GIF_PLAYBACK
        Dim topDown As Integer = 0
        Select Case fif
            Case GDIMGPLUG_FORMAT.FIF_TIFF, GDIMGPLUG_FORMAT.FIF_JPEG, GDIMGPLUG_FORMAT.FIF_PNG, GDIMGPLUG_FORMAT.FIF_J2K, GDIMGPLUG_FORMAT.FIF_JP2
                topDown = LOAD_TOPDOWN
        End Select
        If bICM AndAlso fif = GDIMGPLUG_FORMAT.FIF_TIFF Then Return GDIMGPLUG_LOAD_OPTIONS.FISO_TIFF_CMYK Or topDown
        If bICM AndAlso fif = GDIMGPLUG_FORMAT.FIF_JPEG Then Return GDIMGPLUG_LOAD_OPTIONS.FILO_JPEG_CMYK Or topDown
        Return GDIMGPLUG_LOAD_OPTIONS.FILO_LOAD_DEFAULT Or topDown
    End Function

    ''' <summary>
    ''' Loads a file with the plug-in. A TIFF or GIF of more than one page (unless OnlyFirstPage)
    ''' comes back as a multi-page bitmap with IsMultiBitmap set, to be closed with
    ''' GDIMGPLUG_CloseMultiBitmap; anything else is a single bitmap to unload with GDIMGPLUG_Unload.
    ''' Zero when the plug-in cannot read it.
    ''' </summary>
    Public Function GDIMGPLUG_LoadFromFile(ByVal fif As GDIMGPLUG_FORMAT, ByVal FilePath As String, ByRef IsMultiBitmap As Boolean, ByVal bReadOnly As Boolean, ByVal OnlyFirstPage As Boolean, ByVal bICM As Boolean, ByVal Thumbnail As Boolean) As IntPtr
        IsMultiBitmap = False
        If fif = GDIMGPLUG_FORMAT.FIF_UNKNOWN OrElse Not EnableGdImgPlug(True) Then Return IntPtr.Zero
        Dim flags As Integer = LoadFlags(fif, bICM)
        If (fif = GDIMGPLUG_FORMAT.FIF_TIFF OrElse fif = GDIMGPLUG_FORMAT.FIF_GIF) AndAlso Not OnlyFirstPage Then
            Dim mb As IntPtr = GDIMGPLUG_OpenMultiBitmap(fif, FilePath, 0, CInt(IIf(bReadOnly, 1, 0)), 0, flags)
            If mb <> IntPtr.Zero Then
                If GDIMGPLUG_GetPageCount(mb) > 1 Then
                    IsMultiBitmap = True
                    Return mb
                End If
                GDIMGPLUG_CloseMultiBitmap(mb, 0)
            End If
        End If
        Return GDIMGPLUG_LoadU(fif, FilePath, flags)
    End Function

    ''' <summary>
    ''' As GDIMGPLUG_LoadFromFile, reading through the stream of Handler. A multi-page bitmap keeps
    ''' reading the stream, so the caller keeps Handler (and the stream) until it is closed.
    ''' </summary>
    Public Function GDIMGPLUG_LoadFromStream(ByVal fif As GDIMGPLUG_FORMAT, ByVal Stream As IO.Stream, ByRef IsMultiBitmap As Boolean, ByVal bICM As Boolean, ByVal OnlyFirstPage As Boolean, ByVal Thumbnail As Boolean, ByVal Handler As GdimgplugStreamHandler) As IntPtr
        IsMultiBitmap = False
        If Stream Is Nothing OrElse fif = GDIMGPLUG_FORMAT.FIF_UNKNOWN OrElse Not EnableGdImgPlug(True) Then Return IntPtr.Zero
        Dim flags As Integer = LoadFlags(fif, bICM)
        Dim start As Long = Stream.Position
        If (fif = GDIMGPLUG_FORMAT.FIF_TIFF OrElse fif = GDIMGPLUG_FORMAT.FIF_GIF) AndAlso Not OnlyFirstPage Then
            Dim mb As IntPtr = GDIMGPLUG_OpenMultiBitmapFromHandle(fif, m_StreamProcs, Handler, flags)
            If mb <> IntPtr.Zero Then
                If GDIMGPLUG_GetPageCount(mb) > 1 Then
                    IsMultiBitmap = True
                    Return mb
                End If
                GDIMGPLUG_CloseMultiBitmap(mb, 0)
            End If
            Stream.Position = start
        End If
        Return GDIMGPLUG_LoadFromHandle(fif, m_StreamProcs, Handler, flags)
    End Function

    ''' <summary>
    ''' Writes a bitmap to a stream in a plug-in format: OK, or GenericError when the plug-in fails.
    ''' </summary>
    Public Function GDIMGPLUG_SaveToStream(ByVal Stream As IO.Stream, ByVal fif As GDIMGPLUG_FORMAT, ByVal dib As IntPtr, ByVal flags As Integer) As GdPictureStatus
        If Stream Is Nothing Then Return GdPictureStatus.InvalidParameter
        If Not EnableGdImgPlug(True) Then Return GdPictureStatus.GdimgplugDllRequired
        Dim Handler As New GdimgplugStreamHandler(Stream)
        Try
            If GDIMGPLUG_SaveToHandle(fif, dib, m_StreamProcs, Handler, flags) = 1 Then Return GdPictureStatus.OK
            Return GdPictureStatus.GenericError
        Finally
            Handler.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The file-name form of the multi-page open the newer callers use: (format, path, create new,
    ''' read only, keep cache in memory, flags).
    ''' </summary>
    Public Function GDIMGPLUG_OpenMultiBitmapU(ByVal fif As Integer, ByVal FilePath As String, ByVal create_new As Integer, ByVal read_only As Integer, ByVal keep_cache_in_memory As Integer, ByVal flags As Integer) As IntPtr
        If Not EnableGdImgPlug(True) Then Return IntPtr.Zero
        Return GDIMGPLUG_OpenMultiBitmap(fif, FilePath, create_new, read_only, keep_cache_in_memory, flags)
    End Function

    ''' <summary>
    ''' Loads a file for direct access: the plug-in bitmap is handed back in dib (zero with
    ''' UnknownImageFormat when it cannot be read). Only the first page of a multi-page file.
    ''' </summary>
    Public Function GDIMGPLUG_LoaderDA(ByVal FilePath As String, ByVal fif As GDIMGPLUG_FORMAT, ByVal bICM As Boolean, ByRef dib As IntPtr) As GdPictureStatus
        dib = IntPtr.Zero
        If Not EnableGdImgPlug(True) Then Return GdPictureStatus.GdimgplugDllRequired
        If Not IO.File.Exists(FilePath) Then Return GdPictureStatus.FileNotFound
        If fif = GDIMGPLUG_FORMAT.FIF_UNKNOWN Then Return GdPictureStatus.UnknownImageFormat
        dib = GDIMGPLUG_LoadU(fif, FilePath, LoadFlags(fif, bICM))
        If dib = IntPtr.Zero Then Return GdPictureStatus.UnknownImageFormat
        Return GdPictureStatus.OK
    End Function

    ' The stream procedures handed to the plug-in. They live as long as the process, so the
    ' plug-in may call them for as long as a stream-backed bitmap is open.
    Private ReadOnly m_StreamProcs As GdimgplugIO = NewStreamProcs()

    Private Function NewStreamProcs() As GdimgplugIO
        Dim io As GdimgplugIO
        io.readProc = AddressOf StreamRead
        io.writeProc = AddressOf StreamWrite
        io.seekProc = AddressOf StreamSeek
        io.tellProc = AddressOf StreamTell
        Return io
    End Function

    ''' <summary>
    ''' fread on the stream: copies up to count items of size bytes, answers how many whole items.
    ''' </summary>
    Private Function StreamRead(ByVal buffer As IntPtr, ByVal size As UInt32, ByVal count As UInt32, ByVal handle As GdimgplugStreamHandler) As UInt32
        Dim s As IO.Stream = handle.GetStream()
        If s Is Nothing OrElse Not s.CanRead OrElse size = 0UI OrElse count = 0UI Then Return 0UI
        Dim want As Long = CLng(size) * CLng(count)
        Dim data(CInt(Math.Min(want, Integer.MaxValue)) - 1) As Byte
        Dim got As Integer = 0
        While got < data.Length
            Dim n As Integer = s.Read(data, got, data.Length - got)
            If n <= 0 Then Exit While
            got += n
        End While
        Dim whole As Long = got \ CLng(size)
        If whole > 0 Then Marshal.Copy(data, 0, buffer, CInt(whole * CLng(size)))
        ' A partly read item is given back to the stream.
        If got > whole * CLng(size) AndAlso s.CanSeek Then s.Seek(-(got - whole * CLng(size)), IO.SeekOrigin.Current)
        Return CUInt(whole)
    End Function

    Private Function StreamWrite(ByVal buffer As IntPtr, ByVal size As UInt32, ByVal count As UInt32, ByVal handle As GdimgplugStreamHandler) As UInt32
        Dim s As IO.Stream = handle.GetStream()
        If s Is Nothing OrElse Not s.CanWrite OrElse size = 0UI OrElse count = 0UI Then Return 0UI
        Dim data(CInt(CLng(size) * CLng(count)) - 1) As Byte
        Marshal.Copy(buffer, data, 0, data.Length)
        s.Write(data, 0, data.Length)
        Return count
    End Function

    ''' <summary>
    ''' fseek on the stream: 0 on success, -1 when it cannot seek there.
    ''' </summary>
    Private Function StreamSeek(ByVal handle As GdimgplugStreamHandler, ByVal offset As Integer, ByVal origin As IO.SeekOrigin) As Integer
        Dim s As IO.Stream = handle.GetStream()
        If s Is Nothing OrElse Not s.CanSeek Then Return -1
        Try
            s.Seek(offset, origin)
            Return 0
        Catch
            Return -1
        End Try
    End Function

    Private Function StreamTell(ByVal handle As GdimgplugStreamHandler) As Integer
        Dim s As IO.Stream = handle.GetStream()
        If s Is Nothing Then Return -1
        Return CInt(s.Position)
    End Function

End Module
