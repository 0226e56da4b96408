' Saves images from the module's image table to files or byte arrays in many formats, choosing per
' call between GDI+ encoders and a native imaging plugin reached through the GDIMGPLUG_ functions.
' Most single-page plugin savers follow one path: check that the plugin is enabled and the handle
' resolves, check the pixel format, write the image's property tags, convert the image to a plugin
' DIB, save it, then unload the DIB. Multipage TIFF output is stateful. SaveAsMultiPageTiff starts
' the file, AddImageToMultiTiff appends pages and CloseMultiTiff finishes it, all keyed by the
' first image's handle, whose table entry records which backend started the file.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.IO
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports TorreZo.barcode._1D
Imports System.Drawing.Printing
Imports System.Windows.Forms

Partial Module modMain

#Region "GDImage - TorreZo/GDI+ ByteArray functions"

    ''' <summary>
    ''' Encodes nImage in ImageFormat and returns the bytes in bBmpBits, resized to exactly the
    ''' encoded length, with that length in nBytesRead. nEncoderParameter becomes the JPEG quality,
    ''' the JPEG 2000 compression rate, or the parameter passed to SaveAsStream. Up to three routes
    ''' run in order, and bUseGdiPlus tells the last route whether an earlier one already produced
    ''' the bytes.
    ''' </summary>
    Public Function SaveAsByteArray(ByVal nImage As Integer, ByRef nBytesRead As Integer, ByRef bBmpBits() As Byte, ByVal ImageFormat As Global.TorreZo.DocumentFormat, Optional ByVal nEncoderParameter As Integer = 0) As TorreZoStatus

        Dim bUseGdiPlus As Boolean = True
        Dim Status As TorreZoStatus

        ' An 8-bit image with a gray palette saved as JPEG goes through SaveAsJPEG into a
        ' temporary file, which lets that function use the plugin for it. If SaveAsJPEG fails or
        ' the file is empty, bUseGdiPlus stays True and the GDI+ stream route below encodes the
        ' image instead.
        If ImageFormat = Global.TorreZo.DocumentFormat.DocumentFormatJPEG AndAlso GetIntPixelFormat3(nImage) = 8 AndAlso HasGrayPalette(nImage) Then
            Dim tmpFilename As String = Global.TorreZo.modHelper.GetNewTmpFile
            If SaveAsJPEG(nImage, tmpFilename, nEncoderParameter, False, False) = TorreZoStatus.OK Then
                Dim lbytenum As Long
                Dim fi As FileInfo = New FileInfo(tmpFilename)
                Dim strmRead As Stream = fi.OpenRead
                lbytenum = strmRead.Length()
                If lbytenum > 0 Then
                    ' The array is sized from the file length, so a 5000-byte file gives indices 0
                    ' to 4999 and nBytesRead 5000.
                    ReDim bBmpBits(0 To CInt(lbytenum) - 1)
                    strmRead.Read(bBmpBits, 0, CInt(lbytenum))
                    strmRead.Close()
                    nBytesRead = CInt(lbytenum)
                    bUseGdiPlus = False
                    Status = TorreZoStatus.OK
                End If
                ' Once the JPEG was written, the temporary file is deleted whether or not any
                ' bytes were taken from it.
                Kill(tmpFilename)
            End If
        End If

        ' JPEG 2000 is written only by the plugin, and both J2K and JP2 requests go through
        ' SaveAsJ2KGdImgPlug. bUseGdiPlus is cleared before the save, so a plugin failure status
        ' is returned as it is and is not retried through GDI+.
        If ImageFormat = Global.TorreZo.DocumentFormat.DocumentFormatJ2K Or ImageFormat = Global.TorreZo.DocumentFormat.DocumentFormatJP2 Then
            bUseGdiPlus = False
            Dim tmpFilename As String = GetNewTmpFile
            Status = SaveAsJ2KGdImgPlug(nImage, tmpFilename, nEncoderParameter)
            If Status = TorreZoStatus.OK Then
                Dim lbytenum As Long
                Dim fi As FileInfo = New FileInfo(tmpFilename)
                Dim strmRead As Stream = fi.OpenRead
                lbytenum = strmRead.Length()
                If lbytenum > 0 Then
                    ReDim bBmpBits(0 To CInt(lbytenum) - 1)
                    strmRead.Read(bBmpBits, 0, CInt(lbytenum))
                    strmRead.Close()
                    nBytesRead = CInt(lbytenum)
                    bUseGdiPlus = False
                    Status = TorreZoStatus.OK
                End If
                Kill(tmpFilename)
            End If
        End If

        ' SaveAsStream fills strmWrite, and writing leaves the position after the data. The stream
        ' is rewound so that Read copies from the first byte. An empty stream is reported as
        ' GenericError and leaves bBmpBits and nBytesRead as they were.
        If bUseGdiPlus Then
            Dim lbytenum As Integer
            Dim strmWrite As Stream = Nothing
            Status = SaveAsStream(nImage, strmWrite, ImageFormat, nEncoderParameter, False, False)
            If Status = TorreZoStatus.OK Then
                strmWrite.Seek(0, SeekOrigin.Begin)
                lbytenum = CInt(strmWrite.Length())
                If lbytenum > 0 Then
                    ReDim bBmpBits(0 To lbytenum - 1)
                    strmWrite.Read(bBmpBits, 0, lbytenum)
                    nBytesRead = lbytenum
                Else
                    Status = TorreZoStatus.GenericError
                End If
                ' The stream is disposed only after its bytes have been copied into bBmpBits.
                strmWrite.Dispose()
            End If
        End If

        SaveAsByteArray = Status
    End Function

#End Region


#Region "GDImage - GdImgPlug save functions"

    ''' <summary>
    ''' Writes nImage to sFilename as a JPEG 2000 codestream through the plugin, passing nCompRate
    ''' through unchanged as the plugin's save flags. It accepts only 8 bpp indexed, 24 bpp RGB and
    ''' the three 32 bpp formats tested here; any other format returns UnsupportedPixelFormat. If
    ''' the plugin cannot be enabled, it returns GdimgplugDllRequired.
    ''' </summary>
    Public Function SaveAsJ2KGdImgPlug(ByVal nImage As Integer, ByVal sFilename As String, ByVal nCompRate As Integer) As TorreZoStatus

        If EnableGdImgPlug() Then
            If GetImageIDX(nImage, False) <> -1 Then
                Dim nPixelFormat As Integer = CInt(GetImagePixelFormat2(nImage))
                If nPixelFormat = System.Drawing.Imaging.PixelFormat.Format8bppIndexed Or nPixelFormat = System.Drawing.Imaging.PixelFormat.Format24bppRgb Or nPixelFormat = System.Drawing.Imaging.PixelFormat.Format32bppArgb Or nPixelFormat = System.Drawing.Imaging.PixelFormat.Format32bppRgb Or nPixelFormat = System.Drawing.Imaging.PixelFormat.Format32bppPArgb Then    '1, 8 or 24 bpp
                    Dim Status As TorreZoStatus
                    If Status = TorreZoStatus.OK Then
                        Dim dib As IntPtr
                        ' The image's property tags are written before it is converted into a
                        ' plugin DIB; every plugin saver in this module keeps that order.
                        WriteImagePropertiesTags(nImage) '6.7
                        Status = GdPictureImageToGdImgPlugDib(dib, nImage)
                        If Status = TorreZoStatus.OK Then
                            Status = CInt(IIf(GDIMGPLUG_Save(GDIMGPLUG_FORMAT.FIF_J2K, dib, sFilename, nCompRate), TorreZoStatus.OK, TorreZoStatus.GenericError))
                            ' The DIB is unloaded after the save whether or not the save
                            ' succeeded, because the conversion allocated it and nothing else
                            ' releases it.
                            GDIMGPLUG_Unload(dib)
                        End If
                    Else
                        Status = TorreZoStatus.InvalidParameter
                    End If
                    Return Status
                Else
                    Return TorreZoStatus.UnsupportedPixelFormat
                End If
            End If
        Else
            Return TorreZoStatus.GdimgplugDllRequired
        End If


    End Function

    ''' <summary>
    ''' Writes nImage to sFilename as OpenEXR through the plugin, with no pixel format check. The
    ''' image is converted to float RGB first, and ComOpt's integer value is passed as the plugin's
    ''' save flags.
    ''' </summary>
    Public Function SaveAsEXRGdImgPlug(ByVal nImage As Integer, ByVal sFilename As String, ByVal ComOpt As Global.TorreZo.ExrCompression) As TorreZoStatus

        If EnableGdImgPlug() Then
            If GetImageIDX(nImage, False) <> -1 Then
                Dim Status As TorreZoStatus
                If Status = TorreZoStatus.OK Then
                    Dim dib As IntPtr
                    WriteImagePropertiesTags(nImage) '6.7
                    Status = GdPictureImageToGdImgPlugDib(dib, nImage)
                    If Status = TorreZoStatus.OK Then
                        ' The float RGB conversion produces a second DIB. The first one is
                        ' unloaded at once, and only convdib is saved and unloaded afterwards. A
                        ' null result is reported as OutOfMemory.
                        Dim convdib As IntPtr = GDIMGPLUG_ConvertToRGBF(dib)
                        GDIMGPLUG_Unload(dib)
                        If convdib <> Nothing Then
                            Status = CInt(IIf(GDIMGPLUG_Save(GDIMGPLUG_FORMAT.FIF_EXR, convdib, sFilename, CInt(ComOpt)), TorreZoStatus.OK, TorreZoStatus.GenericError))
                            GDIMGPLUG_Unload(convdib)
                        Else
                            Status = TorreZoStatus.OutOfMemory
                        End If
                    End If
                Else
                    Status = TorreZoStatus.InvalidParameter
                End If
                Return Status
            End If
        Else
            Return TorreZoStatus.GdimgplugDllRequired
        End If


    End Function

    ''' <summary>
    ''' Saves nImage as an icon through the plugin, with no pixel format check and zero save flags.
    ''' A successful save produces the value 0, and a failed one produces GenericError.
    ''' </summary>
    Public Function SaveAsICOGdImgPlug(ByVal nImage As Integer, ByVal sFilename As String) As TorreZoStatus

        If EnableGdImgPlug() Then
            If GetImageIDX(nImage, False) <> -1 Then
                Dim nPixelFormat As Integer = CInt(GetImagePixelFormat2(nImage))
                Dim Status As TorreZoStatus
                If Status = TorreZoStatus.OK Then
                    Dim dib As IntPtr
                    WriteImagePropertiesTags(nImage) '6.7
                    Status = GdPictureImageToGdImgPlugDib(dib, nImage)
                    If Status = TorreZoStatus.OK Then
                        Status = CInt(IIf(GDIMGPLUG_Save(GDIMGPLUG_FORMAT.FIF_ICO, dib, sFilename, 0), 0, TorreZoStatus.GenericError))
                        GDIMGPLUG_Unload(dib)
                    End If
                Else
                    Status = TorreZoStatus.InvalidParameter
                End If
                Return Status
            End If
        Else
            Return TorreZoStatus.GdimgplugDllRequired
        End If


    End Function

    ''' <summary>
    ''' Writes a PBM file through the plugin. It accepts 1 bpp indexed, 8 bpp indexed, 24 bpp RGB
    ''' and 32 bpp RGB; 32 bpp ARGB and every other format return UnsupportedPixelFormat.
    ''' </summary>
    Public Function SaveAsPBMGdImgPlug(ByVal nImage As Integer, ByVal sFilename As String) As TorreZoStatus

        If EnableGdImgPlug() Then
            If GetImageIDX(nImage, False) <> -1 Then
                Dim pf As System.Drawing.Imaging.PixelFormat = GetImagePixelFormat2(nImage)
                If pf = System.Drawing.Imaging.PixelFormat.Format8bppIndexed Or pf = System.Drawing.Imaging.PixelFormat.Format24bppRgb Or pf = System.Drawing.Imaging.PixelFormat.Format1bppIndexed Or pf = System.Drawing.Imaging.PixelFormat.Format32bppRgb Then
                    Dim Status As TorreZoStatus
                    If Status = TorreZoStatus.OK Then
                        Dim dib As IntPtr
                        WriteImagePropertiesTags(nImage) '6.7
                        Status = GdPictureImageToGdImgPlugDib(dib, nImage)
                        If Status = TorreZoStatus.OK Then
                            Status = CInt(IIf(GDIMGPLUG_Save(GDIMGPLUG_FORMAT.FIF_PBM, dib, sFilename, 0), 0, TorreZoStatus.GenericError))
                            GDIMGPLUG_Unload(dib)
                        End If
                    Else
                        Status = TorreZoStatus.InvalidParameter
                    End If
                    Return Status
                Else
                    Return TorreZoStatus.UnsupportedPixelFormat
                End If
            End If
        Else
            Return TorreZoStatus.GdimgplugDllRequired
        End If


    End Function

    ''' <summary>
    ''' Writes a JBIG file through the plugin and accepts only 1 bpp indexed images. A gray or color
    ''' image is rejected with UnsupportedPixelFormat rather than being reduced to 1 bpp.
    ''' </summary>
    Public Function SaveAsJBIGGdImgPlug(ByVal nImage As Integer, ByVal sFilename As String) As TorreZoStatus

        If EnableGdImgPlug() Then
            If GetImageIDX(nImage, False) <> -1 Then
                Dim pf As System.Drawing.Imaging.PixelFormat = GetImagePixelFormat2(nImage)
                If pf = System.Drawing.Imaging.PixelFormat.Format1bppIndexed Then
                    Dim Status As TorreZoStatus
                    If Status = TorreZoStatus.OK Then
                        Dim dib As IntPtr
                        WriteImagePropertiesTags(nImage) '6.7
                        Status = GdPictureImageToGdImgPlugDib(dib, nImage)
                        If Status = TorreZoStatus.OK Then
                            Status = CInt(IIf(GDIMGPLUG_Save(GDIMGPLUG_FORMAT.FIF_JBIG, dib, sFilename, 0), 0, TorreZoStatus.GenericError))
                            GDIMGPLUG_Unload(dib)
                        End If
                    Else
                        Status = TorreZoStatus.InvalidParameter
                    End If
                    Return Status
                Else
                    Return TorreZoStatus.UnsupportedPixelFormat
                End If
            End If
        Else
            Return TorreZoStatus.GdimgplugDllRequired
        End If


    End Function

    ''' <summary>
    ''' Accepts the same pixel formats and passes nCompRate the same way as SaveAsJ2KGdImgPlug. The
    ''' difference is the plugin format: this function writes a JP2 file instead of a raw
    ''' codestream.
    ''' </summary>
    Public Function SaveAsJP2GdImgPlug(ByVal nImage As Integer, ByVal sFilename As String, ByVal nCompRate As Integer) As TorreZoStatus

        If EnableGdImgPlug() Then
            If GetImageIDX(nImage, False) <> -1 Then
                Dim nPixelFormat As Integer = CInt(GetImagePixelFormat2(nImage))
                If nPixelFormat = System.Drawing.Imaging.PixelFormat.Format8bppIndexed Or nPixelFormat = System.Drawing.Imaging.PixelFormat.Format24bppRgb Or nPixelFormat = System.Drawing.Imaging.PixelFormat.Format32bppArgb Or nPixelFormat = System.Drawing.Imaging.PixelFormat.Format32bppRgb Or nPixelFormat = System.Drawing.Imaging.PixelFormat.Format32bppPArgb Then    '1, 8 or 24 bpp
                    Dim Status As TorreZoStatus
                    If Status = TorreZoStatus.OK Then
                        Dim dib As IntPtr
                        WriteImagePropertiesTags(nImage) '6.7
                        Status = GdPictureImageToGdImgPlugDib(dib, nImage)
                        If Status = TorreZoStatus.OK Then
                            Status = CInt(IIf(GDIMGPLUG_Save(GDIMGPLUG_FORMAT.FIF_JP2, dib, sFilename, nCompRate), 0, TorreZoStatus.GenericError))
                            GDIMGPLUG_Unload(dib)
                        End If
                    Else
                        Status = TorreZoStatus.InvalidParameter
                    End If
                    Return Status
                Else
                    Return TorreZoStatus.UnsupportedPixelFormat
                End If
            End If
        Else
            Return TorreZoStatus.GdimgplugDllRequired
        End If


    End Function

    ''' <summary>
    ''' Writes a Targa file through the plugin for any image whose GetIntPixelFormat2 value lies
    ''' between 8 and 32 inclusive. For example, a value of 1 is rejected, while 8, 24 and 32 pass.
    ''' </summary>
    Public Function SaveAsTGAGdImgPlug(ByVal nImage As Integer, ByVal sFilename As String) As TorreZoStatus

        If EnableGdImgPlug() Then
            If GetImageIDX(nImage, False) <> -1 Then
                Dim pf As System.Drawing.Imaging.PixelFormat = GetImagePixelFormat2(nImage)
                If GetIntPixelFormat2(pf) >= 8 And GetIntPixelFormat2(pf) <= 32 Then
                    Dim Status As TorreZoStatus
                    Dim dib As IntPtr
                    WriteImagePropertiesTags(nImage) '6.7
                    Status = GdPictureImageToGdImgPlugDib(dib, nImage)
                    If Status = TorreZoStatus.OK Then
                        Status = CInt(IIf(GDIMGPLUG_Save(GDIMGPLUG_FORMAT.FIF_TARGA, dib, sFilename, 0), 0, TorreZoStatus.GenericError))
                        GDIMGPLUG_Unload(dib)
                    End If
                    Return Status
                Else
                    Return TorreZoStatus.UnsupportedPixelFormat
                End If
            End If
        Else
            Return TorreZoStatus.GdimgplugDllRequired
        End If

    End Function

    ''' <summary>
    ''' Writes a JPEG-compressed TIFF through the plugin. nQuality defaults to 75 and is clamped to
    ''' the range 0 to 100, so 150 becomes 100 and -10 becomes 0.
    ''' </summary>
    Public Function SaveAsTiffJpgGdImgPlug(ByVal nImage As Integer, ByVal sFilename As String, Optional ByVal nQuality As Integer = 75) As TorreZoStatus

        If EnableGdImgPlug() Then
            If GetImageIDX(nImage, False) <> -1 Then
                If nQuality < 0 Then nQuality = 0
                If nQuality > 100 Then nQuality = 100
                ' The quality is a plugin-wide setting that is applied before the pixel format
                ' check, so it stays set even when the image is then rejected.
                GDIMGPLUG_SetTiffJpegCompression(nQuality)
                Dim pf As System.Drawing.Imaging.PixelFormat = GetImagePixelFormat2(nImage)
                ' Only images whose GetIntPixelFormat2 value is 8 or 24 are encoded this way.
                If GetIntPixelFormat2(pf) = 8 Or GetIntPixelFormat2(pf) = 24 Then
                    Dim Status As TorreZoStatus
                    Dim dib As IntPtr
                    WriteImagePropertiesTags(nImage) '6.7
                    Status = GdPictureImageToGdImgPlugDib(dib, nImage)
                    If Status = TorreZoStatus.OK Then
                        Status = CInt(IIf(GDIMGPLUG_Save(GDIMGPLUG_FORMAT.FIF_TIFF, dib, sFilename, CInt(-32768)), 0, TorreZoStatus.GenericError))
                        GDIMGPLUG_Unload(dib)
                    End If
                    Return Status
                Else
                    Return TorreZoStatus.UnsupportedPixelFormat
                End If
            End If
        Else
            Return TorreZoStatus.GdimgplugDllRequired
        End If


    End Function

    ''' <summary>
    ''' Writes a WBMP file through the plugin and accepts only images whose GetIntPixelFormat2 value
    ''' is 1. If the conversion to a DIB fails, the function returns InvalidParameter rather than
    ''' the conversion's own status.
    ''' </summary>
    Public Function SaveAsWBMPGdImgPlug(ByVal nImage As Integer, ByVal sFilename As String) As TorreZoStatus

        If EnableGdImgPlug() Then
            If GetImageIDX(nImage, False) <> -1 Then
                Dim pf As System.Drawing.Imaging.PixelFormat = GetImagePixelFormat2(nImage)
                If GetIntPixelFormat2(pf) = 1 Then
                    Dim Status As TorreZoStatus
                    Dim dib As IntPtr
                    WriteImagePropertiesTags(nImage) '6.7
                    Status = GdPictureImageToGdImgPlugDib(dib, nImage)
                    If Status = TorreZoStatus.OK Then
                        Status = CInt(IIf(GDIMGPLUG_Save(GDIMGPLUG_FORMAT.FIF_WBMP, dib, sFilename, 0), 0, TorreZoStatus.GenericError))
                        GDIMGPLUG_Unload(dib)
                    Else
                        Status = TorreZoStatus.InvalidParameter
                    End If
                    Return Status
                Else
                    Return TorreZoStatus.UnsupportedPixelFormat
                End If
            End If
        Else
            Return TorreZoStatus.GdimgplugDllRequired
        End If


    End Function

    ''' <summary>
    ''' Writes an XPM file through the plugin for images whose GetIntPixelFormat2 value is 8 or 24.
    ''' As in the WBMP saver, a failed conversion is reported as InvalidParameter.
    ''' </summary>
    Public Function SaveAsXPMGdImgPlug(ByVal nImage As Integer, ByVal sFilename As String) As TorreZoStatus

        If EnableGdImgPlug() Then
            If GetImageIDX(nImage, False) <> -1 Then
                Dim pf As System.Drawing.Imaging.PixelFormat = GetImagePixelFormat2(nImage)
                If GetIntPixelFormat2(pf) = 8 Or GetIntPixelFormat2(pf) = 24 Then
                    Dim Status As TorreZoStatus
                    Dim dib As IntPtr
                    WriteImagePropertiesTags(nImage) '6.7
                    Status = GdPictureImageToGdImgPlugDib(dib, nImage)
                    If Status = TorreZoStatus.OK Then
                        Status = CInt(IIf(GDIMGPLUG_Save(GDIMGPLUG_FORMAT.FIF_XPM, dib, sFilename, 0), 0, TorreZoStatus.GenericError))
                        GDIMGPLUG_Unload(dib)
                    Else
                        Status = TorreZoStatus.InvalidParameter
                    End If
                    Return Status
                Else
                    Return TorreZoStatus.UnsupportedPixelFormat
                End If
            End If
        Else
            Return TorreZoStatus.GdimgplugDllRequired
        End If


    End Function

    ''' <summary>
    ''' Writes nImage as a JPEG file. The plugin is used only when DisableGdImgPlug is False, the
    ''' image is 8-bit, the plugin can be enabled and the palette is gray. In every other case, and
    ''' whenever the plugin save fails, GDI+ writes the file. On the plugin route, nQuality is
    ''' passed as the plugin's save flags.
    ''' </summary>
    Public Function SaveAsJPEG(ByVal nImage As Integer, ByVal sFilename As String, ByVal nQuality As Integer, ByVal bModCall As Boolean, ByVal DisableGdImgPlug As Boolean) As TorreZoStatus
        Dim bUseGdiPlus As Boolean = True
        Dim Status As TorreZoStatus

        If Not DisableGdImgPlug Then
            ' AndAlso short-circuits, so EnableGdImgPlug and HasGrayPalette are called only for
            ' images that GetIntPixelFormat3 reports as 8-bit.
            If GetIntPixelFormat3(nImage) = 8 AndAlso EnableGdImgPlug() AndAlso HasGrayPalette(nImage) Then
                WriteImagePropertiesTags(nImage)
                Dim dib As IntPtr
                If GdPictureImageToGdImgPlugDib(dib, nImage) = TorreZoStatus.OK Then
                    If GDIMGPLUG_Save(GDIMGPLUG_FORMAT.FIF_JPEG, dib, sFilename, nQuality) Then
                        Status = TorreZoStatus.OK
                        bUseGdiPlus = False
                    End If
                    ' The DIB is unloaded even when the plugin save fails; in that case
                    ' bUseGdiPlus is still True and GDI+ then writes the file.
                    GDIMGPLUG_Unload(dib)
                End If
            End If
        End If

        If bUseGdiPlus Then
            ' A quality of 0 or more becomes the GDI+ Quality encoder parameter as a Long, so 75
            ' is sent as 75. A negative quality sends no parameters, and SaveImageToFile2 saves
            ' with the JPEG encoder's default settings.
            If nQuality >= 0 Then
                Dim myEncoderParameters As EncoderParameters
                Dim myEncoderParameter As EncoderParameter
                myEncoderParameter = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, CLng(nQuality))
                myEncoderParameters = New EncoderParameters(1)
                myEncoderParameters.Param(0) = myEncoderParameter
                Status = SaveImageToFile(nImage, sFilename, "image/jpeg", myEncoderParameters)
            Else
                Status = SaveImageToFile2(nImage, sFilename, System.Drawing.Imaging.ImageFormat.Jpeg)
            End If
        End If

        Return Status

    End Function

