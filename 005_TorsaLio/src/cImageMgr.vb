' Keeps a registry of image descriptors under integer IDs taken from a counter, and one lock
' object guards the dictionary and the counter. GetFreeDescriptorIDX issues the next ID and stores
' an empty descriptor, which CreateGdPictureBitmap then fills. Lookups resolve an ID and can
' follow a multi-page image to the descriptor of its loaded page. DisposeImage releases a
' descriptor's native and managed resources according to its pixel source. A multi-page image
' keeps one stream per page and can have one page loaded as its own descriptor, whose ID is held
' in SelectedBitmapID. UpdateSelectedBitmap and UpdateGdPictureImage write an edited page back
' into that page's stream.
Imports System.Drawing.Imaging
Imports TorsaLio.GdImgPlugImports
Imports TorsaLio.WinApiInvokes
Imports TorsaLio.Gdiplus
Imports TorsaLio.Globals
Imports System.IO

Friend NotInheritable Class cImageMgr

#Region "Properties"
    ''' <summary>
    ''' Guards m_GdPictureImageCollector and m_LastImageID. SyncLock uses Monitor, which is
    ''' re-entrant, so DisposeAllImages can call DisposeImage while it already holds this lock.
    ''' </summary>
    Private m_SyncObj As New Object()

    ''' <summary>
    ''' Holds the last ID issued. IDs go 1, 2, 3 and are not reused until DisposeAllImages resets
    ''' this to 0, so 0 is never a registered ID. GetImageKey relies on every key lying in
    ''' 1..m_LastImageID.
    ''' </summary>
    Private m_LastImageID As Integer = 0
    ''' <summary>
    ''' Sorted by ID, so enumerating Values gives ascending IDs. GetGdPictureImageFromDC therefore
    ''' returns the lowest-ID match, and DisposeAllImages disposes the lowest ID first.
    ''' </summary>
    Private m_GdPictureImageCollector As New System.Collections.Generic.SortedDictionary(Of Integer, GdPictureBitmapDescriptor)
#End Region

#Region "BitmapDescriptor Management"
    ''' <summary>
    ''' Scans all descriptors linearly under the lock and returns Nothing when no descriptor holds
    ''' this DC.
    ''' </summary>
    Friend Function GetGdPictureImageFromDC(ByVal hdc As IntPtr) As GdPictureBitmapDescriptor
        Dim oImg As GdPictureBitmapDescriptor
        Dim tempImg As GdPictureBitmapDescriptor = Nothing

        SyncLock m_SyncObj
            For Each oImg In m_GdPictureImageCollector.Values
                If hdc = oImg.DC Then
                    tempImg = oImg
                    Exit For
                End If
            Next
        End SyncLock
        Return tempImg
    End Function

    ''' <summary>
    ''' Returns Nothing for an unknown ID. With bSearchForCurrentPage, a TIFF, GIF or JB2 multi-page
    ''' image that has pages and a selected index is swapped for its loaded page's descriptor. The
    ''' exception is a read-only one sourced from a GDI+ file, which is returned itself.
    ''' </summary>
    Friend Function GetGdPictureImage(ByVal ImageID As Integer, Optional ByVal bSearchForCurrentPage As Boolean = False) As GdPictureBitmapDescriptor
        Dim tempImg As GdPictureBitmapDescriptor = Nothing
        Dim bFollowPageHandle As Boolean = False
        SyncLock m_SyncObj
            If m_GdPictureImageCollector.TryGetValue(ImageID, tempImg) Then
                If bSearchForCurrentPage AndAlso (tempImg.IsMultiBitmapTiff Or tempImg.IsMultiBitmapGif Or tempImg.IsMultiBitmapJB2) AndAlso tempImg.MultiBitmap.BitmapCount > 0 Then
                    If Not (tempImg.MultiBitmap.IsReadOnly And tempImg.PixelSource = PixelSource.FileSourceGdip) _
                    AndAlso (tempImg.MultiBitmap.IdxSelectedBitmap >= 0) Then
                        bFollowPageHandle = True
                    End If
                End If
            End If
        End SyncLock
        If bFollowPageHandle Then
            ' The recursive call uses the default False, so it follows only one level. If
            ' SelectedBitmapID is 0, meaning no page is loaded, the result is Nothing because ID 0
            ' is never issued.
            tempImg = GetGdPictureImage(tempImg.MultiBitmap.SelectedBitmapID)
        End If
        Return tempImg
    End Function

    Friend Function IsValidGdPictureImage(ByVal ImageID As Integer, Optional ByVal bSearchForCurrentPage As Boolean = False) As Boolean
        Return GetGdPictureImage(ImageID, bSearchForCurrentPage) IsNot Nothing
    End Function

    ''' <summary>
    ''' Precondition: ImageID must be registered, since the lookup result is used without a Nothing
    ''' check.
    ''' </summary>
    Friend Function IsMetaFile(ByVal ImageID As Integer) As Boolean
        Dim tempImg As GdPictureBitmapDescriptor
        tempImg = GetGdPictureImage(ImageID)
        Return ((tempImg.ImageFormat = DocumentFormat.DocumentFormatEMF) Or (tempImg.ImageFormat = DocumentFormat.DocumentFormatWMF))
    End Function

    ''' <summary>
    ''' Increments the counter and adds the entry inside one lock, so two callers cannot receive the
    ''' same ID. For example, after IDs 1 to 3 the next call sets ImageID to 4 and registers an
    ''' empty descriptor under it.
    ''' </summary>
    Private Function GetFreeDescriptorIDX(ByRef ImageID As Integer) As GdPictureBitmapDescriptor
        Dim tempImg As New GdPictureBitmapDescriptor()
        SyncLock m_SyncObj
            m_LastImageID += 1
            ImageID = m_LastImageID
            m_GdPictureImageCollector.Add(ImageID, tempImg)
        End SyncLock
        Return tempImg
    End Function

    Friend Function CreateGdPictureBitmap(ByRef ImageID As Integer, ByVal GdiPlusFlatImage As IntPtr, ByVal ImageFormat As DocumentFormat, Optional ByVal sFilePath As String = "", Optional ByVal nPixelSource As PixelSource = PixelSource.UnknownSource) As GdPictureBitmapDescriptor
        Dim tempImg As GdPictureBitmapDescriptor
        ' The descriptor is registered before it is filled, because ImageForceValidation and
        ' GetGdipImageFormat take the ID and look the descriptor up through it.
        tempImg = GetFreeDescriptorIDX(ImageID)
        With tempImg
            If Len(sFilePath) > 0 Then
                .FileSource = sFilePath
            End If
            .ImageFormat = ImageFormat
            .GdiPlusFlateImage = GdiPlusFlatImage
            .PixelSource = nPixelSource
            ' With a zero handle, GdiPlusBitmap stays unset and the format stays as passed.
            ' Otherwise an UNKNOWN format is detected from the GDI+ image.
            If GdiPlusFlatImage <> Nothing Then
                GdPictureBitmapManager.ImageForceValidation(ImageID)
                .GdiPlusBitmap = GdiplusGlobals.GetBitmapFromGdip(GdiPlusFlatImage)
                If .ImageFormat = DocumentFormat.DocumentFormatUNKNOWN Then
                    .ImageFormat = GdPictureBitmapManager.GetGdipImageFormat(ImageID)
                End If
            End If
        End With
        Return tempImg
    End Function

    ''' <summary>
    ''' Returns InvalidParameter for an unknown ID. Otherwise it returns OK, unless closing
    ''' multi-TIFF output or disposing the loaded page fails. A descriptor with MultiPageTiffLock
    ''' set is left untouched and still reports OK. With keepInDict, the ID stays registered and its
    ''' resource fields are cleared, so UpdateGdPictureImage can refill the same descriptor.
    ''' </summary>
    Friend Function DisposeImage(ByVal ImageID As Integer, Optional ByVal keepInDict As Boolean = False) As GdPictureStatus
        Dim Tmp As System.IntPtr
        Dim tmpBitmapDesc As GdPictureBitmapDescriptor
        Dim i As Integer, oImagePtr As Object
        DisposeImage = GdPictureStatus.OK
        tmpBitmapDesc = GetGdPictureImage(ImageID)

        If tmpBitmapDesc IsNot Nothing Then
            With tmpBitmapDesc
                If .MultiPageTiffLock = False Then
                    If .MultiTiffGdimgplugOutput Then
                        ' The JPEG quality is set before the close, so the final write uses it. A
                        ' close result of 1 maps to 0 (OK); any other result maps to GenericError.
                        Call GDIMGPLUG_SetTiffJpegCompression(.GdImgplugMultiTiffOutputConf.JpegQuality)
                        DisposeImage = IIf(GDIMGPLUG_CloseMultiBitmap(.GdImgplugMultiTiffOutputConf.Dib, GdPictureBitmapManager.ToGdimgplugTiffCompression(.GdImgplugMultiTiffOutputConf.Compression)) = 1, 0, GdPictureStatus.GenericError)
                    Else

                        If (.IsMultiBitmapTiff Or .IsMultiBitmapGif Or .IsMultiBitmapJB2) Then
                            ' A nonzero ID counts as True here. The loaded page descriptor is
                            ' disposed first, through recursion, and its status becomes this
                            ' call's result.
                            If .MultiBitmap.SelectedBitmapID Then DisposeImage = DisposeImage(.MultiBitmap.SelectedBitmapID)

                            For i = 0 To .MultiBitmap.BitmapCount - 1
                                modHelper.SafeStreamDispose(.MultiBitmap.BitmapStreams(i))
                            Next i

                            ' Only the GdImgPlug provider holds a multi-page handle that must be
                            ' closed here; the GDI+ case does nothing.
                            Select Case .MultiBitmap.CodecProvider
                                Case CodecProvider.CodecProviderGdiplus
                                Case CodecProvider.CodecProviderGdimgPlug
                                    oImagePtr = .MultiBitmap.MultiBitmapHandle
                                    GDIMGPLUG_CloseMultiBitmap(oImagePtr, 0)
                            End Select
                        Else
                            If .PixelSource = PixelSource.GdImgPlugDibBitmap Then
                                Call GDIMGPLUG_Unload(.GdImgPlugDibBitmap)
                            End If
                            If .PixelSource = PixelSource.GdImgPlugLockedDibSource Then
                                Call GDIMGPLUG_UnlockPage(.GdImgPlugDibBitmap, .GdImgPlugLockedDibSource, 0)
                            End If
                        End If
                    End If

                    ' Frees the memory block only when it is flagged for removal and GetScan0
                    ' reports the same pointer as MemoryHandle. GetScan0 looks the image up by ID,
                    ' which is one reason the dictionary removal comes last.
                    If .RemoveMemorySource AndAlso .PixelSource = PixelSource.MemorySource AndAlso GdPictureBitmapManager.GetScan0(ImageID, Tmp, True) = GdPictureStatus.OK Then
                        If .MemoryHandle = Tmp Then GlobalFree(Tmp)
                    End If

                    If .GdiPlusFlateImage <> Nothing Then
                        ' Exceptions from Dispose are swallowed, and a message box appears only
                        ' when DEBUG is set.
                        TorreZo.Gdiplus.GdiplusScan0Shadow.Drop(.GdiPlusFlateImage)
                        Try
                            .GdiPlusBitmap.Dispose()
                        Catch
                            If GdPictureBitmapManager.DEBUG Then
                                MsgBox("Error with GdiPlusBitmap.Dispose: " + Err.Description)
                            End If
                        End Try
                    End If

                    If .PixelSource = PixelSource.DibSource Then GlobalFree(.DibSource)
                    If .PixelSource = PixelSource.Jbig2Img Then GDIMGPLUG_JB2PDF_ReleaseImage(.Jbig2Image)

                    .streamHandler.Dispose()
                    If Not .backStream Is Nothing Then .backStream.Dispose()
                    ' Any failure to delete the source file is ignored.
                    If (.RemoveFileSource) Then
                        Try
                            System.IO.File.Delete(.FileSource)
                        Catch
                        End Try
                    End If

                    ' Removal happens only after every resource above has been released.
                    If Not keepInDict Then

                        SyncLock m_SyncObj
                            Call m_GdPictureImageCollector.Remove(ImageID)
                        End SyncLock

                    Else

                        ' The descriptor object and its ID survive, so these references are
                        ' cleared to drop the resources just released.
                        .IPTC = Nothing
                        .GdipMultiTiffOutputConf = Nothing
                        .FileSource = Nothing
                        .GdImgPlugDibBitmap = Nothing
                        .GdImgPlugLockedDibSource = Nothing
                        .Jbig2Image = Nothing
                        .DibSource = Nothing
                        .GdiPlusBitmap = Nothing
                        .MemoryHandle = Nothing
                        .MultiBitmap = Nothing
                        .GdImgplugMultiTiffOutputConf = Nothing
                        .graphics = Nothing
                        .DC = Nothing
                        .MultiJB2Output = Nothing
                        .GdiPlusFlateImage = Nothing
                        .streamHandler = Nothing
                        .backStream = Nothing
                    End If
                Else
                    If GdPictureBitmapManager.DEBUG Then
                        MsgBox("ImageID " + Str(ImageID) + " is locked")
                    End If
                End If

            End With
        Else
            Return GdPictureStatus.InvalidParameter
        End If
    End Function

    ''' <summary>
    ''' Each pass disposes one descriptor and then leaves the For Each, because DisposeImage removes
    ''' entries and that invalidates the enumerator. The loop ends when a pass finds no non-Nothing
    ''' descriptor.
    ''' </summary>
    Friend Sub DisposeAllImages()
        Dim bDisposed As Boolean = True, oImg As GdPictureBitmapDescriptor
        SyncLock m_SyncObj
        While bDisposed
            bDisposed = False
            For Each oImg In m_GdPictureImageCollector.Values
                If Not oImg Is Nothing Then
                    bDisposed = True
                    ' The lock must be cleared first. DisposeImage leaves a locked descriptor in
                    ' the dictionary, so this loop would keep finding it.
                    oImg.MultiPageTiffLock = False
                    Call DisposeImage(GetImageKey(oImg))
                    Exit For
                End If
            Next
        End While
        ' IDs restart at 1 after this.
        m_LastImageID = 0
        m_GdPictureImageCollector.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Finds the key by reference identity, checking 1..m_LastImageID in order, and returns -1 when
    ''' the descriptor is not registered.
    ''' </summary>
    Private Function GetImageKey(ByVal img As GdPictureBitmapDescriptor) As Integer
        Dim i As Integer
        GetImageKey = -1
        For i = 1 To m_LastImageID
            If m_GdPictureImageCollector.ContainsKey(i) AndAlso m_GdPictureImageCollector.Item(i) Is img Then
                GetImageKey = i
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Both ids must be registered. An editable multi-page image with a page selected gets
    ''' NewImage as that page. Anything else takes over NewImage's contents and NewImageID is
    ''' dropped.
    ''' </summary>
    Friend Sub UpdateGdPictureImage(ByVal ImageToUpdateID As Integer, ByVal NewImageID As Integer)
        Dim imgToUpdate As GdPictureBitmapDescriptor, iBitmap As Integer
        imgToUpdate = GetGdPictureImage(ImageToUpdateID)
        Dim NewImage As GdPictureBitmapDescriptor
        NewImage = GetGdPictureImage(NewImageID)
        ' Editable multi-page branch. The new image becomes the selected page, and its encoded
        ' form replaces that page's stream.
        If (imgToUpdate.IsMultiBitmapTiff Or imgToUpdate.IsMultiBitmapGif Or imgToUpdate.IsMultiBitmapJB2) And (Not imgToUpdate.MultiBitmap.IsReadOnly) And (imgToUpdate.MultiBitmap.IdxSelectedBitmap >= 0) Then
            iBitmap = imgToUpdate.MultiBitmap.SelectedBitmapID
            ' Any previously loaded page descriptor is disposed and its ID cleared before the
            ' stream is replaced.
            If iBitmap Then
                Call DisposeImage(iBitmap)
                imgToUpdate.MultiBitmap.SelectedBitmapID = 0
            End If
            Dim gdipStatus As GdPictureStatus
            ' The old page stream is released and swapped for an empty MemoryStream, which the
            ' save below fills.
            modHelper.SafeStreamDispose(imgToUpdate.MultiBitmap.BitmapStreams(imgToUpdate.MultiBitmap.IdxSelectedBitmap))
            imgToUpdate.MultiBitmap.BitmapStreams(imgToUpdate.MultiBitmap.IdxSelectedBitmap) = New MemoryStream
            ' TIFF pages are saved as TIFF with 4 when NewImage has a gray palette, otherwise with
            ' 2. JB2 pages are always saved as TIFF with 4, and GIF pages as PNG with 0.
            If imgToUpdate.IsMultiBitmapTiff Then
                Dim bHasGrayPalette As Boolean = False
                Dim pxF As PixelFormat
                If GdPictureBitmapManager.GetGdPictureImagePixelFormat(NewImageID, pxF) = GdPictureStatus.OK Then
                    bHasGrayPalette = GdPictureBitmapManager.HasGrayPalette(NewImageID, False)
                End If
                If bHasGrayPalette Then
                    gdipStatus = GdPictureBitmapManager.SaveAsStreamGdip(NewImageID, imgToUpdate.MultiBitmap.BitmapStreams(imgToUpdate.MultiBitmap.IdxSelectedBitmap), DocumentFormat.DocumentFormatTIFF, 4, True, True)
                Else
                    gdipStatus = GdPictureBitmapManager.SaveAsStreamGdip(NewImageID, imgToUpdate.MultiBitmap.BitmapStreams(imgToUpdate.MultiBitmap.IdxSelectedBitmap), DocumentFormat.DocumentFormatTIFF, 2, True, True)
                End If
            ElseIf imgToUpdate.IsMultiBitmapJB2 Then
                gdipStatus = GdPictureBitmapManager.SaveAsStreamGdip(NewImageID, imgToUpdate.MultiBitmap.BitmapStreams(imgToUpdate.MultiBitmap.IdxSelectedBitmap), DocumentFormat.DocumentFormatTIFF, 4, True, True)
            ElseIf imgToUpdate.IsMultiBitmapGif Then
                gdipStatus = GdPictureBitmapManager.SaveAsStreamGdip(NewImageID, imgToUpdate.MultiBitmap.BitmapStreams(imgToUpdate.MultiBitmap.IdxSelectedBitmap), DocumentFormat.DocumentFormatPNG, 0, True, True)
            End If
            ' On success, OwnerPage is reset, NewImageID becomes the loaded page, and it is marked
            ' not edited, so UpdateSelectedBitmap will not re-save it until it changes again. On
            ' failure, the page stream stays empty and NewImageID stays registered on its own.
            If gdipStatus = GdPictureStatus.OK Then
                imgToUpdate.MultiBitmap.OwnerPage(imgToUpdate.MultiBitmap.IdxSelectedBitmap) = 0
                imgToUpdate.MultiBitmap.SelectedBitmapID = NewImageID
                GdPictureBitmapManager.MarkAsNotEdited(NewImageID)
            End If
            Return
        Else
            ' Releases ImageToUpdateID's resources but keeps its ID and object, then moves every
            ' resource reference from NewImage onto it.
            DisposeImage(ImageToUpdateID, True)

            With imgToUpdate
                .PixelSource = NewImage.PixelSource
                .BytesSource = NewImage.BytesSource
                .DibSource = NewImage.DibSource
                .Encrypted = NewImage.Encrypted
                .MemoryHandle = NewImage.MemoryHandle
                .GdiPlusFlateImage = NewImage.GdiPlusFlateImage
                .GdiPlusBitmap = NewImage.GdiPlusBitmap
                .GdImgPlugDibBitmap = NewImage.GdImgPlugDibBitmap
                .Jbig2Image = NewImage.Jbig2Image
                .GdImgPlugLockedDibSource = NewImage.GdImgPlugLockedDibSource
                .MultiTiffGdimgplugOutput = NewImage.MultiTiffGdimgplugOutput
                .MultiJB2Output = NewImage.MultiJB2Output
                .GdImgplugMultiTiffOutputConf = NewImage.GdImgplugMultiTiffOutputConf
                .GdipMultiTiffOutputConf = NewImage.GdipMultiTiffOutputConf
                .FileSource = NewImage.FileSource
                .RemoveFileSource = NewImage.RemoveFileSource
                .RemoveMemorySource = NewImage.RemoveMemorySource
                .ImageFormat = NewImage.ImageFormat
                .IsMultiBitmapTiff = NewImage.IsMultiBitmapTiff
                .IsMultiBitmapGif = NewImage.IsMultiBitmapGif
                .IsMultiBitmapJB2 = NewImage.IsMultiBitmapJB2
                .MultiBitmap = NewImage.MultiBitmap
                .IPTC = NewImage.IPTC
                .IPTCcount = NewImage.IPTCcount
                .HasEdited = NewImage.HasEdited
                .DC = NewImage.DC
                .graphics = NewImage.graphics
                .streamHandler = NewImage.streamHandler
                .backStream = NewImage.backStream
            End With

            ' NewImageID is only removed, not disposed, because its handles and streams now belong
            ' to ImageToUpdateID, and disposing it would free them.
            SyncLock m_SyncObj
                m_GdPictureImageCollector.Remove(NewImageID)
            End SyncLock
        End If

    End Sub

#End Region

#Region "BitmapDescriptor ""Bonus"" tools"
    ''' <summary>
    ''' Returns IntPtr.Zero for an unknown ID or a multi-page image with no pages. A multi-page
    ''' image recurses into its loaded page. If that gives zero, for example when SelectedBitmapID
    ''' is 0, a GDI+ provider falls back to the container's own handle.
    ''' </summary>
    Friend Function GetGdipImageFromGdPictureImage(ByVal nImage As Integer) As IntPtr
        Dim tmpScan As GdPictureBitmapDescriptor
        GetGdipImageFromGdPictureImage = IntPtr.Zero
        tmpScan = GetGdPictureImage(nImage)
        If tmpScan Is Nothing Then Return IntPtr.Zero
        If tmpScan IsNot Nothing Then
            If (tmpScan.IsMultiBitmapTiff Or tmpScan.IsMultiBitmapGif Or tmpScan.IsMultiBitmapJB2) Then
                If tmpScan.MultiBitmap.BitmapCount > 0 Then
                    GetGdipImageFromGdPictureImage = GetGdipImageFromGdPictureImage(tmpScan.MultiBitmap.SelectedBitmapID)
                    If GetGdipImageFromGdPictureImage = IntPtr.Zero Then
                        If tmpScan.MultiBitmap.CodecProvider = CodecProvider.CodecProviderGdiplus Then GetGdipImageFromGdPictureImage = tmpScan.GdiPlusFlateImage
                    End If
                End If
            Else
                ' For a single image, GdiplusScan0Shadow.Sync is called on the handle before it is
                ' handed out.
                GetGdipImageFromGdPictureImage = tmpScan.GdiPlusFlateImage
                TorreZo.Gdiplus.GdiplusScan0Shadow.Sync(tmpScan.GdiPlusFlateImage)
            End If
        End If
    End Function


    ''' <summary>
    ''' Follows the same resolution as GetGdipImageFromGdPictureImage, but returns the managed
    ''' Bitmap and yields Nothing where that method yields zero.
    ''' </summary>
    Friend Function GetBitmapFromGdPictureImage(ByVal nImage As Integer) As System.Drawing.Bitmap
        GetBitmapFromGdPictureImage = Nothing
        Dim tempImg As GdPictureBitmapDescriptor = GdPictureBitmapManager.oImgManager.GetGdPictureImage(nImage)
        If tempImg Is Nothing Then Return Nothing
        If tempImg IsNot Nothing Then
            If (tempImg.IsMultiBitmapTiff Or tempImg.IsMultiBitmapGif Or tempImg.IsMultiBitmapJB2) Then
                If tempImg.MultiBitmap.BitmapCount > 0 Then
                    GetBitmapFromGdPictureImage = GetBitmapFromGdPictureImage(tempImg.MultiBitmap.SelectedBitmapID)
                    If GetBitmapFromGdPictureImage Is Nothing Then
                        If tempImg.MultiBitmap.CodecProvider = CodecProvider.CodecProviderGdiplus Then GetBitmapFromGdPictureImage = tempImg.GdiPlusBitmap
                    End If
                End If
            Else
                GetBitmapFromGdPictureImage = tempImg.GdiPlusBitmap
                TorreZo.Gdiplus.GdiplusScan0Shadow.Sync(tempImg.GdiPlusFlateImage)
            End If
        End If
    End Function

    ''' <summary>
    ''' Precondition: the ID must be registered. While the lock is set, DisposeImage leaves the
    ''' descriptor and its resources in place.
    ''' </summary>
    Friend Sub SetTiffLock(ByVal Image As Integer, ByVal Lock As Boolean)
        Dim Tmp As GdPictureBitmapDescriptor
        Tmp = GetGdPictureImage(Image)
        Tmp.MultiPageTiffLock = Lock
    End Sub

    ''' <summary>
    ''' Writes the loaded page back into its container's page stream when the container is editable
    ''' and the page has been edited, then unloads the page if bDispose is set. "TIFF" and "JBIG2"
    ''' are encoded like TIFF pages in UpdateGdPictureImage, and "GIF" is encoded as PNG. Any other
    ''' string gives Aborted, so nothing is written.
    ''' </summary>
    Friend Sub UpdateSelectedBitmap(ByVal nImage As Integer, ByVal sImageFormat As String, ByVal bDispose As Boolean)
        'il faut simuler une commutation de pages multi-page tiff
        Dim bEdited As Boolean, selectedImgDesc As GdPictureBitmapDescriptor, iImage As GdPictureBitmapDescriptor, gdipStatus As GdPictureStatus, ms As MemoryStream

        iImage = GetGdPictureImage(nImage)
        If iImage Is Nothing Then
            Exit Sub
        End If
        With iImage
            ' Needs a selected index, at least one page and a nonzero page ID. Otherwise nothing
            ' is saved and nothing is disposed.
            If .MultiBitmap.IdxSelectedBitmap >= 0 AndAlso .MultiBitmap.BitmapCount > 0 AndAlso .MultiBitmap.SelectedBitmapID Then
                bEdited = False
                If Not .MultiBitmap.IsReadOnly Then
                    selectedImgDesc = GetGdPictureImage(.MultiBitmap.SelectedBitmapID)
                    If Not selectedImgDesc Is Nothing Then
                        bEdited = selectedImgDesc.HasEdited
                    End If
                End If

                If bEdited Then
                    ms = New MemoryStream()
                    Select Case sImageFormat
                        Case "TIFF", "JBIG2"
                            Dim bGrayPalette As Boolean = False
                            Dim pxf As PixelFormat
                            If GdPictureBitmapManager.GetGdPictureImagePixelFormat(.MultiBitmap.SelectedBitmapID, pxf) = GdPictureStatus.OK Then
                                bGrayPalette = GdPictureBitmapManager.HasGrayPalette(.MultiBitmap.SelectedBitmapID, False)
                            End If
                            If bGrayPalette Then
                                gdipStatus = GdPictureBitmapManager.SaveAsStreamGdip(.MultiBitmap.SelectedBitmapID, ms, DocumentFormat.DocumentFormatTIFF, 4, True, True)
                            Else
                                gdipStatus = GdPictureBitmapManager.SaveAsStreamGdip(.MultiBitmap.SelectedBitmapID, ms, DocumentFormat.DocumentFormatTIFF, 2, True, True)
                            End If

                        Case "GIF"
                            gdipStatus = GdPictureBitmapManager.SaveAsStreamGdip(.MultiBitmap.SelectedBitmapID, ms, DocumentFormat.DocumentFormatPNG, 0, True, True)
                        Case Else
                            gdipStatus = GdPictureStatus.Aborted
                    End Select

                    ' The old stream is replaced only after a successful save. On failure, the new
                    ' stream is discarded and the page keeps its previous data.
                    If gdipStatus = GdPictureStatus.OK Then
                        modHelper.SafeStreamDispose(iImage.MultiBitmap.BitmapStreams(iImage.MultiBitmap.IdxSelectedBitmap))
                        iImage.MultiBitmap.BitmapStreams(iImage.MultiBitmap.IdxSelectedBitmap) = ms
                        iImage.MultiBitmap.OwnerPage(iImage.MultiBitmap.IdxSelectedBitmap) = 0
                    Else
                        modHelper.SafeStreamDispose(ms)
                    End If
                End If

                ' Resetting both the ID and the index to -1 makes GetGdPictureImage with
                ' bSearchForCurrentPage return the container itself instead of following a page.
                If bDispose Then
                    Call DisposeImage(.MultiBitmap.SelectedBitmapID)
                    .MultiBitmap.SelectedBitmapID = 0
                    .MultiBitmap.IdxSelectedBitmap = -1
                End If

            End If
        End With
    End Sub


#End Region

End Class
