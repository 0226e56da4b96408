Imports System.Drawing.Imaging

Partial Public NotInheritable Class GdPictureImaging
    Friend m_Stat As TorreZoStatus

#Region "RGB Components (requires license for Image Processing ImageProcEx)"

    ''' <summary>
    ''' Keeps the blue component. The red and green components will be removed.
    ''' </summary>
    ''' <param name="ImageID"></param>
    ''' <remarks>TrueColor pixel format only.  </remarks>
    Function KeepBlueComponent(ByVal ImageID As Integer) As TorreZoStatus
        resetStatus()
        Dim filterEffect As Matrix3x3xFilter
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            ' SetRectFilter runs before ApplyFilter, which receives the shared m_RectFilter field
            ' as its region.
            SetRectFilter(ImageID)
            ' filterEffect is declared but never assigned, so ApplyFilter receives a default
            ' Matrix3x3xFilter.
            m_Stat = m_Filters.ApplyFilter(FiltersLibImports.modFiltersDll.GdPictureFilter.FilterKeepBlue, _
                                ImageID, 0, m_RectFilter, filterEffect, 0, 0.5, 1, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Removes the red component.
    ''' </summary>
    ''' <param name="ImageID"></param>
    ''' <remarks>TrueColor pixel format only.  </remarks>
    Function RemoveRedComponent(ByVal ImageID As Integer) As TorreZoStatus
        resetStatus()
        Dim filterEffect As Matrix3x3xFilter
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(FiltersLibImports.modFiltersDll.GdPictureFilter.FilterRemoveRed, _
                                ImageID, 0, m_RectFilter, filterEffect, 0, 0.5, 1, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Removes the green component.
    ''' </summary>
    ''' <param name="ImageID"></param>
    ''' <remarks>TrueColor pixel format only.  </remarks>
    Function RemoveGreenComponent(ByVal ImageID As Integer) As TorreZoStatus
        resetStatus()
        Dim filterEffect As Matrix3x3xFilter
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(FiltersLibImports.modFiltersDll.GdPictureFilter.FilterRemoveGreen, _
                                ImageID, 0, m_RectFilter, filterEffect, 0, 0.5, 1, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Removes the blue component.
    ''' </summary>
    ''' <param name="ImageID"></param>
    ''' <remarks>TrueColor pixel format only.  </remarks>
    Function RemoveBlueComponent(ByVal ImageID As Integer) As TorreZoStatus
        resetStatus()
        Dim filterEffect As Matrix3x3xFilter
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(FiltersLibImports.modFiltersDll.GdPictureFilter.FilterRemoveBlue, _
                                ImageID, 0, m_RectFilter, filterEffect, 0, 0.5, 1, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Scales by the given factor the blue component.
    ''' </summary>
    ''' <param name="ImageID"></param>
    ''' <param name="Factor"></param>
    ''' <remarks>TrueColor pixel format only.  </remarks>
    Function ScaleBlueComponent(ByVal ImageID As Integer, ByVal Factor As Single) As TorreZoStatus
        resetStatus()
        Dim filterEffect As Matrix3x3xFilter
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            ' Factor is passed in the slot that the keep, remove and swap filters fill with 0 or a
            ' selector number.
            m_Stat = m_Filters.ApplyFilter(FiltersLibImports.modFiltersDll.GdPictureFilter.FilterScaleBlue, _
                                ImageID, Factor, m_RectFilter, filterEffect, 0, 0.5, 1, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Scales by the given factor the green component.
    ''' </summary>
    ''' <param name="ImageID"></param>
    ''' <param name="Factor"></param>
    ''' <remarks>TrueColor pixel format only.  </remarks>
    Function ScaleGreenComponent(ByVal ImageID As Integer, ByVal Factor As Single) As TorreZoStatus
        resetStatus()
        Dim filterEffect As Matrix3x3xFilter
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(FiltersLibImports.modFiltersDll.GdPictureFilter.FilterScaleGreen, _
                                ImageID, Factor, m_RectFilter, filterEffect, 0, 0.5, 1, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Scales by the given factor the red component.
    ''' </summary>
    ''' <param name="ImageID"></param>
    ''' <param name="Factor"></param>
    ''' <remarks>TrueColor pixel format only.  </remarks>
    Function ScaleRedComponent(ByVal ImageID As Integer, ByVal Factor As Single) As TorreZoStatus
        resetStatus()
        Dim filterEffect As Matrix3x3xFilter
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(FiltersLibImports.modFiltersDll.GdPictureFilter.FilterScaleRed, _
                                ImageID, Factor, m_RectFilter, filterEffect, 0, 0.5, 1, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Swaps the colors from RGB to BRG.
    ''' </summary>
    ''' <param name="ImageID"></param>
    ''' <remarks>TrueColor pixel format only.  </remarks>
    Function SwapColorsRGBtoBRG(ByVal ImageID As Integer) As TorreZoStatus
        resetStatus()
        Dim filterEffect As Matrix3x3xFilter
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            ' All five swap methods share FilterSwapColorRgb and differ only in this selector: 1
            ' gives BRG, 2 GBR, 3 RBG, 4 BGR and 5 GRB.
            m_Stat = m_Filters.ApplyFilter(FiltersLibImports.modFiltersDll.GdPictureFilter.FilterSwapColorRgb, _
                                ImageID, 1, m_RectFilter, filterEffect, 0, 0.5, 1, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Swaps the colors from RGB to GBR.
    ''' </summary>
    ''' <param name="ImageID"></param>
    ''' <remarks>TrueColor pixel format only.  </remarks>
    Function SwapColorsRGBtoGBR(ByVal ImageID As Integer) As TorreZoStatus
        resetStatus()
        Dim filterEffect As Matrix3x3xFilter
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            ' Selector 2 gives GBR; see SwapColorsRGBtoBRG for the full mapping.
            m_Stat = m_Filters.ApplyFilter(FiltersLibImports.modFiltersDll.GdPictureFilter.FilterSwapColorRgb, _
                                ImageID, 2, m_RectFilter, filterEffect, 0, 0.5, 1, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Swaps the colors from RGB to RBG.
    ''' </summary>
    ''' <param name="ImageID"></param>
    ''' <remarks>TrueColor pixel format only.  </remarks>
    Function SwapColorsRGBtoRBG(ByVal ImageID As Integer) As TorreZoStatus
        resetStatus()
        Dim filterEffect As Matrix3x3xFilter
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            ' Selector 3 gives RBG; see SwapColorsRGBtoBRG for the full mapping.
            m_Stat = m_Filters.ApplyFilter(FiltersLibImports.modFiltersDll.GdPictureFilter.FilterSwapColorRgb, _
                                ImageID, 3, m_RectFilter, filterEffect, 0, 0.5, 1, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Swaps the colors from RGB to BGR.
    ''' </summary>
    ''' <param name="ImageID"></param>
    ''' <remarks>TrueColor pixel format only.  </remarks>
    Function SwapColorsRGBtoBGR(ByVal ImageID As Integer) As TorreZoStatus
        resetStatus()
        Dim filterEffect As Matrix3x3xFilter
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            ' Selector 4 gives BGR; see SwapColorsRGBtoBRG for the full mapping.
            m_Stat = m_Filters.ApplyFilter(FiltersLibImports.modFiltersDll.GdPictureFilter.FilterSwapColorRgb, _
                                ImageID, 4, m_RectFilter, filterEffect, 0, 0.5, 1, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Swaps the colors from RGB to GRB.
    ''' </summary>
    ''' <param name="ImageID"></param>
    ''' <remarks>TrueColor pixel format only.  </remarks>
    Function SwapColorsRGBtoGRB(ByVal ImageID As Integer) As TorreZoStatus
        resetStatus()
        Dim filterEffect As Matrix3x3xFilter
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            ' Selector 5 gives GRB; see SwapColorsRGBtoBRG for the full mapping.
            m_Stat = m_Filters.ApplyFilter(FiltersLibImports.modFiltersDll.GdPictureFilter.FilterSwapColorRgb, _
                                ImageID, 5, m_RectFilter, filterEffect, 0, 0.5, 1, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

#End Region

#Region "Palettes (requires TorreZo Imaging, Document or Express)"


    ''' <summary>
    ''' Converts a palettized image to halftone palette type.   
    ''' </summary>
    ''' <param name="ImageID">The current image ID.</param>
    ''' <returns>
    ''' A certain status, failure or success.  
    ''' </returns>
    Function PaletteConvertToHalftone(ByVal ImageID As Integer) As TorreZoStatus
        resetStatus()
        Dim lockedBits As BitmapData
        Dim lockRect As RECT
        Dim basePalette As ColorPalette = Nothing
        Dim imagePixelFormat As PixelFormat
        ' The pixel format and dimensions are read before the image ID is validated. The validity
        ' test below decides the returned status.
        Globals.GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID, imagePixelFormat)
        With lockRect
            .LeftRect = 0
            .Top = 0
            .RightRect = GetWidth(ImageID)
            .Bottom = GetHeight(ImageID)
        End With
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            If IsPixelFormatIndexed(ImageID) Then
                ' Each following step runs only if the previous one returned OK. m_Stat therefore
                ' reports the first step that failed, and later steps are skipped.
                m_Stat = Globals.GdPictureBitmapManager.GetImagePalette(ImageID, basePalette)
                If m_Stat = TorreZoStatus.OK Then
                    ' Or adds the Halftone flag while keeping any flags the palette already had,
                    ' such as HasAlpha.
                    basePalette.flags = basePalette.flags Or PaletteFlags.Halftone
                    m_Stat = Globals.GdPictureBitmapManager.BitmapLockBits(ImageID, lockRect, 1, imagePixelFormat, lockedBits, True)
                    If m_Stat = TorreZoStatus.OK Then
                        m_Stat = Globals.GdPictureBitmapManager.BitmapUnlockBits(ImageID, lockedBits)
                        If m_Stat = TorreZoStatus.OK Then
                            m_Stat = Globals.GdPictureBitmapManager.SetImagePalette(ImageID, basePalette)
                            If m_Stat = TorreZoStatus.OK Then
                                m_Stat = Globals.GdPictureBitmapManager.BitmapLockBits(ImageID, lockRect, 3, imagePixelFormat, lockedBits, True)
                                If m_Stat = TorreZoStatus.OK Then m_Stat = Globals.GdPictureBitmapManager.BitmapUnlockBits(ImageID, lockedBits)
                            End If
                        End If
                    End If
                End If
            Else
                m_Stat = TorreZoStatus.NotIndexedPixelFormat
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Applies the specified color on the current palette as transparent color.
    ''' </summary>
    ''' <param name="ImageID">The current image ID.</param>
    ''' <param name="TransparentColor">The color to substitute with a transparent one.</param>
    ''' <returns>
    ''' A certain status, failure or success.  
    ''' </returns>
    ''' <remarks>The <paramref name="TransparentColor" /> must be present in the palette, otherwise no transparency will occur.
    ''' <br />Use PaletteHasTransparentColor method for determining if the specified color is part of the palette.
    ''' </remarks>
    Function PaletteSetTransparentColor(ByVal ImageID As Integer, ByVal TransparentColor As Color) As TorreZoStatus
        resetStatus()
        Dim pEntries(0) As Color
        Dim needUpdate As Boolean
        Dim foundColor As Boolean
        Dim entriesCount As Integer
        If IsPixelFormatIndexed(ImageID) Then
            m_Stat = PaletteGet(ImageID, pEntries, entriesCount)
            If m_Stat = TorreZoStatus.OK Then
                ' The loop does not stop at the first match, so every duplicate entry of the
                ' colour becomes transparent.
                For i As Integer = 0 To entriesCount - 1
                    ' Matching compares full ARGB values, alpha included. A TransparentColor with
                    ' alpha below 255 will not match an opaque palette entry with the same RGB.
                    If pEntries(i).ToArgb = TransparentColor.ToArgb Then
                        needUpdate = True
                        foundColor = True
                        ' Only alpha is cleared; RGB is kept so the entry still matches the colour
                        ' by RGB.
                        pEntries(i) = Color.FromArgb(0, pEntries(i).R, pEntries(i).G, pEntries(i).B)
                    End If
                Next
                If Not foundColor AndAlso entriesCount < 256 Then
                    needUpdate = True
                    ReDim Preserve pEntries(entriesCount)
                    pEntries(entriesCount) = Color.FromArgb(0, TransparentColor.R, TransparentColor.G, TransparentColor.B)
                End If
                ' The palette is rewritten only when an entry changed, which avoids a needless
                ' SetImagePaletteEx call.
                If needUpdate Then m_Stat = PaletteSet(ImageID, pEntries)
            End If
        Else
            m_Stat = TorreZoStatus.NotIndexedPixelFormat
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Gets the transparent color if the current palette contains one.
    ''' </summary>
    ''' <param name="ImageID">The current image ID.</param>
    ''' <returns>
    ''' The transparent color in the palette, if any. <c>Color.Empty</c> otherwise. 
    ''' </returns>
    Function PaletteGetTransparentColor(ByVal ImageID As Integer) As Color
        resetStatus()
        Dim pEntries(0) As Color
        Dim colorsCount As Integer
        Dim transparentColor As New Color
        If IsPixelFormatIndexed(ImageID) Then
            m_Stat = PaletteGet(ImageID, pEntries, colorsCount)
            If m_Stat = TorreZoStatus.OK Then
                For i As Integer = 0 To colorsCount - 1
                    ' The loop does not break, so when several entries have alpha 0 the last one
                    ' is returned. With none, the default Color is returned, which equals
                    ' Color.Empty.
                    If pEntries(i).A = 0 Then transparentColor = pEntries(i)
                Next
            End If
        Else
            ' For a non-indexed image the default Color is still returned; only m_Stat tells this
            ' apart from a palette without transparency.
            m_Stat = TorreZoStatus.NotIndexedPixelFormat
        End If
        Return transparentColor
    End Function

    ''' <summary>
    ''' Checks if the current palette has a transparent color.
    ''' </summary>
    ''' <param name="ImageID">The current image ID.</param>
    ''' <returns>A boolean value indicating True if the palette has a transparent color, False otherwise.</returns>
    Function PaletteHasTransparentColor(ByVal ImageID As Integer) As Boolean
        resetStatus()
        Dim pEntries(0) As Color
        Dim found As Boolean
        Dim colorsCount As Integer
        If IsPixelFormatIndexed(ImageID) Then
            m_Stat = PaletteGet(ImageID, pEntries, colorsCount)
            If m_Stat = TorreZoStatus.OK Then
                For i As Integer = 0 To colorsCount - 1
                    ' Only fully transparent entries (alpha 0) count. A palette whose entries are
                    ' merely semi-transparent returns False here, even though PaletteSet flags it
                    ' with HasAlpha.
                    If pEntries(i).A = 0 Then found = True
                Next
            End If
        Else
            m_Stat = TorreZoStatus.NotIndexedPixelFormat
        End If
        Return found
    End Function

    ''' <summary>
    ''' Populates the ColorEntries array from a specified image palette.
    ''' </summary>
    ''' <param name="ImageID">The current image ID.</param>
    ''' <param name="ColorEntries">An empty array of <c>Color</c> structures filled by the encountered palette entries.</param>
    ''' <param name="EntriesCount">The byref variable receiving the number of items in the ColorEntries array.</param>
    ''' <returns>
    ''' A certain status, failure or success.  
    ''' </returns>
    Function PaletteGet(ByVal ImageID As Integer, ByRef ColorEntries() As Color, ByRef EntriesCount As Integer) As TorreZoStatus
        resetStatus()
        Dim i As Integer
        Dim basePalette As ColorPalette
        m_Stat = Globals.GdPictureBitmapManager.GetImagePalette(ImageID, basePalette)
        If m_Stat = TorreZoStatus.OK Then
            ' EntriesCount is written only on success; on failure it keeps the caller's value.
            EntriesCount = basePalette.Count
            ' With an empty palette ColorEntries is left as the caller passed it. Callers must
            ' bound their loops by EntriesCount, not by the array length.
            If EntriesCount > 0 Then
                ReDim ColorEntries(basePalette.Count - 1)
                For i = 0 To basePalette.Count - 1
                    ColorEntries(i) = Color.FromArgb(basePalette.Entries(i))
                Next i
            End If
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Retrieves the palette type used by the specified image.
    ''' </summary>
    ''' <param name="ImageID">The current image ID.</param>
    ''' <returns>
    ''' A palettetype value of the palette used by the image. 
    ''' </returns>
    Function PaletteGetType(ByVal ImageID As Integer) As PaletteType
        resetStatus()
        Dim basePalette As ColorPalette
        ' PaletteTypeUndefined is returned when the palette cannot be read. On success the palette
        ' flags are returned cast to PaletteType.
        PaletteGetType = PaletteType.PaletteTypeUndefined
        m_Stat = Globals.GdPictureBitmapManager.GetImagePalette(ImageID, basePalette)
        If m_Stat = TorreZoStatus.OK Then _
            PaletteGetType = basePalette.flags
    End Function

    ''' <summary>
    ''' Returns the number of color entries in the specified image palette.
    ''' </summary>
    ''' <param name="ImageID">The current image ID.</param>
    ''' <returns> 
    ''' The number of colors the palette can contain, 0 if nothing encountered 
    ''' </returns>
    Function PaletteGetColorsCount(ByVal ImageID As Integer) As Integer
        resetStatus()
        Dim basePalette As ColorPalette
        PaletteGetColorsCount = 0
        m_Stat = Globals.GdPictureBitmapManager.GetImagePalette(ImageID, basePalette)
        ' 0 is returned both for an empty palette and for a failed palette read; check m_Stat to
        ' tell them apart.
        If m_Stat = TorreZoStatus.OK Then PaletteGetColorsCount = basePalette.Count
    End Function

    ''' <summary>
    ''' Returns the color of the specified entry in the image palette. 
    ''' </summary>
    ''' <param name="ImageID">The current image ID.</param>
    ''' <param name="Entry">The zero based index number..</param>
    ''' <returns>
    ''' The requested value as structure of color or <c>Color.Empty</c> if not encountered. 
    ''' </returns>
    Function PaletteGetEntry(ByVal ImageID As Integer, ByVal Entry As Integer) As Color
        resetStatus()
        Dim entriesCount As Integer
        Dim basePalette As ColorPalette
        PaletteGetEntry = Nothing
        m_Stat = Globals.GdPictureBitmapManager.GetImagePalette(ImageID, basePalette)
        If m_Stat = TorreZoStatus.OK Then
            entriesCount = basePalette.Count
            ' An Entry at or beyond the palette count returns Nothing, the default Color. The
            ' failure is not recorded in m_Stat, which stays OK.
            If entriesCount >= Entry + 1 Then _
                PaletteGetEntry = Color.FromArgb(basePalette.Entries(Entry))
        End If
        Return PaletteGetEntry
    End Function

    ''' <summary>
    ''' Swaps the colors identified by the specified indices in the palette.
    ''' </summary>
    ''' <param name="ImageID">The current image ID.</param>
    ''' <param name="Entrie1">The index of the first color in the palette.</param>
    ''' <param name="Entrie2">The index of the second color in the palette</param>
    ''' <returns>
    ''' A certain status, failure or success. 
    ''' </returns>
    ''' <remarks> 
    ''' The pixel which retains the colors before the swap will be updated to preserve the appearance of the image.
    ''' </remarks>
    Function PaletteSwapEntries(ByVal ImageID As Integer, ByVal Entrie1 As Integer, ByVal Entrie2 As Integer) As TorreZoStatus
        resetStatus()
        Dim tmpVar As Integer
        Dim colorsCount As Integer
        Dim i As Integer
        Dim basePalette As New ColorPalette
        m_Stat = Globals.GdPictureBitmapManager.GetImagePalette(ImageID, basePalette)
        If m_Stat = TorreZoStatus.OK Then
            colorsCount = basePalette.Count
            ' Both indices must lie below the palette count, otherwise InvalidParameter is
            ' returned and the palette is unchanged.
            If colorsCount >= Entrie1 + 1 And colorsCount >= Entrie2 + 1 Then
                ' Entries hold packed ARGB integers, so the swap moves whole colours, alpha
                ' included.
                tmpVar = basePalette.Entries(Entrie1)
                basePalette.Entries(Entrie1) = basePalette.Entries(Entrie2)
                basePalette.Entries(Entrie2) = tmpVar
                Dim pEntries(basePalette.Count - 1) As System.Drawing.Color
                For i = 0 To basePalette.Count - 1
                    pEntries(i) = Color.FromArgb(basePalette.Entries(i))
                Next
                ' The whole swapped palette goes back through PaletteSet. Its flags are recomputed
                ' from alpha, and a non-indexed image yields NotIndexedPixelFormat at that point.
                m_Stat = PaletteSet(ImageID, pEntries)
            Else
                m_Stat = TorreZoStatus.InvalidParameter
            End If
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Defines the collection of colors present in the specified image palette. 
    ''' </summary>
    ''' <param name="ImageID">The current image ID.</param>
    ''' <param name="ColorEntries">An array of color entries.</param>
    ''' <remarks> 
    ''' This call does not modify in any way the pixel data bits present in the image.
    ''' <br/>
    ''' <br/><b>Note:</b> This call is reserved to palettized images only.
    ''' </remarks>
    ''' <returns>
    ''' A certain status, failure or success. 
    ''' </returns>
    Function PaletteSet(ByVal ImageID As Integer, ByVal ColorEntries() As Color) As TorreZoStatus
        resetStatus()
        Dim basePalette As New ColorPalette
        Dim isPalleteSemiTransparent As Boolean
        If IsPixelFormatIndexed(ImageID) Then
            ' A Nothing array throws NullReferenceException here, before any validity check.
            Dim newEntriesCount As Integer = ColorEntries.Length
            ' An empty array or an invalid image skips the write entirely and returns the status
            ' left by resetStatus.
            If (Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) And newEntriesCount > 0) Then
                basePalette.Initialize()
                basePalette.Count = newEntriesCount
                isPalleteSemiTransparent = False
                ' The loop counts from 1 but indexes with i - 1, so entries 0 through
                ' newEntriesCount - 1 are copied in order.
                For i As Integer = 1 To newEntriesCount
                    basePalette.Entries(i - 1) = ColorEntries(i - 1).ToArgb
                    If ColorEntries(i - 1).A < 255 Then isPalleteSemiTransparent = True
                Next
                ' Flags are rebuilt from the new entries, not copied from the old palette. Any
                ' entry with alpha below 255 sets HasAlpha; a fully opaque palette gets Halftone
                ' instead. Example: one entry with alpha 128 among 255 opaque entries gives
                ' HasAlpha.
                If isPalleteSemiTransparent Then
                    basePalette.flags = basePalette.flags Or PaletteFlags.HasAlpha
                Else
                    basePalette.flags = basePalette.flags Or PaletteFlags.Halftone
                End If
                m_Stat = Globals.GdPictureBitmapManager.SetImagePaletteEx(ImageID, basePalette)
            End If
        Else
            m_Stat = TorreZoStatus.NotIndexedPixelFormat
        End If
        Return m_Stat
    End Function

#End Region

#Region "RGBtoCMY"

    ''' <summary>
    ''' Converts the color components from RGB space to CMY space.
    ''' </summary>
    ''' <param name="Red">The red component value.</param>
    ''' <param name="Green">The green component value.</param>
    ''' <param name="Blue">The blue component value.</param>
    ''' <param name="Cyan">The byref variable receiving the cyan component value  of the color.</param>
    ''' <param name="Magenta">The byref variable receiving the magenta component value  of the color.</param>
    ''' <param name="Yellow">The byref variable receiving the yellow component value  of the color.</param>
    ''' <remarks>
    ''' For more conversion tables, see modTypes.vb.
    ''' </remarks>
    Sub ColorRGBtoCMY(ByVal Red As Integer, ByVal Green As Integer, ByVal Blue As Integer, ByRef Cyan As Integer, ByRef Magenta As Integer, ByRef Yellow As Integer)
        Dim CMY As New cCMY
        CMY.R = Red
        CMY.G = Green
        CMY.B = Blue
        Cyan = CMY.C
        Magenta = CMY.M
        Yellow = CMY.Y
    End Sub

    ''' <summary>
    ''' Converts the color components from RGB space to CMYK space.
    ''' </summary>
    ''' <param name="Red">The red component value.</param>
    ''' <param name="Green">The green component value.</param>
    ''' <param name="Blue">The blue component value.</param>
    ''' <param name="Cyan">The byref variable receiving the cyan component value  of the color.</param>
    ''' <param name="Magenta">The byref variable receiving the magenta component value  of the color.</param>
    ''' <param name="Yellow">The byref variable receiving the yellow component value  of the color.</param>
    ''' <param name="Black">The byref variable receiving the black component value  of the color.</param>
    ''' <remarks>For more conversion tables, see modTypes.vb.</remarks>
    Sub ColorRGBtoCMYK(ByVal Red As Integer, ByVal Green As Integer, ByVal Blue As Integer, ByRef Cyan As Integer, ByRef Magenta As Integer, ByRef Yellow As Integer, ByRef Black As Integer)
        Dim CMYK As New cCMYK
        CMYK.R = Red
        CMYK.G = Green
        CMYK.B = Blue
        Cyan = CMYK.C
        Magenta = CMYK.M
        Yellow = CMYK.Y
        Black = CMYK.K
    End Sub

#End Region

#Region "CMYtoRGB"

    ''' <summary>
    ''' Converts the color components from CMYK space to RGB space.
    ''' </summary>
    ''' <param name="Cyan">The cyan component value.</param>
    ''' <param name="Magenta">The magenta component value.</param>
    ''' <param name="Yellow">The yellow component value.</param>
    ''' <param name="Black">The black component value.</param>
    ''' <param name="Red">The byref variable receiving the red component value  of the color.</param>
    ''' <param name="Green">The byref variable receiving the green component value  of the color.</param>
    ''' <param name="Blue">The byref variable receiving the blue component value  of the color.</param>
    ''' <remarks>For more conversion tables, see modTypes.vb.</remarks>
    Sub ColorCMYKtoRGB(ByVal Cyan As Integer, ByVal Magenta As Integer, ByVal Yellow As Integer, ByVal Black As Integer, ByRef Red As Integer, ByRef Green As Integer, ByRef Blue As Integer)
        Dim cmyk As New cCMYK
        cmyk.FromCMYK(Cyan, Magenta, Yellow, Black)
        Red = cmyk.R
        Green = cmyk.G
        Blue = cmyk.B
    End Sub

    ''' <summary>
    ''' Converts the color components from CMY space to RGB space.
    ''' </summary>
    ''' <param name="Cyan">The cyan component value.</param>
    ''' <param name="Magenta">The magenta component value.</param>
    ''' <param name="Yellow">The yellow component value.</param>
    ''' <param name="Red">The byref variable receiving the red component value  of the color.</param>
    ''' <param name="Green">The byref variable receiving the green component value  of the color.</param>
    ''' <param name="Blue">The byref variable receiving the blue component value  of the color.</param>
    ''' <remarks>For more conversion tables, see modTypes.vb.</remarks>
    Sub ColorCMYtoRGB(ByVal Cyan As Integer, ByVal Magenta As Integer, ByVal Yellow As Integer, ByRef Red As Integer, ByRef Green As Integer, ByRef Blue As Integer)
        Dim cmy As New cCMY
        cmy.FromCMY(Cyan, Magenta, Yellow)
        Red = cmy.R
        Green = cmy.G
        Blue = cmy.B
    End Sub

#End Region

#Region "HSL Converters"

    ''' <summary>
    ''' Converts the color components from RGB space to HSL space.
    ''' </summary>
    ''' <param name="Red">The red component value.</param>
    ''' <param name="Green">The green component value.</param>
    ''' <param name="Blue">The blue component value.</param>
    ''' <param name="Hue">The byref variable receiving the hue component value of the color.</param>
    ''' <param name="Saturation">The byref variable receiving the saturation component value  of the color.</param>
    ''' <param name="Lightness">The byref variable receiving the lightness component value  of the color.</param>
    ''' <remarks>For more conversion tables, see modTypes.vb.</remarks>
    Sub ColorRGBtoHSL(ByVal Red As Byte, ByVal Green As Byte, ByVal Blue As Byte, ByRef Hue As Single, _
                      ByRef Saturation As Single, ByRef Lightness As Single)
        RGBtoHSL(Red, Green, Blue, Hue, Saturation, Lightness)
    End Sub

    ''' <summary>
    ''' Converts the color components from HSL space to RGB space.
    ''' </summary>
    ''' <param name="Hue">The hue component value.</param>
    ''' <param name="Saturation">The saturation component value.</param>
    ''' <param name="Lightness">The lightness component value.</param>
    ''' <param name="Red">The byref variable receiving the red component value of the color.</param>
    ''' <param name="Green">The byref variable receiving the green component value of the color.</param>
    ''' <param name="Blue">The byref variable receiving the blue component value of the color.</param>
    ''' <remarks>For more conversion tables, see modTypes.vb.</remarks>
    Sub ColorHSLtoRGB(ByVal Hue As Single, ByVal Saturation As Single, ByVal Lightness As Single, ByRef Red As Byte, _
                      ByRef Green As Byte, ByRef Blue As Byte)
        HSLtoRGB(Hue, Saturation, Lightness, Red, Green, Blue)
    End Sub

#End Region

#Region "ARGB"
    ''' <summary>
    ''' Creates a new color structure with the specified alpha, red, green and blue component values.
    ''' </summary>
    ''' <param name="Alpha">The alpha component value.</param>
    ''' <param name="Red">The red component value.</param>
    ''' <param name="Green">The green component value.</param>
    ''' <param name="Blue">The blue component value.</param>
    ''' <returns>A color structure.</returns>
    Public Function ARGB(ByVal Alpha As Byte, ByVal Red As Byte, ByVal Green As Byte, ByVal Blue As Byte) As System.Drawing.Color
        resetStatus()
        ARGB = Color.FromArgb(Alpha, Red, Green, Blue)
    End Function

    ''' <summary>
    ''' Creates a new color structure with the specified red, green and blue component values.
    ''' </summary>
    ''' <param name="Red">The red component value.</param>
    ''' <param name="Green">The green component value.</param>
    ''' <param name="Blue">The blue component value.</param>
    ''' <returns>A color structure.</returns>
    Public Function ARGB(ByVal Red As Byte, ByVal Green As Byte, ByVal Blue As Byte) As System.Drawing.Color
        resetStatus()
        ' This overload always produces an opaque colour (alpha 255).
        Return ARGB(255, Red, Green, Blue)
    End Function

    ''' <summary>
    ''' Creates a new color structure from the specified 32-bit ARGB value.
    ''' </summary>
    ''' <param name="iargb">A value specifying the 32-bit ARGB value.</param>
    ''' <returns>A color structure.</returns>
    Public Function ARGB(ByVal iargb As Integer) As System.Drawing.Color
        resetStatus()
        ' The top byte of iargb is alpha. Example: &H00FF0000 gives a fully transparent red, not
        ' an opaque one.
        Return Color.FromArgb(iargb)
    End Function

    ''' <summary>
    ''' Creates a new 32-bit ARGB value based on the specified alpha, red, green and blue component values.
    ''' </summary>
    ''' <param name="Alpha">The alpha component value.</param>
    ''' <param name="Red">The red component value.</param>
    ''' <param name="Green">The green component value.</param>
    ''' <param name="Blue">The blue component value.</param>
    ''' <returns>The 32-bit ARGB value.</returns>
    Public Function ARGBI(ByVal Alpha As Byte, ByVal Red As Byte, ByVal Green As Byte, ByVal Blue As Byte) As Integer
        resetStatus()
        ' ToArgb packs the components as a signed Integer with alpha in the top byte. Example:
        ' alpha 255, red 0, green 0, blue 0 gives &HFF000000, which is -16777216.
        Return Color.FromArgb(Alpha, Red, Green, Blue).ToArgb
    End Function

#End Region

#Region "AutoDeskew"
    ''' <summary>
    ''' Finds and compensates the skew if any.
    ''' </summary>
    ''' <param name="ImageID">The current image ID.</param>
    ''' <returns>
    ''' A certain status, failure or success.  </returns>
    ''' <remarks> All settings will be automatically set to default values.
    ''' </remarks>
    Function AutoDeskew(ByVal ImageID As Integer) As TorreZoStatus
        Return AutoDeskew(ImageID, 15)
    End Function

    ''' <summary>
    ''' Finds and compensates the skew if any.
    ''' </summary>
    ''' <param name="ImageID">The current image ID.</param>
    ''' <param name="MaxAngleOfResearch">The value indicating the maximum angle to detect.</param>
    ''' <returns> 
    ''' A certain status, failure or success. 
    ''' </returns>
    ''' <remarks>All settings will be automatically set to default values.
    ''' </remarks>
    Function AutoDeskew(ByVal ImageID As Integer, ByVal MaxAngleOfResearch As Single) As TorreZoStatus
        Return AutoDeskew(ImageID, MaxAngleOfResearch, Color.White)
    End Function

    ''' <summary>
    ''' Finds and compensates the skew if any.
    ''' </summary>
    ''' <param name="ImageID">The current image ID.</param>
    ''' <param name="MaxAngleOfResearch">The value indicating the maximum angle to detect.</param>
    ''' <param name="BackColor">The background color.</param>
    ''' <returns>
    ''' A certain status, failure or success.
    ''' </returns>
    ''' <remarks>
    ''' Default settings will be used for the AngleStep and the Optimistic parameters. 
    ''' </remarks>
    Function AutoDeskew(ByVal ImageID As Integer, ByVal MaxAngleOfResearch As Single, ByVal BackColor As Color) As TorreZoStatus
        ' The shorter overloads fill in defaults: a maximum angle of 15, a white background, an
        ' angle step of 0.25 and optimistic mode on.
        Return AutoDeskew(ImageID, MaxAngleOfResearch, BackColor, 0.25, True)
    End Function

    ''' <summary>
    ''' Finds and compensates the skew if any.
    ''' </summary>
    ''' <param name="ImageID">The current image ID.</param>
    ''' <param name="MaxAngleOfResearch">The value indicating the maximum angle to detect.</param>
    ''' <param name="BackColor">The background color.</param>
    ''' <param name="AngleStep">The value indicating the angle increment in Degrees.</param>
    ''' <param name="Optimistic">The boolean value which toggle the optimistic mode during the detection process.</param>
    ''' <returns> 
    ''' A certain status, failure or success. 
    ''' </returns>
    Function AutoDeskew(ByVal ImageID As Integer, ByVal MaxAngleOfResearch As Single, ByVal BackColor As Integer, ByVal AngleStep As Single, ByVal Optimistic As Boolean) As TorreZoStatus
        Return AutoDeskew(ImageID, MaxAngleOfResearch, Color.FromArgb(BackColor), AngleStep, Optimistic)
    End Function

    ''' <summary>
    ''' Finds and compensates the skew if any.
    ''' </summary>
    ''' <param name="ImageID">The current image ID.</param>
    ''' <param name="MaxAngleOfResearch">The value indicating the maximum angle to detect.</param>
    ''' <param name="BackColor">The background color.</param>
    ''' <param name="AngleStep">The value indicating the angle increment in Degrees.</param>
    ''' <param name="Optimistic">The boolean value which toggle the optimistic mode during the detection process.</param>
    ''' <returns> 
    ''' A certain status, failure or success. 
    ''' </returns>
    Function AutoDeskew(ByVal ImageID As Integer, ByVal MaxAngleOfResearch As Single, ByVal BackColor As Color, ByVal AngleStep As Single, ByVal Optimistic As Boolean) As TorreZoStatus
        resetStatus()
        If Not CheckLicenseImageProc(True) Then Return TorreZoStatus.OK
        Dim isImagePaletteGrayscale As Boolean
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            ' GetSkewAngle resets and sets m_Stat itself, so a detection failure is what this
            ' method reports. In that case the angle is 0 and no rotation happens.
            Dim angle As Single = GetSkewAngle(ImageID, MaxAngleOfResearch, AngleStep, Optimistic)
            ' Angles within plus or minus 0.3 degrees are treated as no skew and the image is not
            ' touched. The returned status is then the one left by GetSkewAngle.
            If Math.Abs(angle) > 0.3 Then
                Dim mode As System.Drawing.Drawing2D.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                Dim smooth As Drawing2D.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                Dim bitDepth As Integer = GetBitDepth(ImageID)

                ' For 8-bit images with a colour palette, nearest-neighbour interpolation and no
                ' smoothing make every output pixel a copy of an input pixel. The 8-bit
                ' reconversion below then only has to map the original colours. Grayscale palettes
                ' keep bicubic and anti-aliasing because blended grays are still gray.
                If bitDepth = 8 Then
                    isImagePaletteGrayscale = Globals.GdPictureBitmapManager.HasGrayPalette(ImageID, False)
                    If Not isImagePaletteGrayscale Then
                        mode = Drawing2D.InterpolationMode.NearestNeighbor
                        smooth = Drawing2D.SmoothingMode.None
                    End If
                End If
                ' The image is rotated by the opposite of the detected angle to undo the skew.
                ' Example: a detected angle of 2.1 rotates by -2.1 degrees. The background colour
                ' fills the uncovered corners.
                RotateAnglePreserveDimensionsCenterBackColor_internal(ImageID, -(angle), BackColor, mode, smooth)

                ' bitDepth was captured before the rotation, so it still holds the original depth.
                ' Each branch restores that depth only if the rotation changed it. Depths other
                ' than 1 and 8 are left as the rotation returns them.
                If bitDepth = 1 Then
                    If Not GetBitDepth(ImageID) = 1 Then ConvertTo1Bpp(ImageID)
                ElseIf ((bitDepth = 8) And isImagePaletteGrayscale) Then
                    If Not GetBitDepth(ImageID) = 8 Then GrayScale8Bpp(ImageID, 3)
                ElseIf bitDepth = 8 Then
                    If Not GetBitDepth(ImageID) = 8 Then ConvertTo8BppQ(ImageID)
                End If
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Retrieves the detected skew angle on the specified image.
    ''' </summary>
    ''' <param name="ImageID">The current image ID.</param>
    ''' <param name="MaxAngleOfResearch">The value indicating the maximum angle to detect.</param>
    ''' <returns>A single float containing the detected angle of the specified image.</returns>
    Function GetSkewAngle(ByVal ImageID As Integer, ByVal MaxAngleOfResearch As Single) As Single
        resetStatus()
        ' The same defaults as AutoDeskew: an angle step of 0.25 and optimistic mode on.
        Return GetSkewAngle(ImageID, MaxAngleOfResearch, 0.25, True)
    End Function

    ''' <summary>
    ''' Retrieves the detected skew angle on the specified image.
    ''' </summary>
    ''' <param name="ImageID">The current image ID.</param>
    ''' <param name="MaxAngleOfResearch">The value indicating the maximum angle to detect.</param>
    ''' <param name="AngleStep">The value indicating the angle increment in Degrees.</param>
    ''' <param name="Optimistic">The boolean value which toggle the optimistic mode during the detection process.</param>
    ''' <returns>A single float containing the detected angle of the specified image.</returns>
    Function GetSkewAngle(ByVal ImageID As Integer, ByVal MaxAngleOfResearch As Single, _
                          ByVal AngleStep As Single, ByVal Optimistic As Boolean) As Single
        resetStatus()
        Dim angle As Double = 0

        ' Detection below runs only while m_Stat is OK, so a failed license check skips
        ' everything.
        If Not CheckLicenseImageProc(False) Then m_Stat = TorreZoStatus.InvalidLicense
        If m_Stat = TorreZoStatus.OK Then
            If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
                Dim pNewImageID As Integer = 0
                ' Detection works on 1-bit data. Any other depth is first copied to a temporary
                ' 1-bit image, and a 1-bit source is used directly with pNewImageID left at 0.
                If GetBitDepth(ImageID) <> 1 Then
                    m_Stat = Get1BppATInternal(ImageID, pNewImageID, 50)
                    ' From here on ImageID names the temporary copy, so the bits, width, height
                    ' and stride passed to the filter DLL all come from it. The caller's image is
                    ' never read.
                    ImageID = pNewImageID
                End If

                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = FiltersLibImports.modFiltersDll.GDPICTUREFILTERS_GetSkewAngle(GetBits(ImageID), GetWidth(ImageID), _
                                                                   GetHeight(ImageID), GetStride(ImageID), _
                                                                   angle, MaxAngleOfResearch, _
                                                                   AngleStep, IIf(Optimistic, 1, 0))
                End If
                ' The temporary copy is disposed whether or not detection succeeded. The non-zero
                ' test keeps a 1-bit source, which was never copied, from being disposed.
                If Not pNewImageID = 0 Then Globals.GdPictureBitmapManager.DisposeImage(pNewImageID)
            Else
                m_Stat = TorreZoStatus.InvalidParameter
            End If
        End If

        ' angle starts at 0 and is only written by a successful DLL call. A missing license, an
        ' invalid image or a failed detection therefore all return 0, which only m_Stat tells
        ' apart from a straight page.
        Return CSng(angle)
    End Function

#End Region

End Class
