Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Runtime.CompilerServices
Imports System.IO

Partial Module modMain

#Region "API Wrapper"

#Region "Bitmaps Objects"

    ''' <summary>
    ''' This holds one descriptor per image. An image ID is turned into a slot index through
    ''' GetImageIDX.
    ''' </summary>
    Private Property m_arTorreZoBitmap() As GdPictureBitmapDescriptor()
        Get
            Return m_arGdPictureBitmap
        End Get
        Set(value As GdPictureBitmapDescriptor())
            m_arGdPictureBitmap = value
        End Set
    End Property
    ''' <summary>
    ''' This is one past the highest slot counted as used. DisposeImage lowers it when slots at the
    ''' end become empty.
    ''' </summary>

#End Region

#Region "Draw"

    ''' <summary>
    ''' Draw a portion of an image from the descriptor collection on a HDC device context.
    ''' </summary>
    ''' <param name="nImage">Content the ID of a TorreZo image.</param>
    ''' <param name="nHDC">Specifies the destination device context.</param>
    ''' <param name="nDstX"></param>
    ''' <param name="nDstY"></param>
    ''' <param name="nDstWidth"></param>
    ''' <param name="nDstHeight"></param>
    ''' <param name="nSrcX"></param>
    ''' <param name="nSrcY"></param>
    ''' <param name="nSrcWidth"></param>
    ''' <param name="nSrcHeight"></param>
    ''' <param name="nSmoothingMode">Specifies the smoothing mode of the Graphics</param> 
    ''' <param name="nInterpolationMode">Specifies the interpolation mode of the Graphics</param>
    ''' <param name="nUnitMode">The specified coordinate system from windows GDI</param>
    ''' <returns>Return TorreZoStatus OK if success.</returns>
    Public Function DrawTorreZoImageRectOnHDC(ByVal nImage As Integer, ByVal nHDC As IntPtr, ByVal nDstX As Integer, ByVal nDstY As Integer, ByVal nDstWidth As Integer, ByVal nDstHeight As Integer, ByVal nSrcX As Integer, ByVal nSrcY As Integer, ByVal nSrcWidth As Integer, ByVal nSrcHeight As Integer, Optional ByVal nSmoothingMode As Integer = 3, Optional ByVal nInterpolationMode As Integer = 0, Optional ByVal nUnitMode As Integer = 2) As TorreZoStatus
        ' Unknown image IDs are rejected before any Graphics is created on the device context.
        If GetImageIDX(nImage, False) = -1 Then
            Return TorreZoStatus.InvalidParameter
        End If
        Dim nGraphics As IntPtr
        Dim eStatus As TorreZoStatus = CType(modGdiPlus.GdipCreateFromHDC(nHDC, nGraphics), TorreZoStatus)
        If eStatus = TorreZoStatus.OK Then
            ' Out-of-range modes are replaced rather than rejected. Smoothing outside 0 to 4
            ' becomes 3 (None), and interpolation outside 0 to 7 becomes 5 (NearestNeighbor). The
            ' default interpolation of 0 is in range and is passed through as Default.
            If nSmoothingMode < 0 Or nSmoothingMode > 4 Then nSmoothingMode = 3
            If nInterpolationMode < 0 Or nInterpolationMode > 7 Then nInterpolationMode = 5
            modGdiPlus.GdipSetSmoothingMode(nGraphics, nSmoothingMode)
            modGdiPlus.GdipSetInterpolationMode(nGraphics, nInterpolationMode)
            ' In the GDI+ enumerations, compositing 3 is GammaCorrected and pixel offset 4 is
            ' Half. These two settings are fixed and are not taken from the caller.
            modGdiPlus.GdipSetCompositingQuality(nGraphics, 3)
            modGdiPlus.GdipSetPixelOffsetMode(nGraphics, 4)
            eStatus = CType(modGdiPlus.GdipDrawImageRectRectI(nGraphics, GetGdipImageFromTorreZoImage(nImage), nDstX, nDstY, nDstWidth, nDstHeight, nSrcX, nSrcY, nSrcWidth, nSrcHeight, GraphicsUnit.Pixel, Nothing, 0, 0), TorreZoStatus)
            ' On failure, the draw is retried once on the same Graphics with the cheaper settings
            ' that SetDrawingDefault also uses. The status returned is that of the retry.
            If eStatus <> TorreZoStatus.OK Then
                modGdiPlus.GdipSetSmoothingMode(nGraphics, 3)
                modGdiPlus.GdipSetInterpolationMode(nGraphics, 5)
                modGdiPlus.GdipSetCompositingQuality(nGraphics, 1)
                modGdiPlus.GdipSetPixelOffsetMode(nGraphics, 3)
                ' Only this retry passes nUnitMode. The first attempt always draws in pixels, so
                ' the unit argument matters only after a failed draw. The default of 2 equals
                ' GraphicsUnit.Pixel.
                eStatus = CType(modGdiPlus.GdipDrawImageRectRectI(nGraphics, GetGdipImageFromTorreZoImage(nImage), nDstX, nDstY, nDstWidth, nDstHeight, nSrcX, nSrcY, nSrcWidth, nSrcHeight, nUnitMode, Nothing, 0, 0), TorreZoStatus)
            End If
            ' The Graphics is deleted whether or not the draw succeeded. If it could not be
            ' created, the creation status is returned and nothing is drawn.
            modGdiPlus.GdipDeleteGraphics(nGraphics)
        End If
        Return eStatus
    End Function

    ''' <summary>
    ''' Draw an image from the descriptor collection on a HWND device context.
    ''' </summary>
    ''' <param name="nImage">Content the ID of a TorreZo image.</param>
    ''' <param name="HANDLE">Specifies the destination window handle.</param>
    ''' <param name="nDstX"></param>
    ''' <param name="nDstY"></param>
    ''' <param name="nDstWidth"></param>
    ''' <param name="nDstHeight"></param>
    ''' <param name="nSrcX"></param>
    ''' <param name="nSrcY"></param>
    ''' <param name="nSrcWidth"></param>
    ''' <param name="nSrcHeight"></param>
    ''' <param name="nSmoothingMode">Specifies the smoothing mode of the Graphics</param> 
    ''' <param name="nInterpolationMode">Specifies the interpolation mode of the Graphics</param>
    ''' <param name="nUnitMode">The specified coordinate system from windows GDI</param>
    ''' <returns>Return TorreZoStatus OK if success.</returns>
    Public Function DrawTorreZoImageRectOnHwnd(ByVal nImage As Integer, ByVal HANDLE As IntPtr, ByVal nDstX As Integer, ByVal nDstY As Integer, ByVal nDstWidth As Integer, ByVal nDstHeight As Integer, ByVal nSrcX As Integer, ByVal nSrcY As Integer, ByVal nSrcWidth As Integer, ByVal nSrcHeight As Integer, Optional ByVal nSmoothingMode As Integer = 3, Optional ByVal nInterpolationMode As Integer = 0, Optional ByVal nUnitMode As Integer = 2) As TorreZoStatus
        If GetImageIDX(nImage, False) = -1 Then Return TorreZoStatus.InvalidParameter
        Dim nGraphics As IntPtr
        ' These are the same steps as DrawTorreZoImageRectOnHDC, except that the Graphics is
        ' created on the window handle.
        Dim eStatus As TorreZoStatus = CType(modGdiPlus.GdipCreateFromHWND(HANDLE, nGraphics), TorreZoStatus)
        If eStatus = TorreZoStatus.OK Then
            If nSmoothingMode < 0 Or nSmoothingMode > 4 Then nSmoothingMode = 3
            If nInterpolationMode < 0 Or nInterpolationMode > 7 Then nInterpolationMode = 5
            modGdiPlus.GdipSetSmoothingMode(nGraphics, nSmoothingMode)
            modGdiPlus.GdipSetInterpolationMode(nGraphics, nInterpolationMode)
            modGdiPlus.GdipSetCompositingQuality(nGraphics, 3)
            modGdiPlus.GdipSetPixelOffsetMode(nGraphics, 4)
            eStatus = CType(modGdiPlus.GdipDrawImageRectRectI(nGraphics, GetGdipImageFromTorreZoImage(nImage), nDstX, nDstY, nDstWidth, nDstHeight, nSrcX, nSrcY, nSrcWidth, nSrcHeight, GraphicsUnit.Pixel, Nothing, 0, 0), TorreZoStatus)
            If eStatus <> TorreZoStatus.OK Then
                modGdiPlus.GdipSetSmoothingMode(nGraphics, 3)
                modGdiPlus.GdipSetInterpolationMode(nGraphics, 5)
                modGdiPlus.GdipSetCompositingQuality(nGraphics, 1)
                modGdiPlus.GdipSetPixelOffsetMode(nGraphics, 3)
                ' As in the HDC version, nUnitMode is used only by this retry. The first attempt
                ' always uses pixels.
                eStatus = CType(modGdiPlus.GdipDrawImageRectRectI(nGraphics, GetGdipImageFromTorreZoImage(nImage), nDstX, nDstY, nDstWidth, nDstHeight, nSrcX, nSrcY, nSrcWidth, nSrcHeight, nUnitMode, Nothing, 0, 0), TorreZoStatus)
            End If
            modGdiPlus.GdipDeleteGraphics(nGraphics)
        End If
        Return eStatus
    End Function

    ''' <summary>
    ''' Draw an image from the descriptor collection on a HWND device context.
    ''' </summary>
    ''' <param name="nImage">Content the ID of a TorreZo image.</param>
    ''' <param name="HANDLE">Specifies the destination window handle.</param>
    ''' <param name="nXsrc">Destination horizontal offset.</param>
    ''' <param name="nYsrc">Destination vertical offset.</param>
    ''' <param name="nWidth">Destination width.</param>
    ''' <param name="nHeight">Destination height.</param>
    ''' <returns>Return TorreZoStatus OK if success.</returns>
    Public Function DrawTorreZoImageOnHwnd(ByVal nImage As Integer, ByVal HANDLE As IntPtr, ByVal nXsrc As Integer, ByVal nYsrc As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, Optional ByVal nSmoothingMode As Integer = 3, Optional ByVal nInterpolationMode As Integer = 0, Optional ByVal nUnitMode As Integer = 2) As TorreZoStatus
        ' nXsrc and nYsrc are destination offsets. The whole image is scaled into the given
        ' rectangle.
        If GetImageIDX(nImage, False) = -1 Then Return TorreZoStatus.InvalidParameter
        Dim nGraphics As IntPtr
        Dim eStatus As TorreZoStatus = CType(modGdiPlus.GdipCreateFromHWND(HANDLE, nGraphics), TorreZoStatus)
        If eStatus = TorreZoStatus.OK Then
            If nSmoothingMode < 0 Or nSmoothingMode > 4 Then nSmoothingMode = 3
            If nInterpolationMode < 0 Or nInterpolationMode > 7 Then nInterpolationMode = 5
            ' In this function the page unit is set to nUnitMode before drawing. The destination
            ' rectangle is therefore read in that unit for both attempts, and the default of 2
            ' keeps pixels.
            modGdiPlus.GdipSetPageUnit(nGraphics, nUnitMode)
            modGdiPlus.GdipSetSmoothingMode(nGraphics, nSmoothingMode)
            modGdiPlus.GdipSetInterpolationMode(nGraphics, nInterpolationMode)
            modGdiPlus.GdipSetCompositingQuality(nGraphics, 3)
            modGdiPlus.GdipSetPixelOffsetMode(nGraphics, 4)
            eStatus = CType(modGdiPlus.GdipDrawImageRect(nGraphics, GetGdipImageFromTorreZoImage(nImage), nXsrc, nYsrc, nWidth, nHeight), TorreZoStatus)
            ' The retry keeps the page unit set above and lowers only the quality settings.
            If eStatus <> TorreZoStatus.OK Then
                modGdiPlus.GdipSetSmoothingMode(nGraphics, 3)
                modGdiPlus.GdipSetInterpolationMode(nGraphics, 5)
                modGdiPlus.GdipSetCompositingQuality(nGraphics, 1)
                modGdiPlus.GdipSetPixelOffsetMode(nGraphics, 3)
                eStatus = CType(modGdiPlus.GdipDrawImageRect(nGraphics, GetGdipImageFromTorreZoImage(nImage), nXsrc, nYsrc, nWidth, nHeight), TorreZoStatus)
            End If
            modGdiPlus.GdipDeleteGraphics(nGraphics)
        End If
        Return eStatus
    End Function

    ''' <summary>
    ''' Null streams are skipped, so frames without a stream can be passed.
    ''' </summary>
    Private Sub SafeStreamDispose(ByRef MS As System.IO.Stream)
        If Not MS Is Nothing Then MS.Dispose()
    End Sub

#End Region

#Region "Bitmaps Descriptors"

    ''' <summary>Serializes the releases of images, which share the descriptor array and its used count.</summary>
    Private ReadOnly m_SyncSelect As New Object

    ''' <summary>Dispose all images from the Bitmap descriptor collection.</summary>
    Public Sub DisposeAllImages()
        SyncLock m_SyncSelect
            ' Each pass releases the first occupied slot and then starts again from slot 0,
            ' because one release can also free frame images held in other slots. The loop ends
            ' only after a full pass finds every BitmapHandle at 0, or at -1 for an image kept on
            ' release, whose slot DisposeImage leaves in place.
            Dim bFind As Boolean = True
            While bFind
                bFind = False
                For i As Integer = 0 To m_GdPictureBitmapDescriptorLength - 1
                    If m_arTorreZoBitmap(i).BitmapHandle > 0 Then
                        bFind = True
                        DisposeImage(m_arTorreZoBitmap(i).BitmapHandle)
                        Exit For
                    End If
                Next
            End While
            ' Once every slot is empty, the capacity and used count are reset and the array is
            ' dropped, so the collection starts over empty.
            m_GdPictureBitmapDescriptorLength = 0
            m_GdPictureBitmapDescriptorUsed = 0
            m_arTorreZoBitmap = Nothing
        End SyncLock
    End Sub

    ''' <summary>Release one image from the Bitmap descriptors collection.</summary>
    ''' <param name="nImage">Identifiant de l'image (colonne BitmapHandle dans type Bitmap descriptor)</param>
    ''' <returns>TorreZoStatus</returns>
    <MethodImpl(MethodImplOptions.NoInlining Or MethodImplOptions.NoOptimization)>
    Public Function DisposeImage(ByVal nImage As Integer) As TorreZoStatus
        SyncLock m_SyncSelect
            Dim eStatus As TorreZoStatus = TorreZoStatus.OK
            Dim nImageIDX As Integer = GetImageIDX(nImage, False)
            Dim j As Integer
            ' An ID not found in the collection returns InvalidParameter and releases nothing.
            If nImageIDX = -1 Then Return TorreZoStatus.InvalidParameter
            With m_arTorreZoBitmap(nImageIDX)
                ' With KeepGdipFlateImageOnRelease set, nothing is freed. The Else branch only
                ' detaches the descriptor's references and leaves the slot in place.
                If Not .KeepGdipFlateImageOnRelease Then

                    ' Each frame of a multipage TIFF or GIF is an image of its own and is released
                    ' through this same function. A frame's stream is disposed even when its
                    ' handle is already 0.
                    If .IsMultiBitmapTiff Or .IsMultiBitmapGif Then
                        For j = 0 To .MultiBitmap.BitmapCount - 1
                            If .MultiBitmap.BitmapHandle(j) <> 0 Then eStatus = DisposeImage(.MultiBitmap.BitmapHandle(j))
                            SafeStreamDispose(.MultiBitmap.BitmapStreams(j))
                        Next
                    End If

                    ' multi tiff output gdimgplug
                    If .MultiTiffGdimgplugOutput Then
                        ' The stored JPEG quality is applied before the close call, since
                        ' CloseMultiBitmap receives only the bitmap and the compression.
                        modgdimgplug.GDIMGPLUG_SetTiffJpegCompression(.GdImgplugMultiTiffOutputConf.JpegQuality)
                        ' A close result of 1 means success and maps to status 0. Any other result
                        ' becomes GenericError.
                        eStatus = CType(IIf(modgdimgplug.GDIMGPLUG_CloseMultiBitmap(.GdImgplugMultiTiffOutputConf.Dib, ToGdimgplugTiffCompression(.GdImgplugMultiTiffOutputConf.Compression)) = 1, 0, TorreZoStatus.GenericError), TorreZoStatus)
                    End If

                    'si la mémoire du source d'origine a été allouée par gdi+ alors on libère gdi+ cette zone
                    If .RemoveMemorySource Then
                        'si on avait passé en global alloc ...
                        If .PixelSource = PixelSource.GdipMemoryAllocation Then
                            Dim p As IntPtr
                            ' Scan0 is read here because it needs the live bitmap, which is
                            ' disposed further down. The buffer is freed only while the stored
                            ' memory handle is still the bitmap's pixel pointer. When the two
                            ' differ, nothing is freed here.
                            If GetScan0(nImage, p) = TorreZoStatus.OK Then
                                If .MemoryHandle = p Then modGdiPlus.GdipFree(p)
                            End If
                        End If
                        If .PixelSource = PixelSource.MemorySource Then
                            Dim p As IntPtr
                            If GetScan0(nImage, p) = TorreZoStatus.OK Then
                                ' Memory from this source goes back through GlobalFree, while
                                ' GdipMemoryAllocation memory goes back through GdipFree. Each
                                ' buffer must return to the allocator that made it.
                                If .MemoryHandle = p Then modWinapi.GlobalFree(p)
                            End If
                        End If
                    End If

                    'libérer les ressources mémoire, nettoyage des flux
                    If .FileHandle <> Nothing Then modgdimgplug.GDIMGPLUG_CloseFileHandle(.FileHandle)
                    If Not .KeepGdipFlateImageOnRelease Then
                        If .GdiPlusFlatImage <> Nothing Then
                            Gdiplus.GdiplusScan0Shadow.Drop(.GdiPlusFlatImage)
                            Try
                                .GdiPlusBitmap.Dispose()
                            Finally
                            End Try
                        End If
                    End If

                    ' DIB source memory is returned with GlobalFree.
                    If .PixelSource = PixelSource.DibSource Then
                        modWinapi.GlobalFree(.DibSource)
                    End If

                    If .PixelSource = PixelSource.GdImgPlugDibBitmap Then
                        'picture may be multipage
                        If .IsMultiBitmapTiff Or .IsMultiBitmapGif Then
                            ' A multipage plug-in bitmap is closed as a multi bitmap with
                            ' compression 0. A single page is unloaded.
                            modgdimgplug.GDIMGPLUG_CloseMultiBitmap(.GdImgPlugDibBitmap, 0)
                        Else
                            modgdimgplug.GDIMGPLUG_Unload(.GdImgPlugDibBitmap)
                        End If
                    End If

                    If .PixelSource = PixelSource.GdImgPlugLockedDibSource Then
                        ' A locked page is unlocked against its parent bitmap rather than freed on
                        ' its own.
                        modgdimgplug.GDIMGPLUG_UnlockPage(.GdImgPlugDibBitmap, .GdImgPlugLockedDibSource, 0)
                    End If

                    If .RemoveFileSource Then
                        Try
                            ' The source file is deleted. Any error is ignored so the rest of the
                            ' release still runs.
                            Kill(.FileSource)
                        Catch
                        End Try
                    End If
                    'nettoyage de l'array
                    Array.Clear(m_arTorreZoBitmap, nImageIDX, 1)

                    ' When the last used slot is released, the used count is trimmed back past any
                    ' empty slots at the end. For example, with a used count of 5 and slots 3 and
                    ' 4 empty after slot 4 is released, the count drops to 3. The loop stops at 1,
                    ' so slot 0 stays counted even when it is empty.
                    If nImageIDX = m_GdPictureBitmapDescriptorUsed - 1 Then
                        'optimisation pour ne pas avoir trop largement le tableau 
                        Do While m_GdPictureBitmapDescriptorUsed - 1 > 0 AndAlso m_arTorreZoBitmap(m_GdPictureBitmapDescriptorUsed - 1).BitmapHandle = 0
                            m_GdPictureBitmapDescriptorUsed -= 1
                        Loop
                    End If

                Else
                    'keep source image but detach the dibsection source and gdi+ flatimage bitmap

                    m_arTorreZoBitmap(nImageIDX).BitmapHandle = -1
                    ' The Graphics, DC and byte references are dropped here without being
                    ' released.
                    m_arTorreZoBitmap(nImageIDX).GdiPlusFlatImage = Nothing
                    m_arTorreZoBitmap(nImageIDX).graphics = Nothing
                    m_arTorreZoBitmap(nImageIDX).DC = Nothing
                    m_arTorreZoBitmap(nImageIDX).BytesSource = Nothing
                End If
            End With
            ' The status returned is the last one set by a frame release or by the multipage
            ' close. Failures in the later cleanup steps are not reported.
            Return eStatus
        End SyncLock
    End Function

