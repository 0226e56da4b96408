Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Partial Public NotInheritable Class GdPictureImaging

    ''' <summary>
    ''' Draws a filled polygon (closure shape) with a texture.
    ''' </summary>
    ''' <param name="ImageID">GdPicture image ID</param>
    ''' <param name="ImageTexture">GdPicture image ID of the texture used to fill the polygon</param>
    ''' <param name="arPoints">An array of points that define the vertex of the polygon</param>
    ''' <param name="FillMD">FillMode property that specifies how to fill the interior of the polygon</param>
    ''' <param name="AntiAlias">True to use high quality rendering, false to use the fastest method</param>
    ''' <returns>OK if successful, otherwise a non-zero error code</returns>
    Public Function DrawFilledPolygonTextureFromGdPictureImage(ByVal ImageID As Integer, ByVal ImageTexture As Integer, ByVal arPoints() As System.Drawing.Point, ByVal FillMD As System.Drawing.Drawing2D.FillMode, ByVal AntiAlias As Boolean) As GdPictureStatus
        resetStatus()
        Dim arSize As Integer
        Dim i As Integer
        Dim b As IntPtr
        Dim g As IntPtr
        Dim lPointCount As Integer
        Dim TmpPt() As System.Drawing.Point

        ' An unknown ImageID returns InvalidParameter without obtaining a graphics context or
        ' touching any image.
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) = True Then
            ' arPoints must hold at least one point. A Nothing array fails at .Length, and an
            ' empty one leaves TmpPt without the element 0 that the fill call indexes.
            arSize = arPoints.Length
            ReDim TmpPt(arSize - 1)
            lPointCount = 0
            ' After this loop lPointCount equals arSize. TmpPt is a zero-based copy holding the
            ' same vertices in the same order.
            For i = LBound(arPoints) To UBound(arPoints)
                TmpPt(lPointCount).X = arPoints(i).X
                TmpPt(lPointCount).Y = arPoints(i).Y
                lPointCount = lPointCount + 1
            Next i
            m_Stat = Globals.GdPictureBitmapManager.GetImageGraphicsContext(ImageID, g, PixelFormat.Undefined, False)
            If m_Stat = GdPictureStatus.OK Then
                ' The smoothing mode is set on this context before anything is drawn, so it
                ' applies to the fill below.
                Globals.GdPictureBitmapManager.SetSmoothingMode(g, IIf(AntiAlias = True, SmoothingMode.AntiAlias, SmoothingMode.None))
                ' The texture brush is built from the image ImageTexture. Only ImageID is checked
                ' above, so a bad texture ID shows up as the status of CreateTexture, and nothing
                ' is drawn.
                m_Stat = Globals.GdPictureBitmapManager.CreateTexture(ImageTexture, 0, b)
                If m_Stat = GdPictureStatus.OK Then
                    ' TmpPt(0) is passed together with arSize, so the fill reads arSize
                    ' consecutive points from the start of TmpPt. TmpPt and arSize must keep the
                    ' same length.
                    m_Stat = Globals.GdPictureBitmapManager.FillPolygonI(g, b, TmpPt(0), arSize, FillMD)
                    Globals.GdPictureBitmapManager.DeleteBrush(b)
                End If
                Globals.GdPictureBitmapManager.DeleteGraphics(g)
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Draws a filled ellipse
    ''' </summary>
    ''' <param name="ImageID">GdPicture image ID</param>
    ''' <param name="DstLeft">x-coordinate of the upper-left corner of the ellipse</param>
    ''' <param name="DstTop">y-coordinate of the upper-left corner of the ellipse</param>
    ''' <param name="Width">Width of the ellipse</param>
    ''' <param name="Height">Height of the ellipse</param>
    ''' <param name="FillColor">Color used to fill the ellipse</param>
    ''' <param name="AntiAlias">True to use high quality rendering, false to use the fastest method</param>
    ''' <returns>OK if successful, otherwise a non-zero error code</returns>
    Public Function DrawFilledEllipse(ByVal ImageID As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal FillColor As System.Drawing.Color, ByVal AntiAlias As Boolean) As GdPictureStatus
        resetStatus()
        Dim b As IntPtr
        Dim g As IntPtr
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) = True Then

            m_Stat = Globals.GdPictureBitmapManager.GetImageGraphicsContext(ImageID, g, PixelFormat.Undefined, False)
            If m_Stat = GdPictureStatus.OK Then
                Globals.GdPictureBitmapManager.SetSmoothingMode(g, IIf(AntiAlias = True, SmoothingMode.AntiAlias, SmoothingMode.None))
                m_Stat = Globals.GdPictureBitmapManager.CreateSolidFill(FillColor, b)
                If m_Stat = GdPictureStatus.OK Then
                    m_Stat = Globals.GdPictureBitmapManager.FillEllipseI(g, b, DstLeft, DstTop, Width, Height)
                End If
                Globals.GdPictureBitmapManager.DeleteBrush(b)
                Globals.GdPictureBitmapManager.DeleteGraphics(g)
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Draws a filled ellipse
    ''' </summary>
    ''' <param name="ImageID">GdPicture image ID</param>
    ''' <param name="DstLeft">x-coordinate of the upper-left corner of the ellipse</param>
    ''' <param name="DstTop">y-coordinate of the upper-left corner of the ellipse</param>
    ''' <param name="Width">Width of the ellipse</param>
    ''' <param name="Height">Height of the ellipse</param>
    ''' <param name="FillColor">Color used to fill the ellipse</param>
    ''' <param name="AntiAlias">True to use high quality rendering, false to use the fastest method</param>
    ''' <returns>OK if successful, otherwise a non-zero error code</returns>
    Public Function DrawFilledEllipse(ByVal ImageID As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal FillColor As Integer, ByVal AntiAlias As Boolean) As GdPictureStatus
        ' FromArgb reads the Integer as alpha, red, green and blue from high byte to low.
        ' &HFFFF0000 is opaque red, while &HFF0000, with alpha 0, is fully transparent.
        Return DrawFilledEllipse(ImageID, DstLeft, DstTop, Width, Height, System.Drawing.Color.FromArgb(FillColor), AntiAlias)
    End Function
    ''' <summary>
    ''' Draws a filled rectangle.
    ''' </summary>
    ''' <param name="ImageID">GdPicture image ID</param>
    ''' <param name="DstLeft">x-coordinate of the upper-left corner of the rectangle</param>
    ''' <param name="DstTop">y-coordinate of the upper-left corner of the rectangle</param>
    ''' <param name="Width">Width of the rectangle</param>
    ''' <param name="Height">Height of the rectangle</param>
    ''' <param name="FillColor">Color used to fill the rectangle</param>
    ''' <param name="AntiAlias">True to use high quality rendering, false to use the fastest method</param>
    ''' <returns>OK if successful, otherwise a non-zero error code</returns>
    Public Function DrawFilledRectangle(ByVal ImageID As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal FillColor As System.Drawing.Color, ByVal AntiAlias As Boolean) As GdPictureStatus
        resetStatus()
        Dim b As IntPtr
        Dim g As IntPtr
        Dim rc As modTypes.RECTF
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) = True Then

            ' RightRect and Bottom receive Width and Height as given. No DstLeft or DstTop offset
            ' is added to them before FillRectangles.
            rc.LeftRect = DstLeft
            rc.Top = DstTop
            rc.RightRect = Width
            rc.Bottom = Height
            m_Stat = Globals.GdPictureBitmapManager.GetImageGraphicsContext(ImageID, g, PixelFormat.Undefined, False)
            If m_Stat = GdPictureStatus.OK Then
                Globals.GdPictureBitmapManager.SetSmoothingMode(g, IIf(AntiAlias = True, SmoothingMode.AntiAlias, SmoothingMode.None))
                m_Stat = Globals.GdPictureBitmapManager.CreateSolidFill(FillColor, b)
                If m_Stat = GdPictureStatus.OK Then
                    ' The count of 1 tells FillRectangles to read a single rectangle, rc.
                    m_Stat = Globals.GdPictureBitmapManager.FillRectangles(g, b, rc, 1)
                    Globals.GdPictureBitmapManager.DeleteBrush(b)
                End If
                Globals.GdPictureBitmapManager.DeleteGraphics(g)
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Draws a filled rectangle.
    ''' </summary>
    ''' <param name="ImageID">GdPicture image ID</param>
    ''' <param name="DstLeft">x-coordinate of the upper-left corner of the rectangle</param>
    ''' <param name="DstTop">y-coordinate of the upper-left corner of the rectangle</param>
    ''' <param name="Width">Width of the rectangle</param>
    ''' <param name="Height">Height of the rectangle</param>
    ''' <param name="FillColor">Color used to fill the rectangle</param>
    ''' <param name="AntiAlias">True to use high quality rendering, false to use the fastest method</param>
    ''' <returns>OK if successful, otherwise a non-zero error code</returns>
    Public Function DrawFilledRectangle(ByVal ImageID As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal FillColor As Integer, ByVal AntiAlias As Boolean) As GdPictureStatus
        ' The Integer colour carries alpha in its high byte, so a value without it fills with a
        ' transparent colour.
        Return DrawFilledRectangle(ImageID, DstLeft, DstTop, Width, Height, System.Drawing.Color.FromArgb(FillColor), AntiAlias)
    End Function
    ''' <summary>
    ''' Draws a gradient curve.
    ''' </summary>
    ''' <param name="ImageID">GdPicture image ID</param>
    ''' <param name="arPoints">An array of points that define the vertex of the curve</param>
    ''' <param name="PenWidth">Width of the curve</param>
    ''' <param name="StartColor">Start color of the gradient</param>
    ''' <param name="EndColor">Ending color of the gradient</param>
    ''' <param name="AntiAlias">True to use high quality rendering, false to use the fastest method</param>
    ''' <returns>OK if successful, otherwise a non-zero error code</returns>
    Public Function DrawGradientCurve(ByVal ImageID As Integer, ByVal arPoints() As System.Drawing.Point, ByVal PenWidth As Integer, ByVal StartColor As System.Drawing.Color, ByVal EndColor As System.Drawing.Color, ByVal AntiAlias As Boolean) As GdPictureStatus
        resetStatus()
        Dim b As IntPtr
        Dim arSize As Integer
        Dim i As Integer
        Dim g As IntPtr
        Dim lTmp As Integer
        Dim pen As IntPtr
        Dim TmpPt() As System.Drawing.Point
        Dim StartPoint As System.Drawing.Point
        Dim EndPoint As System.Drawing.Point

        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) = True Then

            ' The first and last points of arPoints set the gradient axis. An empty array fails
            ' here, before any graphics context is obtained.
            StartPoint.X = arPoints(LBound(arPoints)).X
            StartPoint.Y = arPoints(LBound(arPoints)).Y
            EndPoint.X = arPoints(UBound(arPoints)).X
            EndPoint.Y = arPoints(UBound(arPoints)).Y
            lTmp = UBound(arPoints) - LBound(arPoints) + 1
            i = 0

            ReDim TmpPt(lTmp - 1)
            For arSize = LBound(arPoints) To UBound(arPoints)
                TmpPt(i).X = arPoints(arSize).X
                TmpPt(i).Y = arPoints(arSize).Y
                i = i + 1
            Next

            m_Stat = Globals.GdPictureBitmapManager.GetImageGraphicsContext(ImageID, g, PixelFormat.Undefined, False)
            If m_Stat = GdPictureStatus.OK Then
                Globals.GdPictureBitmapManager.SetSmoothingMode(g, IIf(AntiAlias = True, SmoothingMode.AntiAlias, SmoothingMode.None))
                ' The gradient runs along the straight segment from the first point to the last,
                ' not along the curve. Points on the curve take the colour of their position
                ' projected onto that segment.
                m_Stat = Globals.GdPictureBitmapManager.CreateLineBrushI(StartPoint, EndPoint, StartColor, EndColor, 0, b)
                If m_Stat = GdPictureStatus.OK Then
                    ' The pen paints with the gradient brush, and PenWidth is in pixels whatever
                    ' the resolution of the image.
                    m_Stat = Globals.GdPictureBitmapManager.CreatePen2(b, PenWidth, GraphicsUnit.Pixel, pen)
                    If m_Stat = GdPictureStatus.OK Then
                        ' lTmp is the number of points copied into TmpPt. Only that many points
                        ' are read, starting from TmpPt(0).
                        m_Stat = Globals.GdPictureBitmapManager.DrawCurveI(g, pen, TmpPt(0), lTmp)
                        Globals.GdPictureBitmapManager.DeletePen(pen)
                    End If
                    ' The brush is deleted after the pen that was built from it.
                    Globals.GdPictureBitmapManager.DeleteBrush(b)
                End If
                Globals.GdPictureBitmapManager.DeleteGraphics(g)
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Draws a gradient line. The direction of the gradient is perpendicular to the line.
    ''' </summary>
    ''' <param name="ImageID">GdPicture image ID</param>
    ''' <param name="SrcLeft">x-coordinate of the start point of the line</param>
    ''' <param name="SrcTop">y-coordinate of the start point of the line</param>
    ''' <param name="DstLeft">x-coordinate of the end point of the line</param>
    ''' <param name="DstTop">y-coordinate of the end point of the line</param>
    ''' <param name="PenWidth">Width of the line</param>
    ''' <param name="StartColor">Start color of the gradient</param>
    ''' <param name="EndColor">Ending color of the gradient</param>
    ''' <param name="AntiAlias">True to use high quality rendering, false to use the fastest method</param>
    ''' <returns>OK if successful, otherwise a non-zero error code</returns>
    Public Function DrawGradientLine(ByVal ImageID As Integer, ByVal SrcLeft As Integer, ByVal SrcTop As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal PenWidth As Integer, ByVal StartColor As System.Drawing.Color, ByVal EndColor As System.Drawing.Color, ByVal AntiAlias As Boolean) As GdPictureStatus
        resetStatus()
        Dim b As IntPtr
        Dim g As IntPtr
        Dim pen As IntPtr
        Dim StartPoint As System.Drawing.Point
        StartPoint.X = SrcLeft
        StartPoint.Y = SrcTop
        Dim EndPoint As System.Drawing.Point
        EndPoint.X = DstLeft
        EndPoint.Y = DstTop
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) = True Then

            m_Stat = Globals.GdPictureBitmapManager.GetImageGraphicsContext(ImageID, g, PixelFormat.Undefined, False)
            If m_Stat = GdPictureStatus.OK Then
                Globals.GdPictureBitmapManager.SetSmoothingMode(g, IIf(AntiAlias = True, SmoothingMode.AntiAlias, SmoothingMode.None))
                ' The brush axis uses the same two points the line joins. StartColor falls at
                ' (SrcLeft, SrcTop) and EndColor at (DstLeft, DstTop).
                m_Stat = Globals.GdPictureBitmapManager.CreateLineBrushI(StartPoint, EndPoint, StartColor, EndColor, 0, b)
                If m_Stat = GdPictureStatus.OK Then
                    m_Stat = Globals.GdPictureBitmapManager.CreatePen2(b, PenWidth, GraphicsUnit.Pixel, pen)
                    If m_Stat = GdPictureStatus.OK Then
                        m_Stat = CType(Globals.GdPictureBitmapManager.DrawLineI(g, pen, SrcLeft, SrcTop, DstLeft, DstTop), GdPictureStatus)
                        Globals.GdPictureBitmapManager.DeletePen(pen)
                    End If
                    Globals.GdPictureBitmapManager.DeleteBrush(b)
                End If
                Globals.GdPictureBitmapManager.DeleteGraphics(g)
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Draws a grid
    ''' </summary>
    ''' <param name="ImageID">GdPicture image ID</param>
    ''' <param name="DstLeft">x-coordinate of the upper-left corner of the grid</param>
    ''' <param name="DstTop">y-coordinate of the upper-left corner of the grid</param>
    ''' <param name="Width">Width of the grid</param>
    ''' <param name="Height">Height of the grid</param>
    ''' <param name="HorizontalStep">Horizontal cell size in pixels</param>
    ''' <param name="VerticalStep">Vertical cell size in pixels</param>
    ''' <param name="PenWidth">Width of the grid lines</param>
    ''' <param name="PenColor">Color of the grid lines</param>
    ''' <returns>OK if successful, otherwise a non-zero error code</returns>
    Public Function DrawGrid(ByVal ImageID As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal HorizontalStep As Integer, ByVal VerticalStep As Integer, ByVal PenWidth As Integer, ByVal PenColor As System.Drawing.Color) As GdPictureStatus
        resetStatus()


        ' A step of zero or less would leave c or r unchanged and the loops below would never end.
        ' It is replaced with 2 pixels.
        If HorizontalStep <= 0 Then HorizontalStep = 2
        If VerticalStep <= 0 Then VerticalStep = 2
        Dim r As Integer
        Dim c As Integer
        Dim pen As IntPtr
        Dim g As IntPtr
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) = True Then

            m_Stat = Globals.GdPictureBitmapManager.GetImageGraphicsContext(ImageID, g, PixelFormat.Undefined, False)
            If m_Stat = GdPictureStatus.OK Then
                ' DrawGrid takes no AntiAlias argument and sets no smoothing mode of its own.
                m_Stat = Globals.GdPictureBitmapManager.CreatePen1(PenColor, PenWidth, GraphicsUnit.Pixel, pen)
                If m_Stat = GdPictureStatus.OK Then
                    c = DstLeft
                    r = DstTop
                    ' Lines are drawn at DstLeft, DstLeft+step and so on, while they stay within
                    ' DstLeft + Width inclusive. With DstLeft=10, Width=25 and a step of 10 they
                    ' fall at 10, 20 and 30, so the right edge at 35 gets no line. With Width=30
                    ' the edge at 40 is drawn. A negative Width draws no vertical lines.
                    While (c <= DstLeft + Width)
                        ' The result of DrawLineI is ignored. m_Stat keeps the status of
                        ' CreatePen1, so a failed line does not change the returned code.
                        Globals.GdPictureBitmapManager.DrawLineI(g, pen, c, r, c, r + Height)
                        c = c + HorizontalStep
                    End While
                    c = DstLeft
                    r = DstTop
                    ' This loop works like the one above, along the vertical axis. A negative
                    ' Height draws no horizontal lines.
                    While (r <= DstTop + Height)
                        Globals.GdPictureBitmapManager.DrawLineI(g, pen, c, r, c + Width, r)
                        r = r + VerticalStep
                    End While
                    Globals.GdPictureBitmapManager.DeletePen(pen)
                End If
                Globals.GdPictureBitmapManager.DeleteGraphics(g)
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Draws a line connecting two points.
    ''' </summary>
    ''' <param name="ImageID">GdPicture image ID</param>
    ''' <param name="SrcLeft">x-coordinate of the start point of the line</param>
    ''' <param name="SrcTop">y-coordinate of the start point of the line</param>
    ''' <param name="DstLeft">x-coordinate of the end point of the line</param>
    ''' <param name="DstTop">y-coordinate of the end point of the line</param>
    ''' <param name="PenWidth">Width of the line</param>
    ''' <param name="PenColor">Color of the line</param>
    ''' <param name="AntiAlias">True to use high quality rendering, false to use the fastest method</param>
    ''' <returns>OK if successful, otherwise a non-zero error code</returns>
    Public Function DrawLine(ByVal ImageID As Integer, ByVal SrcLeft As Integer, ByVal SrcTop As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal PenWidth As Integer, ByVal PenColor As System.Drawing.Color, ByVal AntiAlias As Boolean) As GdPictureStatus
        resetStatus()
        Dim pen As IntPtr
        Dim g As IntPtr
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) = True Then

            m_Stat = Globals.GdPictureBitmapManager.GetImageGraphicsContext(ImageID, g, PixelFormat.Undefined, False)
            If m_Stat = GdPictureStatus.OK Then
                Globals.GdPictureBitmapManager.SetSmoothingMode(g, IIf(AntiAlias = True, SmoothingMode.AntiAlias, SmoothingMode.None))
                m_Stat = Globals.GdPictureBitmapManager.CreatePen1(PenColor, PenWidth, GraphicsUnit.Pixel, pen)
                If m_Stat = GdPictureStatus.OK Then
                    m_Stat = CType(Globals.GdPictureBitmapManager.DrawLineI(g, pen, SrcLeft, SrcTop, DstLeft, DstTop), GdPictureStatus)
                    Globals.GdPictureBitmapManager.DeletePen(pen)
                End If
                Globals.GdPictureBitmapManager.DeleteGraphics(g)
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Draws a line connecting two points.
    ''' </summary>
    ''' <param name="ImageID">GdPicture image ID</param>
    ''' <param name="SrcLeft">x-coordinate of the start point of the line</param>
    ''' <param name="SrcTop">y-coordinate of the start point of the line</param>
    ''' <param name="DstLeft">x-coordinate of the end point of the line</param>
    ''' <param name="DstTop">y-coordinate of the end point of the line</param>
    ''' <param name="PenWidth">Width of the line</param>
    ''' <param name="PenColor">Color of the line</param>
    ''' <param name="AntiAlias">True to use high quality rendering, false to use the fastest method</param>
    ''' <returns>OK if successful, otherwise a non-zero error code</returns>
    Public Function DrawLine(ByVal ImageID As Integer, ByVal SrcLeft As Integer, ByVal SrcTop As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal PenWidth As Integer, ByVal PenColor As Integer, ByVal AntiAlias As Boolean) As GdPictureStatus
        ' The Integer colour is split into alpha, red, green and blue. An alpha byte of 0 draws an
        ' invisible line.
        Return DrawLine(ImageID, SrcLeft, SrcTop, DstLeft, DstTop, PenWidth, System.Drawing.Color.FromArgb(PenColor), AntiAlias)
    End Function

    ''' <summary>
    ''' Draws an arrow connecting two points.
    ''' </summary>
    ''' <param name="ImageID">GdPicture image ID</param>
    ''' <param name="SrcLeft">x-coordinate of the start point of the line</param>
    ''' <param name="SrcTop">y-coordinate of the start point of the line</param>
    ''' <param name="DstLeft">x-coordinate of the end point of the line</param>
    ''' <param name="DstTop">y-coordinate of the end point of the line</param>
    ''' <param name="PenWidth">Width of the line</param>
    ''' <param name="PenColor">Color of the line</param>
    ''' <param name="AntiAlias">True to use high quality rendering, false to use the fastest method</param>
    ''' <returns>OK if successful, otherwise a non-zero error code</returns>
    Public Function DrawLineArrow(ByVal ImageID As Integer, ByVal SrcLeft As Integer, ByVal SrcTop As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal PenWidth As Integer, ByVal PenColor As System.Drawing.Color, ByVal AntiAlias As Boolean) As GdPictureStatus
        resetStatus()
        Dim pen As IntPtr
        Dim g As IntPtr
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) = True Then

            m_Stat = Globals.GdPictureBitmapManager.GetImageGraphicsContext(ImageID, g, PixelFormat.Undefined, False)
            If m_Stat = GdPictureStatus.OK Then
                Globals.GdPictureBitmapManager.SetSmoothingMode(g, IIf(AntiAlias = True, SmoothingMode.AntiAlias, SmoothingMode.None))
                m_Stat = Globals.GdPictureBitmapManager.CreatePen1(PenColor, PenWidth, GraphicsUnit.Pixel, pen)
                If m_Stat = GdPictureStatus.OK Then
                    ' The arrowhead is the end cap, so it appears at (DstLeft, DstTop). It must be
                    ' set on the pen before DrawLineI, and the start of the line keeps the default
                    ' cap.
                    Globals.GdPictureBitmapManager.SetPenEndCap(pen, LineCap.ArrowAnchor)
                    m_Stat = CType(Globals.GdPictureBitmapManager.DrawLineI(g, pen, SrcLeft, SrcTop, DstLeft, DstTop), GdPictureStatus)
                    Globals.GdPictureBitmapManager.DeletePen(pen)
                End If
                Globals.GdPictureBitmapManager.DeleteGraphics(g)
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Draws a rounded rectangle.
    ''' </summary>
    ''' <param name="ImageID">GdPicture image ID</param>
    ''' <param name="DstLeft">x-coordinate of the upper-left corner of the rounded rectangle</param>
    ''' <param name="DstTop">y-coordinate of the upper-left corner of the rounded rectangle</param>
    ''' <param name="Width">Width of the rounded rectangle</param>
    ''' <param name="Height">Height of the rounded rectangle</param>
    ''' <param name="Radius">Radius of the rounded corner</param>
    ''' <param name="PenWidth">Width of the rounded rectangle border</param>
    ''' <param name="PenColor">Color of the rounded rectangle border</param>
    ''' <param name="AntiAlias">True to use high quality rendering, false to use the fastest method</param>
    ''' <returns>OK if successful, otherwise a non-zero error code</returns>
    Public Function DrawRoundedRectangle(ByVal ImageID As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal Radius As Single, ByVal PenWidth As Integer, ByVal PenColor As System.Drawing.Color, ByVal AntiAlias As Boolean) As GdPictureStatus
        resetStatus()
        Dim g As IntPtr
        Dim pth As IntPtr
        Dim pen As IntPtr
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) = True Then

            m_Stat = Globals.GdPictureBitmapManager.GetImageGraphicsContext(ImageID, g, PixelFormat.Undefined, False)
            If m_Stat = GdPictureStatus.OK Then
                Globals.GdPictureBitmapManager.SetSmoothingMode(g, IIf(AntiAlias = True, SmoothingMode.AntiAlias, SmoothingMode.None))
                m_Stat = Globals.GdPictureBitmapManager.CreatePen1(PenColor, PenWidth, GraphicsUnit.Pixel, pen)
                If m_Stat = GdPictureStatus.OK Then
                    If Radius < 0.0F Then
                        Radius = 0.0F
                    End If
                    ' Radius is kept within 0 and half the smaller side so opposite corner arcs
                    ' cannot pass each other. Width / 2 is a floating division, so Width=101,
                    ' Height=40, Radius=30 gives Min(30, Min(50.5, 20)) = 20.
                    Radius = CType(Math.Min(Radius, Math.Min(Width / 2, Height / 2)), Single)
                    Globals.GdPictureBitmapManager.CreatePath(FillMode.Winding, pth)

                    ' The outline is built clockwise: top edge, top-right arc, right edge,
                    ' bottom-right arc, bottom edge, bottom-left arc, left edge, top-left arc.
                    ' Each arc box is a square of side Radius*2. Example with DstLeft=0, DstTop=0,
                    ' Width=100, Height=40 and Radius=10: the top line runs from (10,0) to (80,0).
                    ' The top-right arc box sits at (80,0) with size 20 and sweeps from 270 to 360
                    ' degrees, from (90,0) to (100,10).
                    Globals.GdPictureBitmapManager.AddPathLine(pth, DstLeft + Radius, DstTop, DstLeft + Width - (Radius * 2), DstTop)
                    ' A GDI+ path joins consecutive segments of one figure with straight lines.
                    ' Line ends that stop short of the next arc, such as x=80 against the arc
                    ' start at x=90, are therefore bridged. Reordering these calls would bridge
                    ' the wrong points and draw lines across the shape.
                    Globals.GdPictureBitmapManager.AddPathArc(pth, DstLeft + Width - (Radius * 2), DstTop, (Radius * 2), (Radius * 2), 270, 90)

                    Globals.GdPictureBitmapManager.AddPathLine(pth, DstLeft + Width, DstTop + Radius, DstLeft + Width, DstTop + Height - (Radius * 2))
                    ' In the same example the bottom-right arc box is at (80,20) and sweeps 0 to
                    ' 90 degrees, from (100,30) to (90,40).
                    Globals.GdPictureBitmapManager.AddPathArc(pth, DstLeft + Width - (Radius * 2), DstTop + Height - (Radius * 2), (Radius * 2), (Radius * 2), 0, 90)

                    Globals.GdPictureBitmapManager.AddPathLine(pth, DstLeft + Width - (Radius * 2), DstTop + Height, DstLeft + Radius, DstTop + Height)
                    ' In the same example the bottom-left arc box is at (0,20) and sweeps 90 to
                    ' 180 degrees, from (10,40) to (0,30).
                    Globals.GdPictureBitmapManager.AddPathArc(pth, DstLeft, DstTop + Height - (Radius * 2), (Radius * 2), (Radius * 2), 90, 90)


                    Globals.GdPictureBitmapManager.AddPathLine(pth, DstLeft, DstTop + Height - (Radius * 2), DstLeft, DstTop + Radius)
                    ' The last arc ends at (DstLeft + Radius, DstTop), which is where the top line
                    ' began, so the outline comes back to its start.
                    Globals.GdPictureBitmapManager.AddPathArc(pth, DstLeft, DstTop, (Radius * 2), (Radius * 2), 180, 90)

                    ' The results of the path calls and DrawPath are not assigned to m_Stat, so
                    ' the method reports the status of CreatePen1.
                    Globals.GdPictureBitmapManager.DrawPath(g, pen, pth)
                    ' The path exists only within this call and is deleted once it has been drawn.
                    Globals.GdPictureBitmapManager.DeletePath(pth)
                End If
            End If
            Globals.GdPictureBitmapManager.DeletePen(pen)
            Globals.GdPictureBitmapManager.DeleteGraphics(g)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Draws a rotated rectangle.
    ''' </summary>
    ''' <param name="ImageID">GdPicture image ID</param>
    ''' <param name="Angle">Angle in degrees clockwise rotation</param>
    ''' <param name="DstLeft">x-coordinate of the upper-left corner of the rotated rectangle</param>
    ''' <param name="DstTop">y-coordinate of the upper-left corner of the rotated rectangle</param>
    ''' <param name="Width">Width of the rotated rectangle</param>
    ''' <param name="Height">Height of the rotated rectangle</param>
    ''' <param name="PenWidth">Width of the rotated rectangle border</param>
    ''' <param name="PenColor">Color of the rotated rectangle border</param>
    ''' <param name="AntiAlias">True to use high quality rendering, false to use the fastest method</param>
    ''' <returns>OK if successful, otherwise a non-zero error code</returns>
    Public Function DrawRotatedRectangle(ByVal ImageID As Integer, ByVal Angle As Single, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal PenWidth As Integer, ByVal PenColor As Integer, ByVal AntiAlias As Boolean) As GdPictureStatus
        ' The Integer colour is converted with FromArgb, high byte as alpha, before the Color
        ' overload is called.
        Return DrawRotatedRectangle(ImageID, Angle, DstLeft, DstTop, Width, Height, PenWidth, System.Drawing.Color.FromArgb(PenColor), AntiAlias)
    End Function
    ''' <summary>
    ''' Draws a filled rounded rectangle.
    ''' </summary>
    ''' <param name="ImageID">GdPicture image ID</param>
    ''' <param name="DstLeft">x-coordinate of the upper-left corner of the rounded rectangle</param>
    ''' <param name="DstTop">y-coordinate of the upper-left corner of the rounded rectangle</param>
    ''' <param name="Width">Width of the rounded rectangle</param>
    ''' <param name="Height">Height of the rounded rectangle</param>
    ''' <param name="Radius">Radius of the rounded corner in a range from 0 to 90</param>
    ''' <param name="FillColor">Color used to fill the rounded rectangle</param>
    ''' <param name="AntiAlias">True to use high quality rendering, false to use the fastest method</param>
    ''' <returns>OK if successful, otherwise a non-zero error code</returns>
    Public Function DrawFilledRoundedRectangle(ByVal ImageID As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal Radius As Single, ByVal FillColor As System.Drawing.Color, ByVal AntiAlias As Boolean) As GdPictureStatus
        resetStatus()
        Dim b As IntPtr
        Dim g As IntPtr
        Dim pth As IntPtr
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) = True Then

            m_Stat = Globals.GdPictureBitmapManager.GetImageGraphicsContext(ImageID, g, PixelFormat.Undefined, False)
            If m_Stat = GdPictureStatus.OK Then
                Globals.GdPictureBitmapManager.SetSmoothingMode(g, IIf(AntiAlias = True, SmoothingMode.AntiAlias, SmoothingMode.None))
                m_Stat = Globals.GdPictureBitmapManager.CreateSolidFill(FillColor, b)
                If m_Stat = GdPictureStatus.OK Then
                    ' Here Radius is clamped to 0..90 only, not to half the width or height as
                    ' DrawRoundedRectangle does. For example, Width=100 with Radius=90 gives
                    ' corner arc boxes of 180 by 180.
                    If Radius > 90.0F Then Radius = 90.0F
                    If Radius < 0.0F Then Radius = 0.0F

                    ' FillMode.Winding fills any area the path encloses, including places where it
                    ' crosses itself, so overlapping corner arcs stay filled.
                    Globals.GdPictureBitmapManager.CreatePath(FillMode.Winding, pth)
                    Globals.GdPictureBitmapManager.AddPathLine(pth, DstLeft + Radius, DstTop, DstLeft + Width - (Radius * 2), DstTop)
                    Globals.GdPictureBitmapManager.AddPathArc(pth, DstLeft + Width - (Radius * 2), DstTop, (Radius * 2), (Radius * 2), 270, 90)

                    Globals.GdPictureBitmapManager.AddPathLine(pth, DstLeft + Width, DstTop + Radius, DstLeft + Width, DstTop + Height - (Radius * 2))
                    Globals.GdPictureBitmapManager.AddPathArc(pth, DstLeft + Width - (Radius * 2), DstTop + Height - (Radius * 2), (Radius * 2), (Radius * 2), 0, 90)

                    Globals.GdPictureBitmapManager.AddPathLine(pth, DstLeft + Width - (Radius * 2), DstTop + Height, DstLeft + Radius, DstTop + Height)
                    Globals.GdPictureBitmapManager.AddPathArc(pth, DstLeft, DstTop + Height - (Radius * 2), (Radius * 2), (Radius * 2), 90, 90)

                    Globals.GdPictureBitmapManager.AddPathLine(pth, DstLeft, DstTop + Height - (Radius * 2), DstLeft, DstTop + Radius)
                    Globals.GdPictureBitmapManager.AddPathArc(pth, DstLeft, DstTop, (Radius * 2), (Radius * 2), 180, 90)

                    ' The results of the path calls and fillPath are not assigned to m_Stat, so
                    ' the method reports the status of CreateSolidFill.
                    Globals.GdPictureBitmapManager.fillPath(g, b, pth)
                    Globals.GdPictureBitmapManager.DeletePath(pth)
                End If
            End If
            Globals.GdPictureBitmapManager.DeleteBrush(b)
            Globals.GdPictureBitmapManager.DeleteGraphics(g)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Draws a filled rounded rectangle.
    ''' </summary>
    ''' <param name="ImageID">GdPicture image ID</param>
    ''' <param name="DstLeft">x-coordinate of the upper-left corner of the rounded rectangle</param>
    ''' <param name="DstTop">y-coordinate of the upper-left corner of the rounded rectangle</param>
    ''' <param name="Width">Width of the rounded rectangle</param>
    ''' <param name="Height">Height of the rounded rectangle</param>
    ''' <param name="Radius">Radius of the rounded corner in a range from 0 to 90</param>
    ''' <param name="FillColor">Color used to fill the rounded rectangle</param>
    ''' <param name="AntiAlias">True to use high quality rendering, false to use the fastest method</param>
    ''' <returns>OK if successful, otherwise a non-zero error code</returns>
    Public Function DrawFilledRoundedRectangle(ByVal ImageID As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal Radius As Single, ByVal FillColor As Integer, ByVal AntiAlias As Boolean) As GdPictureStatus
        ' The Integer colour is converted with FromArgb, so its high byte sets the opacity of the
        ' fill.
        Return DrawFilledRoundedRectangle(ImageID, DstLeft, DstTop, Width, Height, Radius, System.Drawing.Color.FromArgb(FillColor), AntiAlias)
    End Function
    ''' <summary>
    ''' Draws a rectangle.
    ''' </summary>
    ''' <param name="ImageID">GdPicture image ID</param>
    ''' <param name="DstLeft">x-coordinate of the upper-left corner of the rectangle</param>
    ''' <param name="DstTop">y-coordinate of the upper-left corner of the rectangle</param>
    ''' <param name="Width">Width of the rectangle</param>
    ''' <param name="Height">Height of the rectangle</param>
    ''' <param name="PenWidth">Width of the rectangle border</param>
    ''' <param name="PenColor">Color of the rectangle border</param>
    ''' <param name="AntiAlias">True to use high quality rendering, false to use the fastest method</param>
    ''' <returns>OK if successful, otherwise a non-zero error code</returns>
    Public Function DrawRectangle(ByVal ImageID As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal PenWidth As Integer, ByVal PenColor As System.Drawing.Color, ByVal AntiAlias As Boolean) As GdPictureStatus
        resetStatus()

        Dim g As IntPtr
        Dim pen As IntPtr
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) = True Then

            m_Stat = Globals.GdPictureBitmapManager.GetImageGraphicsContext(ImageID, g, PixelFormat.Undefined, False)
            If m_Stat = GdPictureStatus.OK Then
                Globals.GdPictureBitmapManager.SetSmoothingMode(g, IIf(AntiAlias = True, SmoothingMode.AntiAlias, SmoothingMode.None))
                m_Stat = Globals.GdPictureBitmapManager.CreatePen1(PenColor, PenWidth, GraphicsUnit.Pixel, pen)
                If m_Stat = GdPictureStatus.OK Then
                    m_Stat = Globals.GdPictureBitmapManager.DrawRectangleI(g, pen, DstLeft, DstTop, Width, Height)
                End If
            End If
            Globals.GdPictureBitmapManager.DeletePen(pen)
            Globals.GdPictureBitmapManager.DeleteGraphics(g)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Draws a rectangle.
    ''' </summary>
    ''' <param name="ImageID">GdPicture image ID</param>
    ''' <param name="DstLeft">x-coordinate of the upper-left corner of the rectangle</param>
    ''' <param name="DstTop">y-coordinate of the upper-left corner of the rectangle</param>
    ''' <param name="Width">Width of the rectangle</param>
    ''' <param name="Height">Height of the rectangle</param>
    ''' <param name="PenWidth">Width of the rectangle border</param>
    ''' <param name="PenColor">Color of the rectangle border</param>
    ''' <param name="AntiAlias">True to use high quality rendering, false to use the fastest method</param>
    ''' <returns>OK if successful, otherwise a non-zero error code</returns>
    Public Function DrawRectangle(ByVal ImageID As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal PenWidth As Integer, ByVal PenColor As Integer, ByVal AntiAlias As Boolean) As GdPictureStatus
        ' The Integer colour is converted with FromArgb, so its high byte sets the opacity of the
        ' border.
        Return DrawRectangle(ImageID, DstLeft, DstTop, Width, Height, PenWidth, System.Drawing.Color.FromArgb(PenColor), AntiAlias)
    End Function
    ''' <summary>
    ''' Draws a pie shape.
    ''' </summary>
    ''' <param name="ImageID">GdPicture image ID</param>
    ''' <param name="DstLeft">x-coordinate of the upper-left corner of the pie shape main rectangle bounds.</param>
    ''' <param name="DstTop">y-coordinate of the upper-left corner of the pie shape main rectangle bounds.</param>
    ''' <param name="Width">Width of the pie shape main rectangle bounds.</param>
    ''' <param name="Height">Height of the pie shape main rectangle bounds.</param>
    ''' <param name="StartAngle">Start angle of the pie shape in degrees.</param>
    ''' <param name="SweepAngle">Sweep angle of the pie shape in degrees.</param>
    ''' <param name="PenWidth">Width of the pie shape border</param>
    ''' <param name="PenColor">Color of the pie shape border</param>
    ''' <param name="AntiAlias">True to use high quality rendering, false to use the fastest method</param>
    ''' <returns>OK if successful, otherwise a non-zero error code</returns>
    Public Function DrawPie(ByVal ImageID As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal StartAngle As Single, ByVal SweepAngle As Single, ByVal PenWidth As Integer, ByVal PenColor As System.Drawing.Color, ByVal AntiAlias As Boolean) As GdPictureStatus
        resetStatus()

        Dim g As IntPtr
        Dim pen As IntPtr
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) = True Then

            m_Stat = Globals.GdPictureBitmapManager.GetImageGraphicsContext(ImageID, g, PixelFormat.Undefined, False)
            If m_Stat = GdPictureStatus.OK Then
                Globals.GdPictureBitmapManager.SetSmoothingMode(g, IIf(AntiAlias = True, SmoothingMode.AntiAlias, SmoothingMode.None))
                m_Stat = Globals.GdPictureBitmapManager.CreatePen1(PenColor, PenWidth, GraphicsUnit.Pixel, pen)
                If m_Stat = GdPictureStatus.OK Then
                    ' The angles are in degrees. In GDI+ they are measured clockwise from the
                    ' x-axis, and a negative SweepAngle sweeps the other way.
                    m_Stat = Globals.GdPictureBitmapManager.DrawPie(g, pen, DstLeft, DstTop, Width, Height, StartAngle, SweepAngle)
                End If
            End If
            Globals.GdPictureBitmapManager.DeletePen(pen)
            Globals.GdPictureBitmapManager.DeleteGraphics(g)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Draws a pie shape.
    ''' </summary>
    ''' <param name="ImageID">GdPicture image ID</param>
    ''' <param name="DstLeft">x-coordinate of the upper-left corner of the pie shape main rectangle bounds.</param>
    ''' <param name="DstTop">y-coordinate of the upper-left corner of the pie shape main rectangle bounds.</param>
    ''' <param name="Width">Width of the pie shape main rectangle bounds.</param>
    ''' <param name="Height">Height of the pie shape main rectangle bounds.</param>
    ''' <param name="StartAngle">Start angle of the pie shape in degrees.</param>
    ''' <param name="SweepAngle">Sweep angle of the pie shape in degrees.</param>
    ''' <param name="PenWidth">Width of the pie shape border</param>
    ''' <param name="PenColor">Color of the pie shape border</param>
    ''' <param name="AntiAlias">True to use high quality rendering, false to use the fastest method</param>
    ''' <returns>OK if successful, otherwise a non-zero error code</returns>
    Public Function DrawPie(ByVal ImageID As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal StartAngle As Single, ByVal SweepAngle As Single, ByVal PenWidth As Integer, ByVal PenColor As Integer, ByVal AntiAlias As Boolean) As GdPictureStatus
        ' The Integer colour is converted with FromArgb, so its high byte sets the opacity of the
        ' pie outline.
        Return DrawPie(ImageID, DstLeft, DstTop, Width, Height, StartAngle, SweepAngle, PenWidth, System.Drawing.Color.FromArgb(PenColor), AntiAlias)
    End Function
    ''' <summary>
    ''' Draws a filled pie shape.
    ''' </summary>
    ''' <param name="ImageID">GdPicture image ID</param>
    ''' <param name="DstLeft">x-coordinate of the upper-left corner of the pie shape main rectangle bounds.</param>
    ''' <param name="DstTop">y-coordinate of the upper-left corner of the pie shape main rectangle bounds.</param>
    ''' <param name="Width">Width of the pie shape main rectangle bounds.</param>
    ''' <param name="Height">Height of the pie shape main rectangle bounds.</param>
    ''' <param name="StartAngle">Start angle of the pie shape in degrees.</param>
    ''' <param name="SweepAngle">Sweep angle of the pie shape in degrees.</param>
    ''' <param name="FillColor">Color used to fill the pie shape</param>
    ''' <param name="AntiAlias">True to use high quality rendering, false to use the fastest method</param>
    ''' <returns>OK if successful, otherwise a non-zero error code</returns>
    Public Function DrawFilledPie(ByVal ImageID As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal StartAngle As Single, ByVal SweepAngle As Single, ByVal FillColor As System.Drawing.Color, ByVal AntiAlias As Boolean) As GdPictureStatus
        resetStatus()
        Dim b As IntPtr
        Dim g As IntPtr

        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) = True Then

            m_Stat = Globals.GdPictureBitmapManager.GetImageGraphicsContext(ImageID, g, PixelFormat.Undefined, False)
            If m_Stat = GdPictureStatus.OK Then
                Globals.GdPictureBitmapManager.SetSmoothingMode(g, IIf(AntiAlias = True, SmoothingMode.AntiAlias, SmoothingMode.None))
                m_Stat = Globals.GdPictureBitmapManager.CreateSolidFill(FillColor, b)
                If m_Stat = GdPictureStatus.OK Then
                    ' The start and sweep angles follow the same convention as DrawPie: degrees,
                    ' clockwise from the x-axis.
                    m_Stat = Globals.GdPictureBitmapManager.DrawFillPie(g, b, DstLeft, DstTop, Width, Height, StartAngle, SweepAngle)
                End If
            End If
            Globals.GdPictureBitmapManager.DeleteBrush(b)
            Globals.GdPictureBitmapManager.DeleteGraphics(g)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Draws a filled pie shape.
    ''' </summary>
    ''' <param name="ImageID">GdPicture image ID</param>
    ''' <param name="DstLeft">x-coordinate of the upper-left corner of the pie shape main rectangle bounds.</param>
    ''' <param name="DstTop">y-coordinate of the upper-left corner of the pie shape main rectangle bounds.</param>
    ''' <param name="Width">Width of the pie shape main rectangle bounds.</param>
    ''' <param name="Height">Height of the pie shape main rectangle bounds.</param>
    ''' <param name="StartAngle">Start angle of the pie shape in degrees.</param>
    ''' <param name="SweepAngle">Sweep angle of the pie shape in degrees.</param>
    ''' <param name="FillColor">Color used to fill the pie shape</param>
    ''' <param name="AntiAlias">True to use high quality rendering, false to use the fastest method</param>
    ''' <returns>OK if successful, otherwise a non-zero error code</returns>
    Public Function DrawFilledPie(ByVal ImageID As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal StartAngle As Single, ByVal SweepAngle As Single, ByVal FillColor As Integer, ByVal AntiAlias As Boolean) As GdPictureStatus
        ' The Integer colour is converted with FromArgb, so its high byte sets the opacity of the
        ' filled pie.
        Return DrawFilledPie(ImageID, DstLeft, DstTop, Width, Height, StartAngle, SweepAngle, System.Drawing.Color.FromArgb(FillColor), AntiAlias)
    End Function

End Class
