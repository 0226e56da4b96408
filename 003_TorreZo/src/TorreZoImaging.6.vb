Option Strict Off
Option Explicit On
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Partial Public Class GdPictureImaging
    'local variable(s) to hold property value(s)
    Dim m_CurrentImagePixelFormat As PixelFormat

#Region "Methods(Functions & Subs)"


    '-- Transformation: rotates an image by the specified angle
    '     <Angle> is a single representing the rotation angle in degrees. It must be a positive value. If <ImageID> has an ARGB pixel format, the image resulting from the transformation keeps the same format.
    '     The pixels introduced in the resulting image by the transformation are set to the transparent black ARGB(0,0,0,0). 
    Public Function RotateAngle(ByVal ImageID As Integer, ByVal Angle As Single) As TorreZoStatus
        Dim g As IntPtr
        Dim TmpID As Integer
        Dim ColorPal As modTypes.ColorPalette
        Dim pF As New PointF
        Dim Stride As IntPtr
        Dim Theta As Double
        Dim NewWidth As Integer
        Dim NewHeight As Integer
        If ImageID = 0 Then
            m_Stat = TorreZoStatus.GenericError
            Return m_Stat
        End If
        ' Exact right angles go through Rotate with a RotateFlipType. Every other value, including
        ' 0, 360 and negative angles, is drawn through a rotated transform.
        Select Case Angle
            Case 90
                m_Stat = Rotate(ImageID, RotateFlipType.Rotate90FlipNone)
            Case 180
                m_Stat = Rotate(ImageID, RotateFlipType.Rotate180FlipNone)
            Case 270
                m_Stat = Rotate(ImageID, RotateFlipType.Rotate270FlipNone)
            Case Else
                GetImageProperties(ImageID)
                Theta = Angle * (Math.PI / 180)
                ' Bounding box of the rotated image, rounded up: -Int(-x) is the ceiling. For
                ' 100x50 at 30 degrees, the width is 0.5*50 + 0.866*100 = 111.6, giving 112. The
                ' height is 0.5*100 + 0.866*50 = 93.3, giving 94.
                NewWidth = CInt(-Int(-(Math.Abs(Math.Sin(Theta)) * CDbl(m_CurrentImageHeight) + Math.Abs(Math.Cos(Theta)) * CDbl(m_CurrentImageWidth))))
                NewHeight = CInt(-Int(-(Math.Abs(Math.Sin(Theta)) * CDbl(m_CurrentImageWidth) + Math.Abs(Math.Cos(Theta)) * CDbl(m_CurrentImageHeight))))
                ' Centre of the new bitmap. Math.Round rounds halves to even, so an odd width of
                ' 113 gives 56.5 and then 56.
                pF.X = CSng(Math.Round(NewWidth / 2, 0))
                pF.Y = CSng(Math.Round(NewHeight / 2, 0))
                ' The output keeps the source pixel format and has the size of the bounding box,
                ' so the areas outside the rotated source are never drawn on.
                m_Stat = modMain.CreateBitmapFromScan0(NewWidth, NewHeight, 0, m_CurrentImagePixelFormat, Stride, TmpID, False, False)
                If m_Stat = TorreZoStatus.OK Then
                    ' The palette is copied only when the source has a non-empty one, so indexed
                    ' output keeps the source colours.
                    If modMain.GetImagePalette(ImageID, ColorPal) = TorreZoStatus.OK AndAlso ColorPal.Count > 0 Then modMain.SetImagePalette(TmpID, ColorPal)
                    m_Stat = modMain.GetImageGraphicsContext(TmpID, g, m_CurrentImagePixelFormat, False)
                    If m_Stat = TorreZoStatus.OK Then
                        If Angle <> 90 And Angle <> 180 And Angle <> 270 Then
                            modMain.SetInterpolationMode(g, InterpolationMode.HighQualityBicubic)
                            modMain.SetSmoothingMode(g, SmoothingMode.AntiAlias)
                        Else
                            modMain.SetDrawingDefault(g)
                        End If
                        ' Must come before the point mapping and the draw, since both use the
                        ' transform set on g.
                        m_Stat = modMain.RotateWorldTransform(g, Angle, 0)
                        If m_Stat = TorreZoStatus.OK Then
                            ' The centre is mapped through the transform now set on g before
                            ' drawing. The source, drawn centred on that point, then lands centred
                            ' in the output once the rotation applies.
                            modMain.TransformPoints(g, 0, 2, pF, 1)
                            ' Offsets by half the source size from the mapped centre so that the
                            ' middle of the source sits on it. For a 100x50 source the top-left is
                            ' 50 and 25 units before the centre.
                            m_Stat = modMain.DrawImageRectI(g, ImageID, CInt(pF.X + m_CurrentImageWidth * -0.5), CInt(pF.Y + m_CurrentImageHeight * -0.5), m_CurrentImageWidth, m_CurrentImageHeight)
                            If m_Stat = TorreZoStatus.OK Then
                                SetImageProperties(TmpID, False)
                                ImageID = modMain.UpdateGdPictureImage(ImageID, TmpID)
                            Else
                                ' On a failed draw the temporary bitmap is released here. On
                                ' success it is handed to UpdateGdPictureImage instead.
                                modMain.DisposeImage(TmpID)
                            End If
                        End If
                        ' Runs whether the transform and draw succeeded or not, as long as the
                        ' context was obtained.
                        modMain.DeleteGraphics(g)
                    End If
                End If
        End Select
        Return m_Stat
    End Function

    '-- Transformation: rotates an image by the specified angle and draws the rotated image on the specified background color.
    '     <Angle> is a single representing the rotation angle in degrees. It must be a positive value. The image resulting from the transformation has the same pixel format as <ImageID>
    '     The pixels introduced in the resulting image by the transformation are set to <BackColor>. 
    Public Function RotateAngleBackColor(ByVal ImageID As Integer, ByVal Angle As Single, ByVal BackColor As Color) As TorreZoStatus
        Dim g As IntPtr
        Dim TmpID As Integer
        Dim ColorPal As modTypes.ColorPalette
        Dim pF As New PointF
        Dim Stride As IntPtr
        Dim Theta As Double
        Dim NewWidth As Integer
        Dim NewHeight As Integer
        If ImageID = 0 Then
            m_Stat = TorreZoStatus.GenericError
            Return m_Stat
        End If
        GetImageProperties(ImageID)
        Theta = Angle * (Math.PI / 180)
        NewWidth = CInt(-Int(-(Math.Abs(Math.Sin(Theta)) * CDbl(m_CurrentImageHeight) + Math.Abs(Math.Cos(Theta)) * CDbl(m_CurrentImageWidth))))
        NewHeight = CInt(-Int(-(Math.Abs(Math.Sin(Theta)) * CDbl(m_CurrentImageWidth) + Math.Abs(Math.Cos(Theta)) * CDbl(m_CurrentImageHeight))))
        pF.X = CSng(Math.Round(NewWidth / 2, 0))
        pF.Y = CSng(Math.Round(NewHeight / 2, 0))
        m_Stat = modMain.CreateBitmapFromScan0(NewWidth, NewHeight, 0, m_CurrentImagePixelFormat, Stride, TmpID, False, False)
        If m_Stat = TorreZoStatus.OK Then
            If modMain.GetImagePalette(ImageID, ColorPal) = TorreZoStatus.OK AndAlso ColorPal.Count > 0 Then modMain.SetImagePalette(TmpID, ColorPal)
            m_Stat = modMain.GetImageGraphicsContext(TmpID, g, m_CurrentImagePixelFormat, False)
            If m_Stat = TorreZoStatus.OK Then
                ' No Select Case filters the angle here, so right angles also reach this path.
                ' They keep the default drawing mode, while other angles get bicubic sampling and
                ' anti-aliased edges.
                If Angle <> 90 And Angle <> 180 And Angle <> 270 Then
                    modMain.SetInterpolationMode(g, InterpolationMode.HighQualityBicubic)
                    modMain.SetSmoothingMode(g, SmoothingMode.AntiAlias)
                Else
                    modMain.SetDrawingDefault(g)
                End If
                ' The whole bitmap is filled with BackColor before the image is drawn, so only the
                ' corners the rotated source does not cover keep it.
                m_Stat = modMain.GraphicsClear(g, BackColor.ToArgb)
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = modMain.RotateWorldTransform(g, Angle, 0)
                    If m_Stat = TorreZoStatus.OK Then
                        modMain.TransformPoints(g, 0, 2, pF, 1)
                        m_Stat = modMain.DrawImageRectI(g, ImageID, CInt(pF.X + m_CurrentImageWidth * -0.5), CInt(pF.Y + m_CurrentImageHeight * -0.5), m_CurrentImageWidth, m_CurrentImageHeight)
                        If m_Stat = TorreZoStatus.OK Then
                            SetImageProperties(TmpID, False)
                            ImageID = modMain.UpdateGdPictureImage(ImageID, TmpID)
                        Else
                            modMain.DisposeImage(TmpID)
                        End If
                    End If
                End If
                modMain.DeleteGraphics(g)
            End If
        End If
        Return m_Stat
    End Function

    '-- Transformation: resizes the specified image
    '     <NewImageWidth>, <NewImageHeight> are representing respectively the new width and the new height of the resulting image. they must be positive values. If <ImageID> has an ARGB pixel format, the image resulting from the transformation keeps the same format.
    '     The pixels introduced in the resulting image by the transformation are links to the <InterpolationMode> parameter value to compute.
    Public Function Resize(ByVal ImageID As Integer, ByVal NewImageWidth As Integer, ByVal NewImageHeight As Integer, ByVal InterpolationMode As InterpolationMode) As TorreZoStatus
        Dim TmpImg As Integer
        ' The internal result only decides whether the image is swapped. The value returned is
        ' whatever m_Stat holds afterwards.
        If GetResizedTorreZoImageInternal(ImageID, TmpImg, NewImageWidth, NewImageHeight, InterpolationMode, PixelFormat.Undefined, True) = TorreZoStatus.OK Then ImageID = modMain.UpdateGdPictureImage(ImageID, TmpImg)
        Return m_Stat
    End Function

    ''' <summary>
    ''' Returns a resized copy as a new image ID and does not replace the source with it as Resize
    ''' does. The status is available only through m_Stat.
    ''' </summary>
    Public Function GetResizedTorreZoImage(ByVal ImageID As Integer, ByVal NewImageWidth As Integer, ByVal NewImageHeight As Integer, ByVal InterpolationMode As InterpolationMode) As Integer
        Dim TmpImg As Integer
        m_Stat = GetResizedTorreZoImageInternal(ImageID, TmpImg, NewImageWidth, NewImageHeight, InterpolationMode, PixelFormat.Undefined, True)
        Return TmpImg
    End Function

    '-- Transformation: resizes the specified image with the height in conjunction with the width.
    '     <NewImageWidth> and <NewImageHeight> respectively represent the new width and the new Height of the resulting image.it must be positive values. If <ImageID> has an ARGB pixel format, the image resulting from the transformation keeps the same format.
    '     The pixels introduced in the resulting image by the transformation are links to the <InterpolationMode> parameter value to compute.
    Public Function ResizeHeightRatio(ByVal ImageID As Integer, ByVal NewImageHeight As Integer, ByVal InterpolationMode As InterpolationMode) As TorreZoStatus
        Dim NewImageWidth As Integer
        Dim ratio As Double
        If ImageID = 0 Then
            m_Stat = TorreZoStatus.GenericError
            Return m_Stat
        End If
        '-- we calculate the ratio that we have on the height
        ratio = CDbl(GetWidth(ImageID)) / CDbl(GetHeight(ImageID))
        NewImageWidth = CInt(NewImageHeight * ratio)
        m_Stat = Resize(ImageID, NewImageWidth, NewImageHeight, InterpolationMode)
        Return m_Stat
    End Function

    '-- Transformation: resizes the specified image with the width in conjunction with the height.
    '     <NewImageWidth> and <NewImageHeight> respectively represent the new width and the new Height of the resulting image.it must be positive values. if <ImageID> has an ARGB pixel format, the image resulting from the transformation keeps the same format.
    '     The pixels introduced in the resulting image by the transformation are links to the <InterpolationMode> parameter value to compute.
    Public Function ResizeWidthRatio(ByVal ImageID As Integer, ByVal NewImageWidth As Integer, ByVal InterpolationMode As InterpolationMode) As TorreZoStatus
        Dim NewImageHeight As Integer
        Dim ratio As Double
        If ImageID = 0 Then
            m_Stat = TorreZoStatus.GenericError
            Return m_Stat
        End If
        '-- we calculate the ratio that we have on the height
        ratio = CDbl(GetWidth(ImageID)) / CDbl(GetHeight(ImageID))
        ' Same ratio as in ResizeHeightRatio. For 800x600 and a new width of 400, the height is
        ' 400 / 1.333 = 300.
        NewImageHeight = CInt(NewImageWidth / ratio)
        ' The return value of this call is not used. The function returns m_Stat as Resize leaves
        ' it.
        Resize(ImageID, NewImageWidth, NewImageHeight, InterpolationMode)
        Return m_Stat
    End Function

    '-- Transformation: resizes the image by a certain percentage of its original size.
    '     <ScalePercent> is a single representing the scaling factor in percentage to apply on the image. The new width and height of the resulting image are computed and used in the transform processing.
    '     The pixels introduced in the resulting image by the transformation are links to the <InterpolationMode> parameter value to compute.
    Public Function Scale(ByVal ImageID As Integer, ByVal ScalePercent As Single, ByVal InterpolationMode As InterpolationMode) As TorreZoStatus
        ' A zero ID or a non-positive percentage does nothing and returns whatever status m_Stat
        ' already held.
        If ImageID <> 0 And ScalePercent > 0 Then
            ' For 801x600 at 50 percent, 400.5 rounds to even and gives 400, and the height gives
            ' 300.
            Resize(ImageID, CInt(GetWidth(ImageID) * (ScalePercent / 100.0F)), CInt(GetHeight(ImageID) * (ScalePercent / 100.0F)), InterpolationMode)
        End If
        Return m_Stat
    End Function

    '-- Add Boders surrounding the Picture in a certain width like a frame and certain color
    '     <BorderWidth> and <BorderColor> respectively represent the width and the color of the border to add to the image.it must be the valid values.
    Public Function AddBorders(ByVal ImageID As Integer, ByVal BorderWidth As Integer, ByVal BorderColor As Color) As TorreZoStatus
        Dim g As IntPtr
        Dim TmpID As Integer
        Dim ColorPal As modTypes.ColorPalette
        Dim pixF As PixelFormat
        Dim Stride As IntPtr
        If ImageID = 0 Then
            m_Stat = TorreZoStatus.GenericError
            Return m_Stat
        End If
        GetImageProperties(ImageID)
        m_Stat = modMain.GetImagePixelFormat(ImageID, pixF)
        If m_Stat = TorreZoStatus.OK Then
            ' The new bitmap is the source plus a border on all four sides. A 100x80 source with
            ' BorderWidth 10 gives 120x100, and the source is drawn at (10,10).
            m_Stat = modMain.CreateBitmapFromScan0(GetWidth(ImageID) + BorderWidth * 2, GetHeight(ImageID) + BorderWidth * 2, 0, pixF, Stride, TmpID, False, False)
            If m_Stat = TorreZoStatus.OK Then
                If modMain.GetImagePalette(ImageID, ColorPal) = TorreZoStatus.OK AndAlso ColorPal.Count > 0 Then modMain.SetImagePalette(TmpID, ColorPal)
                m_Stat = modMain.GetImageGraphicsContext(TmpID, g, m_CurrentImagePixelFormat, False)
                If m_Stat = TorreZoStatus.OK Then
                    modMain.SetDrawingDefault(g)
                    m_Stat = modMain.DrawImageRectI(g, ImageID, BorderWidth, BorderWidth, GetWidth(ImageID), GetHeight(ImageID))
                    If m_Stat = TorreZoStatus.OK Then
                        SetImageProperties(TmpID, False)
                        ImageID = modMain.UpdateGdPictureImage(ImageID, TmpID)
                    End If
                    modMain.DeleteGraphics(g)
                End If
            End If
        End If
        ' Borders are painted only if the enlarged image replaced the source. From here GetWidth
        ' and GetHeight return the enlarged size.
        If m_Stat = TorreZoStatus.OK Then
            ' For the 120x100 example the strips are top (0,0,120,10), bottom (0,90,120,10), left
            ' (0,10,10,80) and right (110,10,10,80). The side strips stop short of the corners
            ' already covered by the top and bottom strips. Each strip is drawn only if the
            ' previous one succeeded.
            m_Stat = DrawFilledRectangle(ImageID, 0, 0, GetWidth(ImageID), BorderWidth, BorderColor, False)
            If m_Stat = TorreZoStatus.OK Then
                m_Stat = DrawFilledRectangle(ImageID, 0, GetHeight(ImageID) - BorderWidth, GetWidth(ImageID), BorderWidth, BorderColor, False)
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = DrawFilledRectangle(ImageID, 0, BorderWidth, BorderWidth, GetHeight(ImageID) - BorderWidth * 2, BorderColor, False)
                    If m_Stat = TorreZoStatus.OK Then m_Stat = DrawFilledRectangle(ImageID, GetWidth(ImageID) - BorderWidth, BorderWidth, BorderWidth, GetHeight(ImageID) - BorderWidth * 2, BorderColor, False)
                End If
            End If
        End If
        Return m_Stat
    End Function

    '-- Add Boders on the Top side of the Picture in a certain height like a frame and certain color
    '     <BorderHeight> and <BorderColor> respectively represent the Height and the color of the border to add to the image.it must be the valid values.
    Public Function AddBorderTop(ByVal ImageID As Integer, ByVal BorderHeight As Integer, ByVal BorderColor As Color) As TorreZoStatus
        Dim g As IntPtr
        Dim TmpID As Integer
        Dim ColorPal As modTypes.ColorPalette
        Dim pixF As PixelFormat
        Dim Stride As IntPtr
        If ImageID = 0 Then
            m_Stat = TorreZoStatus.GenericError
            Return m_Stat
        End If
        m_Stat = modMain.GetImagePixelFormat(ImageID, pixF)
        If m_Stat = TorreZoStatus.OK Then
            GetImageProperties(ImageID)
            ' The height grows by BorderHeight and the source is drawn that far down, leaving an
            ' empty strip at the top that the fill then colours.
            m_Stat = modMain.CreateBitmapFromScan0(GetWidth(ImageID), GetHeight(ImageID) + BorderHeight, 0, pixF, Stride, TmpID, False, False)
            If m_Stat = TorreZoStatus.OK Then
                If modMain.GetImagePalette(ImageID, ColorPal) = TorreZoStatus.OK AndAlso ColorPal.Count > 0 Then modMain.SetImagePalette(TmpID, ColorPal)
                m_Stat = modMain.GetImageGraphicsContext(TmpID, g, m_CurrentImagePixelFormat, False)
                If m_Stat = TorreZoStatus.OK Then
                    modMain.SetDrawingDefault(g)
                    m_Stat = modMain.DrawImageRectI(g, ImageID, 0, BorderHeight, GetWidth(ImageID), GetHeight(ImageID))
                    If m_Stat = TorreZoStatus.OK Then
                        SetImageProperties(TmpID, False)
                        ImageID = modMain.UpdateGdPictureImage(ImageID, TmpID)
                        m_Stat = DrawFilledRectangle(ImageID, 0, 0, GetWidth(ImageID), BorderHeight, BorderColor, False)
                    End If
                    modMain.DeleteGraphics(g)
                End If
            End If
        End If
        Return m_Stat
    End Function

    '-- Add Boders on the Bottom side of the Picture in a certain Height like a frame and certain color
    '     <BorderHeight> and <BorderColor> respectively represent the height and the color of the border to add to the image.it must be the valid values.
    Public Function AddBorderBottom(ByVal ImageID As Integer, ByVal BorderHeight As Integer, ByVal BorderColor As Color) As TorreZoStatus
        Dim g As IntPtr
        Dim TmpID As Integer
        Dim ColorPal As modTypes.ColorPalette
        Dim pixF As PixelFormat
        Dim Stride As IntPtr
        If ImageID = 0 Then
            m_Stat = TorreZoStatus.GenericError
            Return m_Stat
        End If
        m_Stat = modMain.GetImagePixelFormat(ImageID, pixF)
        If m_Stat = TorreZoStatus.OK Then
            GetImageProperties(ImageID)
            m_Stat = modMain.CreateBitmapFromScan0(GetWidth(ImageID), GetHeight(ImageID) + BorderHeight, 0, pixF, Stride, TmpID, False, False)
            If m_Stat = TorreZoStatus.OK Then
                If modMain.GetImagePalette(ImageID, ColorPal) = TorreZoStatus.OK AndAlso ColorPal.Count > 0 Then modMain.SetImagePalette(TmpID, ColorPal)
                m_Stat = modMain.GetImageGraphicsContext(TmpID, g, m_CurrentImagePixelFormat, False)
                If m_Stat = TorreZoStatus.OK Then
                    modMain.SetDrawingDefault(g)
                    m_Stat = modMain.DrawImageRectI(g, ImageID, 0, 0, GetWidth(ImageID), GetHeight(ImageID))
                    If m_Stat = TorreZoStatus.OK Then
                        SetImageProperties(TmpID, False)
                        ImageID = modMain.UpdateGdPictureImage(ImageID, TmpID)
                        ' GetHeight now returns the enlarged height, so the strip starts
                        ' BorderHeight above the new bottom edge, just below the source.
                        m_Stat = DrawFilledRectangle(ImageID, 0, GetHeight(ImageID) - BorderHeight, GetWidth(ImageID), BorderHeight, BorderColor, False)
                    End If
                    modMain.DeleteGraphics(g)
                End If
            End If
        End If
        Return m_Stat
    End Function

    '-- Add Boders on the Left side of the Picture in a certain width like a frame and certain color
    '     <BorderWidth> and <BorderColor> respectively represent the width and the color of the border to add to the image.it must be the valid values.
    Public Function AddBorderLeft(ByVal ImageID As Integer, ByVal BorderWidth As Integer, ByVal BorderColor As Color) As TorreZoStatus
        Dim g As IntPtr
        Dim TmpID As Integer
        Dim ColorPal As modTypes.ColorPalette
        Dim pixF As PixelFormat
        Dim Stride As IntPtr
        If ImageID = 0 Then
            m_Stat = TorreZoStatus.GenericError
            Return m_Stat
        End If
        m_Stat = modMain.GetImagePixelFormat(ImageID, pixF)
        If m_Stat = TorreZoStatus.OK Then
            GetImageProperties(ImageID)
            ' The width grows by BorderWidth and the source is drawn shifted right by it, leaving
            ' the left strip for the fill.
            m_Stat = modMain.CreateBitmapFromScan0(GetWidth(ImageID) + BorderWidth, GetHeight(ImageID), 0, pixF, Stride, TmpID, False, False)
            If m_Stat = TorreZoStatus.OK Then
                If modMain.GetImagePalette(ImageID, ColorPal) = TorreZoStatus.OK AndAlso ColorPal.Count > 0 Then modMain.SetImagePalette(TmpID, ColorPal)
                m_Stat = modMain.GetImageGraphicsContext(TmpID, g, m_CurrentImagePixelFormat, False)
                If m_Stat = TorreZoStatus.OK Then
                    modMain.SetDrawingDefault(g)
                    m_Stat = modMain.DrawImageRectI(g, ImageID, BorderWidth, 0, GetWidth(ImageID), GetHeight(ImageID))
                    If m_Stat = TorreZoStatus.OK Then
                        SetImageProperties(TmpID, False)
                        ImageID = modMain.UpdateGdPictureImage(ImageID, TmpID)
                        m_Stat = DrawFilledRectangle(ImageID, 0, 0, BorderWidth, GetHeight(ImageID), BorderColor, False)
                    End If
                    modMain.DeleteGraphics(g)
                End If
            End If
        End If
        Return m_Stat
    End Function

    '-- Add Boders on the Right side of the Picture in a certain width like a frame and certain color
    '     <BorderWidth> and <BorderColor> respectively represent the width and the color of the border to add to the image.it must be the valid values.
    Public Function AddBorderRight(ByVal ImageID As Integer, ByVal BorderWidth As Integer, ByVal BorderColor As Color) As TorreZoStatus
        Dim g As IntPtr
        Dim TmpID As Integer
        Dim ColorPal As modTypes.ColorPalette
        Dim pixF As PixelFormat
        Dim Stride As IntPtr
        If ImageID = 0 Then
            m_Stat = TorreZoStatus.GenericError
            Return m_Stat
        End If
        m_Stat = modMain.GetImagePixelFormat(ImageID, pixF)
        If m_Stat = TorreZoStatus.OK Then
            GetImageProperties(ImageID)
            m_Stat = modMain.CreateBitmapFromScan0(GetWidth(ImageID) + BorderWidth, GetHeight(ImageID), 0, pixF, Stride, TmpID, False, False)
            If m_Stat = TorreZoStatus.OK Then
                If modMain.GetImagePalette(ImageID, ColorPal) = TorreZoStatus.OK AndAlso ColorPal.Count > 0 Then modMain.SetImagePalette(TmpID, ColorPal)
                m_Stat = modMain.GetImageGraphicsContext(TmpID, g, m_CurrentImagePixelFormat, False)
                If m_Stat = TorreZoStatus.OK Then
                    modMain.SetDrawingDefault(g)
                    m_Stat = modMain.DrawImageRectI(g, ImageID, 0, 0, GetWidth(ImageID), GetHeight(ImageID))
                    If m_Stat = TorreZoStatus.OK Then
                        SetImageProperties(TmpID, False)
                        ImageID = modMain.UpdateGdPictureImage(ImageID, TmpID)
                        ' GetWidth now returns the enlarged width, so the strip covers the columns
                        ' to the right of the source.
                        m_Stat = DrawFilledRectangle(ImageID, GetWidth(ImageID) - BorderWidth, 0, BorderWidth, GetHeight(ImageID), BorderColor, False)
                    End If
                    modMain.DeleteGraphics(g)
                End If
            End If
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Each of these four wrappers passes one GDI+ ColorChannelFlag (cyan, magenta, yellow or
    ''' black) to GetColorChannelFlags.
    ''' </summary>
    Public Function GetColorChannelFlagsC(ByVal ImageID As Integer) As Integer
        Return GetColorChannelFlags(ImageID, System.Drawing.Imaging.ColorChannelFlag.ColorChannelC)
    End Function

    Public Function GetColorChannelFlagsM(ByVal ImageID As Integer) As Integer
        Return GetColorChannelFlags(ImageID, System.Drawing.Imaging.ColorChannelFlag.ColorChannelM)
    End Function

    Public Function GetColorChannelFlagsY(ByVal ImageID As Integer) As Integer
        Return GetColorChannelFlags(ImageID, System.Drawing.Imaging.ColorChannelFlag.ColorChannelY)
    End Function

    Public Function GetColorChannelFlagsK(ByVal ImageID As Integer) As Integer
        Return GetColorChannelFlags(ImageID, System.Drawing.Imaging.ColorChannelFlag.ColorChannelK)
    End Function

    '-- ICC: applies a RGB color profile to the image
    '<ImageID> is the TorreZo Image ID.
    '<ProfilePath> is the file name including the full path of the profile.
    Public Function ICCSetRGBProfile(ByVal ImageID As Integer, ByVal ProfilePath As String) As TorreZoStatus
        Dim PixelBytes(0) As Byte
        Dim bmi As modTypes.BITMAPINFO
        Dim HandleBitmap As IntPtr
        Dim TmpID As Integer
        Dim HandleDC As IntPtr
        Dim image_width As Integer
        Dim Stride As IntPtr
        ' Len > 1 excludes empty and single-character paths. And evaluates both sides.
        If System.IO.File.Exists(ProfilePath) And Len(ProfilePath) > 1 Then
            GetImageProperties(ImageID)
            ' Despite the variable name, this is the stride in bytes. biSizeImage below is stride
            ' times height, so a stride of 400 and a height of 50 give 20000.
            modMain.GetImageStride(ImageID, image_width)
            ' Stride is still IntPtr.Zero here, so the memory DC is compatible with the current
            ' screen.
            HandleDC = modGdi32.CreateCompatibleDC(Stride)
            modGdi32.SetICMProfile(HandleDC, ProfilePath)
            modGdi32.SetICMMode(HandleDC, 2)
            ' The mode is set and then read back. The bitmap work runs only when the read-back
            ' equals the mode just set; otherwise Win32Error is returned.
            If modGdi32.SetICMMode(HandleDC, 3) = 2 Then
                bmi.bmiHeader.biSize = Len(bmi.bmiHeader)
                bmi.bmiHeader.biWidth = m_CurrentImageWidth
                ' A negative height makes the DIB top-down, so row 0 is the top row of the image.
                bmi.bmiHeader.biHeight = -m_CurrentImageHeight
                bmi.bmiHeader.biPlanes = 1
                bmi.bmiHeader.biBitCount = 32
                bmi.bmiHeader.biCompression = 0
                bmi.bmiHeader.biSizeImage = image_width * m_CurrentImageHeight
                HandleBitmap = modGdi32.CreateDIBSection(HandleDC, bmi, 0, IntPtr.Zero, Stride, 0)
                ' Stride is still zero, so this tests for a non-zero bitmap handle. A zero handle
                ' is reported as OutOfMemory.
                If HandleBitmap <> Stride Then
                    modGdi32.SelectObject(HandleDC, HandleBitmap)
                    GetPixelArrayByte(ImageID, PixelBytes, 0, 0, m_CurrentImageWidth, m_CurrentImageHeight)
                    ' m_Stat is not set earlier in this function, so this reads the status left by
                    ' GetPixelArrayByte or by a previous call.
                    If m_Stat = TorreZoStatus.OK Then
                        ' The pixels are written through the DC on which the profile and mode were
                        ' set, and the DIB is then converted into a new image.
                        modGdi32.SetDIBits(HandleDC, HandleBitmap, 0, m_CurrentImageHeight, modHelper.Vb6VarPtr(PixelBytes), bmi, 0)
                        m_Stat = modMain.CreateBitmapFromHBITMAP(HandleBitmap, Stride, TmpID)
                        ' Released right after the conversion, before its status is checked.
                        modGdi32.DeleteObject(HandleBitmap)
                        modGdi32.DeleteDC(HandleDC)
                        If m_Stat = TorreZoStatus.OK Then
                            SetImageProperties(TmpID, False)
                            ImageID = modMain.UpdateGdPictureImage(ImageID, TmpID)
                        End If
                    End If
                Else
                    m_Stat = TorreZoStatus.OutOfMemory
                End If
            Else
                m_Stat = TorreZoStatus.Win32Error
            End If
        Else
            m_Stat = TorreZoStatus.ProfileNotFound
        End If
        Erase PixelBytes
        Return m_Stat
    End Function

    '-- ICC: exports the ICC color profile of an image to a file
    '<ImageID> is the TorreZo Image ID.
    '<FilePath> is the file name including the full path of the icc profile file that will be created.
    Public Function ICCExportToFile(ByVal ImageID As Integer, ByVal FilePath As String) As TorreZoStatus
        Dim PixelBytes(0) As Byte
        If Not modUnlock.CheckLicenseImageProc() Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        ' Stays ProfileNotFound when no tag carries an ICC profile.
        m_Stat = TorreZoStatus.ProfileNotFound
        Dim skipclosefilehandle As Boolean = False
        Dim File_Handle As Integer
        Dim myarray() As Integer
        ' Tag indices are 1-based. Only the first ICC profile tag is exported.
        For i As Integer = 1 To TagCount(ImageID)
            If TagGetID(ImageID, i) = Tags.TagICCProfile Then
                TagGetValueBytes(ImageID, i, PixelBytes)
                ' TagGetValueBytes reports through m_Stat. A failed read keeps that status and no
                ' file is written.
                If m_Stat <> TorreZoStatus.OK Then Exit For
                Try
                    File_Handle = FreeFile()
                    System.IO.File.Delete(FilePath)
                    FileOpen(File_Handle, FilePath, OpenMode.Binary, OpenAccess.Write, OpenShare.Default)
                    ' The flag is True while the file is open. If writing throws, the handle is
                    ' closed after the loop.
                    skipclosefilehandle = True
                    FilePut(File_Handle, PixelBytes)
                    ReDim myarray(0)
                    myarray(0) = File_Handle
                    FileClose(myarray)
                    skipclosefilehandle = False
                    m_Stat = TorreZoStatus.OK
                Catch
                    m_Stat = TorreZoStatus.CanNotCreateFile
                End Try
                Exit For
            End If
        Next i
        If skipclosefilehandle Then
            ReDim myarray(0)
            myarray(0) = File_Handle
            FileClose(myarray)
        End If
        Return m_Stat
    End Function

    '-- ICC: removes the ICC Color Profile of an image
    '<ImageID> is the TorreZo Image ID.
    Public Function ICCRemove(ByVal ImageID As Integer) As TorreZoStatus
        If Not modUnlock.CheckLicenseImageProc() Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        ' Only the first ICC profile tag is deleted. The loop exits at once, so the deletion
        ' cannot shift indices still to be visited.
        m_Stat = TorreZoStatus.ProfileNotFound
        For i As Integer = 1 To TagCount(ImageID)
            If TagGetID(ImageID, i) = Tags.TagICCProfile Then
                m_Stat = TagDelete(ImageID, i)
                Exit For
            End If
        Next i
        Return m_Stat
    End Function

    '-- ICC: adds the specified ICC color profile to the image
    '<ImageID> is the TorreZo Image ID.
    '<FilePath> is the file name including the full path of the ICC profile.
    Public Function ICCAddFromFile(ByVal ImageID As Integer, ByVal FilePath As String) As TorreZoStatus
        If Not modUnlock.CheckLicenseImageProc() Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        FilePath = modHelper.GoodPath(FilePath)
        Dim skipclosefilehandle As Boolean = False
        Dim CloseFile As Integer
        If System.IO.File.Exists(FilePath) And Len(FilePath) > 0 Then
            CloseFile = FreeFile()
            Dim FileSize As Integer
            FileSize = FileLen(FilePath)
            ' An empty file leaves m_Stat untouched, so the function returns whatever status it
            ' already held.
            If FileSize > 0 Then
                Try
                    Dim PixelBytes(FileSize - 1) As Byte
                    FileOpen(CloseFile, FilePath, OpenMode.Binary, OpenAccess.Read, OpenShare.Default)
                    ' As in ICCExportToFile, the flag is True while the file is open, so a read
                    ' failure still closes the handle below.
                    skipclosefilehandle = True
                    For a As Integer = 0 To FileSize - 1
                        FileGet(CloseFile, PixelBytes(a))
                    Next
                    Dim myarray(0) As Integer
                    myarray(0) = CloseFile
                    FileClose(myarray)
                    skipclosefilehandle = False
                    ' Any existing profile is removed first so the image ends up with one. The
                    ' status of the removal is overwritten by the next line.
                    ICCRemove(ImageID)
                    ' The bytes are stored under the ICC profile tag with the ASCII tag type,
                    ' using the file's length as the count.
                    m_Stat = modMain.TagsSetValueRef(ImageID, Tags.TagICCProfile, TagType.TagTypeASCII, PixelBytes.Length, modHelper.Vb6VarPtr(PixelBytes), True)
                    Array.Clear(PixelBytes, 0, PixelBytes.Length)
                Catch
                    m_Stat = TorreZoStatus.GenericError
                End Try
            End If
        Else
            m_Stat = TorreZoStatus.FileNotFound
        End If
        If skipclosefilehandle Then
            Dim myarray(0) As Integer
            myarray(0) = CloseFile
            FileClose(myarray)
        End If
        Return m_Stat
    End Function

    '-- ICC: Check if the image has ICC color profile.

    Public Function ICCImageHasProfile(ByVal ImageID As Integer) As Boolean
        ' On a license failure this returns False, the same as for an image without a profile;
        ' only m_Stat tells them apart. Otherwise m_Stat is not changed.
        If Not modUnlock.CheckLicenseImageProc() Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return False
        End If
        Dim HasProfile As Boolean = False
        For a As Integer = 1 To TagCount(ImageID)
            If TagGetID(ImageID, a) = Tags.TagICCProfile Then
                HasProfile = True
                Exit For
            End If
        Next a
        Return HasProfile
    End Function

    '-- ICC: removes the ICC Color Profile of a file
    '<FilePath> is the file name including the full path to update.

    Public Function ICCRemoveProfileOfFile(ByVal FilePath As String) As TorreZoStatus
        Dim mySingle As Boolean
        Dim ImgRes As IntPtr
        Dim FileHandle As IntPtr = IntPtr.Zero
        If Not modUnlock.CheckLicenseImageProc() Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If
        FilePath = modHelper.GoodPath(FilePath)
        If System.IO.File.Exists(FilePath) And Len(FilePath) > 0 Then
            Dim ImgFormat As modgdimgplug.GDIMGPLUG_FORMAT = modgdimgplug._GDIMGPLUG_GetFileType(FilePath)
            ' Only TIFF files are handled. Any other detected type returns UnsupportedImageFormat.
            If ImgFormat = modgdimgplug.GDIMGPLUG_FORMAT.FIF_TIFF Then
                ImgRes = modgdimgplug.GDIMGPLUG_Loader(CInt(ImgFormat), FilePath, mySingle, True, FileHandle)
                If ImgRes <> IntPtr.Zero Then
                    ' The file is rewritten only when a profile is found and destroyed. Otherwise
                    ' the result is ProfileNotFound and the file is left as it was.
                    If modgdimgplug.GDIMGPLUG_GetICCProfile(ImgRes) Then
                        modgdimgplug.GDIMGPLUG_DestroyICCProfile(ImgRes)
                        ' Saves over the source file at the same path.
                        Me.m_Stat = CType(IIf(modgdimgplug.GDIMGPLUG_Save(ImgFormat, ImgRes, FilePath, 1), TorreZoStatus.OK, TorreZoStatus.GenericError), TorreZoStatus)
                    Else
                        m_Stat = TorreZoStatus.ProfileNotFound
                    End If
                    ' Which cleanup runs depends on the flag the loader filled in.
                    If mySingle Then
                        modgdimgplug.GDIMGPLUG_CloseMultiBitmap(ImgRes, 0)
                        modgdimgplug.GDIMGPLUG_CloseFileHandle(FileHandle)
                    Else
                        modgdimgplug.GDIMGPLUG_Unload(ImgRes)
                    End If
                Else
                    ' A zero handle from the loader is reported as OutOfMemory.
                    m_Stat = TorreZoStatus.OutOfMemory
                End If
            Else
                m_Stat = TorreZoStatus.UnsupportedImageFormat
            End If
        Else
            m_Stat = TorreZoStatus.FileNotFound
        End If
        Return m_Stat
    End Function

#End Region
End Class