#End Region

#Region "Text and Transformations"

    ''' <summary>Set the text rendering mode hint of the specified Graphics.</summary>
    ''' <param name="nGraphics">Content the handle of a drawing GdipGraphics object.</param>
    ''' <param name="Mode">See TextRenderingHint</param>
    ''' <returns>Return TorreZoStatus error code</returns>
    Public Function SetTextRenderingHint(ByVal nGraphics As IntPtr, ByVal Mode As Integer) As TorreZoStatus
        SetTextRenderingHint = CType(modGdiPlus.GdipSetTextRenderingHint(nGraphics, Mode), TorreZoStatus)
    End Function

    ''' <summary>Applies the specified translation vector (dx and dy) by prepending it to the world transformation matrix of the specified Graphics.</summary>
    ''' <param name="nGraphics">Content the handle of a drawing GdipGraphics object.</param>
    ''' <param name="dx">x value of the translation.</param>
    ''' <param name="dy">y value of the translation.</param>
    ''' <param name="order">Value for the translation order, 0 MatrixOrder.Prepend or  1 MatrixOrder.Append.</param>
    ''' <returns>Return TorreZoStatus error code</returns>
    Public Function TranslateWorldTransform(ByVal nGraphics As IntPtr, ByVal dx As Single, ByVal dy As Single, ByVal order As Integer) As TorreZoStatus
        TranslateWorldTransform = CType(modGdiPlus.GdipTranslateWorldTransform(nGraphics, dx, dy, order), TorreZoStatus)
    End Function

