' Edits the page list of a multi-page TIFF, GIF or JBIG2 image held by oImgManager, and maps
' document formats to GDI+ image formats and MIME types. Each page lives in five parallel arrays
' of the descriptor's MultiBitmap: encoded stream, frame delay, disposal, XMP bytes and owner
' page. Every insert, swap or move reorders all five together, so one index always names the same
' page. Callers pass 1-based page numbers, while the arrays and IdxSelectedBitmap are 0-based,
' with -1 treated as no selection. Each editing routine first runs the format's editability check
' and returns UnsupportedImageFormat when it fails.
Option Strict On
Option Explicit On
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Imports TorsaLio.PDF

Namespace Globals
Partial Friend Module GdPictureBitmapManager

#Region "Multi frames functions"
    ''' <summary>
    ''' Encodes image nImageAdd into a new memory stream and inserts it as page nPosition of
    ''' multi-page ImageID. It returns InvalidParameter for an unknown ID, and
    ''' UnsupportedImageFormat when sImageFormat is not TIFF, GIF or JBIG2 or when the image is not
    ''' editable.
    ''' </summary>
    Private Function InsertPageFromImageToMultiBitmap(ByVal ImageID As Integer, ByVal nPosition As Integer, ByVal nImageAdd As Integer, ByVal sImageFormat As String) As GdPictureStatus
        Dim IsEditable As Boolean
        ' On success this stream becomes the page's storage and stays with the MultiBitmap; if
        ' encoding fails it is disposed below.
        Dim OutputStream As New MemoryStream
        Dim iImg As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
        If iImg Is Nothing Then Return GdPictureStatus.InvalidParameter
        Dim gpStat As GdPictureStatus = GdPictureStatus.OK
        Select Case sImageFormat
            Case "TIFF"
                IsEditable = TiffIsEditableMultiBitmapTiff(ImageID)
            Case "GIF"
                IsEditable = GifIsEditableMultiBitmapGif(ImageID)
            Case "JBIG2"
                IsEditable = JB2IsEditableMultiBitmapJB2(ImageID)
        End Select
        If IsEditable Then
            ' Out-of-range positions are clamped rather than rejected: with 3 pages, 9 becomes 4
            ' (append), and 0 or a negative value becomes 1 (prepend).
            If nPosition > iImg.MultiBitmap.BitmapCount + 1 Then nPosition = iImg.MultiBitmap.BitmapCount + 1
            If nPosition < 1 Then nPosition = 1
            Select Case sImageFormat
                Case "TIFF"
                    Dim isGrayPalette As Boolean = False
                    Dim PxfAdd As PixelFormat
                    ' The gray-palette test runs only when the pixel format of the added image can
                    ' be read; otherwise the page is written as a non-gray TIFF.
                    If GetGdPictureImagePixelFormat(nImageAdd, PxfAdd) = GdPictureStatus.OK Then isGrayPalette = HasGrayPalette(nImageAdd, False)
                    If TorreZo.Gdiplus.GdiplusScan0Shadow.IsLibgdiplus Then
                        ' libgdiplus has no CCITT encoder: under Mono the plug-in writes the page,
                        ' as CreateMultiBitmapFromImage does.
                        gpStat = SaveAsTiffGdImgPlug(nImageAdd, OutputStream, If(isGrayPalette, TiffCompression.TiffCompressionCCITT4, TiffCompression.TiffCompressionLZW), 75, False)
                    ElseIf isGrayPalette Then
                        gpStat = SaveAsStreamGdip(nImageAdd, OutputStream, DocumentFormat.DocumentFormatTIFF, 4, True, True)
                    Else
                        gpStat = SaveAsStreamGdip(nImageAdd, OutputStream, DocumentFormat.DocumentFormatTIFF, 2, True, True)
                    End If
                ' JBIG2 pages are stored as TIFF streams, encoded with the same arguments as
                ' gray-palette TIFF pages.
                Case "JBIG2" : gpStat = SaveAsStreamGdip(nImageAdd, OutputStream, DocumentFormat.DocumentFormatTIFF, 4, True, True)
                ' GIF pages are stored as PNG streams.
                Case "GIF" : gpStat = SaveAsStreamGdip(nImageAdd, OutputStream, DocumentFormat.DocumentFormatPNG, 0, True, True)
                Case Else : gpStat = GdPictureStatus.Aborted
            End Select

            If gpStat = GdPictureStatus.OK Then
                ' All five arrays grow by one slot together, so each length stays equal to
                ' BitmapCount.
                iImg.MultiBitmap.BitmapCount += 1
                ReDim Preserve iImg.MultiBitmap.BitmapStreams(iImg.MultiBitmap.BitmapCount - 1)
                ReDim Preserve iImg.MultiBitmap.FrameDelay(iImg.MultiBitmap.BitmapCount - 1)
                ReDim Preserve iImg.MultiBitmap.FrameDisposal(iImg.MultiBitmap.BitmapCount - 1)
                ReDim Preserve iImg.MultiBitmap.XmpField(iImg.MultiBitmap.BitmapCount - 1)
                ReDim Preserve iImg.MultiBitmap.OwnerPage(iImg.MultiBitmap.BitmapCount - 1)
                'Ajouter une sélection de la page si elle vient en amont
                If iImg.MultiBitmap.IdxSelectedBitmap >= nPosition - 1 Then iImg.MultiBitmap.IdxSelectedBitmap += 1
                ' Walking down from the new last slot copies each entry one place up before its
                ' source is overwritten; with 4 slots and nPosition 2 this copies slot 2 to 3,
                ' then 1 to 2, which frees index 1.
                For i As Integer = iImg.MultiBitmap.BitmapCount - 1 To nPosition Step -1
                    iImg.MultiBitmap.BitmapStreams(i) = iImg.MultiBitmap.BitmapStreams(i - 1)
                    iImg.MultiBitmap.FrameDelay(i) = iImg.MultiBitmap.FrameDelay(i - 1)
                    iImg.MultiBitmap.FrameDisposal(i) = iImg.MultiBitmap.FrameDisposal(i - 1)
                    iImg.MultiBitmap.XmpField(i) = iImg.MultiBitmap.XmpField(i - 1)
                    iImg.MultiBitmap.OwnerPage(i) = iImg.MultiBitmap.OwnerPage(i - 1)
                Next i
                iImg.MultiBitmap.BitmapStreams(nPosition - 1) = OutputStream
                ' New pages get fixed defaults: delay 25, disposal -1, no XMP data and owner page
                ' 0.
                iImg.MultiBitmap.FrameDelay(nPosition - 1) = 25
                iImg.MultiBitmap.FrameDisposal(nPosition - 1) = -1
                iImg.MultiBitmap.XmpField(nPosition - 1) = Nothing
                iImg.MultiBitmap.OwnerPage(nPosition - 1) = 0
                ' When nothing was selected, the inserted page becomes selected and is decoded
                ' from its stream into a separate image, whose ID is kept in SelectedBitmapID.
                If iImg.MultiBitmap.IdxSelectedBitmap = -1 Then
                    iImg.MultiBitmap.IdxSelectedBitmap = nPosition - 1
                    Dim imgIDToSelect As Integer
                    LoadFromStream(imgIDToSelect, OutputStream, False, True, True, False, DocumentFormat.DocumentFormatUNKNOWN)
                    iImg.MultiBitmap.SelectedBitmapID = imgIDToSelect
                End If
            Else
                modHelper.SafeStreamDispose(OutputStream)
            End If
        Else
            gpStat = GdPictureStatus.UnsupportedImageFormat
        End If
        Return gpStat
    End Function

    ''' <summary>
    ''' Exchanges two 1-based pages together with all their per-page data. A format other than TIFF,
    ''' JBIG2 or GIF returns UnsupportedImageFormat before editability is checked, and page numbers
    ''' outside 1..BitmapCount return InvalidParameter. Swapping a page with itself changes nothing.
    ''' </summary>
    Private Function SwapPagesInMultiBitmap(ByVal ImageID As Integer, ByVal nPage1 As Integer, ByVal nPage2 As Integer, ByVal sImageFormat As String) As GdPictureStatus
        Dim IsEditable As Boolean
        Dim img As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
        If img Is Nothing Then Return GdPictureStatus.InvalidParameter
        Dim result As GdPictureStatus = GdPictureStatus.GenericError
        Select Case sImageFormat
            Case "TIFF"
                IsEditable = TiffIsEditableMultiBitmapTiff(ImageID)
            Case "JBIG2"
                IsEditable = JB2IsEditableMultiBitmapJB2(ImageID)
            Case "GIF"
                IsEditable = GifIsEditableMultiBitmapGif(ImageID)
            Case Else
                Return GdPictureStatus.UnsupportedImageFormat
        End Select

        If IsEditable Then
            If nPage1 <= img.MultiBitmap.BitmapCount And nPage2 <= img.MultiBitmap.BitmapCount And nPage1 > 0 And nPage2 > 0 Then
                result = GdPictureStatus.OK
                ' The selection follows its page: if nPage1 was selected, the selection moves to
                ' nPage2, where that page now sits, and the other way round.
                If img.MultiBitmap.IdxSelectedBitmap + 1 = nPage1 Then
                    img.MultiBitmap.IdxSelectedBitmap = nPage2 - 1
                ElseIf img.MultiBitmap.IdxSelectedBitmap + 1 = nPage2 Then
                    img.MultiBitmap.IdxSelectedBitmap = nPage1 - 1
                End If
                ' The first page's five values are saved before being overwritten, then written
                ' into the second slot.
                Dim TmpStream As Stream = img.MultiBitmap.BitmapStreams(nPage1 - 1)
                Dim TmpDelay As Integer = img.MultiBitmap.FrameDelay(nPage1 - 1)
                Dim TmpFrameDisposal As Integer = img.MultiBitmap.FrameDisposal(nPage1 - 1)
                Dim TmpXmpField() As Byte = img.MultiBitmap.XmpField(nPage1 - 1)
                Dim TmpOwnerPage As Integer = img.MultiBitmap.OwnerPage(nPage1 - 1)
                img.MultiBitmap.BitmapStreams(nPage1 - 1) = img.MultiBitmap.BitmapStreams(nPage2 - 1)
                img.MultiBitmap.FrameDelay(nPage1 - 1) = img.MultiBitmap.FrameDelay(nPage2 - 1)
                img.MultiBitmap.FrameDisposal(nPage1 - 1) = img.MultiBitmap.FrameDisposal(nPage2 - 1)
                img.MultiBitmap.XmpField(nPage1 - 1) = img.MultiBitmap.XmpField(nPage2 - 1)
                img.MultiBitmap.OwnerPage(nPage1 - 1) = img.MultiBitmap.OwnerPage(nPage2 - 1)
                img.MultiBitmap.BitmapStreams(nPage2 - 1) = TmpStream
                img.MultiBitmap.FrameDelay(nPage2 - 1) = TmpDelay
                img.MultiBitmap.FrameDisposal(nPage2 - 1) = TmpFrameDisposal
                img.MultiBitmap.XmpField(nPage2 - 1) = TmpXmpField
                img.MultiBitmap.OwnerPage(nPage2 - 1) = TmpOwnerPage
            Else
                result = GdPictureStatus.InvalidParameter
            End If
        Else
            result = GdPictureStatus.UnsupportedImageFormat
        End If
        Return result
    End Function

    ''' <summary>
    ''' Takes page nSource out and puts it back at nDestination, shifting the pages in between by
    ''' one place. Unknown formats take the not-editable path and return UnsupportedImageFormat, and
    ''' page numbers outside 1..BitmapCount return InvalidParameter.
    ''' </summary>
    Private Function MovePageInMultiBitmap(ByVal ImageID As Integer, ByVal nSource As Integer, ByVal nDestination As Integer, ByVal sImageFormat As String) As GdPictureStatus
        Dim IsEditable As Boolean
        Dim img As GdPictureBitmapDescriptor = oImgManager.GetGdPictureImage(ImageID, False)
        If img Is Nothing Then Return GdPictureStatus.InvalidParameter
        Dim result As GdPictureStatus = GdPictureStatus.GenericError
        Select Case sImageFormat
            Case "TIFF"
                IsEditable = TiffIsEditableMultiBitmapTiff(ImageID)
            Case "JBIG2"
                IsEditable = JB2IsEditableMultiBitmapJB2(ImageID)
            Case "GIF"
                IsEditable = GifIsEditableMultiBitmapGif(ImageID)
            Case Else
                IsEditable = False
        End Select
        If IsEditable Then
            If nSource <= img.MultiBitmap.BitmapCount And nDestination <= img.MultiBitmap.BitmapCount And nSource > 0 And nDestination > 0 Then
                result = GdPictureStatus.OK
                ' The flag is True when the selected page is not the one being moved, so the loops
                ' below shift the selection along with the other pages. When the moved page is
                ' selected, the selection jumps straight to the destination and the loops leave it
                ' alone.
                Dim IsSelectedBitmapSource As Boolean
                If img.MultiBitmap.IdxSelectedBitmap + 1 = nSource Then
                    img.MultiBitmap.IdxSelectedBitmap = nDestination - 1
                    IsSelectedBitmapSource = False
                Else
                    IsSelectedBitmapSource = True
                End If
                Dim TmpStream As Stream = img.MultiBitmap.BitmapStreams(nSource - 1)
                Dim TmpDelay As Integer = img.MultiBitmap.FrameDelay(nSource - 1)
                Dim TmpFrameDisposal As Integer = img.MultiBitmap.FrameDisposal(nSource - 1)
                Dim TmpXmpField() As Byte = img.MultiBitmap.XmpField(nSource - 1)
                Dim TmpOwnerPage As Integer = img.MultiBitmap.OwnerPage(nSource - 1)
                Dim i As Integer
                ' Moving forward, 0-based slots nSource..nDestination-1 slide one place toward the
                ' front. With 5 pages, moving page 2 to 4 copies slot 2 to 1 and slot 3 to 2, then
                ' the saved page fills slot 3; a selection on slot 2 becomes slot 1.
                If nDestination > nSource Then
                    For i = nSource To nDestination - 1
                        If img.MultiBitmap.IdxSelectedBitmap = i Then
                            If IsSelectedBitmapSource Then img.MultiBitmap.IdxSelectedBitmap -= 1
                        End If
                        img.MultiBitmap.BitmapStreams(i - 1) = img.MultiBitmap.BitmapStreams(i)
                        img.MultiBitmap.FrameDelay(i - 1) = img.MultiBitmap.FrameDelay(i)
                        img.MultiBitmap.FrameDisposal(i - 1) = img.MultiBitmap.FrameDisposal(i)
                        img.MultiBitmap.XmpField(i - 1) = img.MultiBitmap.XmpField(i)
                        img.MultiBitmap.OwnerPage(i - 1) = img.MultiBitmap.OwnerPage(i)
                    Next i
                Else
                    ' Moving backward, slots slide one place toward the end, walking down so
                    ' nothing is overwritten before it is copied. Moving page 4 to 2 copies slot 2
                    ' to 3 and slot 1 to 2, then the saved page fills slot 1; a selection on slot
                    ' 1 becomes slot 2. When source equals destination this loop runs zero times.
                    For i = nSource - 1 To nDestination Step -1
                        If img.MultiBitmap.IdxSelectedBitmap = i - 1 Then
                            If IsSelectedBitmapSource Then img.MultiBitmap.IdxSelectedBitmap += 1
                        End If
                        img.MultiBitmap.BitmapStreams(i) = img.MultiBitmap.BitmapStreams(i - 1)
                        img.MultiBitmap.FrameDelay(i) = img.MultiBitmap.FrameDelay(i - 1)
                        img.MultiBitmap.FrameDisposal(i) = img.MultiBitmap.FrameDisposal(i - 1)
                        img.MultiBitmap.XmpField(i) = img.MultiBitmap.XmpField(i - 1)
                        img.MultiBitmap.OwnerPage(i) = img.MultiBitmap.OwnerPage(i - 1)
                    Next i
                End If
                ' The saved page is written to the destination slot, which the shift has just
                ' freed.
                img.MultiBitmap.BitmapStreams(nDestination - 1) = TmpStream
                img.MultiBitmap.FrameDelay(nDestination - 1) = TmpDelay
                img.MultiBitmap.FrameDisposal(nDestination - 1) = TmpFrameDisposal
                img.MultiBitmap.XmpField(nDestination - 1) = TmpXmpField
                img.MultiBitmap.OwnerPage(nDestination - 1) = TmpOwnerPage
            Else
                result = GdPictureStatus.InvalidParameter
            End If
        Else
            result = GdPictureStatus.UnsupportedImageFormat
        End If
        Return result
    End Function