#End Region

#Region "GDImage - multipage GdImgPlug save functions"

    Public Function SaveAsMultiPageTiff(ByVal nImage As Integer, ByVal sFilename As String, ByVal compression As Global.TorreZo.TiffCompression, ByVal JpegQuality As Integer) As TorreZoStatus
        ' JPEG, old-style JPEG and both Deflate variants go to the native plugin; every other
        ' compression is mapped to its GDI+ value and saved through GDI+, except under Mono:
        ' libgdiplus adds no pages to a file and ignores the compression, so there the plugin
        ' writes every multipage TIFF.
        If compression = TiffCompression.TiffCompressionJPEG Or compression = TiffCompression.TiffCompressionOJPEG Or compression = TiffCompression.TiffCompressionADOBEDEFLATE Or compression = TiffCompression.TiffCompressionDEFLATE Or Type.GetType("Mono.Runtime") IsNot Nothing Then
            Return SaveAsMultiPageTiffGdimgplug(nImage, sFilename, compression, JpegQuality)
        Else
            Return SaveAsMultiPageTiffGdiplus(nImage, sFilename, ToGdipTiffCompression(compression))
        End If
    End Function

    ''' <summary>
    ''' Starts a multipage TIFF with nImage as the first page, writing through GDI+ with the
    ''' MultiFrame save flag so that later SaveAdd calls can add frames to the same file.
    ''' AdjustGdipTiffCompression chooses the compression actually used for this page from the image
    ''' and the requested value.
    ''' </summary>
    Private Function SaveAsMultiPageTiffGdiplus(ByVal nImage As Integer, ByVal sFilename As String, ByVal tnCompress As Global.TorreZo.modGdiPlus.GdipTiffCompression) As TorreZoStatus

        Dim Status As TorreZoStatus = TorreZoStatus.OK

        Dim nIndex As Integer = GetImageIDX(nImage, False)

        If nIndex <> -1 Then
            '6.7
            Dim tselectedCompress As Global.TorreZo.modGdiPlus.GdipTiffCompression = AdjustGdipTiffCompression(nImage, tnCompress)
            WriteImagePropertiesTags(nImage)

            ' The table entry keeps the requested compression, not the adjusted one.
            ' AddImageToMultiTiffgdiplus therefore adjusts that same requested value again against
            ' each added image.
            m_arTorreZoBitmap(nIndex).GdipMultiTiffOutputConf.Compression = tnCompress

            Dim myEncoderParameters As New System.Drawing.Imaging.EncoderParameters(2)
            myEncoderParameters.Param(0) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, CLng(EncoderValue.MultiFrame))
            myEncoderParameters.Param(1) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CInt(tselectedCompress))

            Status = SaveImageToFile(nImage, sFilename, "image/tiff", myEncoderParameters)
        Else
            Status = TorreZoStatus.InvalidParameter
        End If

        Return Status
    End Function

    ''' <summary>
    ''' Starts a multipage TIFF through the plugin by opening a plugin multi-page bitmap on
    ''' sFilename and appending nImage as its first page. The open handle, compression and JPEG
    ''' quality are stored on nImage's table entry. Compression and quality are not applied here;
    ''' CloseMultiTiffgdimgplug applies them when it closes the file.
    ''' </summary>
    Private Function SaveAsMultiPageTiffGdimgplug(ByVal nImage As Integer, ByVal sFilename As String, ByVal compression As Global.TorreZo.TiffCompression, ByVal JpegQuality As Integer) As TorreZoStatus

        Dim Status As TorreZoStatus = TorreZoStatus.OK, nIndex As Integer = GetImageIDX(nImage, False), dib As IntPtr
        Dim multiDib As IntPtr

        If EnableGdImgPlug() Then
            If nIndex <> -1 Then
                '6.7
                WriteImagePropertiesTags(nImage)
                multiDib = GDIMGPLUG_OpenMultiBitmap(GDIMGPLUG_FORMAT.FIF_TIFF, sFilename, 1, 1, 1, 0)
                If multiDib <> Nothing Then
                    Status = GdPictureImageToGdImgPlugDib(dib, nImage)
                    If Status = TorreZoStatus.OK Then
                        GDIMGPLUG_AppendPage(multiDib, dib)
                        GDIMGPLUG_Unload(dib)
                        ' Setting this flag makes AddImageToMultiTiff and CloseMultiTiff route
                        ' later calls for this handle to the plugin functions.
                        m_arTorreZoBitmap(nIndex).MultiTiffGdimgplugOutput = True
                        m_arTorreZoBitmap(nIndex).GdImgplugMultiTiffOutputConf.Compression = compression
                        m_arTorreZoBitmap(nIndex).GdImgplugMultiTiffOutputConf.JpegQuality = JpegQuality
                        m_arTorreZoBitmap(nIndex).GdImgplugMultiTiffOutputConf.Dib = multiDib
                    End If
                Else
                    Status = TorreZoStatus.GenericError
                End If
            Else
                Status = TorreZoStatus.InvalidParameter
            End If
        Else
            Status = TorreZoStatus.GdimgplugDllRequired
        End If

        Return Status
    End Function

    ''' <summary>
    ''' Appends nImageAdded as the next page of the multipage TIFF started on nImage, using the
    ''' backend named by the flag on nImage's entry. If nImage does not resolve, the function
    ''' returns GenericError.
    ''' </summary>
    Public Function AddImageToMultiTiff(ByVal nImage As Integer, ByVal nImageAdded As Integer) As TorreZoStatus
        Dim nIndex As Integer = GetImageIDX(nImage, False)
        If nIndex <> -1 Then
            If m_arTorreZoBitmap(nIndex).MultiTiffGdimgplugOutput Then
                Return AddImageToMultiTiffgdimgplug(nImage, nImageAdded)
            Else
                Return AddImageToMultiTiffgdiplus(nImage, nImageAdded)
            End If
        End If
        Return TorreZoStatus.GenericError
    End Function

    ''' <summary>
    ''' SaveAdd with FrameDimensionPage, called on the first page's bitmap, adds the other image as
    ''' a new frame of the same open file. The compression is recomputed for the added image from
    ''' the requested value stored when the file was started. Any exception during the add is
    ''' reported as GenericError.
    ''' </summary>
    Private Function AddImageToMultiTiffgdiplus(ByVal nImage As Integer, ByVal nImageAdded As Integer) As TorreZoStatus

        Dim Status As TorreZoStatus = TorreZoStatus.OK

        Dim nIndex As Integer = GetImageIDX(nImage, False)
        Dim nIndexAdded As Integer = GetImageIDX(nImageAdded, True)


        If nIndex <> -1 And nIndexAdded <> -1 Then
            Try
                '6.7
                Dim tselectedCompress As Global.TorreZo.modGdiPlus.GdipTiffCompression = AdjustGdipTiffCompression(nImageAdded, m_arTorreZoBitmap(nIndex).GdipMultiTiffOutputConf.Compression)
                Dim myEncoderParameters As New System.Drawing.Imaging.EncoderParameters(2)
                myEncoderParameters.Param(0) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, CLng(EncoderValue.FrameDimensionPage))
                myEncoderParameters.Param(1) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CInt(tselectedCompress))

                m_arTorreZoBitmap(nIndex).GdiPlusBitmap.SaveAdd(CType(m_arTorreZoBitmap(nIndexAdded).GdiPlusBitmap, System.Drawing.Image), myEncoderParameters)
            Catch
                Status = TorreZoStatus.GenericError
            End Try
        Else
            Status = TorreZoStatus.InvalidParameter
        End If

        Return Status
    End Function

    ''' <summary>
    ''' Sends only the GDI+ Flush save flag to the bitmap that started the multipage file, which
    ''' finishes the multi-frame write. This is the same operation that CloseMultiTiffgdiplus
    ''' performs.
    ''' </summary>
    Private Function AddFlushToMultiTiffgdiplus(ByVal nImage As Integer) As TorreZoStatus

        Dim Status As TorreZoStatus = TorreZoStatus.OK

        Dim nIndex As Integer = GetImageIDX(nImage, False)

        If nIndex <> -1 Then
            Try
                Dim myEncoderParameters As New System.Drawing.Imaging.EncoderParameters(1)
                myEncoderParameters.Param(0) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, CLng(EncoderValue.Flush))
                m_arTorreZoBitmap(nIndex).GdiPlusBitmap.SaveAdd(myEncoderParameters)
            Catch
                Status = TorreZoStatus.GenericError
            End Try

        Else
            Status = TorreZoStatus.InvalidParameter
        End If
        Return Status
    End Function

    ''' <summary>
    ''' Converts nImageAdded to a plugin DIB and appends it to the multi-page bitmap stored on
    ''' nImage's entry. The page's own DIB is unloaded right after the append.
    ''' </summary>
    Private Function AddImageToMultiTiffgdimgplug(ByVal nImage As Integer, ByVal nImageAdded As Integer) As TorreZoStatus
        Dim Status As TorreZoStatus = TorreZoStatus.OK
        Dim nIndex As Integer = GetImageIDX(nImage, False)
        Dim nIndexAdded As Integer = GetImageIDX(nImageAdded, True)
        Dim dib As IntPtr

        If nIndex <> -1 And nIndexAdded <> -1 Then
            Status = GdPictureImageToGdImgPlugDib(dib, nImageAdded)
            If Status = TorreZoStatus.OK Then
                GDIMGPLUG_AppendPage(m_arTorreZoBitmap(nIndex).GdImgplugMultiTiffOutputConf.Dib, dib)
                GDIMGPLUG_Unload(dib)
            End If
        Else
            Status = TorreZoStatus.InvalidParameter
        End If
        Return Status
    End Function

    ''' <summary>
    ''' Finishes the multipage TIFF started on nImage, routed by the same flag that
    ''' AddImageToMultiTiff uses. If nImage does not resolve, the function returns GenericError.
    ''' </summary>
    Public Function CloseMultiTiff(ByVal nImage As Integer) As TorreZoStatus
        Dim nIndex As Integer = GetImageIDX(nImage, False)
        If nIndex <> -1 Then
            If m_arTorreZoBitmap(nIndex).MultiTiffGdimgplugOutput Then
                Return CloseMultiTiffgdimgplug(nImage)
            Else
                Return CloseMultiTiffgdiplus(nImage)
            End If
        End If
        Return TorreZoStatus.GenericError
    End Function

    ''' <summary>
    ''' Ends the GDI+ multipage file by calling SaveAdd with only the Flush flag, which tells GDI+
    ''' to finish the file begun with the MultiFrame save.
    ''' </summary>
    Private Function CloseMultiTiffgdiplus(ByVal nImage As Integer) As TorreZoStatus

        Dim Status As TorreZoStatus = TorreZoStatus.OK
        Dim myEncoderParameters As New System.Drawing.Imaging.EncoderParameters(1)
        Dim nIndex As Integer = GetImageIDX(nImage, False)

        If nIndex <> -1 Then
            myEncoderParameters.Param(0) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, CLng(EncoderValue.Flush))
            Try
                m_arTorreZoBitmap(nIndex).GdiPlusBitmap.SaveAdd(myEncoderParameters)
            Catch
                Status = TorreZoStatus.GenericError
            End Try
        Else
            Status = TorreZoStatus.InvalidParameter
        End If

        Return Status
    End Function

    ''' <summary>
    ''' The JPEG quality recorded when the file was started is set again just before closing,
    ''' because the compression, converted by ToGdimgplugTiffCompression, is passed to the close
    ''' call. A close result of 1 becomes 0, and any other result becomes GenericError.
    ''' </summary>
    Private Function CloseMultiTiffgdimgplug(ByVal nImage As Integer) As TorreZoStatus
        Dim Status As TorreZoStatus = TorreZoStatus.OK
        Dim nIndex As Integer = GetImageIDX(nImage, False)
        If nIndex <> -1 Then
            GDIMGPLUG_SetTiffJpegCompression(m_arTorreZoBitmap(nIndex).GdImgplugMultiTiffOutputConf.JpegQuality)
            Status = CInt(IIf(GDIMGPLUG_CloseMultiBitmap(m_arTorreZoBitmap(nIndex).GdImgplugMultiTiffOutputConf.Dib, ToGdimgplugTiffCompression(m_arTorreZoBitmap(nIndex).GdImgplugMultiTiffOutputConf.Compression)) = 1, 0, TorreZoStatus.GenericError))
            ' The flag is cleared even if the close failed, so later Add or Close calls on this
            ' handle take the GDI+ route.
            m_arTorreZoBitmap(nIndex).MultiTiffGdimgplugOutput = False
        Else
            Status = TorreZoStatus.InvalidParameter
        End If
        Return Status
    End Function

#End Region

End Module
