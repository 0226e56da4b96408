' Holds the records that describe each loaded image and its page list, plus helpers that insert or
' swap pages in an editable multipage TIFF or GIF and that translate formats and TIFF compression
' codes between the program's enums, GDI+ and the gdimgplug library. A multipage image keeps its
' pages as five parallel arrays inside MultiBitmapDescriptor, so every edit must grow, shift or
' swap all five together at the same index. The compression helpers form a chain: a
' TiffCompression value is mapped to the GDI+ or gdimgplug code, AdjustGdipTiffCompression narrows
' the GDI+ choice to what the image's bit depth allows, and GetTiffCompressionGdimgplug reads the
' code back from a DIB's metadata.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices

Partial Module modMain
    ''' <summary>
    ''' Output settings for writing a multipage TIFF through gdimgplug: the DIB to write, the
    ''' compression to use and a JPEG quality used with JPEG compression.
    ''' </summary>
    Private Structure GdImgplugMultiTiffOutputConf
        Public Dib As IntPtr
        Public Compression As TiffCompression
        Public JpegQuality As Integer
    End Structure

    ''' <summary>
    ''' GDI+ counterpart of the gdimgplug output settings; only the compression is carried.
    ''' </summary>
    Private Structure GdipMultiTiffOutputConf
        Public Compression As modGdiPlus.GdipTiffCompression
    End Structure

    ''' <summary>
    ''' One IPTC metadata entry, with its raw value bytes in ValueB.
    ''' </summary>
    Private Structure IPTC
        Public ID As IPTCTags
        Public Length As Integer
        Public [type] As Short
        Public ValueB() As Byte
        Public Count As Integer
    End Structure

    ''' <summary>
    ''' Page list of a multipage image. BitmapStreams, BitmapHandle, FrameDelay, FrameDisposal and
    ''' bpp are parallel arrays indexed by zero-based page, each with BitmapCount elements, and
    ''' IdxSelectedBitmap is the zero-based index of the selected page.
    ''' </summary>
    Private Structure MultiBitmapDescriptor
        Public BitmapCount As Integer
        Public BitmapStreams() As Stream
        Public BitmapHandle() As Integer
        Public FrameDelay() As Integer
        Public FrameDisposal() As Integer
        Public bpp() As Integer
        Public IdxSelectedBitmap As Integer
        Public IsReadOnly As Boolean
        Public LoopCount As Integer
        Public UserComment As String
    End Structure

    ''' <summary>
    ''' Tag recording where an image entry's pixel data came from; the explicit values fix each
    ''' member's integer code.
    ''' </summary>
    Private Enum PixelSource As Integer
        UnknownSource = 0
        ByteArraySource = 1
        DibSource = 2
        GdImgPlugDibBitmap = 3
        HBitmapSource = 4
        HIconSource = 5
        FileSource = 6
        MemorySource = 7
        GdImgPlugLockedDibSource = 8
        GdipMemoryAllocation = 9
    End Enum

    ''' <summary>
    ''' Entry stored in m_arGdPictureBitmap and located through GetImageIDX; the page functions
    ''' below change its MultiBitmap member directly through the array element, so the edits
    ''' persist.
    ''' </summary>
    Private Structure GdPictureBitmapDescriptor
        Public BitmapHandle As Integer 'internal use only
        Public PixelSource As PixelSource
        Public BytesSource() As Byte
        Public DibSource As IntPtr
        Public Encrypted As Boolean

        Public MemoryHandle As IntPtr
        Public GdiPlusFlatImage As IntPtr
        Public KeepGdipFlateImageOnRelease As Boolean
        Public GdiPlusBitmap As Bitmap
        Public GdImgPlugDibBitmap As IntPtr
        Public GdImgPlugLockedDibSource As IntPtr
        Public MultiTiffGdimgplugOutput As Boolean
        Public GdImgplugMultiTiffOutputConf As GdImgplugMultiTiffOutputConf
        Public GdipMultiTiffOutputConf As GdipMultiTiffOutputConf

        Public FileSource As String
        Public RemoveFileSource As Boolean
        Public RemoveMemorySource As Boolean

        Public ImageFormat As DocumentFormat
        Public IsMultiBitmapTiff As Boolean
        Public IsMultiBitmapGif As Boolean
        Public bpp As Integer


        ''' <summary>
        ''' Page list edited in place by InsertPageFromImageToMultiBitmap and
        ''' SwapPagesInMultiBitmap.
        ''' </summary>
        Public MultiBitmap As MultiBitmapDescriptor
        Public IPTC() As IPTC
        Public IPTCcount As Integer
        Public HasEdited As Boolean
        Public DC As IntPtr
        Public graphics As IntPtr
        Public FileHandle As IntPtr
    End Structure


    ''' <summary>
    ''' Encodes image nImageAdd to a stream and inserts it as a new page at 1-based position
    ''' nPosition of multipage image nImage. The result is InvalidParameter when nImage is unknown,
    ''' UnsupportedImageFormat when the image is not editable or sImageFormat is neither "TIFF" nor
    ''' "GIF", GenericError when nImageAdd is unknown, and otherwise the status returned by
    ''' SaveAsStream.
    ''' </summary>
    Private Function InsertPageFromImageToMultiBitmap(nImage As Integer, nPosition As Integer, nImageAdd As Integer, sImageFormat As String) As GdPictureStatus
        Dim bValid As Boolean
        Dim idx As Integer
        Dim i As Integer
        Dim stm As Stream = Nothing

        idx = GetImageIDX(nImage, False)
        ' GenericError is the default; each later branch overwrites it with a more specific
        ' status.
        InsertPageFromImageToMultiBitmap = GdPictureStatus.GenericError

        If idx <> -1 Then
            ' Any format string other than "TIFF" or "GIF" leaves bValid False and ends in
            ' UnsupportedImageFormat.
            Select Case sImageFormat
                Case "TIFF"
                    bValid = TiffIsEditableMultiBitmapTiff(nImage)
                Case "GIF"
                    bValid = GifIsEditableMultiBitmapGif(nImage)
            End Select

            If bValid = True Then
                ' Clamps the position to 1..BitmapCount+1. With 3 pages, 10 becomes 4 (append
                ' after the last page), and 0 or a negative value becomes 1 (insert at the front).
                If nPosition > m_arGdPictureBitmap(idx).MultiBitmap.BitmapCount + 1 Then nPosition = m_arGdPictureBitmap(idx).MultiBitmap.BitmapCount + 1
                If nPosition < 1 Then nPosition = 1

                ' The page to add must exist before it is encoded.
                InsertPageFromImageToMultiBitmap = IIf(GetImageIDX(nImageAdd, False) <> -1, GdPictureStatus.OK, GdPictureStatus.GenericError)
                If InsertPageFromImageToMultiBitmap = GdPictureStatus.OK Then
                    Select Case sImageFormat
                        Case "TIFF"
                            ' A TIFF page is stored as a TIFF stream, while a GIF page is stored
                            ' as a PNG stream.
                            InsertPageFromImageToMultiBitmap = SaveAsStream(nImageAdd, stm, DocumentFormat.DocumentFormatTIFF, 2, True, True)
                        Case "GIF"
                            InsertPageFromImageToMultiBitmap = SaveAsStream(nImageAdd, stm, DocumentFormat.DocumentFormatPNG, 0, True, True)
                    End Select

                    If InsertPageFromImageToMultiBitmap = GdPictureStatus.OK Then
                        ' The count is raised first so that BitmapCount - 1 is the new upper
                        ' bound; all five arrays are then grown by one, keeping them parallel.
                        m_arGdPictureBitmap(idx).MultiBitmap.BitmapCount = m_arGdPictureBitmap(idx).MultiBitmap.BitmapCount + 1
                        ReDim Preserve m_arGdPictureBitmap(idx).MultiBitmap.BitmapStreams(m_arGdPictureBitmap(idx).MultiBitmap.BitmapCount - 1)
                        ReDim Preserve m_arGdPictureBitmap(idx).MultiBitmap.BitmapHandle(m_arGdPictureBitmap(idx).MultiBitmap.BitmapCount - 1)
                        ReDim Preserve m_arGdPictureBitmap(idx).MultiBitmap.bpp(m_arGdPictureBitmap(idx).MultiBitmap.BitmapCount - 1)
                        ReDim Preserve m_arGdPictureBitmap(idx).MultiBitmap.FrameDelay(m_arGdPictureBitmap(idx).MultiBitmap.BitmapCount - 1)
                        ReDim Preserve m_arGdPictureBitmap(idx).MultiBitmap.FrameDisposal(m_arGdPictureBitmap(idx).MultiBitmap.BitmapCount - 1)

                        ' Keeps the same page selected once the later pages move up one slot. With
                        ' index 2 selected and nPosition 2, the selection moves to index 3; with
                        ' index 0 selected it stays.
                        If m_arGdPictureBitmap(idx).MultiBitmap.IdxSelectedBitmap >= nPosition - 1 Then m_arGdPictureBitmap(idx).MultiBitmap.IdxSelectedBitmap = m_arGdPictureBitmap(idx).MultiBitmap.IdxSelectedBitmap + 1

                        ' Moves entries up one slot from the end down to index nPosition, which
                        ' frees index nPosition - 1. With a new count of 4 and nPosition 2, slot 2
                        ' goes to 3 and slot 1 goes to 2. When appending, nPosition equals the new
                        ' count and the loop does not run.
                        For i = m_arGdPictureBitmap(idx).MultiBitmap.BitmapCount - 1 To nPosition Step -1
                            m_arGdPictureBitmap(idx).MultiBitmap.BitmapStreams(i) = m_arGdPictureBitmap(idx).MultiBitmap.BitmapStreams(i - 1)
                            m_arGdPictureBitmap(idx).MultiBitmap.BitmapHandle(i) = m_arGdPictureBitmap(idx).MultiBitmap.BitmapHandle(i - 1)
                            m_arGdPictureBitmap(idx).MultiBitmap.bpp(i) = m_arGdPictureBitmap(idx).MultiBitmap.bpp(i - 1)
                            m_arGdPictureBitmap(idx).MultiBitmap.FrameDelay(i) = m_arGdPictureBitmap(idx).MultiBitmap.FrameDelay(i - 1)
                            m_arGdPictureBitmap(idx).MultiBitmap.FrameDisposal(i) = m_arGdPictureBitmap(idx).MultiBitmap.FrameDisposal(i - 1)
                        Next
                        ' The new page is held only as the encoded stream, with handle 0; its bit
                        ' depth comes from the added image, and delay 25 and disposal -1 are fixed
                        ' defaults.
                        m_arGdPictureBitmap(idx).MultiBitmap.BitmapStreams(nPosition - 1) = stm
                        m_arGdPictureBitmap(idx).MultiBitmap.BitmapHandle(nPosition - 1) = 0
                        m_arGdPictureBitmap(idx).MultiBitmap.bpp(nPosition - 1) = GetIntPixelFormat3(nImageAdd)
                        m_arGdPictureBitmap(idx).MultiBitmap.FrameDelay(nPosition - 1) = 25
                        m_arGdPictureBitmap(idx).MultiBitmap.FrameDisposal(nPosition - 1) = -1

                    End If
                End If
            Else
                InsertPageFromImageToMultiBitmap = GdPictureStatus.UnsupportedImageFormat
            End If
        Else
            InsertPageFromImageToMultiBitmap = GdPictureStatus.InvalidParameter
        End If
    End Function

    ''' <summary>
    ''' Exchanges two 1-based pages of a multipage TIFF or GIF across all five parallel arrays. It
    ''' returns the same statuses as the insert function, plus InvalidParameter for a page number
    ''' outside 1..BitmapCount. Swapping a page with itself changes nothing.
    ''' </summary>
    Private Function SwapPagesInMultiBitmap(nImage As Integer, nPage1 As Integer, nPage2 As Integer, sImageFormat As String) As GdPictureStatus
        Dim bValid As Boolean
        Dim vSwap As Stream
        Dim idx As Integer = GetImageIDX(nImage, False)
        Dim vswapInt1, vswapInt2, vswapInt3, vswapInt4 As Integer

        SwapPagesInMultiBitmap = GdPictureStatus.GenericError
        If idx <> -1 Then
            Select Case sImageFormat
                Case "TIFF"
                    bValid = TiffIsEditableMultiBitmapTiff(nImage)

                Case "GIF"
                    bValid = GifIsEditableMultiBitmapGif(nImage)
            End Select

            If bValid = True Then
                ' Both page numbers must lie in 1..BitmapCount. The non-short-circuit And
                ' evaluates all four tests, which is harmless here.
                If nPage1 <= m_arGdPictureBitmap(idx).MultiBitmap.BitmapCount And nPage2 <= m_arGdPictureBitmap(idx).MultiBitmap.BitmapCount And nPage1 > 0 And nPage2 > 0 Then

                    SwapPagesInMultiBitmap = GdPictureStatus.OK
                    ' The selection follows the page that moves. With pages 1 and 3 swapped and
                    ' index 0 selected, the selection becomes index 2.
                    If m_arGdPictureBitmap(idx).MultiBitmap.IdxSelectedBitmap + 1 = nPage1 Then
                        m_arGdPictureBitmap(idx).MultiBitmap.IdxSelectedBitmap = nPage2 - 1
                    ElseIf m_arGdPictureBitmap(idx).MultiBitmap.IdxSelectedBitmap + 1 = nPage2 Then
                        m_arGdPictureBitmap(idx).MultiBitmap.IdxSelectedBitmap = nPage1 - 1
                    End If

                    ' All five values of page 1 are saved before they are overwritten by page 2's
                    ' values.
                    vswapInt1 = m_arGdPictureBitmap(idx).MultiBitmap.bpp(nPage1 - 1)
                    vswapInt4 = m_arGdPictureBitmap(idx).MultiBitmap.BitmapHandle(nPage1 - 1)
                    vSwap = m_arGdPictureBitmap(idx).MultiBitmap.BitmapStreams(nPage1 - 1)
                    vswapInt2 = m_arGdPictureBitmap(idx).MultiBitmap.FrameDelay(nPage1 - 1)
                    vswapInt3 = m_arGdPictureBitmap(idx).MultiBitmap.FrameDisposal(nPage1 - 1)
                    m_arGdPictureBitmap(idx).MultiBitmap.bpp(nPage1 - 1) = m_arGdPictureBitmap(idx).MultiBitmap.bpp(nPage2 - 1)
                    m_arGdPictureBitmap(idx).MultiBitmap.BitmapHandle(nPage1 - 1) = m_arGdPictureBitmap(idx).MultiBitmap.BitmapHandle(nPage2 - 1)
                    m_arGdPictureBitmap(idx).MultiBitmap.BitmapStreams(nPage1 - 1) = m_arGdPictureBitmap(idx).MultiBitmap.BitmapStreams(nPage2 - 1)
                    m_arGdPictureBitmap(idx).MultiBitmap.FrameDelay(nPage1 - 1) = m_arGdPictureBitmap(idx).MultiBitmap.FrameDelay(nPage2 - 1)
                    m_arGdPictureBitmap(idx).MultiBitmap.FrameDisposal(nPage1 - 1) = m_arGdPictureBitmap(idx).MultiBitmap.FrameDisposal(nPage2 - 1)
                    m_arGdPictureBitmap(idx).MultiBitmap.bpp(nPage2 - 1) = vswapInt1
                    m_arGdPictureBitmap(idx).MultiBitmap.BitmapHandle(nPage2 - 1) = vswapInt4
                    m_arGdPictureBitmap(idx).MultiBitmap.BitmapStreams(nPage2 - 1) = vSwap
                    m_arGdPictureBitmap(idx).MultiBitmap.FrameDelay(nPage2 - 1) = vswapInt2
                    m_arGdPictureBitmap(idx).MultiBitmap.FrameDisposal(nPage2 - 1) = vswapInt3
                Else
                    SwapPagesInMultiBitmap = GdPictureStatus.InvalidParameter
                End If
            Else
                SwapPagesInMultiBitmap = GdPictureStatus.UnsupportedImageFormat
            End If
        Else
            SwapPagesInMultiBitmap = GdPictureStatus.InvalidParameter
        End If
    End Function

    ''' <summary>
    ''' Searches the installed GDI+ encoders in order and returns the first one whose MIME type
    ''' equals mimeType, or Nothing when none matches.
    ''' </summary>
    Private Function GetEncoderInfo(ByVal mimeType As String) As ImageCodecInfo
        Dim j As Integer
        Dim encoders() As ImageCodecInfo
        encoders = ImageCodecInfo.GetImageEncoders
        For j = 0 To encoders.Length - 1
            If encoders(j).MimeType = mimeType Then Return encoders(j)
        Next j
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps the program's document format to the GDI+ ImageFormat object. Any format not listed,
    ''' such as PDF or BMP, falls back to Bmp.
    ''' </summary>
    Private Function GetImageFormatFromDocumentFormat(DocumentFormat As DocumentFormat) As System.Drawing.Imaging.ImageFormat


        Select Case DocumentFormat
            Case DocumentFormat.DocumentFormatJPEG
                GetImageFormatFromDocumentFormat = ImageFormat.Jpeg
            Case DocumentFormat.DocumentFormatTIFF
                GetImageFormatFromDocumentFormat = ImageFormat.Tiff
            Case DocumentFormat.DocumentFormatPNG
                GetImageFormatFromDocumentFormat = ImageFormat.Png
            Case DocumentFormat.DocumentFormatGIF
                GetImageFormatFromDocumentFormat = ImageFormat.Gif
            Case DocumentFormat.DocumentFormatEXIF
                GetImageFormatFromDocumentFormat = ImageFormat.Exif
            Case DocumentFormat.DocumentFormatICO
                GetImageFormatFromDocumentFormat = ImageFormat.Icon
            Case DocumentFormat.DocumentFormatWMF
                GetImageFormatFromDocumentFormat = ImageFormat.Wmf
            Case Else
                GetImageFormatFromDocumentFormat = ImageFormat.Bmp
        End Select
    End Function
    ''' <summary>
    ''' MIME-string counterpart of GetImageFormatFromDocumentFormat with the same Bmp fallback; it
    ''' produces the string form that GetEncoderInfo searches for.
    ''' </summary>
    Private Function GetImageFormatMimeFromDocumentFormat(DocumentFormat As DocumentFormat) As String
        Select Case DocumentFormat
            Case DocumentFormat.DocumentFormatJPEG
                GetImageFormatMimeFromDocumentFormat = "image/jpeg"
            Case DocumentFormat.DocumentFormatTIFF
                GetImageFormatMimeFromDocumentFormat = "image/tiff"
            Case DocumentFormat.DocumentFormatPNG
                GetImageFormatMimeFromDocumentFormat = "image/png"
            Case DocumentFormat.DocumentFormatGIF
                GetImageFormatMimeFromDocumentFormat = "image/gif"
            Case DocumentFormat.DocumentFormatEXIF
                GetImageFormatMimeFromDocumentFormat = "image/exif"
            Case DocumentFormat.DocumentFormatICO
                GetImageFormatMimeFromDocumentFormat = "image/icon"
            Case DocumentFormat.DocumentFormatWMF
                GetImageFormatMimeFromDocumentFormat = "image/wmf"

            Case Else
                GetImageFormatMimeFromDocumentFormat = "image/bmp"
        End Select
    End Function

    ''' <summary>
    ''' Returns a GDI+ TIFF compression that suits this image's bit depth. 0 or None gives None;
    ''' AUTO gives CCITT4 for 1 bpp and LZW otherwise; RLE, CCITT3 and CCITT4 are kept only for 1
    ''' bpp and become LZW above that; any other value becomes LZW. For example, AUTO on a 24 bpp
    ''' image gives LZW.
    ''' </summary>
    Private Function AdjustGdipTiffCompression(ImageID As Integer, PageComp As modGdiPlus.GdipTiffCompression) As modGdiPlus.GdipTiffCompression
        Dim bpp As Integer

        ' bpp is filled from the image and decides every branch below.
        GetBitDepth(ImageID, bpp)
        If PageComp = 0 Or PageComp = modGdiPlus.GdipTiffCompression.GdipTiffCompressionNone Then
            PageComp = modGdiPlus.GdipTiffCompression.GdipTiffCompressionNone
        ElseIf PageComp = modGdiPlus.GdipTiffCompression.GdipTiffCompressionAUTO Then
            If bpp = 1 Then
                PageComp = modGdiPlus.GdipTiffCompression.GdipTiffCompressionCCITT4
            Else
                PageComp = modGdiPlus.GdipTiffCompression.GdipTiffCompressionLZW
            End If
        ElseIf PageComp = modGdiPlus.GdipTiffCompression.GdipTiffCompressionRLE Or PageComp = modGdiPlus.GdipTiffCompression.GdipTiffCompressionCCITT3 Or PageComp = modGdiPlus.GdipTiffCompression.GdipTiffCompressionCCITT4 Then
            If bpp > 1 Then PageComp = modGdiPlus.GdipTiffCompression.GdipTiffCompressionLZW
        Else
            PageComp = modGdiPlus.GdipTiffCompression.GdipTiffCompressionLZW
        End If
        Return PageComp
    End Function
    ''' <summary>
    ''' Maps the program's TIFF compression to GDI+. The five RLE-family members collapse to GDI+
    ''' RLE, and any value without a GDI+ equivalent, such as JPEG or the deflate variants, falls
    ''' back to LZW.
    ''' </summary>
    Public Function ToGdipTiffCompression(Tiffcomp As TiffCompression) As modGdiPlus.GdipTiffCompression
        Select Case Tiffcomp
            Case TiffCompression.TiffCompressionAUTO
                Return modGdiPlus.GdipTiffCompression.GdipTiffCompressionAUTO
            Case TiffCompression.TiffCompressionCCITT3
                Return modGdiPlus.GdipTiffCompression.GdipTiffCompressionCCITT3
            Case TiffCompression.TiffCompressionCCITT4
                Return modGdiPlus.GdipTiffCompression.GdipTiffCompressionCCITT4
            Case TiffCompression.TiffCompressionLZW
                Return modGdiPlus.GdipTiffCompression.GdipTiffCompressionLZW
            Case TiffCompression.TiffCompressionRLE, TiffCompression.TiffCompressionCCITTRLEW, TiffCompression.TiffCompressionNEXT, TiffCompression.TiffCompressionTHUNDERSCAN, TiffCompression.TiffCompressionPACKBITS
                Return modGdiPlus.GdipTiffCompression.GdipTiffCompressionRLE
            Case TiffCompression.TiffCompressionNONE
                Return modGdiPlus.GdipTiffCompression.GdipTiffCompressionNone
            Case Else
                Return modGdiPlus.GdipTiffCompression.GdipTiffCompressionLZW
        End Select
    End Function
    ''' <summary>
    ''' Maps the program's TIFF compression to a gdimgplug integer flag. Unlike the GDI+ mapping,
    ''' JPEG and both deflate variants are kept. The RLE family becomes PackBits, and unknown values
    ''' fall back to LZW.
    ''' </summary>
    Public Function ToGdimgplugTiffCompression(Tiffcomp As TiffCompression) As Integer
        Select Case Tiffcomp
            Case TiffCompression.TiffCompressionJPEG
                Return modgdimgplug.TIFF_JPEG
            Case TiffCompression.TiffCompressionCCITT3
                Return modgdimgplug.TIFF_CCITTFAX3
            Case TiffCompression.TiffCompressionCCITT4
                Return modgdimgplug.TIFF_CCITTFAX4
            Case TiffCompression.TiffCompressionLZW
                Return modgdimgplug.TIFF_LZW
            Case TiffCompression.TiffCompressionRLE, TiffCompression.TiffCompressionCCITTRLEW, TiffCompression.TiffCompressionNEXT, TiffCompression.TiffCompressionTHUNDERSCAN, TiffCompression.TiffCompressionPACKBITS
                Return modgdimgplug.TIFF_PACKBITS
            Case TiffCompression.TiffCompressionADOBEDEFLATE
                Return modgdimgplug.TIFF_ADOBE_DEFLATE
            Case TiffCompression.TiffCompressionDEFLATE
                Return modgdimgplug.TIFF_DEFLATE
            Case TiffCompression.TiffCompressionNONE
                Return modgdimgplug.TIFF_NONE
            Case Else
                Return modgdimgplug.TIFF_LZW
        End Select
    End Function
    ''' <summary>
    ''' Reads the compression tag from the DIB's EXIF-main metadata and converts the stored numeric
    ''' code to a gdimgplug flag. If no tags are returned or no compression tag qualifies, the
    ''' result is LZW.
    ''' </summary>
    Public Function GetTiffCompressionGdimgplug(dib As IntPtr) As Integer
        Dim compValue As Integer
        Dim nCompressionFlag As Integer = modgdimgplug.TIFF_LZW
        Dim mda() As modgdimgplug.FITAG = Nothing
        Dim i As Integer
        Dim ptr As IntPtr

        ' Tags are scanned only when the call reports a positive count.
        If modgdimgplug.GDIMGPLUG_GetAllMetadataTags2(modgdimgplug.GDIMGPLUG_MDMODEL.FIMD_EXIF_MAIN, dib, mda) > 0 Then
            ' When several tags qualify, the last one wins, because each match overwrites
            ' nCompressionFlag.
            For i = LBound(mda) To UBound(mda)
                ' Only a compression tag whose Length is 2 is read, and it is read as a single
                ' 16-bit value at the tag's value pointer.
                If mda(i).ID = Tags.TagCompression AndAlso mda(i).Length = 2 Then
                    ptr = New IntPtr(mda(i).value)
                    ' ReadInt16 is signed, so the mask restores the unsigned code. For example, a
                    ' stored 32773 reads as -32763 and is masked back to 32773, which is what lets
                    ' the large codes below match.
                    compValue = Marshal.ReadInt16(ptr) And &HFFFF
                    ' Codes 2, 32766, 32771, 32773 and 32809 are grouped into PackBits, the same
                    ' grouping ToGdimgplugTiffCompression uses. Codes 6 and 7 both map to JPEG,
                    ' and an unrecognised code falls back to LZW.
                    Select Case compValue
                        Case 1
                            nCompressionFlag = modgdimgplug.TIFF_NONE
                        Case 2, 32766, 32771, 32773, 32809
                            nCompressionFlag = modgdimgplug.TIFF_PACKBITS
                        Case 3
                            nCompressionFlag = modgdimgplug.TIFF_CCITTFAX3
                        Case 4
                            nCompressionFlag = modgdimgplug.TIFF_CCITTFAX4
                        Case 5
                            nCompressionFlag = modgdimgplug.TIFF_LZW
                        Case 6, 7
                            nCompressionFlag = modgdimgplug.TIFF_JPEG
                        Case 8
                            nCompressionFlag = modgdimgplug.TIFF_DEFLATE
                        Case 32946
                            nCompressionFlag = modgdimgplug.TIFF_ADOBE_DEFLATE
                        Case Else
                            nCompressionFlag = modgdimgplug.TIFF_LZW
                    End Select

                End If
            Next

        End If
        Return nCompressionFlag
    End Function
End Module