#End Region

    ''' <summary>Create a new Brush Texture using the specified image.</summary>
    ''' <param name="nImage">Content the ID of a TorreZo image.</param>
    ''' <param name="WrapMd"></param>
    ''' <param name="texture">Out parameter to content brush handle</param>
    ''' <returns>Return TorreZoStatus error code</returns>
    Public Function CreateTexture(ByVal nImage As Integer, ByVal WrapMd As Integer, ByRef texture As IntPtr) As TorreZoStatus
        ' There is no ID check here. The image handle goes straight to GDI+, and its status is
        ' returned as is.
        CreateTexture = CType(modGdiPlus.GdipCreateTexture(GetGdipImageFromTorreZoImage(nImage), WrapMd, texture), TorreZoStatus)
    End Function

    ''' <summary>Draw an image on the surface. The point (x, y) specifies the location of the upper-left corner of the image.</summary>
    ''' <param name="nGraphics">Content the handle of a drawing GdipGraphics object.</param>
    ''' <param name="nImage">Content the ID of a TorreZo image.</param> 
    ''' <param name="nDisplayDestLeft">X-coordinate of the upper-left corner of the image.</param>
    ''' <param name="nDisplayDestTop">Y-coordinate of the upper-left corner of the image.</param>
    ''' <returns>Return TorreZoStatus error code</returns>
    Public Function DrawImageI(ByVal nGraphics As IntPtr, ByVal nImage As Integer, ByVal nDisplayDestLeft As Integer, ByVal nDisplayDestTop As Integer) As TorreZoStatus
        ' There is no ID check here either. Any failure comes back as the GDI+ status.
        DrawImageI = CType(modGdiPlus.GdipDrawImageI(nGraphics, GetGdipImageFromTorreZoImage(nImage), nDisplayDestLeft, nDisplayDestTop), TorreZoStatus)
    End Function

    ''' <summary>Draw an image at a specified location and with a specified shape. The image is scaled and sheared to fit in the shape given by the points parameter.</summary>
    ''' <param name="nGraphics">Content the handle of a drawing GdipGraphics object.</param>
    ''' <param name="nImage">Content the ID of a TorreZo image.</param>
    ''' <param name="dstpoints">A PointF array with three points that define the destination parallelogram. For each point given, the image, passed by the image parameter, corner that is mapped to it is:
    ''' array element: image corner mapped to
    ''' one: upper-left corner
    ''' two: top-right corner
    ''' three: lower-left corner 
    ''' For example, let the array contain the specified points {P1, P2, P3} and assume {P1' , P2', P3'} are point from the source image. The upper-left corner is mapped to P1, the top-right corner is mapped to P2, and the lower-left corner is mapped to P3. An affine transformation maps {P1', P2', P3'} onto {P1, P2, P3}.</param>
    ''' <param name="Count">Specifies the number of Point structures in pts. Must be 3.</param>
    ''' <returns>Return TorreZoStatus error code</returns>
    Public Function DrawImagePoints(ByVal nGraphics As IntPtr, ByVal nImage As Integer, ByRef dstpoints As PointF, ByVal Count As Integer) As TorreZoStatus
        ' dstpoints is passed by reference, so GDI+ reads Count points starting at it. Pass the
        ' first element of a three-point array.
        DrawImagePoints = CType(modGdiPlus.GdipDrawImagePoints(nGraphics, GetGdipImageFromTorreZoImage(nImage), dstpoints, Count), TorreZoStatus)
    End Function

    ''' <summary>Draw a portion of an image at a specified location.</summary>
    ''' <param name="nImageDest">Content the ID of a TorreZo image, the desitination surface.</param>
    ''' <param name="nImage">Content the ID of a TorreZo image, the image to draw.</param>
    ''' <param name="nDstLeft">Cible horizontal offset. Not used for fullpageframe.</param>
    ''' <param name="nDstTop">Cible vertical offset. Not used for fullpageframe.</param>
    ''' <param name="nDstWidth">Cible width. Not used for fullpageframe.</param>
    ''' <param name="nDstHeight">Cible height. Not used for fullpageframe.</param>
    ''' <param name="nSrcLeft">Source horizontal offset. Not used for fullpageframe.</param>
    ''' <param name="nSrcTop">Source vertical offset. Not used for fullpageframe.</param>
    ''' <param name="nSrcWidth">Width of the portion of the image to draw. Not used for fullpageframe.</param>
    ''' <param name="nSrcHeight">Height of the portion of the image to draw. Not used for fullpageframe.</param>
    ''' <param name="nInterpolationMode"></param>
    ''' <returns>Return TorreZoStatus error code</returns>
    Public Function DrawImageRect(ByVal nImageDest As Integer, ByVal nImage As Integer, ByVal nDstLeft As Integer, ByVal nDstTop As Integer, ByVal nDstWidth As Integer, ByVal nDstHeight As Integer, ByVal nSrcLeft As Integer, ByVal nSrcTop As Integer, ByVal nSrcWidth As Integer, ByVal nSrcHeight As Integer, ByVal nInterpolationMode As InterpolationMode) As TorreZoStatus
        ' An ID of 0 is rejected as GenericError before any Graphics is requested.
        If nImageDest = 0 Then Return TorreZoStatus.GenericError
        Dim nGraphics As IntPtr
        Dim eStatus As TorreZoStatus
        ' Getting the Graphics may convert an indexed destination to 24bpp RGB, and it marks the
        ' destination as edited.
        eStatus = GetImageGraphicsContext(nImageDest, nGraphics)
        If eStatus = TorreZoStatus.OK Then
            SetSmoothingMode(nGraphics, 3)
            SetCompositingQuality(nGraphics, 3)
            SetPixelOffsetMode(nGraphics, 4)
            SetInterpolationMode(nGraphics, nInterpolationMode)
            If eStatus = TorreZoStatus.OK Then
                ' Unit 2 is pixels, and no image attributes are used.
                eStatus = DrawImageRectRectI(nGraphics, nImage, nDstLeft, nDstTop, nDstWidth, nDstHeight, nSrcLeft, nSrcTop, nSrcWidth, nSrcHeight, 2, Nothing)
                If eStatus <> TorreZoStatus.OK Then
                    ' The retry keeps compositing at 3 and lowers pixel offset to None and
                    ' interpolation to NearestNeighbor.
                    SetCompositingQuality(nGraphics, 3)
                    SetPixelOffsetMode(nGraphics, 3)
                    SetInterpolationMode(nGraphics, 5)
                    eStatus = DrawImageRectRectI(nGraphics, nImage, nDstLeft, nDstTop, nDstWidth, nDstHeight, nSrcLeft, nSrcTop, nSrcWidth, nSrcHeight, 2, Nothing)
                End If
            End If
            ' The Graphics is deleted here, so the caller never receives it.
            DeleteGraphics(nGraphics)
        End If
        Return eStatus
    End Function

    ''' <summary>Draw a portion of an image at a specified location.</summary>
    ''' <param name="nGraphics">Content the handle of a drawing GdipGraphics object.</param>
    ''' <param name="nImage">Content the ID of a TorreZo image.</param>
    ''' <param name="nDisplayDestLeft">Cible horizontal offset. Not used for fullpageframe.</param>
    ''' <param name="nDisplayDestTop">Cible vertical offset. Not used for fullpageframe.</param>
    ''' <param name="nDisplayDestWidth">Cible width. Not used for fullpageframe.</param>
    ''' <param name="nDisplayDestHeight">Cible height. Not used for fullpageframe.</param>
    ''' <param name="nImageSrcLeft">Source horizontal offset. Not used for fullpageframe.</param>
    ''' <param name="nImageSrcTop">Source vertical offset. Not used for fullpageframe.</param>
    ''' <param name="nImageSrcWidth">Width of the portion of the image to draw. Not used for fullpageframe.</param>
    ''' <param name="nImageSrcHeight">Height of the portion of the image to draw. Not used for fullpageframe.</param>
    ''' <param name="UnitPixel">UnitType.UnitPixel for example</param>
    ''' <param name="imageAttributes">Content the handle of a GdipImageAttributes object.</param>
    ''' <returns>Return TorreZoStatus error code</returns>
    Public Function DrawImageRectRectI(ByVal nGraphics As IntPtr, ByVal nImage As Integer, ByVal nDisplayDestLeft As Integer, ByVal nDisplayDestTop As Integer, ByVal nDisplayDestWidth As Integer, ByVal nDisplayDestHeight As Integer, ByVal nImageSrcLeft As Integer, ByVal nImageSrcTop As Integer, ByVal nImageSrcWidth As Integer, ByVal nImageSrcHeight As Integer, ByVal UnitPixel As Integer, ByVal imageAttributes As IntPtr) As TorreZoStatus
        DrawImageRectRectI = CType(modGdiPlus.GdipDrawImageRectRectI(nGraphics, GetGdipImageFromTorreZoImage(nImage), nDisplayDestLeft, nDisplayDestTop, nDisplayDestWidth, nDisplayDestHeight, nImageSrcLeft, nImageSrcTop, nImageSrcWidth, nImageSrcHeight, UnitPixel, imageAttributes, 0, 0), TorreZoStatus)
    End Function

    ''' <summary>Draw a portion of an image at a specified location.</summary>
    ''' <param name="nGraphics">Content the handle of a drawing GdipGraphics object.</param>
    ''' <param name="nImage">Content the ID of a TorreZo image.</param>
    ''' <param name="nDisplayDestLeft">Cible horizontal offset. Not used for fullpageframe.</param>
    ''' <param name="nDisplayDestTop">Cible vertical offset. Not used for fullpageframe.</param>
    ''' <param name="nDisplayDestWidth">Cible width. Not used for fullpageframe.</param>
    ''' <param name="nDisplayDestHeight">Cible height. Not used for fullpageframe.</param>
    ''' <returns>Return TorreZoStatus error code</returns>
    Public Function DrawImageRectI(ByVal nGraphics As IntPtr, ByVal nImage As Integer, ByVal nDisplayDestLeft As Integer, ByVal nDisplayDestTop As Integer, ByVal nDisplayDestWidth As Integer, ByVal nDisplayDestHeight As Integer) As TorreZoStatus
        DrawImageRectI = CType(modGdiPlus.GdipDrawImageRectI(nGraphics, GetGdipImageFromTorreZoImage(nImage), nDisplayDestLeft, nDisplayDestTop, nDisplayDestWidth, nDisplayDestHeight), TorreZoStatus)
    End Function

    ''' <summary>Draws a line.</summary>
    ''' <param name="nGraphics">Content the handle of a drawing GdipGraphics object.</param>
    ''' <param name="npen">Content the handle of a GdipPen object.</param>
    ''' <param name="nXsrc">Absolute Left position of the line.</param>
    ''' <param name="nYsrc">Absolute Top position of the line.</param>
    ''' <param name="nXDest">Absolute Right position of the line.</param>
    ''' <param name="nYDest">Absolute Bottom position of the line.</param>
    ''' <returns>GDI Plus error code</returns>
    Public Function DrawLineI(nGraphics As IntPtr, npen As IntPtr, nXsrc As Integer, nYsrc As Integer, nXDest As Integer, nYDest As Integer) As TorreZoStatus
        DrawLineI = CType(modGdiPlus.GdipDrawLineI(nGraphics, npen, nXsrc, nYsrc, nXDest, nYDest), TorreZoStatus)
    End Function

    ''' <summary>Fills a rectangle on the Graphics object.</summary>
    ''' <param name="nGraphics">Content the handle of a drawing GdipGraphics object.</param>
    ''' <param name="nBrushBG">Content the handle of a GdipBrush object.</param>
    ''' <param name="oRECT">Content Rectangle stucture</param>
    ''' <param name="nCount">Content 1 </param>
    ''' <returns>GDI Plus error code</returns>
    Public Function FillRectangles(nGraphics As IntPtr, nBrushBG As IntPtr, ByRef oRECT As RECTF, nCount As Integer) As TorreZoStatus
        ' nCount RECTF entries are read starting at oRECT, so pass the first element of an array
        ' when filling more than one.
        FillRectangles = CType(modGdiPlus.GdipFillRectangles(nGraphics, nBrushBG, oRECT, nCount), TorreZoStatus)
    End Function

    ''' <summary>
    ''' Gets the availability of the specified version of a font style.
    ''' </summary>
    ''' <param name="sFontName">Content a string that specifies the name of the font</param>
    ''' <param name="nFontStyle">Content an integer that specifies a FontStyle value</param>
    ''' <param name="bIsAvailable">True if the font style is available</param>
    ''' <returns>Return TorreZoStatus InvalidParameter, AccessDenied, typeface not found or OK.</returns>
    Public Function FontIsStyleAvailable(ByVal sFontName As String, ByVal nFontStyle As Integer, ByRef bIsAvailable As Boolean) As TorreZoStatus
        Dim hFontFamily As IntPtr
        Dim nIsStyleavailable As Integer
        ' A null collection (0) looks the name up among the installed fonts.
        Dim eStatus As TorreZoStatus = CType(modGdiPlus.GdipCreateFontFamilyFromName(sFontName, 0, hFontFamily), TorreZoStatus)
        If eStatus = TorreZoStatus.OK Then
            eStatus = CType(modGdiPlus.GdipIsStyleAvailable(hFontFamily, nFontStyle, nIsStyleavailable), TorreZoStatus)
            ' The family is deleted whether or not the style query succeeded.
            DeleteFontFamily(hFontFamily)
        End If
        ' The result stays False when the family is not found, since the flag is still 0.
        bIsAvailable = (nIsStyleavailable = 1)
        Return eStatus
    End Function

