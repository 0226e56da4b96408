Partial Public NotInheritable Class GdPictureImaging
    Implements IDisposable

    ''' <summary>
    ''' Rotates an image while preserving the image's dimensions.
    ''' </summary>
    ''' <param name="ImageID">The identifier of the image.</param>
    ''' <param name="Angle">The angle, in degrees, to be applied.</param>
    ''' <returns>A GdPicture status.</returns>
    ''' <remarks>
    ''' <para>The origin (0,0) in is the center of the image.</para>
    ''' <para>Angle is applied in a clockwise direction.</para>
    ''' <para>The pixels uncovered by the operation are transparent for images with an alpha channel.</para>
    ''' <para>For images without alpha channel, those pixels are rendered in black by default or in white if it is a 1bpp image.</para>
    ''' <para>If you must render uncovered pixels with a specific color, use the RotateAnglePreserveDimensionsCenterBackColor function.</para>
    ''' </remarks>
    Public Function RotateAnglePreserveDimensionsCenter(ByVal ImageID As Int32, ByVal Angle As Single) As GdPictureStatus
        resetStatus()
        Dim G As IntPtr
        Dim NewImageID As Int32
        Dim Pal As New modTypes.ColorPalette
        Dim TransformPoints As PointF
        Dim bp As BitmapProperties
        Dim hRgn As IntPtr
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            ' Properties are read from the source before anything else because
            ' UpdateGdPictureImage later replaces the source content. They are applied to the new
            ' bitmap just before that swap.
            bp = ImageMGRGlobals.GetBitmapProperties(ImageID, m_PreserveTags)
            TransformPoints.X = CSng(GetWidth(ImageID))
            TransformPoints.Y = CSng(GetHeight(ImageID))
            ' The canvas keeps the source size, so the turned image is clipped wherever it reaches
            ' past the old bounds. A 200x100 image turned 90° covers columns 50..150, loses half
            ' its turned height, and leaves 50-pixel uncovered strips left and right.
            m_Stat = Globals.GdPictureBitmapManager.CreateBitmapFromScan0(GetWidth(ImageID), GetHeight(ImageID), 0, Globals.GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID), hRgn, NewImageID, False)
            If m_Stat = GdPictureStatus.OK Then
                ' The source palette is copied to the new bitmap, and only when it is not empty.
                ' This keeps index values in paletted images mapped to the same colors.
                If Globals.GdPictureBitmapManager.GetImagePalette(ImageID, Pal) = GdPictureStatus.OK Then
                    If Pal.Count > 0 Then
                        Globals.GdPictureBitmapManager.SetImagePalette(NewImageID, Pal)
                    End If
                End If
                Me.m_Stat = Globals.GdPictureBitmapManager.GetImageGraphicsContext(NewImageID, G, Globals.GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID), False)
                If Me.m_Stat = GdPictureStatus.OK Then

                    ' Single is compared exactly, so only these three values use the default
                    ' drawing settings. Values such as -90, 450 or 90.5 are resampled with bicubic
                    ' interpolation and antialiasing.
                    If Angle = 90 Or Angle = 180 Or Angle = 270 Then
                        Globals.GdPictureBitmapManager.SetDrawingDefault(G)
                    Else
                        Globals.GdPictureBitmapManager.SetInterpolationMode(G, System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic)
                        Globals.GdPictureBitmapManager.SetSmoothingMode(G, System.Drawing.Drawing2D.SmoothingMode.AntiAlias)
                    End If

                    m_Stat = Globals.GdPictureBitmapManager.RotateWorldTransform(G, Angle, 0)
                    If m_Stat = GdPictureStatus.OK Then
                        ' The graphics transform now holds only the rotation. Mapping the canvas
                        ' corner (W,H) through it and halving the result gives the canvas center
                        ' in rotated coordinates. The mapping is linear, so halving afterwards
                        ' equals mapping the center itself.
                        Globals.GdPictureBitmapManager.TransformPoints(G, 0, 2, TransformPoints, 1)
                        ' Subtracting half the image size from that center centres the draw. For
                        ' 180° on a 200x100 image, (200,100) maps to (-200,-100) and the center to
                        ' (-100,-50). The image is drawn at (-200,-100), and the turn lands it
                        ' back on 0..200 by 0..100.
                        m_Stat = Globals.GdPictureBitmapManager.DrawImageRectI(G, ImageID, CInt(TransformPoints.X / 2 - GetWidth(ImageID) / 2D), CInt(TransformPoints.Y / 2 - GetHeight(ImageID) / 2D), GetWidth(ImageID), GetHeight(ImageID))
                        If m_Stat = GdPictureStatus.OK Then
                            Call ImageMGRGlobals.SetBitmapProperties(NewImageID, bp)
                            ' From here ImageID refers to the rotated bitmap. The caller's ID
                            ' stays the same, but the original pixels are gone.
                            Globals.GdPictureBitmapManager.UpdateGdPictureImage(ImageID, NewImageID)
                        Else
                            ' On a failed draw the new bitmap is released, and ImageID is left
                            ' unchanged.
                            Globals.GdPictureBitmapManager.DisposeImage(NewImageID)
                        End If
                    End If
                    Globals.GdPictureBitmapManager.DeleteGraphics(G)
                End If
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Rotates an image while preserving the image's dimensions.
    ''' </summary>
    ''' <param name="ImageID">The identifier of the image.</param>
    ''' <param name="Angle">The angle, in degrees, to be applied.</param>
    ''' <param name="BackColor">The color used to fill the uncovered pixels.</param>
    ''' <returns>A GdPicture status.</returns>
    ''' <remarks>
    ''' <para>The origin (0,0) in is the center of the image.</para>
    ''' <para>Angle is applied in a clockwise direction.</para>
    ''' <para>The uncovered pixels are rendered in the specified BackColor.</para>
    ''' </remarks>
    Public Function RotateAnglePreserveDimensionsCenterBackColor(ByVal ImageID As Int32, ByVal Angle As Single, ByVal BackColor As Color) As GdPictureStatus
        resetStatus()
        ' The public entry resets the status and fixes bicubic interpolation and antialiasing. The
        ' internal variant does not reset the status, so any other caller must do that first.
        Return RotateAnglePreserveDimensionsCenterBackColor_internal(ImageID, Angle, BackColor, Drawing2D.InterpolationMode.HighQualityBicubic, Drawing2D.SmoothingMode.AntiAlias)
    End Function
    ''' <summary>
    ''' This works like RotateAnglePreserveDimensionsCenter, but fills the canvas with BackColor
    ''' before drawing. The caller chooses the interpolation and smoothing used for angles other
    ''' than exact 90, 180 and 270.
    ''' </summary>
    Private Function RotateAnglePreserveDimensionsCenterBackColor_internal(ByVal ImageID As Int32, ByVal Angle As Single, ByVal BackColor As Color, ByVal InterpolationMode As Drawing2D.InterpolationMode, ByVal SmoothingMode As Drawing2D.SmoothingMode) As GdPictureStatus
        Dim G As IntPtr
        Dim NewImageID As Int32
        Dim Pal As New modTypes.ColorPalette
        Dim TransformPoints As PointF
        Dim bp As BitmapProperties
        Dim hRgn As IntPtr
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            bp = ImageMGRGlobals.GetBitmapProperties(ImageID, m_PreserveTags)
            TransformPoints.X = CSng(GetWidth(ImageID))
            TransformPoints.Y = CSng(GetHeight(ImageID))
            m_Stat = Globals.GdPictureBitmapManager.CreateBitmapFromScan0(GetWidth(ImageID), GetHeight(ImageID), 0, Globals.GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID), hRgn, NewImageID, False)
            If m_Stat = GdPictureStatus.OK Then
                If Globals.GdPictureBitmapManager.GetImagePalette(ImageID, Pal) = GdPictureStatus.OK Then
                    If Pal.Count > 0 Then
                        Globals.GdPictureBitmapManager.SetImagePalette(NewImageID, Pal)
                    End If
                End If
                Me.m_Stat = Globals.GdPictureBitmapManager.GetImageGraphicsContext(NewImageID, G, Globals.GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID), False)
                If Me.m_Stat = GdPictureStatus.OK Then

                    If Angle = 90 Or Angle = 180 Or Angle = 270 Then
                        Globals.GdPictureBitmapManager.SetDrawingDefault(G)
                    Else
                        Globals.GdPictureBitmapManager.SetInterpolationMode(G, InterpolationMode)
                        Globals.GdPictureBitmapManager.SetSmoothingMode(G, SmoothingMode)
                    End If
                    ' The clear comes before the draw because it paints the whole canvas. The
                    ' turned image then covers all but the uncovered corners, which keep
                    ' BackColor.
                    m_Stat = Globals.GdPictureBitmapManager.GraphicsClear(G, BackColor.ToArgb)
                    If m_Stat = GdPictureStatus.OK Then
                        m_Stat = Globals.GdPictureBitmapManager.RotateWorldTransform(G, Angle, 0)
                        If m_Stat = GdPictureStatus.OK Then
                            Globals.GdPictureBitmapManager.TransformPoints(G, 0, 2, TransformPoints, 1)
                            m_Stat = Globals.GdPictureBitmapManager.DrawImageRectI(G, ImageID, CInt(TransformPoints.X / 2 - GetWidth(ImageID) / 2D), CInt(TransformPoints.Y / 2 - GetHeight(ImageID) / 2D), GetWidth(ImageID), GetHeight(ImageID))
                            If m_Stat = GdPictureStatus.OK Then
                                Call ImageMGRGlobals.SetBitmapProperties(NewImageID, bp)
                                Globals.GdPictureBitmapManager.UpdateGdPictureImage(ImageID, NewImageID)
                            Else
                                Globals.GdPictureBitmapManager.DisposeImage(NewImageID)
                            End If
                        End If
                    End If
                    Globals.GdPictureBitmapManager.DeleteGraphics(G)
                End If
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Rotates an image.
    ''' </summary>
    ''' <param name="ImageID">The identifier of the image.</param>
    ''' <param name="Angle">The angle, in degrees, to be applied.</param>
    ''' <returns>A GdPicture status.</returns>
    ''' <remarks>
    ''' <para>The origin (0,0) in is the center of the image.</para>
    ''' <para>Angle is applied in a clockwise direction.</para>
    ''' <para>The uncovered pixels are transparent for images with an alpha channel.</para>
    ''' <para>For images without alpha channel, those pixels are rendered in black by default or in white if it is a 1bpp image.</para>
    ''' <para>If you must render uncovered pixels with a specific color, use the RotateAngleBackColor function.</para>
    ''' </remarks>
    Public Function RotateAngle(ByVal ImageID As Int32, ByVal Angle As Single) As GdPictureStatus
        resetStatus()
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            ' Only exact 90, 180 and 270 go through Rotate with the matching RotateFlipType. Every
            ' other value, including 0, -90 and 360, takes the resampling path below and gets a
            ' canvas sized to the turned bounding box.
            Select Case Angle
                Case 90
                    m_Stat = Rotate(ImageID, System.Drawing.RotateFlipType.Rotate90FlipNone)
                Case 180
                    m_Stat = Rotate(ImageID, System.Drawing.RotateFlipType.Rotate180FlipNone)
                Case 270
                    m_Stat = Rotate(ImageID, System.Drawing.RotateFlipType.Rotate270FlipNone)
                Case Else
                    Dim bp As BitmapProperties
                    bp = ImageMGRGlobals.GetBitmapProperties(ImageID, m_PreserveTags)
                    Dim angleRad As Double = Angle * (Math.PI / 180)
                    Dim cosvalue As Double = System.Math.Cos(angleRad)
                    Dim sinvalue As Double = System.Math.Sin(angleRad)
                    ' -Int(-x) rounds up, so the canvas always holds the turned bounding box. For
                    ' 200x100 at 30°, width = 0.5*100 + 0.866*200 = 223.2, giving 224. Height =
                    ' 0.5*200 + 0.866*100 = 186.6, giving 187.
                    Dim dstwidth As Integer = CInt(-Int(-(Math.Abs(sinvalue) * GetHeight(ImageID) + Math.Abs(cosvalue) * GetWidth(ImageID))))
                    Dim dstheight As Integer = CInt(-Int(-(Math.Abs(sinvalue) * GetWidth(ImageID) + Math.Abs(cosvalue) * GetHeight(ImageID))))
                    Dim TransformPoints As PointF
                    ' This is the enlarged canvas center before it is mapped. Math.Round rounds
                    ' halves to even, so a width of 224 gives 112 and a height of 187 gives 94
                    ' (93.5 to 94).
                    TransformPoints.X = CSng(Math.Round(dstwidth / 2, 0))
                    TransformPoints.Y = CSng(Math.Round(dstheight / 2, 0))
                    Dim G As IntPtr
                    Dim NewImageID As Integer
                    Dim Pal As New modTypes.ColorPalette
                    Dim hRgn As IntPtr
                    ' The new bitmap takes the source pixel format, so the rotated result keeps
                    ' the same format as the image it replaces.
                    m_Stat = Globals.GdPictureBitmapManager.CreateBitmapFromScan0(dstwidth, dstheight, 0, Globals.GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID), hRgn, NewImageID, False)
                    If m_Stat = GdPictureStatus.OK Then
                        If Globals.GdPictureBitmapManager.GetImagePalette(ImageID, Pal) = GdPictureStatus.OK Then
                            If Pal.Count > 0 Then
                                Globals.GdPictureBitmapManager.SetImagePalette(NewImageID, Pal)
                            End If
                        End If
                        m_Stat = Globals.GdPictureBitmapManager.GetImageGraphicsContext(NewImageID, G, Globals.GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID), False)
                        If m_Stat = GdPictureStatus.OK Then
                            If Angle = 90 Or Angle = 180 Or Angle = 270 Then
                                Globals.GdPictureBitmapManager.SetDrawingDefault(G)
                            Else
                                Globals.GdPictureBitmapManager.SetInterpolationMode(G, Drawing2D.InterpolationMode.HighQualityBicubic)
                                Globals.GdPictureBitmapManager.SetSmoothingMode(G, Drawing2D.SmoothingMode.AntiAlias)
                            End If
                            m_Stat = Globals.GdPictureBitmapManager.RotateWorldTransform(G, Angle, 0)
                            If m_Stat = GdPictureStatus.OK Then
                                ' Mapping the canvas center through the rotation gives the point
                                ' where the image center must sit in rotated coordinates.
                                Globals.GdPictureBitmapManager.TransformPoints(G, 0, 2, TransformPoints, 1)
                                ' Subtracting half the source size puts the source center on that
                                ' point, so the turned image is centred in the enlarged canvas.
                                m_Stat = Globals.GdPictureBitmapManager.DrawImageRectI(G, ImageID, CInt(TransformPoints.X + GetWidth(ImageID) * -0.5), CInt(TransformPoints.Y + GetHeight(ImageID) * -0.5), GetWidth(ImageID), GetHeight(ImageID))
                                If m_Stat = GdPictureStatus.OK Then
                                    ImageMGRGlobals.SetBitmapProperties(NewImageID, bp)
                                    Globals.GdPictureBitmapManager.UpdateGdPictureImage(ImageID, NewImageID)
                                Else
                                    Globals.GdPictureBitmapManager.DisposeImage(NewImageID)
                                End If
                            End If
                            Globals.GdPictureBitmapManager.DeleteGraphics(G)
                        End If
                    End If
            End Select
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Rotates an image and fills the uncovered pixels with the specified color.
    ''' </summary>
    ''' <param name="ImageID">The identifier of the image.</param>
    ''' <param name="Angle">The angle, in degrees, to be applied.</param>
    ''' <param name="BackColor">The color used to fill the uncovered pixels.</param>
    ''' <returns>A GdPicture status.</returns>
    ''' <remarks>
    ''' <para>The origin (0,0) is the center of the image.</para>
    ''' <para>The angle is applied in a clockwise direction.</para>
    ''' </remarks>
    Public Function RotateAngleBackColor(ByVal ImageID As Int32, ByVal Angle As Single, ByVal BackColor As Color) As GdPictureStatus
        resetStatus()
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then

            Dim bp As BitmapProperties
            bp = ImageMGRGlobals.GetBitmapProperties(ImageID, m_PreserveTags)
            ' Unlike RotateAngle, no angle takes a shortcut here. Even 90, 180 and 270 are drawn
            ' onto a new canvas, so the uncovered area can receive BackColor.
            Dim angleRad As Double = Angle * (Math.PI / 180)
            Dim cosvalue As Double = System.Math.Cos(angleRad)
            Dim sinvalue As Double = System.Math.Sin(angleRad)
            Dim dstwidth As Integer = CInt(-Int(-(Math.Abs(sinvalue) * GetHeight(ImageID) + Math.Abs(cosvalue) * GetWidth(ImageID))))
            Dim dstheight As Integer = CInt(-Int(-(Math.Abs(sinvalue) * GetWidth(ImageID) + Math.Abs(cosvalue) * GetHeight(ImageID))))
            Dim TransformPoints As PointF
            TransformPoints.X = CSng(Math.Round(dstwidth / 2, 0))
            TransformPoints.Y = CSng(Math.Round(dstheight / 2, 0))
            Dim G As IntPtr
            Dim NewImageID As Integer
            Dim Pal As New modTypes.ColorPalette
            Dim hRgn As IntPtr
            m_Stat = Globals.GdPictureBitmapManager.CreateBitmapFromScan0(dstwidth, dstheight, 0, Globals.GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID), hRgn, NewImageID, False)
            If m_Stat = GdPictureStatus.OK Then
                If Globals.GdPictureBitmapManager.GetImagePalette(ImageID, Pal) = GdPictureStatus.OK Then
                    If Pal.Count > 0 Then
                        Globals.GdPictureBitmapManager.SetImagePalette(NewImageID, Pal)
                    End If
                End If
                m_Stat = Globals.GdPictureBitmapManager.GetImageGraphicsContext(NewImageID, G, Globals.GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID), False)
                If m_Stat = GdPictureStatus.OK Then
                    If Angle = 90 Or Angle = 180 Or Angle = 270 Then
                        Globals.GdPictureBitmapManager.SetDrawingDefault(G)
                    Else
                        Globals.GdPictureBitmapManager.SetInterpolationMode(G, Drawing2D.InterpolationMode.HighQualityBicubic)
                        Globals.GdPictureBitmapManager.SetSmoothingMode(G, Drawing2D.SmoothingMode.AntiAlias)
                    End If
                    ' Clearing before the rotation is set and before the draw leaves BackColor
                    ' only where the turned image does not reach.
                    m_Stat = Globals.GdPictureBitmapManager.GraphicsClear(G, BackColor.ToArgb)
                    If m_Stat = GdPictureStatus.OK Then
                        m_Stat = Globals.GdPictureBitmapManager.RotateWorldTransform(G, Angle, 0)
                        If m_Stat = GdPictureStatus.OK Then
                            Globals.GdPictureBitmapManager.TransformPoints(G, 0, 2, TransformPoints, 1)
                            ' This uses the same centering as RotateAngle: the mapped canvas
                            ' center minus half the source size.
                            m_Stat = Globals.GdPictureBitmapManager.DrawImageRectI(G, ImageID, CInt(TransformPoints.X + GetWidth(ImageID) * -0.5), CInt(TransformPoints.Y + GetHeight(ImageID) * -0.5), GetWidth(ImageID), GetHeight(ImageID))
                            If m_Stat = GdPictureStatus.OK Then
                                ImageMGRGlobals.SetBitmapProperties(NewImageID, bp)
                                Globals.GdPictureBitmapManager.UpdateGdPictureImage(ImageID, NewImageID)
                            Else
                                Globals.GdPictureBitmapManager.DisposeImage(NewImageID)
                            End If
                        End If
                    End If
                    Globals.GdPictureBitmapManager.DeleteGraphics(G)
                End If
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Resizes an image.
    ''' </summary>
    ''' <param name="ImageID">The identifier of the image.</param>
    ''' <param name="NewImageWidth">The new image width in pixels.</param>
    ''' <param name="NewImageHeight">The new image height in pixels.</param>
    ''' <param name="InterpolationMode">The interpolation mode used.</param>
    ''' <returns>A GdPicture status.</returns>
    ''' <remarks>The original image is lost when the method is called by VB and it returns successfully. Consider using the GetResizedGdPictureImage to avoid modifying the original image.</remarks>
    Public Function Resize(ByVal ImageID As Int32, ByVal NewImageWidth As Int32, ByVal NewImageHeight As Int32, ByVal InterpolationMode As Drawing2D.InterpolationMode) As GdPictureStatus
        resetStatus()
        Dim NewImageID As Int32
        ' The source is replaced only when the resize reports OK. On any other outcome ImageID
        ' keeps its original image.
        If Me.GetResizedGdPictureImageInternal(ImageID, NewImageID, NewImageWidth, NewImageHeight, InterpolationMode, System.Drawing.Imaging.PixelFormat.DontCare, True) = GdPictureStatus.OK Then
            Globals.GdPictureBitmapManager.UpdateGdPictureImage(ImageID, NewImageID)
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Creates a resized copy of a specified image.
    ''' </summary>
    ''' <param name="ImageID">The identifier of the image.</param>
    ''' <param name="NewImageWidth">The new image width in pixels.</param>
    ''' <param name="NewImageHeight">The new image height in pixels.</param>
    ''' <param name="InterpolationMode">The interpolation mode used.</param>
    ''' <returns>A GdPictureImage ID if successful.</returns>
    Public Function GetResizedGdPictureImage(ByVal ImageID As Int32, ByVal NewImageWidth As Int32, ByVal NewImageHeight As Int32, ByVal InterpolationMode As Drawing2D.InterpolationMode) As Int32
        resetStatus()
        Dim NewImageID As Int32
        Me.m_Stat = Me.GetResizedGdPictureImageInternal(ImageID, NewImageID, NewImageWidth, NewImageHeight, InterpolationMode, System.Drawing.Imaging.PixelFormat.DontCare, True)
        ' The returned ID is a separate image, and ImageID is not changed. The ID is returned
        ' whatever the outcome, so m_Stat must be checked before it is used.
        Return NewImageID
    End Function
    ''' <summary>
    ''' Resizes the image using the ratio width/height as reference
    ''' </summary>
    ''' <param name="ImageID">The identifier of the image.</param>
    ''' <param name="NewImageHeight">The new image height in pixels.</param>
    ''' <param name="InterpolationMode">The interpolation mode used.</param>
    ''' <returns>A GdPicture status.</returns>
    ''' <remarks>The original image is lost when the method is called by VB and it returns successfully. Consider using the GetResizedGdPictureImage to avoid modifying the original image.</remarks>
    Public Function ResizeHeightRatio(ByVal ImageID As Int32, ByVal NewImageHeight As Int32, ByVal InterpolationMode As Drawing2D.InterpolationMode) As GdPictureStatus
        ResetStatus()
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            Dim ImageRatio As Double
            ImageRatio = CDbl(GetWidth(ImageID)) / GetHeight(ImageID)
            Dim NewWidth As Int32
            ' CInt rounds halves to even. A 640x480 image resized to height 300 gives width 400. A
            ' 5x2 image resized to height 1 gives 2.5, which becomes 2.
            NewWidth = CInt(NewImageHeight * ImageRatio)
            m_Stat = Resize(ImageID, NewWidth, NewImageHeight, InterpolationMode)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Resizes the image using the ratio width/height as reference
    ''' </summary>
    ''' <param name="ImageID">The identifier of the image.</param>
    ''' <param name="NewImageWidth">The new image width in pixels.</param>
    ''' <param name="InterpolationMode">The interpolation mode used.</param>
    ''' <returns>A GdPicture status.</returns>
    ''' <remarks>The original image is lost when the method is called by VB and it returns successfully. Consider using the GetResizedGdPictureImage to avoid modifying the original image.</remarks>
    Public Function ResizeWidthRatio(ByVal ImageID As Int32, ByVal NewImageWidth As Int32, ByVal InterpolationMode As Drawing2D.InterpolationMode) As GdPictureStatus
        resetStatus()
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            Dim ImageRatio As Double
            ImageRatio = CDbl(GetWidth(ImageID)) / GetHeight(ImageID)
            Dim NewHeight As Int32
            ' The height is the width divided by the ratio, then CInt-rounded. A 640x480 image
            ' resized to width 320 gives height 240.
            NewHeight = CInt(NewImageWidth / ImageRatio)
            Resize(ImageID, NewImageWidth, NewHeight, InterpolationMode)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Scales an image.
    ''' </summary>
    ''' <param name="ImageID">The identifier of the image.</param>
    ''' <param name="ScalePercent">The percentage used to scale.</param>
    ''' <param name="InterpolationMode">The interpolation mode used.</param>
    ''' <returns>A GdPicture status.</returns>
    ''' <remarks>The original image is lost when the method is called by GdPicture.NET and it returns successfully.</remarks>
    Public Function Scale(ByVal ImageID As Int32, ByVal ScalePercent As Single, ByVal InterpolationMode As Drawing2D.InterpolationMode) As GdPictureStatus
        resetStatus()
        ' With an invalid ID or a percentage of 0 or below, nothing is changed and no error is
        ' assigned here. The result is whatever resetStatus left.
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) And ScalePercent > 0 Then
            ' The percentage applies to both sides, each CInt-rounded. A 250x100 image at 33%
            ' gives 82.5, which becomes 82, and 33. Small percentages on small images can round a
            ' side to 0.
            Resize(ImageID, CInt(GetWidth(ImageID) * (ScalePercent / 100)), CInt(GetHeight(ImageID) * (ScalePercent / 100)), InterpolationMode)
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Adds a border to an image.
    ''' </summary>
    ''' <param name="ImageID">The identifier of the image.</param>
    ''' <param name="BorderWidth">The width of the border in pixels.</param>
    ''' <param name="BorderColor">The color of the border.</param>
    ''' <returns>A GdPicture status.</returns>
    ''' <remarks>The original image is lost when the method is called by GdPicture.NET and it returns successfully.</remarks>
    Public Function AddBorders(ByVal ImageID As Int32, ByVal BorderWidth As Int32, ByVal BorderColor As Color) As GdPictureStatus
        resetStatus()
        Dim G As IntPtr
        Dim NewImageID As Int32
        Dim Pal As New modTypes.ColorPalette
        Dim cf As System.Drawing.Imaging.PixelFormat
        Dim bp As BitmapProperties
        Dim hRgn As IntPtr
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            bp = ImageMGRGlobals.GetBitmapProperties(ImageID, m_PreserveTags)
            m_Stat = Globals.GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID, cf)
            If m_Stat = GdPictureStatus.OK Then
                ' The canvas grows by BorderWidth on every side, and the source is drawn at
                ' (BorderWidth, BorderWidth). A 100x50 image with a border of 5 gives a 110x60
                ' canvas with the source at (5,5).
                m_Stat = Globals.GdPictureBitmapManager.CreateBitmapFromScan0(GetWidth(ImageID) + (BorderWidth * 2), GetHeight(ImageID) + (BorderWidth * 2), 0, cf, hRgn, NewImageID, False)
                If m_Stat = GdPictureStatus.OK Then
                    If Globals.GdPictureBitmapManager.GetImagePalette(ImageID, Pal) = GdPictureStatus.OK Then
                        If Pal.Count > 0 Then
                            Globals.GdPictureBitmapManager.SetImagePalette(NewImageID, Pal)
                        End If
                    End If
                    m_Stat = Globals.GdPictureBitmapManager.GetImageGraphicsContext(NewImageID, G, Globals.GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID), False)
                    If m_Stat = GdPictureStatus.OK Then
                        Globals.GdPictureBitmapManager.SetDrawingDefault(G)
                        m_Stat = Globals.GdPictureBitmapManager.DrawImageRectI(G, ImageID, BorderWidth, BorderWidth, GetWidth(ImageID), GetHeight(ImageID))
                        If m_Stat = GdPictureStatus.OK Then
                            Call ImageMGRGlobals.SetBitmapProperties(NewImageID, bp)
                            Globals.GdPictureBitmapManager.UpdateGdPictureImage(ImageID, NewImageID)
                        Else
                            Globals.GdPictureBitmapManager.DisposeImage(NewImageID)
                        End If
                        Globals.GdPictureBitmapManager.DeleteGraphics(G)
                    End If
                End If
            End If
            ' The strips are painted only after UpdateGdPictureImage, because DrawFilledRectangle
            ' works on ImageID, which only now holds the enlarged canvas. GetWidth and GetHeight
            ' below therefore return the new size, not the source size.
            If m_Stat = GdPictureStatus.OK Then
                ' The top and bottom strips span the full width, corners included. For 110x60 with
                ' 5 they are (0,0,110,5) and (0,55,110,5).
                m_Stat = Me.DrawFilledRectangle(ImageID, 0, 0, GetWidth(ImageID), BorderWidth, BorderColor, False)
                If m_Stat = GdPictureStatus.OK Then
                    m_Stat = Me.DrawFilledRectangle(ImageID, 0, GetHeight(ImageID) - BorderWidth, GetWidth(ImageID), BorderWidth, BorderColor, False)
                    If m_Stat = GdPictureStatus.OK Then
                        ' The side strips run only between the top and bottom strips, as
                        ' (0,5,5,50) and (105,5,5,50), so no pixel is painted twice.
                        m_Stat = Me.DrawFilledRectangle(ImageID, 0, BorderWidth, BorderWidth, GetHeight(ImageID) - (BorderWidth * 2), BorderColor, False)
                        If m_Stat = GdPictureStatus.OK Then
                            m_Stat = Me.DrawFilledRectangle(ImageID, GetWidth(ImageID) - BorderWidth, BorderWidth, BorderWidth, GetHeight(ImageID) - (BorderWidth * 2), BorderColor, False)
                        End If
                    End If
                End If
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Adds a border on top of an image.
    ''' </summary>
    ''' <param name="ImageID">The identifier of the image.</param>
    ''' <param name="BorderHeight">The height of the border in pixels.</param>
    ''' <param name="BorderColor">The color of the border.</param>
    ''' <returns>A GdPicture status.</returns>
    ''' <remarks>The original image is lost when the method is called by GdPicture.NET and it returns successfully.</remarks>
    Public Function AddBorderTop(ByVal ImageID As Int32, ByVal BorderHeight As Int32, ByVal BorderColor As Color) As GdPictureStatus
        resetStatus()
        Dim G As IntPtr
        Dim NewImageID As Int32
        Dim Pal As New modTypes.ColorPalette
        Dim cf As System.Drawing.Imaging.PixelFormat
        Dim bp As BitmapProperties
        Dim hRgn As IntPtr
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = Globals.GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID, cf)
            If m_Stat = GdPictureStatus.OK Then
                bp = ImageMGRGlobals.GetBitmapProperties(ImageID, m_PreserveTags)
                ' Only the height grows. The source is drawn BorderHeight rows down, which leaves
                ' the new rows at the top.
                m_Stat = Globals.GdPictureBitmapManager.CreateBitmapFromScan0(GetWidth(ImageID), GetHeight(ImageID) + BorderHeight, 0, cf, hRgn, NewImageID, False)
                If m_Stat = GdPictureStatus.OK Then
                    If Globals.GdPictureBitmapManager.GetImagePalette(ImageID, Pal) = GdPictureStatus.OK Then
                        If Pal.Count > 0 Then
                            Globals.GdPictureBitmapManager.SetImagePalette(NewImageID, Pal)
                        End If
                    End If
                    m_Stat = Globals.GdPictureBitmapManager.GetImageGraphicsContext(NewImageID, G, Globals.GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID), False)
                    If m_Stat = GdPictureStatus.OK Then
                        Globals.GdPictureBitmapManager.SetDrawingDefault(G)
                        m_Stat = Globals.GdPictureBitmapManager.DrawImageRectI(G, ImageID, 0, BorderHeight, GetWidth(ImageID), GetHeight(ImageID))
                        If m_Stat = GdPictureStatus.OK Then
                            Call ImageMGRGlobals.SetBitmapProperties(NewImageID, bp)
                            Globals.GdPictureBitmapManager.UpdateGdPictureImage(ImageID, NewImageID)
                            ' This runs after the swap, so it paints the new canvas through
                            ' ImageID. The top BorderHeight rows are the ones the source was not
                            ' drawn over.
                            m_Stat = Me.DrawFilledRectangle(ImageID, 0, 0, GetWidth(ImageID), BorderHeight, BorderColor, False)
                        End If
                        Globals.GdPictureBitmapManager.DeleteGraphics(G)
                    End If
                End If
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Adds a border at the bottom of an image.
    ''' </summary>
    ''' <param name="ImageID">The identifier of the image.</param>
    ''' <param name="BorderHeight">The height of the border in pixels.</param>
    ''' <param name="BorderColor">The color of the border.</param>
    ''' <returns>A GdPicture status.</returns>
    ''' <remarks>The original image is lost when the method is called by GdPicture.NET and it returns successfully.</remarks>
    Public Function AddBorderBottom(ByVal ImageID As Int32, ByVal BorderHeight As Int32, ByVal BorderColor As Color) As GdPictureStatus
        resetStatus()
        Dim G As IntPtr
        Dim NewImageID As Int32
        Dim Pal As New modTypes.ColorPalette
        Dim cf As System.Drawing.Imaging.PixelFormat
        Dim bp As BitmapProperties
        Dim hRgn As IntPtr
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = Globals.GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID, cf)
            If m_Stat = GdPictureStatus.OK Then
                bp = ImageMGRGlobals.GetBitmapProperties(ImageID, m_PreserveTags)
                m_Stat = Globals.GdPictureBitmapManager.CreateBitmapFromScan0(GetWidth(ImageID), GetHeight(ImageID) + BorderHeight, 0, cf, hRgn, NewImageID, False)
                If m_Stat = GdPictureStatus.OK Then
                    If Globals.GdPictureBitmapManager.GetImagePalette(ImageID, Pal) = GdPictureStatus.OK Then
                        If Pal.Count > 0 Then
                            Globals.GdPictureBitmapManager.SetImagePalette(NewImageID, Pal)
                        End If
                    End If
                    m_Stat = Globals.GdPictureBitmapManager.GetImageGraphicsContext(NewImageID, G, Globals.GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID), False)
                    If m_Stat = GdPictureStatus.OK Then
                        Globals.GdPictureBitmapManager.SetDrawingDefault(G)
                        m_Stat = Globals.GdPictureBitmapManager.DrawImageRectI(G, ImageID, 0, 0, GetWidth(ImageID), GetHeight(ImageID))
                        If m_Stat = GdPictureStatus.OK Then
                            Call ImageMGRGlobals.SetBitmapProperties(NewImageID, bp)
                            Globals.GdPictureBitmapManager.UpdateGdPictureImage(ImageID, NewImageID)
                            ' GetHeight now returns the enlarged height, so this row offset equals
                            ' the source's old height. The strip covers exactly the rows added
                            ' below it.
                            m_Stat = Me.DrawFilledRectangle(ImageID, 0, GetHeight(ImageID) - BorderHeight, GetWidth(ImageID), BorderHeight, BorderColor, False)
                        End If
                        Globals.GdPictureBitmapManager.DeleteGraphics(G)
                    End If
                End If
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Adds a border on left of an image.
    ''' </summary>
    ''' <param name="ImageID">The identifier of the image.</param>
    ''' <param name="BorderWidth">The width of the border in pixels.</param>
    ''' <param name="BorderColor">The color of the border.</param>
    ''' <returns>A GdPicture status.</returns>
    ''' <remarks>The original image is lost when the method is called by GdPicture.NET and it returns successfully.</remarks>
    Public Function AddBorderLeft(ByVal ImageID As Int32, ByVal BorderWidth As Int32, ByVal BorderColor As Color) As GdPictureStatus
        resetStatus()
        Dim G As IntPtr
        Dim NewImageID As Int32
        Dim Pal As New modTypes.ColorPalette
        Dim cf As System.Drawing.Imaging.PixelFormat
        Dim bp As BitmapProperties
        Dim hRgn As IntPtr
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = Globals.GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID, cf)
            If m_Stat = GdPictureStatus.OK Then
                bp = ImageMGRGlobals.GetBitmapProperties(ImageID, m_PreserveTags)
                m_Stat = Globals.GdPictureBitmapManager.CreateBitmapFromScan0(GetWidth(ImageID) + BorderWidth, GetHeight(ImageID), 0, cf, hRgn, NewImageID, False)
                If m_Stat = GdPictureStatus.OK Then
                    If Globals.GdPictureBitmapManager.GetImagePalette(ImageID, Pal) = GdPictureStatus.OK Then
                        If Pal.Count > 0 Then
                            Globals.GdPictureBitmapManager.SetImagePalette(NewImageID, Pal)
                        End If
                    End If
                    m_Stat = Globals.GdPictureBitmapManager.GetImageGraphicsContext(NewImageID, G, Globals.GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID), False)
                    If m_Stat = GdPictureStatus.OK Then
                        Globals.GdPictureBitmapManager.SetDrawingDefault(G)
                        m_Stat = Globals.GdPictureBitmapManager.DrawImageRectI(G, ImageID, BorderWidth, 0, GetWidth(ImageID), GetHeight(ImageID))
                        If m_Stat = GdPictureStatus.OK Then
                            Call ImageMGRGlobals.SetBitmapProperties(NewImageID, bp)
                            Globals.GdPictureBitmapManager.UpdateGdPictureImage(ImageID, NewImageID)
                            ' This runs after the swap, so ImageID is the widened canvas. The left
                            ' BorderWidth columns are the ones the source was drawn past.
                            m_Stat = Me.DrawFilledRectangle(ImageID, 0, 0, BorderWidth, GetHeight(ImageID), BorderColor, False)
                        End If
                        Globals.GdPictureBitmapManager.DeleteGraphics(G)
                    End If
                End If
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Adds a border on right of an image.
    ''' </summary>
    ''' <param name="ImageID">The identifier of the image.</param>
    ''' <param name="BorderWidth">The width of the border in pixels.</param>
    ''' <param name="BorderColor">The color of the border.</param>
    ''' <returns>A GdPicture status.</returns>
    ''' <remarks>The original image is lost when the method is called by GdPicture.NET and it returns successfully.</remarks>
    Public Function AddBorderRight(ByVal ImageID As Int32, ByVal BorderWidth As Int32, ByVal BorderColor As Color) As GdPictureStatus
        resetStatus()
        Dim G As IntPtr
        Dim NewImageID As Int32
        Dim Pal As New modTypes.ColorPalette
        Dim cf As System.Drawing.Imaging.PixelFormat
        Dim bp As BitmapProperties
        Dim hRgn As IntPtr
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = Globals.GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID, cf)
            If m_Stat = GdPictureStatus.OK Then
                bp = ImageMGRGlobals.GetBitmapProperties(ImageID, m_PreserveTags)
                m_Stat = Globals.GdPictureBitmapManager.CreateBitmapFromScan0(GetWidth(ImageID) + BorderWidth, GetHeight(ImageID), 0, cf, hRgn, NewImageID, False)
                If m_Stat = GdPictureStatus.OK Then
                    If Globals.GdPictureBitmapManager.GetImagePalette(ImageID, Pal) = GdPictureStatus.OK Then
                        If Pal.Count > 0 Then
                            Globals.GdPictureBitmapManager.SetImagePalette(NewImageID, Pal)
                        End If
                    End If
                    m_Stat = Globals.GdPictureBitmapManager.GetImageGraphicsContext(NewImageID, G, Globals.GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID), False)
                    If m_Stat = GdPictureStatus.OK Then
                        Globals.GdPictureBitmapManager.SetDrawingDefault(G)
                        m_Stat = Globals.GdPictureBitmapManager.DrawImageRectI(G, ImageID, 0, 0, GetWidth(ImageID), GetHeight(ImageID))
                        If m_Stat = GdPictureStatus.OK Then
                            Call ImageMGRGlobals.SetBitmapProperties(NewImageID, bp)
                            Globals.GdPictureBitmapManager.UpdateGdPictureImage(ImageID, NewImageID)
                            ' GetWidth now returns the enlarged width, so this column offset
                            ' equals the source's old width.
                            m_Stat = Me.DrawFilledRectangle(ImageID, GetWidth(ImageID) - BorderWidth, 0, BorderWidth, GetHeight(ImageID), BorderColor, False)
                        End If
                        Globals.GdPictureBitmapManager.DeleteGraphics(G)
                    End If
                End If
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function
End Class
