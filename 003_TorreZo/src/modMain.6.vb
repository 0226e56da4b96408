' Encodes images held in the module's bitmap table (m_arGdPictureBitmap) into streams, strings or
' TIFF files, and reads or writes their property tags, resolution and multi-page TIFF state.
' Editable multi-page documents keep each page as its own encoded stream; the save paths decode
' those streams one at a time into temporary images. The first page opens a multi-frame encoder,
' later pages are appended and disposed, and a final flush or close completes the output. Before
' any save, a page marked as edited is written back into its stream with TiffUpdateSelectedBitmap,
' so the output matches what callers last drew. Tag setters parse comma-separated text into typed
' arrays and hand them to SetPropertyItem.
Imports System.Drawing.Imaging

Partial Module modMain

#Region "Declarations"


#End Region

    ''' <summary>
    ''' Encodes nImage into a new MemoryStream returned through Stream. A single image, or any image
    ''' when bNoMultiBitmap is True, is saved in one call. An editable multi-page TIFF saved as TIFF
    ''' is rebuilt page by page as a multi-frame TIFF. nStatus keeps its zero default unless a step
    ''' fails, and the loop test and the final return both treat that value as OK.
    ''' </summary>
    Public Function SaveAsStream(ByVal nImage As Integer, ByRef Stream As System.IO.Stream, ByVal ImageFormat As DocumentFormat, ByVal nEncoderParameter As Integer, ByVal bModCall As Boolean, ByVal bNoMultiBitmap As Boolean) As GdPictureStatus
        Dim nStatus As GdPictureStatus
        Dim nPageImage As Integer, nFirstImage As Integer
        Dim bMultiBitmap As Boolean, bUseEncoder As Boolean
        Dim EncoderParams As New EncoderParameters()
        bUseEncoder = False
        ' The per-page path is taken only when the image is an editable multi-page TIFF and the
        ' target format is also TIFF. Any other format falls back to saving the single bitmap.
        bMultiBitmap = TiffIsEditableMultiBitmapTiff(nImage) And ImageFormat = DocumentFormat.DocumentFormatTIFF
        Dim nIdx As Integer
        ' bNoMultiBitmap forces the single-bitmap path even for a multi-page TIFF.
        ' UpdateGdPictureImage relies on this to encode just one replacement page.
        If Not bMultiBitmap Or bNoMultiBitmap Then
            nIdx = GetImageIDX(nImage, True)
            If nIdx <> -1 Then
                ' An encoder parameter of 0 means no EncoderParameters, so the bitmap is saved
                ' with the format's default settings.
                If nEncoderParameter <> 0 Then
                    Select Case ImageFormat
                        Case DocumentFormat.DocumentFormatJPEG
                            ' JPEG quality outside 0..100 is reset to 75 rather than clamped. For
                            ' example, 150 becomes 75, not 100.
                            If nEncoderParameter < 0 Or nEncoderParameter > 100 Then
                                nEncoderParameter = 75
                            End If
                            EncoderParams = New EncoderParameters(1)
                            EncoderParams.Param(0) = New EncoderParameter(Encoder.Quality, CLng(nEncoderParameter))
                            bUseEncoder = True
                        Case DocumentFormat.DocumentFormatTIFF
                            ' The requested TIFF compression goes through
                            ' AdjustGdipTiffCompression for this image before it reaches the
                            ' encoder.
                            Dim nCompression As modGdiPlus.GdipTiffCompression = AdjustGdipTiffCompression(nImage, CType(nEncoderParameter, modGdiPlus.GdipTiffCompression))
                            EncoderParams = New EncoderParameters(1)
                            EncoderParams.Param(0) = New EncoderParameter(Encoder.Compression, CLng(nCompression))
                            bUseEncoder = True
                    End Select
                End If
                ' Whatever stream the caller passed in is replaced, not written into; the caller
                ' receives a fresh MemoryStream.
                Stream = New System.IO.MemoryStream()
                Try
                    If bUseEncoder Then
                        m_arGdPictureBitmap(nIdx).GdiPlusBitmap.Save(Stream, GetEncoderInfo(GetImageFormatMimeFromDocumentFormat(ImageFormat)), EncoderParams)
                    Else
                        m_arGdPictureBitmap(nIdx).GdiPlusBitmap.Save(Stream, GetImageFormatFromDocumentFormat(ImageFormat))
                    End If
                Catch ex As Exception
                    ' A GDI+ exception during encoding becomes GenericError. Stream still holds
                    ' the new, possibly partly written, MemoryStream.
                    nStatus = GdPictureStatus.GenericError
                End Try
            Else
                ' An unknown image handle gives InvalidParameter. Stream is left as the caller
                ' passed it.
                nStatus = GdPictureStatus.InvalidParameter
            End If
        Else
            Dim nPage As Integer
            Dim nPageCount As Integer = 0
            Stream = New System.IO.MemoryStream()
            nIdx = GetImageIDX(nImage, False)
            If bMultiBitmap Then
                ' If the currently selected page has been edited, it is written back into its
                ' stream first. Otherwise the loop below would re-encode the page's older content.
                Dim nSelectedIdx As Integer = GetImageIDX(m_arGdPictureBitmap(nIdx).MultiBitmap.BitmapHandle(m_arGdPictureBitmap(nIdx).MultiBitmap.IdxSelectedBitmap), False)
                If nSelectedIdx <> -1 AndAlso m_arGdPictureBitmap(nSelectedIdx).HasEdited Then
                    TiffUpdateSelectedBitmap(nImage)
                End If
                Dim nCompression As modGdiPlus.GdipTiffCompression
                Dim FirstParams As EncoderParameters, NextParams As EncoderParameters
                ' Each page stream is decoded into a temporary image. The first one loaded becomes
                ' the frame owner, and each later one is appended to it. Pages whose stream is
                ' Nothing are skipped, so the output can hold fewer frames than BitmapCount.
                For nPage = 0 To m_arGdPictureBitmap(nIdx).MultiBitmap.BitmapCount - 1
                    ' Once any step fails, nStatus is no longer OK and every remaining page is
                    ' skipped.
                    If Not (m_arGdPictureBitmap(nIdx).MultiBitmap.BitmapStreams(nPage) Is Nothing) And nStatus = GdPictureStatus.OK Then
                        nStatus = LoadFromStream(nPageImage, m_arGdPictureBitmap(nIdx).MultiBitmap.BitmapStreams(nPage), False, True, True)
                        If nStatus = GdPictureStatus.OK Then
                            ' Compression is adjusted per page, so pages with different pixel
                            ' formats can each end up with a different scheme.
                            nCompression = AdjustGdipTiffCompression(nPageImage, CType(nEncoderParameter, modGdiPlus.GdipTiffCompression))
                            nPageCount += 1
                            If nPageCount = 1 Then
                                FirstParams = New EncoderParameters(2)
                                nFirstImage = nPageImage
                                ' Property tags are written into the first page's bitmap before it
                                ' is encoded, so they travel with the first frame.
                                WriteImagePropertiesTags(nFirstImage)
                                ' The MultiFrame flag starts a multi-frame TIFF with this first
                                ' page.
                                FirstParams.Param(0) = New EncoderParameter(Encoder.SaveFlag, CLng(EncoderValue.MultiFrame))
                                FirstParams.Param(1) = New EncoderParameter(Encoder.Compression, CLng(nCompression))
                                Try
                                    ' The first page's bitmap is the one the later SaveAdd calls
                                    ' and the final flush go through. It must therefore stay alive
                                    ' until the flush, which is why it is disposed only after the
                                    ' loop.
                                    m_arGdPictureBitmap(GetImageIDX(nFirstImage, False)).GdiPlusBitmap.Save(Stream, GetEncoderInfo("image/tiff"), FirstParams)
                                Catch ex As Exception
                                    nStatus = GdPictureStatus.GenericError
                                End Try
                            Else
                                NextParams = New EncoderParameters(2)
                                ' With FrameDimensionPage each later page is appended as a new
                                ' frame through the first page's bitmap.
                                NextParams.Param(0) = New EncoderParameter(Encoder.SaveFlag, CLng(EncoderValue.FrameDimensionPage))
                                NextParams.Param(1) = New EncoderParameter(Encoder.Compression, CLng(nCompression))
                                Try
                                    ' Appending needs the page's own GDI+ bitmap. Once SaveAdd
                                    ' returns, that temporary image is no longer needed.
                                    m_arGdPictureBitmap(GetImageIDX(nFirstImage, False)).GdiPlusBitmap.SaveAdd(m_arGdPictureBitmap(GetImageIDX(nPageImage, False)).GdiPlusBitmap, NextParams)
                                Catch ex As Exception
                                    nStatus = GdPictureStatus.GenericError
                                End Try
                                ' Later pages are disposed right after being appended, so only the
                                ' first page's image stays loaded through the loop.
                                DisposeImage(nPageImage)
                            End If
                        End If
                    End If
                Next
                ' nFirstImage is still 0 when no page loaded. No encoder was then opened, so
                ' neither the flush nor the dispose runs.
                If nFirstImage <> 0 Then
                    ' The Flush save flag ends the multiframe TIFF in the stream; libgdiplus writes
                    ' it whole in Save and has no SaveAdd.
                    If Not Gdiplus.GdiplusScan0Shadow.IsLibgdiplus Then
                        Dim FlushParams As New EncoderParameters(1)
                        FlushParams.Param(0) = New EncoderParameter(Encoder.SaveFlag, CLng(EncoderValue.Flush))
                        Try
                            m_arGdPictureBitmap(GetImageIDX(nFirstImage, False)).GdiPlusBitmap.SaveAdd(FlushParams)
                        Catch ex As Exception
                            nStatus = GdPictureStatus.GenericError
                        End Try
                    End If
                    ' The first page's temporary image is disposed even if the flush failed.
                    DisposeImage(nFirstImage)
                End If
            End If
        End If
        ' In the multi-page path, the returned status comes from the first failing step, whether a
        ' load, a save, an append or the flush.
        Return nStatus
    End Function

    ''' <summary>
    ''' Each byte maps to a character through code page 1252, as LoadFromString reads it back.
    ''' </summary>
    Public Function SaveAsString(ByVal nImage As Integer, ByRef sImageString As String, ByVal ImageFormat As DocumentFormat, Optional ByVal nEncoderParameter As Integer = 0) As GdPictureStatus
        Dim arBytes(0) As Byte
        Dim nLength As Integer
        ' nLength receives the count of valid bytes; arBytes may be larger, so only that many are
        ' decoded below.
        Dim nStatus As GdPictureStatus = SaveAsByteArray(nImage, nLength, arBytes, ImageFormat, nEncoderParameter)
        If nStatus = GdPictureStatus.OK Then
            ' On failure, sImageString is left untouched.
            sImageString = System.Text.Encoding.GetEncoding(1252).GetString(arBytes, 0, nLength)
        End If
        arBytes = Nothing
        Return nStatus
    End Function

    ''' <summary>
    ''' Saves nImage as a single-page TIFF file with the given compression. The compression is
    ''' passed through AdjustGdipTiffCompression first, and the image's property tags are written to
    ''' its bitmap before encoding.
    ''' </summary>
    Public Function SaveAsTIFFGdip(ByVal nImage As Integer, ByVal sFilename As String, ByVal tnCompress As modGdiPlus.GdipTiffCompression, Optional ByVal bModCall As Boolean = False) As GdPictureStatus
        Dim EncoderParams As New EncoderParameters(1)
        Dim nIdx As Integer
        Dim nStatus As GdPictureStatus = GdPictureStatus.OK
        nIdx = GetImageIDX(nImage, False)
        If nIdx <> -1 Then
            Dim nCompression As modGdiPlus.GdipTiffCompression = AdjustGdipTiffCompression(nImage, tnCompress)
            ' Tags are written into the bitmap before SaveImageToFile, so the encoder writes them
            ' into the file.
            WriteImagePropertiesTags(nImage)
            EncoderParams.Param(0) = New EncoderParameter(Encoder.Compression, CLng(nCompression))
            nStatus = SaveImageToFile(nImage, sFilename, "image/tiff", EncoderParams)
        Else
            nStatus = GdPictureStatus.InvalidParameter
        End If
        Return nStatus
    End Function

    ''' <summary>
    ''' Passes the native GDI+ status straight through, cast to the GdPictureStatus with the same
    ''' numeric value.
    ''' </summary>
    Public Function SetInterpolationMode(ByVal nGraphics As IntPtr, ByVal nInterpolationMode As Integer) As GdPictureStatus
        Return CType(modGdiPlus.GdipSetInterpolationMode(nGraphics, nInterpolationMode), GdPictureStatus)
    End Function

    ''' <summary>
    ''' Sets the image's resolution in two places: as X and Y resolution rational tags, and on the
    ''' GDI+ bitmap. Only the GDI+ call's status is returned. Unless bNoUpdateWrappedImage is set, a
    ''' successful change also marks the image as edited.
    ''' </summary>
    Public Function SetResolution(ByVal nImage As Integer, ByVal nHorizontalresolution As Single, ByVal nVerticalresolution As Single, Optional ByVal bNoUpdateWrappedImage As Boolean = False) As GdPictureStatus
        Dim arValues(1) As Integer
        Dim arBuffer(8) As Byte
        Dim nDecCount As Integer
        Dim nStatus As GdPictureStatus
        If GetImageIDX(nImage, False) <> -1 Then
            ' ImageForceValidation runs before any tag or bitmap change.
            ImageForceValidation(nImage)
            nDecCount = modHelper.GetSngDecCount(nHorizontalresolution)
            ' The resolution becomes a numerator and a power-of-ten denominator. If GetSngDecCount
            ' returns 1 for 72.5, the rational is 725/10; for 300 with a count of 0, it is 300/1.
            arValues(0) = CInt(nHorizontalresolution * 10.0R ^ nDecCount)
            arValues(1) = CInt(10.0R ^ nDecCount)
            ' The two Integers are copied into the byte buffer as numerator then denominator, 8
            ' bytes in all. That buffer is then stored as the rational tag value.
            System.Runtime.InteropServices.Marshal.Copy(arValues, 0, modHelper.Vb6VarPtr(arBuffer), 2)
            TagsSetValueB(nImage, Tags.tagXResolution, TagType.TagTypeRational, arBuffer, False)
            nDecCount = modHelper.GetSngDecCount(nVerticalresolution)
            arValues(0) = CInt(nVerticalresolution * 10.0R ^ nDecCount)
            arValues(1) = CInt(10.0R ^ nDecCount)
            System.Runtime.InteropServices.Marshal.Copy(arValues, 0, modHelper.Vb6VarPtr(arBuffer), 2)
            TagsSetValueB(nImage, Tags.TagYResolution, TagType.TagTypeRational, arBuffer, False)
            ' The tags are written before this call, and its status decides the result, so the
            ' tags can be set even when the GDI+ resolution call fails.
            nStatus = CType(modGdiPlus.GdipBitmapSetResolution(GetGdipImageFromTorreZoImage(nImage), nHorizontalresolution, nVerticalresolution), GdPictureStatus)
            ' MarkAsEdited lets multi-page save paths detect the change and write the page back
            ' into its stream.
            If nStatus = GdPictureStatus.OK And Not bNoUpdateWrappedImage Then
                MarkAsEdited(nImage)
            End If
        Else
            nStatus = GdPictureStatus.InvalidParameter
        End If
        Return nStatus
    End Function

    ''' <summary>
    ''' Passes the native GDI+ status straight through, cast to the GdPictureStatus with the same
    ''' numeric value.
    ''' </summary>
    Public Function SetSmoothingMode(ByVal nGraphics As IntPtr, ByVal nSmoothingMode As Integer) As GdPictureStatus
        Return CType(modGdiPlus.GdipSetSmoothingMode(nGraphics, nSmoothingMode), GdPictureStatus)
    End Function

    ''' <summary>
    ''' Replaces the image behind the handle nImageToDispose with the image nNewBitmap. The caller
    ''' keeps using nImageToDispose afterward. Returns nImageToDispose on success and 0 when the
    ''' handle is unknown. In the single-image path it also returns 0 when nNewBitmap is not found
    ''' in the table.
    ''' </summary>
    Public Function UpdateGdPictureImage(ByVal nImageToDispose As Integer, ByVal nNewBitmap As Integer) As Integer
        Dim nIdx As Integer = GetImageIDX(nImageToDispose, False)
        Dim nSelectedBitmap As Integer
        Dim nStatus As GdPictureStatus
        Dim nResult As Integer
        If nIdx <> -1 Then
            ' For an editable multi-page TIFF or GIF with a page selected, only that page is
            ' replaced and the document handle stays alive.
            If (m_arGdPictureBitmap(nIdx).IsMultiBitmapTiff Or m_arGdPictureBitmap(nIdx).IsMultiBitmapGif) And Not m_arGdPictureBitmap(nIdx).MultiBitmap.IsReadOnly And m_arGdPictureBitmap(nIdx).MultiBitmap.IdxSelectedBitmap >= 0 Then
                nSelectedBitmap = m_arGdPictureBitmap(nIdx).MultiBitmap.BitmapHandle(m_arGdPictureBitmap(nIdx).MultiBitmap.IdxSelectedBitmap)
                If nSelectedBitmap <> 0 Then
                    DisposeImage(nSelectedBitmap)
                    m_arGdPictureBitmap(nIdx).MultiBitmap.BitmapHandle(m_arGdPictureBitmap(nIdx).MultiBitmap.IdxSelectedBitmap) = 0
                End If
                ' The selected page's old stream is released before a new one is encoded into the
                ' same slot.
                SafeStreamDispose(m_arGdPictureBitmap(nIdx).MultiBitmap.BitmapStreams(m_arGdPictureBitmap(nIdx).MultiBitmap.IdxSelectedBitmap))
                m_arGdPictureBitmap(nIdx).MultiBitmap.BitmapHandle(m_arGdPictureBitmap(nIdx).MultiBitmap.IdxSelectedBitmap) = 0
                m_arGdPictureBitmap(nIdx).MultiBitmap.bpp(m_arGdPictureBitmap(nIdx).MultiBitmap.IdxSelectedBitmap) = 0
                If m_arGdPictureBitmap(nIdx).IsMultiBitmapTiff Then
                    ' TIFF pages are re-encoded as single TIFF streams, with bNoMultiBitmap set so
                    ' only nNewBitmap is written.
                    nStatus = SaveAsStream(nNewBitmap, m_arGdPictureBitmap(nIdx).MultiBitmap.BitmapStreams(m_arGdPictureBitmap(nIdx).MultiBitmap.IdxSelectedBitmap), DocumentFormat.DocumentFormatTIFF, 2, True, True)
                End If
                If m_arGdPictureBitmap(nIdx).IsMultiBitmapGif Then
                    ' GIF pages are stored as PNG streams, not as GIF.
                    nStatus = SaveAsStream(nNewBitmap, m_arGdPictureBitmap(nIdx).MultiBitmap.BitmapStreams(m_arGdPictureBitmap(nIdx).MultiBitmap.IdxSelectedBitmap), DocumentFormat.DocumentFormatPNG, 0, True, True)
                End If
                ' The new bitmap becomes the live page handle only if encoding succeeded. It is
                ' marked as not edited because its stream already matches it. On failure the
                ' slot's handle and bpp stay 0.
                If nStatus = GdPictureStatus.OK Then
                    m_arGdPictureBitmap(nIdx).MultiBitmap.BitmapHandle(m_arGdPictureBitmap(nIdx).MultiBitmap.IdxSelectedBitmap) = nNewBitmap
                    m_arGdPictureBitmap(nIdx).MultiBitmap.bpp(m_arGdPictureBitmap(nIdx).MultiBitmap.IdxSelectedBitmap) = GetIntPixelFormat3(nNewBitmap)
                    MarkAsNotEdited(nNewBitmap)
                End If
                ' The multi-page path returns the document handle even when encoding the page
                ' failed.
                nResult = nImageToDispose
            Else
                ' A single image, or a read-only multi-page one or one with no page selected, is
                ' disposed whole. The descriptor of nNewBitmap then takes over the old handle
                ' number, so callers keep using nImageToDispose.
                DisposeImage(nImageToDispose)
                ' The descriptor table is scanned linearly for nNewBitmap's descriptor, which is
                ' renamed to carry the old handle number.
                For i As Integer = 0 To m_GdPictureBitmapDescriptorUsed - 1
                    If nNewBitmap = m_arGdPictureBitmap(i).BitmapHandle Then
                        m_arGdPictureBitmap(i).BitmapHandle = nImageToDispose
                        nResult = nImageToDispose
                        Exit For
                    End If
                Next
            End If
        End If
        ' The result is 0 when nImageToDispose is unknown.
        Return nResult
    End Function

    ''' <summary>
    ''' Reports the number of page slots in a multi-page TIFF, read-only or not. Non-TIFF images
    ''' give 0 pages with UnsupportedImageFormat, and unknown handles give InvalidParameter with
    ''' nPagesCount left unchanged.
    ''' </summary>
    Public Function TiffGetPageCount(ByVal nImage As Integer, ByRef nPagesCount As Integer) As GdPictureStatus
        Dim nIdx As Integer = GetImageIDX(nImage, False)
        Dim nStatus As GdPictureStatus
        If nIdx <> -1 Then
            If m_arGdPictureBitmap(nIdx).IsMultiBitmapTiff Then
                ' The count includes slots whose stream is Nothing, which the save loops skip.
                nPagesCount = m_arGdPictureBitmap(nIdx).MultiBitmap.BitmapCount
                nStatus = GdPictureStatus.OK
            Else
                nPagesCount = 0
                nStatus = GdPictureStatus.UnsupportedImageFormat
            End If
        Else
            nStatus = GdPictureStatus.InvalidParameter
        End If
        Return nStatus
    End Function

    Public Function TiffIsMultiBitmapTiff(ByVal nImage As Integer) As Boolean
        Dim bResult As Boolean = False
        Dim nIdx As Integer = GetImageIDX(nImage, False)
        If nIdx <> -1 Then
            bResult = m_arGdPictureBitmap(nIdx).IsMultiBitmapTiff
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' True only for a multi-page TIFF that is not read-only; that is the case that allows
    ''' page-level editing and per-page saving.
    ''' </summary>
    Public Function TiffIsEditableMultiBitmapTiff(ByVal nImage As Integer) As Boolean
        Dim bResult As Boolean
        Dim nIdx As Integer = GetImageIDX(nImage, False)
        If nIdx <> -1 Then
            bResult = m_arGdPictureBitmap(nIdx).IsMultiBitmapTiff And Not m_arGdPictureBitmap(nIdx).MultiBitmap.IsReadOnly
        Else
            bResult = False
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' The page operations below delegate to the shared multi-bitmap routines, passing "TIFF" to
    ''' pick the format handling.
    ''' </summary>
    Public Function TiffSelectPage(ByVal nImage As Integer, ByVal nPage As Integer) As GdPictureStatus
        Return SelectBitmapInMultiBitmap(nImage, nPage, "TIFF")
    End Function

    Public Function TiffCreateFromImage(ByVal nImage As Integer, ByRef nCreatedImage As Integer) As GdPictureStatus
        Return CreateMultiBitmapFromImage(nImage, nCreatedImage, DocumentFormat.DocumentFormatTIFF)
    End Function

    Public Function TiffInsertPageFromFile(ByVal nImage As Integer, ByVal nPosition As Integer, ByVal sFilePath As String, Optional ByVal bICM As Boolean = False) As GdPictureStatus
        Return InsertPageFromFileToMultiBitmap(nImage, nPosition, sFilePath, bICM, "TIFF")
    End Function

    Public Function TiffDeletePage(ByVal nImage As Integer, ByVal nPosition As Integer) As GdPictureStatus
        Return DeletePageInMultiBitmap(nImage, nPosition, "TIFF")
    End Function

    Public Function TiffSwapPages(ByVal nImage As Integer, ByVal nPage1 As Integer, ByVal nPage2 As Integer) As GdPictureStatus
        Return SwapPagesInMultiBitmap(nImage, nPage1, nPage2, "TIFF")
    End Function

    ''' <summary>
    ''' Writes an editable multi-page TIFF to sFilePath page by page. The first loaded page opens
    ''' the file, each later page is appended and then disposed, and CloseMultiTiff completes the
    ''' file. Read-only or non-TIFF images give UnsupportedImageFormat.
    ''' </summary>
    Public Function TiffSaveGdip(ByVal nImage As Integer, ByVal sFilePath As String, ByVal nModeCompression As modGdiPlus.GdipTiffCompression) As GdPictureStatus
        Dim nIdx As Integer = GetImageIDX(nImage, False)
        Dim nPage As Integer, nPageCount As Integer, nPageImage As Integer, nFirstImage As Integer, nSelectedIdx As Integer
        Dim nStatus As GdPictureStatus
        If nIdx <> -1 Then
            If m_arGdPictureBitmap(nIdx).IsMultiBitmapTiff And Not m_arGdPictureBitmap(nIdx).MultiBitmap.IsReadOnly Then
                nStatus = GdPictureStatus.OK
                ' An edited selected page is written back to its stream first, so the file
                ' reflects the latest changes.
                nSelectedIdx = GetImageIDX(m_arGdPictureBitmap(nIdx).MultiBitmap.BitmapHandle(m_arGdPictureBitmap(nIdx).MultiBitmap.IdxSelectedBitmap), False)
                If nSelectedIdx <> -1 AndAlso m_arGdPictureBitmap(nSelectedIdx).HasEdited Then
                    TiffUpdateSelectedBitmap(nImage)
                End If
                For nPage = 0 To m_arGdPictureBitmap(nIdx).MultiBitmap.BitmapCount - 1
                    ' Once a page fails, nStatus leaves OK and the remaining pages are skipped.
                    If Not (m_arGdPictureBitmap(nIdx).MultiBitmap.BitmapStreams(nPage) Is Nothing) And nStatus = GdPictureStatus.OK Then
                        nStatus = LoadFromStream(nPageImage, m_arGdPictureBitmap(nIdx).MultiBitmap.BitmapStreams(nPage), False, True, True)
                        If nStatus = GdPictureStatus.OK Then
                            nPageCount += 1
                            If nPageCount = 1 Then
                                nFirstImage = nPageImage
                                ' Type.GetType("Mono.Runtime") is non-null only under the Mono
                                ' runtime, where the plug-in writer is used instead of GDI+.
                                If Type.GetType("Mono.Runtime") IsNot Nothing Then
                                    ' libgdiplus adds no pages to a file: the plug-in writes it, with the first
                                    ' TiffCompression (in value order) that maps to the one asked for (LZW to LZW).
                                    nStatus = SaveAsMultiPageTiffGdimgplug(nFirstImage, sFilePath, Array.Find(CType([Enum].GetValues(GetType(TiffCompression)), TiffCompression()), Function(c) ToGdipTiffCompression(c) = nModeCompression), 75)
                                Else
                                    ' On other runtimes, GDI+ opens the multi-page file with the
                                    ' first page.
                                    nStatus = SaveAsMultiPageTiffGdiplus(nFirstImage, sFilePath, nModeCompression)
                                End If
                            Else
                                ' Later pages are added to the file through the first page's
                                ' image, then disposed at once.
                                nStatus = AddImageToMultiTiff(nFirstImage, nPageImage)
                                DisposeImage(nPageImage)
                            End If
                        End If
                    End If
                Next
                ' The file is completed by this close (a GDI+ flush, or the plug-in's close) after the last page;
                ' when the pages went in, its status is the call's (the plug-in writes the file only here).
                Dim nCloseStatus As GdPictureStatus = CloseMultiTiff(nFirstImage)
                If nStatus = GdPictureStatus.OK Then nStatus = nCloseStatus
                ' The first page's image stays loaded through CloseMultiTiff because the close
                ' goes through it. It is disposed only afterward, and only if a page ever loaded.
                If nFirstImage <> 0 Then
                    DisposeImage(nFirstImage)
                End If
            Else
                nStatus = GdPictureStatus.UnsupportedImageFormat
            End If
        Else
            nStatus = GdPictureStatus.InvalidParameter
        End If
        Return nStatus
    End Function

    ''' <summary>
    ''' Writes an editable multi-page TIFF with JPEG compression through the gdimgplug plug-in. It
    ''' returns GdimgplugDllRequired when EnableGdImgPlug fails. Each page is decoded from its
    ''' stream, converted to a plug-in DIB, appended and disposed. The plug-in file is opened on the
    ''' first page and closed after the loop.
    ''' </summary>
    Public Function TiffSaveJpegGdimgplug(ByVal nImage As Integer, ByVal sFilePath As String, ByVal nQuality As Integer) As GdPictureStatus
        Dim nIdx As Integer, nPageImage As Integer
        Dim hMultiBitmap As IntPtr
        Dim nPage As Integer, nPageCount As Integer
        Dim nStatus As GdPictureStatus = GdPictureStatus.OK
        Dim hDib As IntPtr
        Dim nSelectedIdx As Integer
        If modgdimgplug.EnableGdImgPlug() Then
            nIdx = GetImageIDX(nImage, False)
            If nIdx <> -1 Then
                If m_arGdPictureBitmap(nIdx).IsMultiBitmapTiff And Not m_arGdPictureBitmap(nIdx).MultiBitmap.IsReadOnly Then
                    nStatus = GdPictureStatus.OK
                    nSelectedIdx = GetImageIDX(m_arGdPictureBitmap(nIdx).MultiBitmap.BitmapHandle(m_arGdPictureBitmap(nIdx).MultiBitmap.IdxSelectedBitmap), False)
                    If nSelectedIdx <> -1 AndAlso m_arGdPictureBitmap(nSelectedIdx).HasEdited Then
                        TiffUpdateSelectedBitmap(nImage)
                    End If
                    ' Quality is clamped into 0..100, so 150 becomes 100 and -5 becomes 0. This
                    ' differs from SaveAsStream, which resets an out-of-range value to 75.
                    If nQuality < 0 Then
                        nQuality = 0
                    End If
                    If nQuality > 100 Then
                        nQuality = 100
                    End If
                    ' The quality is set on the plug-in once, before any page is appended.
                    modgdimgplug.GDIMGPLUG_SetTiffJpegCompression(nQuality)
                    For nPage = 0 To m_arGdPictureBitmap(nIdx).MultiBitmap.BitmapCount - 1
                        If Not (m_arGdPictureBitmap(nIdx).MultiBitmap.BitmapStreams(nPage) Is Nothing) And nStatus = GdPictureStatus.OK Then
                            nStatus = LoadFromStream(nPageImage, m_arGdPictureBitmap(nIdx).MultiBitmap.BitmapStreams(nPage), False, True, True)
                            If nStatus = GdPictureStatus.OK Then
                                ' Here tags are written into every page, not just the first.
                                WriteImagePropertiesTags(nPageImage)
                                nPageCount += 1
                                If nPageCount = 1 Then
                                    ' The plug-in file is opened only when the first page has
                                    ' loaded. If no page ever loads, hMultiBitmap stays
                                    ' IntPtr.Zero.
                                    hMultiBitmap = modgdimgplug.GDIMGPLUG_OpenMultiBitmap(18, sFilePath, 1, 0, 1, 0)
                                    If hMultiBitmap <> IntPtr.Zero Then
                                        nStatus = GdPictureImageToGdImgPlugDib(hDib, nPageImage)
                                        If nStatus = GdPictureStatus.OK Then
                                            modgdimgplug.GDIMGPLUG_AppendPage(hMultiBitmap, hDib)
                                            ' Each DIB is unloaded right after being appended; the
                                            ' plug-in file does not hold on to it.
                                            modgdimgplug.GDIMGPLUG_Unload(hDib)
                                        End If
                                    Else
                                        ' A failed open sets GenericError, and the loop test then
                                        ' skips every later page.
                                        nStatus = GdPictureStatus.GenericError
                                    End If
                                Else
                                    ' Later pages reuse the handle opened for the first page.
                                    nStatus = GdPictureImageToGdImgPlugDib(hDib, nPageImage)
                                    If nStatus = GdPictureStatus.OK Then
                                        modgdimgplug.GDIMGPLUG_AppendPage(hMultiBitmap, hDib)
                                        modgdimgplug.GDIMGPLUG_Unload(hDib)
                                    End If
                                End If
                                DisposeImage(nPageImage)
                            End If
                        End If
                    Next
                    If nStatus = GdPictureStatus.OK Then
                        ' The close call's result is mapped to 0 when it returns 1 and to
                        ' GenericError otherwise. That mapped value decides the final status.
                        nStatus = CType(IIf(modgdimgplug.GDIMGPLUG_CloseMultiBitmap(hMultiBitmap, -32768) = 1, 0, GdPictureStatus.GenericError), GdPictureStatus)
                    ElseIf hMultiBitmap <> IntPtr.Zero Then
                        ' After a failure, an opened plug-in file is still closed, but the earlier
                        ' error status is kept.
                        modgdimgplug.GDIMGPLUG_CloseMultiBitmap(hMultiBitmap, -32768)
                    End If
                Else
                    nStatus = GdPictureStatus.UnsupportedImageFormat
                End If
            Else
                nStatus = GdPictureStatus.InvalidParameter
            End If
        Else
            nStatus = GdPictureStatus.GdimgplugDllRequired
        End If
        Return nStatus
    End Function

    Public Function TiffInsertPageFromImage(ByVal nImage As Integer, ByVal nPosition As Integer, ByVal nImageAdd As Integer) As GdPictureStatus
        Return InsertPageFromImageToMultiBitmap(nImage, nPosition, nImageAdd, "TIFF")
    End Function

    ''' <summary>
    ''' Returns the bits per pixel of nPage for an editable multi-page TIFF, read from the stored
    ''' per-page bpp. An out-of-range page gives 0, and so does a slot whose bpp was cleared. For
    ''' any other image the image's own pixel format is returned and nPage is ignored.
    ''' </summary>
    Public Function TiffGetBppPage(ByVal nImage As Integer, ByVal nPage As Integer) As Integer
        Dim nIdx As Integer
        Dim nBpp As Integer = 0
        nIdx = GetImageIDX(nImage, False)
        ' A negative page, handle 0 or an unknown handle all give 0.
        If nPage >= 0 And nImage <> 0 And nIdx <> -1 Then
            If m_arGdPictureBitmap(nIdx).IsMultiBitmapTiff And Not m_arGdPictureBitmap(nIdx).MultiBitmap.IsReadOnly Then
                If m_arGdPictureBitmap(nIdx).MultiBitmap.BitmapCount > nPage Then
                    nBpp = m_arGdPictureBitmap(nIdx).MultiBitmap.bpp(nPage)
                End If
            Else
                nBpp = GetIntPixelFormat3(nImage)
            End If
        End If
        Return nBpp
    End Function

    ''' <summary>
    ''' Returns the selected page index of a multi-page TIFF, or -1 for an unknown handle or a
    ''' non-TIFF image.
    ''' </summary>
    Public Function TiffGetSelectedPage(ByVal nImage As Integer) As Integer
        Dim nIdx As Integer
        Dim nPage As Integer = -1
        nIdx = GetImageIDX(nImage, False)
        If nIdx <> -1 AndAlso m_arGdPictureBitmap(nIdx).IsMultiBitmapTiff Then
            nPage = m_arGdPictureBitmap(nIdx).MultiBitmap.IdxSelectedBitmap
        End If
        Return nPage
    End Function

    ''' <summary>
    ''' Selects a frame directly on the GDI+ bitmap rather than through the page-stream model. An
    ''' out-of-range page makes SelectActiveFrame throw, which is reported as GenericError.
    ''' </summary>
    Private Function TiffSelectPageGdip(ByVal nImage As Integer, ByVal nPage As Integer) As GdPictureStatus
        Dim nIdx As Integer
        Dim nStatus As GdPictureStatus = GdPictureStatus.OK
        nIdx = GetImageIDX(nImage, False)
        If nIdx <> -1 Then
            Try
                m_arGdPictureBitmap(nIdx).GdiPlusBitmap.SelectActiveFrame(FrameDimension.Page, nPage)
            Catch ex As Exception
                nStatus = GdPictureStatus.GenericError
            End Try
        Else
            nStatus = GdPictureStatus.InvalidParameter
        End If
        Return nStatus
    End Function

    ''' <summary>
    ''' The native GDI+ status is cast to the GdPictureStatus of the same value.
    ''' </summary>
    Public Function RemovePropertyItem(ByVal nImage As Integer, ByVal propId As Integer) As GdPictureStatus
        Return CType(modGdiPlus.GdipRemovePropertyItem(GetGdipImageFromTorreZoImage(nImage), propId), GdPictureStatus)
    End Function

    ''' <summary>
    ''' Returns the value of the first property item whose ID is 274, converted to Integer, or 0
    ''' when the image has no such item.
    ''' </summary>
    Public Function GetTagRotation(ByVal ImageID As Integer) As Integer
        Dim nRotation As Integer = 0
        Dim nCount As Integer = PropertyCount(ImageID)
        If nCount > 0 Then
            Dim oItem As cGDIPPropertyItem
            Dim arData() As Byte
            For i As Integer = 0 To nCount - 1
                ' PropertyItem takes a 1-based index, hence i + 1, together with the total count.
                oItem = PropertyItem(ImageID, i + 1, nCount)
                If oItem.ID = 274 Then
                    arData = New Byte(0) {}
                    oItem.GetDataB(arData)
                    ' The tag's text form is converted with CInt, so a value that does not parse
                    ' as a number makes CInt throw.
                    nRotation = CInt(TagParseToString(oItem.ID, CInt(oItem.ItemType), oItem.Length, oItem.ValueCount(), arData))
                    Exit For
                End If
            Next
        End If
        Return nRotation
    End Function

    ''' <summary>
    ''' Stores sTagValue as a zero-terminated byte string property item of type 2. An empty value or
    ''' an unknown handle gives InvalidParameter.
    ''' </summary>
    Public Function TagSetString(ByVal nImage As Integer, ByVal nTagID As Tags, ByVal sTagValue As String, ByVal bFromUser As Boolean) As GdPictureStatus
        Dim tPropItem As modTypes.PropertyItem
        Dim i As Integer
        Dim nStatus As GdPictureStatus
        If Not (GetImageIDX(nImage, False) = -1) And Len(sTagValue) > 0 Then
            ' For the EXIF user comment, eight spaces are prepended unless the text already starts
            ' with "ASCII". This guarantees at least five leading bytes, which the fixed header
            ' written below overwrites without losing user text.
            If nTagID = Tags.TagExifUserComment AndAlso Mid(sTagValue, 1, 5) <> "ASCII" Then
                sTagValue = "        " + sTagValue
            End If
            ' The array holds Len + 1 bytes; the extra last byte is the terminating zero.
            Dim arData(Len(sTagValue)) As Byte
            For i = 0 To Len(sTagValue) - 1
                ' Each character is reduced to one byte through Asc, so a character whose code
                ' does not fit in a byte makes CByte throw.
                arData(i) = CByte(Asc(Mid(sTagValue, i + 1, 1)))
            Next
            arData(Len(sTagValue)) = 0
            ' The first five bytes are overwritten with a fixed header for the user comment tag.
            ' Example: "Hi" becomes eight spaces plus "Hi", and bytes 0..4 are then replaced,
            ' leaving three spaces before "Hi".
            If nTagID = Tags.TagExifUserComment Then
                arData(0) = 65
                arData(1) = 83
                arData(2) = 67
                arData(3) = 73
                arData(4) = 73
            End If
            tPropItem.ID = CInt(nTagID)
            ' Length counts the terminator, so "abc" is stored as 4 bytes.
            tPropItem.Length = Len(sTagValue) + 1
            tPropItem.value = modHelper.Vb6VarPtr(arData)
            tPropItem.type = 2
            nStatus = SetPropertyItem(nImage, tPropItem, bFromUser)
            arData = Nothing
        Else
            nStatus = GdPictureStatus.InvalidParameter
        End If
        Return nStatus
    End Function

    ''' <summary>
    ''' Parses a comma-separated list such as "72/1, 300" into the rationals (72,1) and (300,1), 8
    ''' bytes each. Spaces are removed first.
    ''' </summary>
    Public Function TagSetRational(ByVal nImage As Integer, ByVal nTagID As Tags, ByVal sTagValue As String, ByVal bFromUser As Boolean, Optional ByVal bSRational As Boolean = False) As GdPictureStatus
        Dim tPropItem As modTypes.PropertyItem
        Dim i As Integer
        Dim nStatus As GdPictureStatus
        Dim nCount As Integer
        Dim arValues() As String
        Dim arRational(0) As modTypes.ItemRationalType
        sTagValue = Replace(sTagValue, " ", "")
        arValues = Split(sTagValue, ",")
        ' Split of an empty string gives an empty array, so nCount is 0 and the result is
        ' InvalidParameter.
        nCount = UBound(arValues) + 1
        If nCount > 0 Then
            ReDim arRational(nCount - 1)
            For i = 0 To nCount - 1
                If InStr(1, arValues(i), "/") > 0 Then
                    ' Numerator and denominator are read with Val, then rounded by CInt. "3/"
                    ' gives 3/0, "7.5/2" gives 8/2 and non-numeric text gives 0.
                    arRational(i).Value1 = CInt(Val(Mid(arValues(i), 1, InStr(1, arValues(i), "/") - 1)))
                    arRational(i).Value2 = CInt(Val(Mid(arValues(i), InStr(1, arValues(i), "/") + 1)))
                Else
                    arRational(i).Value1 = CInt(Val(arValues(i)))
                    ' A value without "/" gets denominator 1.
                    arRational(i).Value2 = 1
                End If
            Next
        Else
            nStatus = GdPictureStatus.InvalidParameter
        End If
        ' nStatus keeps its zero default on the parse path; these setters use that value as OK.
        If nStatus = GdPictureStatus.OK Then
            tPropItem.ID = CInt(nTagID)
            ' Each rational is two 4-byte integers, so n values take 8 * n bytes.
            tPropItem.Length = 8 * nCount
            tPropItem.value = modHelper.Vb6VarPtr(arRational)
            ' bSRational chooses the signed rational type; otherwise the unsigned rational type is
            ' used.
            tPropItem.type = CShort(IIf(Not bSRational, TagType.TagTypeRational, TagType.TagTypeSRational))
            nStatus = SetPropertyItem(nImage, tPropItem, bFromUser)
        End If
        arRational = Nothing
        arValues = Nothing
        Return nStatus
    End Function

    ''' <summary>
    ''' Parses a comma-separated list of integers into 4-byte items and stores them as a LONG
    ''' property item, or SLONG when bSLONG is set. Spaces are removed first, and an empty list
    ''' gives InvalidParameter.
    ''' </summary>
    Public Function TagSetLong(ByVal nImage As Integer, ByVal nTagID As Tags, ByVal sTagValue As String, ByVal bFromUser As Boolean, Optional ByVal bSLONG As Boolean = False) As GdPictureStatus
        Dim tPropItem As modTypes.PropertyItem
        Dim i As Integer
        Dim nStatus As GdPictureStatus
        Dim nCount As Integer
        Dim arValues() As String
        Dim arLong(0) As modTypes.ItemLongType
        sTagValue = Replace(sTagValue, " ", "")
        arValues = Split(sTagValue, ",")
        nCount = UBound(arValues) + 1
        If nCount > 0 Then
            ReDim arLong(nCount - 1)
            For i = 0 To nCount - 1
                ' Val stops at the first non-numeric character, so "12ab" gives 12 and "ab" gives
                ' 0. CInt rounds halves to even, so "2.5" gives 2.
                arLong(i).Value1 = CInt(Val(arValues(i)))
            Next
        Else
            nStatus = GdPictureStatus.InvalidParameter
        End If
        If nStatus = GdPictureStatus.OK Then
            tPropItem.ID = CInt(nTagID)
            ' Four bytes per value; three values give a Length of 12.
            tPropItem.Length = 4 * nCount
            tPropItem.value = modHelper.Vb6VarPtr(arLong)
            tPropItem.type = CShort(IIf(Not bSLONG, TagType.TagTypeLong, TagType.TagTypeSLong))
            nStatus = SetPropertyItem(nImage, tPropItem, bFromUser)
        End If
        arLong = Nothing
        arValues = Nothing
        Return nStatus
    End Function

    ''' <summary>
    ''' Parses a comma-separated list into one-byte items and stores them as a property item of type
    ''' 1. An empty list gives InvalidParameter.
    ''' </summary>
    Public Function TagSetByte(ByVal nImage As Integer, ByVal nTagID As Tags, ByVal sTagValue As String, ByVal bFromUser As Boolean) As GdPictureStatus
        Dim tPropItem As modTypes.PropertyItem
        Dim i As Integer
        Dim nStatus As GdPictureStatus
        Dim nCount As Integer
        Dim arValues() As String
        Dim arByte(0) As modTypes.ItemByteType
        sTagValue = Replace(sTagValue, " ", "")
        arValues = Split(sTagValue, ",")
        nCount = UBound(arValues) + 1
        If nCount > 0 Then
            ReDim arByte(nCount - 1)
            For i = 0 To nCount - 1
                ' A value outside 0..255, such as "300" or "-1", makes CByte throw
                ' OverflowException, which this method does not catch.
                arByte(i).Value1 = CByte(Val(arValues(i)))
            Next
        Else
            nStatus = GdPictureStatus.InvalidParameter
        End If
        If nStatus = GdPictureStatus.OK Then
            tPropItem.ID = CInt(nTagID)
            ' One byte per value, so Length equals the count of values.
            tPropItem.Length = nCount
            tPropItem.value = modHelper.Vb6VarPtr(arByte)
            tPropItem.type = 1
            nStatus = SetPropertyItem(nImage, tPropItem, bFromUser)
        End If
        arByte = Nothing
        arValues = Nothing
        Return nStatus
    End Function

    ''' <summary>
    ''' Parses a comma-separated list into 2-byte items and stores them as a property item of type
    ''' 3. An empty list gives InvalidParameter.
    ''' </summary>
    Public Function TagSetShort(ByVal nImage As Integer, ByVal nTagID As Tags, ByVal sTagValue As String, ByVal bFromUser As Boolean) As GdPictureStatus
        Dim tPropItem As modTypes.PropertyItem
        Dim i As Integer
        Dim nStatus As GdPictureStatus
        Dim nCount As Integer
        Dim arValues() As String
        Dim arShort(0) As modTypes.ItemShortType
        sTagValue = Replace(sTagValue, " ", "")
        arValues = Split(sTagValue, ",")
        nCount = UBound(arValues) + 1
        If nCount > 0 Then
            ReDim arShort(nCount - 1)
            For i = 0 To nCount - 1
                ' A value outside -32768..32767 makes CShort throw OverflowException, which is not
                ' caught here.
                arShort(i).Value1 = CShort(Val(arValues(i)))
            Next
        Else
            nStatus = GdPictureStatus.InvalidParameter
        End If
        If nStatus = GdPictureStatus.OK Then
            tPropItem.ID = CInt(nTagID)
            ' Two bytes per value; four values give a Length of 8.
            tPropItem.Length = 2 * nCount
            tPropItem.value = modHelper.Vb6VarPtr(arShort)
            tPropItem.type = 3
            nStatus = SetPropertyItem(nImage, tPropItem, bFromUser)
        End If
        arShort = Nothing
        arValues = Nothing
        Return nStatus
    End Function

    ''' <summary>
    ''' Reports how many property items the image holds. nTagsCount stays 0 for an unknown handle.
    ''' </summary>
    Public Function TagsCount(ByVal nImage As Integer, ByRef nTagsCount As Integer) As GdPictureStatus
        nTagsCount = 0
        If GetImageIDX(nImage, False) <> -1 Then
            nTagsCount = PropertyCount(nImage)
        End If
        Dim nStatus As GdPictureStatus
        ' nStatus is never assigned, so the enum's zero default is returned for known and unknown
        ' handles alike.
        Return nStatus
    End Function

End Module
