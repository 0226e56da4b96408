' Saves images held by oImgManager as JPEG files, multipage TIFF files, streams and strings, and
' offers resolution helpers and page queries for multi-bitmap images. Multipage TIFF output goes
' through one of two engines, GDI+ or the gdimgplug plugin, picked by
' HasGdipTiffCompressionSupport and the libgdiplus check. The choice is recorded in the image's
' descriptor, so AddImageToMultiTiff and CloseMultiTiff route to the engine that opened the file.
' A multipage session runs SaveAsMultiPageTiff, then any number of AddImageToMultiTiff calls, then
' CloseMultiTiff; the TIFF lock set by the first call and cleared by the last guards the calls in
' between. Results come back as GdPictureStatus values, and caught exceptions become statuses
' through ToGdPictureStatus.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO
Imports TorsaLio.Gdiplus.GdiplusGlobals
Imports TorsaLio.Gdiplus.GdiPlusImports

Namespace Globals
Partial Module GdPictureBitmapManager

#Region "Global objects"
#End Region

    ''' <summary>
    ''' Writes the image to a JPEG file through the plugin, mapping a 0–100 quality onto the
    ''' plugin's five quality bands. Returns GdimgplugDllRequired when the plugin cannot be enabled,
    ''' and UnsupportedPixelFormat for any pixel format other than 8bpp indexed, 24bpp RGB or the
    ''' three 32bpp formats listed.
    ''' </summary>
    Friend Function SaveAsJPEGGdImgPlug(ImageID As Integer, sFilename As String, nQuality As Integer, Progressive As Boolean) As GdPictureStatus
        Dim lDib As IntPtr
        Dim TargetFormat As Integer
        Dim status As GdPictureStatus
        If modgdimgplug.EnableGdImgPlug(True) Then
            TargetFormat = GetGdPictureImagePixelFormat(ImageID)
            If TargetFormat = PixelFormat.Format8bppIndexed _
                Or TargetFormat = PixelFormat.Format24bppRgb _
                Or TargetFormat = PixelFormat.Format32bppArgb _
                Or TargetFormat = PixelFormat.Format32bppRgb _
                Or TargetFormat = PixelFormat.Format32bppPArgb Then

                If status = GdPictureStatus.OK Then
                    ' Property tags are written onto the image before it is converted to the
                    ' plugin DIB, which is what the plugin saves.
                    WriteImagePropertiesTags(ImageID)
                    status = GdPictureImageToGdImgPlugDib(lDib, ImageID, False)
                    If status = GdPictureStatus.OK Then

                        Dim nOptions As Integer
                        ' The bands are tested from the top down, so each threshold is inclusive:
                        ' 90 or more is superb, 75 to 89 good, 50 to 74 normal, 25 to 49 average,
                        ' and anything lower, negatives included, bad. For example nQuality = 80
                        ' fails the first test and lands on JPEG_QUALITYGOOD.
                        If nQuality >= 90 Then
                            nOptions = modgdimgplug.GDIMGPLUG_JPEG_OPTION.JPEG_QUALITYSUPERB
                        ElseIf nQuality >= 75 Then
                            nOptions = modgdimgplug.GDIMGPLUG_JPEG_OPTION.JPEG_QUALITYGOOD
                        ElseIf nQuality >= 50 Then
                            nOptions = modgdimgplug.GDIMGPLUG_JPEG_OPTION.JPEG_QUALITYNORMAL
                        ElseIf nQuality >= 25 Then
                            nOptions = modgdimgplug.GDIMGPLUG_JPEG_OPTION.JPEG_QUALITYAVERAGE
                        Else
                            nOptions = modgdimgplug.GDIMGPLUG_JPEG_OPTION.JPEG_QUALITYBAD
                        End If

                        ' Progressive is a flag bit OR-ed onto the quality band, so both travel in
                        ' the one options value.
                        If Progressive Then
                            nOptions = nOptions Or modgdimgplug.GDIMGPLUG_JPEG_OPTION.JPEG_PROGRESSIVE
                        End If

                        ' The plugin save reports only success or failure, so every failure
                        ' becomes GenericError.
                        status = If(modgdimgplug.GDIMGPLUG_Save(modgdimgplug.GDIMGPLUG_FORMAT.FIF_JPEG, lDib, sFilename, nOptions), GdPictureStatus.OK, GdPictureStatus.GenericError)
                        ' The DIB is unloaded whether or not the save worked, so no path keeps the
                        ' converted copy.
                        modgdimgplug.GDIMGPLUG_Unload(lDib)
                    End If
                Else
                    status = GdPictureStatus.InvalidParameter
                End If
            Else
                status = GdPictureStatus.UnsupportedPixelFormat
            End If
        Else
            status = GdPictureStatus.GdimgplugDllRequired
        End If
        Return status
    End Function

