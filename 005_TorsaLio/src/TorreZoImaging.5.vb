' Handles per-image metadata (property-item tags, IPTC records and the XML packet tag),
' high-quality thumbnails, and TWAIN scanning through the GdTWAIN native functions. Most public
' methods start with resetStatus and leave their outcome in m_Stat, so callers check the status
' after each call. The tag getters return 0, an empty string or an undefined type when the image
' or index is invalid. Tag indexes are 1-based and are checked against TagCount before
' TorreZoBitmapManager is asked for the property item. Scanning goes through TwainAcquireToDib,
' which sets a temporary path in m_TwainFilePath and requests a native transfer.
' TwainAcquireToGdPictureImage sets m_TwainAcceptRaw around that call and turns the resulting DIB,
' RAW buffer or transferred file into an image ID.
Imports System.IO

Imports System.Drawing.Imaging
Imports TorsaLio.GdTwainImports
Imports TorsaLio.WinApiInvokes

Partial Public NotInheritable Class GdPictureImaging
    Implements IDisposable

    ''' <summary>
    ''' Each acquisition overwrites this path. TwainAcquireToTorreZoImage reads the value left by
    ''' the TwainAcquireToDib call it makes.
    ''' </summary>

    Public Function CreateThumbnailHQ(ByVal ImageID As Integer, ByVal Width As Integer, ByVal Height As Integer) As Integer
        ' Resizes directly to Width x Height with HighQualityBicubic into 24bpp RGB. The result
        ' stays 0 when the ID is not a valid image, and m_Stat then reads InvalidParameter.
        resetStatus()
        ' Return False in an Integer function converts to 0, so a license failure gives image ID 0
        ' with InvalidLicense in m_Stat.
        If CheckLicenseImageProc(False) = False Then m_Stat = TorreZoStatus.InvalidLicense : Return False
        Dim result As Integer = 0 : If TorreZoBitmapManager.IsValidGdPictureImage(ImageID) Then m_Stat = GetResizedGdPictureImageInternal(ImageID, result, Width, Height, Drawing2D.InterpolationMode.HighQualityBicubic, PixelFormat.Format24bppRgb, False) Else m_Stat = TorreZoStatus.InvalidParameter
        Return result
    End Function

    Public Function CreateThumbnailHQ(ByVal ImageID As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal BackColor As Integer) As Integer
        ' Color.FromArgb(Integer) reads the value as packed 32-bit ARGB. For example, &HFFFFFFFF
        ' (-1 as Integer) becomes opaque white.
        Return CreateThumbnailHQ(ImageID, Width, Height, Color.FromArgb(BackColor))
    End Function

    Public Function CreateThumbnailHQ(ByVal ImageID As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal BackColor As System.Drawing.Color) As Integer
        resetStatus()
        If CheckLicenseImageProc(False) = False Then m_Stat = TorreZoStatus.InvalidLicense : Return False
        ' Unlike the first overload, this goes through the manager's thumbnail routine, which
        ' receives the background color. Annotation burning is off and no annotation manager is
        ' given.
        Return CreateThumbnailHQ_Internal(ImageID, Width, Height, BackColor, False, Nothing)
    End Function

    Friend Function CreateThumbnailHQ_Internal(ByVal ImageID As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal BackColor As System.Drawing.Color, ByVal burnXMPAnnots As Boolean, ByVal Annots As AnnotationManager) As Integer
        ' This Friend entry point lets other parts of the class ask for annotation burning. It
        ' neither resets the status nor checks the license, so callers must do both first.
        Dim result As Integer = Nothing : m_Stat = TorreZoBitmapManager.CreateThumbnailHQ(ImageID, result, Width, Height, BackColor, burnXMPAnnots, Annots)
        Return result
    End Function

    Public Function TagGetXMLPacket(ByVal ImageID As Integer) As String
        resetStatus()
        Dim result As String = ""
        ' Walks the tags in position order from 1 to TagCount. When the image has no tags the loop
        ' never runs and "" is returned. Each TagGetID call inside resets m_Stat again.
        For i As Integer = 1 To TagCount(ImageID)
            If TagGetID(ImageID, i) = Tags.TagXMLPackets Then
                ' Dim dataBuff(0) makes a one-element array. It is passed ByRef, so
                ' TagGetValueBytes can hand back the tag bytes in it.
                Dim dataBuff(0) As Byte : TagGetValueBytes(ImageID, i, dataBuff)
                If dataBuff.Length > 0 Then
                    ' Code page 1252 maps each byte to exactly one character, so a 3-byte value
                    ' yields a 3-character string.
                    result = System.Text.Encoding.GetEncoding(1252).GetString(dataBuff)
                End If
                ' Only the first XML packet tag found is read, even if more exist.
                Exit For
            End If
        Next
        Return result
    End Function

    Public Function TagSetXMLPacket(ByVal ImageID As Integer, ByVal XMLPacket As String) As TorreZoStatus
        resetStatus()
        ' The packet string is stored through the byte-tag setter. The last flag is False here,
        ' while TagSetValueString passes True for byte tags.
        m_Stat = TorreZoBitmapManager.TagSetByte(ImageID, Tags.TagXMLPackets, XMLPacket, True, False)
        Return m_Stat
    End Function

    Public Sub TagsSetPreserve(ByVal Preserve As Boolean)
        ' Only records the flag for use elsewhere in the class. m_Stat is not reset here and keeps
        ' the previous outcome.
        m_PreserveTags = Preserve
    End Sub

    Public Function TagCount(ByVal ImageID As Integer) As Integer
        resetStatus()
        Dim result As Integer = 0
        ' The manager writes the count through the ByRef argument, so a failed call leaves the
        ' result at 0 and puts the reason in m_Stat.
        m_Stat = TorreZoBitmapManager.TagsCount(ImageID, result)
        Return result
    End Function

    Public Function IPTCCount(ByVal ImageID As Integer) As Integer
        resetStatus()
        Dim result As Integer = 0
        m_Stat = TorreZoBitmapManager.IPTCCount(ImageID, result)
        Return result
    End Function

    Public Function TagDelete(ByVal ImageID As Integer, ByVal TagNo As Integer) As TorreZoStatus
        resetStatus()
        Dim tmpTag As Integer
        Dim tmpCount As Integer
        tmpCount = TagCount(ImageID)
        ' TagNo is 1-based and must lie between 1 and the current count. Otherwise
        ' PropertyNotFound is reported and nothing is removed.
        If tmpCount >= TagNo And TagNo > 0 Then
            ' The count already read is passed along, so the manager does not have to count the
            ' tags again.
            Dim tmpProp As cGDIPPropertyItem : tmpProp = TorreZoBitmapManager.PropertyItem(ImageID, TagNo, tmpCount)
            tmpTag = tmpProp.ID
            ' RemovePropertyItem takes a tag ID rather than a position, so the position is first
            ' turned into the ID of the item found there.
            m_Stat = TorreZoBitmapManager.RemovePropertyItem(ImageID, tmpTag, True)
        Else
            m_Stat = TorreZoStatus.PropertyNotFound
        End If
        Return m_Stat
    End Function

    Public Function TagDeleteAll(ByVal ImageID As Integer) As TorreZoStatus
        resetStatus()
        Dim tmpTag As Integer
        Dim tmpCount As Integer
        tmpCount = TagCount(ImageID)
        ' The count is read once before the loop, then TagDelete is called on position 1 that many
        ' times. With 3 tags, position 1 is deleted three times. m_Stat ends as the last call's
        ' outcome, or the reset value when there were no tags.
        For tmpTag = 1 To tmpCount
            TagDelete(ImageID, 1)
        Next
        Return m_Stat
    End Function

    Public Function TagGetID(ByVal ImageID As Integer, ByVal TagNo As Integer) As Tags
        resetStatus()
        Dim tmpTag As Integer
        ' Validity is checked before counting, so an invalid image gives ID 0 without touching the
        ' manager's property list.
        If TorreZoBitmapManager.IsValidGdPictureImage(ImageID) Then
            Dim tmpCount As Integer : tmpCount = TagCount(ImageID)
            If tmpCount >= TagNo And TagNo > 0 Then
                Dim tmpProp As cGDIPPropertyItem : tmpProp = TorreZoBitmapManager.PropertyItem(ImageID, TagNo, tmpCount)
                tmpTag = tmpProp.ID
            Else
                tmpTag = 0
            End If
        Else
            tmpTag = 0
        End If
        ' Assigning to the function name sets the return value. 0 stands for "no such tag".
        TagGetID = tmpTag
    End Function

    Public Function IPTCGetID(ByVal ImageID As Integer, ByVal TagNo As Integer) As IPTCTags
        resetStatus()
        Dim ReturnVal As IPTCTags = 0
        ' IPTC lookups are left entirely to the manager, including index checks. Its status is
        ' kept in m_Stat and ReturnVal stays 0 on failure.
        m_Stat = TorreZoBitmapManager.IPTCGetID(ImageID, TagNo, ReturnVal)
        Return ReturnVal
    End Function

    Public Function IPTCGetLength(ByVal ImageID As Integer, ByVal TagNo As Integer) As Integer
        resetStatus()
        Dim tmpLongint As Integer = 0
        ' The length is written through the ByRef argument and stays 0 if the manager fails.
        m_Stat = TorreZoBitmapManager.IPTCGetLength(ImageID, TagNo, tmpLongint)
        Return tmpLongint
    End Function

    Public Function TagGetLength(ByVal ImageID As Integer, ByVal TagNo As Integer) As Integer
        resetStatus()
        Dim tmpTag As Integer
        If TorreZoBitmapManager.IsValidGdPictureImage(ImageID) Then
            Dim tmpCount As Integer = TagCount(ImageID)
            ' Uses the same 1-based range check as TagGetID. Out-of-range positions return length
            ' 0 rather than a status error.
            If tmpCount >= TagNo And TagNo > 0 Then
                Dim tmpProp As cGDIPPropertyItem : tmpProp = TorreZoBitmapManager.PropertyItem(ImageID, TagNo, tmpCount)
                tmpTag = tmpProp.Length
            Else
                tmpTag = 0
            End If
        Else
            tmpTag = 0
        End If
        TagGetLength = tmpTag
    End Function

    Public Function TagGetName(ByVal ImageID As Integer, ByVal TagNo As Integer) As String
        resetStatus()
        Dim tmpName As String
        tmpName = ""
        If TorreZoBitmapManager.IsValidGdPictureImage(ImageID) Then
            Dim tmpCount As Integer : tmpCount = TagCount(ImageID)
            If tmpCount >= TagNo And TagNo > 0 Then
                Dim tmpProp As cGDIPPropertyItem : tmpProp = TorreZoBitmapManager.PropertyItem(ImageID, TagNo, tmpCount)
                ' The display name comes from the property item itself. An invalid image or
                ' position leaves the initial "".
                tmpName = tmpProp.GetName
            End If
        End If
        TagGetName = tmpName
    End Function

    Public Function TagGetType(ByVal ImageID As Integer, ByVal TagNo As Integer) As TagType
        resetStatus()
        Dim tmpTagType As TagType
        If TorreZoBitmapManager.IsValidGdPictureImage(ImageID) Then
            Dim tmpCount As Integer : tmpCount = TagCount(ImageID)
            ' Positions outside 1..count, and invalid images, report TagTypeUndefined.
            If tmpCount >= TagNo And TagNo > 0 Then
                Dim tmpProp As cGDIPPropertyItem : tmpProp = TorreZoBitmapManager.PropertyItem(ImageID, TagNo, tmpCount)
                tmpTagType = tmpProp.ItemType
            Else
                tmpTagType = TagType.TagTypeUndefined
            End If
        Else
            tmpTagType = TagType.TagTypeUndefined
        End If
        TagGetType = tmpTagType
    End Function

    Public Function IPTCGetType(ByVal ImageID As Integer, ByVal TagNo As Integer) As TagType
        resetStatus()
        Dim ReturnType As TagType = 0
        ' The manager reports the type as an Integer through ByRef, so a plain Integer is passed
        ' and converted back to TagType afterwards.
        Dim tmpType As Integer = CInt(ReturnType)
        m_Stat = TorreZoBitmapManager.IPTCGetType(ImageID, TagNo, tmpType)
        ReturnType = CType(tmpType, TagType)
        Return ReturnType
    End Function

    Public Function TagGetValueString(ByVal ImageID As Integer, ByVal TagNo As Integer) As String
        resetStatus()
        ' Formatting the value as text is done entirely by the manager. m_Stat is not assigned and
        ' stays at its reset value.
        Dim Returned As String : Returned = TorreZoBitmapManager.TagGetValueString(ImageID, TagNo)
        Return Returned
    End Function

    Public Function IPTCGetValueString(ByVal ImageID As Integer, ByVal TagNo As Integer) As String
        resetStatus()
        Dim ReturnedValue As String = ""
        m_Stat = TorreZoBitmapManager.IPTCGetValueString(ImageID, TagNo, ReturnedValue)
        Return ReturnedValue
    End Function

    Public Function TagGetValueBytes(ByVal ImageID As Integer, ByVal TagNo As Integer, ByRef Data() As Byte) As Integer
        resetStatus()
        Dim cc As Integer = 0
        If TorreZoBitmapManager.IsValidGdPictureImage(ImageID) Then
            ' Calls the manager's TagsCount directly and ignores its status, so m_Stat is not
            ' changed by the count here.
            Dim tmpCount As Integer : TorreZoBitmapManager.TagsCount(ImageID, tmpCount)
            If tmpCount >= TagNo And TagNo > 0 Then
                Dim tmpProp As cGDIPPropertyItem : tmpProp = TorreZoBitmapManager.PropertyItem(ImageID, TagNo, tmpCount)
                ' The return is the length of Data after a successful GetData. When GetData fails,
                ' or the position is invalid, 0 is returned.
                If tmpProp.GetData(Data) Then cc = Data.Length
            End If
        End If
        Return cc
    End Function

    Public Function IPTCGetValueBytes(ByVal ImageID As Integer, ByVal TagNo As Integer, ByRef Data() As Byte) As String
        resetStatus()
        Dim ReturnedValue As String
        ReturnedValue = ""
        ' Both the string and the byte form of the record are fetched. The second assignment
        ' overwrites m_Stat, so the status reflects only the byte read.
        m_Stat = TorreZoBitmapManager.IPTCGetValueString(ImageID, TagNo, ReturnedValue)
        m_Stat = TorreZoBitmapManager.IPTCGetValueBytes(ImageID, TagNo, Data)
        Return ReturnedValue
    End Function

    Public Function TagSetValueBytes(ByVal ImageID As Integer, ByVal TagID As Tags, ByVal TagType As TagType, ByVal Data() As Byte) As TorreZoStatus
        resetStatus()
        ' The bytes and declared type are handed to the manager as they are. The byte count and
        ' type must agree for the tag to be meaningful.
        m_Stat = TorreZoBitmapManager.TagsSetValueB(ImageID, TagID, TagType, Data, True)
        Return m_Stat
    End Function

    Public Function TagSetValueString(ByVal ImageID As Integer, ByVal TagID As Tags, ByVal TagType As TagType, ByVal TagData As String) As TorreZoStatus
        resetStatus()
        ' The declared type picks the manager setter that parses TagData. Types without a case,
        ' such as TagTypeUndefined, give InvalidParameter and the image is not touched.
        Select Case TagType
            Case TagType.TagTypeASCII : m_Stat = TorreZoBitmapManager.TagSetString(ImageID, TagID, TagData, True)
            Case TagType.TagTypeByte : m_Stat = TorreZoBitmapManager.TagSetByte(ImageID, TagID, TagData, True, True)
            Case TagType.TagTypeLong : m_Stat = TorreZoBitmapManager.TagSetULong(ImageID, TagID, TagData, True)
            Case TagType.TagTypeShort : m_Stat = TorreZoBitmapManager.TagSetShort(ImageID, TagID, TagData, True)
            Case TagType.TagTypeSLong : m_Stat = TorreZoBitmapManager.TagSetSLong(ImageID, TagID, TagData, True)
            Case TagType.TagTypeRational : m_Stat = TorreZoBitmapManager.TagSetURational(ImageID, TagID, TagData, True)
            Case TagType.TagTypeSRational : m_Stat = TorreZoBitmapManager.TagSetSRational(ImageID, TagID, TagData, True)
            Case Else : m_Stat = TorreZoStatus.InvalidParameter
        End Select
        Return m_Stat
    End Function

    Public Function TwainGetAvailableBarCodeTypeCount() As Integer
        resetStatus()
        Dim ReturnValue As Integer = 0
        ' Every TWAIN call is gated by EnableGdTWAIN(True). When it fails the count stays 0.
        ' GDTWAIN_LoadCapValuesN fills GdTWAIN's value list for capability 4408 and returns how
        ' many values it holds.
        If EnableGdTWAIN(True) Then ReturnValue = GDTWAIN_LoadCapValuesN(4408, 1)
        Return ReturnValue
    End Function

    Public Function TwainGetAvailableBarCodeTypeNo(ByVal Number As Integer) As TwainBarCodeType
        resetStatus()
        Dim ReturnValue As Integer = 0
        Dim tmpType As Double = -1
        ' The list is reloaded on each call so that GDTWAIN_GetCapValueFromIdx reads current
        ' values. Number is 1-based and becomes a 0-based index, so Number 2 reads index 1.
        If EnableGdTWAIN(True) Then ReturnValue = GDTWAIN_LoadCapValuesN(4408, 1)
        If ReturnValue >= Number And Number > 0 Then
            tmpType = GDTWAIN_GetCapValueFromIdx(Number - 1)
        End If
        ' An out-of-range Number, or GdTWAIN being unavailable, returns -1 converted to
        ' TwainBarCodeType.
        TwainGetAvailableBarCodeTypeNo = tmpType
    End Function

    Public Function TwainBarCodeGetCount() As Integer
        resetStatus()
        TwainBarCodeGetCount = GDTWAIN_BarCodeCount()
    End Function

    Public Function TwainBarCodeGetValue(ByVal BarCodeNo As Integer) As String
        resetStatus()
        ' The barcode getters share one pattern. A 1-based BarCodeNo is checked against
        ' GDTWAIN_BarCodeCount and then passed to GdTWAIN as BarCodeNo - 1. The native string
        ' pointer is turned into a managed string by PtrToStr.
        If TwainBarCodeGetCount() >= BarCodeNo And BarCodeNo > 0 Then
            TwainBarCodeGetValue = PtrToStr(GDTWAIN_BarCodeValue(BarCodeNo - 1))
        Else
            TwainBarCodeGetValue = ""
        End If
    End Function

    Public Function TwainBarCodeGetType(ByVal BarCodeNo As Integer) As TwainBarCodeType
        resetStatus()
        Dim tmpType As TwainBarCodeType
        ' Out-of-range numbers return TWBT_3OF9, so callers cannot tell that default apart from a
        ' real 3-of-9 result without checking the count first.
        tmpType = TwainBarCodeType.TWBT_3OF9
        If TwainBarCodeGetCount() >= BarCodeNo And BarCodeNo > 0 Then
            TwainBarCodeGetType = GDTWAIN_BarCodeType(BarCodeNo - 1)
        Else
            TwainBarCodeGetType = tmpType
        End If
    End Function

    Public Function TwainBarCodeGetXPos(ByVal BarCodeNo As Integer) As Integer
        resetStatus()
        Dim tmpLong As Integer
        tmpLong = 0
        ' Positions default to 0 for out-of-range numbers, the same value a barcode at the origin
        ' would report.
        If TwainBarCodeGetCount() >= BarCodeNo And BarCodeNo > 0 Then
            TwainBarCodeGetXPos = GDTWAIN_BarCodeX(BarCodeNo - 1)
        Else
            TwainBarCodeGetXPos = tmpLong
        End If
    End Function

    Public Function TwainBarCodeGetYPos(ByVal BarCodeNo As Integer) As Integer
        resetStatus()
        Dim tmpLong As Integer : tmpLong = 0
        If TwainBarCodeGetCount() >= BarCodeNo And BarCodeNo > 0 Then
            TwainBarCodeGetYPos = GDTWAIN_BarCodeY(BarCodeNo - 1)
        Else
            TwainBarCodeGetYPos = tmpLong
        End If
    End Function

    Public Function TwainBarCodeGetConfidence(ByVal BarCodeNo As Integer) As Integer
        resetStatus()
        ' A confidence of -1 marks an out-of-range barcode number.
        Dim tmpLong As Integer : tmpLong = -1
        If TwainBarCodeGetCount() >= BarCodeNo And BarCodeNo > 0 Then
            TwainBarCodeGetConfidence = GDTWAIN_BarCodeConfidence(BarCodeNo - 1)
        Else
            TwainBarCodeGetConfidence = tmpLong
        End If
    End Function

    Public Function TwainBarCodeGetRotation(ByVal BarCodeNo As Integer) As TwainBarCodeRotation
        resetStatus()
        Dim tmpRotation As TwainBarCodeRotation
        If TwainBarCodeGetCount() >= BarCodeNo And BarCodeNo > 0 Then
            tmpRotation = GDTWAIN_BarCodeRotation(BarCodeNo - 1)
        Else
            ' Out-of-range numbers report TWBCOR_ROT0 and leave the function early.
            TwainBarCodeGetRotation = TwainBarCodeRotation.TWBCOR_ROT0
            Exit Function
        End If
        TwainBarCodeGetRotation = tmpRotation
    End Function

    ''' <summary>
    ''' Set by TwainAcquireToGdPictureImage so TwainAcquireToDib hands RAW buffers back to it.
    ''' </summary>
    Private m_TwainAcceptRaw As Boolean

    Public Function TwainAcquireToGdPictureImage(ByVal HANDLE As IntPtr) As Integer
        resetStatus()
        If CheckLicenseTwain() = False Then m_Stat = TorreZoStatus.InvalidLicense : Return False
        Dim ReturnedImageID As Integer = 0
        ' The flag is raised only for this one call, so RAW buffers reach this method while other
        ' callers of TwainAcquireToDib have them freed.
        m_TwainAcceptRaw = True
        Dim dibHandle As IntPtr = TwainAcquireToDib(HANDLE)
        m_TwainAcceptRaw = False
        Dim RAWBufferBitmap As IntPtr = Nothing
        ' A file transfer leaves no DIB, so that case takes its own branch and reads the file
        ' whose path TwainAcquireToDib stored.
        If GDTWAIN_LastTransferMode() <> TwainTransferModes.TWSX_FILE Then
            If dibHandle <> Nothing Then
                'Lecture du DIB
                If GDTWAIN_LastDibIsRAW() = 0 Then
                    ' A non-RAW result is a regular GDI DIB and is loaded as-is.
                    m_Stat = TorreZoBitmapManager.LoadFromGdiDib(ReturnedImageID, dibHandle, True, True)
                Else
                    ' RAW data carries no DIB header, so its bits-per-pixel picks the GDI+
                    ' PixelFormat. For example 24 maps to Format24bppRgb and 48 to Format48bppRgb.
                    ' Any other depth leaves Undefined and no bitmap is built.
                    Dim tmpBPP As Integer = GDTWAIN_LastRAWBPP()
                    Dim tmpPixelFormat As PixelFormat = PixelFormat.Undefined
                    If tmpBPP = 1 Then
                        tmpPixelFormat = Imaging.PixelFormat.Format1bppIndexed
                    ElseIf tmpBPP = 4 Then
                        tmpPixelFormat = Imaging.PixelFormat.Format4bppIndexed
                    ElseIf tmpBPP = 8 Then
                        tmpPixelFormat = Imaging.PixelFormat.Format8bppIndexed
                    ElseIf tmpBPP = 16 Then
                        tmpPixelFormat = Imaging.PixelFormat.Format16bppRgb555
                    ElseIf tmpBPP = 24 Then
                        tmpPixelFormat = Imaging.PixelFormat.Format24bppRgb
                    ElseIf tmpBPP = 32 Then
                        tmpPixelFormat = Imaging.PixelFormat.Format32bppRgb
                    ElseIf tmpBPP = 48 Then
                        tmpPixelFormat = Imaging.PixelFormat.Format48bppRgb
                    ElseIf tmpBPP = 64 Then
                        tmpPixelFormat = Imaging.PixelFormat.Format64bppArgb
                    End If
                    If tmpPixelFormat <> Imaging.PixelFormat.Undefined Then
                        'Création d'une TorreZoImage
                        m_Stat = TorreZoBitmapManager.CreateBitmapFromScan0(CInt(GDTWAIN_LastRAWWidth()), CInt(GDTWAIN_LastRAWHeight()), CInt(GDTWAIN_LastRAWStride()), tmpPixelFormat, dibHandle, ReturnedImageID, True)
                        ' Resolution is copied from the RAW metadata only when the bitmap was
                        ' created. A plain DIB carries its own resolution.
                        If m_Stat = TorreZoStatus.OK Then TorreZoBitmapManager.SetResolution(ReturnedImageID, CSng(GDTWAIN_LastRAWResX()), CSng(GDTWAIN_LastRAWResY()), False)
                    End If
                End If
                ' On failure the native buffer is released with GDTWAIN_FreeNative. On success it
                ' is not freed here.
                If m_Stat <> TorreZoStatus.OK Then GDTWAIN_FreeNative(dibHandle)
            Else
                ' A null handle outside file transfer overwrites whatever status TwainAcquireToDib
                ' left with a generic TwainError.
                m_Stat = TorreZoStatus.TwainError
            End If
        Else
            'Lecture du fichier
            If GDTWAIN_UserClosedSource() Then
                m_Stat = TorreZoStatus.TwainTransferCanceled
            ElseIf GDTWAIN_XferFail() Then
                m_Stat = TorreZoStatus.TwainTransferError
            Else
                ReturnedImageID = CreateGdPictureImageFromFile(m_TwainFilePath, True)
            End If
            ' The temporary transfer file is removed whatever the outcome. Delete errors are
            ' ignored and do not change m_Stat.
            Try
                If File.Exists(m_TwainFilePath) = True Then File.Delete(m_TwainFilePath)
            Catch
            End Try
        End If
        Return ReturnedImageID
    End Function

    Public Function TwainAcquireToGdPictureImage(ByVal HANDLE As Integer) As Integer
        resetStatus()
        ' A numeric window handle is wrapped in an IntPtr and passed to the IntPtr overload.
        Return TwainAcquireToGdPictureImage(New IntPtr(HANDLE))
    End Function

    Public Function TwainAcquireToDib(ByVal HANDLE As IntPtr) As IntPtr
        resetStatus()
        Dim ReturnHandle As IntPtr
        ' On a license failure ReturnHandle still holds its default value, the zero IntPtr.
        If CheckLicenseTwain() = False Then m_Stat = TorreZoStatus.InvalidLicense : Return ReturnHandle
        If EnableGdTWAIN(True) Then
            ' GDTWAIN_Unlock is called before every acquisition, ahead of any other GdTWAIN
            ' transfer call in this method.
            GdTwainImports.GDTWAIN_Unlock(12543, 69, 13343, 1343)
            Try
                ' The transfer mode is set only when the source is just open. In other states the
                ' mode already in place is kept.
                If TwainGetState() = TwainStatus.TWAIN_SOURCE_OPEN Then GdTwainImports.GDTWAIN_SetTransferMode(0)
                ' A fresh temporary path is made for each acquisition. Paths longer than 255
                ' characters are cut to their first 255, so a 300-character path loses its last
                ' 45.
                m_TwainFilePath = GetNewTmpFile(False)
                If Len(m_TwainFilePath) > 255 Then m_TwainFilePath = Mid(m_TwainFilePath, 1, 255)
                ' The path is registered even for a native request, so a source that switches to
                ' file transfer has somewhere to write.
                GdTwainImports.GDTWAIN_SetFilePathTransfer(m_TwainFilePath)
                ReturnHandle = GdTwainImports.GDTWAIN_AcquireNative(HANDLE)
                ' The source may use file transfer even though a native transfer was requested. In
                ' that case no DIB is returned, but m_TwainFilePath keeps the reported path plus
                ' "_". TwainAcquireToTorreZoImage reads the image from that path, which is why it
                ' checks the last transfer mode itself.
                If GdTwainImports.GDTWAIN_LastTransferMode() = TwainTransferModes.TWSX_FILE Then
                    m_TwainFilePath = PtrToStr(GDTWAIN_GetFilePathTransfer()) + "_"
                    m_Stat = TorreZoStatus.TwainInvalidTransferMode
                Else
                    If ReturnHandle <> Nothing Then
                        ' RAW buffers are returned only to TwainAcquireToGdPictureImage. For other
                        ' callers they are freed with GlobalFree and reported as an invalid
                        ' transfer mode.
                        If GdTwainImports.GDTWAIN_LastDibIsRAW() AndAlso Not m_TwainAcceptRaw Then
                            WinApiInvokes.GlobalFree(ReturnHandle) : ReturnHandle = Nothing
                            m_Stat = TorreZoStatus.TwainInvalidTransferMode
                        End If
                    Else
                        ' With no handle, the status tells apart a user cancel, a reported
                        ' transfer failure and any other error, in that order of checks.
                        If GDTWAIN_UserClosedSource() Then
                            m_Stat = TorreZoStatus.TwainTransferCanceled
                        ElseIf GDTWAIN_XferFail() Then
                            m_Stat = TorreZoStatus.TwainTransferError
                        Else
                            m_Stat = TorreZoStatus.TwainError
                        End If
                    End If
                End If
            Catch
                ' Any exception from the native calls becomes TwainError with a zero handle, so
                ' callers never see the exception.
                m_Stat = TorreZoStatus.TwainError : ReturnHandle = Nothing
            End Try
        Else
            ' WrongGdTwainVersion is reported whenever EnableGdTWAIN(True) returns False.
            m_Stat = TorreZoStatus.WrongGdTwainVersion
        End If
        Return ReturnHandle
    End Function

    Public Function TwainAcquireToFile(ByVal FilePath As String, ByVal HANDLE As IntPtr) As TorreZoStatus
        Dim tmpDIBHandle As IntPtr
        resetStatus()
        If CheckLicenseTwain() = False Then m_Stat = TorreZoStatus.InvalidLicense : Return m_Stat
        If EnableGdTWAIN(True) Then
            ' Requires TWAIN state 4 or higher, that is at least an open source in the TWAIN state
            ' numbering. Otherwise BadTwainState is returned without acquiring.
            If TwainGetState() >= 4 Then
                GdTwainImports.GDTWAIN_Unlock(12543, 69, 13343, 1343)
                ' File transfer is forced here, unlike TwainAcquireToDib. The handle returned by
                ' the acquire call matters only if the source falls back to native transfer.
                GdTwainImports.GDTWAIN_SetTransferMode(TwainTransferModes.TWSX_FILE)
                m_TwainFilePath = GetNewTmpFile(False)
                If Len(m_TwainFilePath) > 255 Then m_TwainFilePath = Mid(m_TwainFilePath, 1, 255)
                GdTwainImports.GDTWAIN_SetFilePathTransfer(m_TwainFilePath)
                tmpDIBHandle = GdTwainImports.GDTWAIN_AcquireNative(HANDLE)
                If GdTwainImports.GDTWAIN_LastTransferMode() = TwainTransferModes.TWSX_FILE Then
                    If GdTwainImports.GDTWAIN_UserClosedSource() Then
                        m_Stat = TorreZoStatus.TwainTransferCanceled
                    ElseIf GdTwainImports.GDTWAIN_XferFail() Then
                        m_Stat = TorreZoStatus.TwainTransferError
                    Else
                        ' The file is looked for at the reported path plus "_", matching the path
                        ' TwainAcquireToDib builds for file transfers.
                        m_TwainFilePath = PtrToStr(GDTWAIN_GetFilePathTransfer()) + "_"
                        If File.Exists(m_TwainFilePath) Then
                            'Copy
                            ' Copy and delete errors are swallowed. Success needs a copy that did
                            ' not throw and FilePath existing afterwards. The temporary file is
                            ' deleted either way.
                            Dim Copied As Boolean = False
                            Try
                                FileCopy(m_TwainFilePath, FilePath)
                                Copied = True
                            Catch
                            End Try
                            Try
                                File.Delete(m_TwainFilePath)
                            Catch
                            End Try
                            If Copied AndAlso File.Exists(FilePath) Then
                                'OK
                            Else
                                m_Stat = TorreZoStatus.TwainError
                            End If
                        Else
                            ' No file at the expected path after a transfer that neither failed
                            ' nor was cancelled gives TwainError.
                            m_Stat = TorreZoStatus.TwainError
                        End If
                    End If
                Else
                    ' If the source delivered a native DIB instead of a file, the handle is
                    ' released with GlobalFree and the call reports an invalid transfer mode.
                    If tmpDIBHandle <> Nothing Then WinApiInvokes.GlobalFree(tmpDIBHandle)
                    m_Stat = TorreZoStatus.TwainInvalidTransferMode
                End If
            Else
                m_Stat = TorreZoStatus.BadTwainState
            End If
        Else
            m_Stat = TorreZoStatus.WrongGdTwainVersion
        End If
        Return m_Stat
    End Function

    Public Function TwainAcquireToFile(ByVal FilePath As String, ByVal HANDLE As Integer) As TorreZoStatus
        resetStatus()
        ' A numeric window handle is wrapped in an IntPtr for the main overload.
        Return TwainAcquireToFile(FilePath, New IntPtr(HANDLE))
    End Function

    Public Sub TwainSetInternalBehaviour(ByVal OptionID As Integer, ByVal Enable As Boolean)
        resetStatus()
        ' IIf returns Object, so 1 or 0 is converted implicitly to the integer flag GdTWAIN
        ' expects.
        If EnableGdTWAIN(True) Then GdTwainImports.GDTWAIN_SetInternalBehaviour(OptionID, IIf(Enable, 1, 0))
    End Sub

    Public Function TwainLogStart(ByVal LogPath As String) As Boolean
        resetStatus()
        ' AndAlso keeps GDTWAIN_StartLog from running when GdTWAIN is unavailable. Only a return
        ' of 1 counts as success.
        TwainLogStart = EnableGdTWAIN(True) AndAlso GdTwainImports.GDTWAIN_StartLog(LogPath) = 1
    End Function

    Public Sub TwainLogStop()
        ' Neither resets the status nor checks EnableGdTWAIN before stopping the log.
        GdTwainImports.GDTWAIN_StopLog()
    End Sub

    Public Function TwainSaveConfiguration(ByVal FilePath As String) As Boolean
        resetStatus()
        Dim ReturnBoolean As Boolean = False
        If EnableGdTWAIN(True) Then
            Dim BufferSize As Integer = 0
            Dim CData As IntPtr = IntPtr.Zero
            ' GdTWAIN fills both the buffer size and a native pointer. A return of 1 means both
            ' are usable.
            ReturnBoolean = (GdTwainImports.GDTWAIN_GetCustomDSData(BufferSize, CData) = 1)
            If ReturnBoolean Then
                Dim BufferData() As Byte = Nothing
                ' The data is copied into a managed array and the native buffer freed before the
                ' file write, so the buffer is released even if ByteToFile fails.
                PtrToBytes(CData, BufferSize, BufferData, False)
                GdTwainImports.GDTWAIN_Free(CData)
                m_Stat = ByteToFile(FilePath, BufferData)
                ' Success needs both the read from GdTWAIN and the file write. A write failure
                ' also leaves its status in m_Stat.
                ReturnBoolean = (m_Stat = TorreZoStatus.OK)
            End If
        End If
        TwainSaveConfiguration = ReturnBoolean
    End Function

    Public Function TwainSaveConfiguration(ByRef Data() As Byte) As Boolean
        resetStatus()
        Dim ReturnBoolean As Boolean = False
        If EnableGdTWAIN(True) Then
            Dim BufferSize As Integer = 0
            Dim CData As IntPtr = IntPtr.Zero
            ReturnBoolean = (GdTwainImports.GDTWAIN_GetCustomDSData(BufferSize, CData) = 1)
            ' In a single-line If, every statement after Then is conditional, so PtrToBytes and
            ' GDTWAIN_Free both run only when the read succeeded.
            If ReturnBoolean Then PtrToBytes(CData, BufferSize, Data, False) : GdTwainImports.GDTWAIN_Free(CData)
        End If
        TwainSaveConfiguration = ReturnBoolean
    End Function

    Public Function TwainLoadConfiguration(ByVal FilePath As String) As Boolean
        resetStatus()
        Dim ReturnBoolean As Boolean = True
        ' Both failure paths give False: GdTWAIN unavailable, or GdTWAIN not returning 1 while
        ' loading the file.
        If EnableGdTWAIN(True) Then ReturnBoolean = (GdTwainImports.GDTWAIN_SetCustomDSDataFromFile(FilePath) = 1) Else ReturnBoolean = False
        Return ReturnBoolean
    End Function

    Public Function TwainLoadConfiguration(ByVal Data() As Byte) As Boolean
        resetStatus()
        Dim ReturnBoolean As Boolean = False
        If EnableGdTWAIN(True) Then
            ' Nothing or an empty array returns False without calling GdTWAIN.
            If Data IsNot Nothing AndAlso Data.Length > 0 Then
                ' The bytes are copied into native memory for the call and freed with GlobalFree
                ' right afterwards, whatever the result.
                Dim CData As IntPtr = BytesToPtr(Data)
                ReturnBoolean = (GdTwainImports.GDTWAIN_SetCustomDSData(Data.Length, CData) = 1)
                WinApiInvokes.GlobalFree(CData)
            End If
        End If
        Return ReturnBoolean
    End Function

    Public Function TwainCloseSource() As Boolean
        resetStatus()
        If EnableGdTWAIN(True) Then
            ' Only a return of 1 sets True. Otherwise the function name keeps its default False.
            If CBool(GdTwainImports.GDTWAIN_CloseSource() = 1) Then
                TwainCloseSource = True
            End If
            ' The source manager is unloaded after the close attempt whether or not the close
            ' succeeded.
            TwainUnloadSourceManager(IntPtr.Zero)
        Else : TwainCloseSource = False
        End If
    End Function


    Public Function TwainCloseSourceManager(ByVal HANDLE As IntPtr) As Boolean
        resetStatus()
        If EnableGdTWAIN(True) Then
            ' Returns True only when GdTWAIN returns 1. A numeric-handle overload forwards here.
            Return (GdTwainImports.GDTWAIN_CloseSourceManager(HANDLE) = 1)
        Else
            TwainCloseSourceManager = False
        End If
    End Function

    Public Function TwainCloseSourceManager(ByVal HANDLE As Integer) As Boolean
        resetStatus()
        Return TwainCloseSourceManager(New IntPtr(HANDLE))
    End Function

    Public Sub TwainSetAutoSourceClose(ByVal AutoSourceClose As Boolean)
        If EnableGdTWAIN(True) Then
            ' Only forwards the flag to GdTWAIN. m_Stat is not reset, and nothing happens when
            ' GdTWAIN is unavailable.
            GdTwainImports.GDTWAIN_AutoSourceClose(IIf(AutoSourceClose, 1, 0))
        End If
    End Sub

    Public Function TwainDisableSource() As Boolean
        resetStatus()
        If EnableGdTWAIN(True) Then
            ' Returns True only when GdTWAIN reports 1 for disabling the source.
            Return (GdTwainImports.GDTWAIN_DisableSource() = 1)
        Else
            TwainDisableSource = False
        End If
    End Function

    Public Function TwainEnableDuplex(ByVal Duplex As Boolean) As Boolean
        resetStatus()
        If EnableGdTWAIN(True) Then
            ' The Boolean becomes 1 or 0 for GdTWAIN. Success is a return of 1.
            Return (GdTwainImports.GDTWAIN_EnableDuplex(IIf(Duplex, 1, 0)) = 1)
        Else
            TwainEnableDuplex = False
        End If
    End Function

    Public Function TwainEnableImprinter(ByVal Enabled As Boolean) As Boolean
        resetStatus()
        If EnableGdTWAIN(True) Then
            ' The imprinter is switched through CAP_PRINTERENABLED, using the item type the source
            ' reports for that capability. When GdTWAIN is unavailable the function returns its
            ' default False.
            TwainEnableImprinter = TwainSetCapCurrentNumeric(TwainCapabilities.CAP_PRINTERENABLED, TwainGetCapItemType(TwainCapabilities.CAP_PRINTERENABLED), IIf(Enabled, 1, 0))
        End If
    End Function

End Class
