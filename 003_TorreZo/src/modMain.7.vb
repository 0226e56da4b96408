' Covers image metadata, pixel copying and the image descriptor table. Tag and IPTC helpers find
' an image's entry in m_arGdPictureBitmap through GetImageIDX and turn raw tag bytes into display
' strings with TagParseToString. Cloning and pixel-format conversion follow one path: allocate a
' padded buffer sized by GetStrideNext32, lock the source bits into it, build a new bitmap over
' that buffer, then copy palette, resolution and property items across with TagsSetValueRef. New
' images get a descriptor slot from GetFreeDescriptorIDX, and the image handle is the slot index
' plus one. Multi-page TIFF/GIF containers pass pixel-source queries and updates on to their
' selected page.
Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Partial Module modMain


#Region "Meta data subs"

    ''' <summary>
    ''' Wraps a whole byte array as one property item and stores it on the image. The item length is
    ''' the array's element count, so a four-element array gives UBound 3 - LBound 0 + 1 = 4 bytes.
    ''' The value field points at the array's data instead of holding a copy, so the array must stay
    ''' alive until SetPropertyItem returns.
    ''' </summary>
    Public Function TagsSetValueB(ByVal nImage As Integer, ByVal nTagID As Tags, ByVal nItemType As TagType, ByRef arTagBytes() As Byte, ByVal bFromUser As Boolean) As GdPictureStatus

        Dim acPropertyItem As PropertyItem
        Dim hResult As GdPictureStatus = GdPictureStatus.InvalidParameter

        acPropertyItem.ID = nTagID
        acPropertyItem.Length = UBound(arTagBytes) - LBound(arTagBytes) + 1
        acPropertyItem.value = Vb6VarPtr(arTagBytes)
        acPropertyItem.type = nItemType

        hResult = SetPropertyItem(nImage, acPropertyItem, bFromUser)
        TagsSetValueB = hResult
    End Function

    ''' <summary>
    ''' Same as TagsSetValueB, but the caller passes the data pointer and byte length directly.
    ''' CreateClonedGdPictureImageI, ConvertPixelFormat and ApplyGdImgPlugTags use it to copy items
    ''' whose data already sits in native memory.
    ''' </summary>
    Public Function TagsSetValueRef(ByVal nImage As Integer, ByVal nTagID As Tags, ByVal nItemType As TagType, ByVal nLength As Integer, ByVal Data As IntPtr, ByVal bFromUser As Boolean) As GdPictureStatus

        Dim acPropertyItem As PropertyItem
        Dim hResult As GdPictureStatus = GdPictureStatus.InvalidParameter

        acPropertyItem.ID = nTagID
        acPropertyItem.Length = nLength
        acPropertyItem.value = Data
        acPropertyItem.type = nItemType

        hResult = SetPropertyItem(nImage, acPropertyItem, bFromUser)
        TagsSetValueRef = hResult
    End Function

    ''' <summary>
    ''' Formats a tag's raw bytes as text chosen by item type: 1 byte, 2 ASCII, 3 unsigned short,
    ''' 4/9 32-bit integer, 5/10 rational, 7 hex bytes and 8 signed short. Numbers come from Str,
    ''' which puts a leading space before non-negative values, so two shorts 72 and 1 give " 72,
    ''' 1". A tag of 10000 bytes or more, or one of an unlisted type, is shown only as its size,
    ''' such as "12000 Byte".
    ''' </summary>
    Private Function TagParseToString(ByVal nTagID As Integer, ByVal nItemType As Integer, ByVal nTagLength As Integer, ByVal nItemCount As Integer, ByRef TagValue() As Byte) As String

        Dim i As Integer
        Dim lItemOffset As Integer
        Dim sNumArray As String
        Dim sSingleNum As String
        Dim iSingleNum As UShort
        Dim nBufferSize As Integer
        TagParseToString = ""
        ' The real buffer size caps every numeric loop below, so a claimed item count larger than
        ' the data cannot read past the array.
        nBufferSize = ArraySize1DByte(TagValue)

        If nTagID = 700 Then nItemType = 2 '! Quick fix only
        If nTagID = 37510 Then nItemType = 2 '! Quick fix only
        If nTagID = 50341 Then nItemType = 2 '! Quick fix only

        ' A length of 10000 bytes or more skips decoding completely.
        If nTagLength < 10000 Then

            Select Case nItemType

                ' Every byte becomes one character through Chr, including any trailing zero byte
                ' stored with the string. An empty buffer gives "0" instead of "".
                Case 2
                    If ArraySize1DByte(TagValue) > 0 Then
                        sSingleNum = ""
                        For i = 0 To ArraySize1DByte(TagValue) - 1
                            sSingleNum = sSingleNum & Chr(TagValue(i))
                        Next i

                        ' For tag 37510, the first eight characters are dropped and only the text
                        ' after them is returned.
                        If nTagID = 37510 Then
                            TagParseToString = Mid(sSingleNum, 9)
                        Else
                            TagParseToString = sSingleNum
                        End If
                    Else
                        TagParseToString = "0"
                    End If

                ' Each rational takes 8 bytes: a 32-bit numerator followed by a 32-bit
                ' denominator, divided as Doubles. With a 16-byte buffer and a claimed count of 3,
                ' the count is cut to 2, so offsets 0 and 8 are read.
                Case 5, 10
                    If nItemCount > nBufferSize \ 8 Then nItemCount = nBufferSize \ 8
                    For i = 1 To nItemCount
                        If i > 1 Then
                            sNumArray = sNumArray & ", "
                        End If
                        lItemOffset = (i - 1) * 8
                        sNumArray = sNumArray & Str(CDbl(Marshal.ReadInt32(Vb6VarPtr(TagValue), lItemOffset)) / CDbl(Marshal.ReadInt32(Vb6VarPtr(TagValue), lItemOffset + 4)))
                    Next

                    TagParseToString = sNumArray

                ' Each item is read as a signed 32-bit integer at 4-byte steps, for both type
                ' codes.
                Case 4, 9
                    If nItemCount > nBufferSize \ 4 Then nItemCount = nBufferSize \ 4
                    For i = 1 To nItemCount
                        If i > 1 Then
                            sNumArray = sNumArray & ", "
                        End If
                        lItemOffset = (i - 1) * 4
                        sNumArray = sNumArray & Str(Marshal.ReadInt32(Vb6VarPtr(TagValue), lItemOffset))
                    Next

                    TagParseToString = sNumArray

                ' The 16-bit read is signed, so it is masked to its low 16 bits before converting
                ' to UShort. A stored &HFFFF therefore prints as 65535, not -1.
                Case 3
                    If nItemCount > nBufferSize \ 2 Then nItemCount = nBufferSize \ 2
                    For i = 1 To nItemCount
                        If i > 1 Then
                            sNumArray = sNumArray & ", "
                        End If
                        lItemOffset = (i - 1) * 2
                        iSingleNum = CUShort(CInt(Marshal.ReadInt16(Vb6VarPtr(TagValue), lItemOffset)) And &HFFFF)
                        sNumArray = sNumArray & Str(iSingleNum)
                    Next
                    TagParseToString = sNumArray

                ' Same layout as case 3, but the value stays signed, so &HFFFF prints as -1.
                Case 8
                    If nItemCount > nBufferSize \ 2 Then nItemCount = nBufferSize \ 2
                    For i = 1 To nItemCount
                        If i > 1 Then
                            sNumArray = sNumArray & ", "
                        End If
                        lItemOffset = (i - 1) * 2
                        sNumArray = sNumArray & Str(Marshal.ReadInt16(Vb6VarPtr(TagValue), lItemOffset))
                    Next

                    TagParseToString = sNumArray
                Case 1
                    If nItemCount > nBufferSize Then nItemCount = nBufferSize
                    For i = 1 To nItemCount
                        If i > 1 Then
                            sNumArray = sNumArray & ", "
                        End If
                        sNumArray = sNumArray & Str(TagValue(i - 1))
                    Next
                    TagParseToString = sNumArray

                ' Each byte is printed as two hex digits; Hex gives "A" for 10, and it is padded
                ' to "0A".
                Case 7
                    If nItemCount > nBufferSize Then nItemCount = nBufferSize
                    For i = 1 To nItemCount
                        If i > 1 Then
                            sNumArray = sNumArray & ", "
                        End If

                        sSingleNum = Hex(TagValue(i - 1))
                        If Len(sSingleNum) = 1 Then sSingleNum = "0" & sSingleNum
                        sNumArray = sNumArray & sSingleNum
                    Next

                    TagParseToString = sNumArray
                Case Else
                    TagParseToString = Trim(Str(nTagLength)) & " Byte"
            End Select
        Else
            TagParseToString = Trim(Str(nTagLength)) & " Byte"
        End If

    End Function

    ''' <summary>
    ''' Reports the number of IPTC records cached in the image's descriptor. The status is OK even
    ''' when the handle is unknown, and in that case nIPTCCount is left as the caller passed it. The
    ''' plug-in check comes first, so without it nothing is read.
    ''' </summary>
    Public Function IPTCCount(ByVal nImage As Integer, ByRef nIPTCCount As Integer) As GdPictureStatus
        If EnableGdImgPlug() = True Then
            Dim nIDX As Integer
            IPTCCount = GdPictureStatus.OK

            nIDX = GetImageIDX(nImage, False)
            If nIDX <> -1 Then
                nIPTCCount = m_arGdPictureBitmap(nIDX).IPTCcount
            End If
        Else
            IPTCCount = GdPictureStatus.GdimgplugDllRequired
        End If
    End Function

    ''' <summary>
    ''' nTagNo is 1-based, so record 1 is IPTC(0). Numbers outside 1..IPTCcount, or an unknown
    ''' handle, leave sValue unchanged and return PropertyNotFound. The text is built by the same
    ''' TagParseToString used for image tags.
    ''' </summary>
    Public Function IPTCGetValueString(ByVal nImage As Integer, ByVal nTagNo As Integer, ByRef sValue As String) As GdPictureStatus

        If EnableGdImgPlug() = True Then
            Dim nIDX As Integer
            Dim TagCount As Integer

            IPTCGetValueString = GdPictureStatus.PropertyNotFound

            nIDX = GetImageIDX(nImage, False)
            If nIDX <> -1 Then

                TagCount = m_arGdPictureBitmap(nIDX).IPTCcount

                If nTagNo <= TagCount And nTagNo > 0 Then
                    IPTCGetValueString = GdPictureStatus.OK

                    sValue = TagParseToString(m_arGdPictureBitmap(nIDX).IPTC(nTagNo - 1).ID,
                        m_arGdPictureBitmap(nIDX).IPTC(nTagNo - 1).type, m_arGdPictureBitmap(nIDX).IPTC(nTagNo - 1).Length,
                        m_arGdPictureBitmap(nIDX).IPTC(nTagNo - 1).Count, m_arGdPictureBitmap(nIDX).IPTC(nTagNo - 1).ValueB)
                End If
            End If
        Else
            IPTCGetValueString = GdPictureStatus.GdimgplugDllRequired
        End If

    End Function

    ''' <summary>
    ''' Copies a record's bytes into a newly sized arValue of exactly Length bytes. A zero-length
    ''' record keeps PropertyNotFound and leaves arValue untouched, so callers must check the status
    ''' before using the array.
    ''' </summary>
    Public Function IPTCGetValueBytes(ByVal nImage As Integer, ByVal nTagNo As Integer, ByRef arValue As Byte()) As GdPictureStatus

        If EnableGdImgPlug() = True Then
            Dim nIDX As Integer
            Dim TagCount As Integer
            Dim i As Integer

            IPTCGetValueBytes = GdPictureStatus.PropertyNotFound

            nIDX = GetImageIDX(nImage, False)
            If nIDX <> -1 Then

                TagCount = m_arGdPictureBitmap(nIDX).IPTCcount

                If nTagNo <= TagCount And nTagNo > 0 Then

                    If m_arGdPictureBitmap(nIDX).IPTC(nTagNo - 1).Length > 0 Then

                        ReDim arValue(m_arGdPictureBitmap(nIDX).IPTC(nTagNo - 1).Length - 1)

                        For i = 0 To m_arGdPictureBitmap(nIDX).IPTC(nTagNo - 1).Length - 1
                            arValue(i) = m_arGdPictureBitmap(nIDX).IPTC(nTagNo - 1).ValueB(i)
                        Next
                        IPTCGetValueBytes = GdPictureStatus.OK
                    End If
                End If
            End If
        Else
            IPTCGetValueBytes = GdPictureStatus.GdimgplugDllRequired
        End If
    End Function

    ''' <summary>
    ''' Same 1-based lookup and status rules as IPTCGetValueString, returning the record's ID cast
    ''' to IPTCTags.
    ''' </summary>
    Public Function IPTCGetID(ByVal nImage As Integer, ByVal nTagNo As Integer, ByRef nID As IPTCTags) As GdPictureStatus

        If EnableGdImgPlug() = True Then
            Dim nIDX As Integer
            Dim TagCount As Integer

            IPTCGetID = GdPictureStatus.PropertyNotFound

            nIDX = GetImageIDX(nImage, False)
            If nIDX <> -1 Then
                TagCount = m_arGdPictureBitmap(nIDX).IPTCcount

                If nTagNo <= TagCount And nTagNo > 0 Then
                    IPTCGetID = GdPictureStatus.OK
                    nID = CType(m_arGdPictureBitmap(nIDX).IPTC(nTagNo - 1).ID, IPTCTags)
                End If
            End If
        Else
            IPTCGetID = GdPictureStatus.GdimgplugDllRequired
        End If
    End Function

    ''' <summary>
    ''' Same 1-based lookup and status rules, returning the record's raw type code.
    ''' </summary>
    Public Function IPTCGetType(ByVal nImage As Integer, ByVal nTagNo As Integer, ByRef nType As Integer) As GdPictureStatus

        If EnableGdImgPlug() = True Then
            Dim nIDX As Integer
            Dim TagCount As Integer

            IPTCGetType = GdPictureStatus.PropertyNotFound

            nIDX = GetImageIDX(nImage, False)
            If nIDX <> -1 Then
                TagCount = m_arGdPictureBitmap(nIDX).IPTCcount

                If nTagNo <= TagCount And nTagNo > 0 Then
                    IPTCGetType = GdPictureStatus.OK
                    nType = m_arGdPictureBitmap(nIDX).IPTC(nTagNo - 1).type
                End If
            End If
        Else
            IPTCGetType = GdPictureStatus.GdimgplugDllRequired
        End If
    End Function

    ''' <summary>
    ''' Same 1-based lookup and status rules, returning the record's byte length.
    ''' </summary>
    Public Function IPTCGetLength(ByVal nImage As Integer, ByVal nTagNo As Integer, ByRef nLength As Integer) As GdPictureStatus

        If EnableGdImgPlug() = True Then
            Dim nIDX As Integer
            Dim TagCount As Integer

            IPTCGetLength = GdPictureStatus.PropertyNotFound

            nIDX = GetImageIDX(nImage, False)
            If nIDX <> -1 Then

                TagCount = m_arGdPictureBitmap(nIDX).IPTCcount

                If nTagNo <= TagCount And nTagNo > 0 Then
                    IPTCGetLength = GdPictureStatus.OK
                    nLength = m_arGdPictureBitmap(nIDX).IPTC(nTagNo - 1).Length
                End If
            End If
        Else
            IPTCGetLength = GdPictureStatus.GdimgplugDllRequired
        End If
    End Function

    ''' <summary>
    ''' Formats the nTagNo-th property item of an image as text. The number is checked only against
    ''' the upper bound from TagsCount, and it is passed unchanged to PropertyItem, which the
    ''' cloning loops below call with 1-based numbers. An unknown handle or a number beyond the
    ''' count gives "".
    ''' </summary>
    Public Function TagGetValueString(ByVal nImage As Integer, ByVal nTagNo As Integer) As String
        Dim TagValue(0) As Byte
        Dim tagCount As Integer
        Dim PropertyItem As cGDIPPropertyItem

        Dim nIDX As Integer
        nIDX = GetImageIDX(nImage, False)

        If nIDX <> -1 Then
            TagGetValueString = ""
            TagsCount(nImage, tagCount)
            If tagCount >= nTagNo Then
                PropertyItem = modMain.PropertyItem(nImage, nTagNo, tagCount)
                ' GetDataB fills TagValue with the item's bytes, and those bytes are what gets
                ' parsed.
                PropertyItem.GetDataB(TagValue)
                TagGetValueString = modMain.TagParseToString(PropertyItem.ID, PropertyItem.ItemType, PropertyItem.Length, PropertyItem.ValueCount, TagValue)
            Else
                TagGetValueString = ""
            End If
        Else
            TagGetValueString = ""
        End If

        TagValue = Nothing
    End Function

#End Region

#Region "ImageHandling/ImageEffects subs"

    ''' <summary>
    ''' Makes an independent copy of an image. Its pixels are read into a new buffer in the source's
    ''' own pixel format, and a bitmap is built over that buffer. Palette, resolution and every
    ''' property item are then carried over. If ForcePhotometric0 is set and the image has a
    ''' two-entry palette ordered white then black, the copy's pixels are inverted and the entries
    ''' swapped, so index 0 ends up black. Returns InvalidParameter for an unknown handle and
    ''' GenericError for a zero width or height.
    ''' </summary>
    Public Function CreateClonedGdPictureImageI(ByVal ImageID As Integer, ByRef NewImage As Integer, ByVal ForcePhotometric0 As Boolean) As GdPictureStatus

        Dim hResult As GdPictureStatus = GdPictureStatus.InvalidParameter

        If GetImageIDX(ImageID, False) <> -1 Then

            Dim bmpData As BitmapData
            Dim nResolutionX As Single
            Dim nResolutionY As Single

            Dim nHeigth As Integer
            Dim nWidth As Integer

            Dim nPropertyItemCount As Integer
            Dim nPixelFormat As PixelFormat

            Dim ColorPalette As New ColorPalette
            Dim lRect As RECT

            GetHeight(ImageID, nHeigth)
            GetWidth(ImageID, nWidth)
            GetVerticalResolution(ImageID, nResolutionY)
            GetHorizontalResolution(ImageID, nResolutionX)
            nPropertyItemCount = PropertyCount(ImageID)

            GetImagePixelFormat(ImageID, nPixelFormat)

            If nWidth > 0 And nHeigth > 0 Then
                ' Rows are padded to 32-bit boundaries, so the buffer holds stride * height bytes.
                ' For 24 bpp and width 5 that is (15 + 3) And -4 = 16 bytes per row.
                bmpData.stride = GetStrideNext32(nWidth, GetPixelFormatBitDepth(nPixelFormat))
                hResult = AllocateWithGdip(bmpData.scan0, bmpData.stride * nHeigth)
                If hResult = GdPictureStatus.OK Then

                    If IsPixelFormatIndexed(nPixelFormat) Then
                        ' The palette is read before locking because the raw buffer carries only
                        ' indices. It is applied to the new image after it exists.
                        GetImagePalette(ImageID, ColorPalette)
                    End If
                    bmpData.Height = nHeigth
                    bmpData.Width = nWidth
                    bmpData.PixelFormat = nPixelFormat
                    lRect.Top = 0
                    lRect.LeftRect = 0
                    lRect.RightRect = nWidth
                    lRect.Bottom = nHeigth

                    ' UserInputBuffer makes the lock write the pixels into the buffer just
                    ' allocated, instead of exposing the source's memory. That is why the source
                    ' can be unlocked at once while the buffer keeps its contents.
                    hResult = BitmapLockBits(ImageID, lRect, ImageLockMode.ReadOnly Or ImageLockMode.UserInputBuffer, nPixelFormat, bmpData, False)

                    If hResult = GdPictureStatus.OK Then
                        BitmapUnlockBits(ImageID, bmpData)
                        ' The new bitmap is built over the same scan0 buffer. On success that
                        ' buffer is not freed here.
                        hResult = CreateBitmapFromScan0(nWidth, nHeigth, bmpData.stride, nPixelFormat, bmpData.scan0, NewImage, True, True)
                    End If
                End If

                If hResult = GdPictureStatus.OK Then
                    If IsPixelFormatIndexed(nPixelFormat) Then
                        ' The inversion only runs for exactly two entries with white at index 0
                        ' and black at index 1. Other palettes are copied unchanged.
                        If ColorPalette.Count = 2 And ForcePhotometric0 = True Then
                            If ColorPalette.Entries(0) = Color.White.ToArgb And ColorPalette.Entries(1) = Color.Black.ToArgb Then
                                Dim mFilters As cFilters
                                Dim Matrix3x3 As New Matrix3x3xFilter
                                Dim apValue As Double

                                mFilters = New cFilters
                                mFilters.CheckLicense = False
                                ' The filter runs on the new image, never the source, and the
                                ' license check is turned off for this internal call.
                                mFilters.ApplyFilter(cFilters.GdPictureFilter.Invert, NewImage, 0.0, lRect, Matrix3x3, 0.0F, 0.5F, 1.0F, 0.0, 0.0, 0.0, apValue)

                                ColorPalette.Entries(0) = Color.Black.ToArgb
                                ColorPalette.Entries(1) = Color.White.ToArgb
                            End If
                        End If
                        SetImagePalette(NewImage, ColorPalette)
                    End If

                    ' The resolution is copied only when both axes are positive, so an image with
                    ' no stored DPI keeps the new bitmap's default.
                    If nResolutionX > 0 And nResolutionY > 0 Then
                        SetResolution(NewImage, nResolutionX, nResolutionY, True)
                    End If

                    If nPropertyItemCount > 0 Then
                        Dim i As Integer
                        Dim ClonePropertyItem As cGDIPPropertyItem

                        ' Property numbers passed to PropertyItem start at 1, hence i + 1. Each
                        ' item's data is handed over by pointer, so the source image must still
                        ' exist during this loop.
                        For i = 0 To nPropertyItemCount - 1
                            ClonePropertyItem = PropertyItem(ImageID, i + 1, nPropertyItemCount)
                            TagsSetValueRef(NewImage, CType(ClonePropertyItem.ID, Tags), CType(ClonePropertyItem.ItemType, TagType), ClonePropertyItem.Length, New IntPtr(ClonePropertyItem.DataPtr), False)
                        Next
                    End If
                Else
                    ' On any failure after allocation, the buffer is released here so it does not
                    ' leak.
                    If bmpData.scan0 <> Nothing Then
                        GdipFree(bmpData.scan0)
                    End If
                End If
            Else
                hResult = GdPictureStatus.GenericError
            End If
        Else
            hResult = GdPictureStatus.InvalidParameter
        End If

        CreateClonedGdPictureImageI = hResult
    End Function

    ''' <summary>
    ''' Converts an image to nPixelFormat using the same buffer-and-lock path as the cloning
    ''' routine. Here the lock is asked for the target format, so the pixels land in the buffer
    ''' already converted, and stride and buffer size come from the target bit depth. With
    ''' bKeepImageSource, the source stays and the new handle goes to nNewImage; otherwise
    ''' UpdateGdPictureImage puts the new bitmap in place of nImage.
    ''' </summary>
    Public Function ConvertPixelFormat(ByVal nImage As Integer, ByVal nPixelFormat As PixelFormat, Optional ByVal bKeepImageSource As Boolean = False, Optional ByRef nNewImage As Integer = 0, Optional ByVal CheckLicenseImaging As Boolean = True) As GdPictureStatus
        Dim hResult As GdPictureStatus
        Dim bmpData As BitmapData

        Dim nResolutionX As Single
        Dim nResolutionY As Single

        Dim nHeigth As Integer
        Dim nWidth As Integer
        Dim nBitDepth As Integer
        Dim lNewImage As Integer

        If GetImageIDX(nImage, False) <> -1 Then

            GetHeight(nImage, nHeigth)
            GetWidth(nImage, nWidth)
            GetVerticalResolution(nImage, nResolutionY)
            GetHorizontalResolution(nImage, nResolutionX)
            ' nBitDepth holds the source's property-item count here. It drives the property copy
            ' loop below.
            nBitDepth = PropertyCount(nImage)

            If nWidth > 0 And nHeigth > 0 Then

                bmpData.stride = GetStrideNext32(nWidth, GetPixelFormatBitDepth(nPixelFormat))
                hResult = AllocateWithGdip(bmpData.scan0, bmpData.stride * nHeigth)
                If hResult = GdPictureStatus.OK Then

                    bmpData.Height = nHeigth
                    bmpData.Width = nWidth
                    bmpData.PixelFormat = nPixelFormat

                    Dim lRect As RECT
                    lRect.Top = 0
                    lRect.LeftRect = 0
                    lRect.RightRect = nWidth
                    lRect.Bottom = nHeigth

                    ' CheckLicenseImaging is passed straight to the lock, unlike the cloning
                    ' routine, which always passes False.
                    hResult = BitmapLockBits(nImage, lRect, ImageLockMode.ReadOnly Or ImageLockMode.UserInputBuffer, nPixelFormat, bmpData, CheckLicenseImaging)
                    If hResult = GdPictureStatus.OK Then

                        BitmapUnlockBits(nImage, bmpData)
                        hResult = CreateBitmapFromScan0(nWidth, nHeigth, bmpData.stride, nPixelFormat, bmpData.scan0, lNewImage, True, True)
                    End If
                End If

                If hResult = GdPictureStatus.OK Then

                    If nResolutionX > 0 And nResolutionY > 0 Then
                        SetResolution(lNewImage, nResolutionX, nResolutionY, True)
                    End If

                    If nBitDepth > 0 Then
                        Dim j As Integer
                        Dim PropertyItem As cGDIPPropertyItem

                        For j = 0 To nBitDepth - 1
                            PropertyItem = modMain.PropertyItem(nImage, j + 1, nBitDepth)
                            TagsSetValueRef(lNewImage, CType(PropertyItem.ID, Tags), CType(PropertyItem.ItemType, TagType), PropertyItem.Length, New IntPtr(PropertyItem.DataPtr), False)
                        Next
                    End If

                    If bKeepImageSource Then
                        nNewImage = lNewImage
                    Else
                        ' Without bKeepImageSource, the caller's handle nImage stays valid and now
                        ' refers to the converted pixels.
                        Call UpdateGdPictureImage(nImage, lNewImage)
                    End If
                Else
                    If bmpData.scan0 <> Nothing Then
                        GdipFree(bmpData.scan0)
                    End If
                End If
            Else
                hResult = GdPictureStatus.GenericError
            End If
        Else
            hResult = GdPictureStatus.InvalidParameter
        End If

        ConvertPixelFormat = hResult
    End Function

    ''' <summary>
    ''' Thin wrappers that give out the image's underlying GDI+ handle or Bitmap object.
    ''' </summary>
    Public Function GetGdiplusImage(ByVal nImage As Integer) As IntPtr
        GetGdiplusImage = GetGdipImageFromTorreZoImage(nImage)
    End Function

    Public Function GetGdiplusBitmap(ByVal nImage As Integer) As Bitmap
        GetGdiplusBitmap = modMain.GetBitmapFromTorreZoImage(nImage)

    End Function

    ''' <summary>
    ''' Finds the stride by locking the whole image in its own pixel format and reading the stride
    ''' the lock reports. The lock is released straight away. nStride is set only when the lock
    ''' succeeds.
    ''' </summary>
    Public Function GetImageStride(ByVal nImage As Integer, ByRef nStride As Integer) As GdPictureStatus
        Dim bmpData As BitmapData
        Dim ipf As PixelFormat

        ipf = modMain.GetImagePixelFormat2(nImage)

        Dim hResult As GdPictureStatus

        Dim lRect As RECT
        ' The rectangle's top and left stay at zero from the default structure, so it covers the
        ' full image.
        GetHeight(nImage, lRect.Bottom)
        GetWidth(nImage, lRect.RightRect)

        hResult = BitmapLockBits(nImage, lRect, ImageLockMode.ReadOnly, ipf,
                                         bmpData, True)
        If hResult = GdPictureStatus.OK Then
            BitmapUnlockBits(nImage, bmpData)
            nStride = bmpData.stride
        End If
        Return hResult
    End Function

    Public Function GetScan0(ByVal nImage As Integer, ByRef nScan0 As IntPtr) As GdPictureStatus

        Dim bmpData As BitmapData
        Dim ipf As PixelFormat

        ipf = modMain.GetImagePixelFormat2(nImage)
        ' libgdiplus: a 24 bpp or ARGB lock gives a copy freed at unlock, so the pointer is a kept buffer.
        If Gdiplus.GdiplusScan0Shadow.NeedsShadow(ipf) Then
            nScan0 = Gdiplus.GdiplusScan0Shadow.Scan0Of(GetGdipImageFromTorreZoImage(nImage))
            Return If(nScan0 = IntPtr.Zero, GdPictureStatus.GenericError, GdPictureStatus.OK)
        End If

        ' For other formats, the pointer is read from a read-only lock of the full image before it
        ' is released.
        Dim hResult As GdPictureStatus
        Dim lRect As RECT
        GetHeight(nImage, lRect.Bottom)
        GetWidth(nImage, lRect.RightRect)
        hResult = BitmapLockBits(nImage, lRect, ImageLockMode.ReadOnly, ipf,
                                            bmpData, False)
        If hResult = GdPictureStatus.OK Then
            nScan0 = bmpData.scan0
            BitmapUnlockBits(nImage, bmpData)
        End If
        Return hResult
    End Function

    ''' <summary>
    ''' Loads a file, saves it as JPEG with a single Transformation encoder parameter, then disposes
    ''' the loaded image. nTransformation is passed as a GDI+ EncoderValue code. If loading fails,
    ''' the loader's status is returned unchanged. If loading succeeds but no descriptor is found,
    ''' the result is InvalidParameter.
    ''' </summary>
    Public Function TransformJPEG(ByVal sImagePath As String, ByVal sOutputImagePath As String, ByVal nTransformation As Integer) As GdPictureStatus

        Dim hResult As GdPictureStatus = GdPictureStatus.OK
        Dim lImage As Integer
        Dim apEncoderParameters As System.Drawing.Imaging.EncoderParameters
        apEncoderParameters = New System.Drawing.Imaging.EncoderParameters(1)


        Dim nIDX As Integer

        hResult = LoadFromFileGdiPlusCodec(sImagePath, lImage, False, False, False)
        nIDX = GetImageIDX(lImage, False)
        ' The Or lets a failed load through so that its own status is returned; the inner test
        ' keeps the save from running in that case.
        If nIDX <> -1 Or hResult <> GdPictureStatus.OK Then

            If hResult = GdPictureStatus.OK Then

                apEncoderParameters.Param(0) = New System.Drawing.Imaging.EncoderParameter(
                        System.Drawing.Imaging.Encoder.Transformation, CType(nTransformation, Long))

                hResult = modMain.SaveImageToFile(lImage, sOutputImagePath, "image/jpeg", apEncoderParameters)
                DisposeImage(lImage)
            End If
        Else
            hResult = GdPictureStatus.InvalidParameter
        End If
        TransformJPEG = hResult

    End Function


    ''' <summary>
    ''' Returns the row size in bytes, rounded up to a multiple of four. -Int(-x) is a ceiling, so
    ''' at 1 bpp width 33 needs ceil(33/32) = 2 words, which is 8 bytes. A non-positive width or
    ''' depth, or a depth not listed, returns 0.
    ''' </summary>
    Public Function GetStrideNext32(ByVal nWidth As Integer, ByVal nBitDepth As Integer) As Integer

        If nBitDepth > 0 And nWidth > 0 Then
            Select Case nBitDepth
                Case 1
                    GetStrideNext32 = CInt(-Int(-(nWidth / 32))) * 4
                Case 4
                    ' 8 pixels fill one 4-byte word, so width 10 needs 2 words, which is 8 bytes.
                    GetStrideNext32 = CInt(-Int(-(nWidth / 8))) * 4
                ' This works out to ceil(w/4)*4; width 10 gives 10 + (12 - 10) = 12.
                Case 8
                    GetStrideNext32 = CInt((nWidth + ((-Int(-(nWidth / 4))) * 4 - (nWidth))))
                Case 16
                    GetStrideNext32 = (2 * nWidth + 2) And -3
                ' Adding 3 and clearing the low two bits rounds up to a multiple of four; width 5
                ' gives 18 And -4 = 16, which holds the 15 pixel bytes.
                Case 24
                    GetStrideNext32 = (3 * nWidth + 3) And -4
                Case 32
                    GetStrideNext32 = 4 * nWidth
                Case 48
                    ' 6w is rounded to a multiple of 4, so width 3 gives 21 And -4 = 20, which
                    ' holds the 18 bytes.
                    GetStrideNext32 = (6 * nWidth + 3) And -4
                Case 64
                    GetStrideNext32 = 8 * nWidth
            End Select


        End If

    End Function

    ''' <summary>
    ''' Returns the unpadded row size in bytes, the least needed to hold one row: 1 bpp width 10
    ''' gives ceil(10/8) = 2, and 4 bpp width 5 gives 3. A non-positive width or depth, or an
    ''' unlisted depth, returns 0.
    ''' </summary>
    Public Function GetStrideSmaller(ByVal nWidth As Integer, ByVal nBitDepth As Integer) As Integer
        If nBitDepth > 0 And nWidth > 0 Then
            Select Case nBitDepth
                Case 1
                    GetStrideSmaller = -Int(-(nWidth / 8))
                Case 4
                    GetStrideSmaller = -Int(-(nWidth / 2))
                Case 8
                    GetStrideSmaller = nWidth
                Case 16
                    GetStrideSmaller = nWidth * 2
                Case 24
                    GetStrideSmaller = 3 * nWidth
                Case 32
                    GetStrideSmaller = 4 * nWidth
                Case 48
                    GetStrideSmaller = 6 * nWidth
                Case 64
                    GetStrideSmaller = 8 * nWidth
            End Select
        End If
    End Function