#Region "Bitmap encoding/decoding"
    ''' <summary>
    ''' Starts a multipage TIFF session whose first page is ImageID. GDI+ opens the file when it can
    ''' encode the requested compression, and the plugin opens it otherwise. On success the TIFF
    ''' lock is set, which AddImageToMultiTiff and CloseMultiTiff require before they act.
    ''' </summary>
    Friend Function SaveAsMultiPageTiff(ImageID As Integer, sFilename As String, compression As TiffCompression, JpegQuality As Integer) As GdPictureStatus
        Dim status As GdPictureStatus
        ' This uses the same split between GDI+ and the plugin as SaveAsMultiPageTiffFile. The
        ' choice made here is the one AddImageToMultiTiff later follows. libgdiplus (Mono) cannot
        ' add frames to a file (no GdipSaveAddImage), so there the plugin writes every multipage file.
        If HasGdipTiffCompressionSupport(compression) AndAlso Not TorreZo.Gdiplus.GdiplusScan0Shadow.IsLibgdiplus Then
            status = BeginMultiPageTIFF(ImageID, sFilename, ToGdipTiffCompression(compression))
        Else
            status = SaveAsMultiPageTiffGdimgplug(ImageID, sFilename, compression, JpegQuality)
        End If
        If status = GdPictureStatus.OK Then
            ' The lock is set only after a successful start, so a failed start leaves no session
            ' for later calls to append to.
            oImgManager.SetTiffLock(ImageID, True)
        End If
        Return status
    End Function

    ''' <summary>
    ''' Writes every page of an editable multi-bitmap TIFF to a new file through the plugin. Pages
    ''' are fetched one at a time with GetBitmapInMultiBitmapDA, converted to plugin DIBs and
    ''' appended. The JPEG quality is set on the plugin beforehand, and the compression is handed
    ''' over only when the multi-bitmap is closed.
    ''' </summary>
    Private Function SaveMultiPageTIFFToFileGdimgPlug(ImageID As Integer, sFilePath As String,
                                    compression As TiffCompression, nQuality As Integer) As GdPictureStatus

        Dim status As GdPictureStatus = GdPictureStatus.OK
        Dim BitmapDescriptor As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)

        If BitmapDescriptor Is Nothing Then Return GdPictureStatus.InvalidParameter

        If modgdimgplug.EnableGdImgPlug(True) Then
            If BitmapDescriptor.IsMultiBitmapTiff And Not BitmapDescriptor.MultiBitmap.IsReadOnly Then

                status = GdPictureStatus.OK
                oImgManager.UpdateSelectedBitmap(ImageID, "TIFF", False)

                If compression = TiffCompression.TiffCompressionJPEG Or compression = TiffCompression.TiffCompressionOJPEG Then

                    ' Quality is clamped into 0–100 only for the two JPEG compressions; for
                    ' example 120 becomes 100 and -5 becomes 0.
                    If nQuality < 0 Then nQuality = 0
                    If nQuality > 100 Then nQuality = 100

                    modgdimgplug.GDIMGPLUG_SetTiffJpegCompression(nQuality)
                End If

                ' An existing file is removed first. If the deletion throws, the exception becomes
                ' the returned status and nothing is written.
                If File.Exists(sFilePath) Then
                    Try
                        File.Delete(sFilePath)
                    Catch ex As Exception
                        status = ToGdPictureStatus(ex)
                    End Try
                End If

                If status = GdPictureStatus.OK Then

                    Dim dib As IntPtr = modgdimgplug.GDIMGPLUG_OpenMultiBitmapU(modgdimgplug.GDIMGPLUG_FORMAT.FIF_TIFF, sFilePath, 1, 0, 0, 0)

                    ' A zero handle means the plugin could not open the target. This is reported
                    ' as CanNotCreateFile, and the page loop is skipped.
                    If dib = IntPtr.Zero Then
                        status = GdPictureStatus.CanNotCreateFile
                    End If
                    Dim nBmpCount As Integer
                    Dim bMustBeDisposed As Boolean
                    Dim nImage As Integer
                    Dim iDib As IntPtr
                    If status = GdPictureStatus.OK Then
                        For nBmpCount = 0 To BitmapDescriptor.MultiBitmap.BitmapCount - 1
                            ' Once a page fails, this check makes the remaining iterations do
                            ' nothing, so the first failure is the status returned.
                            If status = GdPictureStatus.OK Then
                                status = GetBitmapInMultiBitmapDA(ImageID, nBmpCount, nImage, bMustBeDisposed)
                                If status = GdPictureStatus.OK Then
                                    WriteImagePropertiesTags(nImage)
                                    status = GdPictureImageToGdImgPlugDib(iDib, nImage, False)
                                    If status = GdPictureStatus.OK Then
                                        modgdimgplug.GDIMGPLUG_AppendPage(dib, iDib)
                                        modgdimgplug.GDIMGPLUG_Unload(iDib)
                                    End If

                                    ' bMustBeDisposed tells whether GetBitmapInMultiBitmapDA
                                    ' handed back an image this method owns; only then is the
                                    ' image released.
                                    If bMustBeDisposed Then DisposeImage(nImage)
                                End If
                            End If
                        Next
                        If status = GdPictureStatus.OK Then
                            ' A close result of 1 maps to 0, and any other result maps to
                            ' GenericError.
                            status = CType(IIf(modgdimgplug.GDIMGPLUG_CloseMultiBitmap(dib, ToGdimgplugTiffCompression(compression)) = 1, 0, GdPictureStatus.GenericError), GdPictureStatus)
                        ElseIf dib <> IntPtr.Zero Then
                            ' After a failure the multi-bitmap is still closed, with 0 in place of
                            ' the compression, so the handle does not stay open.
                            modgdimgplug.GDIMGPLUG_CloseMultiBitmap(dib, 0)
                        End If
                    End If

                End If
            Else
                status = GdPictureStatus.UnsupportedImageFormat
            End If
        Else
            status = GdPictureStatus.GdimgplugDllRequired
        End If

        Return status
    End Function

    ''' <summary>
    ''' Writes every page of an editable multi-bitmap TIFF to a file with GDI+. The first page
    ''' fetched becomes the host image: BeginMultiPageTIFF opens the file with it, and every later
    ''' page is added through it. EndMultiPageTIFF then finishes the file on that host.
    ''' </summary>
    Private Function SaveMultiPageTIFFToFileGdiplus(ImageID As Integer, sFilePath As String, nModeCompression As TorsaLio.Gdiplus.GdiplusGlobals.GdipTiffCompression) As GdPictureStatus
        Dim BitmapDescriptor As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)

        If BitmapDescriptor Is Nothing Then Return GdPictureStatus.InvalidParameter

        Dim status As GdPictureStatus
        If BitmapDescriptor.IsMultiBitmapTiff And Not BitmapDescriptor.MultiBitmap.IsReadOnly Then

            status = GdPictureStatus.OK
            oImgManager.UpdateSelectedBitmap(ImageID, "TIFF", False)
            Dim nBmpCount As Integer
            Dim bMustBeDisposed As Boolean
            Dim nImage As Integer
            Dim nImageAdded As Integer
            Dim nbBitmapEncoded As Integer
            For nBmpCount = 0 To BitmapDescriptor.MultiBitmap.BitmapCount - 1
                If status = GdPictureStatus.OK Then
                    status = GetBitmapInMultiBitmapDA(ImageID, nBmpCount, nImage, bMustBeDisposed)
                    If status = GdPictureStatus.OK Then
                        WriteImagePropertiesTags(nImage)
                        ' nbBitmapEncoded counts the pages fetched so far; the value 1 marks the
                        ' page that becomes the host.
                        nbBitmapEncoded += 1
                        If nbBitmapEncoded = 1 Then
                            ' A page this method already owns is used as the host directly. A page
                            ' still owned by the multi-bitmap is cloned first, so the host can be
                            ' disposed at the end without touching the multi-bitmap's own image.
                            If bMustBeDisposed Then
                                nImageAdded = nImage
                            Else
                                status = CreateClonedGdPictureImageI(nImage, nImageAdded, False)
                            End If

                            status = BeginMultiPageTIFF(nImageAdded, sFilePath, nModeCompression)
                        Else
                            status = AddPageToMultiPageTIFF(nImageAdded, nImage)
                            ' Each non-host page is released right after it is added, when this
                            ' method owns it.
                            If bMustBeDisposed Then DisposeImage(nImage)
                        End If

                    End If
                End If
            Next
            ' EndMultiPageTIFF runs even after a failure. Its status replaces the result only when
            ' every earlier step succeeded, so the first error is the one reported.
            Dim endStatus As GdPictureStatus = EndMultiPageTIFF(nImageAdded)
            If status = GdPictureStatus.OK Then status = endStatus

            ' nImageAdded is nonzero only once a host was set. The integer is read as a Boolean
            ' here, so 0 skips the disposal.
            If nImageAdded Then DisposeImage(nImageAdded)

        Else
            status = GdPictureStatus.UnsupportedImageFormat
        End If

        Return status
    End Function

    ''' <summary>
    ''' Saves an editable multi-bitmap TIFF to a file in one call. A read-only or non-TIFF image
    ''' returns UnsupportedImageFormat, and one with no pages returns InvalidParameter.
    ''' </summary>
    Friend Function SaveAsMultiPageTiffFile(ImageID As Integer, sFilename As String, compression As TiffCompression, JpegQuality As Integer) As GdPictureStatus
        If TiffIsEditableMultiBitmapTiff(ImageID) Then
            Dim nPageCount As Integer
            TiffGetPageCount(ImageID, nPageCount)
            If nPageCount > 0 Then
                ' GDI+ writes the file when it supports the compression. Otherwise the plugin
                ' writes it, which also needs the plugin library (always under libgdiplus, see
                ' SaveAsMultiPageTiff).
                If HasGdipTiffCompressionSupport(compression) AndAlso Not TorreZo.Gdiplus.GdiplusScan0Shadow.IsLibgdiplus Then
                    Return SaveMultiPageTIFFToFileGdiplus(ImageID, sFilename, ToGdipTiffCompression(compression))
                Else
                    Return SaveMultiPageTIFFToFileGdimgPlug(ImageID, sFilename, compression, JpegQuality)
                End If
            Else
                Return GdPictureStatus.InvalidParameter
            End If
        Else
            Return GdPictureStatus.UnsupportedImageFormat
        End If

    End Function

    ''' <summary>
    ''' Opens the plugin side of a multipage session. It deletes any existing file, opens a TIFF
    ''' multi-bitmap on the path and appends ImageID as the first page. The open handle, compression
    ''' and JPEG quality are kept in the descriptor's GdImgplugMultiTiffOutputConf, and
    ''' MultiTiffGdimgplugOutput is set so later appends and the close use this handle.
    ''' </summary>
    Private Function SaveAsMultiPageTiffGdimgplug(ImageID As Integer, filePath As String, compression As TiffCompression, JpegQuality As Integer) As GdPictureStatus

        Dim status As GdPictureStatus = GdPictureStatus.OK
        Dim BitmapDescriptor As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)

        If BitmapDescriptor Is Nothing Then Return GdPictureStatus.InvalidParameter

        If modgdimgplug.EnableGdImgPlug(True) Then
            WriteImagePropertiesTags(ImageID)

            If File.Exists(filePath) Then
                Try : File.Delete(filePath) : Catch ex As Exception : status = ToGdPictureStatus(ex) : End Try
            End If

            If status = GdPictureStatus.OK Then

                Dim dib As IntPtr = modgdimgplug.GDIMGPLUG_OpenMultiBitmapU(modgdimgplug.GDIMGPLUG_FORMAT.FIF_TIFF, filePath, 1, 1, 1, 0)
                If dib <> IntPtr.Zero Then
                    Dim iDib As IntPtr
                    status = GdPictureImageToGdImgPlugDib(iDib, ImageID, False)
                    If status = GdPictureStatus.OK Then
                        modgdimgplug.GDIMGPLUG_AppendPage(dib, iDib)
                        modgdimgplug.GDIMGPLUG_Unload(iDib)

                        ' Session state is stored only after the first page is appended, so the
                        ' flag is never set for a handle that failed to receive a page.
                        BitmapDescriptor.MultiTiffGdimgplugOutput = True
                        BitmapDescriptor.GdImgplugMultiTiffOutputConf.Compression = compression
                        BitmapDescriptor.GdImgplugMultiTiffOutputConf.JpegQuality = JpegQuality
                        BitmapDescriptor.GdImgplugMultiTiffOutputConf.Dib = dib
                    Else
                        ' If the first page cannot be converted, the handle is closed at once with
                        ' 0 for the compression and no session state is recorded.
                        modgdimgplug.GDIMGPLUG_CloseMultiBitmap(dib, 0)
                    End If
                Else
                    status = GdPictureStatus.GenericError
                End If
            End If
        Else
            status = GdPictureStatus.GdimgplugDllRequired
        End If

        Return status
    End Function

    ''' <summary>
    ''' Appends nImageAdded as the next page of the session open on ImageID. Without the TIFF lock
    ''' from SaveAsMultiPageTiff it returns InvalidParameter. Otherwise MultiTiffGdimgplugOutput
    ''' picks the engine that opened the file.
    ''' </summary>
    Friend Function AddImageToMultiTiff(ImageID As Integer, nImageAdded As Integer) As GdPictureStatus
        Dim BitmapDescriptor As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)

        If BitmapDescriptor Is Nothing Then Return GdPictureStatus.InvalidParameter

        If BitmapDescriptor.MultiPageTiffLock Then
            If BitmapDescriptor.MultiTiffGdimgplugOutput Then
                Return AddImageToMultiTiffgdimgplug(ImageID, nImageAdded)
            Else
                Return AddPageToMultiPageTIFF(ImageID, nImageAdded)
            End If
        Else
            Return GdPictureStatus.InvalidParameter
        End If

    End Function

    ''' <summary>
    ''' Converts the added image to a plugin DIB, appends it to the handle saved in the descriptor
    ''' and unloads the DIB. A conversion failure is returned, and the session stays open for
    ''' further pages.
    ''' </summary>
    Private Function AddImageToMultiTiffgdimgplug(ImageID As Integer, nImageAdded As Integer) As GdPictureStatus
        Dim status As GdPictureStatus = GdPictureStatus.OK
        Dim BitmapDescriptor As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)

        If BitmapDescriptor Is Nothing Then Return GdPictureStatus.InvalidParameter

        Dim iDib As IntPtr
        status = GdPictureImageToGdImgPlugDib(iDib, nImageAdded, False)
        If status = GdPictureStatus.OK Then
            modgdimgplug.GDIMGPLUG_AppendPage(BitmapDescriptor.GdImgplugMultiTiffOutputConf.Dib, iDib)
            modgdimgplug.GDIMGPLUG_Unload(iDib)
        End If

        Return status
    End Function

    ''' <summary>
    ''' Finishes the session on the engine that started it, then clears the TIFF lock. The lock is
    ''' cleared even when finishing fails, so a second CloseMultiTiff on the same image returns
    ''' InvalidParameter.
    ''' </summary>
    Friend Function CloseMultiTiff(ImageID As Integer) As GdPictureStatus
        Dim BitmapDescriptor As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)

        If BitmapDescriptor Is Nothing Then Return GdPictureStatus.InvalidParameter

        If BitmapDescriptor.MultiPageTiffLock Then
            Dim status As GdPictureStatus
            If BitmapDescriptor.MultiTiffGdimgplugOutput Then
                status = CloseMultiTiffgdimgplug(ImageID)
            Else
                status = EndMultiPageTIFF(ImageID)
            End If
            oImgManager.SetTiffLock(ImageID, False)

            Return status
        Else
            Return GdPictureStatus.InvalidParameter
        End If

    End Function

    ''' <summary>
    ''' The JPEG quality is set on the plugin before closing because the close call takes only the
    ''' compression. For example, a session started with JpegQuality 75 sets 75 here and then passes
    ''' the stored compression to CloseMultiBitmap. A result of 1 maps to 0 and anything else to
    ''' GenericError. The output flag is cleared either way.
    ''' </summary>
    Private Function CloseMultiTiffgdimgplug(ImageID As Integer) As GdPictureStatus
        Dim status As GdPictureStatus = GdPictureStatus.OK
        Dim BitmapDescriptor As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)

        If BitmapDescriptor Is Nothing Then Return GdPictureStatus.InvalidParameter

        modgdimgplug.GDIMGPLUG_SetTiffJpegCompression(BitmapDescriptor.GdImgplugMultiTiffOutputConf.JpegQuality)
        status = CType(IIf(modgdimgplug.GDIMGPLUG_CloseMultiBitmap(BitmapDescriptor.GdImgplugMultiTiffOutputConf.Dib, ToGdimgplugTiffCompression(BitmapDescriptor.GdImgplugMultiTiffOutputConf.Compression)) = 1, 0, GdPictureStatus.GenericError), GdPictureStatus)

        BitmapDescriptor.MultiTiffGdimgplugOutput = False

        Return status
    End Function

    ''' <summary>
    ''' Saves an image to a stream with GDI+. A single image, or any image when bNoMultiBitmap is
    ''' set, is saved in one call. An editable multi-bitmap TIFF is instead rebuilt page by page
    ''' from each page's own stream into a multiframe TIFF. nEncoderParameter is a quality for JPEG
    ''' and a GDI+ TIFF compression for TIFF, and 0 means no encoder parameters.
    ''' </summary>
    Friend Function SaveAsStreamGdip(ImageID As Integer, Stream As Stream,
                                        ImageFormat As DocumentFormat, nEncoderParameter As Integer, bModCall As Boolean, bNoMultiBitmap As Boolean) As GdPictureStatus

        Dim status As GdPictureStatus
        Dim nImage As Integer
        Dim nFirstEncoded As Integer
        Dim bMultiBitmap As Boolean
        Dim encoderParameters As New System.Drawing.Imaging.EncoderParameters()
        Dim bValidEncoderParam As Boolean = False
        ' bMultiBitmap needs both an editable multi-bitmap TIFF and a TIFF target. Saving such an
        ' image in another format takes the single-image path.
        bMultiBitmap = TiffIsEditableMultiBitmapTiff(ImageID) And ImageFormat = DocumentFormat.DocumentFormatTIFF

        Dim BitmapDescriptor As GdPictureBitmapDescriptor

        If Not bMultiBitmap Or bNoMultiBitmap Then

            BitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, True)

            If BitmapDescriptor Is Nothing Then Return GdPictureStatus.InvalidParameter

            ' Any nonzero value counts as true here, so 0 skips encoder parameters and the
            ' encoder's default settings apply.
            If nEncoderParameter Then
                Select Case ImageFormat
                    Case DocumentFormat.DocumentFormatJPEG
                        ' An out-of-range JPEG quality falls back to 90; for example 150 and -1
                        ' both save at 90.
                        If nEncoderParameter < 0 Or nEncoderParameter > 100 Then nEncoderParameter = 90

                        encoderParameters = New System.Drawing.Imaging.EncoderParameters(1)
                        encoderParameters.Param(0) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Quality, CLng(nEncoderParameter))
                        bValidEncoderParam = True

                    ' BMP, PNG and GIF take no parameter. bValidEncoderParam stays false, so the
                    ' plain Save overload is used.
                    Case DocumentFormat.DocumentFormatBMP
                    Case DocumentFormat.DocumentFormatPNG
                    Case DocumentFormat.DocumentFormatGIF
                    Case DocumentFormat.DocumentFormatTIFF
                        ' The requested compression passes through AdjustGdipTiffCompression
                        ' together with the image, so the value written can differ from
                        ' nEncoderParameter.
                        Dim nCompression As TorsaLio.Gdiplus.GdiplusGlobals.GdipTiffCompression = AdjustGdipTiffCompression(ImageID, CType(nEncoderParameter, TorsaLio.Gdiplus.GdiplusGlobals.GdipTiffCompression))
                        encoderParameters = New System.Drawing.Imaging.EncoderParameters(1)
                        encoderParameters.Param(0) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CLng(nCompression))
                        bValidEncoderParam = True

                End Select
            End If

            Try
                If bValidEncoderParam Then
                    ' With parameters, Save needs an encoder looked up by MIME type; without them,
                    ' the ImageFormat overload picks the encoder.
                    BitmapDescriptor.GdiPlusBitmap.Save(Stream, GetEncoderInfo(GetImageFormatMimeFromDocumentFormat(ImageFormat)), encoderParameters)
                Else
                    BitmapDescriptor.GdiPlusBitmap.Save(Stream, GetImageFormatFromDocumentFormat(ImageFormat))
                End If
            Catch ex As Exception
                status = ToGdPictureStatus(ex)
            End Try

        Else
            Dim i As Integer, j As Integer = 0

            BitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
            If BitmapDescriptor Is Nothing Then Return GdPictureStatus.InvalidParameter

            If bMultiBitmap Then
                oImgManager.UpdateSelectedBitmap(ImageID, "TIFF", False)

                Dim nEncoderGdipCompression As TorsaLio.Gdiplus.GdiplusGlobals.GdipTiffCompression
                For i = 0 To BitmapDescriptor.MultiBitmap.BitmapCount - 1
                    ' Pages without a stream are skipped, and after the first failure no further
                    ' page is loaded.
                    If Not BitmapDescriptor.MultiBitmap.BitmapStreams(i) Is Nothing And status = GdPictureStatus.OK Then
                        status = LoadFromStream(nImage, BitmapDescriptor.MultiBitmap.BitmapStreams(i), False, True, True, False, DocumentFormat.DocumentFormatUNKNOWN)
                        If status = GdPictureStatus.OK Then
                            nEncoderGdipCompression = AdjustGdipTiffCompression(nImage, CType(nEncoderParameter, TorsaLio.Gdiplus.GdiplusGlobals.GdipTiffCompression))
                            j += 1
                            ' j counts loaded pages, so the first page that loads becomes the host
                            ' even if earlier pages had no stream.
                            If j = 1 Then
                                Dim params As New System.Drawing.Imaging.EncoderParameters(2)
                                nFirstEncoded = nImage
                                WriteImagePropertiesTags(nFirstEncoded)
                                ' The first page is saved with the GDI+ MultiFrame save flag,
                                ' which starts a multiframe TIFF in the stream.
                                ' That image then stays the host that every later page is appended
                                ' through.
                                params.Param(0) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, CLng(System.Drawing.Imaging.EncoderValue.MultiFrame))
                                params.Param(1) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CLng(nEncoderGdipCompression))
                                Try
                                    oImgManager.GetGdPictureImage(nFirstEncoded, False).GdiPlusBitmap.Save(Stream, GetEncoderInfo("image/tiff"), params)
                                Catch ex As Exception
                                    status = ToGdPictureStatus(ex)
                                End Try
                            Else
                                Dim params As New System.Drawing.Imaging.EncoderParameters(2)
                                ' Later pages use SaveAdd with the FrameDimensionPage save flag,
                                ' so each becomes a new page after the host
                                ' frame. Compression is computed for each page because
                                ' AdjustGdipTiffCompression is given that page's image.
                                params.Param(0) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, CLng(System.Drawing.Imaging.EncoderValue.FrameDimensionPage))
                                params.Param(1) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CLng(nEncoderGdipCompression))
                                Try
                                    oImgManager.GetGdPictureImage(nFirstEncoded, False).GdiPlusBitmap.SaveAdd(oImgManager.GetGdPictureImage(nImage, False).GdiPlusBitmap, params)
                                Catch ex As Exception
                                    status = ToGdPictureStatus(ex)
                                End Try
                                ' Each appended page image is released once it is added; only the
                                ' host stays alive until the end.
                                DisposeImage(nImage)
                            End If
                        End If
                    End If
                Next i

                ' nFirstEncoded stays 0 when no page stream was loaded, and then there is nothing
                ' to release. The Flush save flag ends the multiframe TIFF in the stream;
                ' libgdiplus writes it whole in Save and has no SaveAdd.
                If Not nFirstEncoded = 0 AndAlso Not TorreZo.Gdiplus.GdiplusScan0Shadow.IsLibgdiplus Then
                    Dim params As New System.Drawing.Imaging.EncoderParameters(1)
                    params.Param(0) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, CLng(System.Drawing.Imaging.EncoderValue.Flush))
                    Try
                        oImgManager.GetGdPictureImage(nFirstEncoded, False).GdiPlusBitmap.SaveAdd(params)
                    Catch ex As Exception
                        status = ToGdPictureStatus(ex)
                    End Try
                End If
                If Not nFirstEncoded = 0 Then DisposeImage(nFirstEncoded)
            End If


        End If

        Return status

    End Function

#End Region

    ''' <summary>
    ''' Saves through SaveAsByteArray and turns the bytes into a string with code page 1252. That
    ''' encoding is single-byte, so each byte gives one character and the string length equals
    ''' nImageArraySize. sImageString is left unchanged on failure.
    ''' </summary>
    Friend Function SaveAsString(ImageID As Integer, ByRef sImageString As String, ImageFormat As DocumentFormat, Optional nEncoderParameter As Integer = 0) As GdPictureStatus
        Dim bImgArr(0) As Byte
        Dim nImageArraySize As Integer
        Dim status As GdPictureStatus
        status = SaveAsByteArray(ImageID, nImageArraySize, bImgArr, ImageFormat, nEncoderParameter)
        If status = GdPictureStatus.OK Then
            sImageString = Encoding.GetEncoding(1252).GetString(bImgArr, 0, nImageArraySize)
        End If
        Return status
    End Function

