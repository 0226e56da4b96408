' Wraps a set of image filters and a flood fill for images identified by an integer handle. Each
' Fx method rejects an ImageID of 0 with GenericError, calls SetRectFilter(ImageID), and then
' calls m_Filters.ApplyFilter with a filter selector and a fixed-length argument list in which
' only the third argument and a few numeric slots differ between methods. FloodFill does not use
' ApplyFilter. It reads the seed pixel's color, fills inside a GDI memory DC that holds a bitmap
' of the image, and copies that bitmap back into the image's DC. Every method stores its outcome
' in the shared m_Stat field and returns it.
Imports System.Runtime.InteropServices.Marshal
Imports System.Drawing

Partial Public Class GdPictureImaging


#Region "Private members"

    ''' <summary>
    ''' FloodFill reads this field and the next one as the width and height of its copy-back, right
    ''' after it calls GetImageProperties(ImageID), so they must hold the current image's size at
    ''' that point.
    ''' </summary>
    Private m_CurrentImageHeight As Integer
    Private m_CurrentImageWidth As Integer
    ''' <summary>
    ''' Rectangle passed to every ApplyFilter call. Each filter method calls SetRectFilter(ImageID)
    ''' just before ApplyFilter, so the value used is whatever that call leaves for the image being
    ''' filtered.
    ''' </summary>
    Private m_RectFilter As modTypes.RECT
#End Region

