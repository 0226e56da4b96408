Option Strict Off
Option Explicit On

Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Drawing


Partial Public Class GdPictureImaging

    ''' <param name="ImageID">ImageID of the image to draw onto.</param>
    ''' <param name="DstLeft">Specifies the X coordinate of the center of the circle.</param>
    ''' <param name="DstTop">Specifies the Y coordinate of the center of the circle.</param>
    ''' <param name="Diameter">Specifies the diameter of the circle.</param>
    ''' <param name="FillColor">Specifies the color to fill the circle with.</param>
    ''' <param name="AntiAlias">Smooth circle.</param>
    ''' <returns>TorreZoStatus</returns>    
    Public Function DrawFilledCircle(ImageID As Integer, DstLeft As Integer, DstTop As Integer, _
                           Diameter As Integer, _
                           FillColor As Color, AntiAlias As Boolean) As TorreZoStatus

        Dim Graphics As IntPtr
        Dim br As IntPtr

        ' An ImageID of zero is refused with GenericError before any graphics context is opened.
        ' Only ImageID is tested; ImageTexture goes straight to CreateTexture.
        If Not (ImageID = 0) Then
            m_Stat = GetImageGraphicsContext(ImageID, Graphics, PixelFormat.Undefined, False)
            If m_Stat = TorreZoStatus.OK Then
                ' IIf returns Object and evaluates both branches, which is harmless here since
                ' both are constants. CInt turns the chosen SmoothingMode back into an Integer.
                SetSmoothingMode(Graphics, CInt(IIf(AntiAlias, SmoothingMode.AntiAlias, SmoothingMode.None)))
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = CreateSolidFill(FillColor, br)
                    If m_Stat = TorreZoStatus.OK Then
                        ' The circle is given by its center, so the center is turned into the
                        ' top-left corner of a Diameter by Diameter box. Diameter / 2 is a Double
                        ' and Int rounds it down. A center of 100 with Diameter 7 gives a box from
                        ' 97 to 104, whose middle is 100.5.
                        m_Stat = FillEllipseI(Graphics, br, DstLeft - Int(Diameter / 2), DstTop - Int(Diameter / 2), Diameter, Diameter)
                    End If
                    ' The brush is released before the graphics context that drew with it.
                    DeleteBrush(br)
                End If
                DeleteGraphics(Graphics)
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        Return m_Stat
    End Function


    ''' <param name="ImageID">ImageID of the image to draw onto.</param>
    ''' <param name="ImageTexture">ImageID of the image to use as a texture.</param>
    ''' <param name="DstLeft">Specifies the X coordinate of the center of the circle.</param>
    ''' <param name="DstTop">Specifies the Y coordinate of the center of the circle.</param>
    ''' <param name="Diameter">Specifies the diameter of the circle.</param>
    ''' <param name="AntiAlias">Smooth circle.</param>
    ''' <returns>TorreZoStatus</returns>
    Public Function DrawFilledCircleTextureFromTorreZoImage(ImageID As Integer, ImageTexture As Integer, DstLeft As Integer, _
                           DstTop As Integer, Diameter As Integer, AntiAlias As Boolean) As TorreZoStatus

        Dim Graphics As IntPtr
        Dim br As IntPtr

        If Not (ImageID = 0) Then
            m_Stat = GetImageGraphicsContext(ImageID, Graphics, PixelFormat.Undefined, False)
            If m_Stat = TorreZoStatus.OK Then
                SetSmoothingMode(Graphics, CInt(IIf(AntiAlias, SmoothingMode.AntiAlias, SmoothingMode.None)))
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = CreateTexture(ImageTexture, 0, br)
                    If m_Stat = TorreZoStatus.OK Then
                        ' This uses the same center-to-corner conversion as DrawFilledCircle,
                        ' including the rounding down for odd diameters.
                        m_Stat = FillEllipseI(Graphics, br, DstLeft - Int(Diameter / 2), DstTop - Int(Diameter / 2), Diameter, Diameter)
                    End If
                    DeleteBrush(br)
                End If
                DeleteGraphics(Graphics)
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        Return m_Stat
    End Function

    ''' <param name="ImageID">ImageID of the image to draw onto.</param>
    ''' <param name="TextureFilePath">file path of the image file to use as a texture.</param>
    ''' <param name="DstLeft">Specifies the X coordinate of the center of the circle.</param>
    ''' <param name="DstTop">Specifies the Y coordinate of the center of the circle.</param>
    ''' <param name="Diameter">Specifies the diameter of the circle.</param>
    ''' <param name="AntiAlias">Smooth circle.</param>
    ''' <returns>TorreZoStatus</returns>
    Public Function DrawFilledCircleTextureFromFile(ImageID As Integer, TextureFilePath As String, DstLeft As Integer, DstTop As Integer, _
                         Diameter As Integer, AntiAlias As Boolean) As TorreZoStatus

        Dim lTexture As Integer

        ' The texture file is loaded as a temporary image, used for one draw, and then disposed no
        ' matter what the draw returned. If loading fails, its status is returned and nothing is
        ' drawn.
        m_Stat = LoadFromFile(lTexture, TextureFilePath, False, False, True, Nothing, False, True)
        If m_Stat = TorreZoStatus.OK Then
            m_Stat = DrawFilledCircleTextureFromTorreZoImage(ImageID, lTexture, DstLeft, DstTop, Diameter, AntiAlias)
            DisposeImage(lTexture)
        End If

        Return m_Stat
    End Function


    ''' <param name="ImageID">ImageID of the image to draw onto.</param>
    ''' <param name="arPoints">Specifies an array for the points that define the polygon to be filled.</param>
    ''' <param name="FillColor">Color to fill the polygon with.</param>
    ''' <param name="FillMD">Color to fill mode, can be alternate or winding.</param>
    ''' <param name="AntiAlias">Antialiasing style used.</param>
    ''' <returns>TorreZoStatus</returns>    
    Public Function DrawFilledPolygon(ImageID As Integer, arPoints() As Point, FillColor As Color, FillMD As FillMode, AntiAlias As Boolean) As TorreZoStatus
        Dim br As IntPtr
        Dim Graphics As IntPtr
        Dim i As Integer, j As Integer
        If Not (ImageID = 0) Then
            Dim iSize As Integer
            Dim aP As Point()
            ' arPoints must not be Nothing and must hold at least one point. An empty array makes
            ' aP empty, and reading aP(0) for the fill then raises IndexOutOfRangeException.
            iSize = arPoints.Length
            ' aP is a zero-based copy with iSize elements. aP(0) and iSize are passed together so
            ' that the fill covers all iSize points starting from the first one.
            ReDim aP(iSize - 1)
            j = 0
            For i = LBound(arPoints) To UBound(arPoints)
                aP(j).X = arPoints(i).X
                aP(j).Y = arPoints(i).Y
                j += 1
            Next
            m_Stat = GetImageGraphicsContext(ImageID, Graphics, PixelFormat.Undefined, False)
            If m_Stat = TorreZoStatus.OK Then
                SetSmoothingMode(Graphics, CInt(IIf(AntiAlias, SmoothingMode.AntiAlias, SmoothingMode.None)))
                m_Stat = CreateSolidFill(FillColor, br)
                If m_Stat = TorreZoStatus.OK Then
                    ' Under FillMD, Alternate leaves areas that the outline crosses an even number
                    ' of times unfilled, while Winding fills by winding number. The two modes
                    ' differ only for self-intersecting polygons.
                    m_Stat = FillPolygonI(Graphics, br, aP(0), iSize, FillMD)
                    DeleteBrush(br)
                End If
                DeleteGraphics(Graphics)
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <param name="ImageID">ImageID of the image to draw onto.</param>
    ''' <param name="TextureFilePath">file path of the image file to use as a texture.</param>
    ''' <param name="arPoints">Specifies an array for the points that define the polygon to be filled.</param>
    ''' <param name="FillMD">Color to fill mode, can be alternate or winding.</param>
    ''' <param name="AntiAlias">Antialiasing style used.</param>
    ''' <returns>TorreZoStatus</returns>
    Public Function DrawFilledPolygonTextureFromFile(ImageID As Integer, TextureFilePath As String, arPoints() As Point, FillMD As FillMode, AntiAlias As Boolean) As TorreZoStatus
        Dim lTexture As Integer

        ' The temporary texture image is disposed after the draw, whatever status the draw
        ' returned. If loading fails, nothing is drawn.
        m_Stat = LoadFromFile(lTexture, TextureFilePath, False, False, True, Nothing, False, True)
        If m_Stat = TorreZoStatus.OK Then
            m_Stat = DrawFilledPolygonTextureFromTorreZoImage(ImageID, lTexture, arPoints, FillMD, AntiAlias)
            DisposeImage(lTexture)
        End If
        Return m_Stat
    End Function


    ''' <param name="ImageID">ImageID of the image to draw onto.</param>
    ''' <param name="ImageTexture">ImageID of the image to use as a texture.</param>
    ''' <param name="arPoints">Specifies an array for the points that define the polygon to be filled.</param>
    ''' <param name="FillMD">Color to fill mode, can be alternate or winding.</param>
    ''' <param name="AntiAlias">Antialiasing style used.</param>
    ''' <returns>TorreZoStatus</returns>
    Public Function DrawFilledPolygonTextureFromTorreZoImage(ImageID As Integer, ImageTexture As Integer, arPoints() As Point, FillMD As FillMode, AntiAlias As Boolean) As TorreZoStatus
        Dim br As IntPtr
        Dim Graphics As IntPtr
        Dim i As Integer, j As Integer
        If Not (ImageID = 0) Then
            Dim iSize As Integer
            Dim aP As Point()
            ' arPoints needs at least one point here as well, because aP(0) is read for the fill.
            iSize = arPoints.Length
            ReDim aP(iSize - 1)
            j = 0
            For i = LBound(arPoints) To UBound(arPoints)
                aP(j).X = arPoints(i).X
                aP(j).Y = arPoints(i).Y
                j += 1
            Next
            m_Stat = GetImageGraphicsContext(ImageID, Graphics, PixelFormat.Undefined, False)
            If m_Stat = TorreZoStatus.OK Then
                SetSmoothingMode(Graphics, CInt(IIf(AntiAlias, SmoothingMode.AntiAlias, SmoothingMode.None)))
                m_Stat = CreateTexture(ImageTexture, 0, br)
                If m_Stat = TorreZoStatus.OK Then
                    ' FillMD affects only self-intersecting polygons, in the same way as in
                    ' DrawFilledPolygon.
                    m_Stat = FillPolygonI(Graphics, br, aP(0), iSize, FillMD)
                    DeleteBrush(br)
                End If
                DeleteGraphics(Graphics)
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <param name="ImageID">ImageID of the image to draw onto.</param>
    ''' <param name="DstLeft">The destination X coordinate.</param>
    ''' <param name="DstTop">The destination Y coordinate.</param>
    ''' <param name="Width">Specifies the width of the ellipse.</param>
    ''' <param name="Height">Specifies the height of the ellipse.</param>
    ''' <param name="FillColor">Specifies the color to fill the ellipse with.</param>
    ''' <param name="AntiAlias">Smooth ellipse.</param>
    ''' <returns>TorreZoStatus</returns>
    Public Function DrawFilledEllipse(ImageID As Integer, DstLeft As Integer, DstTop As Integer, _
                            Width As Integer, Height As Integer, _
                            FillColor As Color, AntiAlias As Boolean) As TorreZoStatus
        Dim Graphics As IntPtr
        Dim br As IntPtr

        If Not (ImageID = 0) Then
            m_Stat = GetImageGraphicsContext(ImageID, Graphics, PixelFormat.Undefined, False)
            If m_Stat = TorreZoStatus.OK Then
                SetSmoothingMode(Graphics, CInt(IIf(AntiAlias, SmoothingMode.AntiAlias, SmoothingMode.None)))
                m_Stat = CreateSolidFill(FillColor, br)
                If m_Stat = TorreZoStatus.OK Then
                    ' Unlike the circle methods, DstLeft and DstTop here are the top-left corner
                    ' of the bounding box, not the center.
                    m_Stat = FillEllipseI(Graphics, br, DstLeft, DstTop, Width, Height)
                End If
                DeleteBrush(br)
                DeleteGraphics(Graphics)
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        Return m_Stat
    End Function

    ''' <param name="ImageID">ImageID of the image to draw onto.</param>
    ''' <param name="DstLeft">The destination X coordinate.</param>
    ''' <param name="DstTop">The destination Y coordinate.</param>
    ''' <param name="Width">Specifies the width of the rectangle.</param>
    ''' <param name="Height">Specifies the height of the rectangle.</param>
    ''' <param name="FillColor">Specifies the color to fill the rectangle with.</param>
    ''' <param name="AntiAlias">Smooth rectangle.</param>
    ''' <returns>TorreZoStatus</returns>       
    Public Function DrawFilledRectangle(ImageID As Integer, DstLeft As Integer, DstTop As Integer, _
                            Width As Integer, Height As Integer, _
                            FillColor As Color, AntiAlias As Boolean) As TorreZoStatus
        Dim rect As RECTF
        Dim br As IntPtr
        Dim Graphics As IntPtr

        If Not (ImageID = 0) Then
            rect.LeftRect = DstLeft
            rect.Top = DstTop
            ' RightRect and Bottom are given Width and Height rather than right and bottom
            ' coordinates.
            rect.RightRect = Width
            rect.Bottom = Height
            m_Stat = GetImageGraphicsContext(ImageID, Graphics, PixelFormat.Undefined, False)
            If m_Stat = TorreZoStatus.OK Then
                SetSmoothingMode(Graphics, CInt(IIf(AntiAlias, SmoothingMode.AntiAlias, SmoothingMode.None)))
                m_Stat = CreateSolidFill(FillColor, br)
                If m_Stat = TorreZoStatus.OK Then
                    ' Exactly one rectangle is filled, which is why the count is 1.
                    m_Stat = FillRectangles(Graphics, br, rect, 1)
                    DeleteBrush(br)
                End If
                DeleteGraphics(Graphics)
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        Return m_Stat
    End Function


    ''' <param name="ImageID">ImageID of the image to draw onto.</param>
    ''' <param name="arPoints">Specifies an array for the points that define the curve.</param>
    ''' <param name="PenWidth">Specifies the line width.</param>
    ''' <param name="StartColor">Specifies the start color for the gradient.</param>
    ''' <param name="EndColor">Specifies the end color for the gradient.</param>
    ''' <param name="AntiAlias">Smooth rectangle.</param>
    ''' <returns>TorreZoStatus</returns>           
    Public Function DrawGradientCurve(ImageID As Integer, arPoints() As Point, PenWidth As Integer, StartColor As Color, EndColor As Color, AntiAlias As Boolean) As TorreZoStatus
        Dim Graphics As IntPtr
        Dim lpen As IntPtr
        Dim br As IntPtr
        Dim iSize As Integer
        Dim i, iTotal As Integer
        Dim APO() As Point
        Dim pSrc As Point
        Dim pDst As Point

        If Not (ImageID = 0) Then
            ' The gradient axis runs straight from the first point to the last point, not along
            ' the curve, while the curve itself passes through every point. An empty arPoints
            ' throws here, before any context is opened.
            pSrc.X = arPoints(LBound(arPoints)).X
            pSrc.Y = arPoints(LBound(arPoints)).Y
            pDst.X = arPoints(UBound(arPoints)).X
            pDst.Y = arPoints(UBound(arPoints)).Y
            ' iTotal is the point count. APO is the zero-based copy that is passed as APO(0)
            ' together with that count.
            iTotal = UBound(arPoints) - LBound(arPoints) + 1

            iSize = 0
            ReDim APO(iTotal - 1)
            For i = LBound(arPoints) To UBound(arPoints)
                APO(iSize).X = arPoints(i).X
                APO(iSize).Y = arPoints(i).Y
                iSize = iSize + 1
            Next
            m_Stat = GetImageGraphicsContext(ImageID, Graphics, PixelFormat.Undefined, False)
            If m_Stat = TorreZoStatus.OK Then
                SetSmoothingMode(Graphics, CInt(IIf(AntiAlias, SmoothingMode.AntiAlias, SmoothingMode.None)))
                ' The brush is created before the pen because the pen is built from it. The pen is
                ' therefore released first, then the brush, then the graphics context.
                m_Stat = CreateLineBrushI(pSrc, pDst, StartColor, EndColor, 0, br)
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = CreatePen2(br, PenWidth, 2, lpen)
                    If m_Stat = TorreZoStatus.OK Then
                        m_Stat = DrawCurveI(Graphics, lpen, APO(0), iTotal)
                        DeletePen(lpen)
                    End If
                    DeleteBrush(br)
                End If
                DeleteGraphics(Graphics)
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        Return m_Stat
    End Function

    ''' <param name="ImageID">ImageID of the image to draw onto.</param>
    ''' <param name="SrcLeft">Specifies the X coordinate of the start point of the line.</param>
    ''' <param name="SrcTop">Specifies the Y coordinate of the start point of the line.</param>
    ''' <param name="DstLeft">Specifies the X coordinate of the end point of the line.</param>
    ''' <param name="DstTop">Specifies the Y coordinate of the end point of the line.</param>
    ''' <param name="PenWidth">Specifies the pen width.</param>
    ''' <param name="StartColor">Specifies the start color for the gradient.</param>
    ''' <param name="EndColor">Specifies the end color for the gradient.</param>
    ''' <param name="AntiAlias">Smooth rectangle.</param>
    ''' <returns>TorreZoStatus</returns>               
    Public Function DrawGradientLine(ImageID As Integer, SrcLeft As Integer, SrcTop As Integer, DstLeft As Integer, DstTop As Integer, PenWidth As Integer, StartColor As Color, EndColor As Color, AntiAlias As Boolean) As TorreZoStatus
        Dim br As IntPtr
        Dim Graphics As IntPtr
        Dim lpen As IntPtr
        Dim pSRc As Point
        Dim pDst As Point
        pSRc.X = SrcLeft
        pSRc.Y = SrcTop
        pDst.X = DstLeft
        pDst.Y = DstTop
        If Not (ImageID = 0) Then
            m_Stat = GetImageGraphicsContext(ImageID, Graphics, PixelFormat.Undefined, False)
            If m_Stat = TorreZoStatus.OK Then
                SetSmoothingMode(Graphics, CInt(IIf(AntiAlias, SmoothingMode.AntiAlias, SmoothingMode.None)))
                ' The gradient runs between the same two points as the line, so StartColor lands
                ' on the start point and EndColor on the end point.
                m_Stat = CreateLineBrushI(pSRc, pDst, StartColor, EndColor, 0, br)
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = CreatePen2(br, PenWidth, 2, lpen)
                    If m_Stat = TorreZoStatus.OK Then
                        m_Stat = DrawLineI(Graphics, lpen, SrcLeft, SrcTop, DstLeft, DstTop)
                        DeletePen(lpen)
                    End If
                    DeleteBrush(br)
                End If
                DeleteGraphics(Graphics)
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <param name="ImageID">ImageID of the image to draw onto.</param>
    ''' <param name="DstLeft">X coordinate of the top-left corner of the grid.</param>
    ''' <param name="DstTop">Y coordinate of the top-left corner of the grid.</param>
    ''' <param name="Width">Specifies the width of the grid.</param>
    ''' <param name="Height">Specifies the height of the grid.</param>
    ''' <param name="HorizontalStep">Specifies the horizontal step of the grid.</param>
    ''' <param name="VerticalStep">Specifies the vertical step of the grid.</param>
    ''' <param name="PenWidth">Specifies the line width.</param>
    ''' <param name="PenColor">Specifies the line color.</param>
    ''' <returns>TorreZoStatus</returns>
    Public Function DrawGrid(ImageID As Integer, DstLeft As Integer, DstTop As Integer, _
                           Width As Integer, Height As Integer, _
                           HorizontalStep As Integer, VerticalStep As Integer, _
                               PenWidth As Integer, PenColor As Color) As TorreZoStatus

        Dim X As Integer, Y As Integer
        Dim Graphics As IntPtr
        Dim Pen As IntPtr

        ' A step of zero or less would never move X or Y forward and the loops below would not
        ' end, so such a step is replaced by 2 pixels.
        If HorizontalStep <= 0 Then HorizontalStep = 2
        If VerticalStep <= 0 Then VerticalStep = 2

        If Not (ImageID = 0) Then
            m_Stat = GetImageGraphicsContext(ImageID, Graphics, PixelFormat.Undefined, False)
            If m_Stat = TorreZoStatus.OK Then
                ' Unlike the other drawing methods here, DrawGrid never calls SetSmoothingMode, so
                ' the AntiAlias choice does not exist for grids.
                m_Stat = CreatePen1(PenColor, PenWidth, 2, Pen)
                If m_Stat = TorreZoStatus.OK Then
                    X = DstLeft : Y = DstTop
                    ' Vertical lines are drawn at DstLeft, DstLeft + step and so on, while X stays
                    ' within DstLeft + Width. The right edge gets a line only when Width is a
                    ' multiple of the step. With DstLeft 10, Width 20 and step 5, lines fall at
                    ' 10, 15, 20, 25 and 30. With step 6 they fall at 10, 16, 22 and 28. A
                    ' negative Width draws no vertical lines.
                    Do While X <= DstLeft + Width
                        ' The result of each DrawLineI is not stored, so the status DrawGrid
                        ' returns is the status of pen creation.
                        DrawLineI(Graphics, Pen, X, Y, X, Y + Height)
                        X += HorizontalStep
                    Loop

                    X = DstLeft : Y = DstTop
                    ' Horizontal lines follow the same rule from DstTop to DstTop + Height, and
                    ' each one spans Width from DstLeft.
                    Do While Y <= DstTop + Height
                        DrawLineI(Graphics, Pen, X, Y, X + Width, Y)
                        Y += VerticalStep
                    Loop
                    DeletePen(Pen)
                End If
                DeleteGraphics(Graphics)
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        Return m_Stat
    End Function


    ''' <param name="ImageID">ImageID of the image to draw onto.</param>
    ''' <param name="SrcLeft">X coordinate of the start point of the line.</param>
    ''' <param name="SrcTop">Y coordinate of the start point of the line.</param>
    ''' <param name="DstLeft">X coordinate of the end point of the line.</param>
    ''' <param name="DstTop">Y coordinate of the end point of the line.</param>
    ''' <param name="PenWidth">Specifies the line width.</param>
    ''' <param name="PenColor">Specifies the line color.</param>
    ''' <param name="AntiAlias">Use smoothing mode ?</param>
    ''' <returns>TorreZoStatus</returns>      
    Public Function DrawLine(ImageID As Integer, SrcLeft As Integer, SrcTop As Integer, DstLeft As Integer, DstTop As Integer, PenWidth As Integer, PenColor As Color, AntiAlias As Boolean) As TorreZoStatus
        Dim Graphics As IntPtr
        Dim Pen As IntPtr
        If Not (ImageID = 0) Then
            m_Stat = GetImageGraphicsContext(ImageID, Graphics, PixelFormat.Undefined, False)
            If m_Stat = TorreZoStatus.OK Then
                SetSmoothingMode(Graphics, CInt(IIf(AntiAlias, SmoothingMode.AntiAlias, SmoothingMode.None)))
                m_Stat = CreatePen1(PenColor, PenWidth, 2, Pen)
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = DrawLineI(Graphics, Pen, SrcLeft, SrcTop, DstLeft, DstTop)
                    DeletePen(Pen)
                End If
                DeleteGraphics(Graphics)
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <param name="ImageID">ImageID of the image to draw onto.</param>
    ''' <param name="SrcLeft">X coordinate of the start point of the line.</param>
    ''' <param name="SrcTop">Y coordinate of the start point of the line.</param>
    ''' <param name="DstLeft">X coordinate of the end point of the line.</param>
    ''' <param name="DstTop">Y coordinate of the end point of the line.</param>
    ''' <param name="PenWidth">Specifies the line width.</param>
    ''' <param name="PenColor">Specifies the line color.</param>
    ''' <param name="AntiAlias">Use smoothing mode ?</param>
    ''' <returns>TorreZoStatus</returns>      
    Public Function DrawLineArrow(ImageID As Integer, SrcLeft As Integer, SrcTop As Integer, DstLeft As Integer, DstTop As Integer, PenWidth As Integer, PenColor As Color, AntiAlias As Boolean) As TorreZoStatus
        Dim Graphics As IntPtr
        Dim Pen As IntPtr
        If Not (ImageID = 0) Then
            m_Stat = GetImageGraphicsContext(ImageID, Graphics, PixelFormat.Undefined, False)
            If m_Stat = TorreZoStatus.OK Then
                SetSmoothingMode(Graphics, CInt(IIf(AntiAlias, SmoothingMode.AntiAlias, SmoothingMode.None)))
                m_Stat = CreatePen1(PenColor, PenWidth, 2, Pen)
                If m_Stat = TorreZoStatus.OK Then
                    ' The end cap applies only to the end of the line at (DstLeft, DstTop). Its
                    ' result is not checked, so it does not change the returned status.
                    SetPenEndCap(Pen, 20)
                    m_Stat = DrawLineI(Graphics, Pen, SrcLeft, SrcTop, DstLeft, DstTop)
                    DeletePen(Pen)
                End If
                DeleteGraphics(Graphics)
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <param name="ImageID">ImageID of the image to draw onto.</param>
    ''' <param name="DstLeft">The destination X coordinate.</param>
    ''' <param name="DstTop">The destination Y coordinate.</param>
    ''' <param name="Width">Specifies the width of the rectangle.</param>
    ''' <param name="Height">Specifies the height of the rectangle.</param>
    ''' <param name="Radius">Specifies the radius for the corner.</param>
    ''' <param name="PenWidth">Specifies the pen width.</param>
    ''' <param name="PenColor">Specifies the border color.</param>
    ''' <param name="AntiAlias">Smooth rectangle.</param>
    ''' <returns>TorreZoStatus</returns>      
    Public Function DrawRoundedRectangle(ImageID As Integer, DstLeft As Integer, DstTop As Integer, Width As Integer, Height As Integer, _
                          Radius As Single, _
                              PenWidth As Integer, PenColor As Color, AntiAlias As Boolean) As TorreZoStatus

        Dim Graphics As IntPtr
        Dim Path As IntPtr
        Dim lPen As IntPtr

        If Not (ImageID = 0) Then
            m_Stat = GetImageGraphicsContext(ImageID, Graphics, PixelFormat.Undefined, False)
            If m_Stat = TorreZoStatus.OK Then
                SetSmoothingMode(Graphics, CInt(IIf(AntiAlias, SmoothingMode.AntiAlias, SmoothingMode.None)))
                m_Stat = CreatePen1(PenColor, PenWidth, 2, lPen)
                If m_Stat = TorreZoStatus.OK Then
                    ' Radius is clamped to the range 0 to 90 without regard to Width or Height. If
                    ' twice the radius is larger than the shorter side, the corner squares
                    ' overlap.
                    If Radius > 90 Then Radius = 90
                    If Radius < 0 Then Radius = 0
                    CreatePath(FillMode.Winding, Path)
                    ' The outline goes clockwise: top edge, top-right arc, right edge,
                    ' bottom-right arc, bottom edge, bottom-left arc, left edge, then top-left
                    ' arc. Each arc lies in a square of side Radius * 2 in its corner and sweeps
                    ' 90 degrees.
                    AddPathLine(Path, DstLeft + Radius, DstTop, DstLeft + Width - Radius * 2, DstTop)
                    ' For example, DstLeft 10, DstTop 20, Width 100 and Radius 10 put the
                    ' top-right arc in the square from x 90 to 110 and y 20 to 40. It runs from
                    ' its top point at 270 degrees to its right point at 0 degrees.
                    AddPathArc(Path, DstLeft + Width - Radius * 2, DstTop, Radius * 2, Radius * 2, 270, 90)
                    AddPathLine(Path, DstLeft + Width, DstTop + Radius, DstLeft + Width, DstTop + Height - Radius * 2)
                    AddPathArc(Path, DstLeft + Width - Radius * 2, DstTop + Height - Radius * 2, Radius * 2, Radius * 2, 0, 90)
                    AddPathLine(Path, DstLeft + Width - Radius * 2, DstTop + Height, DstLeft + Radius, DstTop + Height)
                    AddPathArc(Path, DstLeft, DstTop + Height - Radius * 2, Radius * 2, Radius * 2, 90, 90)
                    AddPathLine(Path, DstLeft, DstTop + Height - Radius * 2, DstLeft, DstTop + Radius)
                    AddPathArc(Path, DstLeft, DstTop, Radius * 2, Radius * 2, 180, 90)
                    ' DrawPath and the path calls do not write m_Stat, so the returned status
                    ' reflects pen creation only.
                    DrawPath(Graphics, lPen, Path)
                    DeletePath(Path)
                End If
            End If
            DeletePen(lPen)
            DeleteGraphics(Graphics)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        Return m_Stat
    End Function

    ''' <param name="ImageID">ImageID of the image to draw onto.</param>
    ''' <param name="DstLeft">The destination X coordinate.</param>
    ''' <param name="DstTop">The destination Y coordinate.</param>
    ''' <param name="Width">Specifies the width of the rectangle.</param>
    ''' <param name="Height">Specifies the height of the rectangle.</param>
    ''' <param name="Radius">Specifies the radius for the corners.</param>
    ''' <param name="FillColor">Specifies the color used to fill the rectangle.</param>
    ''' <param name="AntiAlias">Smooth rectangle.</param>
    ''' <returns>TorreZoStatus</returns>      
    Public Function DrawFilledRoundedRectangle(ImageID As Integer, DstLeft As Integer, DstTop As Integer, Width As Integer, Height As Integer, _
                          Radius As Single,
                              FillColor As Color, AntiAlias As Boolean) As TorreZoStatus
        Dim Graphics As IntPtr
        Dim Path As IntPtr
        Dim br As IntPtr

        If Not (ImageID = 0) Then
            m_Stat = GetImageGraphicsContext(ImageID, Graphics, PixelFormat.Undefined, False)
            If m_Stat = TorreZoStatus.OK Then
                SetSmoothingMode(Graphics, CInt(IIf(AntiAlias, SmoothingMode.AntiAlias, SmoothingMode.None)))
                m_Stat = CreateSolidFill(FillColor, br)
                If m_Stat = TorreZoStatus.OK Then
                    If Radius > 90 Then Radius = 90
                    If Radius < 0 Then Radius = 0
                    ' The outline matches DrawRoundedRectangle exactly. It is kept the same so
                    ' that the filled and outlined shapes line up for equal arguments.
                    CreatePath(FillMode.Winding, Path)
                    AddPathLine(Path, DstLeft + Radius, DstTop, DstLeft + Width - Radius * 2, DstTop)
                    AddPathArc(Path, DstLeft + Width - Radius * 2, DstTop, Radius * 2, Radius * 2, 270, 90)
                    AddPathLine(Path, DstLeft + Width, DstTop + Radius, DstLeft + Width, DstTop + Height - Radius * 2)
                    AddPathArc(Path, DstLeft + Width - Radius * 2, DstTop + Height - Radius * 2, Radius * 2, Radius * 2, 0, 90)
                    AddPathLine(Path, DstLeft + Width - Radius * 2, DstTop + Height, DstLeft + Radius, DstTop + Height)
                    AddPathArc(Path, DstLeft, DstTop + Height - Radius * 2, Radius * 2, Radius * 2, 90, 90)
                    AddPathLine(Path, DstLeft, DstTop + Height - Radius * 2, DstLeft, DstTop + Radius)
                    AddPathArc(Path, DstLeft, DstTop, Radius * 2, Radius * 2, 180, 90)
                    ' fillPath does not write m_Stat, so the returned status is that of brush
                    ' creation.
                    fillPath(Graphics, br, Path)
                    DeletePath(Path)
                End If
            End If
            DeleteBrush(br)
            DeleteGraphics(Graphics)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        Return m_Stat
    End Function

    ''' <param name="ImageID">ImageID of the image to draw onto.</param>
    ''' <param name="DstLeft">The destination X coordinate.</param>
    ''' <param name="DstTop">The destination Y coordinate.</param>
    ''' <param name="Width">Specifies the width of the rectangle.</param>
    ''' <param name="Height">Specifies the height of the rectangle.</param>
    ''' <param name="PenWidth">Specifies the border width.</param>
    ''' <param name="PenColor">Specifies the border color.</param>
    ''' <param name="AntiAlias">Smooth rectangle.</param>
    ''' <returns>TorreZoStatus</returns>       
    Public Function DrawRectangle(ImageID As Integer, DstLeft As Integer, DstTop As Integer, Width As Integer, Height As Integer, PenWidth As Integer, PenColor As Color, AntiAlias As Boolean) As TorreZoStatus
        Dim Graphics As IntPtr
        Dim Pen As IntPtr
        If Not (ImageID = 0) Then
            m_Stat = GetImageGraphicsContext(ImageID, Graphics, PixelFormat.Undefined, False)
            If m_Stat = TorreZoStatus.OK Then
                SetSmoothingMode(Graphics, CInt(IIf(AntiAlias, SmoothingMode.AntiAlias, SmoothingMode.None)))
                m_Stat = CreatePen1(PenColor, PenWidth, 2, Pen)
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = DrawRectangleI(Graphics, Pen, DstLeft, DstTop, Width, Height)
                End If
            End If
            DeletePen(Pen)
            DeleteGraphics(Graphics)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <param name="ImageID">ImageID of the image to draw onto.</param>
    ''' <param name="DstLeft">The destination X coordinate.</param>
    ''' <param name="DstTop">The destination Y coordinate.</param>
    ''' <param name="Width">Specifies the width of the ellipse that is the basis of Pie,</param>
    ''' <param name="Height">Specifies the height of the ellipse that is the basis of Pie,</param>
    ''' <param name="StartAngle">Specifies the angle between the X-axis of the boundingbox of Pie and the</param>
    ''' <param name="SweepAngle">Specifies the angle between StartAngle and the end of the arc.</param>
    ''' <param name="PenWidth">Specifies the border width.</param>
    ''' <param name="PenColor">Specifies the border color.</param>
    ''' <param name="AntiAlias">Smooth pie.</param>
    ''' <returns>TorreZoStatus</returns>
    Public Function DrawPie(ImageID As Integer, DstLeft As Integer, DstTop As Integer, _
                               Width As Integer, Height As Integer, _
                               StartAngle As Single, SweepAngle As Single, _
                               PenWidth As Integer, PenColor As Color, AntiAlias As Boolean) As TorreZoStatus
        Dim Graphics As IntPtr
        Dim Pen As IntPtr
        If Not (ImageID = 0) Then
            m_Stat = GetImageGraphicsContext(ImageID, Graphics, PixelFormat.Undefined, False)
            If m_Stat = TorreZoStatus.OK Then
                SetSmoothingMode(Graphics, CInt(IIf(AntiAlias, SmoothingMode.AntiAlias, SmoothingMode.None)))
                m_Stat = CreatePen1(PenColor, PenWidth, 2, Pen)
                If m_Stat = TorreZoStatus.OK Then
                    ' The call is qualified with modMain because an unqualified DrawPie inside
                    ' this class would resolve to this method itself.
                    m_Stat = modMain.DrawPie(Graphics, Pen, DstLeft, DstTop, Width, Height, StartAngle, SweepAngle)
                End If
            End If
            DeletePen(Pen)
            DeleteGraphics(Graphics)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        Return m_Stat
    End Function

    ''' <param name="ImageID">ImageID of the image to draw onto.</param>
    ''' <param name="DstLeft">The destination X coordinate.</param>
    ''' <param name="DstTop">The destination Y coordinate.</param>
    ''' <param name="Width">Specifies the width of the ellipse that is the basis of Pie,</param>
    ''' <param name="Height">Specifies the height of the ellipse that is the basis of Pie,</param>
    ''' <param name="StartAngle">Specifies the angle between the X-axis of the boundingbox of Pie and the</param>
    ''' <param name="SweepAngle">Specifies the angle between StartAngle and the end of the arc.</param>
    ''' <param name="FillColor">Specifies the color used to fill the path.</param>
    ''' <param name="AntiAlias">Smooth pie.</param>
    ''' <returns>TorreZoStatus</returns>
    Public Function DrawFilledPie(ImageID As Integer, DstLeft As Integer, DstTop As Integer, Width As Integer, Height As Integer, _
                       StartAngle As Single, SweepAngle As Single,
                           FillColor As Color, AntiAlias As Boolean) As TorreZoStatus
        Dim Graphics As IntPtr
        Dim br As IntPtr
        If Not (ImageID = 0) Then
            m_Stat = GetImageGraphicsContext(ImageID, Graphics, PixelFormat.Undefined, False)
            If m_Stat = TorreZoStatus.OK Then
                SetSmoothingMode(Graphics, CInt(IIf(AntiAlias, SmoothingMode.AntiAlias, SmoothingMode.None)))
                m_Stat = CreateSolidFill(FillColor, br)
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = DrawFillPie(Graphics, br, DstLeft, DstTop, Width, Height, StartAngle, SweepAngle)
                End If
            End If
            DeleteBrush(br)
            DeleteGraphics(Graphics)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <param name="ImageID">ImageID of the image to draw onto.</param>
    ''' <param name="Angle">Angle to rotate the shape. Angle is measured in degrees.</param>
    ''' <param name="DstLeft">The destination X coordinate.</param>
    ''' <param name="DstTop">The destination Y coordinate.</param>
    ''' <param name="Width">Specifies the width of the rectangle.</param>
    ''' <param name="Height">Specifies the height of the rectangle.</param>
    ''' <param name="FillColor">This must be equals to fill back color (otherwise, use rotate frame rectangle)</param>
    ''' <param name="AntiAlias">Smooth rectangle.</param>
    ''' <returns>TorreZoStatus</returns>
    Public Function DrawRotatedFilledRectangle(ImageID As Integer, Angle As Single, DstLeft As Integer, DstTop As Integer,
                                           Width As Integer, Height As Integer, _
                                               FillColor As Color, AntiAlias As Boolean) As TorreZoStatus
        Dim Graphics As IntPtr
        Dim Brush As IntPtr
        Dim pt As PointF
        Dim rect As RECTF
        If Not (ImageID = 0) Then
            ' RightRect and Bottom carry the width and height, not right and bottom coordinates.
            ' LeftRect and Top are filled in only after the corner has been transformed.
            rect.RightRect = Width
            rect.Bottom = Height
            m_Stat = GetImageGraphicsContext(ImageID, Graphics, PixelFormat.Undefined, False)
            If m_Stat = TorreZoStatus.OK Then
                SetSmoothingMode(Graphics, CInt(IIf(AntiAlias, SmoothingMode.AntiAlias, SmoothingMode.None)))
                ' The rotation is appended to the world transform of this context, so it applies
                ' to everything drawn through this Graphics handle.
                m_Stat = RotateWorldTransform(Graphics, Angle, MatrixOrder.Append)
                pt.X = DstLeft
                pt.Y = DstTop
                ' The top-left corner is mapped from world to device space through the rotated
                ' transform. The mapped point then becomes the rectangle's origin, while Width and
                ' Height are used unchanged.
                TransformPoints(Graphics, CoordinateSpace.World, CoordinateSpace.Device, pt, 1)
                rect.LeftRect = pt.X
                rect.Top = pt.Y
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = CreateSolidFill(FillColor, Brush)
                    If m_Stat = TorreZoStatus.OK Then
                        m_Stat = FillRectangles(Graphics, Brush, rect, 1)
                    End If
                End If
                DeleteGraphics(Graphics)
                DeleteBrush(Brush)
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        Return m_Stat
    End Function


    ''' <param name="ImageID">ImageID of the image to draw onto.</param>
    ''' <param name="Angle">Angle to rotate the shape. Angle is measured in degrees.</param>
    ''' <param name="DstLeft">The destination X coordinate.</param>
    ''' <param name="DstTop">The destination Y coordinate.</param>
    ''' <param name="Width">Specifies the width of the rectangle.</param>
    ''' <param name="Height">Specifies the height of the rectangle.</param>
    ''' <param name="PenWidth">Specifies the border width.</param>
    ''' <param name="PenColor">Specifies the border color.</param>
    ''' <param name="AntiAlias">Smooth rectangle.</param>
    ''' <returns>TorreZoStatus</returns>
    Public Function DrawRotatedRectangle(ImageID As Integer, Angle As Single, DstLeft As Integer, DstTop As Integer, Width As Integer, Height As Integer, _
                              PenWidth As Integer, PenColor As Color, AntiAlias As Boolean) As TorreZoStatus

        Dim Graphics As IntPtr
        Dim Pen As IntPtr
        Dim tr As PointF

        If Not (ImageID = 0) Then
            m_Stat = GetImageGraphicsContext(ImageID, Graphics, PixelFormat.Undefined, False)
            If m_Stat = TorreZoStatus.OK Then
                SetSmoothingMode(Graphics, CInt(IIf(AntiAlias, SmoothingMode.AntiAlias, SmoothingMode.None)))
                m_Stat = RotateWorldTransform(Graphics, Angle, MatrixOrder.Append)
                If m_Stat = TorreZoStatus.OK Then
                    tr.X = DstLeft
                    tr.Y = DstTop
                    ' The corner is mapped through the rotated transform before the pen is
                    ' created. The mapped, possibly fractional, point is where the rectangle is
                    ' drawn from.
                    TransformPoints(Graphics, CoordinateSpace.World, CoordinateSpace.Device, tr, 1)

                    m_Stat = CreatePen1(PenColor, PenWidth, 2, Pen)
                    If m_Stat = TorreZoStatus.OK Then
                        m_Stat = DrawRectangleI(Graphics, Pen, tr.X, tr.Y, Width, Height)
                    End If
                End If
            End If
            DeletePen(Pen)
            DeleteGraphics(Graphics)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        Return m_Stat
    End Function


    ''' <param name="ImageID">ImageID of the image to draw onto.</param>
    ''' <param name="TextureFilePath">file path of the image file to use as a texture.</param>
    ''' <param name="SrcLeft">Specifies the X coordinate of the start point of the line.</param>
    ''' <param name="SrcTop">Specifies the Y coordinate of the start point of the line.</param>
    ''' <param name="DstLeft">Specifies the X coordinate of the end point of the line.</param>
    ''' <param name="DstTop">Specifies the Y coordinate of the end point of the line.</param>
    ''' <param name="PenWidth">Specifies the pen width.</param>
    ''' <param name="AntiAlias">Smooth rectangle.</param>
    ''' <returns>TorreZoStatus</returns>         
    Public Function DrawLineTextureFromFile(ImageID As Integer, TextureFilePath As String, SrcLeft As Integer, SrcTop As Integer, DstLeft As Integer, DstTop As Integer, PenWidth As Integer, AntiAlias As Boolean) As TorreZoStatus
        Dim lTexture As Integer

        ' The file texture lives only for this one line. If loading fails, the load status is
        ' returned unchanged.
        m_Stat = LoadFromFile(lTexture, TextureFilePath, False, False, True, Nothing, False, True)
        If m_Stat = TorreZoStatus.OK Then
            m_Stat = DrawLineTextureFromGdPictureImage(ImageID, lTexture, SrcLeft, SrcTop, DstLeft, DstTop, PenWidth, AntiAlias)
            DisposeImage(lTexture)
        End If
        Return m_Stat
    End Function


End Class