#Region "Public Members"

#Region "Interpolation"
#Region "Gdiplus proxy"
    ''' <summary>
    ''' The GDI+ status is cast straight to GdPictureStatus, with no remapping.
    ''' </summary>
    Friend Function SetInterpolationMode(graphics As IntPtr, nInterpolationMode As Integer) As GdPictureStatus
        Return CType(GdipSetInterpolationMode(graphics, nInterpolationMode), GdPictureStatus)
    End Function

#End Region
#End Region

#Region "Resolution"

    ''' <summary>
    ''' Sets the image's horizontal and vertical resolution both in its property tags and on the
    ''' underlying GDI+ bitmap. Each tag value is a rational: a numerator and a denominator, each a
    ''' 32-bit integer.
    ''' </summary>
    Friend Function SetResolution(ImageID As Integer, nHorizontalresolution As Single, nVerticalresolution As Single, Optional bNoUpdateWrappedImage As Boolean = False) As GdPictureStatus

        Dim ltmp(1) As Integer
        ' Only the first 8 bytes of tmp are filled, by the two integers copied in. The array is
        ' pinned so Marshal.Copy can write into it by address.
        Dim tmp(8) As Byte

        Dim tmphdl As GCHandle = GCHandle.Alloc(tmp, GCHandleType.Pinned)

        ImageForceValidation(ImageID)

        Dim nSngDecCount As Integer = GetSngDecCount(nHorizontalresolution)

        ' With n taken from GetSngDecCount, the numerator is the value times 10^n and the
        ' denominator is 10^n. For example 96.5 with n = 1 gives 965/10, and 300 with n = 0 gives
        ' 300/1.
        ltmp(0) = CInt((nHorizontalresolution * Math.Pow(10, nSngDecCount)))
        ltmp(1) = CInt(Math.Pow(10, nSngDecCount))

        Marshal.Copy(ltmp, 0, tmphdl.AddrOfPinnedObject, 2)
        TagsSetValueB(ImageID, Tags.tagXResolution, TagType.TagTypeRational, tmp, False)

        nSngDecCount = GetSngDecCount(nVerticalresolution)

        ltmp(0) = CInt((nVerticalresolution * Math.Pow(10, nSngDecCount)))
        ltmp(1) = CInt(Math.Pow(10, nSngDecCount))

        Marshal.Copy(ltmp, 0, tmphdl.AddrOfPinnedObject, 2)
        ' tmp is a managed array, so it still holds the Y rational after the pin is released.
        tmphdl.Free()
        TagsSetValueB(ImageID, Tags.TagYResolution, TagType.TagTypeRational, tmp, False)

        Dim imgPixelFormat As PixelFormat
        Dim hGraphics As IntPtr
        ' A graphics context is taken and released at once, only for non-indexed images whose
        ' pixels come from a GDI+ file source. Nothing is drawn through it.
        If (oImgManager.GetGdPictureImage(ImageID, True).PixelSource = PixelSource.FileSourceGdip AndAlso GetGdPictureImagePixelFormat(ImageID, imgPixelFormat) = GdPictureStatus.OK AndAlso Not IsPixelFormatIndexed(imgPixelFormat) AndAlso
                            GetImageGraphicsContext(ImageID, hGraphics, PixelFormat.Undefined, False) = GdPictureStatus.OK) Then
            DeleteGraphics(hGraphics)
        End If

        Dim status As GdPictureStatus
        ' The GDI+ resolution is set after the tags, and its status is what the method returns;
        ' the tag writes report no status here.
        status = CType(GdipBitmapSetResolution(oImgManager.GetGdipImageFromGdPictureImage(ImageID), nHorizontalresolution, nVerticalresolution), GdPictureStatus)
        ' MarkAsEdited runs only on success and only when bNoUpdateWrappedImage is false.
        If (status = GdPictureStatus.OK And Not bNoUpdateWrappedImage) Then
            MarkAsEdited(ImageID)
        End If
        Return status

    End Function

