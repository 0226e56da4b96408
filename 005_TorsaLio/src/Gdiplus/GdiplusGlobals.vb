' Saves images held by the shared bitmap manager through GDI+ encoders to files or streams as
' TIFF, JPEG, BMP, PNG or GIF, and returns a TorreZoStatus for each call. Public save functions
' pick an encoder and parameters, then pass them to private SaveImageToFile or SaveImageToStream
' overloads that look up the image by ID and map exceptions to statuses. TIFF compression requests
' are first resolved against the image's bit depth by AdjustGdipTiffCompression. Multi-page TIFF
' output needs three steps in order: BeginMultiPageTIFF, then AddPageToMultiPageTIFF once per
' extra page, then EndMultiPageTIFF, all using the same reference ImageID.
Imports System.IO

Namespace Gdiplus
    Friend Module GdiplusGlobals

        ''' <summary>
        ''' The numeric values match the GDI+ EncoderValue compression codes, so a member can be
        ''' passed to the Compression encoder parameter after CLng. AUTO is not a codec value; every
        ''' encoder path here runs it through AdjustGdipTiffCompression first, which replaces it
        ''' with CCITT4 or LZW.
        ''' </summary>
        Friend Enum GdipTiffCompression
            GdipTiffCompressionLZW = 2
            GdipTiffCompressionCCITT3 = 3
            GdipTiffCompressionCCITT4 = 4
            GdipTiffCompressionRLE = 5
            GdipTiffCompressionNone = 6
            GdipTiffCompressionAUTO = &H10000
        End Enum

        ''' <summary>
        ''' Maps a requested compression onto one the encoder can apply to this image's pixel depth,
        ''' returning the resolved value. Examples: AUTO on a 1-bit image gives CCITT4 (4), AUTO on
        ''' a 24-bit image gives LZW (2), CCITT3 on an 8-bit image gives LZW, RLE on a 1-bit image
        ''' stays RLE (5).
        ''' </summary>
        Friend Function AdjustGdipTiffCompression(ImageID As Integer, PageComp As GdipTiffCompression) As GdipTiffCompression
            Dim oPixelDepth As Integer
            ' The depth is read before branching but only the AUTO and CCITT/RLE branches use it.
            Call Globals.GdPictureBitmapManager.GetBitDepth(ImageID, oPixelDepth)
            ' Zero is not an enum member; it is treated the same as an explicit request for no
            ' compression.
            If PageComp = 0 Or PageComp = GdipTiffCompression.GdipTiffCompressionNone Then
                PageComp = GdipTiffCompression.GdipTiffCompressionNone
            ElseIf PageComp = GdipTiffCompression.GdipTiffCompressionAUTO Then
                If oPixelDepth = 1 Then
                    PageComp = GdipTiffCompression.GdipTiffCompressionCCITT4
                Else
                    PageComp = GdipTiffCompression.GdipTiffCompressionLZW
                End If
            ElseIf PageComp = GdipTiffCompression.GdipTiffCompressionRLE Or _
            PageComp = GdipTiffCompression.GdipTiffCompressionCCITT3 Or _
            PageComp = GdipTiffCompression.GdipTiffCompressionCCITT4 Then
                ' CCITT and RLE are bilevel schemes, so any depth above 1 bit falls back to LZW.
                If oPixelDepth > 1 Then
                    PageComp = GdipTiffCompression.GdipTiffCompressionLZW
                End If
            Else
                PageComp = GdipTiffCompression.GdipTiffCompressionLZW
            End If
            Return PageComp
        End Function

        ''' <summary>
        ''' Wraps a native GDI+ image handle in a managed Bitmap using non-public members found
        ''' through reflection, so it works on runtimes that expose either entry point.
        ''' </summary>
        Friend Function GetBitmapFromGdip(ByVal GdiplusImage As IntPtr) As Drawing.Bitmap
            Dim oBitmapType As Type = GetType(System.Drawing.Bitmap)
            ' Mono's Bitmap has no FromGDIplus: it wraps a GDI+ image handle through its internal
            ' Bitmap(IntPtr) constructor instead.
            Dim fromGdiplus As Reflection.MethodInfo = oBitmapType.GetMethod("FromGDIplus", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic, Nothing, New Type() {GetType(IntPtr)}, Nothing)
            If fromGdiplus Is Nothing Then
                Dim ctor As Reflection.ConstructorInfo = oBitmapType.GetConstructor(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic, Nothing, New Type() {GetType(IntPtr)}, Nothing)
                Return CType(ctor.Invoke(New Object() {GdiplusImage}), Drawing.Bitmap)
            End If
            ' On runtimes where the static FromGDIplus(IntPtr) lookup succeeded, it is invoked by
            ' name and its result returned as the Bitmap.
            Return oBitmapType.InvokeMember("FromGDIplus", Reflection.BindingFlags.InvokeMethod Or Reflection.BindingFlags.Static Or _
            Reflection.BindingFlags.NonPublic, Nothing, Nothing, New Object() {GdiplusImage})
        End Function

        ''' <summary>
        ''' Returns the first installed encoder whose MIME type matches exactly, such as
        ''' "image/tiff", or Nothing when none does.
        ''' </summary>
        Friend Function GetEncoderInfo(ByVal mimeType As String) As Drawing.Imaging.ImageCodecInfo
            Dim j As Integer
            Dim encoders As Drawing.Imaging.ImageCodecInfo() = Drawing.Imaging.ImageCodecInfo.GetImageEncoders
            For j = 0 To encoders.Length - 1
                If encoders(j).MimeType = mimeType Then
                    Return encoders(j)
                End If
            Next j
            Return Nothing
        End Function

        ''' <summary>
        ''' Saves using a built-in ImageFormat with default encoder settings. The file path is
        ''' checked for access and made absolute before the image is fetched; any exception from
        ''' Save becomes a status through ToGdPictureStatus.
        ''' </summary>
        Private Function SaveImageToFile(ImageID As Integer, ByVal FileName As String, ByVal format As Drawing.Imaging.ImageFormat) As TorreZoStatus
            Dim oStatus As TorreZoStatus = modHelper.CheckFileAccess(FileName)
            If oStatus <> TorreZoStatus.OK Then Return oStatus
            FileName = modHelper.GetFullPath(FileName)
            Dim oBitmap As GdPictureBitmapDescriptor = Globals.GdPictureBitmapManager.oImgManager.GetGdPictureImage(ImageID, True)
            If oBitmap Is Nothing Then
                Return TorreZoStatus.InvalidParameter
            Else
                Try
                    oBitmap.GdiPlusBitmap.Save(FileName, format)
                Catch ex As Exception
                    oStatus = modHelper.ToGdPictureStatus(ex)
                End Try
            End If
            Return oStatus
        End Function

        ''' <summary>
        ''' Same flow as the ImageFormat overload, but the encoder is chosen by MIME type and
        ''' receives the caller's encoder parameters, which is how compression, quality, transform
        ''' and multi-frame flags reach GDI+.
        ''' </summary>
        Private Function SaveImageToFile(ImageID As Integer, ByVal FileName As String, ByVal MimeType As String, ByVal encoderParams As System.Drawing.Imaging.EncoderParameters) As TorreZoStatus
            Dim oStatus As TorreZoStatus = modHelper.CheckFileAccess(FileName)
            If oStatus <> TorreZoStatus.OK Then Return oStatus
            FileName = modHelper.GetFullPath(FileName)
            Dim oBitmap As GdPictureBitmapDescriptor = Globals.GdPictureBitmapManager.oImgManager.GetGdPictureImage(ImageID, True)
            If oBitmap Is Nothing Then
                Return TorreZoStatus.InvalidParameter
            Else
                Try
                    oBitmap.GdiPlusBitmap.Save(FileName, GetEncoderInfo(MimeType), encoderParams)
                Catch ex As Exception
                    oStatus = modHelper.ToGdPictureStatus(ex)
                End Try
            End If
            Return oStatus
        End Function

        ''' <summary>
        ''' Unlike the other file overloads, this one calls the native GdipSaveImageToFile2 on the
        ''' image's GDI+ handle and returns the native status directly, without making the path
        ''' absolute and without an exception handler.
        ''' </summary>
        Private Function SaveImageToFile(ImageID As Integer, ByVal FileName As String, ByVal MimeType As String) As TorreZoStatus
            Dim i As Integer
            Dim oEncoderGuid As Guid
            Dim oStatus As TorreZoStatus = modHelper.CheckFileAccess(FileName)
            If oStatus <> TorreZoStatus.OK Then Return oStatus
            Dim miCodecInfo() As System.Drawing.Imaging.ImageCodecInfo = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders
            Dim imagesCount As Integer = miCodecInfo.Length
            ' The loop does not stop at a match, so if several encoders share the MIME type, the
            ' last one's Clsid is used.
            For i = 0 To imagesCount - 1
                If miCodecInfo(i).MimeType = MimeType Then oEncoderGuid = miCodecInfo(i).Clsid
            Next i
            oStatus = GdiPlusImports.GdipSaveImageToFile2(Globals.GdPictureBitmapManager.GetGdiplusImage(ImageID), FileName, oEncoderGuid, IntPtr.Zero)
            Return oStatus
        End Function

        ''' <summary>
        ''' Stream counterpart of the ImageFormat file save; there is no file access check, and the
        ''' stream is written at whatever state the caller left it in.
        ''' </summary>
        Private Function SaveImageToStream(ImageID As Integer, ByVal stream As System.IO.Stream, ByVal format As System.Drawing.Imaging.ImageFormat) As TorreZoStatus
            Dim oStatus As TorreZoStatus = TorreZoStatus.OK
            Dim oBitmap As GdPictureBitmapDescriptor = Globals.GdPictureBitmapManager.oImgManager.GetGdPictureImage(ImageID, True)
            If oBitmap Is Nothing Then
                Return TorreZoStatus.InvalidParameter
            Else
                Try
                    oBitmap.GdiPlusBitmap.Save(stream, format)
                Catch ex As Exception
                    oStatus = modHelper.ToGdPictureStatus(ex)
                End Try
            End If
            Return oStatus
        End Function

        ''' <summary>
        ''' Stream counterpart of the encoder-parameter file save, used by the TIFF and
        ''' quality-controlled JPEG stream paths.
        ''' </summary>
        Private Function SaveImageToStream(ImageID As Integer, ByVal stream As System.IO.Stream, ByVal MimeType As String, ByVal encoderParams As System.Drawing.Imaging.EncoderParameters) As TorreZoStatus
            Dim oStatus As TorreZoStatus = TorreZoStatus.OK
            Dim oBitmap As GdPictureBitmapDescriptor = Globals.GdPictureBitmapManager.oImgManager.GetGdPictureImage(ImageID, True)
            If oBitmap Is Nothing Then
                Return TorreZoStatus.InvalidParameter
            Else
                Try
                    oBitmap.GdiPlusBitmap.Save(stream, GetEncoderInfo(MimeType), encoderParams)
                Catch ex As Exception
                    oStatus = modHelper.ToGdPictureStatus(ex)
                End Try
            End If
            Return oStatus
        End Function

        '*********************
        '*   PUBLIC ZONE     *
        '*********************

#Region "GdiPlus Public TIFF functions"
        ''' <summary>
        ''' Starts a multi-page TIFF by saving the reference image as the first page with the
        ''' MultiFrame flag. The file remains tied to this bitmap until EndMultiPageTIFF sends
        ''' Flush.
        ''' </summary>
        Friend Function BeginMultiPageTIFF(ImageID As Integer, FilePath As String, TIFFCompression As GdipTiffCompression) As TorreZoStatus
            Dim oBitmap As GdPictureBitmapDescriptor = Globals.GdPictureBitmapManager.oImgManager.GetGdPictureImage(ImageID, False)
            If oBitmap Is Nothing Then Return TorreZoStatus.InvalidParameter
            Dim oStatus As TorreZoStatus = TorreZoStatus.OK
            ' The adjusted value is used only for this first page.
            Dim oCompression As GdipTiffCompression = AdjustGdipTiffCompression(ImageID, TIFFCompression)
            Call Globals.GdPictureBitmapManager.WriteImagePropertiesTags(ImageID)
            ' The raw requested compression is stored rather than the adjusted one, so
            ' AddPageToMultiPageTIFF can adjust it again for each added page's own bit depth. For
            ' example, AUTO becomes CCITT4 for a 1-bit page and LZW for a color page.
            oBitmap.GdipMultiTiffOutputConf.Compression = TIFFCompression
            Dim oParameters As New Drawing.Imaging.EncoderParameters(2)
            ' MultiFrame opens the file for more frames.
            oParameters.Param(0) = New Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, CLng(System.Drawing.Imaging.EncoderValue.MultiFrame))
            oParameters.Param(1) = New Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CLng(oCompression))
            oStatus = SaveImageToFile(ImageID, FilePath, "image/tiff", oParameters)
            Return oStatus
        End Function

        ''' <summary>
        ''' Appends ImageIDAdded as the next page of the TIFF that BeginMultiPageTIFF opened on
        ''' ImageID's bitmap. Calling it before Begin or after End leads SaveAdd to fail, which
        ''' surfaces here as GenericError.
        ''' </summary>
        Friend Function AddPageToMultiPageTIFF(ImageID As Integer, ImageIDAdded As Integer) As TorreZoStatus
            Dim oStatus As TorreZoStatus = TorreZoStatus.OK
            Dim oBitmapReference As GdPictureBitmapDescriptor = Globals.GdPictureBitmapManager.oImgManager.GetGdPictureImage(ImageID, False)
            If oBitmapReference Is Nothing Then Return TorreZoStatus.InvalidParameter
            Dim oAddedBitmap As GdPictureBitmapDescriptor = Globals.GdPictureBitmapManager.oImgManager.GetGdPictureImage(ImageIDAdded, True)
            If oAddedBitmap Is Nothing Then Return TorreZoStatus.InvalidParameter
            Try
                ' Compression comes from the configuration stored at Begin, but it is resolved
                ' against the added image's pixel depth, not the reference image's.
                Dim oCompression As GdipTiffCompression = AdjustGdipTiffCompression(ImageIDAdded, oBitmapReference.GdipMultiTiffOutputConf.Compression)
                Dim oParameters As New Drawing.Imaging.EncoderParameters(2)
                ' FrameDimensionPage adds the bitmap as the next page.
                oParameters.Param(0) = New Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, CLng(System.Drawing.Imaging.EncoderValue.FrameDimensionPage))
                oParameters.Param(1) = New Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CLng(oCompression))
                oBitmapReference.GdiPlusBitmap.SaveAdd(oAddedBitmap.GdiPlusBitmap, oParameters)
            Catch
                oStatus = TorreZoStatus.GenericError
            End Try
            Return oStatus
        End Function
        ''' <summary>
        ''' Closes the multi-page TIFF started on ImageID; until it runs, the output file is not
        ''' finished.
        ''' </summary>
        Friend Function EndMultiPageTIFF(ImageID As Integer) As TorreZoStatus
            Dim oBitmap As GdPictureBitmapDescriptor = Globals.GdPictureBitmapManager.oImgManager.GetGdPictureImage(ImageID, False)
            If oBitmap Is Nothing Then
                Return TorreZoStatus.InvalidParameter
            End If
            Dim oStatus As TorreZoStatus = TorreZoStatus.OK
            Dim oParameters As New Drawing.Imaging.EncoderParameters(1)
            ' Flush finishes and closes the file.
            oParameters.Param(0) = New Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, CLng(System.Drawing.Imaging.EncoderValue.Flush))
            Try
                oBitmap.GdiPlusBitmap.SaveAdd(oParameters)
            Catch
                oStatus = TorreZoStatus.GenericError
            End Try
            Return oStatus
        End Function
        ''' <summary>
        ''' Loads a JPEG through the GDI+ codec into a temporary image, re-saves it to the output
        ''' path with the Transformation encoder parameter, then disposes the temporary image
        ''' whether or not the save succeeded. If loading fails, its status is returned and nothing
        ''' is saved or disposed.
        ''' </summary>
        Friend Function TransformJPEG(sImagePath As String, sOutputImagePath As String, Transformation As Integer) As TorreZoStatus
            Dim imageID As Integer
            Dim oStatus As TorreZoStatus = TorreZoStatus.OK
            oStatus = Globals.GdPictureBitmapManager.LoadFromFileGdiPlusCodec(sImagePath, imageID, False, False, False)
            If oStatus = TorreZoStatus.OK Then
                Dim oParameters As New Drawing.Imaging.EncoderParameters(1)
                ' Transformation is passed to the encoder unchanged, so it must be one of the
                ' encoder's transform values.
                oParameters.Param(0) = New Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Transformation, CLng(Transformation))
                oStatus = SaveImageToFile(imageID, sOutputImagePath, "image/jpeg", oParameters)
                Call Globals.GdPictureBitmapManager.DisposeImage(imageID)
            End If
            Return oStatus
        End Function

        ''' <summary>
        ''' Single-page TIFF save to a file. Compression is resolved for the image's bit depth, and
        ''' WriteImagePropertiesTags runs first so its effect on the image is in place before
        ''' encoding.
        ''' </summary>
        Friend Function SaveAsTIFF(ImageID As Integer, ByVal FilePath As String, ByVal tnCompress As GdipTiffCompression) As TorreZoStatus
            Dim oParameters As New Drawing.Imaging.EncoderParameters(1)
            Dim PageComp As GdipTiffCompression = AdjustGdipTiffCompression(ImageID, tnCompress)
            Call Globals.GdPictureBitmapManager.WriteImagePropertiesTags(ImageID)
            oParameters.Param(0) = New Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CLng(PageComp))
            Return SaveImageToFile(ImageID, FilePath, "image/tiff", oParameters)
        End Function

        ''' <summary>
        ''' Stream version of the single-page TIFF save, with the same compression resolution and
        ''' property-tag step.
        ''' </summary>
        Friend Function SaveAsTIFF(ImageID As Integer, ByVal stream As System.IO.Stream, ByVal tnCompress As GdipTiffCompression) As TorreZoStatus
            Dim oParameters As New Drawing.Imaging.EncoderParameters(1)
            Dim PageComp As GdipTiffCompression = AdjustGdipTiffCompression(ImageID, tnCompress)
            Call Globals.GdPictureBitmapManager.WriteImagePropertiesTags(ImageID)
            oParameters.Param(0) = New Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CLng(PageComp))
            Return SaveImageToStream(ImageID, stream, "image/tiff", oParameters)
        End Function
