Imports System.Runtime.InteropServices.ComTypes
Imports System.Runtime.InteropServices
Imports System.Math
Imports System.Drawing.Imaging
Imports TorsaLio.GdPictureImaging
Imports TorsaLio.Globals
Imports TorsaLio.FiltersLibImports.modFiltersDll
Imports TorsaLio.ImageMGRGlobals
Imports TorsaLio.TypesLight
Imports TorsaLio.Tesseract3
Imports TorsaLio.Tesseract3.GdPictureTesseract3Invokes
Imports TorsaLio.GdPictureBarcodeReader
Imports TorsaLio.WIACanon.RC_str
Imports TorsaLio.WIACanon.ED_flg
Imports TorsaLio.WIACanon.ES_const
Imports TorsaLio.GdPicturePDF
Imports TorsaLio.GdPictureAPIForWPF

Partial Public NotInheritable Class GdPictureImaging

#Region "Dim"
#End Region


#Region "Freeprocedure"


    ''' <summary>
    '''   Converts a GDI+ <see cref = "Bitmap" /> to a 1 bit per pixel <see cref = "PixelFormat.Format1bppIndexed" /> <see cref = "Bitmap" />.
    ''' </summary>
    ''' <param name = "ImageID"> an integer value of a valid and unlocked image returned by
    ''' <see cref = "BO_CreateGdPictureImage_UNICODE(String, out PdfPage)" />, <see cref = "BO_CreateGdPictureImage_UNICODE(Byte[], out PdfPage)" /> or <see cref = "BO_CreateGdPictureImageFromDirectCam" /> methods. </param>
    ''' <param name = "Threshold">
    ''' a Byte value designating the color that is black in the original image. Colors greater or equal to the Threshold argument are changed to white otherwise black.
    ''' </param>
    ''' <returns>
    '''   a GdPictureStatus enumeration value
    ''' </returns>
    Public Function ConvertTo1Bpp(ByVal ImageID As Integer, ByVal Threshold As Byte) As GdPictureStatus
        resetStatus()
        ' An invalid ID, or an image that is already 1 bpp, is left untouched. No status is set
        ' for it here, so the status is returned as reset.
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            Dim PixFormat As Integer = GetBitDepth(ImageID)
            If PixFormat <> 1 Then

                ' The threshold filter is given only 8, 24 or 32 bpp data. An 8-bit image goes in
                ' as is only when it has a 256-entry gray palette, and any other 8-bit palette is
                ' expanded to 24 bpp first.
                If PixFormat = 8 AndAlso (GdPictureBitmapManager.HasGrayPalette256(ImageID) = False) Then
                    m_Stat = ConvertTo24BppRGB(ImageID)
                    If m_Stat = GdPictureStatus.OK Then PixFormat = 24
                End If

                ' Any other depth, such as 4, 16, 48 or 64 bpp, is also expanded to 24 bpp. The
                ' check is skipped if the palette expansion above already failed, so a failed
                ' conversion never reaches the filter.
                If ((m_Stat = GdPictureStatus.OK) And Not (PixFormat = 32) And Not (PixFormat = 24) And Not (PixFormat = 8)) Then
                    m_Stat = ConvertTo24BppRGB(ImageID)
                    PixFormat = 24
                End If
                If m_Stat = GdPictureStatus.OK Then
                    Dim TempImageID As Integer = CreateNewGdPictureImage(GetWidth(ImageID), GetHeight(ImageID), CType(1, Short), Color.Black)
                    ' An ID of zero counts as a failed creation and is reported as OutOfMemory.
                    ' The source image is left unchanged.
                    If TempImageID Then
                        Dim Scan0Src, Scan0Dest As IntPtr
                        Dim SrcProp As BitmapProperties
                        Dim StrideSrc, StrideDest As Integer
                        GdPictureBitmapManager.GetScan0(ImageID, Scan0Src, True)
                        GdPictureBitmapManager.GetScan0(TempImageID, Scan0Dest, False)
                        GdPictureBitmapManager.GetImageStride(ImageID, StrideSrc)
                        GdPictureBitmapManager.GetImageStride(TempImageID, StrideDest)
                        GDPICTUREFILTERS_Threshold(Scan0Src, PixFormat, StrideSrc, Scan0Dest, StrideDest, GetWidth(ImageID), GetHeight(ImageID), Threshold)
                        ' Properties are read from the source and applied to the 1-bit image
                        ' before it replaces the source under the same ID. m_PreserveTags decides
                        ' which tags are carried over.
                        SrcProp = GetBitmapProperties(ImageID, m_PreserveTags)
                        SetBitmapProperties(TempImageID, SrcProp)
                        GdPictureBitmapManager.UpdateGdPictureImage(ImageID, TempImageID)
                    Else
                        m_Stat = GdPictureStatus.OutOfMemory
                    End If
                End If
            End If
        End If
        Return m_Stat
    End Function
  

    ''' <summary>
    '''   Converts a GDI+ <see cref = "Bitmap" /> to a 1 bit per pixel <see cref = "PixelFormat.Format1bppIndexed" /> <see cref = "Bitmap" />.
    ''' </summary>
    ''' <param name = "ImageID"> an integer value of a valid and unlocked image returned by
    ''' <see cref = "BO_CreateGdPictureImage_UNICODE(String, out PdfPage)" />, <see cref = "BO_CreateGdPictureImage_UNICODE(Byte[], out PdfPage)" /> or <see cref = "BO_CreateGdPictureImageFromDirectCam" /> methods. </param>
    ''' <returns>
    '''   a GdPictureStatus enumeration value
    ''' </returns>
    Public Function ConvertTo1BppFast(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            Dim PixFormat As Integer = GetBitDepth(ImageID)
            If PixFormat <> 1 Then
                If PixFormat = 8 AndAlso (GdPictureBitmapManager.HasGrayPalette256(ImageID) = False) Then
                    m_Stat = ConvertTo24BppRGB(ImageID)
                    If m_Stat = GdPictureStatus.OK Then PixFormat = 24
                End If

                If ((m_Stat = GdPictureStatus.OK) And Not (PixFormat = 32) And Not (PixFormat = 24) And Not (PixFormat = 8)) Then
                    m_Stat = ConvertTo24BppRGB(ImageID)
                    PixFormat = 24
                End If
                If m_Stat = GdPictureStatus.OK Then
                    Dim TempImageID As Integer = CreateNewGdPictureImage(GetWidth(ImageID), GetHeight(ImageID), CType(1, Short), Color.Black)
                    If TempImageID Then
                        Dim Scan0Src, Scan0Dest As IntPtr
                        Dim SrcProp As BitmapProperties
                        Dim StrideSrc, StrideDest As Integer
                        GdPictureBitmapManager.GetScan0(ImageID, Scan0Src, True)
                        GdPictureBitmapManager.GetScan0(TempImageID, Scan0Dest, False)
                        GdPictureBitmapManager.GetImageStride(ImageID, StrideSrc)
                        GdPictureBitmapManager.GetImageStride(TempImageID, StrideDest)
                        ' This is the same pipeline as ConvertTo1Bpp, except that the filter call
                        ' takes no threshold argument.
                        GDPICTUREFILTERS_ThresholdFast(Scan0Src, PixFormat, StrideSrc, Scan0Dest, StrideDest, GetWidth(ImageID), GetHeight(ImageID))
                        SrcProp = GetBitmapProperties(ImageID, m_PreserveTags)
                        SetBitmapProperties(TempImageID, SrcProp)
                        GdPictureBitmapManager.UpdateGdPictureImage(ImageID, TempImageID)
                    Else
                        m_Stat = GdPictureStatus.OutOfMemory
                    End If
                End If
            End If
        End If
        Return m_Stat
    End Function

    ''' <summary>
    '''   Converts a GDI+ <see cref = "Bitmap" /> to a 4-bit <see cref = "PixelFormat.Format4bppIndexed" /> <see cref = "Bitmap" /> using only the 16 first colors.
    ''' </summary>
    ''' <param name = "ImageID"> an integer value of a valid and unlocked image returned by
    ''' <see cref = "BO_CreateGdPictureImage_UNICODE(String, out PdfPage)" />, <see cref = "BO_CreateGdPictureImage_UNICODE(Byte[], out PdfPage)" /> or <see cref = "BO_CreateGdPictureImageFromDirectCam" /> methods. </param>
    ''' <returns>
    '''   a GdPictureStatus enumeration value
    ''' </returns>
    '''<remarks>This methods uses light weight conversion algorithms</remarks>
    Public Function ConvertTo4Bpp16(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            Dim TempLongPtr As Integer
            Dim Palette As modTypes.ColorPaletteARGB
            Dim Xcstride As Integer
            Dim BytArrStride As Integer
            Dim BitmpLckDesc32 As modTypes.BitmapData
            Dim XcARGB() As modTypes.ColorARGB = Nothing
            Dim NewTempID, YcIter, XcIter, TempIndex, FinalIndex, MinIndex As Integer
            Dim YcColor, GcColor, BcColor As Byte
            Dim MinValue, DiffVal As Integer
            Dim XcRect As modTypes.RECT
            Dim NewIntLUT() As Integer = New Integer(255) {}
            Dim NewByteLUT() As Byte = New Byte(15) {}
            Dim BytArr() As Byte = Nothing
            Dim NewHeight As Integer
            Dim NewWidth As Integer
            Dim BitmpLckDesc04 As modTypes.BitmapData
            Dim SrcProp As BitmapProperties
            '''''Get the original bitmap properties = may contain resolution, info, etc... 
            SrcProp = GetBitmapProperties(ImageID, m_PreserveTags)
            NewWidth = GetWidth(ImageID)
            NewHeight = GetHeight(ImageID)
            XcRect.Top = 0
            XcRect.Bottom = NewHeight
            XcRect.LeftRect = 0
            XcRect.RightRect = GetWidth(ImageID)
            Palette.Initialize()
            Palette.flags = Imaging.PaletteFlags.Halftone
            Palette.Count = 16
            ' Every entry is opaque, and entry 15 is white. Entry 0 gets no colour of its own and
            ' keeps the values left by Initialize.
            For YcIter = 0 To Palette.Count - 1
                Palette.Entries(YcIter).Alpha = 255
                If YcIter = 15 Then
                    Palette.Entries(YcIter).Blue = 255
                    Palette.Entries(YcIter).Green = 255
                    Palette.Entries(YcIter).Red = 255
                End If
            Next
            ' Entries 1 to 7 are half-intensity (128) mixes, entry 8 is a light gray at 192, and
            ' entries 9 to 14 are the same mixes at full intensity (255). The matching below
            ' searches all 16 entries in this order.
            Palette.Entries(1).Blue = 128
            Palette.Entries(2).Green = 128
            Palette.Entries(3).Blue = 128
            Palette.Entries(3).Green = 128
            Palette.Entries(4).Red = 128
            Palette.Entries(5).Blue = 128
            Palette.Entries(5).Red = 128
            Palette.Entries(6).Green = 128
            Palette.Entries(6).Red = 128
            Palette.Entries(7).Red = 128
            Palette.Entries(7).Green = 128
            Palette.Entries(7).Blue = 128
            Palette.Entries(8).Red = 192
            Palette.Entries(8).Green = 192
            Palette.Entries(8).Blue = 192
            Palette.Entries(9).Blue = 255
            Palette.Entries(10).Green = 255
            Palette.Entries(11).Blue = 255
            Palette.Entries(11).Green = 255
            Palette.Entries(12).Red = 255
            Palette.Entries(13).Blue = 255
            Palette.Entries(13).Red = 255
            Palette.Entries(14).Green = 255
            Palette.Entries(14).Red = 255
            BitmpLckDesc32.stride = GdPictureBitmapManager.GetStrideNext32(GetWidth(ImageID), 32)
            Try
                ' A failed allocation is reported as OutOfMemory instead of throwing, and every
                ' later step is gated on m_Stat.
                XcARGB = New modTypes.ColorARGB((GetWidth(ImageID) * NewHeight) - 1) {}
            Catch
                m_Stat = GdPictureStatus.OutOfMemory
            End Try
            If m_Stat = GdPictureStatus.OK Then
                Dim P0 As GCHandle = GCHandle.Alloc(XcARGB, GCHandleType.Pinned)
                BitmpLckDesc32.scan0 = P0.AddrOfPinnedObject
                ' Squares of 0 to 255 turn the per-channel distances into a squared Euclidean
                ' distance in RGB. Alpha is ignored in the match.
                For YcIter = 0 To 255
                    NewIntLUT(YcIter) = YcIter * YcIter
                Next
                For YcIter = 0 To 15
                    NewByteLUT(YcIter) = CByte(YcIter * 16)
                Next
                ' GDI+ copies the source into the pinned XcARGB buffer as premultiplied 32 bpp, so
                ' a partly transparent pixel is matched by its alpha-scaled colour. One ColorARGB
                ' per pixel fills each 32 bpp row with no padding, which is why FinalIndex can
                ' walk the buffer linearly.
                m_Stat = GdPictureBitmapManager.BitmapLockBits(ImageID, XcRect, ImageLockMode.UserInputBuffer Or ImageLockMode.ReadOnly, PixelFormat.Format32bppPArgb, BitmpLckDesc32, True)
                If m_Stat = GdPictureStatus.OK Then
                    m_Stat = GdPictureBitmapManager.CreateBitmapFromScan0(GetWidth(ImageID), NewHeight, 0, PixelFormat.Format4bppIndexed, Nothing, NewTempID, False)
                    If m_Stat = GdPictureStatus.OK Then
                        GdPictureBitmapManager.SetImagePaletteARGB(NewTempID, Palette)
                        ' GDI+ pads rows to whole 4-byte units, so 4 bpp pixels need a padded
                        ' stride. With width 5, the 3 bytes of nibbles sit in a 4-byte row.
                        Xcstride = GdPictureBitmapManager.GetStrideNext32(GetWidth(ImageID), 4)
                        BytArrStride = Xcstride * NewHeight
                        Try
                            BytArr = New Byte(BytArrStride - 1) {}
                        Catch
                            m_Stat = GdPictureStatus.OutOfMemory
                        End Try
                        If m_Stat = GdPictureStatus.OK Then
                            FinalIndex = 0
                            For YcIter = 1 To NewHeight
                                For XcIter = 1 To GetWidth(ImageID)
                                    With XcARGB(FinalIndex)
                                        YcColor = .Red
                                        GcColor = .Green
                                        BcColor = .Blue
                                        ' Starts at Integer.MaxValue so the first palette entry
                                        ' always becomes the initial best. The largest real
                                        ' distance is 3 * 255^2 = 195075, well inside Integer.
                                        MinValue = Integer.MaxValue
                                        MinIndex = 0
                                        For TempIndex = 0 To 16 - 1
                                            With Palette.Entries(TempIndex)
                                                DiffVal = Abs(CInt(.Blue) - BcColor) : DiffVal = NewIntLUT(DiffVal)
                                                DiffVal = DiffVal + NewIntLUT(Abs(CInt(.Red) - YcColor))
                                                DiffVal = DiffVal + NewIntLUT(Abs(CInt(.Green) - GcColor))
                                                If DiffVal < MinValue Then
                                                    ' On an exact match the loop counter is forced to
                                                    ' its last value, so the Next ends the search early.
                                                    ' Ties otherwise keep the lowest index because only
                                                    ' a strictly smaller distance replaces the best.
                                                    If DiffVal = 0 Then
                                                        MinIndex = TempIndex
                                                        TempIndex = 15
                                                    Else
                                                        MinValue = DiffVal
                                                        MinIndex = TempIndex
                                                    End If
                                                End If
                                            End With
                                        Next
                                        ' Odd 1-based columns are the first pixel of a pair and go
                                        ' in the high nibble (index * 16). Even columns stay in
                                        ' the low nibble, which is the 4 bpp layout.
                                        If (XcIter Mod 2) = 1 Then
                                            MinIndex = NewByteLUT(MinIndex)
                                        End If
                                        ' Byte offset of this pixel's nibble: row start plus
                                        ' ceil(XcIter / 2) - 1, because Int of a negative number
                                        ' rounds down, so -Int(-x) is the ceiling. With stride 4,
                                        ' YcIter 3 and XcIter 5 this gives 4*2 - Int(-2.5) - 1 = 8
                                        ' + 3 - 1 = 10, and XcIter 6 lands on the same byte.
                                        TempLongPtr = CInt(Xcstride * (YcIter - 1) - Int(-(XcIter / 2)) - 1)
                                        ' Adding works as a bitwise OR only because the array
                                        ' starts zeroed and each nibble is written once. The high
                                        ' nibble is at most 240 and the low one at most 15, so the
                                        ' sum never passes 255 and CByte cannot overflow.
                                        BytArr(TempLongPtr) = BytArr(TempLongPtr) + CByte(MinIndex)
                                    End With
                                    FinalIndex = FinalIndex + 1
                                Next
                            Next
                            BitmpLckDesc04.Height = NewHeight
                            BitmpLckDesc04.Width = GetWidth(ImageID)
                            BytArrStride = GdPictureBitmapManager.GetStrideNext32(GetWidth(ImageID), 4)
                            BitmpLckDesc04.stride = BytArrStride
                            Dim P1 As GCHandle = GCHandle.Alloc(BytArr, GCHandleType.Pinned)
                            BitmpLckDesc04.scan0 = P1.AddrOfPinnedObject
                            ' With UserInputBuffer and WriteOnly, GDI+ takes its data from BytArr,
                            ' so the array must be fully packed before this lock. The pixels are
                            ' only committed to the new bitmap by the unlock that follows.
                            m_Stat = GdPictureBitmapManager.BitmapLockBits(NewTempID, XcRect, ImageLockMode.UserInputBuffer Or ImageLockMode.WriteOnly, PixelFormat.Format4bppIndexed, BitmpLckDesc04, True)
                            If m_Stat = GdPictureStatus.OK Then
                                ' A failed unlock means the pixels may not have been written, so
                                ' the new bitmap is discarded and the source keeps its original
                                ' data.
                                m_Stat = GdPictureBitmapManager.BitmapUnlockBits(NewTempID, BitmpLckDesc04)
                                GdPictureBitmapManager.BitmapUnlockBits(ImageID, BitmpLckDesc32)
                                If m_Stat = GdPictureStatus.OK Then
                                    '''''Set the original bitmap properties = may contain resolution, info, etc... 
                                    SetBitmapProperties(NewTempID, SrcProp)
                                    GdPictureBitmapManager.UpdateGdPictureImage(ImageID, NewTempID)
                                Else
                                    GdPictureBitmapManager.DisposeImage(NewTempID)
                                End If
                            Else
                                GdPictureBitmapManager.BitmapUnlockBits(ImageID, BitmpLckDesc32)
                                GdPictureBitmapManager.DisposeImage(NewTempID)
                            End If
                            ' Unpinning is only done after the unlock, because GDI+ reads through
                            ' the pinned address until then.
                            P1.Free()
                        Else
                            GdPictureBitmapManager.BitmapUnlockBits(ImageID, BitmpLckDesc32)
                            GdPictureBitmapManager.DisposeImage(NewTempID)
                        End If
                    Else
                        GdPictureBitmapManager.BitmapUnlockBits(ImageID, BitmpLckDesc32)
                    End If
                End If
                ' Every path that allocated P0 reaches this Free. Moving an early return above it
                ' would leave the buffer pinned.
                P0.Free()
            End If
        Else
            ' Unlike the 1-bit converters, an invalid ID is reported here as InvalidParameter.
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    '''   Converts a GDI+ <see cref = "Bitmap" /> to a 4 bit <see cref = "PixelFormat.Format4bppIndexed" />
    '''  <see cref = "Bitmap" /> using an array of colors defined as the parameter solution 
    ''' </summary>
    ''' <param name = "ImageID"> an integer value of a valid and unlocked image returned by
    ''' <see cref = "BO_CreateGdPictureImage_UNICODE(String, out PdfPage)" />, <see cref = "BO_CreateGdPictureImage_UNICODE(Byte[], out PdfPage)" /> or <see cref = "BO_CreateGdPictureImageFromDirectCam" /> methods. </param>
    ''' <param name = "ColorEntries">
    ''' an array of colors used to convert the image.
    ''' </param>
    ''' <returns>
    '''   a GdPictureStatus enumeration value
    ''' </returns>
    Public Function ConvertTo4BppPal(ByVal ImageID As Integer, ByVal ColorEntries() As Color) As GdPictureStatus
        resetStatus()
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            Dim SrcProp As BitmapProperties
            Dim TempLongPtr As Integer
            Dim Palette As modTypes.ColorPaletteARGB
            Dim Xcstride As Integer
            Dim BytArrStride As Integer
            Dim BitmpLckDesc32, BitmpLckDesc04 As modTypes.BitmapData
            Dim XcARGB() As modTypes.ColorARGB = Nothing
            Dim NewTempID, YcIter, XcIter, TempIndex, FinalIndex, ColorsCount, MinIndex As Integer
            Dim YcColor, GcColor, BcColor As Byte
            Dim MinValue, DiffVal As Integer
            Dim TestVal As Byte
            Dim XcRect As modTypes.RECT
            Dim NewIntLUT() As Integer = New Integer(255) {}
            Dim NewByteLUT() As Byte = New Byte(15) {}
            Dim BytArr() As Byte = Nothing
            Dim NewHeight As Integer
            Dim NewWidth As Integer

            '''''Get the original bitmap properties = may contain resolution, info, etc... 
            SrcProp = GetBitmapProperties(ImageID, m_PreserveTags)
            NewWidth = GetWidth(ImageID)
            NewHeight = GetHeight(ImageID)
            XcRect.Top = 0
            XcRect.Bottom = NewHeight
            XcRect.LeftRect = 0
            XcRect.RightRect = NewWidth
            ' Passing Nothing for ColorEntries throws at .Length. An empty array gives a palette
            ' of 0 entries, the match loop never runs, and every pixel gets index 0.
            ColorsCount = ColorEntries.Length
            ' A 4 bpp index can only address 16 entries, so any extra colours are dropped and only
            ' the first 16 are used.
            If ColorsCount > 16 Then ColorsCount = 16
            Palette.Initialize()
            Palette.flags = Imaging.PaletteFlags.Halftone
            Palette.Count = ColorsCount
            For YcIter = 0 To ColorsCount - 1
                ' Alpha is copied into the palette from the caller's colours but plays no part in
                ' the colour matching below.
                Palette.Entries(YcIter).Alpha = ColorEntries(YcIter).A
                Palette.Entries(YcIter).Blue = ColorEntries(YcIter).B
                Palette.Entries(YcIter).Green = ColorEntries(YcIter).G
                Palette.Entries(YcIter).Red = ColorEntries(YcIter).R
            Next
            BitmpLckDesc32.stride = GdPictureBitmapManager.GetStrideNext32(NewWidth, 32)
            Try
                XcARGB = New modTypes.ColorARGB((NewWidth * NewHeight) - 1) {}
            Catch
                m_Stat = GdPictureStatus.OutOfMemory
            End Try
            If m_Stat = GdPictureStatus.OK Then
                Dim P0 As GCHandle = GCHandle.Alloc(XcARGB, GCHandleType.Pinned)
                BitmpLckDesc32.scan0 = P0.AddrOfPinnedObject
                For YcIter = 0 To 255
                    NewIntLUT(YcIter) = YcIter * YcIter
                Next
                For YcIter = 0 To 15
                    NewByteLUT(YcIter) = CByte(YcIter * 16)
                Next
                m_Stat = GdPictureBitmapManager.BitmapLockBits(ImageID, XcRect, ImageLockMode.UserInputBuffer Or ImageLockMode.ReadOnly, PixelFormat.Format32bppPArgb, BitmpLckDesc32, True)
                If m_Stat = GdPictureStatus.OK Then
                    m_Stat = GdPictureBitmapManager.CreateBitmapFromScan0(NewWidth, NewHeight, 0, PixelFormat.Format4bppIndexed, Nothing, NewTempID, False)
                    If m_Stat = GdPictureStatus.OK Then
                        GdPictureBitmapManager.SetImagePaletteARGB(NewTempID, Palette)
                        BitmpLckDesc04.Height = NewHeight
                        BitmpLckDesc04.Width = NewWidth
                        Xcstride = GdPictureBitmapManager.GetStrideNext32(NewWidth, 4)
                        BitmpLckDesc04.stride = Xcstride
                        BytArrStride = Xcstride * NewHeight
                        Try
                            BytArr = New Byte(BytArrStride - 1) {}
                        Catch ex As Exception
                            m_Stat = GdPictureStatus.OutOfMemory
                        End Try
                        If m_Stat = GdPictureStatus.OK Then
                            Dim P1 As GCHandle = GCHandle.Alloc(BytArr, GCHandleType.Pinned)
                            BitmpLckDesc04.scan0 = P1.AddrOfPinnedObject
                            FinalIndex = 0
                            For YcIter = 1 To NewHeight
                                For XcIter = 1 To NewWidth
                                    With XcARGB(FinalIndex)
                                        YcColor = .Red
                                        GcColor = .Green
                                        BcColor = .Blue
                                        MinValue = Integer.MaxValue
                                        MinIndex = 0
                                        For TempIndex = 0 To ColorsCount - 1
                                            With Palette.Entries(TempIndex)
                                                ' The absolute difference of two bytes is 0 to 255,
                                                ' so it always fits a Byte and indexes the 256-entry
                                                ' square table.
                                                TestVal = CByte(Abs(CInt(.Blue) - BcColor))
                                                DiffVal = NewIntLUT(TestVal)
                                                TestVal = CByte(Abs(CInt(.Red) - YcColor))
                                                DiffVal = DiffVal + NewIntLUT(TestVal)
                                                TestVal = CByte(Abs(CInt(.Green) - GcColor))
                                                DiffVal = DiffVal + NewIntLUT(TestVal)
                                                If DiffVal < MinValue Then
                                                    If DiffVal = 0 Then
                                                        MinIndex = TempIndex
                                                        ' Setting the counter past the last palette index
                                                        ' ends the search on an exact match. The remaining
                                                        ' entries cannot beat a distance of 0.
                                                        TempIndex = ColorsCount
                                                    Else
                                                        MinValue = DiffVal
                                                        MinIndex = TempIndex
                                                    End If
                                                End If
                                            End With
                                        Next
                                        If (XcIter Mod 2) = 1 Then MinIndex = NewByteLUT(MinIndex)
                                        ' Same nibble packing as ConvertTo4Bpp16: odd columns go
                                        ' high and even columns low. The offset is the row start
                                        ' plus ceil(XcIter / 2) - 1, and adding into the zeroed
                                        ' byte cannot exceed 255.
                                        TempLongPtr = CInt(Xcstride * (YcIter - 1) - Int(-(XcIter / 2)) - 1)
                                        BytArr(TempLongPtr) = BytArr(TempLongPtr) + CByte(MinIndex)
                                    End With
                                    FinalIndex = FinalIndex + 1
                                Next
                            Next
                            m_Stat = GdPictureBitmapManager.BitmapLockBits(NewTempID, XcRect, ImageLockMode.UserInputBuffer Or ImageLockMode.WriteOnly, PixelFormat.Format4bppIndexed, BitmpLckDesc04, True)
                            If m_Stat = GdPictureStatus.OK Then
                                ' The source is unlocked before the new bitmap commits. On a
                                ' failed commit the new bitmap is discarded and the source is
                                ' kept.
                                GdPictureBitmapManager.BitmapUnlockBits(ImageID, BitmpLckDesc32)
                                m_Stat = GdPictureBitmapManager.BitmapUnlockBits(NewTempID, BitmpLckDesc04)
                                If m_Stat = GdPictureStatus.OK Then
                                    '''''Set the original bitmap properties = may contain resolution, info, etc... 
                                    SetBitmapProperties(NewTempID, SrcProp)
                                    GdPictureBitmapManager.UpdateGdPictureImage(ImageID, NewTempID)
                                Else
                                    GdPictureBitmapManager.DisposeImage(NewTempID)
                                End If
                            Else
                                GdPictureBitmapManager.BitmapUnlockBits(ImageID, BitmpLckDesc32)
                                GdPictureBitmapManager.DisposeImage(NewTempID)
                            End If
                            P1.Free()
                        Else
                            GdPictureBitmapManager.BitmapUnlockBits(ImageID, BitmpLckDesc32)
                            GdPictureBitmapManager.DisposeImage(NewTempID)
                        End If
                    Else
                        GdPictureBitmapManager.BitmapUnlockBits(ImageID, BitmpLckDesc32)
                    End If
                End If
                P0.Free()
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function


    ''' <summary>
    '''   Converts a GDI+ <see cref = "Bitmap" /> to a 4-bit <see cref = "PixelFormat.Format4bppIndexed" /> <see cref = "Bitmap" /> using a quantization approach.
    ''' </summary>
    ''' <param name = "ImageID"> an integer value of a valid and unlocked image returned by
    ''' <see cref = "BO_CreateGdPictureImage_UNICODE(String, out PdfPage)" />, <see cref = "BO_CreateGdPictureImage_UNICODE(Byte[], out PdfPage)" /> or <see cref = "BO_CreateGdPictureImageFromDirectCam" /> methods. </param>
    ''' <returns>
    '''   a GdPictureStatus enumeration value
    ''' </returns>
    Public Function ConvertTo4BppQ(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        ' The library quantizes to at most 16 colours and stores the result as a 4 bpp indexed
        ' image.
        m_Stat = GdPictureBitmapManager.Quantization(ImageID, 16, False, Nothing, PixelFormat.Format4bppIndexed, 0)
        Return m_Stat
    End Function

    ''' <summary>
    '''   All RGB pixels in this <see cref = "Bitmap" /> are converted to grayscale images according to their luminance values between 0 and 180. It also applies a smoothing filter during conversion which results in better visual quality. Note that this algorithm is much slower than the other ConvertPixelsToGrayscale method but produces better visual quality.
    '''   Note: this method internally calls the <see cref = "Soften" /> and <see cref = "GrayScale8Bpp(Integer, QualityMode)" /> methods.
    ''' </summary>
    ''' <param name = "ImageID"> an integer value of a valid and unlocked image returned by
    ''' <see cref = "BO_CreateGdPictureImage_UNICODE(String, out PdfPage)" />, <see cref = "BO_CreateGdPictureImage_UNICODE(Byte[], out PdfPage)" /> or <see cref = "BO_CreateGdPictureImageFromDirectCam" /> methods. </param>
    ''' <param name = "SoftenValue">
    ''' Specifies the percentage intensity of the effect between 0 and 100, 50 being the system default value.
    ''' </param>
    ''' <returns>
    '''   a GdPictureStatus enumeration value
    ''' </returns>
    Public Function ConvertBitonalToGrayScale(ByVal ImageID As Integer, ByVal SoftenValue As Integer) As GdPictureStatus
        resetStatus()
        ' The image is expanded to 24 bpp first so that softening can blend bitonal edges into
        ' intermediate values before the grayscale step. A 1-bit image has only two levels to work
        ' with.
        m_Stat = ConvertTo24BppRGB(ImageID)
        If m_Stat = GdPictureStatus.OK Then
            FxSoften(ImageID, SoftenValue)
            m_Stat = GrayScale8Bpp(ImageID, QualityMode.HighQuality)
        End If
        Return m_Stat
    End Function

    ''' <summary>
    '''   All RGB pixels in this <see cref = "Bitmap" /> are converted to grayscale images according to their luminance values between 0 and 255. Every pixel in the resulting 8 bit per pixel <see cref = "Bitmap" /> is treated as an array of the format the following : Gray0,Gray1, ..., Gray255.
    ''' </summary>
    ''' <param name = "ImageID"> an integer value of a valid and unlocked image returned by
    ''' <see cref = "BO_CreateGdPictureImage_UNICODE(String, out PdfPage)" />, <see cref = "BO_CreateGdPictureImage_UNICODE(Byte[], out PdfPage)" /> or <see cref = "BO_CreateGdPictureImageFromDirectCam" /> methods. </param>
    ''' <returns>
    '''   a GdPictureStatus enumeration value
    ''' </returns>
    Public Function ConvertTo8BppGrayScale(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        Return GrayScale8Bpp(ImageID, QualityMode.Fast)
    End Function
    ''' <summary>
    '''   All RGB pixels in this <see cref = "Bitmap" /> are converted to grayscale images according to their luminance values between 0 and 255. It also applies a smoothing filter during conversion which results in better visual quality. Note that this algorithm is much slower than the other ConvertPixelsToGrayscale method but produces better visual quality.
    '''   Note: this method internally calls the <see cref = "Soften" /> and <see cref = "GrayScale8Bpp(Integer, QualityMode)" /> methods.
    '''   <b>Soften</b> and <b>contrast</b> parameter can't be set, but are set to an optimal value.
    ''' </summary>
    ''' <param name = "ImageID"> an integer value of a valid and unlocked image returned by
    ''' <see cref = "BO_CreateGdPictureImage_UNICODE(String, out PdfPage)" />, <see cref = "BO_CreateGdPictureImage_UNICODE(Byte[], out PdfPage)" /> or <see cref = "BO_CreateGdPictureImageFromDirectCam" /> methods. </param>
    ''' <returns>
    '''   a GdPictureStatus enumeration value
    ''' </returns>
    Public Function ConvertTo8BppGrayScaleAdv(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        Return GrayScale8Bpp(ImageID, QualityMode.AdvancedQuality)
    End Function

    ''' <summary>
    '''   Converts a GDI+ <see cref = "Bitmap" /> to an 8-bit <see cref = "PixelFormat.Format8bppIndexed" /> <see cref = "Bitmap" /> indexed with a 216 colors web-safe palette. This method enables to convert simply an image to the web palette. You can find the web palette here : http://www.w3schools.com/html/html_colors.asp
    ''' </summary>
    ''' <param name = "ImageID"> an integer value of a valid and unlocked image returned by
    ''' <see cref = "BO_CreateGdPictureImage_UNICODE(String, out PdfPage)" />, <see cref = "BO_CreateGdPictureImage_UNICODE(Byte[], out PdfPage)" /> or <see cref = "BO_CreateGdPictureImageFromDirectCam" /> methods. </param>
    ''' <returns>
    '''   a GdPictureStatus enumeration value
    ''' </returns>
    Public Function ConvertTo8Bpp216(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            Dim SrcProp As BitmapProperties
            Dim Palette As modTypes.ColorPalette
            Dim BitmpLckDesc32, BitmpLckDesc08 As modTypes.BitmapData
            Dim XcARGB() As modTypes.ColorARGB = Nothing
            Dim NewTempID, YcIter, XcIter, XcCoord, YcCoord, FinalIndex As Integer
            Dim BaseVals() As Byte = New Byte(5) {}
            Dim BytArr() As Byte = New Byte(0) {}
            Dim NewIntLUT() As Byte = New Byte(255) {}
            Dim XcRect As modTypes.RECT
            Dim NewHeight As Integer
            Dim NewWidth As Integer
            Dim NewStride As Integer
            Dim TempByte As Byte

            '''''Get the original bitmap properties = may contain resolution, info, etc... 
            SrcProp = GetBitmapProperties(ImageID, m_PreserveTags)

            NewWidth = GetWidth(ImageID)
            NewHeight = GetHeight(ImageID)

            XcRect.Top = 0
            XcRect.Bottom = NewHeight
            XcRect.LeftRect = 0
            XcRect.RightRect = NewWidth
            BaseVals(0) = 0
            BaseVals(1) = 51
            BaseVals(2) = 102
            BaseVals(3) = 153
            BaseVals(4) = 204
            BaseVals(5) = 255
            Palette.Initialize()
            Palette.flags = Imaging.PaletteFlags.Halftone
            ' Only 216 entries are used. No pixel index can reach the remaining slots of the 8-bit
            ' palette.
            Palette.Count = 216
            For FinalIndex = 0 To 5
                For YcCoord = 0 To 5
                    For XcCoord = 0 To 5
                        ' Entry 36*X + 6*Y + F is built from levels X, Y and F. The pixel loop's
                        ' blue*36 + green*6 + red indexing relies on this exact order, so change
                        ' both together.
                        Palette.Entries(36 * XcCoord + 6 * YcCoord + FinalIndex) = ARGB(255, CByte(BaseVals(FinalIndex)), CByte(BaseVals(YcCoord)), CByte(BaseVals(XcCoord))).ToArgb
                    Next
                Next
            Next
            For FinalIndex = 0 To 255
                ' Maps a channel value to the nearest of the six levels. The / operator divides in
                ' floating point and CByte rounds, so 25 -> 0, 26 -> 1 and 128 (2.51) -> 3. No
                ' value falls exactly on .5, and 255 -> 5.
                NewIntLUT(FinalIndex) = CByte(FinalIndex / 51)
            Next
            BitmpLckDesc32.stride = GdPictureBitmapManager.GetStrideNext32(NewWidth, 32)
            Try
                XcARGB = New modTypes.ColorARGB(NewWidth * NewHeight - 1) {}
            Catch
                m_Stat = GdPictureStatus.OutOfMemory
            End Try
            If m_Stat = GdPictureStatus.OK Then
                Dim P0 As GCHandle = GCHandle.Alloc(XcARGB, GCHandleType.Pinned)
                BitmpLckDesc32.scan0 = P0.AddrOfPinnedObject
                m_Stat = GdPictureBitmapManager.BitmapLockBits(ImageID, XcRect, ImageLockMode.UserInputBuffer Or ImageLockMode.ReadOnly, PixelFormat.Format32bppPArgb, BitmpLckDesc32, True)
                If m_Stat = GdPictureStatus.OK Then
                    ' Padding that brings each 8 bpp row up to a multiple of 4 bytes is
                    ' -Int(-W/4)*4 - W. Width 10 gives 3*4 - 10 = 2, so the stride is 12. Width 8
                    ' gives 0.
                    Dim rest As Integer = CInt(-Int(-(NewWidth / 4)) * 4 - NewWidth)
                    NewStride = NewWidth + rest
                    Dim SLen As Integer = NewStride * NewHeight
                    ' Padding bytes are never written, so they stay zero.
                    ReDim BytArr(SLen - 1)
                    FinalIndex = 0
                    Dim TempPtr As Integer
                    For YcIter = 1 To NewHeight
                        For XcIter = 1 To NewWidth
                            ' FinalIndex counts pixels with no padding, so each finished row
                            ' shifts the output by rest bytes. With width 10 and rest 2, the first
                            ' pixel of the second row is FinalIndex 10 and lands at byte 12.
                            TempPtr = FinalIndex + (YcIter - 1) * rest
                            With XcARGB(FinalIndex)
                                ' The index must mirror the palette layout built above, with the
                                ' blue level * 36 + green * 6 + red. The largest index is 5*36 +
                                ' 5*6 + 5 = 215, which fits the 216 entries and a Byte.
                                TempByte = CByte(NewIntLUT(.Blue) * 36 + NewIntLUT(.Green) * 6 + NewIntLUT(.Red))
                                BytArr(TempPtr) = TempByte
                            End With
                            FinalIndex = FinalIndex + 1
                        Next
                    Next
                    ' The source is released as soon as its pixels are copied, before the new
                    ' bitmap is created.
                    GdPictureBitmapManager.BitmapUnlockBits(ImageID, BitmpLckDesc32)
                End If
                ' If the source lock failed, m_Stat is no longer OK, so no bitmap is created and
                ' only the pin is released.
                If m_Stat = GdPictureStatus.OK Then
                    m_Stat = GdPictureBitmapManager.CreateBitmapFromScan0(NewWidth, NewHeight, 0, PixelFormat.Format8bppIndexed, Nothing, NewTempID, False)
                    If m_Stat = GdPictureStatus.OK Then
                        GdPictureBitmapManager.SetImagePalette(NewTempID, Palette)
                        Dim P1 As GCHandle = GCHandle.Alloc(BytArr, GCHandleType.Pinned)
                        BitmpLckDesc08.Height = NewHeight
                        BitmpLckDesc08.Width = NewWidth
                        BitmpLckDesc08.stride = NewStride
                        BitmpLckDesc08.scan0 = P1.AddrOfPinnedObject
                        m_Stat = GdPictureBitmapManager.BitmapLockBits(NewTempID, XcRect, ImageLockMode.UserInputBuffer Or ImageLockMode.WriteOnly, PixelFormat.Format8bppIndexed, BitmpLckDesc08, True)
                        If m_Stat = GdPictureStatus.OK Then
                            GdPictureBitmapManager.BitmapUnlockBits(NewTempID, BitmpLckDesc08)
                        Else
                            ' The new bitmap is discarded when its lock fails, and the update
                            ' below is skipped because m_Stat is not OK.
                            GdPictureBitmapManager.DisposeImage(NewTempID)
                        End If
                        P1.Free()
                    End If
                    If m_Stat = GdPictureStatus.OK Then
                        '''''Set the original bitmap properties = may contain resolution, info, etc... 
                        SetBitmapProperties(NewTempID, SrcProp)
                        GdPictureBitmapManager.UpdateGdPictureImage(ImageID, NewTempID)
                    End If
                End If
                P0.Free()
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    '''   Converts a GDI+ <see cref = "Bitmap" /> to an 8-bit <see cref = "PixelFormat.Format8bppIndexed" /> <see cref = "Bitmap" /> using a quantization approach.
    ''' </summary>
    ''' <param name = "ImageID"> an integer value of a valid and unlocked image returned by
    ''' <see cref = "BO_CreateGdPictureImage_UNICODE(String, out PdfPage)" />, <see cref = "BO_CreateGdPictureImage_UNICODE(Byte[], out PdfPage)" /> or <see cref = "BO_CreateGdPictureImageFromDirectCam" /> methods. </param>
    ''' <returns>
    '''   a GdPictureStatus enumeration value
    ''' </returns>
    Public Function ConvertTo8BppQ(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        ' This overload uses the full 8-bit range of 256 colours.
        Return ConvertTo8BppQ(ImageID, 256)
    End Function

    ''' <summary>
    '''   Converts a GDI+ <see cref = "Bitmap" /> to an 8-bit <see cref = "PixelFormat.Format8bppIndexed" /> <see cref = "Bitmap" /> using a quantization approach and a custom number of colors.
    ''' </summary>
    ''' <param name = "ImageID"> an integer value of a valid and unlocked image returned by
    ''' <see cref = "BO_CreateGdPictureImage_UNICODE(String, out PdfPage)" />, <see cref = "BO_CreateGdPictureImage_UNICODE(Byte[], out PdfPage)" /> or <see cref = "BO_CreateGdPictureImageFromDirectCam" /> methods. </param>
    ''' <param name = "MaxColors">
    ''' an integer value defining the max number of colors used in the quantization process.
    ''' </param>
    ''' <returns>
    '''   a GdPictureStatus enumeration value
    ''' </returns>
    Public Function ConvertTo8BppQ(ByVal ImageID As Integer, ByVal MaxColors As Integer) As GdPictureStatus
        resetStatus()
        m_Stat = GdPictureBitmapManager.Quantization(ImageID, MaxColors, False, Nothing, PixelFormat.Format8bppIndexed, 0)
        Return m_Stat
    End Function

    ''' <summary>
    '''   Converts a GDI+ <see cref = "Bitmap" /> to a 16 bit per pixel RGB <see cref = "PixelFormat.Format16bppRgb555" /> <see cref = "Bitmap" />. Each 16 bit value specifies the relative intensities of red, green, and blue.
    ''' </summary>
    ''' <param name = "ImageID"> an integer value of a valid and unlocked image returned by
    ''' <see cref = "BO_CreateGdPictureImage_UNICODE(String, out PdfPage)" />, <see cref = "BO_CreateGdPictureImage_UNICODE(Byte[], out PdfPage)" /> or <see cref = "BO_CreateGdPictureImageFromDirectCam" /> methods. </param>
    ''' <returns>
    '''   a GdPictureStatus enumeration value
    ''' </returns>
    Public Function ConvertTo16BppRGB555(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        ' All of the direct depth conversions pass the same flags. Only the target PixelFormat
        ' changes from one method to the next.
        m_Stat = GdPictureBitmapManager.ConvertPixelFormat(ImageID, CType(PixelFormat.Format16bppRgb555, Integer), False, 0, True, True)
        Return m_Stat
    End Function

    ''' <summary>
    '''   Converts a GDI+ <see cref = "Bitmap" /> to a 16 bit per pixel RGB <see cref = "PixelFormat.Format16bppRgb565" /> <see cref = "Bitmap" />. Each 16 bit value specifies the relative intensities of red, green, and blue.
    ''' </summary>
    ''' <param name = "ImageID"> an integer value of a valid and unlocked image returned by
    ''' <see cref = "BO_CreateGdPictureImage_UNICODE(String, out PdfPage)" />, <see cref = "BO_CreateGdPictureImage_UNICODE(Byte[], out PdfPage)" /> or <see cref = "BO_CreateGdPictureImageFromDirectCam" /> methods. </param>
    ''' <returns>
    '''   a GdPictureStatus enumeration value
    ''' </returns>
    Public Function ConvertTo16BppRGB565(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        m_Stat = GdPictureBitmapManager.ConvertPixelFormat(ImageID, CType(PixelFormat.Format16bppRgb565, Integer), False, 0, True, True)
        Return m_Stat
    End Function
    ''' <summary>
    '''   Converts a GDI+ <see cref = "Bitmap" /> to a 24 bit per pixel RGB <see cref = "PixelFormat.Format24bppRgb" /> <see cref = "Bitmap" />. Each 24 bit value specifies the relative intensities of red, green, and blue.
    ''' </summary>
    ''' <param name = "ImageID"> an integer value of a valid and unlocked image returned by
    ''' <see cref = "BO_CreateGdPictureImage_UNICODE(String, out PdfPage)" />, <see cref = "BO_CreateGdPictureImage_UNICODE(Byte[], out PdfPage)" /> or <see cref = "BO_CreateGdPictureImageFromDirectCam" /> methods. </param>
    ''' <returns>
    '''   a GdPictureStatus enumeration value
    ''' </returns>
    Public Function ConvertTo24BppRGB(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        m_Stat = GdPictureBitmapManager.ConvertPixelFormat(ImageID, CType(PixelFormat.Format24bppRgb, Integer), False, 0, True, True)
        Return m_Stat
    End Function

    ''' <summary>
    '''   Converts a GDI+ <see cref = "Bitmap" /> to a 32 bit per pixel ARGB <see cref = "PixelFormat.Format32bppArgb" /> <see cref = "Bitmap" />. Each 32 bit value specifies the relative intensities of alpha, red, green, and blue.
    ''' </summary>
    ''' <param name = "ImageID"> an integer value of a valid and unlocked image returned by
    ''' <see cref = "BO_CreateGdPictureImage_UNICODE(String, out PdfPage)" />, <see cref = "BO_CreateGdPictureImage_UNICODE(Byte[], out PdfPage)" /> or <see cref = "BO_CreateGdPictureImageFromDirectCam" /> methods. </param>
    ''' <returns>
    '''   a GdPictureStatus enumeration value
    ''' </returns>
    Public Function ConvertTo32BppARGB(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        m_Stat = GdPictureBitmapManager.ConvertPixelFormat(ImageID, CType(PixelFormat.Format32bppArgb, Integer), False, 0, True, True)
        Return m_Stat
    End Function

    ''' <summary>
    '''   Converts a GDI+ <see cref = "Bitmap" /> to a 32 bit per pixel RGB <see cref = "PixelFormat.Format32bppRgb" /> <see cref = "Bitmap" />. Each 32 bit value specifies the relative intensities of red, green, and blue.
    ''' </summary>
    ''' <param name = "ImageID"> an integer value of a valid and unlocked image returned by
    ''' <see cref = "BO_CreateGdPictureImage_UNICODE(String, out PdfPage)" />, <see cref = "BO_CreateGdPictureImage_UNICODE(Byte[], out PdfPage)" /> or <see cref = "BO_CreateGdPictureImageFromDirectCam" /> methods. </param>
    ''' <returns>
    '''   a GdPictureStatus enumeration value
    ''' </returns>
    Public Function ConvertTo32BppRGB(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        m_Stat = GdPictureBitmapManager.ConvertPixelFormat(ImageID, CType(PixelFormat.Format32bppRgb, Integer), False, 0, True, True)
        Return m_Stat
    End Function

    ''' <summary>
    '''   Converts a GDI+ <see cref = "Bitmap" /> to a 32 bits per pixel, premultiplied ARGB  <see cref = "PixelFormat.Format32bppPArgb" /> <see cref = "Bitmap" />. Each 32-bit value specifies the relative intensities of alpha, red, green, and blue with the combination of the color components and the alpha component pre-multiplied into each color component value .
    ''' </summary>
    ''' <param name = "ImageID"> an integer value of a valid and unlocked image returned by
    ''' <see cref = "BO_CreateGdPictureImage_UNICODE(String, out PdfPage)" />, <see cref = "BO_CreateGdPictureImage_UNICODE(Byte[], out PdfPage)" /> or <see cref = "BO_CreateGdPictureImageFromDirectCam" /> methods. </param>
    ''' <returns>
    '''   a GdPictureStatus enumeration value
    ''' </returns>
    Public Function ConvertTo32BppPARGB(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        m_Stat = GdPictureBitmapManager.ConvertPixelFormat(ImageID, CType(PixelFormat.Format32bppPArgb, Integer), False, 0, True, True)
        Return m_Stat
    End Function

    ''' <summary>
    '''   Converts a GDI+ <see cref = "Bitmap" /> to a 48 bit per pixel mode RGB <see cref = "PixelFormat.Format48bppRgb" /> <see cref = "Bitmap" />. Each 48 bit value specifies the relative intensities of red, green, and blue.
    ''' </summary>
    ''' <param name = "ImageID"> an integer value of a valid and unlocked image returned by
    ''' <see cref = "BO_CreateGdPictureImage_UNICODE(String, out PdfPage)" />, <see cref = "BO_CreateGdPictureImage_UNICODE(Byte[], out PdfPage)" /> or <see cref = "BO_CreateGdPictureImageFromDirectCam" /> methods. </param>
    ''' <returns>
    '''   a GdPictureStatus enumeration value
    ''' </returns>
    Public Function ConvertTo48BppRGB(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        m_Stat = GdPictureBitmapManager.ConvertPixelFormat(ImageID, CType(PixelFormat.Format48bppRgb, Integer), False, 0, True, True)
        Return m_Stat
    End Function

    ''' <summary>
    '''   Converts a GDI+ <see cref = "Bitmap" /> to a 64-bit ARGB(16 bit per channel) <see cref = "PixelFormat.Format64bppArgb" /> <see cref = "Bitmap" /> image format. This format includes 4 channels, a16 bit alpha, a red/green/blue color image as well as possible XMP and users EXIF tags.
    ''' </summary>
    ''' <param name = "ImageID"> an integer value of a valid and unlocked image returned by
    ''' <see cref = "BO_CreateGdPictureImage_UNICODE(String, out PdfPage)" />, <see cref = "BO_CreateGdPictureImage_UNICODE(Byte[], out PdfPage)" /> or <see cref = "BO_CreateGdPictureImageFromDirectCam" /> methods. </param>
    ''' <returns>
    '''   a GdPictureStatus enumeration value
    ''' </returns>
    Public Function ConvertTo64BppARGB(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        m_Stat = GdPictureBitmapManager.ConvertPixelFormat(ImageID, CType(PixelFormat.Format64bppArgb, Integer), False, 0, True, True)
        Return m_Stat
    End Function

    ''' <summary>
    '''   Converts a GDI+ <see cref = "Bitmap" /> to a 64-bit PARGB(16 bit per channel) <see cref = "PixelFormat.Format64bppPArgb" /> <see cref = "Bitmap" /> image format. This format includes 4 channels, a 16 bit alpha, a 16 bit per channel pre-multiplied into each color component color image as well as possible XMP and users EXIF tags.
    ''' </summary>
    ''' <param name = "ImageID"> an integer value of a valid and unlocked image returned by
    ''' <see cref = "BO_CreateGdPictureImage_UNICODE(String, out PdfPage)" />, <see cref = "BO_CreateGdPictureImage_UNICODE(Byte[], out PdfPage)" /> or <see cref = "BO_CreateGdPictureImageFromDirectCam" /> methods. </param>
    ''' <returns>
    '''   a GdPictureStatus enumeration value
    ''' </returns>
    Public Function ConvertTo64BppPARGB(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        m_Stat = GdPictureBitmapManager.ConvertPixelFormat(ImageID, CType(PixelFormat.Format64bppPArgb, Integer), False, 0, True, True)
        Return m_Stat
    End Function

    ''' <summary>
    '''   Retrieves the confidence of a character.
    ''' </summary>
    ''' <param name="CharNo">Retrieves the confidence of a character indexed by the given integer. You must not provide an index over the value of <see cref="OCRTesseractGetCharCount" />.</param>
    ''' <returns>a float value between 0 and 1 representing the confidence of the character.</returns>
    Public Function OCRTesseractGetCharConfidence(ByVal CharNo As Integer) As Single

        resetStatus()

        ' CharNo is 1-based, so 1 to m_TesseractCharCount maps to array slots 0 to count-1. Zero,
        ' negative and larger values return 0, which cannot be told apart from a zero confidence.
        If CharNo > 0 And CharNo <= m_TesseractCharCount Then Return Me.m_TesseractChar(CharNo - 1).confidence

        Return 0

    End Function


#End Region

End Class