#End Region

#Region "SmoothingMode"

    ''' <summary>
    ''' The GDI+ status is cast straight to GdPictureStatus, with no remapping.
    ''' </summary>
    Friend Function SetSmoothingMode(graphics As IntPtr, nSmoothingMode As Integer) As GdPictureStatus
        Return CType(GdipSetSmoothingMode(graphics, nSmoothingMode), GdPictureStatus)
    End Function

#End Region


    Friend Sub UpdateGdPictureImage(ImageToUpdateID As Integer, NewImageID As Integer)
        oImgManager.UpdateGdPictureImage(ImageToUpdateID, NewImageID)
    End Sub

#End Region

    ''' <summary>
    ''' Returns true for a missing descriptor, so an unknown ID counts as not writable. Otherwise it
    ''' is true only for a TIFF, JB2 or GIF multi-bitmap marked read-only.
    ''' </summary>
    Friend Function IsReadOnlyMultiBitmap(ImageID As Integer) As Boolean
        Dim BitmapDescriptor As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)

        If BitmapDescriptor Is Nothing Then Return True

        Return (BitmapDescriptor.IsMultiBitmapTiff Or BitmapDescriptor.IsMultiBitmapJB2 Or BitmapDescriptor.IsMultiBitmapGif) And BitmapDescriptor.MultiBitmap.IsReadOnly

    End Function

    ''' <summary>
    ''' Clears the read-only flag of any multi-bitmap that IsReadOnlyMultiBitmap accepts, whether
    ''' TIFF, JB2 or GIF. An image that is already editable, is no multi-bitmap or is unknown
    ''' returns InvalidParameter.
    ''' </summary>
    Friend Function ToEditableMultiTiffBitmap(ImageID As Integer) As GdPictureStatus
        If IsReadOnlyMultiBitmap(ImageID) Then
            Dim status As GdPictureStatus = GdPictureStatus.OK
            Dim BitmapDescriptor As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
            If BitmapDescriptor Is Nothing Then Return GdPictureStatus.InvalidParameter
            BitmapDescriptor.MultiBitmap.IsReadOnly = False
            Return status
        Else
            Return GdPictureStatus.InvalidParameter
        End If
    End Function

    ''' <summary>
    ''' PageNo is one-based and is converted to the zero-based index the format-specific selectors
    ''' take; PageNo = 1 selects index 0. GIF is tested before TIFF and JB2.
    ''' </summary>
    Friend Function SelectPageInMultiBitmap(ImageID As Integer, PageNo As Integer) As GdPictureStatus
        If GifIsMultiBitmapGif(ImageID) Then
            Return GifSelectFrame(ImageID, PageNo - 1)
        ElseIf TiffIsMultiBitmapTiff(ImageID) Then
            Return TiffSelectPage(ImageID, PageNo - 1)
        ElseIf JB2IsMultiBitmapJB2(ImageID) Then
            Return JB2SelectPage(ImageID, PageNo - 1)
        Else
            Return GdPictureStatus.InvalidParameter
        End If

    End Function

    ''' <summary>
    ''' Returns the selected page as a one-based number, or DefaultPage when the image is no
    ''' multi-bitmap; for example a TIFF with index 2 selected returns 3.
    ''' </summary>
    Friend Function GetCurrentPageInMultiBitmap(ImageID As Integer, DefaultPage As Integer) As Integer
        If TiffIsMultiBitmapTiff(ImageID) Then
            Return TiffGetSelectedPage(ImageID) + 1
        ElseIf GifIsMultiBitmapGif(ImageID) Then
            Return GifGetSelectedFrame(ImageID) + 1
        ElseIf JB2IsMultiBitmapJB2(ImageID) Then
            Return JB2GetSelectedPage(ImageID) + 1
        Else
            Return DefaultPage
        End If
    End Function

    ''' <summary>
    ''' The status of each page-count call is ignored. DefaultPageCount is returned only when the
    ''' image is none of the three multi-bitmap kinds.
    ''' </summary>
    Friend Function GetPageCountInMultiBitmap(ImageID As Integer, DefaultPageCount As Integer) As Integer
        Dim nPageCount As Integer
        If TiffIsMultiBitmapTiff(ImageID) Then
            TiffGetPageCount(ImageID, nPageCount)
            Return nPageCount
        ElseIf GifIsMultiBitmapGif(ImageID) Then
            GifGetFrameCount(ImageID, nPageCount)
            Return nPageCount
        ElseIf JB2IsMultiBitmapJB2(ImageID) Then
            JB2GetPageCount(ImageID, nPageCount)
            Return nPageCount
        Else
            Return DefaultPageCount
        End If
    End Function

    ''' <summary>
    ''' True for any of the three multi-bitmap kinds, read-only or not, and false for an unknown ID.
    ''' </summary>
    Friend Function IsMultiBitmap(ImageID As Integer) As Boolean
        Dim BitmapDescriptor As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)

        If BitmapDescriptor Is Nothing Then Return False

        Return BitmapDescriptor.IsMultiBitmapTiff Or BitmapDescriptor.IsMultiBitmapJB2 Or BitmapDescriptor.IsMultiBitmapGif
    End Function

    Friend Function IsEditableMultiBitmap(ImageID As Integer) As Boolean
        Dim BitmapDescriptor As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
        If BitmapDescriptor Is Nothing Then Return False
        ' AndAlso keeps MultiBitmap from being read unless one of the multi-bitmap flags is set.
        If (BitmapDescriptor.IsMultiBitmapTiff Or BitmapDescriptor.IsMultiBitmapJB2 Or BitmapDescriptor.IsMultiBitmapGif) AndAlso BitmapDescriptor.MultiBitmap.IsReadOnly = False Then
            Return True
        Else
            Return False
        End If
    End Function

#Region "Tiff multipage file support"
    ''' <summary>
    ''' For a non-TIFF image the count is set to 0 and UnsupportedImageFormat is returned. A missing
    ''' descriptor leaves nPagesCount untouched.
    ''' </summary>
    Friend Function TiffGetPageCount(ImageID As Integer, ByRef nPagesCount As Integer) As GdPictureStatus
        Dim BitmapDescriptor As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)

        If BitmapDescriptor Is Nothing Then Return GdPictureStatus.InvalidParameter

        If BitmapDescriptor.IsMultiBitmapTiff Then
            nPagesCount = BitmapDescriptor.MultiBitmap.BitmapCount
            Return GdPictureStatus.OK
        Else
            nPagesCount = 0
            Return GdPictureStatus.UnsupportedImageFormat
        End If
    End Function

    ''' <summary>
    ''' Returns false for an unknown ID, whereas IsReadOnlyMultiBitmap returns true for one.
    ''' </summary>
    Friend Function TiffIsMultiBitmapTiff(ImageID As Integer) As Boolean
        Dim BitmapDescriptor As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)

        If BitmapDescriptor Is Nothing Then Return False

        Return BitmapDescriptor.IsMultiBitmapTiff
    End Function

    Friend Function TiffIsEditableMultiBitmapTiff(ImageID As Integer) As Boolean
        Dim BitmapDescriptor As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)

        If BitmapDescriptor Is Nothing Then Return False

        Return BitmapDescriptor.IsMultiBitmapTiff And Not BitmapDescriptor.MultiBitmap.IsReadOnly
    End Function

    ''' <summary>
    ''' nPage is zero-based, as SelectPageInMultiBitmap passes it. This and the Tiff wrappers below
    ''' forward to the shared multi-bitmap helpers and name TIFF as the format.
    ''' </summary>
    Friend Function TiffSelectPage(ImageID As Integer, nPage As Integer) As GdPictureStatus
        Return SelectBitmapInMultiBitmap(ImageID, nPage, "TIFF")
    End Function

    Friend Function TiffCreateFromImage(ImageID As Integer, ByRef nCreatedImage As Integer) As GdPictureStatus
        Return CreateMultiBitmapFromImage(ImageID, nCreatedImage, DocumentFormat.DocumentFormatTIFF)
    End Function

    Friend Function TiffInsertPageFromFile(ImageID As Integer, nPosition As Integer, sFilePath As String, Optional bICM As Boolean = False) As GdPictureStatus
        Return InsertPageFromFileToMultiBitmap(ImageID, nPosition, sFilePath, bICM, "TIFF")
    End Function

    Friend Function TiffDeletePage(ImageID As Integer, nPosition As Integer) As GdPictureStatus
        Return DeletePageInMultiBitmap(ImageID, nPosition, "TIFF")
    End Function

    Friend Function TiffSwapPages(ImageID As Integer, nPage1 As Integer, nPage2 As Integer) As GdPictureStatus
        Return SwapPagesInMultiBitmap(ImageID, nPage1, nPage2, "TIFF")
    End Function

    Friend Function TiffMovePage(ImageID As Integer, nPage As Integer, nDestination As Integer) As GdPictureStatus
        Return MovePageInMultiBitmap(ImageID, nPage, nDestination, "TIFF")
    End Function

    Friend Function TiffInsertPageFromImage(ImageID As Integer, nPosition As Integer, nImageAdd As Integer) As GdPictureStatus
        Return InsertPageFromImageToMultiBitmap(ImageID, nPosition, nImageAdd, "TIFF")
    End Function

    ''' <summary>
    ''' Returns the zero-based selected index for a TIFF multi-bitmap, -1 for any other image, and 0
    ''' when the descriptor is missing.
    ''' </summary>
    Friend Function TiffGetSelectedPage(ImageID As Integer) As Integer
        Dim nPage As Integer = -1
        Dim BitmapDescriptor As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
        If BitmapDescriptor Is Nothing Then Return 0
        If BitmapDescriptor.IsMultiBitmapTiff Then nPage = BitmapDescriptor.MultiBitmap.IdxSelectedBitmap
        Return nPage
    End Function

    ''' <summary>
    ''' Makes the zero-based nPage the active frame of the GDI+ bitmap along the page dimension. An
    ''' exception from GDI+, such as one for an out-of-range page, is returned as a status.
    ''' </summary>
    Private Function TiffSelectPageGdip(ImageID As Integer, nPage As Integer) As GdPictureStatus
        Dim status As GdPictureStatus = GdPictureStatus.OK
        Dim BitmapDescriptor As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
        If BitmapDescriptor Is Nothing Then Return GdPictureStatus.InvalidParameter
        Try
            BitmapDescriptor.GdiPlusBitmap.SelectActiveFrame(System.Drawing.Imaging.FrameDimension.Page, nPage)
        Catch ex As Exception
            status = ToGdPictureStatus(ex)
        End Try
        Return status
    End Function