#Region "Filters"

    ''' <summary>
    ''' Uses the FxFillHolesH selector with 2 as the third argument and zeros in every numeric slot.
    ''' </summary>
    Public Function FxBitonalFillHolesH(ByVal ImageID As Integer) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxFillHolesH, ImageID, 2, m_RectFilter, Nothing, 0, 0, 0, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        Return m_Stat

    End Function

    ''' <summary>
    ''' All the RemoveLines methods use the same FxRemoveGeneric selector. The H variants pass 2 and
    ''' the V variants pass 1 as the third argument. The ninth argument is 1 here, 2 for the "2"
    ''' variants and 3 for the "3" variants, so one filter serves all six methods.
    ''' </summary>
    Public Function FxBitonaRemoveLinesH(ByVal ImageID As Integer) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxRemoveGeneric, ImageID, 2, m_RectFilter, Nothing, 0, 0, 0, 1, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        Return m_Stat

    End Function

    ''' <summary>
    ''' Vertical counterpart of FxBitonaRemoveLinesH. It differs only in passing 1 instead of 2 as
    ''' the third argument.
    ''' </summary>
    Public Function FxBitonaRemoveLinesV(ByVal ImageID As Integer) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxRemoveGeneric, ImageID, 1, m_RectFilter, Nothing, 0, 0, 0, 1, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        Return m_Stat

    End Function

    ''' <summary>
    ''' The ninth argument is 2. Vertical/horizontal is still chosen by the third argument.
    ''' </summary>
    Public Function FxBitonaRemoveLinesH2(ByVal ImageID As Integer) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxRemoveGeneric, ImageID, 2, m_RectFilter, Nothing, 0, 0, 0, 2, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        Return m_Stat

    End Function

    Public Function FxBitonaRemoveLinesV2(ByVal ImageID As Integer) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxRemoveGeneric, ImageID, 1, m_RectFilter, Nothing, 0, 0, 0, 2, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        Return m_Stat

    End Function

    ''' <summary>
    ''' The ninth argument is 3, the largest value used in this family.
    ''' </summary>
    Public Function FxBitonaRemoveLinesH3(ByVal ImageID As Integer) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxRemoveGeneric, ImageID, 2, m_RectFilter, Nothing, 0, 0, 0, 3, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        Return m_Stat

    End Function

    Public Function FxBitonaRemoveLinesV3(ByVal ImageID As Integer) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxRemoveGeneric, ImageID, 1, m_RectFilter, Nothing, 0, 0, 0, 3, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        Return m_Stat

    End Function

    ''' <summary>
    ''' FxBitonalDilate8, FxBitonalDilate4 and FxBitonalDilateV all use the FxDilate8 selector. Only
    ''' the third argument tells them apart: 1 here, 2 for Dilate4 and 3 for DilateV.
    ''' </summary>
    Public Function FxBitonalDilate8(ByVal ImageID As Integer) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxDilate8, ImageID, 1, m_RectFilter, Nothing, 0, 0, 0, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        Return m_Stat

    End Function

    Public Function FxBitonalDilate4(ByVal ImageID As Integer) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxDilate8, ImageID, 2, m_RectFilter, Nothing, 0, 0, 0, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        Return m_Stat

    End Function

    ''' <summary>
    ''' Passes 2 as the third argument with the FxErode8 selector. FxBitonalErode4 passes 1 with the
    ''' same selector.
    ''' </summary>
    Public Function FxBitonalErode8(ByVal ImageID As Integer) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxErode8, ImageID, 2, m_RectFilter, Nothing, 0, 0, 0, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        Return m_Stat

    End Function

    Public Function FxBitonalErode4(ByVal ImageID As Integer) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxErode8, ImageID, 1, m_RectFilter, Nothing, 0, 0, 0, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        Return m_Stat

    End Function

    ''' <summary>
    ''' Third argument 3 with the FxDilate8 selector. No other method in this file passes 3 there
    ''' for a dilate.
    ''' </summary>
    Public Function FxBitonalDilateV(ByVal ImageID As Integer) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxDilate8, ImageID, 3, m_RectFilter, Nothing, 0, 0, 0, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        Return m_Stat

    End Function

    ''' <summary>
    ''' Flood fill an area of the image with a given color.
    ''' </summary>
    ''' <param name="ImageID">Image identifier</param>
    ''' <param name="XStart">The horizontal image coordinate of the point where the filling starts.</param>
    ''' <param name="YStart">The vertical image coordinate of the point where the filling starts.</param>
    ''' <param name="FillColor">Color to fill the area.</param>
    ''' <returns>A TorreZoStatus enumeration</returns>
    Public Function FloodFill(ByVal ImageID As Integer, ByVal XStart As Integer, ByVal YStart As Integer, ByVal FillColor As Color) As TorreZoStatus
        ' Runs before any GDI work, because the BitBlt near the end uses m_CurrentImageWidth and
        ' m_CurrentImageHeight as the copy size.
        GetImageProperties(ImageID)
        ' The seed pixel's color is captured before anything is drawn. ExtFloodFill uses it as the
        ' color to replace, so the fill spreads over the connected region that matches the start
        ' pixel.
        Dim SourcePixCol As Color = PixelGetColor(ImageID, XStart, YStart)
        Dim bmp As IntPtr
        ' A memory DC compatible with the screen (IntPtr.Zero as the reference DC). If it cannot
        ' be created, the method returns GenericError without touching the image.
        Dim memDC As IntPtr = modGdi32.CreateCompatibleDC(IntPtr.Zero)
        If Not memDC = IntPtr.Zero Then
            ' If no bitmap is obtained, the memory DC just created is deleted on this path and
            ' GenericError is returned.
            bmp = GetHBitmapFromTorreZoImage(ImageID)
            If Not bmp = IntPtr.Zero Then
                ' Once the bitmap is selected into memDC, drawing on memDC changes that bitmap,
                ' which is later copied back.
                modGdi32.SelectObject(memDC, bmp)
                ' m_Stat has not been assigned in this method yet, so this test sees the status
                ' left by the helper calls above. If it is not OK, the fill and copy are skipped,
                ' but the DC and bitmap are still released below.
                If (m_Stat = TorreZoStatus.OK) Then
                    ' RGB builds the brush color from the R, G and B components only, so the alpha
                    ' of FillColor has no effect on the fill.
                    Dim pBrush As IntPtr = modGdi32.CreateSolidBrush(RGB(FillColor.R, FillColor.G, FillColor.B))
                    Dim oldBrush As IntPtr = modGdi32.SelectObject(memDC, pBrush)
                    ' Fill type 1 is the surface mode, which fills while pixels match the given
                    ' color. The fill paints with the brush currently selected into memDC. The
                    ' seed coordinates are used unchanged because the bitmap's origin is the DC's
                    ' origin. Any return value other than 1 is treated as a Win32Error.
                    If Not modGdi32.ExtFloodFill(memDC, XStart, YStart, RGB(SourcePixCol.R, SourcePixCol.G, SourcePixCol.B), 1) = 1 Then
                        m_Stat = TorreZoStatus.Win32Error
                    End If

                    ' The previous brush is put back before the created brush is deleted, so the
                    ' brush is no longer selected into the DC when it is destroyed.
                    modGdi32.SelectObject(memDC, oldBrush)
                    modGdi32.DeleteObject(pBrush)

                    ' The copy-back only happens when the fill succeeded. A failed fill leaves the
                    ' image unchanged.
                    If (m_Stat = TorreZoStatus.OK) Then
                        ' Copies the whole filled bitmap onto the image's DC at (0,0), using the
                        ' cached image size and the raster-operation code given as the last
                        ' argument.
                        Dim img_dc As IntPtr = GetDCFromTorreZoImage(ImageID)
                        If Not modGdi32.BitBlt(img_dc, 0, 0, m_CurrentImageWidth, m_CurrentImageHeight, memDC, 0, 0, 13369376) = 1 Then
                            m_Stat = TorreZoStatus.Win32Error
                        End If
                        ' The image DC is released whether or not BitBlt succeeded.
                        ReleaseTorreZoImageDC(img_dc)
                    End If

                End If
                ' Reached on both outcomes of the status check, so the DC and the bitmap are
                ' always freed once the bitmap was obtained.
                modGdi32.DeleteDC(memDC)
                ReleaseHBitmap(bmp)
            Else
                m_Stat = TorreZoStatus.GenericError
                modGdi32.DeleteDC(memDC)
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Factor goes in the third argument. 0.5 and 1 fill the float slots that most parameterless
    ''' filters here also use.
    ''' </summary>
    Public Function FxTwirl(ByVal ImageID As Integer, ByVal Factor As Single) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxTwirl, ImageID, Factor, m_RectFilter, Nothing, 0, 0.5F, 1, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat

    End Function

    ''' <summary>
    ''' Same argument layout as FxTwirl, with the FxSwirl selector.
    ''' </summary>
    Public Function FxSwirl(ByVal ImageID As Integer, ByVal Factor As Single) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxSwirl, ImageID, Factor, m_RectFilter, Nothing, 0, 0.5F, 1, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat

    End Function

    ''' <summary>
    ''' Passes 0 as the third argument and the common 0.5/1 float slots.
    ''' </summary>
    Public Function FxMirrorRounded(ByVal ImageID As Integer) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxMirrorRounded, ImageID, 0, m_RectFilter, Nothing, 0, 0.5F, 1, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat

    End Function

    ''' <summary>
    ''' The wave sizes go into the integer slots in the order HeightWave then WidthWave. FxvWaves
    ''' passes them in the opposite order.
    ''' </summary>
    Public Function FxhWaves(ByVal ImageID As Integer, ByVal WidthWave As Integer, ByVal HeightWave As Integer) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxhWaves, ImageID, 0, m_RectFilter, Nothing, 0, 0, 0, HeightWave, WidthWave, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat

    End Function

    ''' <summary>
    ''' Passes WidthWave then HeightWave, the reverse of FxhWaves.
    ''' </summary>
    Public Function FxvWaves(ByVal ImageID As Integer, ByVal WidthWave As Integer, ByVal HeightWave As Integer) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxvWaves, ImageID, 0, m_RectFilter, Nothing, 0, 0, 0, WidthWave, HeightWave, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat

    End Function

    Public Function FxBlur(ByVal ImageID As Integer) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxBlur, ImageID, 0, m_RectFilter, Nothing, 0, 0.5F, 1, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat

    End Function

    Public Function FxScanLine(ByVal ImageID As Integer) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.Fxscanline, ImageID, 0, m_RectFilter, Nothing, 0, 0.5F, 1, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat

    End Function

    ''' <summary>
    ''' Fixed float slots 0.5, 0.25 and 1. FxColorize calls the same selector with these three slots
    ''' computed from its arguments.
    ''' </summary>
    Public Function FxSepia(ByVal ImageID As Integer) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxSepia, ImageID, 0, m_RectFilter, Nothing, 0.5F, 0.25F, 1, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat

    End Function

    ''' <summary>
    ''' Reuses the FxSepia selector. Hue is scaled by 2.4, rounded by CInt, passed through
    ''' modHSL.RotateH40 and divided by 40. Saturation and Luminosity are divided by 100. For
    ''' example, Saturation 25 and Luminosity 100 give 0.25 and 1, the same values FxSepia passes in
    ''' those slots.
    ''' </summary>
    Public Function FxColorize(ByVal ImageID As Integer, ByVal Hue As Single, ByVal Saturation As Single, ByVal Luminosity As Single) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxSepia, ImageID, 0, m_RectFilter, Nothing, modHSL.RotateH40(CInt(2.4 * Hue)) / 40.0F, Saturation / 100.0F, Luminosity / 100.0F, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat

    End Function

    Public Function FxDilate(ByVal ImageID As Integer) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxDilate, ImageID, 0, m_RectFilter, Nothing, 0, 0.5F, 1, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat

    End Function

    Public Function FxStretchContrast(ByVal ImageID As Integer) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxStretchContrast, ImageID, 0, m_RectFilter, Nothing, 0, 0.5F, 1, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat

    End Function

    Public Function FxEqualizeIntensity(ByVal ImageID As Integer) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxEqualizeIntensity, ImageID, 0, m_RectFilter, Nothing, 0, 0.5F, 1, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat

    End Function

    Public Function FxNegative(ByVal ImageID As Integer) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxNegative, ImageID, 0, m_RectFilter, Nothing, 0, 0.5F, 1, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat

    End Function

    Public Function FxFire(ByVal ImageID As Integer) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxFire, ImageID, 0, m_RectFilter, Nothing, 0, 0.5F, 1, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat

    End Function

    ''' <summary>
    ''' Left, Top and Radius go into three consecutive integer slots. The float slots are all zero,
    ''' unlike most filters here.
    ''' </summary>
    Public Function FxHalo(ByVal ImageID As Integer, ByVal Left As Integer, ByVal Top As Integer, ByVal Radius As Integer) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxHalo, ImageID, 0, m_RectFilter, Nothing, 0, 0, 0, Left, Top, Radius, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat

    End Function

    Public Function FxRedEyesCorrection(ByVal ImageID As Integer) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxRedEyesCorrection, ImageID, 0, m_RectFilter, Nothing, 0, 0.5F, 1, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat

    End Function

    ''' <summary>
    ''' The rectangle is set first and SoftenValue is then clamped to 1..100 before it is used as
    ''' the third argument. For example, 0 becomes 1 and 250 becomes 100.
    ''' </summary>
    Public Function FxSoften(ByVal ImageID As Integer, ByVal SoftenValue As Integer) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)

            If SoftenValue < 1 Then SoftenValue = 1
            If SoftenValue > 100 Then SoftenValue = 100

            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxSoften, ImageID, SoftenValue, m_RectFilter, Nothing, 0, 0.5F, 1, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        Return m_Stat

    End Function

    ''' <summary>
    ''' Same argument layout as FxDespeckleMore. Only the selector differs.
    ''' </summary>
    Public Function FxDespeckle(ByVal ImageID As Integer) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxDespeckle, ImageID, 0, m_RectFilter, Nothing, 0, 0.5F, 1, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        Return m_Stat

    End Function

    Public Function FxDespeckleMore(ByVal ImageID As Integer) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxDespeckleMore, ImageID, 0, m_RectFilter, Nothing, 0, 0.5F, 1, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        Return m_Stat

    End Function

    ''' <summary>
    ''' With no color supplied, RGB(0, 120, 120) is passed as the third argument. Through RGB's
    ''' packing that is 0 + 120*256 + 120*65536 = 7895040.
    ''' </summary>
    Public Function FxEmboss(ByVal ImageID As Integer) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxEmboss, ImageID, RGB(0, 120, 120), m_RectFilter, Nothing, 0, 0.5F, 1, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        Return m_Stat

    End Function

    ''' <summary>
    ''' Passes the caller's color packed with RGB from R, G and B, so alpha is dropped. The other
    ''' arguments match the parameterless overload.
    ''' </summary>
    Public Function FxEmboss(ByVal ImageID As Integer, ByVal BackColor As System.Drawing.Color) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxEmboss, ImageID, RGB(BackColor.R, BackColor.G, BackColor.B), m_RectFilter, Nothing, 0, 0.5F, 1, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        Return m_Stat

    End Function

    ''' <summary>
    ''' Same default third argument, RGB(0, 120, 120), as the parameterless FxEmboss, with the
    ''' FxEmbossMore selector.
    ''' </summary>
    Public Function FxEmbossMore(ByVal ImageID As Integer) As TorreZoStatus

        If Not ImageID = 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.TorreZoFilter.FxEmbossMore, ImageID, RGB(0, 120, 120), m_RectFilter, Nothing, 0, 0.5F, 1, 0, 0, 0, 0)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        Return m_Stat

    End Function

#End Region

End Class
