Imports TorreZo.modMain
Imports TorreZo.modTypes
Imports TorreZo.modUnlock
Imports TorreZo.modTesseractOCR
Imports TorreZo.modBarcodeDM
Imports TorreZo.modBarcode1D
<System.Runtime.InteropServices.ComVisible(False)>
<System.Runtime.InteropServices.ProgId("TorreZoImaging")>
Partial Public Class GdPictureImaging

    Private m_LoadingURL As Boolean
    Private m_inet As cInet
    Private m_TesseractChar As TESSERACTOCRPLUG_CHAR()
    Private m_TesseractCharCount As Integer

    ''' <summary>Retrieves the 8BPP alpha channel of a 32BPP image.</summary>
    ''' <param name="ImageID">The identifier of the image from which an alpha channel has to be retrieved.</param>
    ''' <param name="arPixels">Contains the pixels of the alpha channel loaded from the image.</param>
    ''' <param name="SrcLeft">The horizontal pixel coordinate of the upper-left corner of the area.</param>
    ''' <param name="SrcTop">The vertical pixel coordinate of the upper-left corner of the area.</param>
    ''' <param name="Width">The width of the area in pixels.</param>
    ''' <param name="Height">The height of the area in pixels. </param>
    ''' <value>An aTorreZoStatus</value>
    Function GetAlphaChannel(ImageID As Integer, ByRef arPixels As Byte(), SrcLeft As Integer, SrcTop As Integer, Width As Integer, Height As Integer) As TorreZoStatus
        Dim MyRect As RECT
        MyRect.Top = SrcTop
        ' Bottom and RightRect carry the height and width of the area, not edge coordinates.
        ' For example, SrcLeft 10 with Width 50 gives LeftRect 10 and RightRect 50.
        MyRect.Bottom = Height
        MyRect.LeftRect = SrcLeft
        MyRect.RightRect = Width
        If (ImageID <> 0) Then
            ' arPixels is passed ByRef so the filter can hand back the alpha pixels through
            ' it.
            m_Stat = m_Filters.GetAlphaChannel(ImageID, arPixels, MyRect)
        Else
            ' ImageID 0 is rejected with GenericError without calling the filter.
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Sets the 8BPP alpha channel to a 32BPP image.</summary>
    ''' <param name="ImageID">The identifier of the image on which an alpha channel has to be set.</param>
    ''' <param name="arPixels">Contains the  pixels of the 8BPP alpha channel to be set to the image identified by ImageID. </param>
    ''' <param name="SrcLeft">The horizontal pixel coordinate of the upper-left corner of the area.</param>
    ''' <param name="SrcTop">The vertical pixel coordinate of the upper-left corner of the area.</param>
    ''' <param name="Width">The width of the area in pixels.</param>
    ''' <param name="Height">The height of the area in pixels.</param>
    ''' <remarks>The image identified by the ImageID parameter can be of any type of bitpmap. If it is not in 32BPP, this method will convert it to 32BPP ARGB prior the setting of the alpha channel.</remarks>
    ''' <value>An aTorreZoStatus</value>
    Function SetAlphaChannel(ImageID As Integer, ByRef arPixels As Byte(), SrcLeft As Integer, SrcTop As Integer, Width As Integer, Height As Integer) As TorreZoStatus
        Dim MyRect As RECT
        MyRect.Top = SrcTop
        ' As in GetAlphaChannel, RightRect and Bottom hold the width and height of the area.
        MyRect.Bottom = Height
        MyRect.LeftRect = SrcLeft
        MyRect.RightRect = Width
        ' Both tests must pass for the conversion to be skipped. A 32bpp format without alpha,
        ' or an alpha format of another depth, is converted to 32bpp ARGB so that there is an
        ' alpha channel to write into.
        If Not (modMain.GetPixelFormatBitDepth(modMain.GetImagePixelFormat2(ImageID)) = 32 And modMain.IsPixelFormatHasAlpha(modMain.GetImagePixelFormat2(ImageID))) Then
            m_Stat = modMain.ConvertPixelFormat(ImageID, System.Drawing.Imaging.PixelFormat.Format32bppArgb, False, 0, True)
        Else
            m_Stat = TorreZoStatus.OK
        End If
        If (ImageID <> 0) Then
            m_Stat = m_Filters.SetAlphaChannel(ImageID, arPixels, MyRect)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Sets the color of the image that you want to be transparent, when drawing the image.</summary>
    ''' <param name="ImageID">The identifier of the image on which the transparency color has to be applied.</param>
    ''' <param name="TransparentColor">The color to make transparent when drawing the image.</param>
    ''' <remarks>To avoid any unexpected render, it is recommended to use a 32 bits per pixels image (24bpp RGB + 8bpp Alpha).</remarks>
    ''' <value>An aTorreZoStatus</value>
    Function SetTransparencyColor(ImageID As Integer, TransparentColor As System.Drawing.Color) As TorreZoStatus
        ' This overload fixes Threshold at 100.
        Return SetTransparencyColor(ImageID, TransparentColor, 100)
    End Function

    ''' <summary>Sets the color of the image that you want to be transparent, when drawing the image.</summary>
    ''' <param name="ImageID">The identifier of the image on which the transparency color has to be applied.</param>
    ''' <param name="TransparentColor">The color to make transparent when drawing the image.</param>
    ''' <param name="Threshold">The color change tolerance.</param>
    ''' <remarks>To avoid any unexpected render, it is recommended to use a 32 bits per pixels image (24bpp RGB + 8bpp Alpha).</remarks>
    ''' <value>An aTorreZoStatus</value>
    Function SetTransparencyColor(ImageID As Integer, TransparentColor As System.Drawing.Color, Threshold As Single) As TorreZoStatus
        Dim MatrixOneUnused As Matrix3x3xFilter
        If (ImageID <> 0) Then
            ' SetRectFilter runs before the filter because m_RectFilter is instance state that
            ' every filter method in this class passes on. Its order relative to the filter
            ' call matters.
            SetRectFilter(ImageID)
            m_Stat = TorreZoStatus.OK
            ' Formats without alpha are converted to 32bpp ARGB first. The filter below runs
            ' only if that conversion returned OK.
            If Not (IsPixelFormatHasAlpha(ImageID)) Then
                m_Stat = modMain.ConvertPixelFormat(ImageID, System.Drawing.Imaging.PixelFormat.Format32bppArgb, False, 0, True)
            End If
            If (m_Stat = TorreZoStatus.OK) Then
                ' The color goes to the filter as a packed ARGB integer from ToArgb, with
                ' Threshold in the main value slot.
                m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.ColorToTransparencyFilter, ImageID, Threshold, m_RectFilter, MatrixOneUnused, 0.0F, 0.0F, 0.0F, TransparentColor.ToArgb, 0, 0, 0)
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Sets the transparency value of the image that you want to be transparent, when drawing the image.</summary>
    ''' <param name="ImageID">The identifier of the image on which the transparency color has to be applied.</param>
    ''' <param name="TransparencyValue">The transparency value (0-255).</param>
    ''' <remarks>To avoid any unexpected render, it is recommended to use a 32 bits per pixels image (24bpp RGB + 8bpp Alpha).</remarks>
    ''' <value>An aTorreZoStatus</value>
    Function SetTransparency(ImageID As Integer, TransparencyValue As Integer) As TorreZoStatus
        Dim MatrixOneUnused As Matrix3x3xFilter
        If (ImageID <> 0) Then
            SetRectFilter(ImageID)
            m_Stat = TorreZoStatus.OK
            ' Formats without alpha are converted to 32bpp ARGB before the transparency value
            ' is applied.
            If Not (IsPixelFormatHasAlpha(ImageID)) Then
                m_Stat = modMain.ConvertPixelFormat(ImageID, System.Drawing.Imaging.PixelFormat.Format32bppArgb, False, 0, True)
            End If
            If (m_Stat = TorreZoStatus.OK) Then
                m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.TransparencyFilter, ImageID, TransparencyValue, m_RectFilter, MatrixOneUnused, 0.0F, 0.5F, 1.0F, 0, 0, 0, 0)
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Sets the brightess, contrast, saturation and/or gamma correction of an image.</summary>
    ''' <param name="ImageID">The identifier of the image on which the brightess, contrast, saturation and/or gamma correction have to be applied.</param>
    ''' <param name="Brightness">The brightess unit changes (-255 to 255).</param>
    ''' <param name="Contrast">The contrast unit changes (-100 to 100).</param>
    ''' <param name="Saturation">The saturation unit changes (-255 to 255).</param>
    ''' <param name="Gamma">The gamma level (0 to 255).</param>
    ''' <value>An aTorreZoStatus</value>
    Function SetBCSG(ImageID As Integer, Brightness As Integer, Contrast As Integer, Saturation As Integer, Gamma As Integer) As TorreZoStatus
        Dim MatrixOneUnused As Matrix3x3xFilter
        If (ImageID <> 0) Then
            SetRectFilter(ImageID)
            ' 1bpp images are turned into 8bpp grayscale before the filter is applied.
            If (GetBitDepth(ImageID) = 1) Then
                GrayScale8Bpp(ImageID, 3)
            End If
            ' Gamma reaches the filter offset by 100, so a Gamma of 0 is passed as 100 and -50
            ' as 50. Contrast and Saturation travel in the integer slots after the three
            ' floats.
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.BCSGFilter, ImageID, Brightness, m_RectFilter, MatrixOneUnused, 0.0F, 0.0F, 0.0F, Contrast, Saturation, 100 + Gamma, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function


    ''' <summary>Sets the brightess of an image.</summary>
    ''' <param name="ImageID">The identifier of the image on which the brightess has to be applied.</param>
    ''' <param name="Brightness">The brightess unit changes (-255 to 255).</param>
    ''' <value>An aTorreZoStatus</value>
    Function SetBrightness(ImageID As Integer, Brightness As Integer) As TorreZoStatus
        Dim MatrixOneUnused As Matrix3x3xFilter
        If (ImageID <> 0) Then
            SetRectFilter(ImageID)
            ' As in SetBCSG, 1bpp images are made 8bpp grayscale first.
            If (GetBitDepth(ImageID) = 1) Then
                GrayScale8Bpp(ImageID, 3)
            End If
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.BrightnessFilter, ImageID, Brightness, m_RectFilter, MatrixOneUnused, 0.0F, 0.5F, 1.0F, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function


    ''' <summary>Sets the contrast of an image.</summary>
    ''' <param name="ImageID">The identifier of the image on which the contrast has to be applied.</param>
    ''' <param name="Contrast">The contrast unit changes (-255 to 255).</param>
    ''' <value>An aTorreZoStatus</value>
    Function SetContrast(ImageID As Integer, Contrast As Integer) As TorreZoStatus
        Dim MatrixOneUnused As Matrix3x3xFilter
        If (ImageID <> 0) Then
            SetRectFilter(ImageID)
            ' As in SetBCSG, 1bpp images are made 8bpp grayscale first.
            If (GetBitDepth(ImageID) = 1) Then
                GrayScale8Bpp(ImageID, 3)
            End If
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.ContrastFilter, ImageID, Contrast, m_RectFilter, MatrixOneUnused, 0.0F, 0.5F, 1.0F, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Sets the gamma level of an image.</summary>
    ''' <param name="ImageID">The identifier of the image on which the gamma correction has to be applied.</param>
    ''' <param name="Gamma">The gamma level (-255 to 255).</param>
    ''' <value>An aTorreZoStatus</value>
    Function SetGammaCorrection(ImageID As Integer, Gamma As Integer) As TorreZoStatus
        Dim MatrixOneUnused As Matrix3x3xFilter
        If (ImageID <> 0) Then
            SetRectFilter(ImageID)
            ' As in SetBCSG, 1bpp images are made 8bpp grayscale first.
            If (GetBitDepth(ImageID) = 1) Then
                GrayScale8Bpp(ImageID, 3)
            End If
            ' The same offset as in SetBCSG applies: a Gamma of 20 is passed to the filter as
            ' 120.
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.GammaFilter, ImageID, 100 + Gamma, m_RectFilter, MatrixOneUnused, 0.0F, 0.5F, 1.0F, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Sets the saturation level of an image.</summary>
    ''' <param name="ImageID">The identifier of the image on which the saturation has to be applied.</param>
    ''' <param name="Saturation">The saturation unit changes (-255 to 255).</param>
    ''' <value>An aTorreZoStatus</value>
    Function SetSaturation(ImageID As Integer, Saturation As Integer) As TorreZoStatus
        Dim MatrixOneUnused As Matrix3x3xFilter
        If (ImageID <> 0) Then
            SetRectFilter(ImageID)
            ' As in SetBCSG, 1bpp images are made 8bpp grayscale first.
            If (GetBitDepth(ImageID) = 1) Then
                GrayScale8Bpp(ImageID, 3)
            End If
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.SaturationFilter, ImageID, Saturation, m_RectFilter, MatrixOneUnused, 0.0F, 0.5F, 1.0F, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function


    ''' <summary>Copies an area of an image to the clipboard.</summary>
    ''' <param name="ImageID">The identifier of the image to be copied to the clipboard.</param>
    ''' <param name="SrcLeft">The horizontal pixel coordinate of the upper-left corner of the area to be copied.</param>
    ''' <param name="SrcTop">The vertical pixel coordinate of the upper-left corner of the area to be copied.</param>
    ''' <param name="Width">The width of the area to be copied in pixels.</param>
    ''' <param name="Height">The height of the area to be copied in pixels.</param>
    ''' <value>An aTorreZoStatus</value>
    Function CopyRegionToClipboard(ImageID As Integer, SrcLeft As Integer, SrcTop As Integer, Width As Integer, Height As Integer) As TorreZoStatus
        ' The license is checked before ImageID, so an unlicensed call returns InvalidLicense
        ' even when ImageID is 0.
        If Not (modUnlock.CheckLicenseImageProc()) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        Dim tmpID As Integer
        Dim MyPixelFormat As System.Drawing.Imaging.PixelFormat
        If (ImageID <> 0) Then
            m_Stat = modMain.GetImagePixelFormat(ImageID, MyPixelFormat)
            If (m_Stat = TorreZoStatus.OK) Then
                ' The area is cloned into a temporary image in the source pixel format, so
                ' only that region reaches the clipboard.
                m_Stat = modMain.CloneBitmapAreaI(SrcLeft, SrcTop, Width, Height, MyPixelFormat, ImageID, tmpID)
                If (m_Stat = TorreZoStatus.OK) Then
                    m_Stat = modMain.CopyToClipboard(tmpID)
                    ' The temporary image is disposed once the clipboard copy has been tried,
                    ' whatever status that copy returned.
                    modMain.DisposeImage(tmpID)
                End If
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function


    ''' <summary>Copy an image to the clipboard.</summary>
    ''' <param name="ImageID">The identifier of the image to be copied to the clipboard.</param>
    ''' <value>An aTorreZoStatus</value>
    Function CopyToClipboard(ImageID As Integer) As TorreZoStatus
        ' The license check comes first, so no image is read when it fails.
        If Not (modUnlock.CheckLicenseImageProc()) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        ' There is no ImageID check here; the status from modMain.CopyToClipboard is passed on
        ' unchanged.
        m_Stat = modMain.CopyToClipboard(ImageID)
        Return m_Stat
    End Function

    ''' <summary>Delete any image from the clipboard.</summary>
    ''' <remarks>You should always call this method after calling the CopyToClipboard() method since several other applications may receive your images if NOT deleted.</remarks>
    Sub DeleteClipboardData()
        ' Clipboard.Clear removes all clipboard data, not only images placed there by this
        ' class. Like the other Clipboard calls, it needs an STA thread.
        System.Windows.Forms.Clipboard.Clear()
    End Sub

    ''' <summary>Adjust the pixel Red, Green and Blue (RGB) components of an image. The motivation funding this function is to include a simple and powerful algorithm of the RGB adjustement to the TorreZo.NET imaging component.</summary>
    ''' <param name="ImageID">The identifier of the image on which the RGB adjustement has to be applied.</param>
    ''' <param name="RedAdjust">The Red percentage adjustement (-100 to 100)</param>
    ''' <param name="GreenAdjust">The Green percentage adjustement (-100 to 100)</param>
    ''' <param name="BlueAdjust">The Blue percentage adjustement (-100 to 100)</param>
    ''' <value>An aTorreZoStatus</value>
    Function AdjustRGB(ImageID As Integer, RedAdjust As Integer, GreenAdjust As Integer, BlueAdjust As Integer) As TorreZoStatus
        Dim MatrixOneUnused As Matrix3x3xFilter
        If (ImageID <> 0) Then
            SetRectFilter(ImageID)
            ' The main value is 0 here, and the three channel adjustments travel in the
            ' integer slots.
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.AdjustRGBFilter, ImageID, 0, m_RectFilter, MatrixOneUnused, 0.0F, 0.5F, 1.0F, RedAdjust, GreenAdjust, BlueAdjust, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function


    ''' <summary>Swap the target color of an image.</summary>
    ''' <param name="ImageID">The identifier of the image on which the color's swap has to be applied.</param>
    ''' <param name="ColorSrc">The targetted color to be swapped.</param>
    ''' <param name="ColorDst">The new color.</param>
    ''' <value>An aTorreZoStatus</value>
    Function SwapColor(ImageID As Integer, ColorSrc As System.Drawing.Color, ColorDst As System.Drawing.Color) As TorreZoStatus
        ' This overload fixes Threshold at 100.
        Return SwapColor(ImageID, ColorSrc, ColorDst, 100)
    End Function


    ''' <summary>Swap the target color of an image.</summary>
    ''' <param name="ImageID">The identifier of the image on which the color's swap has to be applied.</param>
    ''' <param name="ColorSrc">The targetted color to be swapped.</param>
    ''' <param name="ColorDst">The new color.</param>
    ''' <param name="Threshold">The color change tolerance.</param>
    ''' <value>An aTorreZoStatus</value>
    Function SwapColor(ImageID As Integer, ColorSrc As System.Drawing.Color, ColorDst As System.Drawing.Color, Threshold As Single) As TorreZoStatus
        Dim MatrixOneUnused As Matrix3x3xFilter
        If (ImageID <> 0) Then
            SetRectFilter(ImageID)
            ' ColorSrc and ColorDst travel as packed ARGB integers in the first two integer
            ' slots, and Threshold takes the main value slot.
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.SwapColor, ImageID, Threshold, m_RectFilter, MatrixOneUnused, 0.0F, 0.0F, 0.0F, ColorSrc.ToArgb, ColorDst.ToArgb, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Keep the Red Channel of an image.</summary>
    ''' <param name="ImageID">The identifier of the image.</param>
    ''' <value>An aTorreZoStatus</value>
    Function KeepRedComponent(ImageID As Integer) As TorreZoStatus
        Dim MatrixOneUnused As Matrix3x3xFilter
        If (ImageID <> 0) Then
            SetRectFilter(ImageID)
            ' No value is needed beyond the filter kind, so the main value is 0.
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.KeepRedComponent, ImageID, 0, m_RectFilter, MatrixOneUnused, 0.0F, 0.5F, 1.0F, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Keep the Green Channel of an image.</summary>
    ''' <param name="ImageID">The identifier of the image.</param>
    ''' <value>An aTorreZoStatus</value>
    Function KeepGreenComponent(ImageID As Integer) As TorreZoStatus
        Dim MatrixOneUnused As Matrix3x3xFilter
        If (ImageID <> 0) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.KeepGreenComponent, ImageID, 0, m_RectFilter, MatrixOneUnused, 0.0F, 0.5F, 1.0F, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Keep the Blue Channel of an image.</summary>
    ''' <param name="ImageID">The identifier of the image.</param>
    ''' <value>An aTorreZoStatus</value>
    Function KeepBlueComponent(ImageID As Integer) As TorreZoStatus
        Dim MatrixOneUnused As Matrix3x3xFilter
        If (ImageID <> 0) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.KeepBlueComponent, ImageID, 0, m_RectFilter, MatrixOneUnused, 0.0F, 0.5F, 1.0F, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Removes the Red Channel of an image..</summary>
    ''' <param name="ImageID">The identifier of the image.</param>
    ''' <value>An aTorreZoStatus</value>
    Function RemoveRedComponent(ImageID As Integer) As TorreZoStatus
        Dim MatrixOneUnused As Matrix3x3xFilter
        If (ImageID <> 0) Then
            SetRectFilter(ImageID)
            ' No value is needed beyond the filter kind, so the main value is 0.
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.RemoveRedComponent, ImageID, 0, m_RectFilter, MatrixOneUnused, 0.0F, 0.5F, 1.0F, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Removes the Green Channel of an image.</summary>
    ''' <param name="ImageID">The identifier of the image.</param>
    ''' <value>An aTorreZoStatus</value>
    Function RemoveGreenComponent(ImageID As Integer) As TorreZoStatus
        Dim MatrixOneUnused As Matrix3x3xFilter
        If (ImageID <> 0) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.RemoveGreenComponent, ImageID, 0, m_RectFilter, MatrixOneUnused, 0.0F, 0.5F, 1.0F, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Removes the Blue Channel of an image.</summary>
    ''' <param name="ImageID">The identifier of the image.</param>
    ''' <value>An aTorreZoStatus</value>
    Function RemoveBlueComponent(ImageID As Integer) As TorreZoStatus
        Dim MatrixOneUnused As Matrix3x3xFilter
        If (ImageID <> 0) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.RemoveBlueComponent, ImageID, 0, m_RectFilter, MatrixOneUnused, 0.0F, 0.5F, 1.0F, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Multiplies the blue component of an image.</summary>
    ''' <param name="ImageID">The identifier of the image.</param>
    ''' <param name="Factor">The value by which to multiply the blue channel.</param>
    ''' <value>An aTorreZoStatus</value>
    Function ScaleBlueComponent(ImageID As Integer, Factor As Single) As TorreZoStatus
        Dim MatrixOneUnused As Matrix3x3xFilter
        If (ImageID <> 0) Then
            SetRectFilter(ImageID)
            ' The factor is passed as the main value of the filter call.
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.ScaleBlueComponent, ImageID, Factor, m_RectFilter, MatrixOneUnused, 0.0F, 0.5F, 1.0F, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Multiplies the green component of an image.</summary>
    ''' <param name="ImageID">The identifier of the image.</param>
    ''' <param name="Factor">The value by which to multiply the green channel.</param>
    ''' <value>An aTorreZoStatus</value>
    Function ScaleGreenComponent(ImageID As Integer, Factor As Single) As TorreZoStatus
        Dim MatrixOneUnused As Matrix3x3xFilter
        If (ImageID <> 0) Then
            SetRectFilter(ImageID)
            ' The factor is passed as the main value of the filter call.
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.ScaleGreenComponent, ImageID, Factor, m_RectFilter, MatrixOneUnused, 0.0F, 0.5F, 1.0F, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Multiplies the red component of an image.</summary>
    ''' <param name="ImageID">The identifier of the image.</param>
    ''' <param name="Factor">The value by which to multiply the red channel.</param>
    ''' <value>An aTorreZoStatus</value>
    Function ScaleRedComponent(ImageID As Integer, Factor As Single) As TorreZoStatus
        Dim MatrixOneUnused As Matrix3x3xFilter
        If (ImageID <> 0) Then
            SetRectFilter(ImageID)
            ' The factor is passed as the main value of the filter call.
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.ScaleRedComponent, ImageID, Factor, m_RectFilter, MatrixOneUnused, 0.0F, 0.5F, 1.0F, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Swap the RGB colors channel in an image from R->B, G->R and B->G.</summary>
    ''' <param name="ImageID">The identifier of the image.</param>
    ''' <value>An aTorreZoStatus</value>
    Function SwapColorsRGBtoBRG(ImageID As Integer) As TorreZoStatus
        Dim MatrixOneUnused As Matrix3x3xFilter
        If (ImageID <> 0) Then
            SetRectFilter(ImageID)
            ' The five SwapColorsRGBto methods share one filter and differ only in the mode
            ' number, 1 to 5, passed as the main value. Mode 1 is used here for the BRG order.
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.SwapColorsRGB, ImageID, 1, m_RectFilter, MatrixOneUnused, 0.0F, 0.5F, 1.0F, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Swap the RGB colors channel in an image from R->G, G->B and B->R.</summary>
    ''' <param name="ImageID">The identifier of the image.</param>
    ''' <value>An aTorreZoStatus</value>
    Function SwapColorsRGBtoGBR(ImageID As Integer) As TorreZoStatus
        Dim MatrixOneUnused As Matrix3x3xFilter
        If (ImageID <> 0) Then
            SetRectFilter(ImageID)
            ' Mode 2 of the shared SwapColorsRGB filter is used for the GBR order.
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.SwapColorsRGB, ImageID, 2, m_RectFilter, MatrixOneUnused, 0.0F, 0.5F, 1.0F, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Swap the RGB colors channel in an image from R->R, G->B and B->G.</summary>
    ''' <param name="ImageID">The identifier of the image.</param>
    ''' <value>An aTorreZoStatus</value>
    Function SwapColorsRGBtoRBG(ImageID As Integer) As TorreZoStatus
        Dim MatrixOneUnused As Matrix3x3xFilter
        If (ImageID <> 0) Then
            SetRectFilter(ImageID)
            ' Mode 3 of the shared SwapColorsRGB filter is used for the RBG order.
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.SwapColorsRGB, ImageID, 3, m_RectFilter, MatrixOneUnused, 0.0F, 0.5F, 1.0F, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Swap the RGB colors channel in an image from R->B, G->G and B->R.</summary>
    ''' <param name="ImageID">The identifier of the image.</param>
    ''' <value>An aTorreZoStatus</value>
    Function SwapColorsRGBtoBGR(ImageID As Integer) As TorreZoStatus
        Dim MatrixOneUnused As Matrix3x3xFilter
        If (ImageID <> 0) Then
            SetRectFilter(ImageID)
            ' Mode 4 of the shared SwapColorsRGB filter is used for the BGR order.
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.SwapColorsRGB, ImageID, 4, m_RectFilter, MatrixOneUnused, 0.0F, 0.5F, 1.0F, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Swap the RGB colors channel in an image from R->G, G->R and B->B.</summary>
    ''' <param name="ImageID">The identifier of the image.</param>
    ''' <value>An aTorreZoStatus</value>
    Function SwapColorsRGBtoGRB(ImageID As Integer) As TorreZoStatus
        Dim MatrixOneUnused As Matrix3x3xFilter
        If (ImageID <> 0) Then
            SetRectFilter(ImageID)
            ' Mode 5 of the shared SwapColorsRGB filter is used for the GRB order.
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.SwapColorsRGB, ImageID, 5, m_RectFilter, MatrixOneUnused, 0.0F, 0.5F, 1.0F, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Convert an image palette to an halftone palette.</summary>
    ''' <param name="ImageID">The identifier of the image on which the palette has to be set.</param>
    ''' <value>An aTorreZoStatus</value>
    Function PaletteConvertToHalftone(ImageID As Integer) As TorreZoStatus
        Dim TmpLockBitmap As BitmapData
        Dim MyRect As RECT
        Dim MyPalette As New ColorPalette
        Dim MyPixelFormat As System.Drawing.Imaging.PixelFormat
        ' The pixel format and size are read before ImageID is checked; with ImageID 0 the
        ' method still returns GenericError.
        modMain.GetImagePixelFormat(ImageID, MyPixelFormat)
        ' The rectangle covers the whole image, with the width in RightRect and the height in
        ' Bottom.
        MyRect.LeftRect = 0
        MyRect.Top = 0
        MyRect.RightRect = GetWidth(ImageID)
        MyRect.Bottom = GetHeight(ImageID)
        If (ImageID <> 0) Then
            If (IsPixelFormatIndexed(ImageID)) Then
                m_Stat = modMain.GetImagePalette(ImageID, MyPalette)
                If (m_Stat = TorreZoStatus.OK) Then
                    ' The Or keeps any flags the palette already had and only adds Halftone.
                    MyPalette.flags = MyPalette.flags Or System.Drawing.Imaging.PaletteFlags.Halftone
                    ' Each lock is released right after it is taken, so the image is not left
                    ' locked when SetImagePalette runs or when the method returns. Any failing
                    ' step ends the chain, and that step's status is returned.
                    m_Stat = modMain.BitmapLockBits(ImageID, MyRect, 1, MyPixelFormat, TmpLockBitmap, True)
                    If (m_Stat = TorreZoStatus.OK) Then
                        m_Stat = modMain.BitmapUnlockBits(ImageID, TmpLockBitmap)
                        If (m_Stat = TorreZoStatus.OK) Then
                            m_Stat = modMain.SetImagePalette(ImageID, MyPalette)
                            If (m_Stat = TorreZoStatus.OK) Then
                                ' The second lock and unlock pair runs only after the palette
                                ' was set with OK status.
                                m_Stat = modMain.BitmapLockBits(ImageID, MyRect, 3, MyPixelFormat, TmpLockBitmap, True)
                                If (m_Stat = TorreZoStatus.OK) Then
                                    m_Stat = modMain.BitmapUnlockBits(ImageID, TmpLockBitmap)
                                End If
                            End If
                        End If
                    End If
                End If
            Else
                m_Stat = TorreZoStatus.NotIndexedPixelFormat
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>Ensure that the image palette contains the transparent color.</summary>
    ''' <param name="ImageID">The identifier of the image.</param>
    ''' <param name="TransparentColor">The Transparent color.</param>
    ''' <value>An aTorreZoStatus</value>
    Function PaletteSetTransparentColor(ImageID As Integer, TransparentColor As System.Drawing.Color) As TorreZoStatus
        Dim pPalette(0) As System.Drawing.Color
        Dim NeedToAddTransparentColor As Boolean
        Dim ExistingTransparentColor As Boolean
        Dim PaletteSize As Integer
        If (IsPixelFormatIndexed(ImageID)) Then
            ' The palette is read into pPalette, changed in place there and written back as a
            ' whole.
            m_Stat = PaletteGet(ImageID, pPalette, PaletteSize)
            If (m_Stat = TorreZoStatus.OK) Then
                Dim i As Integer
                For i = 0 To PaletteSize - 1
                    ' The match compares full ARGB values, alpha included, so an entry with
                    ' the same RGB but a different alpha is not matched. Every matching entry
                    ' is made transparent, not just the first one, and its RGB is kept.
                    If (pPalette(i).ToArgb = TransparentColor.ToArgb) Then
                        NeedToAddTransparentColor = True
                        ExistingTransparentColor = True
                        pPalette(i) = System.Drawing.Color.FromArgb(0, pPalette(i).R, pPalette(i).G, pPalette(i).B)
                    End If
                Next i
                ' If the color was not found and the palette holds fewer than 256 entries, one
                ' entry is appended. A full 256-entry palette with no match is left as it is,
                ' and the method still returns the OK from PaletteGet.
                If Not (ExistingTransparentColor) AndAlso (PaletteSize < 256) Then
                    NeedToAddTransparentColor = True
                    ' ReDim Preserve with upper bound PaletteSize grows the array by one
                    ' entry. For example, a 16-entry palette becomes 17 entries, with the new
                    ' color at index 16. No pixel is remapped here, so the appended entry is
                    ' only a palette slot until some pixel refers to it.
                    ReDim Preserve pPalette(PaletteSize)
                    pPalette(PaletteSize) = System.Drawing.Color.FromArgb(0, TransparentColor.R, TransparentColor.G, TransparentColor.B)
                End If
                ' PaletteSet runs only when an entry was changed or appended; otherwise the
                ' image is not touched.
                If (NeedToAddTransparentColor) Then
                    m_Stat = PaletteSet(ImageID, pPalette)
                End If
            End If
            ' Erase runs whether PaletteGet succeeded or failed.
            Erase pPalette
        Else
            m_Stat = TorreZoStatus.NotIndexedPixelFormat
        End If
        Return m_Stat
    End Function

    ''' <summary>Gets the transparent color of an image.</summary>
    ''' <param name="ImageID">The identifier of the image.</param>
    ''' <value>A System.Drawing.Color</value>
    Function PaletteGetTransparentColor(ImageID As Integer) As System.Drawing.Color
        Dim pPalette(0) As System.Drawing.Color
        Dim PaletteSize As Integer
        Dim i As Integer
        Dim TransparentColor As New System.Drawing.Color
        If (IsPixelFormatIndexed(ImageID)) Then
            m_Stat = PaletteGet(ImageID, pPalette, PaletteSize)
            If (m_Stat = TorreZoStatus.OK) Then
                ' The loop does not stop at the first hit, so when several entries have alpha
                ' 0 the last one is returned.
                For i = 0 To PaletteSize - 1
                    If (pPalette(i).A = 0) Then
                        TransparentColor = pPalette(i)
                    End If
                Next i
            End If
        Else
            m_Stat = TorreZoStatus.NotIndexedPixelFormat
        End If
        ' A default Color comes back in three cases: a non-indexed image, a failed palette
        ' read, or a palette with no alpha-0 entry. Only m_Stat tells these cases apart.
        Return TransparentColor
    End Function

    ''' <summary>Returns a boolean value specifying whether an image contains a tranparent color.</summary>
    ''' <param name="ImageID">The identifier of the image.</param>
    ''' <value>A boolean value</value>
    Function PaletteHasTransparentColor(ImageID As Integer) As Boolean
        Dim pPalette(0) As System.Drawing.Color
        Dim PaletteSize As Integer
        Dim i As Integer
        Dim HasTransparentColor As Boolean
        If (IsPixelFormatIndexed(ImageID)) Then
            m_Stat = PaletteGet(ImageID, pPalette, PaletteSize)
            If (m_Stat = TorreZoStatus.OK) Then
                For i = 0 To PaletteSize - 1
                    If (pPalette(i).A = 0) Then
                        HasTransparentColor = True
                    End If
                Next i
            End If
        Else
            m_Stat = TorreZoStatus.NotIndexedPixelFormat
        End If
        ' False covers both "no transparent entry" and "not indexed or unreadable palette";
        ' check m_Stat to tell them apart.
        Return HasTransparentColor
    End Function


End Class