#End Region

#Region "JB2 Bitmaps"

    Friend Function JB2IsMultiBitmapJB2(ImageID As Integer) As Boolean
        Dim BitmapDescriptor As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)

        If BitmapDescriptor Is Nothing Then Return False

        Return BitmapDescriptor.IsMultiBitmapJB2
    End Function

    Friend Function JB2IsEditableMultiBitmapJB2(ImageID As Integer) As Boolean
        Dim BitmapDescriptor As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)

        If BitmapDescriptor Is Nothing Then Return False

        Return BitmapDescriptor.IsMultiBitmapJB2 And Not BitmapDescriptor.MultiBitmap.IsReadOnly
    End Function

    ''' <summary>
    ''' Works like TiffGetPageCount, but for JB2: any other image gets a count of 0 and
    ''' UnsupportedImageFormat.
    ''' </summary>
    Friend Function JB2GetPageCount(ImageID As Integer, ByRef nPagesCount As Integer) As GdPictureStatus
        Dim BitmapDescriptor As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)

        If BitmapDescriptor Is Nothing Then Return GdPictureStatus.InvalidParameter

        If BitmapDescriptor.IsMultiBitmapJB2 Then
            nPagesCount = BitmapDescriptor.MultiBitmap.BitmapCount
            Return GdPictureStatus.OK
        Else
            nPagesCount = 0
            Return GdPictureStatus.UnsupportedImageFormat
        End If
    End Function

#End Region


End Module
End Namespace
