' Reads and writes metadata on images held by oImgManager: GDI+ property items (EXIF-style tags
' and XMP), IPTC records already stored on the image descriptor, and the selected page and
' attached output handle of multi-page JBIG2 images. The TagSet* writers turn a text value into a
' typed native buffer, wrap it in a PropertyItem and pass it to SetPropertyItem, releasing the
' buffer as soon as that call returns. The bFromUser flag travels with every write and removal;
' RemovePropertyItem uses it to decide whether to mark the image as edited. Readers fetch property
' items by 1-based position through PropertyItem and render them with TagParseToString, which also
' formats IPTC values. For multi-frame GIF, JBIG2 and TIFF images, XMP is also kept in a per-frame
' cache on the descriptor, and the XMP getter reads that cache before the property items.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Imports TorsaLio.Gdiplus
Imports TorsaLio.WinApiInvokes
Imports TorsaLio.GdImgPlugImports
Imports TorsaLio.LibRaw
Imports TorsaLio.JXRImports
Imports TorsaLio.XpsImports

Namespace Globals
Partial Friend Module GdPictureBitmapManager

#Region "Multi-Bitmap Management (JB2 selection functions)"

    ''' <summary>
    ''' Delegates page selection to the shared multi-bitmap selector, passing "JBIG2" as the format
    ''' name.
    ''' </summary>
    Friend Function JB2SelectPage(ByVal ImageID As Integer, ByVal nPage As Integer) As GdPictureStatus
        Return SelectBitmapInMultiBitmap(ImageID, nPage, "JBIG2")
    End Function

    ''' <summary>
    ''' Returns 0 when the image ID is unknown and -1 when the image exists but is not a multi-page
    ''' JBIG2. Callers therefore cannot tell an unknown image from a real selection of page 0.
    ''' </summary>
    Friend Function JB2GetSelectedPage(ByVal ImageID As Integer) As Integer
        Dim JB2image As GdPictureBitmapDescriptor
        Dim iSelectedIndex As Integer = -1
        JB2image = oImgManager.GetGdPictureImage(ImageID, False)
        If JB2image Is Nothing Then Return 0
        ' The index comes straight from the multi-bitmap state, so it is whatever base
        ' SelectBitmapInMultiBitmap stores.
        If JB2image.IsMultiBitmapJB2 Then iSelectedIndex = JB2image.MultiBitmap.IdxSelectedBitmap
        Return iSelectedIndex
    End Function

    ''' <summary>
    ''' Stores the native handle on the image descriptor so it can be read back later with
    ''' JB2GetAttachedMultiPageImgOutput. An unknown image ID is ignored silently, and no status is
    ''' reported.
    ''' </summary>
    Friend Sub JB2AttachMultiPageImgOutput(ByVal ImageID As Integer, ByVal img As IntPtr)
        Dim pImage As GdPictureBitmapDescriptor
        pImage = oImgManager.GetGdPictureImage(ImageID, False)
        If pImage Is Nothing Then Exit Sub
        pImage.MultiJB2Output = img
    End Sub

    ''' <summary>
    ''' Returns IntPtr.Zero when the image ID is unknown; otherwise it returns the stored handle
    ''' unchanged.
    ''' </summary>
    Friend Function JB2GetAttachedMultiPageImgOutput(ByVal ImageID As Integer) As System.IntPtr
        Dim pImage As GdPictureBitmapDescriptor
        pImage = oImgManager.GetGdPictureImage(ImageID, False)
        If pImage Is Nothing Then Return IntPtr.Zero
        Return pImage.MultiJB2Output
    End Function

#End Region

    ''' <summary>
    ''' The GDI+ status is cast directly to GdPictureStatus. The image is marked as edited only when
    ''' the removal succeeds and the request came from the user, so removals done internally leave
    ''' the edited state alone.
    ''' </summary>
    Friend Function RemovePropertyItem(ByVal ImageID As Integer, ByVal propId As Integer, ByVal bFromUser As Boolean) As GdPictureStatus
        Dim gdpStatus As GdPictureStatus
        gdpStatus = CType(GdiPlusImports.GdipRemovePropertyItem(oImgManager.GetGdipImageFromGdPictureImage(ImageID), propId), GdPictureStatus)

        If gdpStatus = GdPictureStatus.OK And bFromUser Then
            MarkAsEdited(ImageID)
        End If
        Return gdpStatus
    End Function

    ''' <summary>
    ''' Scans the property items in order and uses only the first item with ID 274. It returns 0
    ''' when there are no items, when no item matches, or when that item's data cannot be read.
    ''' </summary>
    Friend Function GetTagRotation(ByVal ImageID As Integer) As Integer
        Dim sTagVal As Integer = 0
        Dim lTagsCount As Integer = PropertyCount(ImageID)
        If lTagsCount > 0 Then
            For lT As Integer = 0 To lTagsCount - 1
                ' PropertyItem takes a 1-based position, so the 0-based loop counter is shifted by
                ' one.
                Dim Tag As cGDIPPropertyItem = PropertyItem(ImageID, lT + 1, lTagsCount)
                If Tag.ID = 274 Then
                    Dim ValueB() As Byte = New Byte(0) {}
                    If (Tag.GetData(ValueB)) Then
                        ' The item is formatted to text and then converted to a number. For
                        ' example, a single short value of 6 becomes " 6" through Str, and CInt
                        ' turns that into 6.
                        sTagVal = CInt(TagParseToString(Tag.ID, Tag.ItemType, Tag.Length, Tag.ValueCount, ValueB))
                    Else
                        Exit For
                    End If
                    Exit For
                End If
            Next lT
        End If
        Return sTagVal
    End Function

