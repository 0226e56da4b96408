' Manages TorreZo images that hold several pages, a multipage TIFF or a multiframe GIF, kept in
' the shared m_arTorreZoBitmap array as a MultiBitmap of per-page encoded streams, loaded page
' handles and per-page metadata. One page is selected at a time. SelectBitmapInMultiBitmap first
' releases the previous page through DisposeSelectedBitmap, which re-encodes an edited page into
' its stream, then loads or flips to the requested page. GetWrappedTorreZoImage,
' GetBitmapFromTorreZoImage and GetGdipImageFromTorreZoImage resolve a container handle to the
' page image that holds the pixels, and MarkAsEdited and MarkAsNotEdited set HasEdited on that
' image. Read-only containers opened from a file are served from the container's own GDI+ bitmap,
' where the page or frame is flipped in place.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports System.Security.Permissions
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports Microsoft.VisualBasic

Partial Module modMain

    ''' <summary>
    ''' Finds the format the container's GdiPlusBitmap was decoded from by comparing its RawFormat
    ''' Guid with each known ImageFormat Guid. It reads the container entry itself, not a selected
    ''' page, and returns InvalidParameter when the handle does not resolve.
    ''' </summary>
    Private Function GetGdipImageFormat(ByVal nImage As Integer, ByRef DocumentFormat As DocumentFormat) As TorreZoStatus
        ' Preset so that an invalid handle, or a Guid that matches none of the checks below,
        ' reports UNKNOWN.
        DocumentFormat = DocumentFormat.DocumentFormatUNKNOWN
        Dim nIdx As Integer = GetImageIDX(nImage, False)
        Dim vbRes As TorreZoStatus
        If nIdx <> -1 Then
            If vbRes = TorreZoStatus.OK Then
                ' The Guids are distinct, so at most one assignment fires. For example, a bitmap
                ' decoded from a PNG file reports the Png Guid and yields DocumentFormatPNG, while
                ' a bitmap built in memory reports MemoryBmp.
                If ImageFormat.Bmp.Guid = m_arTorreZoBitmap(nIdx).GdiPlusBitmap.RawFormat.Guid Then DocumentFormat = DocumentFormat.DocumentFormatBMP
                If ImageFormat.Emf.Guid = m_arTorreZoBitmap(nIdx).GdiPlusBitmap.RawFormat.Guid Then DocumentFormat = DocumentFormat.DocumentFormatEMF
                If ImageFormat.Exif.Guid = m_arTorreZoBitmap(nIdx).GdiPlusBitmap.RawFormat.Guid Then DocumentFormat = DocumentFormat.DocumentFormatEXIF
                If ImageFormat.Gif.Guid = m_arTorreZoBitmap(nIdx).GdiPlusBitmap.RawFormat.Guid Then DocumentFormat = DocumentFormat.DocumentFormatGIF
                If ImageFormat.Icon.Guid = m_arTorreZoBitmap(nIdx).GdiPlusBitmap.RawFormat.Guid Then DocumentFormat = DocumentFormat.DocumentFormatICO
                If ImageFormat.Jpeg.Guid = m_arTorreZoBitmap(nIdx).GdiPlusBitmap.RawFormat.Guid Then DocumentFormat = DocumentFormat.DocumentFormatJPEG
                If ImageFormat.MemoryBmp.Guid = m_arTorreZoBitmap(nIdx).GdiPlusBitmap.RawFormat.Guid Then DocumentFormat = DocumentFormat.DocumentFormatMemoryBMP
                If ImageFormat.Png.Guid = m_arTorreZoBitmap(nIdx).GdiPlusBitmap.RawFormat.Guid Then DocumentFormat = DocumentFormat.DocumentFormatPNG
                If ImageFormat.Tiff.Guid = m_arTorreZoBitmap(nIdx).GdiPlusBitmap.RawFormat.Guid Then DocumentFormat = DocumentFormat.DocumentFormatTIFF
                If ImageFormat.Wmf.Guid = m_arTorreZoBitmap(nIdx).GdiPlusBitmap.RawFormat.Guid Then DocumentFormat = DocumentFormat.DocumentFormatWMF
            End If
        Else
            vbRes = TorreZoStatus.InvalidParameter
        End If
        Return vbRes
    End Function

    ''' <summary>
    ''' Counts the pages of the container's GDI+ bitmap along the page dimension. A single-page TIFF
    ''' gives 1. MarkAsEdited uses this count to decide whether a read-only TIFF is still multipage.
    ''' </summary>
    Private Function TiffGetPageCountGdip(ByVal nImage As Integer, ByRef nPagesCount As Integer) As TorreZoStatus
        nPagesCount = 0
        Dim nIdx As Integer = GetImageIDX(nImage, False)
        Dim vbRes As TorreZoStatus
        If nIdx <> -1 Then
            Try
                nPagesCount = m_arTorreZoBitmap(nIdx).GdiPlusBitmap.GetFrameCount(FrameDimension.Page)
            Catch
                vbRes = TorreZoStatus.GenericError
            End Try
        Else
            vbRes = TorreZoStatus.InvalidParameter
        End If
        Return vbRes
    End Function

    ''' <summary>
    ''' Closes the currently selected page of a multi-bitmap. In read/write mode an edited page is
    ''' re-encoded first, so its changes survive in BitmapStreams, and the page is reloaded from
    ''' that stream on the next selection.
    ''' </summary>
    Private Sub DisposeSelectedBitmap(ByVal nImage As Integer, ByVal sImageFormat As String)
        Dim nIdx As Integer, nIdxFromHdl As Integer, bHasEdited As Boolean, StreamForStorage As System.IO.Stream = Nothing, StreamForStorageStatus As TorreZoStatus
        nIdx = GetImageIDX(nImage, False)
        If nIdx <> -1 Then
            ' Acts only when a page is selected, pages exist and the selected page has a loaded
            ' handle. Otherwise the selection state is left untouched.
            If m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap >= 0 AndAlso m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapCount > 0 AndAlso m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapHandle(m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap) <> 0 Then
                bHasEdited = False
                ' HasEdited is consulted only in read/write mode, so pages of a read-only
                ' container are always discarded without saving.
                If Not (m_arTorreZoBitmap(nIdx).MultiBitmap.IsReadOnly) Then
                    ' The page handle is an image handle of its own. Its HasEdited flag is the one
                    ' MarkAsEdited sets through GetWrappedTorreZoImage.
                    nIdxFromHdl = GetImageIDX(m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapHandle(m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap), False)
                    If nIdxFromHdl <> -1 Then
                        bHasEdited = m_arTorreZoBitmap(nIdxFromHdl).HasEdited
                    End If
                End If
                If bHasEdited Then
                    ' GIF pages are re-encoded as PNG, the same storage format
                    ' CreateMultiBitmapFromImage uses for GIF pages. Any other format string saves
                    ' nothing, and the stored stream is left as it was.
                    Select Case sImageFormat
                        Case "TIFF"
                            StreamForStorageStatus = SaveAsStream(m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapHandle(m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap), StreamForStorage, DocumentFormat.DocumentFormatTIFF, 2, True, True)
                        Case "GIF"
                            StreamForStorageStatus = SaveAsStream(m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapHandle(m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap), StreamForStorage, DocumentFormat.DocumentFormatPNG, 0, True, True)
                    End Select
                    ' The page image can be disposed before the streams are swapped, because
                    ' SaveAsStream has already written its pixels into StreamForStorage.
                    DisposeImage(m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapHandle(m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap))
                    ' The stored stream is replaced only when the save succeeded. On failure the
                    ' previous stream stays, and the page reloads in its earlier state.
                    If StreamForStorageStatus = TorreZoStatus.OK Then
                        'if HasEdited is true, it will update converted bitmap type with newly edited feature to a stream for storage
                        SafeStreamDispose(m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapStreams(m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap))
                        m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapStreams(m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap) = StreamForStorage
                    End If
                Else
                    DisposeImage(m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapHandle(m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap))
                End If
                ' A zero handle together with a -1 selection marks that no page is open.
                ' SelectBitmapInMultiBitmap relies on this to reload the page from its stream.
                m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapHandle(m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap) = 0
                m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap = -1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Commits the selected TIFF page to its stored stream whether or not it was edited, then
    ''' closes and reselects the same page so that it is opened again from the new stream.
    ''' </summary>
    Private Sub TiffUpdateSelectedBitmap(ByVal nImage As Integer)
        Dim nIdx As Integer, nSelectedBitmap As Integer, StreamForStorage As System.IO.Stream = Nothing

        nIdx = GetImageIDX(nImage, False)
        If nIdx <> -1 Then
            If m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap >= 0 AndAlso m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapCount > 0 AndAlso m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapHandle(m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap) <> 0 Then
                ' Saved with the same TIFF arguments DisposeSelectedBitmap uses. If the save
                ' fails, nothing is disposed and the page stays open as it is.
                If SaveAsStream(m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapHandle(m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap), StreamForStorage, DocumentFormat.DocumentFormatTIFF, 2, True, True) = TorreZoStatus.OK Then
                    SafeStreamDispose(m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapStreams(m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap))
                    m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapStreams(m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap) = StreamForStorage
                    ' The index is kept before the selection is cleared, because it is needed for
                    ' the reselect below.
                    nSelectedBitmap = m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap

                    DisposeImage(m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapHandle(m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap))
                    m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapHandle(m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap) = 0
                    ' SelectBitmapInMultiBitmap skips a page equal to IdxSelectedBitmap, so the
                    ' reset to -1 is what allows the reselect to take effect.
                    m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap = -1

                    TiffSelectPage(nImage, nSelectedBitmap)
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns the native GDI+ image pointer holding the pixels of nImage. For an editable
    ''' multi-bitmap it recurses once into the selected page's handle. It gives IntPtr.Zero for an
    ''' unknown handle, an empty container or no selection.
    ''' </summary>
    Private Function GetGdipImageFromTorreZoImage(ByVal nImage As Integer) As System.IntPtr
        Dim GdipImagePtr As System.IntPtr, nIdx As Integer
        GdipImagePtr = New System.IntPtr
        GdipImagePtr = IntPtr.Zero
        nIdx = GetImageIDX(nImage, False)
        If nIdx <> -1 Then
            If m_arTorreZoBitmap(nIdx).IsMultiBitmapTiff = True Or m_arTorreZoBitmap(nIdx).IsMultiBitmapGif = True Then
                If m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapCount > 0 Then
                    ' A read-only container opened from a file has no separate page images. Its
                    ' flat image already shows the page that TiffSelectPageGdip or
                    ' GifSelectFrameGdip flipped to.
                    If m_arTorreZoBitmap(nIdx).MultiBitmap.IsReadOnly And m_arTorreZoBitmap(nIdx).PixelSource = PixelSource.FileSource Then
                        GdipImagePtr = m_arTorreZoBitmap(nIdx).GdiPlusFlatImage
                    Else
                        If m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap >= 0 Then
                            GdipImagePtr = GetGdipImageFromTorreZoImage(m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapHandle(m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap))
                        End If
                    End If
                End If
            Else
                GdipImagePtr = m_arTorreZoBitmap(nIdx).GdiPlusFlatImage
            End If
        End If
        ' Sync runs on the pointer actually returned, including the Zero result.
        Gdiplus.GdiplusScan0Shadow.Sync(GdipImagePtr)

        Return GdipImagePtr
    End Function

    ''' <summary>
    ''' Managed counterpart of GetGdipImageFromTorreZoImage. It follows the same branching and
    ''' returns the System.Drawing.Bitmap of the entry that holds the pixels, or Nothing.
    ''' </summary>
    Private Function GetBitmapFromTorreZoImage(ByVal nImage As Integer) As System.Drawing.Bitmap
        Dim GdipBitmap As System.Drawing.Bitmap, nIdx As Integer
        GdipBitmap = Nothing
        nIdx = GetImageIDX(nImage, False)
        If nIdx <> -1 Then
            If m_arTorreZoBitmap(nIdx).IsMultiBitmapTiff = True Or m_arTorreZoBitmap(nIdx).IsMultiBitmapGif = True Then
                If m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapCount > 0 Then
                    If m_arTorreZoBitmap(nIdx).MultiBitmap.IsReadOnly And m_arTorreZoBitmap(nIdx).PixelSource = PixelSource.FileSource Then
                        GdipBitmap = m_arTorreZoBitmap(nIdx).GdiPlusBitmap
                        ' Sync is called with the flat image of the same entry whose Bitmap is
                        ' returned. In the recursive branch the inner call performs it.
                        Gdiplus.GdiplusScan0Shadow.Sync(m_arTorreZoBitmap(nIdx).GdiPlusFlatImage)
                    Else
                        If m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap >= 0 Then
                            GdipBitmap = GetBitmapFromTorreZoImage(m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapHandle(m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap))
                        End If
                    End If
                End If
            Else
                GdipBitmap = m_arTorreZoBitmap(nIdx).GdiPlusBitmap
                Gdiplus.GdiplusScan0Shadow.Sync(m_arTorreZoBitmap(nIdx).GdiPlusFlatImage)
            End If
        End If

        Return GdipBitmap
    End Function

    ''' <summary>
    ''' Maps a container handle to the handle of the image that actually owns the pixels. An
    ''' editable multi-bitmap yields its selected page's handle, or 0 when it has no pages. Any
    ''' other image, including a read-only file-source container, yields nImage itself.
    ''' </summary>
    Private Function GetWrappedTorreZoImage(ByVal nImage As Integer) As Integer
        Dim nIdx As Integer, nWrappedImage As Integer
        nIdx = GetImageIDX(nImage, False)
        nWrappedImage = nImage
        If nIdx <> -1 AndAlso (m_arTorreZoBitmap(nIdx).IsMultiBitmapTiff = True Or m_arTorreZoBitmap(nIdx).IsMultiBitmapGif = True) AndAlso Not (m_arTorreZoBitmap(nIdx).MultiBitmap.IsReadOnly And m_arTorreZoBitmap(nIdx).PixelSource = PixelSource.FileSource) Then
            If m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapCount > 0 Then
                ' IdxSelectedBitmap is used directly as the array index here, without a range
                ' check of its own.
                nWrappedImage = m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapHandle(m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap)
            Else
                nWrappedImage = 0
            End If
        End If

        Return nWrappedImage
    End Function

    ''' <summary>
    ''' Sets HasEdited on the image that owns the pixels. A read-only file-source container found to
    ''' have fewer than two pages is first turned into a plain image, so the flag lands on the
    ''' container itself.
    ''' </summary>
    Private Sub MarkAsEdited(ByVal nImage As Integer)
        Dim nIdx As Integer, nPageCount As Integer, nWrappedImage As Integer
        nIdx = GetImageIDX(nImage, False)
        If nIdx >= 0 Then
            ' Only read-only containers opened from a file are examined. Their page count comes
            ' from GDI+, not from MultiBitmap.BitmapCount.
            If (m_arTorreZoBitmap(nIdx).IsMultiBitmapTiff = True Or m_arTorreZoBitmap(nIdx).IsMultiBitmapGif = True) And m_arTorreZoBitmap(nIdx).MultiBitmap.IsReadOnly And m_arTorreZoBitmap(nIdx).PixelSource = PixelSource.FileSource Then
                If m_arTorreZoBitmap(nIdx).IsMultiBitmapTiff = True Then
                    TiffGetPageCountGdip(nImage, nPageCount)
                End If
                If m_arTorreZoBitmap(nIdx).IsMultiBitmapGif = True Then
                    GifGetFrameCountGdip(nImage, nPageCount)
                End If
                ' For example, a single-page TIFF opened read-only reports 1 and is demoted. A
                ' failed count leaves nPageCount at 0, which also demotes.
                If nPageCount < 2 Then
                    m_arTorreZoBitmap(nIdx).IsMultiBitmapTiff = False
                    m_arTorreZoBitmap(nIdx).IsMultiBitmapGif = False
                    m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapCount = 0
                    ' The page arrays are dropped. With both multi flags now False,
                    ' GetWrappedTorreZoImage returns nImage unchanged.
                    m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapHandle = Nothing
                    m_arTorreZoBitmap(nIdx).MultiBitmap.bpp = Nothing
                    m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapStreams = Nothing
                End If
            End If
        End If

        ' The wrapped handle is resolved after any demotion, so the flag goes either on the
        ' selected page or on nImage.
        nWrappedImage = GetWrappedTorreZoImage(nImage)
        nIdx = GetImageIDX(nWrappedImage, False)
        If nIdx >= 0 Then
            m_arTorreZoBitmap(nIdx).HasEdited = True
        End If
    End Sub

    ''' <summary>
    ''' Clears HasEdited on the same image MarkAsEdited would set. The selected page is then
    ''' discarded rather than re-encoded when DisposeSelectedBitmap runs.
    ''' </summary>
    Private Sub MarkAsNotEdited(ByVal nImage As Integer)
        Dim nIdx As Integer, nWrappedImage As Integer
        nWrappedImage = GetWrappedTorreZoImage(nImage)
        nIdx = GetImageIDX(nWrappedImage, False)
        If nIdx >= 0 Then
            m_arTorreZoBitmap(nIdx).HasEdited = False
        End If
    End Sub

    ''' <summary>
    ''' Reads the image's own resolutions and writes them back through SetResolution with its last
    ''' argument True.
    ''' </summary>
    Private Sub WriteImagePropertiesTags(ByVal nImage As Integer)
        Dim fSourceHResnDbl As Single, fSourceVResnDbl As Single
        GetVerticalResolution(nImage, fSourceVResnDbl)
        GetHorizontalResolution(nImage, fSourceHResnDbl)

        ' Both values must be nonzero. For example, 300 by 0 skips the write.
        If fSourceHResnDbl <> 0 And fSourceVResnDbl <> 0 Then
            SetResolution(nImage, fSourceHResnDbl, fSourceVResnDbl, True)
        End If
    End Sub

    ''' <summary>
    ''' Makes page nPage (zero-based) the selected page of a TIFF or GIF multi-bitmap. In read/write
    ''' mode it loads the page from its stored stream, in read-only mode it converts a locked plugin
    ''' DIB or flips the file-source GDI+ bitmap, and for GIF it then rewrites the animation tags.
    ''' </summary>
    Private Function SelectBitmapInMultiBitmap(ByVal nImage As Integer, ByVal nPage As Integer, ByVal sImageFormat As String) As TorreZoStatus
        Dim nIdx As Integer, nGenericBitmap As Integer, vbRes As TorreZoStatus, IsMultiBitmap As Boolean, GdiPlusHDlDibSourceLocked As System.IntPtr
        Dim bGdImgPlugIsReadOnlySrc As Boolean, bGdImgPlugSrcAlreadyLocked As Boolean, i As Integer, strTagFrameDelay As String
        vbRes = TorreZoStatus.GenericError
        nIdx = GetImageIDX(nImage, False)
        If nIdx <> -1 Then
            ' Any other format string leaves IsMultiBitmap False, which gives
            ' UnsupportedImageFormat.
            Select Case sImageFormat
                Case "TIFF"
                    IsMultiBitmap = m_arTorreZoBitmap(nIdx).IsMultiBitmapTiff
                Case "GIF"
                    IsMultiBitmap = m_arTorreZoBitmap(nIdx).IsMultiBitmapGif
            End Select
            If IsMultiBitmap Then
                ' The range is zero-based. With BitmapCount 3, pages 0 to 2 pass and 3 or -1 give
                ' InvalidParameter.
                If nPage < m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapCount And nPage >= 0 Then
                    vbRes = TorreZoStatus.OK
                    ' Reselecting the current page reloads nothing, but for GIF the tags below are
                    ' still rewritten.
                    If (m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap <> nPage) Then

                        ' This call must come before IdxSelectedBitmap changes, because
                        ' DisposeSelectedBitmap acts on the page currently selected.
                        DisposeSelectedBitmap(nImage, sImageFormat)
                        m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap = nPage

                        If Not (m_arTorreZoBitmap(nIdx).MultiBitmap.IsReadOnly) Then 'image opened in Read/Write mode

                            ' A page whose handle is already loaded is reused as it is. Otherwise
                            ' it is decoded from its stored stream.
                            If m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapHandle(nPage) = 0 Then
                                If Not (m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapStreams(nPage) Is Nothing) Then
                                    vbRes = LoadFromStream(nGenericBitmap, m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapStreams(nPage), False, True, True) 'load a new bitmap
                                Else
                                    vbRes = TorreZoStatus.GenericError
                                End If
                                If vbRes = TorreZoStatus.OK Then
                                    m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapHandle(nPage) = nGenericBitmap
                                End If
                            End If

                        Else 'image opened in Read only mode
                            If m_arTorreZoBitmap(nIdx).PixelSource = PixelSource.GdImgPlugDibBitmap Then
                                ' The plugin page is locked, and a zero pointer means the lock
                                ' failed. In that case no handle is stored, and vbRes keeps its OK
                                ' value.
                                GdiPlusHDlDibSourceLocked = GDIMGPLUG_LockPage(m_arTorreZoBitmap(nIdx).GdImgPlugDibBitmap, nPage)
                                If GdiPlusHDlDibSourceLocked <> IntPtr.Zero Then
                                    bGdImgPlugSrcAlreadyLocked = True
                                    ' The conversion reports through its ByRef flags whether the
                                    ' new image still depends on the locked DIB. Those flags
                                    ' decide who releases the DIB afterwards.
                                    vbRes = GdImgPlugDibToGdPictureImage(GdiPlusHDlDibSourceLocked, nGenericBitmap, bGdImgPlugIsReadOnlySrc, bGdImgPlugSrcAlreadyLocked, m_arTorreZoBitmap(nIdx).GdImgPlugDibBitmap, True, True)
                                    ' When the new image does not depend on it, the DIB is
                                    ' released at once, by unlocking the page if it is still
                                    ' locked or by unloading it otherwise.
                                    If bGdImgPlugIsReadOnlySrc Then
                                        If bGdImgPlugSrcAlreadyLocked Then
                                            GDIMGPLUG_UnlockPage(m_arTorreZoBitmap(nIdx).GdImgPlugDibBitmap, GdiPlusHDlDibSourceLocked, 0)
                                        Else
                                            GDIMGPLUG_Unload(GdiPlusHDlDibSourceLocked)
                                        End If
                                    Else
                                        ' When the new image keeps using the DIB, the DIB is
                                        ' registered against nGenericBitmap, together with its
                                        ' plugin source if it is still locked.
                                        If bGdImgPlugSrcAlreadyLocked Then
                                            AddGdImgPlugLockedDibSource(nGenericBitmap, m_arTorreZoBitmap(nIdx).GdImgPlugDibBitmap, GdiPlusHDlDibSourceLocked)
                                        Else
                                            AddGdImgPlugDibBitmap(nGenericBitmap, GdiPlusHDlDibSourceLocked)
                                        End If
                                    End If

                                    If vbRes = TorreZoStatus.OK Then m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapHandle(nPage) = nGenericBitmap

                                End If
                            End If
                            ' A file-source container has no per-page images. The GDI+ bitmap
                            ' itself is switched to the requested page or frame.
                            If m_arTorreZoBitmap(nIdx).PixelSource = PixelSource.FileSource Then
                                Select Case sImageFormat
                                    Case "TIFF"
                                        vbRes = TiffSelectPageGdip(nImage, nPage) 'realize a multipage tiff image page flip
                                    Case "GIF"
                                        vbRes = GifSelectFrameGdip(nImage, nPage) 'realize a multiframe gif image frame flip
                                End Select
                            End If
                        End If
                    End If

                    ' After a successful GIF selection, per-frame delays, the loop count and any
                    ' user comment are written as tags on the container.
                    If vbRes = TorreZoStatus.OK And sImageFormat = "GIF" Then
                        strTagFrameDelay = ""
                        For i = 0 To m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapCount - 1
                            If Len(strTagFrameDelay) > 0 Then strTagFrameDelay = strTagFrameDelay & ","
                            ' Str gives positive numbers a leading space, so delays 10 and 20
                            ' produce " 10, 20".
                            strTagFrameDelay = strTagFrameDelay & Str(m_arTorreZoBitmap(nIdx).MultiBitmap.FrameDelay(i))
                        Next
                        TagSetLong(nImage, Tags.TagFrameDelay, strTagFrameDelay, False, False)
                        TagSetShort(nImage, Tags.TagLoopCount, Str(m_arTorreZoBitmap(nIdx).MultiBitmap.LoopCount), False)
                        ' A blank or whitespace-only comment writes no tag.
                        If Len(Trim(m_arTorreZoBitmap(nIdx).MultiBitmap.UserComment)) > 0 Then
                            TagSetString(nImage, Tags.TagExifUserComment, m_arTorreZoBitmap(nIdx).MultiBitmap.UserComment, False)
                        End If
                    End If
                Else
                    vbRes = TorreZoStatus.InvalidParameter
                End If
            Else
                vbRes = TorreZoStatus.UnsupportedImageFormat
            End If
        Else
            vbRes = TorreZoStatus.InvalidParameter
        End If
        Return vbRes
    End Function

    ''' <summary>
    ''' Removes the page at one-based nPosition from an editable multi-bitmap. It releases that
    ''' page's handle and stream, shifts the later pages down, and keeps the selection pointing at a
    ''' valid page.
    ''' </summary>
    Private Function DeletePageInMultiBitmap(ByVal nImage As Integer, ByVal nPosition As Integer, ByVal sImageFormat As String) As TorreZoStatus
        Dim nIdx As Integer, bIsSelectedBitmap As Boolean, bDeleteSelectedBitmap As Boolean, i As Integer, bIsMultiBitmap As Boolean, vbRes As TorreZoStatus
        vbRes = TorreZoStatus.GenericError
        nIdx = GetImageIDX(nImage, False)
        If nIdx <> -1 Then
            Select Case sImageFormat
                Case "GIF"
                    ' Read-only containers give UnsupportedImageFormat, so their pages are never
                    ' deleted here.
                    bIsMultiBitmap = m_arTorreZoBitmap(nIdx).IsMultiBitmapGif And Not (m_arTorreZoBitmap(nIdx).MultiBitmap.IsReadOnly)
                Case "TIFF"
                    bIsMultiBitmap = m_arTorreZoBitmap(nIdx).IsMultiBitmapTiff And Not (m_arTorreZoBitmap(nIdx).MultiBitmap.IsReadOnly)
            End Select
            If bIsMultiBitmap Then
                ' The position is one-based. With BitmapCount 3, positions 1 to 3 are accepted and
                ' 0 is rejected.
                If nPosition <= m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapCount And nPosition > 0 Then
                    vbRes = TorreZoStatus.OK

                    ' The selected index is zero-based, so position p is selected when
                    ' IdxSelectedBitmap equals p - 1. The selection is cleared before the page is
                    ' removed.
                    If nPosition = m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap + 1 Then 'realize position in opened Tiff to avoid Gdip out bounds error
                        bDeleteSelectedBitmap = True
                        m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap = -1
                    End If
                    If m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapHandle(nPosition - 1) <> 0 Then
                        DisposeImage(m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapHandle(nPosition - 1))
                        m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapHandle(nPosition - 1) = 0
                    End If
                    SafeStreamDispose(m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapStreams(nPosition - 1))

                    ' Every per-page array is shifted left from the deleted slot, then shrunk by
                    ' one. Deleting position 2 of 4 moves slots 2 and 3 to 1 and 2. With a single
                    ' page, the arrays keep their size and only the count drops to 0.
                    If m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapCount > 1 Then
                        For i = nPosition - 1 To m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapCount - 2
                            m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapStreams(i) = m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapStreams(i + 1)
                            m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapHandle(i) = m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapHandle(i + 1)
                            m_arTorreZoBitmap(nIdx).MultiBitmap.bpp(i) = m_arTorreZoBitmap(nIdx).MultiBitmap.bpp(i + 1)
                            m_arTorreZoBitmap(nIdx).MultiBitmap.FrameDelay(i) = m_arTorreZoBitmap(nIdx).MultiBitmap.FrameDelay(i + 1)
                            m_arTorreZoBitmap(nIdx).MultiBitmap.FrameDisposal(i) = m_arTorreZoBitmap(nIdx).MultiBitmap.FrameDisposal(i + 1)
                        Next i
                        ReDim Preserve m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapStreams(0 To m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapCount - 2)
                        ReDim Preserve m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapHandle(0 To m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapCount - 2)
                        ReDim Preserve m_arTorreZoBitmap(nIdx).MultiBitmap.bpp(0 To m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapCount - 2)
                        ReDim Preserve m_arTorreZoBitmap(nIdx).MultiBitmap.FrameDelay(0 To m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapCount - 2)
                        ReDim Preserve m_arTorreZoBitmap(nIdx).MultiBitmap.FrameDisposal(0 To m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapCount - 2)
                    End If
                    m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapCount = m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapCount - 1

                    If bDeleteSelectedBitmap Then
                        ' If the deleted page was last, the previous page is selected instead.
                        ' Deleting position 3 of 3 leaves 2 pages and selects index 1, while
                        ' deleting position 1 of 3 selects the new index 0.
                        If nPosition - 1 >= m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapCount Then nPosition = nPosition - 1
                        Select Case sImageFormat
                            Case "GIF"
                                GifSelectFrame(nImage, nPosition - 1)
                            Case "TIFF"
                                TiffSelectPage(nImage, nPosition - 1)
                        End Select
                    Else
                        ' A selection after the removed slot moves down with the shift. With index
                        ' 3 selected, deleting position 2 leaves index 2 selected.
                        If m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap > nPosition - 1 Then
                            m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap = m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap - 1
                        End If
                    End If

                Else
                    vbRes = TorreZoStatus.InvalidParameter
                End If
            Else
                vbRes = TorreZoStatus.UnsupportedImageFormat
            End If
        Else
            vbRes = TorreZoStatus.InvalidParameter
        End If
        Return vbRes
    End Function

    ''' <summary>
    ''' Builds a new one-page TIFF or GIF multi-bitmap from nImage and returns its handle through
    ''' nCreatedImage. The returned status is that of the encoding step.
    ''' </summary>
    Private Function CreateMultiBitmapFromImage(ByVal nImage As Integer, ByRef nCreatedImage As Integer, ByVal ImageFormat As DocumentFormat) As TorreZoStatus
        Dim GenericBitmapStream As System.IO.Stream = Nothing, nIdx As Integer, GifImage As Integer, pxf As Integer, vbRes As TorreZoStatus
        GifImage = 0
        Select Case ImageFormat
            Case DocumentFormat.DocumentFormatTIFF
                vbRes = SaveAsStream(nImage, GenericBitmapStream, DocumentFormat.DocumentFormatTIFF, 2, True, True)
            Case DocumentFormat.DocumentFormatGIF
                'gifs cannot be created with gdip encoders, thus encoding is realized through png format
                vbRes = SaveAsStream(nImage, GenericBitmapStream, DocumentFormat.DocumentFormatPNG, 0, True, True)
        End Select
        If vbRes = TorreZoStatus.OK Then
            ' The source's pixel format is read before the new entry is created and is stored as
            ' the page's bpp.
            pxf = GetIntPixelFormat3(nImage)
            ' The new entry's array index is returned here, while its handle comes back through
            ' nCreatedImage.
            nIdx = CreateGdPictureBitmap(nCreatedImage, IntPtr.Zero, ImageFormat, "", PixelSource.UnknownSource)
            Select Case ImageFormat
                Case DocumentFormat.DocumentFormatTIFF
                    m_arTorreZoBitmap(nIdx).IsMultiBitmapTiff = True
                Case DocumentFormat.DocumentFormatGIF
                    m_arTorreZoBitmap(nIdx).IsMultiBitmapGif = True
            End Select
            ' All five per-page arrays must stay the same length as BitmapCount, because
            ' DeletePageInMultiBitmap shifts them together.
            ReDim m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapStreams(0 To 0)
            ReDim m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapHandle(0 To 0)
            ReDim m_arTorreZoBitmap(nIdx).MultiBitmap.bpp(0 To 0)
            ReDim m_arTorreZoBitmap(nIdx).MultiBitmap.FrameDelay(0 To 0)
            ReDim m_arTorreZoBitmap(nIdx).MultiBitmap.FrameDisposal(0 To 0)
            m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapCount = 1
            m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapStreams(0) = GenericBitmapStream
            m_arTorreZoBitmap(nIdx).MultiBitmap.bpp(0) = pxf
            ' The first frame gets a delay of 25 and a disposal of -1, and page 0 starts out
            ' selected.
            m_arTorreZoBitmap(nIdx).MultiBitmap.FrameDelay(0) = 25
            m_arTorreZoBitmap(nIdx).MultiBitmap.FrameDisposal(0) = -1
            m_arTorreZoBitmap(nIdx).MultiBitmap.IdxSelectedBitmap = 0
            Dim GenericBitmap As Integer
            ' The same stream is both kept as page 0's storage and decoded into the page's open
            ' handle.
            LoadFromStream(GenericBitmap, GenericBitmapStream, False, True, True)
            m_arTorreZoBitmap(nIdx).MultiBitmap.BitmapHandle(0) = GenericBitmap
        End If
        Return vbRes
    End Function

    ''' <summary>
    ''' Loads sFilePath into a temporary image and inserts it through
    ''' InsertPageFromImageToMultiBitmap. The inserted page must not depend on GenericBitmap, which
    ''' is disposed here whatever the insert returned.
    ''' </summary>
    Private Function InsertPageFromFileToMultiBitmap(ByVal nImage As Integer, ByVal nPosition As Integer, ByVal sFilePath As String, ByVal bICM As Boolean, ByVal sImageFormat As String) As TorreZoStatus
        Dim GenericBitmap As Integer, vbRes As TorreZoStatus
        vbRes = LoadFromFile(GenericBitmap, sFilePath, bICM, False, True, Nothing, False, True)
        If vbRes = TorreZoStatus.OK Then
            vbRes = InsertPageFromImageToMultiBitmap(nImage, nPosition, GenericBitmap, sImageFormat)
            DisposeImage(GenericBitmap)
        End If
        Return vbRes
    End Function

End Module