#End Region

    ''' <summary>
    ''' Maps a document format to the GDI+ ImageFormat; any format not listed, including unknown
    ''' ones, falls back to BMP. The enum is reached through Global because the parameter of the
    ''' same name hides the type inside the method.
    ''' </summary>
    Private Function GetImageFormatFromDocumentFormat(ByVal DocumentFormat As DocumentFormat) As ImageFormat
        Select Case DocumentFormat
            Case Global.TorreZo.DocumentFormat.DocumentFormatJPEG : Return ImageFormat.Jpeg
            Case Global.TorreZo.DocumentFormat.DocumentFormatTIFF : Return ImageFormat.Tiff
            Case Global.TorreZo.DocumentFormat.DocumentFormatPNG : Return ImageFormat.Png
            Case Global.TorreZo.DocumentFormat.DocumentFormatGIF : Return ImageFormat.Gif
            Case Global.TorreZo.DocumentFormat.DocumentFormatEXIF : Return ImageFormat.Exif
            Case Global.TorreZo.DocumentFormat.DocumentFormatICO : Return ImageFormat.Icon
            Case Global.TorreZo.DocumentFormat.DocumentFormatWMF : Return ImageFormat.Wmf
            Case Else : Return ImageFormat.Bmp
        End Select
    End Function

    ''' <summary>
    ''' Gives the MIME string for the same formats that GetImageFormatFromDocumentFormat maps, with
    ''' image/bmp as the fallback, so the two functions agree on every input.
    ''' </summary>
    Private Function GetImageFormatMimeFromDocumentFormat(ByVal DocumentFormat As DocumentFormat) As String
        Select Case DocumentFormat
            Case Global.TorreZo.DocumentFormat.DocumentFormatJPEG : Return "image/jpeg"
            Case Global.TorreZo.DocumentFormat.DocumentFormatTIFF : Return "image/tiff"
            Case Global.TorreZo.DocumentFormat.DocumentFormatPNG : Return "image/png"
            Case Global.TorreZo.DocumentFormat.DocumentFormatGIF : Return "image/gif"
            Case Global.TorreZo.DocumentFormat.DocumentFormatEXIF : Return "image/exif"
            Case Global.TorreZo.DocumentFormat.DocumentFormatICO : Return "image/icon"
            Case Global.TorreZo.DocumentFormat.DocumentFormatWMF : Return "image/wmf"
            Case Else : Return "image/bmp"
        End Select
    End Function

End Module
End Namespace
