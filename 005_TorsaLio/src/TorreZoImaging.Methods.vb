Imports System.Drawing.Text
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Partial Public NotInheritable Class GdPictureImaging

    ''' <summary>
    ''' Draws a filled rectangle with a rotation center inside a TorreZo image.
    ''' </summary>
    ''' <param name="ImageID">TorreZo image identifier.</param>
    ''' <param name="Angle">Specifies the angle by which to rotate. This parameter specifies a real number that represents the rotation angle in degrees.</param>
    ''' <param name="DstLeft">x-coordinate of the upper-left corner of the rectangle to be drawn.</param>
    ''' <param name="DstTop">y-coordinate of the upper-left corner of the rectangle to be drawn.</param>
    ''' <param name="Width">Width of the rectangle to be drawn.</param>
    ''' <param name="Height">Height of the rectangle to be drawn.</param>
    ''' <param name="FillColor">The Color structure that specifies the color of the rectangle fill.</param>
    ''' <param name="AntiAlias">Boolean value that indicates whether to draw with antialiasing or not.</param>
    ''' <returns>If the method succeeds, the return code is TorreZoStatus.OK.</returns>
    ''' <remarks>If the method succeeds, the return value is TorreZoStatus.Ok. </remarks>
    Public Overloads Function DrawRotatedFilledRectangle(ByVal ImageID As Integer, ByVal Angle As Single, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal FillColor As Color, ByVal AntiAlias As Boolean) As TorreZoStatus
        ' Clears the status left by an earlier call, so a stale failure cannot leak into this
        ' result.
        resetStatus()
        Dim FillBrush As IntPtr
        Dim GraphicsContext As IntPtr
        If TorreZoBitmapManager.IsValidGdPictureImage(ImageID) = True Then
            Dim lpRect As RECTF
            Dim lpDstPointf As PointF

            ' RightRect and Bottom take the size here. LeftRect and Top are filled in only
            ' after the corner has been mapped through the rotation.
            lpRect.RightRect = Width
            lpRect.Bottom = Height
            m_Stat = TorreZoBitmapManager.GetImageGraphicsContext(ImageID, GraphicsContext, PixelFormat.Undefined, False)


            If m_Stat = TorreZoStatus.OK Then
                ' IIf returns Object, hence the CInt. Both branches are constants, so IIf
                ' evaluating both of them has no side effect.
                TorreZoBitmapManager.SetSmoothingMode(GraphicsContext, CInt(IIf(AntiAlias, SmoothingMode.AntiAlias, SmoothingMode.None)))

                'Rotate the graphics content by the Angle specified
                m_Stat = TorreZoBitmapManager.RotateWorldTransform(GraphicsContext, Angle, MatrixOrder.Append)

                'Translate the upper left point coordinates
                lpDstPointf.X = CType(DstLeft, Single)
                lpDstPointf.Y = CType(DstTop, Single)
                ' Maps the corner through the appended rotation, which turns about the image
                ' origin rather than the corner. For example, at 90 degrees (100, 0) maps to
                ' (0, 100). The result of this call is not assigned, so m_Stat still holds the
                ' rotation status checked below.
                TorreZoBitmapManager.TransformPoints(GraphicsContext, CoordinateSpace.World, CoordinateSpace.Device, lpDstPointf, 1)
                lpRect.LeftRect = lpDstPointf.X
                lpRect.Top = lpDstPointf.Y

                ' This gate is the rotation status from above. A failed rotation skips both
                ' the brush and the fill.
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = TorreZoBitmapManager.CreateSolidFill(FillColor, FillBrush)
                    If m_Stat = TorreZoStatus.OK Then
                        m_Stat = TorreZoBitmapManager.FillRectangles(GraphicsContext, FillBrush, lpRect, 1)
                    End If
                End If
                ' Runs on every path after a context was obtained, so the context is released
                ' even when the brush or fill failed. The delete results are not assigned, so
                ' the drawing status is what gets returned.
                TorreZoBitmapManager.DeleteGraphics(GraphicsContext)
                TorreZoBitmapManager.DeleteBrush(FillBrush)
            End If
        Else
            ' An unknown image ID fails before any GDI+ object is created, so there is nothing
            ' to release.
            m_Stat = TorreZoStatus.InvalidParameter
        End If

        ' The returned value also stays in m_Stat for callers that read it later.
        Return m_Stat
    End Function
    ''' <summary>
    ''' Draws a filled rectangle with a rotation center inside a TorreZo image.
    ''' </summary>
    ''' <param name="ImageID">TorreZo image identifier.</param>
    ''' <param name="Angle">Specifies the angle by which to rotate. This parameter specifies a real number that represents the rotation angle in degrees.</param>
    ''' <param name="DstLeft">x-coordinate of the upper-left corner of the rectangle to be drawn.</param>
    ''' <param name="DstTop">y-coordinate of the upper-left corner of the rectangle to be drawn.</param>
    ''' <param name="Width">Width of the rectangle to be drawn.</param>
    ''' <param name="Height">Height of the rectangle to be drawn.</param>
    ''' <param name="FillColor">[Not supported in VB6] The 32-bit ARGB color of the rectangle fill. </param>
    ''' <param name="AntiAlias">Boolean value that indicates whether to draw with antialiasing or not.</param>
    ''' <returns>If the method succeeds, the return code is TorreZoStatus.OK.</returns>
    ''' <remarks>If the method succeeds, the return value is TorreZoStatus.Ok. </remarks>
    Public Overloads Function DrawRotatedFilledRectangle(ByVal ImageID As Integer, ByVal Angle As Single, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal FillColor As Integer, ByVal AntiAlias As Boolean) As TorreZoStatus
        ' The integer packs alpha in bits 24 to 31, then red, green and blue. &HFFFF0000 is
        ' opaque red, but &H00FF0000 has alpha 0 and fills nothing visible.
        Return DrawRotatedFilledRectangle(ImageID, Angle, DstLeft, DstTop, Width, Height, Color.FromArgb(FillColor), AntiAlias)
    End Function

    ''' <summary>
    ''' Draws a rotated rectangle inside a TorreZo image.
    ''' </summary>
    ''' <param name="ImageID">TorreZo image identifier.</param>
    ''' <param name="Angle">Specifies the angle by which to rotate. This parameter specifies a real number that represents the rotation angle in degrees.</param>
    ''' <param name="DstLeft">x-coordinate of the upper-left corner of the rectangle to be drawn.</param>
    ''' <param name="DstTop">y-coordinate of the upper-left corner of the rectangle to be drawn.</param>
    ''' <param name="Width">Width of the rectangle to be drawn.</param>
    ''' <param name="Height">Height of the rectangle to be drawn.</param>
    ''' <param name="PenWidth">Width of the pen used to draw the rectangle.</param>
    ''' <param name="PenColor">The Color structure that specifies the color of the rectangle outline to be drawn.</param>
    ''' <param name="AntiAlias">Boolean value that indicates whether to draw with antialiasing or not.</param>
    ''' <returns>If the method succeeds, the return code is TorreZoStatus.OK.</returns>
    ''' <remarks>If the method succeeds, the return value is TorreZoStatus.Ok. </remarks>
    Public Function DrawRotatedRectangle(ByVal ImageID As Integer, ByVal Angle As Single, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal PenWidth As Integer, ByVal PenColor As Color, ByVal AntiAlias As Boolean) As TorreZoStatus
        ' Same shape as DrawRotatedFilledRectangle, but the corner becomes integers and the
        ' outline is drawn with a pen.
        resetStatus()
        Dim lpPen As IntPtr
        Dim GraphicsContext As IntPtr
        If TorreZoBitmapManager.IsValidGdPictureImage(ImageID) = True Then
            Dim lpDstPointf As PointF
            m_Stat = TorreZoBitmapManager.GetImageGraphicsContext(ImageID, GraphicsContext, PixelFormat.Undefined, False)
            If m_Stat = TorreZoStatus.OK Then
                TorreZoBitmapManager.SetSmoothingMode(GraphicsContext, CInt(IIf(AntiAlias, SmoothingMode.AntiAlias, SmoothingMode.None)))
                'Rotate the graphics content by the Angle specified
                m_Stat = TorreZoBitmapManager.RotateWorldTransform(GraphicsContext, Angle, MatrixOrder.Append)
                ' The pen is created only after the rotation succeeded.
                If m_Stat = TorreZoStatus.OK Then

                    'Translate the upper left point coordinates
                    lpDstPointf.X = CType(DstLeft, Single)
                    lpDstPointf.Y = CType(DstTop, Single)
                    ' The mapped corner is read back from lpDstPointf below. The status of
                    ' this call is not checked.
                    TorreZoBitmapManager.TransformPoints(GraphicsContext, CoordinateSpace.World, CoordinateSpace.Device, lpDstPointf, 1)

                    ' PenWidth is in pixels, whatever unit m_FontUnit holds.
                    m_Stat = TorreZoBitmapManager.CreatePen1(PenColor, PenWidth, GraphicsUnit.Pixel, lpPen)
                    If m_Stat = TorreZoStatus.OK Then
                        ' CInt rounds halves to even: a mapped X of 10.5 becomes 10, and 11.5
                        ' becomes 12.
                        m_Stat = TorreZoBitmapManager.DrawRectangleI(GraphicsContext, lpPen, CInt(lpDstPointf.X), CInt(lpDstPointf.Y), Width, Height)
                    End If
                End If
            End If
            ' These deletes sit outside the inner checks, so they run for every valid image
            ' ID, including when the context or the pen was never created.
            TorreZoBitmapManager.DeletePen(lpPen)
            TorreZoBitmapManager.DeleteGraphics(GraphicsContext)
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Draws a line to a TorreZo image using a brush texture take from a loaded file.
    ''' </summary>
    ''' <param name="ImageID">TorreZo image identifier.</param>
    ''' <param name="TextureFilePath">File path of the image to be used as a texture.</param>
    ''' <param name="SrcLeft">x-coordinate of the starting point of the line.</param>
    ''' <param name="SrcTop">y-coordinate of the starting point of the line.</param>
    ''' <param name="DstLeft">x-coordinate of the ending point of the line.</param>
    ''' <param name="DstTop">y-coordinate of the ending point of the line.</param>
    ''' <param name="PenWidth">Width of the line to be drawn.</param>
    ''' <param name="AntiAlias">Boolean value that indicates whether to draw with antialiasing or not.</param>
    ''' <returns>If the method succeeds, the return code is TorreZoStatus.OK.</returns>
    Public Function DrawLineTextureFromFile(ByVal ImageID As Integer, ByVal TextureFilePath As String, ByVal SrcLeft As Integer, ByVal SrcTop As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal PenWidth As Integer, ByVal AntiAlias As Boolean) As TorreZoStatus
        Dim ImageTexture As Integer

        resetStatus()
        ' An empty path opens a file-open dialog. Calling this with "" therefore needs an
        ' interactive UI thread.
        If TextureFilePath = "" Then TextureFilePath = modHelper.SelectOneFileOpenDialog(Nothing, "")
        ' Recorded before loading, so it reflects this attempt whether or not the load
        ' succeeds.
        m_LastPath = TextureFilePath
        'Load the picture file
        m_Stat = TorreZoBitmapManager.LoadFromFile(ImageTexture, TextureFilePath, False, False, True, True, False, DocumentFormat.DocumentFormatUNKNOWN, False, False)
        If m_Stat = TorreZoStatus.OK Then
            'Draw a line using the brush texture
            m_Stat = DrawLineTextureFromGdPictureImage(ImageID, ImageTexture, SrcLeft, SrcTop, DstLeft, DstTop, PenWidth, AntiAlias)
            ' Disposed only after drawing has finished with it, and only when loading
            ' succeeded. Disposal does not overwrite the drawing status.
            TorreZoBitmapManager.DisposeImage(ImageTexture)
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Draws a line to a TorreZo image using a brush texture take from a TorreZo image.
    ''' </summary>
    ''' <param name="ImageID">TorreZo image identifier.</param>
    ''' <param name="ImageTexture">TorreZo image identifier of the texture.</param>
    ''' <param name="SrcLeft">x-coordinate of the starting point of the line.</param>
    ''' <param name="SrcTop">y-coordinate of the starting point of the line.</param>
    ''' <param name="DstLeft">x-coordinate of the ending point of the line.</param>
    ''' <param name="DstTop">y-coordinate of the ending point of the line.</param>
    ''' <param name="PenWidth">Width of the line to be drawn.</param>
    ''' <param name="AntiAlias">Boolean value that indicates whether to draw with antialiasing or not.</param>
    ''' <returns>If the method succeeds, the return code is TorreZoStatus.OK.</returns>
    Public Function DrawLineTextureFromGdPictureImage(ByVal ImageID As Integer, ByVal ImageTexture As Integer, ByVal SrcLeft As Integer, ByVal SrcTop As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal PenWidth As Integer, ByVal AntiAlias As Boolean) As TorreZoStatus
        ' No IsValidTorreZoImage check is made here. An invalid ImageID is reported through
        ' the status of GetImageGraphicsContext. The ImageTexture image stays owned by the
        ' caller; only the brush built from it is deleted.
        resetStatus()
        Dim TexturBrush As IntPtr
        Dim GraphicsContext As IntPtr
        Dim lppen As IntPtr

        m_Stat = TorreZoBitmapManager.GetImageGraphicsContext(ImageID, GraphicsContext, PixelFormat.Undefined, False)
        If m_Stat = TorreZoStatus.OK Then
            TorreZoBitmapManager.SetSmoothingMode(GraphicsContext, CInt(IIf(AntiAlias, SmoothingMode.AntiAlias, SmoothingMode.None)))
            If m_Stat = TorreZoStatus.OK Then
                ' Tile repeats the texture along the whole length of the line, so a texture
                ' smaller than the line still covers it.
                m_Stat = TorreZoBitmapManager.CreateTexture(ImageTexture, WrapMode.Tile, TexturBrush)
                If m_Stat = TorreZoStatus.OK Then
                    ' The pen takes its fill from the texture brush. PenWidth is in pixels.
                    m_Stat = TorreZoBitmapManager.CreatePen2(TexturBrush, PenWidth, GraphicsUnit.Pixel, lppen)
                    If m_Stat = TorreZoStatus.OK Then
                        m_Stat = TorreZoBitmapManager.DrawLineI(GraphicsContext, lppen, SrcLeft, SrcTop, DstLeft, DstTop)
                        ' Released in reverse order of creation: the pen first, then the brush
                        ' it was built from, then the context.
                        TorreZoBitmapManager.DeletePen(lppen)
                    End If
                    TorreZoBitmapManager.DeleteBrush(TexturBrush)
                End If
            End If
            TorreZoBitmapManager.DeleteGraphics(GraphicsContext)
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Draws a string rotated to a TorreZo image.
    ''' </summary>
    ''' <param name="ImageID">TorreZo image identifier.</param>
    ''' <param name="Angle">Specifies the angle by which to rotate. This parameter specifies a real number that represents the rotation angle in degrees.</param>
    ''' <param name="Text">String to draw</param>
    ''' <param name="DstLeft">x-position of the start of the string.</param>
    ''' <param name="DstTop">y-position of the start of the string.</param>
    ''' <param name="FontSize"> Size, in character height units, of this System.Drawing.Font object.</param>
    ''' <param name="FontStyle">The System.Drawing.FontStyle enumeration that represents the new style of the font.</param>
    ''' <param name="TextColor">Specifies the color to draw the text.</param> 
    ''' <param name="FontName">Specifies the name of the font to draw the text with.</param>
    ''' <param name="AntiAlias">Boolean value that indicates whether to draw with antialiasing or not.</param>
    ''' <returns>If the method succeeds, the return code is TorreZoStatus.OK.</returns>
    Public Overloads Function DrawRotatedText(ByVal ImageID As Integer, ByVal Angle As Single, ByVal Text As String, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal FontSize As Single, ByVal FontStyle As FontStyle, ByVal TextColor As Color, ByVal FontName As String, ByVal AntiAlias As Boolean) As TorreZoStatus
        resetStatus()
        Dim FillBrush, GraphicsContext, Font, hFontFamily, hFormat As IntPtr
        If TorreZoBitmapManager.IsValidGdPictureImage(ImageID) = True Then
            ' Len returns 0 for a Nothing string, so a Nothing Text does not throw here.
            Dim TextLength As Integer = Len(Text)
            m_Stat = TorreZoBitmapManager.CreateFontFamilyFromName(FontName, 0, hFontFamily)

            If m_Stat = TorreZoStatus.OK Then
                m_Stat = TorreZoBitmapManager.GetImageGraphicsContext(ImageID, GraphicsContext, PixelFormat.Undefined, False)
                If m_Stat = TorreZoStatus.OK Then
                    ' Only the text rendering hint is set. This method draws no shapes, so the
                    ' smoothing mode would have no effect.
                    TorreZoBitmapManager.SetTextRenderingHint(GraphicsContext, CInt(IIf(AntiAlias, TextRenderingHint.AntiAlias, TextRenderingHint.SingleBitPerPixel)))
                    m_Stat = TorreZoBitmapManager.CreateSolidFill(TextColor, FillBrush)
                    If m_Stat = TorreZoStatus.OK Then
                        ' FontSize is read in the unit held by m_FontUnit.
                        m_Stat = TorreZoBitmapManager.CreateFont(hFontFamily, FontSize, FontStyle, CInt(m_FontUnit), Font)
                        If m_Stat = TorreZoStatus.OK Then
                            m_Stat = TorreZoBitmapManager.RotateWorldTransform(GraphicsContext, Angle, MatrixOrder.Append)
                            Dim lpDstPointf As PointF
                            lpDstPointf.X = CType(DstLeft, Single)
                            lpDstPointf.Y = CType(DstTop, Single)
                            TorreZoBitmapManager.TransformPoints(GraphicsContext, CoordinateSpace.World, CoordinateSpace.Device, lpDstPointf, 1)

                            ' Width and height stay zero, which GDI+ treats as an unbounded
                            ' layout rectangle. The text is placed at the mapped point without
                            ' wrapping or clipping.
                            Dim rfLayoutRect As RECTF
                            rfLayoutRect.LeftRect = lpDstPointf.X
                            rfLayoutRect.Top = lpDstPointf.Y

                            If m_Stat = TorreZoStatus.OK Then
                                m_Stat = TorreZoBitmapManager.CreateStringFormat(0, 0, hFormat)
                                If m_Stat = TorreZoStatus.OK Then
                                    ' Trailing spaces are counted in the measured extent, so
                                    ' "ab  " measures wider than "ab".
                                    m_Stat = TorreZoBitmapManager.SetStringFormatFlags(hFormat, StringFormatFlags.MeasureTrailingSpaces)
                                    If m_Stat = TorreZoStatus.OK Then
                                        Dim tempRect As RECTF
                                        m_Stat = TorreZoBitmapManager.MeasureString(GraphicsContext, Text, TextLength, Font, rfLayoutRect, hFormat, tempRect, Nothing, Nothing)
                                        If m_Stat = TorreZoStatus.OK Then
                                            ' A length of -1 tells GDI+ to take the whole string
                                            ' up to its terminator, while measuring used the
                                            ' explicit length.
                                            m_Stat = TorreZoBitmapManager.DrawString(GraphicsContext, Text, -1, Font, rfLayoutRect, hFormat, FillBrush)
                                        End If
                                    End If
                                    TorreZoBitmapManager.DeleteStringFormat(hFormat)
                                End If
                            End If
                            TorreZoBitmapManager.DeleteFont(Font)
                        End If
                        TorreZoBitmapManager.DeleteBrush(FillBrush)
                    End If
                    TorreZoBitmapManager.DeleteGraphics(GraphicsContext)
                End If
                TorreZoBitmapManager.DeleteFontFamily(hFontFamily)
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Integer-colour overload. TextColor packs alpha in the top byte, so an alpha of 0 draws
    ''' invisible text.
    ''' </summary>
    Public Overloads Function DrawRotatedText(ByVal ImageID As Integer, ByVal Angle As Single, ByVal Text As String, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal FontSize As Single, ByVal FontStyle As FontStyle, ByVal TextColor As Integer, ByVal FontName As String, ByVal AntiAlias As Boolean) As TorreZoStatus
        Return DrawRotatedText(ImageID, Angle, Text, DstLeft, DstTop, FontSize, FontStyle, Color.FromArgb(TextColor), FontName, AntiAlias)
    End Function

    ''' <summary>
    ''' Draws a filled rotated string to a TorreZo image.
    ''' </summary>
    ''' <param name="ImageID">TorreZo image identifier.</param>
    ''' <param name="Angle">Specifies the angle by which to rotate. This parameter specifies a real number that represents the rotation angle in degrees.</param>
    ''' <param name="Text">String to draw</param>
    ''' <param name="DstLeft">x-position of the start of the string.</param>
    ''' <param name="DstTop">y-position of the start of the string.</param>
    ''' <param name="FontSize"> Size, in character height units, of this System.Drawing.Font object.</param>
    ''' <param name="FontStyle">The System.Drawing.FontStyle enumeration that represents the new style of the font.</param>
    ''' <param name="TextColor">Specifies the color to draw the text.</param>
    ''' <param name="BackColor">Specifies the background color.</param> 
    ''' <param name="FontName">Specifies the name of the font to draw the text with.</param>
    ''' <param name="AntiAlias">Boolean value that indicates whether to draw with antialiasing or not.</param>
    ''' <returns>If the method succeeds, the return code is TorreZoStatus.OK.</returns>
    Public Function DrawRotatedTextBackColor(ByVal ImageID As Integer, ByVal Angle As Single, ByVal Text As String, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal FontSize As Single, ByVal FontStyle As FontStyle, ByVal TextColor As Color, ByVal BackColor As Color, ByVal FontName As String, ByVal AntiAlias As Boolean) As TorreZoStatus
        resetStatus()
        Dim FillBrush, BackFillBrush, GraphicsContext, Font, hFontFamily, hFormat As IntPtr
        If TorreZoBitmapManager.IsValidGdPictureImage(ImageID) = True Then
            Dim TextLength As Integer = Len(Text)
            m_Stat = TorreZoBitmapManager.CreateFontFamilyFromName(FontName, 0, hFontFamily)

            If m_Stat = TorreZoStatus.OK Then
                m_Stat = TorreZoBitmapManager.GetImageGraphicsContext(ImageID, GraphicsContext, PixelFormat.Undefined, False)
                If m_Stat = TorreZoStatus.OK Then
                    TorreZoBitmapManager.SetTextRenderingHint(GraphicsContext, CInt(IIf(AntiAlias, TextRenderingHint.AntiAlias, TextRenderingHint.SingleBitPerPixel)))
                    ' The smoothing mode is set here, unlike DrawRotatedText, because this
                    ' method also fills a background shape whose edges it affects.
                    TorreZoBitmapManager.SetSmoothingMode(GraphicsContext, CInt(IIf(AntiAlias, SmoothingMode.AntiAlias, SmoothingMode.None)))
                    m_Stat = TorreZoBitmapManager.CreateSolidFill(TextColor, FillBrush)
                    If m_Stat = TorreZoStatus.OK Then
                        m_Stat = TorreZoBitmapManager.CreateSolidFill(BackColor, BackFillBrush)
                        If m_Stat = TorreZoStatus.OK Then
                            m_Stat = TorreZoBitmapManager.CreateFont(hFontFamily, FontSize, FontStyle, CInt(m_FontUnit), Font)
                            If m_Stat = TorreZoStatus.OK Then
                                m_Stat = TorreZoBitmapManager.RotateWorldTransform(GraphicsContext, Angle, MatrixOrder.Append)
                                If m_Stat = TorreZoStatus.OK Then
                                    Dim lpDstPointf As PointF
                                    lpDstPointf.X = CType(DstLeft, Single)
                                    lpDstPointf.Y = CType(DstTop, Single)
                                    TorreZoBitmapManager.TransformPoints(GraphicsContext, CoordinateSpace.World, CoordinateSpace.Device, lpDstPointf, 1)

                                    Dim rfLayoutRect As RECTF
                                    rfLayoutRect.LeftRect = lpDstPointf.X
                                    rfLayoutRect.Top = lpDstPointf.Y

                                    m_Stat = TorreZoBitmapManager.CreateStringFormat(0, 0, hFormat)
                                    If m_Stat = TorreZoStatus.OK Then
                                        m_Stat = TorreZoBitmapManager.SetStringFormatFlags(hFormat, StringFormatFlags.MeasureTrailingSpaces)
                                        If m_Stat = TorreZoStatus.OK Then
                                            Dim tempRect As RECTF
                                            ' Measured at the same layout origin used for
                                            ' drawing, so tempRect lies exactly under the text.
                                            m_Stat = TorreZoBitmapManager.MeasureString(GraphicsContext, Text, TextLength, Font, rfLayoutRect, hFormat, tempRect, Nothing, Nothing)
                                            If m_Stat = TorreZoStatus.OK Then
                                                ' The background must be filled before the string is
                                                ' drawn. Reversing the order would paint the box
                                                ' over the text.
                                                m_Stat = TorreZoBitmapManager.FillRectangles(GraphicsContext, BackFillBrush, tempRect, 1)
                                                If m_Stat = TorreZoStatus.OK Then
                                                    m_Stat = TorreZoBitmapManager.DrawString(GraphicsContext, Text, -1, Font, rfLayoutRect, hFormat, FillBrush)
                                                End If
                                            End If
                                        End If
                                        TorreZoBitmapManager.DeleteStringFormat(hFormat)
                                    End If
                                End If
                                TorreZoBitmapManager.DeleteFont(Font)
                            End If
                            TorreZoBitmapManager.DeleteBrush(BackFillBrush)
                        End If
                        TorreZoBitmapManager.DeleteBrush(FillBrush)
                    End If
                    TorreZoBitmapManager.DeleteGraphics(GraphicsContext)
                End If
                TorreZoBitmapManager.DeleteFontFamily(hFontFamily)
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        Return m_Stat

    End Function

    ''' <summary>
    ''' Draws a string to a TorreZo image.
    ''' </summary>
    ''' <param name="ImageID">TorreZo image identifier.</param>
    ''' <param name="Text">String to draw</param>
    ''' <param name="DstLeft">x-position of the start of the string.</param>
    ''' <param name="DstTop">y-position of the start of the string.</param>
    ''' <param name="FontSize"> Size, in character height units, of this System.Drawing.Font object.</param>
    ''' <param name="FontStyle">The System.Drawing.FontStyle enumeration that represents the new style of the font.</param>
    ''' <param name="TextColor">Specifies the color to draw the text.</param> 
    ''' <param name="FontName">Specifies the name of the font to draw the text with.</param>
    ''' <param name="AntiAlias">Boolean value that indicates whether to draw with antialiasing or not.</param>
    ''' <returns>If the method succeeds, the return code is TorreZoStatus.OK.</returns>
    Public Function DrawText(ByVal ImageID As Integer, ByVal Text As String, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal FontSize As Single, ByVal FontStyle As FontStyle, ByVal TextColor As Integer, ByVal FontName As String, ByVal AntiAlias As Boolean) As TorreZoStatus
        ' The overload called below resets the status again, so this reset changes nothing
        ' about the result.
        resetStatus()
        Return DrawText(ImageID, Text, DstLeft, DstTop, FontSize, FontStyle, Color.FromArgb(TextColor), FontName, AntiAlias)
    End Function
    ''' <summary>
    ''' Draws a string to a TorreZo image.
    ''' </summary>
    ''' <param name="ImageID">TorreZo image identifier.</param>
    ''' <param name="Text">String to draw</param>
    ''' <param name="DstLeft">x-position of the start of the string.</param>
    ''' <param name="DstTop">y-position of the start of the string.</param>
    ''' <param name="FontSize"> Size, in character height units, of this System.Drawing.Font object.</param>
    ''' <param name="FontStyle">The System.Drawing.FontStyle enumeration that represents the new style of the font.</param>
    ''' <param name="TextColor">Specifies the color to draw the text.</param> 
    ''' <param name="FontName">Specifies the name of the font to draw the text with.</param>
    ''' <param name="AntiAlias">Boolean value that indicates whether to draw with antialiasing or not.</param>
    ''' <returns>If the method succeeds, the return code is TorreZoStatus.OK.</returns>
    Public Function DrawText(ByVal ImageID As Integer, ByVal Text As String, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal FontSize As Single, ByVal FontStyle As FontStyle, ByVal TextColor As Color, ByVal FontName As String, ByVal AntiAlias As Boolean) As TorreZoStatus
        resetStatus()
        Dim FillBrush, GraphicsContext, Font, hFontFamily, hFormat As IntPtr
        If TorreZoBitmapManager.IsValidGdPictureImage(ImageID) = True Then
            Dim TextLength As Integer = Len(Text)
            m_Stat = TorreZoBitmapManager.CreateFontFamilyFromName(FontName, 0, hFontFamily)
            If m_Stat = TorreZoStatus.OK Then
                m_Stat = TorreZoBitmapManager.GetImageGraphicsContext(ImageID, GraphicsContext, PixelFormat.Undefined, False)
                If m_Stat = TorreZoStatus.OK Then
                    TorreZoBitmapManager.SetTextRenderingHint(GraphicsContext, CInt(IIf(AntiAlias, TextRenderingHint.AntiAlias, TextRenderingHint.SingleBitPerPixel)))
                    m_Stat = TorreZoBitmapManager.CreateSolidFill(TextColor, FillBrush)
                    If m_Stat = TorreZoStatus.OK Then
                        m_Stat = TorreZoBitmapManager.CreateFont(hFontFamily, FontSize, FontStyle, CInt(m_FontUnit), Font)
                        If m_Stat = TorreZoStatus.OK Then
                            Dim rfLayoutRect As RECTF
                            rfLayoutRect.LeftRect = DstLeft
                            rfLayoutRect.Top = DstTop
                            m_Stat = TorreZoBitmapManager.CreateStringFormat(0, 0, hFormat)
                            If m_Stat = TorreZoStatus.OK Then
                                m_Stat = TorreZoBitmapManager.SetStringFormatFlags(hFormat, StringFormatFlags.MeasureTrailingSpaces)
                                If m_Stat = TorreZoStatus.OK Then
                                    Dim tempRect As RECTF
                                    m_Stat = TorreZoBitmapManager.MeasureString(GraphicsContext, Text, TextLength, Font, rfLayoutRect, hFormat, tempRect, Nothing, Nothing)
                                    If m_Stat = TorreZoStatus.OK Then
                                        m_Stat = TorreZoBitmapManager.DrawString(GraphicsContext, Text, -1, Font, rfLayoutRect, hFormat, FillBrush)
                                    End If
                                End If
                                TorreZoBitmapManager.DeleteStringFormat(hFormat)
                            End If
                            TorreZoBitmapManager.DeleteFont(Font)
                        End If
                        TorreZoBitmapManager.DeleteBrush(FillBrush)
                    End If
                    TorreZoBitmapManager.DeleteGraphics(GraphicsContext)
                End If
                TorreZoBitmapManager.DeleteFontFamily(hFontFamily)
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Returns the height of a string to a TorreZo image.
    ''' </summary>
    ''' <param name="ImageID">TorreZo image identifier.</param>
    ''' <param name="Text">String to draw</param>
    ''' <param name="FontName">Specifies the name of the font to draw the text with.</param>
    ''' <param name="FontSize"> Size, in character height units, of this System.Drawing.Font object.</param>
    ''' <param name="FontStyle">The System.Drawing.FontStyle enumeration that represents the new style of the font.</param>
    ''' <returns>Height of the string</returns>
    Public Function GetTextHeight(ByVal ImageID As Integer, ByVal Text As String, ByVal FontName As String, ByVal FontSize As Single, ByVal FontStyle As FontStyle) As Single
        ' Returns 0 whenever any step fails, because BoundRect starts as all zeros and is only
        ' written by a successful measurement. Check m_Stat to tell a failure from a genuinely
        ' zero height.
        resetStatus()
        Dim Font, GraphicsContext, hFontFamily, hFormat As IntPtr
        ' Rect is measured from origin 0,0 with zero size, so the text is not wrapped and the
        ' bounds start at the origin.
        Dim Rect, BoundRect As RECTF
        If TorreZoBitmapManager.IsValidGdPictureImage(ImageID) = True Then
            Dim TextLength As Integer = Len(Text)
            m_Stat = TorreZoBitmapManager.CreateFontFamilyFromName(FontName, 0, hFontFamily)
            If m_Stat = TorreZoStatus.OK Then
                m_Stat = TorreZoBitmapManager.GetImageGraphicsContext(ImageID, GraphicsContext, PixelFormat.Undefined, False)
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = TorreZoBitmapManager.CreateFont(hFontFamily, FontSize, FontStyle, CInt(m_FontUnit), Font)
                    If m_Stat = TorreZoStatus.OK Then
                        Rect.LeftRect = 0
                        Rect.Top = 0
                        m_Stat = TorreZoBitmapManager.CreateStringFormat(0, 0, hFormat)
                        If m_Stat = TorreZoStatus.OK Then
                            m_Stat = TorreZoBitmapManager.SetStringFormatFlags(hFormat, StringFormatFlags.MeasureTrailingSpaces)
                            If m_Stat = TorreZoStatus.OK Then
                                m_Stat = TorreZoBitmapManager.MeasureString(GraphicsContext, Text, TextLength, Font, Rect, hFormat, BoundRect, Nothing, Nothing)
                            End If
                            TorreZoBitmapManager.DeleteStringFormat(hFormat)
                        End If
                        TorreZoBitmapManager.DeleteFont(Font)
                    End If
                    TorreZoBitmapManager.DeleteGraphics(GraphicsContext)
                End If
                TorreZoBitmapManager.DeleteFontFamily(hFontFamily)
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If

        ' With the layout origin at 0,0, Bottom equals the text height. A 0 return can mean
        ' failure.
        Return BoundRect.Bottom
    End Function

    ''' <summary>
    ''' Returns the width of a string to a TorreZo image.
    ''' </summary>
    ''' <param name="ImageID">TorreZo image identifier.</param>
    ''' <param name="Text">String to draw</param>
    ''' <param name="FontName">Specifies the name of the font to draw the text with.</param>
    ''' <param name="FontSize"> Size, in character height units, of this System.Drawing.Font object.</param>
    ''' <param name="FontStyle">The System.Drawing.FontStyle enumeration that represents the new style of the font.</param>
    ''' <returns>Width of the string.</returns>
    Public Function GetTextWidth(ByVal ImageID As Integer, ByVal Text As String, ByVal FontName As String, ByVal FontSize As Single, ByVal FontStyle As FontStyle) As Single
        resetStatus()
        Dim Font, GraphicsContext, hFontFamily, hFormat As IntPtr
        Dim Rect, BoundRect As RECTF
        If TorreZoBitmapManager.IsValidGdPictureImage(ImageID) = True Then
            Dim TextLength As Integer = Len(Text)
            m_Stat = TorreZoBitmapManager.CreateFontFamilyFromName(FontName, 0, hFontFamily)
            If m_Stat = TorreZoStatus.OK Then
                m_Stat = TorreZoBitmapManager.GetImageGraphicsContext(ImageID, GraphicsContext, PixelFormat.Undefined, False)
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = TorreZoBitmapManager.CreateFont(hFontFamily, FontSize, FontStyle, CInt(m_FontUnit), Font)
                    If m_Stat = TorreZoStatus.OK Then
                        Rect.LeftRect = 0
                        Rect.Top = 0
                        m_Stat = TorreZoBitmapManager.CreateStringFormat(0, 0, hFormat)
                        If m_Stat = TorreZoStatus.OK Then
                            m_Stat = TorreZoBitmapManager.SetStringFormatFlags(hFormat, StringFormatFlags.MeasureTrailingSpaces)
                            If m_Stat = TorreZoStatus.OK Then
                                m_Stat = TorreZoBitmapManager.MeasureString(GraphicsContext, Text, TextLength, Font, Rect, hFormat, BoundRect, Nothing, Nothing)
                            End If
                            TorreZoBitmapManager.DeleteStringFormat(hFormat)
                        End If
                        TorreZoBitmapManager.DeleteFont(Font)
                    End If
                    TorreZoBitmapManager.DeleteGraphics(GraphicsContext)
                End If
                TorreZoBitmapManager.DeleteFontFamily(hFontFamily)
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        ' With the layout origin at 0,0, RightRect equals the text width, including trailing
        ' spaces. A 0 return can mean failure.
        Return BoundRect.RightRect
    End Function
    ''' <summary>
    ''' Draws a string to a TorreZo image.
    ''' </summary>
    ''' <param name="ImageID">TorreZo image identifier.</param>
    ''' <param name="Text">String to draw</param>
    ''' <param name="DstLeft">x-position of the start of the string.</param>
    ''' <param name="DstTop">y-position of the start of the string.</param>
    ''' <param name="FontSize"> Size, in character height units, of this System.Drawing.Font object.</param>
    ''' <param name="FontStyle">The System.Drawing.FontStyle enumeration that represents the new style of the font.</param>
    ''' <param name="TextColor">Specifies the color to draw the text.</param>
    ''' <param name="BackColor">Specifies the background color.</param> 
    ''' <param name="FontName">Specifies the name of the font to draw the text with.</param>
    ''' <param name="AntiAlias">Boolean value that indicates whether to draw with antialiasing or not.</param>
    ''' <returns>If the method succeeds, the return code is TorreZoStatus.OK.</returns>
    Public Function DrawTextBackColor(ByVal ImageID As Integer, ByVal Text As String, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal FontSize As Single, ByVal FontStyle As FontStyle, ByVal TextColor As Integer, ByVal BackColor As Integer, ByVal FontName As String, ByVal AntiAlias As Boolean) As TorreZoStatus
        resetStatus()
        Return DrawTextBackColor(ImageID, Text, DstLeft, DstTop, FontSize, FontStyle, Color.FromArgb(TextColor), Color.FromArgb(BackColor), FontName, AntiAlias)
    End Function

    ''' <summary>
    ''' Draws a string to a TorreZo image.
    ''' </summary>
    ''' <param name="ImageID">TorreZo image identifier.</param>
    ''' <param name="Text">String to draw</param>
    ''' <param name="DstLeft">x-position of the start of the string.</param>
    ''' <param name="DstTop">y-position of the start of the string.</param>
    ''' <param name="FontSize"> Size, in character height units, of this System.Drawing.Font object.</param>
    ''' <param name="FontStyle">The System.Drawing.FontStyle enumeration that represents the new style of the font.</param>
    ''' <param name="TextColor">Specifies the color to draw the text.</param>
    ''' <param name="BackColor">Specifies the background color.</param> 
    ''' <param name="FontName">Specifies the name of the font to draw the text with.</param>
    ''' <param name="AntiAlias">Boolean value that indicates whether to draw with antialiasing or not.</param>
    ''' <returns>If the method succeeds, the return code is TorreZoStatus.OK.</returns>
    Public Function DrawTextBackColor(ByVal ImageID As Integer, ByVal Text As String, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal FontSize As Single, ByVal FontStyle As FontStyle, ByVal TextColor As Color, ByVal BackColor As Color, ByVal FontName As String, ByVal AntiAlias As Boolean) As TorreZoStatus
        resetStatus()
        Dim FillBrush, BackFillBrush, GraphicsContext, Font, hFontFamily, hFormat As IntPtr
        If TorreZoBitmapManager.IsValidGdPictureImage(ImageID) = True Then
            Dim TextLength As Integer = Len(Text)
            m_Stat = TorreZoBitmapManager.CreateFontFamilyFromName(FontName, 0, hFontFamily)
            If m_Stat = TorreZoStatus.OK Then
                m_Stat = TorreZoBitmapManager.GetImageGraphicsContext(ImageID, GraphicsContext, PixelFormat.Undefined, False)
                If m_Stat = TorreZoStatus.OK Then
                    TorreZoBitmapManager.SetTextRenderingHint(GraphicsContext, CInt(IIf(AntiAlias, TextRenderingHint.AntiAlias, TextRenderingHint.SingleBitPerPixel)))
                    m_Stat = TorreZoBitmapManager.CreateSolidFill(TextColor, FillBrush)
                    If m_Stat = TorreZoStatus.OK Then
                        m_Stat = TorreZoBitmapManager.CreateSolidFill(BackColor, BackFillBrush)
                        If m_Stat = TorreZoStatus.OK Then
                            m_Stat = TorreZoBitmapManager.CreateFont(hFontFamily, FontSize, FontStyle, CInt(m_FontUnit), Font)
                            If m_Stat = TorreZoStatus.OK Then
                                Dim rfLayoutRect As RECTF
                                rfLayoutRect.LeftRect = DstLeft
                                rfLayoutRect.Top = DstTop
                                m_Stat = TorreZoBitmapManager.CreateStringFormat(0, 0, hFormat)
                                If m_Stat = TorreZoStatus.OK Then
                                    m_Stat = TorreZoBitmapManager.SetStringFormatFlags(hFormat, StringFormatFlags.MeasureTrailingSpaces)
                                    If m_Stat = TorreZoStatus.OK Then
                                        Dim tempRect As RECTF
                                        m_Stat = TorreZoBitmapManager.MeasureString(GraphicsContext, Text, TextLength, Font, rfLayoutRect, hFormat, tempRect, Nothing, Nothing)
                                        If m_Stat = TorreZoStatus.OK Then
                                            ' Fill first, then draw, so the text stays on top of
                                            ' its background.
                                            m_Stat = TorreZoBitmapManager.FillRectangles(GraphicsContext, BackFillBrush, tempRect, 1)
                                            If m_Stat = TorreZoStatus.OK Then
                                                m_Stat = TorreZoBitmapManager.DrawString(GraphicsContext, Text, -1, Font, rfLayoutRect, hFormat, FillBrush)
                                            End If
                                        End If
                                    End If
                                    TorreZoBitmapManager.DeleteStringFormat(hFormat)
                                End If
                                TorreZoBitmapManager.DeleteFont(Font)
                            End If
                            TorreZoBitmapManager.DeleteBrush(BackFillBrush)
                        End If
                        TorreZoBitmapManager.DeleteBrush(FillBrush)
                    End If
                    TorreZoBitmapManager.DeleteGraphics(GraphicsContext)
                End If
                TorreZoBitmapManager.DeleteFontFamily(hFontFamily)
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        Return m_Stat

    End Function

    ''' <summary>
    ''' Writes a text inside a rectangle using word-breaking to a TorreZo image.
    ''' </summary>
    ''' <param name="ImageID">TorreZo image identifier.</param>
    ''' <param name="Text">String to draw</param>
    ''' <param name="Left">x-position of the start of the string.</param>
    ''' <param name="Top">y-position of the start of the string.</param>
    ''' <param name="Width">Width of the box to draw.</param>
    ''' <param name="Height">Height of the box to draw.</param>
    ''' <param name="Alignment">Specifies the text allignment.</param>
    ''' <param name="FontSize"> Size, in character height units, of this System.Drawing.Font object.</param>
    ''' <param name="FontStyle">The System.Drawing.FontStyle enumeration that represents the new style of the font.</param>
    ''' <param name="TextColor">Specifies the color to draw the text.</param>
    ''' <param name="FontName">Specifies the font name.</param>
    ''' <param name="DrawBox">Boolean value that indicates whether to also draw the box.</param>
    ''' <param name="AntiAlias">Boolean value that indicates whether to draw with antialiasing or not.</param>
    ''' <returns>If the method succeeds, the return code is TorreZoStatus.OK.</returns>
    Public Function DrawTextBox(ByVal ImageID As Integer, ByVal Text As String, ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal FontSize As Single, ByVal Alignment As TextAlignment, ByVal FontStyle As FontStyle, ByVal TextColor As Integer, ByVal FontName As String, ByVal DrawBox As Boolean, ByVal AntiAlias As Boolean) As TorreZoStatus
        resetStatus()
        ' Positional callers must pass FontSize before Alignment, since that is the parameter
        ' order in this signature.
        Return DrawTextBox(ImageID, Text, Left, Top, Width, Height, FontSize, Alignment, FontStyle, Color.FromArgb(TextColor), FontName, DrawBox, AntiAlias)
    End Function
End Class