#Region "Infos"

#Region "Height / Width / Fontstyle / Horizontal ..."

    ''' <summary>Gets the height, in pixels, of the specified image.</summary>
    ''' <param name="nImage">Content the ID of a TorreZo image.</param>
    ''' <param name="nHeight">Out parameter to content the height</param>
    ''' <returns>Return TorreZoStatus error code</returns>
    Public Function GetHeight(nImage As Integer, ByRef nHeight As Integer) As TorreZoStatus
        ' The out value is zeroed up front and again on failure, so callers get 0 rather than a
        ' stale value.
        nHeight = 0
        If GetImageIDX(nImage, False) = -1 Then Return TorreZoStatus.InvalidParameter
        Dim eStatus As TorreZoStatus = CType(modGdiPlus.GdipGetImageHeight(GetGdipImageFromTorreZoImage(nImage), nHeight), TorreZoStatus)
        If eStatus <> TorreZoStatus.OK Then nHeight = 0
        Return eStatus
    End Function

    ''' <summary>Gets the width, in pixels, of the specified image.</summary>
    ''' <param name="nImage">Content the ID of a TorreZo image.</param>
    ''' <param name="nWidth">Out parameter to content the width</param>
    ''' <returns>Return TorreZoStatus error code</returns>
    Public Function GetWidth(nImage As Integer, ByRef nWidth As Integer) As TorreZoStatus
        nWidth = 0
        If GetImageIDX(nImage, False) = -1 Then Return TorreZoStatus.InvalidParameter
        Dim eStatus As TorreZoStatus = CType(modGdiPlus.GdipGetImageWidth(GetGdipImageFromTorreZoImage(nImage), nWidth), TorreZoStatus)
        If eStatus <> TorreZoStatus.OK Then nWidth = 0
        Return eStatus
    End Function

    ''' <summary>Gets the horizontal resolution, in dots per inch, of the specified image.</summary>
    ''' <param name="nImage">Content the ID of a TorreZo image</param>
    ''' <param name="nHorizontalresolution"></param>
    ''' <returns>Return TorreZoStatus error code</returns>
    Public Function GetHorizontalResolution(nImage As Integer, ByRef nHorizontalresolution As Single) As TorreZoStatus
        nHorizontalresolution = 0
        If GetImageIDX(nImage, False) = -1 Then Return TorreZoStatus.InvalidParameter
        ' Unlike GetHeight, the resolution is not reset after a failed GDI+ call.
        Return CType(modGdiPlus.GdipGetImageHorizontalResolution(GetGdipImageFromTorreZoImage(nImage), nHorizontalresolution), TorreZoStatus)
    End Function