#Region "Tags - Scan & Parse functions"

    ''' <summary>
    ''' An empty string returns InvalidParameter. Otherwise the text is encoded as ASCII with a
    ''' terminating zero byte and stored with type ASCII.
    ''' </summary>
    Friend Function TagSetString(ByVal ImageID As Integer, ByVal nTagID As Tags, ByVal sTagValue As String, ByVal bFromUser As Boolean) As GdPictureStatus
        Dim NewTagValue() As Byte
        Dim NewTag As modTypes.PropertyItem
        Dim gdpStatus As GdPictureStatus
        If Len(sTagValue) > 0 Then
            If nTagID = Tags.TagExifUserComment Then
                ' For the user-comment tag, text that does not already begin with the
                ' five-character check string gets an eight-space pad in front. The first five
                ' bytes of that pad are overwritten below.
                If Mid(sTagValue, 1, 5) <> "ASCII" Then
                    sTagValue = "        " & sTagValue
                End If
            End If
            NewTagValue = System.Text.Encoding.ASCII.GetBytes(sTagValue)
            ' Grows the array by one slot for the terminator. GetBytes yields one byte per
            ' character, so Len(sTagValue) is the index of that new last slot. For example, "abc"
            ' gives 3 bytes, the array grows to 4, and index 3 is set to 0.
            ReDim Preserve NewTagValue(NewTagValue.Length)
            NewTagValue(Len(sTagValue)) = 0

            If nTagID = Tags.TagExifUserComment Then
                ' Overwrites the first five bytes with fixed values. When the text already began
                ' with the check string, no pad was added, so these bytes replace the start of the
                ' caller's own text.
                NewTagValue(0) = 65
                NewTagValue(1) = 83
                NewTagValue(2) = 67
                NewTagValue(3) = 73
                NewTagValue(4) = 73
            End If

            NewTag.ID = nTagID
            NewTag.Length = NewTagValue.Length
            ' BytesToPtr yields an HGlobal block that is released immediately after
            ' SetPropertyItem, so it only needs to live for the duration of that call.
            NewTag.value = BytesToPtr(NewTagValue)
            NewTag.type = TagType.TagTypeASCII
            gdpStatus = SetPropertyItem(ImageID, NewTag, bFromUser)
            Marshal.FreeHGlobal(NewTag.value)
            NewTagValue = Nothing
        Else
            gdpStatus = GdPictureStatus.InvalidParameter
        End If
        Return gdpStatus
    End Function

    ''' <summary>
    ''' Parses a comma-separated list of unsigned rationals into consecutive pairs of 32-bit values
    ''' and stores them as a Rational tag.
    ''' </summary>
    Friend Function TagSetURational(ByVal ImageID As Integer, ByVal nTagID As Tags, ByVal sTagValue As String, ByVal bFromUser As Boolean) As GdPictureStatus
        Dim NewTag As modTypes.PropertyItem
        Dim I As Integer
        Dim iItemCount As Integer
        Dim sVals() As String
        Dim NewTagValue(0) As ItemRationalType
        ' Spaces are removed before splitting. For example, "72/1, 300" becomes "72/1,300", which
        ' yields the pairs 72/1 and 300/1.
        sTagValue = Replace(sTagValue, " ", "")
        sVals = Split(sTagValue, ",")
        iItemCount = UBound(sVals) + 1
        If iItemCount > 0 Then
            ReDim NewTagValue(iItemCount - 1)
            For I = 0 To iItemCount - 1
                ' Example: "3/2" gives 3 and 2, while "5" gives 5 with denominator 1.
                If InStr(1, sVals(I), "/") > 0 Then
                    ' Val reads only a leading number, so an empty or non-numeric part gives 0. A
                    ' negative part makes CUInt throw OverflowException, and a fraction is rounded
                    ' by CUInt, so "2.5" gives 2.
                    NewTagValue(I).Value1 = CUInt(Val(Mid(sVals(I), 1, InStr(1, sVals(I), "/") - 1)))
                    NewTagValue(I).Value2 = CUInt(Val(Mid(sVals(I), InStr(1, sVals(I), "/") + 1)))
                Else
                    NewTagValue(I).Value1 = CUInt(Val(sVals(I)))
                    NewTagValue(I).Value2 = 1
                End If
            Next I
        Else
            Return GdPictureStatus.InvalidParameter
        End If

        Dim gdpStatus As GdPictureStatus = GdPictureStatus.OK
        If gdpStatus = GdPictureStatus.OK Then
            ' The array is pinned so that its address stays fixed while SetPropertyItem reads it.
            ' The handle is freed right after that call.
            Dim handle As GCHandle = GCHandle.Alloc(NewTagValue, GCHandleType.Pinned)
            NewTag.ID = nTagID
            ' Each rational takes 8 bytes, two 32-bit halves, so the "72/1,300" example gives a
            ' Length of 16.
            NewTag.Length = 8 * iItemCount
            NewTag.value = handle.AddrOfPinnedObject()
            NewTag.type = TagType.TagTypeRational
            gdpStatus = SetPropertyItem(ImageID, NewTag, bFromUser)
            handle.Free()
        End If
        Return gdpStatus
    End Function

    ''' <summary>
    ''' Same parsing as TagSetURational, but numerator and denominator are signed 32-bit values and
    ''' the tag type is SRational. A negative numerator or denominator is accepted here.
    ''' </summary>
    Friend Function TagSetSRational(ByVal ImageID As Integer, ByVal nTagID As Tags, ByVal sTagValue As String, ByVal bFromUser As Boolean) As GdPictureStatus
        Dim NewTag As modTypes.PropertyItem
        Dim I As Integer
        Dim iItemCount As Integer
        Dim sVals() As String
        Dim NewTagValue(0) As ItemSRationalType
        sTagValue = Replace(sTagValue, " ", "")
        sVals = Split(sTagValue, ",")
        iItemCount = UBound(sVals) + 1
        If iItemCount > 0 Then
            ReDim NewTagValue(iItemCount - 1)
            For I = 0 To iItemCount - 1
                If InStr(1, sVals(I), "/") > 0 Then
                    ' CInt throws OverflowException for a part outside the Int32 range; a part
                    ' without a slash gets denominator 1.
                    NewTagValue(I).Value1 = CInt(Val(Mid(sVals(I), 1, InStr(1, sVals(I), "/") - 1)))
                    NewTagValue(I).Value2 = CInt(Val(Mid(sVals(I), InStr(1, sVals(I), "/") + 1)))
                Else
                    NewTagValue(I).Value1 = CInt(Val(sVals(I)))
                    NewTagValue(I).Value2 = 1
                End If
            Next I
        Else
            Return GdPictureStatus.InvalidParameter
        End If

        Dim gdpStatus As GdPictureStatus = GdPictureStatus.OK
        If gdpStatus = GdPictureStatus.OK Then
            Dim handle As GCHandle = GCHandle.Alloc(NewTagValue, GCHandleType.Pinned)
            NewTag.ID = nTagID
            NewTag.Length = 8 * iItemCount
            NewTag.value = handle.AddrOfPinnedObject()
            NewTag.type = TagType.TagTypeSRational
            gdpStatus = SetPropertyItem(ImageID, NewTag, bFromUser)
            handle.Free()
        End If
        Return gdpStatus
    End Function

    ''' <summary>
    ''' Stores a comma-separated list as unsigned 32-bit values. For example, "1, 2, 3" gives three
    ''' items and a Length of 12 bytes.
    ''' </summary>
    Friend Function TagSetULong(ByVal ImageID As Integer, ByVal nTagID As Tags, ByVal sTagValue As String, ByVal bFromUser As Boolean) As GdPictureStatus
        Dim sVals() As String
        Dim iItemCount As Integer
        Dim NewTag As modTypes.PropertyItem
        Dim NewTagValue(0) As UInteger
        Dim gdpStatus As GdPictureStatus = GdPictureStatus.OK
        sTagValue = Replace(sTagValue, " ", "")
        sVals = Split(sTagValue, ",")
        iItemCount = UBound(sVals) + 1
        If iItemCount > 0 Then
            ReDim NewTagValue(iItemCount - 1)
            For I As Integer = 0 To iItemCount - 1
                ' Val of an empty part is 0, so "5,,7" stores 5, 0, 7. A negative value makes
                ' CUInt throw.
                NewTagValue(I) = CUInt(Val(sVals(I)))
            Next I
        Else
            gdpStatus = GdPictureStatus.InvalidParameter
        End If

        If gdpStatus = GdPictureStatus.OK Then
            Dim handle As GCHandle = GCHandle.Alloc(NewTagValue, GCHandleType.Pinned)
            NewTag.ID = nTagID
            NewTag.Length = 4 * iItemCount
            NewTag.value = handle.AddrOfPinnedObject()
            NewTag.type = TagType.TagTypeLong
            gdpStatus = SetPropertyItem(ImageID, NewTag, bFromUser)
            handle.Free()
        End If
        Return gdpStatus
    End Function

    ''' <summary>
    ''' Signed counterpart of TagSetULong: each part becomes an Int32, and 4 bytes are counted per
    ''' item.
    ''' </summary>
    Friend Function TagSetSLong(ByVal ImageID As Integer, ByVal nTagID As Tags, ByVal sTagValue As String, ByVal bFromUser As Boolean) As GdPictureStatus
        Dim sVals() As String
        Dim iItemCount As Integer
        Dim NewTag As modTypes.PropertyItem
        Dim NewTagValue(0) As Integer
        Dim I As Integer
        Dim gdpStatus As GdPictureStatus = GdPictureStatus.OK
        sTagValue = Replace(sTagValue, " ", "")
        sVals = Split(sTagValue, ",")
        iItemCount = UBound(sVals) + 1
        If iItemCount > 0 Then
            ReDim NewTagValue(iItemCount - 1)
            For I = 0 To iItemCount - 1
                NewTagValue(I) = CInt(Val(sVals(I)))
            Next I
        Else
            gdpStatus = GdPictureStatus.InvalidParameter
        End If

        If gdpStatus = GdPictureStatus.OK Then
            Dim handle As GCHandle = GCHandle.Alloc(NewTagValue, GCHandleType.Pinned)
            NewTag.ID = nTagID
            NewTag.Length = 4 * iItemCount
            NewTag.value = handle.AddrOfPinnedObject()
            NewTag.type = TagType.TagTypeSLong
            gdpStatus = SetPropertyItem(ImageID, NewTag, bFromUser)
            handle.Free()
        End If
        Return gdpStatus
    End Function

    ''' <summary>
    ''' When Formatted is False, the string's characters are stored as raw ASCII bytes. When it is
    ''' True, the string is a comma-separated list of decimal numbers, each stored as one byte.
    ''' </summary>
    Friend Function TagSetByte(ByVal ImageID As Integer, ByVal nTagID As Tags, ByVal sTagValue As String, ByVal bFromUser As Boolean, ByVal Formatted As Boolean) As GdPictureStatus
        Dim NewTagValue(0) As Byte
        Dim NewTag As modTypes.PropertyItem
        Dim I As Integer, iTagLength As Integer
        Dim sVals() As String
        Dim gdpStatus As GdPictureStatus
        Dim hMemory As IntPtr

        If Formatted = False Then
            ' Without formatting, the length is the character count, which equals the byte count
            ' because ASCII encoding is one byte per character. No terminator is added.
            iTagLength = Len(sTagValue)
            NewTagValue = System.Text.Encoding.ASCII.GetBytes(sTagValue)
        Else
            sTagValue = Replace(sTagValue, " ", "")
            sVals = Split(sTagValue, ",")
            iTagLength = UBound(sVals) + 1
            If iTagLength > 0 Then
                ReDim NewTagValue(iTagLength - 1)
                For I = 0 To iTagLength - 1
                    ' Each part must be in 0 to 255, or CByte throws. Val reads decimal, so "10,
                    ' 20" gives the bytes 10 and 20, while a hex part such as "0A" reads as 0.
                    NewTagValue(I) = CByte(Val(sVals(I)))
                Next I
            Else
                Return GdPictureStatus.InvalidParameter
            End If
        End If

        gdpStatus = GdPictureStatus.OK
        If gdpStatus = GdPictureStatus.OK Then
            ' The bytes are copied to unmanaged memory rather than pinned, and that memory is
            ' freed right after SetPropertyItem.
            hMemory = Marshal.AllocHGlobal(NewTagValue.Length)
            Marshal.Copy(NewTagValue, 0, hMemory, NewTagValue.Length)

            NewTag.ID = nTagID
            NewTag.Length = iTagLength
            NewTag.value = hMemory
            NewTag.type = TagType.TagTypeByte
            gdpStatus = SetPropertyItem(ImageID, NewTag, bFromUser)
            Marshal.FreeHGlobal(hMemory)
        End If
        Return gdpStatus
    End Function

    ''' <summary>
    ''' Returns the XMP packet for the image without its trailing zero byte. It returns Nothing when
    ''' the image is unknown or no XMP is found.
    ''' </summary>
    Friend Function TagGetXMP(ByVal ImageID As Integer) As Byte()
        Dim pImage As GdPictureBitmapDescriptor
        Dim bytResult As Byte()
        bytResult = Nothing
        pImage = oImgManager.GetGdPictureImage(ImageID, False)
        If pImage Is Nothing Then Return Nothing
        ' For multi-frame GIF, JBIG2 and TIFF images, the per-frame cache for the currently
        ' selected frame is checked first.
        If pImage.IsMultiBitmapGif Or pImage.IsMultiBitmapJB2 Or pImage.IsMultiBitmapTiff Then
            bytResult = pImage.MultiBitmap.XmpField(pImage.MultiBitmap.IdxSelectedBitmap)
        End If

        ' Falls back to the GDI+ property item with ID 700 when the cache held nothing or the
        ' image is not multi-frame. Scanning stops at the first match.
        If bytResult Is Nothing Then
            Dim iCount As Integer = 0
            Call TagsCount(ImageID, iCount)
            For i As Integer = 1 To iCount
                Dim ptItem As cGDIPPropertyItem = PropertyItem(ImageID, i, iCount)
                If ptItem.ID = 700 Then
                    ptItem.GetData(bytResult)
                    Exit For
                End If
            Next
        End If
        ' Removes exactly one trailing zero byte. For example, a 5-byte result ending in 0 comes
        ' back as 4 bytes. This mirrors the terminator TagSetXMP appends.
        If bytResult IsNot Nothing AndAlso bytResult(bytResult.Length - 1) = 0 Then
            ReDim Preserve bytResult(bytResult.Length - 2)
        End If
        Return bytResult
    End Function

    ''' <summary>
    ''' Writes XMP both to the selected frame's cache, for multi-frame images, and to GDI+ property
    ''' 700 as ASCII. A Nothing array returns InvalidParameter.
    ''' </summary>
    Friend Function TagSetXMP(ByVal ImageID As Integer, ByVal TagValue As Byte(), ByVal bFromUser As Boolean) As GdPictureStatus
        Dim NewTag As modTypes.PropertyItem
        Dim gdpStatus As GdPictureStatus = GdPictureStatus.OK
        Dim pImage As GdPictureBitmapDescriptor
        If TagValue IsNot Nothing Then

            ' A zero terminator is appended only when one is missing. TagGetXMP strips exactly one
            ' zero byte, so a stored packet round-trips to the caller's bytes.
            If TagValue(TagValue.Length - 1) <> 0 Then
                ReDim Preserve TagValue(TagValue.Length)
                TagValue(TagValue.Length - 1) = 0
            End If

            pImage = oImgManager.GetGdPictureImage(ImageID, False)
            If pImage Is Nothing Then Return GdPictureStatus.InvalidParameter
            If pImage.IsMultiBitmapGif Or pImage.IsMultiBitmapJB2 Or pImage.IsMultiBitmapTiff Then
                ' The cache receives the already-terminated array, the same bytes that are written
                ' to the property item below.
                pImage.MultiBitmap.XmpField(pImage.MultiBitmap.IdxSelectedBitmap) = TagValue
            End If

            ' The packet is copied into unmanaged memory for the call and released once
            ' SetPropertyItem returns.
            Dim handle As IntPtr = Marshal.AllocHGlobal(TagValue.Length)
            Marshal.Copy(TagValue, 0, handle, TagValue.Length)

            NewTag.ID = 700
            NewTag.Length = TagValue.Length
            NewTag.value = handle
            NewTag.type = TagType.TagTypeASCII

            gdpStatus = SetPropertyItem(ImageID, NewTag, bFromUser)
            Marshal.FreeHGlobal(handle)
        Else
            gdpStatus = GdPictureStatus.InvalidParameter
        End If
        Return gdpStatus
    End Function

    ''' <summary>
    ''' Clears the selected frame's XMP cache first, so TagGetXMP falls through to the property
    ''' items. Then it removes property 700, with the removal's status and edited-marking rules.
    ''' </summary>
    Friend Function TagDeleteXMP(ByVal ImageID As Integer, ByVal bFromUser As Boolean) As GdPictureStatus
        Dim pImage As GdPictureBitmapDescriptor
        pImage = oImgManager.GetGdPictureImage(ImageID, False)
        If pImage Is Nothing Then Return GdPictureStatus.InvalidParameter
        If pImage.IsMultiBitmapGif Or pImage.IsMultiBitmapJB2 Or pImage.IsMultiBitmapTiff Then
            pImage.MultiBitmap.XmpField(pImage.MultiBitmap.IdxSelectedBitmap) = Nothing
        End If
        Return RemovePropertyItem(ImageID, 700, bFromUser)
    End Function

    ''' <summary>
    ''' Stores a comma-separated list as unsigned 16-bit values, 2 bytes per item. A value above
    ''' 65535 or below 0 makes CUShort throw.
    ''' </summary>
    Friend Function TagSetShort(ByVal ImageID As Integer, ByVal nTagID As Tags, ByVal sTagValue As String, ByVal bFromUser As Boolean) As GdPictureStatus
        Dim sVals() As String
        Dim NewTag As modTypes.PropertyItem
        Dim NewTagValue(0) As ItemShortType
        Dim iItemCount As Integer, I As Integer
        Dim gdpStatus As GdPictureStatus

        sTagValue = Replace(sTagValue, " ", "")
        sVals = Split(sTagValue, ",")
        iItemCount = UBound(sVals) + 1
        If iItemCount > 0 Then
            ReDim NewTagValue(iItemCount - 1)
            For I = 0 To iItemCount - 1
                NewTagValue(I).Value1 = CUShort(Val(sVals(I)))
            Next I
        Else
            Return GdPictureStatus.InvalidParameter
        End If

        gdpStatus = GdPictureStatus.OK
        If gdpStatus = GdPictureStatus.OK Then
            Dim handle As GCHandle = GCHandle.Alloc(NewTagValue, GCHandleType.Pinned)
            NewTag.ID = nTagID
            ' For example, "1, 2" gives two items and a Length of 4.
            NewTag.Length = 2 * iItemCount
            NewTag.value = handle.AddrOfPinnedObject()
            NewTag.type = TagType.TagTypeShort
            gdpStatus = SetPropertyItem(ImageID, NewTag, bFromUser)
            handle.Free()
        End If
        Return gdpStatus
    End Function

    ''' <summary>
    ''' Always reports OK; the count itself comes from PropertyCount.
    ''' </summary>
    Friend Function TagsCount(ByVal ImageID As Integer, ByRef nTagsCount As Integer) As GdPictureStatus
        nTagsCount = PropertyCount(ImageID)
        Return GdPictureStatus.OK
    End Function

    ''' <summary>
    ''' Sets a tag of any type from raw bytes that the caller has already laid out. The caller's
    ''' array is pinned for the call and unpinned afterwards, and it is not modified.
    ''' </summary>
    Friend Function TagsSetValueB(ByVal ImageID As Integer, ByVal nTagID As Tags, ByVal nItemType As TagType, ByRef arTagBytes() As Byte, ByVal bFromUser As Boolean) As GdPictureStatus
        Dim tagHandle As GCHandle = GCHandle.Alloc(arTagBytes, GCHandleType.Pinned)
        Dim ptr As New modTypes.PropertyItem
        ptr.ID = nTagID
        ' The length is computed from the array bounds, so a 4-element array gives 4 whatever its
        ' lower bound.
        ptr.Length = UBound(arTagBytes) - LBound(arTagBytes) + 1
        ptr.value = tagHandle.AddrOfPinnedObject()
        ptr.type = CShort(nItemType)
        Dim gdpStatus As GdPictureStatus = SetPropertyItem(ImageID, ptr, bFromUser)
        tagHandle.Free()
        Return gdpStatus
    End Function

    ''' <summary>
    ''' Sets a tag from a native pointer. An nLength of zero or less returns InvalidParameter
    ''' without touching Data.
    ''' </summary>
    Friend Function TagsSetValueRef(ByVal ImageID As Integer, ByVal nTagID As Tags, ByVal nItemType As TagType, ByVal nLength As Integer, ByVal Data As IntPtr, ByVal bFromUser As Boolean) As GdPictureStatus
        Dim gdpStatus As GdPictureStatus = GdPictureStatus.OK
        If nLength > 0 Then
            Dim tagHandle As IntPtr
            tagHandle = Marshal.AllocHGlobal(nLength)

            ' SetPropertyItem runs only when the copy of nLength bytes from Data into the scratch
            ' buffer reports OK. The item itself is built from Data.
            gdpStatus = CopyMemory(tagHandle, Data, nLength)
            If gdpStatus = GdPictureStatus.OK Then
                Dim ptr As New modTypes.PropertyItem
                ptr.ID = nTagID
                ptr.Length = nLength
                ptr.value = Data
                ptr.type = CShort(nItemType)

                gdpStatus = SetPropertyItem(ImageID, ptr, bFromUser)
            End If

            ' The scratch buffer is freed on both the success and failure paths.
            Marshal.FreeHGlobal(tagHandle)
        Else
            gdpStatus = GdPictureStatus.InvalidParameter
        End If
        Return gdpStatus
    End Function

    ''' <summary>
    ''' Turns a tag's raw bytes into display text according to its item type. A Nothing array gives
    ''' an empty string.
    ''' </summary>
    Private Function TagParseToString(ByVal nTagID As Integer, ByVal nItemType As Integer, ByVal nTagLength As Integer, ByVal nItemCount As Integer, ByVal data() As Byte) As String
        If data Is Nothing Then Return ""
        Dim I As Integer, iRational As Integer
        Dim sTagVal As String = ""
        Dim sChar As String
        ' These three IDs are always formatted as ASCII, whatever item type they were stored with.
        If nTagID = 700 Then nItemType = TagType.TagTypeASCII 'XMP
        If nTagID = 37510 Then nItemType = TagType.TagTypeASCII
        If nTagID = 50341 Then nItemType = TagType.TagTypeASCII
        ' Values of 1000 bytes or more are not decoded; they are summarised as their size, for
        ' example "1200 bytes".
        If nTagLength < 1000 Then
            Dim s As GCHandle = GCHandle.Alloc(data, GCHandleType.Pinned)
            Select Case nItemType
                Case TagType.TagTypeASCII
                    If data.Length > 0 Then
                        sTagVal = ""
                        ' Every byte, including any terminating zero, becomes one character
                        ' through Chr, so a trailing terminator stays in the text.
                        For I = 0 To data.Length - 1
                            sTagVal = sTagVal & Chr(data(I))
                        Next
                        ' For tag 37510 the first eight characters are dropped, and the text
                        ' starts at the ninth.
                        If nTagID = 37510 Then sTagVal = Mid(sTagVal, 9)
                    Else
                        ' An ASCII item with no bytes is shown as "0".
                        sTagVal = CStr(0)
                    End If
                Case TagType.TagTypeRational
                    ' The item count is capped by how many whole 8-byte pairs the buffer holds, so
                    ' a short buffer never reads past its end.
                    For I = 0 To Math.Min(nItemCount, data.Length \ 8) - 1
                        If I > 0 Then sTagVal = sTagVal & ", "
                        Dim nominator As UInt32 = BitConverter.ToUInt32(data, I * 8)
                        Dim denominator As UInt32 = BitConverter.ToUInt32(data, I * 8 + 4)
                        If denominator <> 0 Then
                            ' The quotient is a Double, and Str adds a leading space for
                            ' non-negative values. For example, 300/1 then 72/1 renders as " 300,
                            ' 72".
                            sTagVal = sTagVal & Str(nominator / denominator)
                        Else
                            ' A zero denominator is shown as "0" instead of dividing.
                            sTagVal = sTagVal & "0"
                        End If
                    Next I
                Case TagType.TagTypeSRational
                    For I = 0 To Math.Min(nItemCount, data.Length \ 8) - 1
                        If I > 0 Then sTagVal = sTagVal & ", "
                        Dim nominator As Int32 = BitConverter.ToInt32(data, I * 8)
                        Dim denominator As Int32 = BitConverter.ToInt32(data, I * 8 + 4)
                        If denominator <> 0 Then
                            sTagVal = sTagVal & Str(nominator / denominator)
                        Else
                            sTagVal = sTagVal & "0"
                        End If
                    Next I
                Case TagType.TagTypeLong
                    ' Same capping as for rationals, but with 4-byte items; the Short and SShort
                    ' cases below use 2-byte items.
                    For I = 0 To Math.Min(nItemCount, data.Length \ 4) - 1
                        If I > 0 Then sTagVal = sTagVal & ", "
                        Dim lTemp As UInt32 = BitConverter.ToUInt32(data, I * 4)
                        sTagVal = sTagVal & Str(lTemp)
                    Next I
                Case TagType.TagTypeSLong
                    For I = 0 To Math.Min(nItemCount, data.Length \ 4) - 1
                        If I > 0 Then sTagVal = sTagVal & ", "
                        Dim lTemp As Int32 = BitConverter.ToInt32(data, I * 4)
                        sTagVal = sTagVal & Str(lTemp)
                    Next I
                Case TagType.TagTypeShort
                    For I = 0 To Math.Min(nItemCount, data.Length \ 2) - 1
                        If I > 0 Then sTagVal = sTagVal & ", "
                        Dim iTemp As UInt16 = BitConverter.ToUInt16(data, I * 2)
                        sTagVal = sTagVal & Str(iTemp)
                    Next I
                Case TagType.TagTypeSShort
                    For I = 0 To Math.Min(nItemCount, data.Length \ 2) - 1
                        If I > 0 Then sTagVal = sTagVal & ", "
                        Dim iTemp As Int16 = BitConverter.ToInt16(data, I * 2)
                        sTagVal = sTagVal & Str(iTemp)
                    Next I
                Case TagType.TagTypeByte
                    ' Byte and Undefined items are shown as two-digit hexadecimal, for example
                    ' bytes 10 and 255 give "0A, FF". The loop is 1-based, so data(I - 1) is the
                    ' current byte.
                    For I = 1 To Math.Min(nItemCount, data.Length)
                        If I > 1 Then sTagVal = sTagVal & ", "
                        Dim sTemp As String = Conversion.Hex(data(I - 1))
                        If sTemp.Length = 1 Then sTemp = "0" & sTemp
                        sTagVal = sTagVal & sTemp
                    Next I
                Case TagType.TagTypeUndefined
                    For I = 1 To Math.Min(nItemCount, data.Length)
                        If I > 1 Then sTagVal = sTagVal & ", "
                        sChar = Conversion.Hex(data(I - 1))
                        If Len(sChar) = 1 Then sChar = "0" & sChar
                        sTagVal = sTagVal & sChar
                    Next I
                Case Else
                    ' Any other item type is summarised by its length.
                    sTagVal = Trim(Str(nTagLength)) & " bytes"
            End Select
            s.Free()
        Else
            sTagVal = Trim(Str(nTagLength)) & " bytes"
        End If

        Return sTagVal
    End Function

#End Region

#Region "IPTC Scan & Parse"

    ''' <summary>
    ''' Requires the GdImgPlug plugin. Unlike the other IPTC accessors, it checks the plugin before
    ''' the image, so with both missing it reports GdimgplugDllRequired. For an unknown image it
    ''' returns InvalidParameter and leaves nIPTCCount unchanged.
    ''' </summary>
    Friend Function IPTCCount(ByVal ImageID As Integer, ByRef nIPTCCount As Integer) As GdPictureStatus
        Dim gdpStatus As GdPictureStatus

        If EnableGdImgPlug(True) Then
            gdpStatus = GdPictureStatus.OK
            Dim pImage As GdPictureBitmapDescriptor
            pImage = oImgManager.GetGdPictureImage(ImageID, False)
            If pImage Is Nothing Then Return GdPictureStatus.InvalidParameter
            nIPTCCount = pImage.IPTCcount
        Else
            gdpStatus = GdPictureStatus.GdimgplugDllRequired
        End If
        Return gdpStatus
    End Function

    ''' <summary>
    ''' IPTC records are addressed 1-based. A number outside 1 to IPTCcount returns PropertyNotFound
    ''' and leaves sValue unchanged.
    ''' </summary>
    Friend Function IPTCGetValueString(ByVal ImageID As Integer, ByVal nTagNo As Integer, ByRef sValue As String) As GdPictureStatus
        Dim iTotalIPTCcount As Integer
        Dim gdpStatus As GdPictureStatus
        Dim pImage As GdPictureBitmapDescriptor
        pImage = oImgManager.GetGdPictureImage(ImageID, False)
        If pImage Is Nothing Then Return GdPictureStatus.InvalidParameter

        If EnableGdImgPlug(True) Then

            gdpStatus = GdPictureStatus.PropertyNotFound
            iTotalIPTCcount = pImage.IPTCcount
            If nTagNo <= iTotalIPTCcount And nTagNo > 0 Then
                gdpStatus = GdPictureStatus.OK

                ' IPTC records are formatted with the same rules as GDI+ tags, including the
                ' 1000-byte cut-off and the ASCII override for certain IDs.
                sValue = TagParseToString(pImage.IPTC(nTagNo - 1).ID,
                                          pImage.IPTC(nTagNo - 1).type,
                                          pImage.IPTC(nTagNo - 1).Length,
                                          pImage.IPTC(nTagNo - 1).Count,
                                          pImage.IPTC(nTagNo - 1).ValueB)
            End If
        Else
            gdpStatus = GdPictureStatus.GdimgplugDllRequired
        End If
        Return gdpStatus
    End Function

    ''' <summary>
    ''' Copies the record's bytes into a new array sized to its Length. A valid record of length 0
    ''' still returns PropertyNotFound, and arValue is left untouched.
    ''' </summary>
    Friend Function IPTCGetValueBytes(ByVal ImageID As Integer, ByVal nTagNo As Integer, ByRef arValue() As Byte) As GdPictureStatus
        Dim iTotalIPTCcount As Integer
        Dim gdpStatus As GdPictureStatus
        Dim pImage As GdPictureBitmapDescriptor
        pImage = oImgManager.GetGdPictureImage(ImageID, False)
        If pImage Is Nothing Then Return GdPictureStatus.InvalidParameter

        If EnableGdImgPlug(True) Then
            gdpStatus = GdPictureStatus.PropertyNotFound
            iTotalIPTCcount = pImage.IPTCcount
            If nTagNo <= iTotalIPTCcount And nTagNo > 0 Then
                If pImage.IPTC(nTagNo - 1).Length > 0 Then
                    ReDim arValue(pImage.IPTC(nTagNo - 1).Length - 1)
                    For I As Integer = 0 To pImage.IPTC(nTagNo - 1).Length - 1
                        arValue(I) = pImage.IPTC(nTagNo - 1).ValueB(I)
                    Next I
                    gdpStatus = GdPictureStatus.OK
                End If
            End If
        Else
            gdpStatus = GdPictureStatus.GdimgplugDllRequired
        End If
        Return gdpStatus
    End Function

    ''' <summary>
    ''' Returns the record's ID at 1-based position nTagNo; the out-of-range and plugin rules match
    ''' IPTCGetValueString.
    ''' </summary>
    Friend Function IPTCGetID(ByVal ImageID As Integer, ByVal nTagNo As Integer, ByRef nID As IPTCTags) As GdPictureStatus
        Dim iTotalIPTCcount As Integer
        Dim gdpStatus As GdPictureStatus
        Dim pImage As GdPictureBitmapDescriptor
        pImage = oImgManager.GetGdPictureImage(ImageID, False)
        If pImage Is Nothing Then Return GdPictureStatus.InvalidParameter

        If EnableGdImgPlug(True) Then

            gdpStatus = GdPictureStatus.PropertyNotFound
            iTotalIPTCcount = pImage.IPTCcount
            If nTagNo <= iTotalIPTCcount And nTagNo > 0 Then
                gdpStatus = GdPictureStatus.OK
                nID = pImage.IPTC(nTagNo - 1).ID
            End If
        Else
            gdpStatus = GdPictureStatus.GdimgplugDllRequired
        End If
        Return gdpStatus
    End Function

    ''' <summary>
    ''' Returns the record's stored type code at 1-based position nTagNo, with the same status rules
    ''' as the other IPTC accessors.
    ''' </summary>
    Friend Function IPTCGetType(ByVal ImageID As Integer, ByVal nTagNo As Integer, ByRef nType As Integer) As GdPictureStatus
        Dim iTotalIPTCcount As Integer
        Dim gdpStatus As GdPictureStatus
        Dim pImage As GdPictureBitmapDescriptor
        pImage = oImgManager.GetGdPictureImage(ImageID, False)
        If pImage Is Nothing Then Return GdPictureStatus.InvalidParameter

        If EnableGdImgPlug(True) Then
            gdpStatus = GdPictureStatus.PropertyNotFound
            iTotalIPTCcount = pImage.IPTCcount
            If nTagNo <= iTotalIPTCcount And nTagNo > 0 Then
                gdpStatus = GdPictureStatus.OK
                nType = pImage.IPTC(nTagNo - 1).type
            End If
        Else
            gdpStatus = GdPictureStatus.GdimgplugDllRequired
        End If
        Return gdpStatus
    End Function

    ''' <summary>
    ''' Returns the record's byte length at 1-based position nTagNo, with the same status rules as
    ''' the other IPTC accessors.
    ''' </summary>
    Friend Function IPTCGetLength(ByVal ImageID As Integer, ByVal nTagNo As Integer, ByRef nLength As Integer) As GdPictureStatus
        Dim iTotalIPTCcount As Integer
        Dim gdpStatus As GdPictureStatus
        Dim pImage As GdPictureBitmapDescriptor
        pImage = oImgManager.GetGdPictureImage(ImageID, False)
        If pImage Is Nothing Then Return GdPictureStatus.InvalidParameter

        If EnableGdImgPlug(True) Then
            gdpStatus = GdPictureStatus.PropertyNotFound
            iTotalIPTCcount = pImage.IPTCcount
            If nTagNo <= iTotalIPTCcount And nTagNo > 0 Then
                gdpStatus = GdPictureStatus.OK
                nLength = pImage.IPTC(nTagNo - 1).Length
            End If
        Else
            gdpStatus = GdPictureStatus.GdimgplugDllRequired
        End If
        Return gdpStatus
    End Function

#End Region

    ''' <summary>
    ''' Formats the GDI+ property item at 1-based position nTagNo through TagParseToString. An empty
    ''' string is returned when the position is past the count or the data cannot be read, so empty
    ''' output does not tell the two cases apart.
    ''' </summary>
    Friend Function TagGetValueString(ByVal ImageID As Integer, ByVal nTagNo As Integer) As String
        Dim iTagsCount As Integer
        Dim sTagVal As String
        Dim tagItem As cGDIPPropertyItem
        Dim bData As Byte() = New Byte(0) {}
        sTagVal = ""
        Call TagsCount(ImageID, iTagsCount)
        ' Only the upper bound is compared against the count before PropertyItem is called.
        If iTagsCount >= nTagNo Then
            tagItem = PropertyItem(ImageID, nTagNo, iTagsCount)
            If tagItem.GetData(bData) Then
                sTagVal = TagParseToString(tagItem.ID, tagItem.ItemType, tagItem.Length, tagItem.ValueCount, bData)
            Else
                sTagVal = ""
            End If
        Else
            sTagVal = ""
        End If
        Return sTagVal
    End Function

End Module
End Namespace