#End Region

#Region "GdiPlus public Bitmap functions"
        ''' <summary>
        ''' BMP file save through the native MIME-type path. The stream overload below uses the
        ''' managed ImageFormat path instead.
        ''' </summary>
        Friend Function SaveAsBMP(ImageID As Integer, ByVal FilePath As String) As TorreZoStatus
            Call Globals.GdPictureBitmapManager.WriteImagePropertiesTags(ImageID)
            Return SaveImageToFile(ImageID, FilePath, "image/bmp")
        End Function
        Friend Function SaveAsBMP(ImageID As Integer, ByVal stream As System.IO.Stream) As TorreZoStatus
            Call Globals.GdPictureBitmapManager.WriteImagePropertiesTags(ImageID)
            Return SaveImageToStream(ImageID, stream, Drawing.Imaging.ImageFormat.Bmp)
        End Function

        ''' <summary>
        ''' PNG file save through the native MIME-type path, after property tags are written.
        ''' </summary>
        Friend Function SaveAsPNG(ImageID As Integer, ByVal FilePath As String) As TorreZoStatus
            Call Globals.GdPictureBitmapManager.WriteImagePropertiesTags(ImageID)
            Return SaveImageToFile(ImageID, FilePath, "image/png")
        End Function
        Friend Function SaveAsPNG(ImageID As Integer, ByVal stream As System.IO.Stream) As TorreZoStatus
            Call Globals.GdPictureBitmapManager.WriteImagePropertiesTags(ImageID)
            Return SaveImageToStream(ImageID, stream, Drawing.Imaging.ImageFormat.Png)
        End Function

        ''' <summary>
        ''' GIF file save through the native MIME-type path, after property tags are written.
        ''' </summary>
        Friend Function SaveAsGIF(ImageID As Integer, ByVal FilePath As String) As TorreZoStatus
            Call Globals.GdPictureBitmapManager.WriteImagePropertiesTags(ImageID)
            Return SaveImageToFile(ImageID, FilePath, "image/gif")
        End Function
        Friend Function SaveAsGIF(ImageID As Integer, ByVal stream As System.IO.Stream) As TorreZoStatus
            Call Globals.GdPictureBitmapManager.WriteImagePropertiesTags(ImageID)
            Return SaveImageToStream(ImageID, stream, Drawing.Imaging.ImageFormat.Gif)
        End Function

        ''' <summary>
        ''' Quality in 1..100 is sent to the JPEG encoder; any other value, such as 0 or 150, falls
        ''' back to a plain ImageFormat.Jpeg save with default settings. For example, 75 produces a
        ''' single Quality parameter of 75. Unlike the other formats, no property tags are written
        ''' first.
        ''' </summary>
        Friend Function SaveAsJPEG(ImageID As Integer, ByVal FilePath As String, ByVal Quality As Integer) As TorreZoStatus
            Dim oResult As TorreZoStatus
            If Quality > 0 And Quality <= 100 Then
                Dim encoderParameter As Drawing.Imaging.EncoderParameter = New Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Quality, CLng(Quality))
                Dim encoderParams As System.Drawing.Imaging.EncoderParameters = New System.Drawing.Imaging.EncoderParameters(1)
                encoderParams.Param(0) = encoderParameter
                oResult = SaveImageToFile(ImageID, FilePath, "image/jpeg", encoderParams)
            Else
                oResult = SaveImageToFile(ImageID, FilePath, System.Drawing.Imaging.ImageFormat.Jpeg)
            End If
            Return oResult
        End Function

        ''' <summary>
        ''' Stream version of the JPEG save, using the same 1..100 quality rule and the same
        ''' fallback to default encoder settings.
        ''' </summary>
        Friend Function SaveAsJPEG(ImageID As Integer, ByVal stream As System.IO.Stream, ByVal Quality As Integer) As TorreZoStatus
            Dim oResult As TorreZoStatus
            If Quality > 0 And Quality <= 100 Then
                Dim encoderParameter As Drawing.Imaging.EncoderParameter = New Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Quality, CLng(Quality))
                Dim encoderParams As System.Drawing.Imaging.EncoderParameters = New System.Drawing.Imaging.EncoderParameters(1)
                encoderParams.Param(0) = encoderParameter
                oResult = SaveImageToStream(ImageID, stream, "image/jpeg", encoderParams)
            Else
                oResult = SaveImageToStream(ImageID, stream, System.Drawing.Imaging.ImageFormat.Jpeg)
            End If
            Return oResult
        End Function
#End Region

    End Module
End Namespace