#End Region

#End Region

    ''' <summary>
    ''' Gets the initial descriptor image format
    ''' </summary>
    ''' <param name="nImage">Content the ID of a TorreZo image.</param>
    ''' <returns>The TorreZo type of image format</returns>
    Public Function GetDescriptorImageFormat(ByVal nImage As Integer) As DocumentFormat
        Dim nImageIDX As Integer = GetImageIDX(nImage, False)
        If nImageIDX <> -1 Then
            GetDescriptorImageFormat = m_arTorreZoBitmap(nImageIDX).ImageFormat
        Else
            GetDescriptorImageFormat = DocumentFormat.DocumentFormatUNKNOWN
        End If
    End Function

    ''' <summary> Gets the Graphics object of an image that can be used to draw on the image.</summary>
    ''' <param name="nImage">Content the ID of a TorreZo image.</param>
    ''' <param name="nGraphics">Out parameter to content the GdipGraphics object for the specified image.</param>
    ''' <param name="nPixelFormat">Content a PixelFormat value</param>
    ''' <param name="NoCheckLicense">For internal use only.</param>
    ''' <returns>Return TorreZoStatus error code</returns>
    Public Function GetImageGraphicsContext(ByVal nImage As Integer, ByRef nGraphics As IntPtr, Optional ByVal nPixelFormat As PixelFormat = PixelFormat.Undefined, Optional NoCheckLicense As Boolean = False) As TorreZoStatus
        ' NoCheckLicense lets internal callers such as GetImageDC skip the license check.
        If Not NoCheckLicense AndAlso Not CheckLicenseImageProc() Then Return TorreZoStatus.InvalidLicense
        If GetImageIDX(nImage, False) = -1 Then Return TorreZoStatus.InvalidParameter
        GetImageGraphicsContext = TorreZoStatus.OK
        ' When no format is given, the image's own format decides whether a conversion is needed.
        If nPixelFormat = PixelFormat.Undefined Then GetImagePixelFormat(nImage, nPixelFormat)
        ' GDI+ cannot create a Graphics on an indexed pixel format, so such images are converted
        ' to 24bpp RGB first. If the conversion fails, its status is returned and no Graphics is
        ' created.
        If IsPixelFormatIndexed(nPixelFormat) Then GetImageGraphicsContext = ConvertPixelFormat(nImage, PixelFormat.Format24bppRgb, False, 0, True)
        If GetImageGraphicsContext = TorreZoStatus.OK Then
            GetImageGraphicsContext = CType(modGdiPlus.GdipGetImageGraphicsContext(GetGdipImageFromTorreZoImage(nImage), nGraphics), TorreZoStatus)
            If GetImageGraphicsContext <> TorreZoStatus.OK Then
                ' On failure, a garbage collection is forced and the call is tried once more.
                System.GC.Collect()
                GetImageGraphicsContext = CType(modGdiPlus.GdipGetImageGraphicsContext(GetGdipImageFromTorreZoImage(nImage), nGraphics), TorreZoStatus)
            End If
            ' The image is marked as edited only when a context is obtained, since the caller can
            ' then draw on it.
            If GetImageGraphicsContext = TorreZoStatus.OK Then MarkAsEdited(nImage)
        End If
    End Function

    ''' <summary>
    ''' Set or reset to default value some important graphics settings of a Graphics object.
    ''' </summary>
    ''' <param name="nGraphics">Content the handle of a drawing GdipGraphics object.</param>
    Public Sub SetDrawingDefault(ByVal nGraphics As IntPtr)
        ' These are SmoothingMode None, NearestNeighbor interpolation, HighSpeed compositing and
        ' PixelOffsetMode None. They are the same fallback settings used by the draw retries.
        SetSmoothingMode(nGraphics, 3)
        SetInterpolationMode(nGraphics, 5)
        SetCompositingQuality(nGraphics, 1)
        SetPixelOffsetMode(nGraphics, 3)
    End Sub

    ''' <summary>
    ''' Gets the GDI device HDC for the image specified.
    ''' </summary>
    ''' <param name="nImage">Content the ID of a TorreZo image.</param>
    ''' <param name="hdc">Out parameter to content gdi drawing device context.</param>
    ''' <returns>TorreZoStatus error code</returns>
    Public Function GetImageDC(ByVal nImage As Integer, ByRef hdc As IntPtr) As TorreZoStatus

        Dim nImageIDX As Integer = GetImageIDX(nImage, False)
        Dim nGraphics As IntPtr
        Dim eStatus As TorreZoStatus
        If nImageIDX <> -1 Then
            ' One DC is cached per image. While it is held, later calls return the same DC with OK
            ' instead of creating another.
            If m_arTorreZoBitmap(nImageIDX).DC = Nothing Then
                eStatus = GetImageGraphicsContext(nImage, nGraphics, , True)
                If eStatus = TorreZoStatus.OK Then
                    eStatus = CType(modGdiPlus.GdipGetDC(nGraphics, hdc), TorreZoStatus)
                    If eStatus <> TorreZoStatus.OK Then
                        System.GC.Collect()
                        eStatus = CType(modGdiPlus.GdipGetDC(nGraphics, hdc), TorreZoStatus)
                    End If
                    ' Success is judged by a nonzero hdc, not by the status returned.
                    If hdc <> Nothing Then
                        nImageIDX = GetImageIDX(nImage, False)
                        ' The Graphics is stored with the DC because GDI+ needs it to release the
                        ' DC. Both stay until ReleaseImageDC.
                        m_arTorreZoBitmap(nImageIDX).DC = hdc
                        m_arTorreZoBitmap(nImageIDX).graphics = nGraphics
                    Else
                        ' If no DC was obtained, the Graphics is deleted so nothing is left open.
                        DeleteGraphics(nGraphics)
                    End If
                End If
            Else
                eStatus = TorreZoStatus.OK
                hdc = m_arTorreZoBitmap(nImageIDX).DC
            End If
        Else
            ' Unknown IDs return GenericError here, not InvalidParameter.
            eStatus = TorreZoStatus.GenericError
        End If

        Return eStatus

    End Function

    ''' <summary>
    ''' Releases a GDI device context (HDC) previously obtained by a call to GetImageDC.
    ''' </summary>
    ''' <param name="hdc">Content the GDI device context to releases.</param>
    ''' <returns>TorreZoStatus error code</returns>
    Public Function ReleaseImageDC(ByVal hdc As IntPtr) As TorreZoStatus

        ' The DC is mapped back to the image that holds it.
        Dim nImageIDX As Integer = GetImageIDXFromDC(hdc)
        Dim eStatus As TorreZoStatus
        If nImageIDX <> -1 Then
            If m_arTorreZoBitmap(nImageIDX).DC <> Nothing Then
                eStatus = CType(modGdiPlus.GdipReleaseDC(m_arTorreZoBitmap(nImageIDX).graphics, m_arTorreZoBitmap(nImageIDX).DC), TorreZoStatus)
                ' The Graphics is deleted and both fields are cleared only after the DC release
                ' succeeds. On failure they are kept, so the release can be tried again.
                If eStatus = TorreZoStatus.OK Then modGdiPlus.GdipDeleteGraphics(m_arTorreZoBitmap(nImageIDX).graphics)
                If eStatus = TorreZoStatus.OK Then
                    m_arTorreZoBitmap(nImageIDX).DC = Nothing
                    m_arTorreZoBitmap(nImageIDX).graphics = Nothing
                End If
            Else
                ' An image that holds no DC counts as already released.
                eStatus = TorreZoStatus.OK
            End If
        Else
            eStatus = TorreZoStatus.GenericError
        End If

        Return eStatus

    End Function