#End Region

#Region "Legacy Use subs"

    ''' <summary>
    ''' Trims the key and compares it with each entry of arKey, returning True at the first match.
    ''' </summary>
    Public Function IsBlackListed(ByVal sLicenseKey As String) As Boolean
        Dim arKey(0) As String
        Dim i As Integer

        IsBlackListed = False

        sLicenseKey = Trim(sLicenseKey)
        For i = 0 To UBound(arKey)
            If sLicenseKey = arKey(i) Then
                IsBlackListed = True
                Exit Function
            End If
        Next
    End Function

#End Region

#Region "private functions"

    ''' <summary>
    ''' Thin wrapper that builds a Color from separate alpha, red, green and blue bytes.
    ''' </summary>
    Friend Function ARGB(nAlpha As Byte, nRed As Byte, nGreen As Byte, nBlue As Byte) As Color
        ARGB = Color.FromArgb(nAlpha, nRed, nGreen, nBlue)

    End Function

    ''' <summary>
    ''' Reserves the next descriptor slot and returns its index. When every slot is used, the array
    ''' grows by 20% plus 100, so 0 becomes 100 and 100 becomes 220; ReDim Preserve keeps the
    ''' existing entries. The static lock object makes concurrent callers take slots one at a time,
    ''' so no two get the same index.
    ''' </summary>
    Private Function GetFreeDescriptorIDX() As Integer

        Static lockValue As New Object
        SyncLock lockValue
            Dim GetFreeDescriptorIDX_Ret As Integer = -1
            If m_GdPictureBitmapDescriptorUsed = m_GdPictureBitmapDescriptorLength Then
                m_GdPictureBitmapDescriptorLength = m_GdPictureBitmapDescriptorLength + CInt(m_GdPictureBitmapDescriptorLength * CDbl(0.2)) + 100
                ReDim Preserve m_arGdPictureBitmap(m_GdPictureBitmapDescriptorLength - 1)
            End If
            m_GdPictureBitmapDescriptorUsed = m_GdPictureBitmapDescriptorUsed + 1
            GetFreeDescriptorIDX_Ret = m_GdPictureBitmapDescriptorUsed - 1
            GetFreeDescriptorIDX = GetFreeDescriptorIDX_Ret
        End SyncLock

    End Function

    ''' <summary>
    ''' Fills a new descriptor slot for a GDI+ image and returns the slot index. The handle given
    ''' back through nGdPictureBitmap is index + 1, so the first slot gives handle 1. The path is
    ''' stored only when it is non-empty. The descriptor details are filled only when a non-null
    ''' GDI+ pointer was given.
    ''' </summary>
    Private Function CreateGdPictureBitmap(ByRef nGdPictureBitmap As Integer, ByVal nGdiPlusBitmap As IntPtr, ByVal ImageFormat As DocumentFormat, ByVal sFilePath As String, ByVal nPixelSource As PixelSource) As Integer

        Dim nCreateGdPictureBitmap As Integer
        nCreateGdPictureBitmap = GetFreeDescriptorIDX()

        If nCreateGdPictureBitmap <> -1 Then
            With m_arGdPictureBitmap(nCreateGdPictureBitmap)
                nGdPictureBitmap = nCreateGdPictureBitmap + 1
                .BitmapHandle = nGdPictureBitmap

                If Len(sFilePath) > 0 Then .FileSource = sFilePath
                .ImageFormat = ImageFormat
                .GdiPlusFlatImage = nGdiPlusBitmap
                .PixelSource = nPixelSource
                If nGdiPlusBitmap <> Nothing Then FillGdPictureImageDescriptor(nGdPictureBitmap)

            End With
        End If
        CreateGdPictureBitmap = nCreateGdPictureBitmap
    End Function

    ''' <summary>
    ''' Validates the image, then wraps its flat GDI+ pointer as a Bitmap and stores that. The
    ''' format is derived only if it is still unknown, so a format set by the caller is kept. Bits
    ''' per pixel are always recomputed.
    ''' </summary>
    Private Sub FillGdPictureImageDescriptor(ByVal nImage As Integer)
        Dim LI As Integer
        LI = GetImageIDX(nImage, False)

        Call ImageForceValidation(nImage)
        m_arGdPictureBitmap(LI).GdiPlusBitmap = GetBitmap(m_arGdPictureBitmap(LI).GdiPlusFlatImage)

        If m_arGdPictureBitmap(LI).ImageFormat = DocumentFormat.DocumentFormatUNKNOWN Then
            m_arGdPictureBitmap(LI).ImageFormat = GetGdipImageFormat2(nImage)
        End If

        m_arGdPictureBitmap(LI).bpp = GetIntPixelFormat3(nImage)
    End Sub

    ''' <summary>
    ''' For a multi-page TIFF or GIF, a read-only container backed by a file reports FileSource.
    ''' Otherwise the answer comes recursively from the selected page's handle, and UnknownSource is
    ''' returned when no page is selected. An unknown handle falls through and returns the enum's
    ''' zero value.
    ''' </summary>
    Private Function GetPixelSource(ByVal nImage As Integer) As PixelSource
        Dim LI As Integer
        LI = GetImageIDX(nImage, False)

        If LI <> -1 Then
            If m_arGdPictureBitmap(LI).IsMultiBitmapTiff Or m_arGdPictureBitmap(LI).IsMultiBitmapGif Then
                If (m_arGdPictureBitmap(LI).MultiBitmap.IsReadOnly And m_arGdPictureBitmap(LI).PixelSource = PixelSource.FileSource) Then
                    Return PixelSource.FileSource
                ElseIf m_arGdPictureBitmap(LI).MultiBitmap.IdxSelectedBitmap >= 0 Then
                    Return GetPixelSource(m_arGdPictureBitmap(LI).MultiBitmap.BitmapHandle(m_arGdPictureBitmap(LI).MultiBitmap.IdxSelectedBitmap))
                Else
                    Return PixelSource.UnknownSource
                End If

            Else
                Return m_arGdPictureBitmap(LI).PixelSource
            End If
        End If
    End Function

    ''' <summary>
    ''' Mirrors GetPixelSource. For a multi-page container, the value is written to the selected
    ''' page, and nothing changes when no page is selected.
    ''' </summary>
    Private Sub UpdatePixelSource(ByVal nImage As Integer, ByVal PixelSource As PixelSource)
        Dim LI As Integer
        LI = GetImageIDX(nImage, False)

        If LI <> -1 Then
            If m_arGdPictureBitmap(LI).IsMultiBitmapTiff Or m_arGdPictureBitmap(LI).IsMultiBitmapGif Then
                If m_arGdPictureBitmap(LI).MultiBitmap.IdxSelectedBitmap >= 0 Then
                    UpdatePixelSource(m_arGdPictureBitmap(LI).MultiBitmap.BitmapHandle(m_arGdPictureBitmap(LI).MultiBitmap.IdxSelectedBitmap), PixelSource)
                End If
            Else
                m_arGdPictureBitmap(LI).PixelSource = PixelSource
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies each plug-in tag onto the image, converting the 16-bit ID to unsigned first. Tags
    ''' &amp;H11A and &amp;H11B also set the X and Y resolution outputs when they hold exactly one
    ''' rational of 8 bytes. That rational is read as two Int32 values, so 300 over 1 gives 300.
    ''' Zero or negative parts leave the output unchanged.
    ''' </summary>
    Private Sub ApplyGdImgPlugTags(ByVal nImage As Integer, ByRef Tag() As modgdimgplug.FITAG, ByRef nXRes As Single, ByRef nYres As Single)
        Dim i As Integer
        Dim nTagGDIP As Tags

        Dim lSource As IntPtr
        Dim TagValue(1) As Integer
        For i = 0 To UBound(Tag)
            nTagGDIP = CType(ShortToUshort(Tag(i).ID), Tags)

            TagsSetValueRef(nImage, nTagGDIP, CType(Tag(i).type, TagType),
                         Tag(i).Length, New System.IntPtr(Tag(i).value), False)

            If (Tag(i).ID = &H11B Or Tag(i).ID = &H11A) Then
                If Tag(i).Length = 8 And Tag(i).type = 5 And Tag(i).Count = 1 Then

                    lSource = New System.IntPtr(Tag(i).value)
                    Marshal.Copy(lSource, TagValue, 0, 2)


                    If TagValue(1) > 0 And TagValue(0) > 0 Then
                        If Tag(i).ID = (&H11A) Then
                            nXRes = CType(TagValue(0), Single) / CType(TagValue(1), Single)

                        Else
                            nYres = CType(TagValue(0), Single) / CType(TagValue(1), Single)
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Loads a file through GDI+, with ICM color handling when bICM is set. A TIFF or GIF with more
    ''' than one page or frame is wrapped as an editable multi-page image using the matching
    ''' read-only flag, and the status then comes from that wrapping. Single-page files and other
    ''' formats return the loaded bitmap's handle directly. If loading fails, the format stays at
    ''' its default, so the bitmap variable is still passed back with the failed status.
    ''' </summary>
    Private Function LoadFromFileGdiPlusCodec(ByVal sImagePath As String, ByRef nImage As Integer, ByVal bICM As Boolean, ByVal bOpenMultipageTiffAsReadOnly As Boolean, ByVal bOpenMultipageGifAsReadOnly As Boolean) As GdPictureStatus

        Dim nContentFormat As DocumentFormat

        Dim lBitmap As Integer
        Dim lPageCount As Integer

        Dim bPageReadOnly As Boolean

        If bICM = False Then
            LoadFromFileGdiPlusCodec = CreateBitmapFromFile(sImagePath, lBitmap)
        Else
            LoadFromFileGdiPlusCodec = CreateBitmapFromFileICM(sImagePath, lBitmap)
        End If

        If LoadFromFileGdiPlusCodec = GdPictureStatus.OK Then
            nContentFormat = GetGdipImageFormat2(lBitmap)
        End If

        If nContentFormat = DocumentFormat.DocumentFormatTIFF Or nContentFormat = DocumentFormat.DocumentFormatGIF Then
            Select Case nContentFormat
                Case DocumentFormat.DocumentFormatTIFF
                    TiffGetPageCountGdip(lBitmap, lPageCount)
                    bPageReadOnly = bOpenMultipageTiffAsReadOnly
                Case DocumentFormat.DocumentFormatGIF
                    GifGetFrameCountGdip(lBitmap, lPageCount)
                    bPageReadOnly = bOpenMultipageGifAsReadOnly
            End Select

            ' A single-page TIFF or GIF is treated like any other image, with no multi-page
            ' wrapper.
            If lPageCount > 1 Then

                LoadFromFileGdiPlusCodec = CreateEditableMultiPageFromGDIPImage(bPageReadOnly, nImage, lBitmap, nContentFormat, lPageCount, sImagePath)
            Else
                nImage = lBitmap
            End If
        Else
            nImage = lBitmap
        End If
    End Function

#End Region

End Module