#Region "Pixels Formats and palettes"

    ''' <summary>Gets the bit depth (number of bits per pixel) associated with the specified image.</summary>
    ''' <param name="nImage">Content the ID of a TorreZo image.</param>
    ''' <param name="nIntPixelFormat">Out parameter to content the bit depth</param>
    ''' <returns>Return TorreZoStatus error code</returns>
    Public Function GetBitDepth(ByVal nImage As Integer, ByRef nIntPixelFormat As Integer) As TorreZoStatus
        Dim ePixelFormat As PixelFormat
        nIntPixelFormat = 0
        If GetImageIDX(nImage, False) = -1 Then Return TorreZoStatus.InvalidParameter
        Dim eStatus As TorreZoStatus = GetImagePixelFormat(nImage, ePixelFormat)
        ' Through GetPixelFormatBitDepth, unlisted formats report 32 and Undefined reports 0.
        If eStatus = TorreZoStatus.OK Then nIntPixelFormat = GetPixelFormatBitDepth(ePixelFormat)
        Return eStatus
    End Function

    ''' <summary> Return the bitdepth as an integer value </summary>
    ''' <param name="nImage">Content the ID of a TorreZo image.</param>
    Public Function GetIntPixelFormat3(ByVal nImage As Integer) As Integer
        Dim ePixelFormat As PixelFormat
        ' An invalid ID leaves the format at 0 (Undefined), which gives 0. The status of
        ' GetImagePixelFormat is not checked.
        If GetImageIDX(nImage, False) <> -1 Then GetImagePixelFormat(nImage, ePixelFormat)
        Return GetIntPixelFormat2(ePixelFormat)
    End Function

    Public Function GetPixelFormatBitDepth(ByVal nPixelFormat As PixelFormat) As Integer
        ' Undefined returns 0 as the function's default value. Any other unlisted format returns
        ' 32.
        If nPixelFormat <> PixelFormat.Undefined Then
            Select Case nPixelFormat
                Case PixelFormat.Format1bppIndexed : GetPixelFormatBitDepth = 1
                Case PixelFormat.Format4bppIndexed : GetPixelFormatBitDepth = 4
                Case PixelFormat.Format8bppIndexed : GetPixelFormatBitDepth = 8
                Case PixelFormat.Format16bppGrayScale : GetPixelFormatBitDepth = 16
                Case PixelFormat.Format16bppRgb555 : GetPixelFormatBitDepth = 16
                Case PixelFormat.Format16bppRgb565 : GetPixelFormatBitDepth = 16
                Case PixelFormat.Format16bppArgb1555 : GetPixelFormatBitDepth = 16
                Case PixelFormat.Format24bppRgb : GetPixelFormatBitDepth = 24
                Case PixelFormat.Format32bppRgb : GetPixelFormatBitDepth = 32
                Case PixelFormat.Format32bppArgb : GetPixelFormatBitDepth = 32
                Case PixelFormat.Format32bppPArgb : GetPixelFormatBitDepth = 32
                Case PixelFormat.Format48bppRgb : GetPixelFormatBitDepth = 48
                Case PixelFormat.Format64bppArgb : GetPixelFormatBitDepth = 64
                Case PixelFormat.Format64bppPArgb : GetPixelFormatBitDepth = 64
                Case Else : GetPixelFormatBitDepth = 32
            End Select
        End If
    End Function

    Public Function IsPixelFormatIndexed(ByVal nPixelFormat As PixelFormat) As Boolean
        ' &H10000 is the PixelFormat.Indexed flag. For example, Format8bppIndexed (&H30803) has it
        ' set.
        Return (nPixelFormat And &H10000) <> 0
    End Function

    Public Function IsPixelFormatHasAlpha(ByVal nPixelFormat As PixelFormat) As Boolean
        ' &H40000 is the PixelFormat.Alpha flag. It is set in Format32bppArgb and Format32bppPArgb
        ' but not in Format32bppRgb.
        Return (nPixelFormat And &H40000) <> 0
    End Function

    Public Function GetIntPixelFormat2(ByVal nPixelFormat As PixelFormat) As Integer
        Select Case nPixelFormat
            Case PixelFormat.Format1bppIndexed : GetIntPixelFormat2 = 1
            Case PixelFormat.Format4bppIndexed : GetIntPixelFormat2 = 4
            Case PixelFormat.Format8bppIndexed : GetIntPixelFormat2 = 8
            Case PixelFormat.Format16bppGrayScale : GetIntPixelFormat2 = 16
            Case PixelFormat.Format16bppRgb555 : GetIntPixelFormat2 = 16
            Case PixelFormat.Format16bppRgb565 : GetIntPixelFormat2 = 16
            Case PixelFormat.Format16bppArgb1555 : GetIntPixelFormat2 = 16
            Case PixelFormat.Format24bppRgb : GetIntPixelFormat2 = 24
            Case PixelFormat.Format32bppRgb : GetIntPixelFormat2 = 32
            Case PixelFormat.Format32bppArgb : GetIntPixelFormat2 = 32
            Case PixelFormat.Format32bppPArgb : GetIntPixelFormat2 = 32
            Case PixelFormat.Format48bppRgb : GetIntPixelFormat2 = 48
            Case PixelFormat.Format64bppArgb : GetIntPixelFormat2 = 64
            Case PixelFormat.Format64bppPArgb : GetIntPixelFormat2 = 64
            ' Unlike GetPixelFormatBitDepth, unlisted formats give 0 here.
            Case Else : GetIntPixelFormat2 = 0
        End Select
    End Function

    ''' <summary>
    ''' Gets the color palette associated with an indexed image.
    ''' </summary>
    ''' <param name="nImage">Content the ID of a TorreZo image.</param>
    ''' <param name="oPaletteARGB">Out parameter to content the color palette for the image.</param>
    ''' <returns>Return TorreZoStatus error code</returns>
    Public Function GetImagePaletteARGB(ByVal nImage As Integer, ByRef oPaletteARGB As ColorPaletteARGB) As TorreZoStatus

        Dim eStatus As TorreZoStatus
        Dim oPal As New modTypes.ColorPalette
        Dim oColor As Color

        eStatus = GetImagePalette(nImage, oPal)
        If eStatus = TorreZoStatus.OK Then
            ' Count is copied first, and only that many entries are filled. On any failure, the
            ' structure is left as it was passed in.
            oPaletteARGB.Initialize()
            oPaletteARGB.flags = oPal.flags
            oPaletteARGB.Count = oPal.Count
            For i As Integer = 0 To oPal.Count - 1
                ' Each packed ARGB integer is split into its four channels.
                oColor = Color.FromArgb(oPal.Entries(i))
                oPaletteARGB.Entries(i).Alpha = oColor.A
                oPaletteARGB.Entries(i).Red = oColor.R
                oPaletteARGB.Entries(i).Green = oColor.G
                oPaletteARGB.Entries(i).Blue = oColor.B
            Next
        End If

        Return eStatus

    End Function

    ''' <summary>
    ''' Gets the color palette associated with an indexed image.
    ''' </summary>
    ''' <param name="nImage">Content the ID of a TorreZo image.</param>
    ''' <param name="oPalette">Out parameter to content the color palette for the image.</param>
    Public Function GetImagePalette(ByVal nImage As Integer, ByRef oPalette As modTypes.ColorPalette) As TorreZoStatus

        Dim eStatus As TorreZoStatus = TorreZoStatus.OK
        Dim nImageIDX As Integer = GetImageIDX(nImage, True)

        If nImageIDX <> -1 Then
            ' The palette is initialized before the check, so a non-indexed image returns
            ' NotIndexedPixelFormat with an empty palette.
            oPalette.Initialize()
            ' An empty palette is treated as a non-indexed image.
            If m_arTorreZoBitmap(nImageIDX).GdiPlusBitmap.Palette.Entries.Length > 0 Then
                oPalette.flags = CType(m_arTorreZoBitmap(nImageIDX).GdiPlusBitmap.Palette.Flags, PaletteFlags)
                oPalette.Initialize()
                For i As Integer = 0 To m_arTorreZoBitmap(nImageIDX).GdiPlusBitmap.Palette.Entries.Length - 1
                    oPalette.Count = m_arTorreZoBitmap(nImageIDX).GdiPlusBitmap.Palette.Entries.Length
                    oPalette.Entries(i) = m_arTorreZoBitmap(nImageIDX).GdiPlusBitmap.Palette.Entries(i).ToArgb
                Next
            Else
                Return TorreZoStatus.NotIndexedPixelFormat
            End If
        Else
            eStatus = TorreZoStatus.InvalidParameter
        End If

        Return eStatus

    End Function

    ''' <summary>
    ''' Sets the color palette associated with an indexed image.
    ''' </summary>
    ''' <param name="nImage">Content the ID of a TorreZo image.</param>
    ''' <param name="oPalette">Content the color palette for the image.</param>
    Public Function SetImagePalette(ByVal nImage As Integer, ByRef oPalette As modTypes.ColorPalette) As TorreZoStatus
        ' The image is marked as edited only after the palette is set successfully.
        SetImagePalette = SetImagePaletteInternal(nImage, oPalette)
        If SetImagePalette = TorreZoStatus.OK Then MarkAsEdited(nImage)
    End Function

#End Region

#End Region

End Module
