Imports System.IO
Imports System.Runtime.InteropServices
Imports TorsaLio.BarCode.Utility
Imports TorsaLio.BarCode
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Drawing
Partial Public NotInheritable Class GdPictureImaging
    Implements IDisposable

#Region "Variables"

#End Region

#Region "Drawings"
    ''' <summary>
    ''' Draw an arc.
    ''' </summary>
    ''' <param name="ImageID">Destination GdPicture image identifier.</param>
    ''' <param name="DstLeft">Left position of the arc.</param>
    ''' <param name="DstTop">Top position of the arc.</param>
    ''' <param name="Width">The arc width dimension in pixels</param>
    ''' <param name="Height">The arc height dimension in pixels</param>
    ''' <param name="StartAngle">The angle measured in degrees clockwise from the x-axis to the starting point of the arc.</param>
    ''' <param name="SweepAngle">The angle measured in degrees clockwise starting from StartAngle to the end point of the arc.</param>
    ''' <param name="PenWidth">Width of the pen in pixel.</param>
    ''' <param name="PenColor">The color of the pen.</param>
    ''' <param name="AntiAlias">Draw anti-aliased image If True.</param>
    Public Function DrawArc(ByVal ImageID As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal StartAngle As Single, ByVal SweepAngle As Single, ByVal PenWidth As Integer, ByVal PenColor As Color, ByVal AntiAlias As Boolean) As GdPictureStatus
        Dim hGraphics, hPen As IntPtr
        resetStatus()
        ' An unknown ImageID returns InvalidParameter before any graphics context, pen or brush is
        ' created.
        If globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            ' Each call acquires a new graphics context on the image, and that context must be
            ' released with DeleteGraphics.
            m_Stat = globals.GdPictureBitmapManager.GetImageGraphicsContext(ImageID, hGraphics, System.Drawing.Imaging.PixelFormat.Undefined, False)
            ' When acquiring the context fails, nothing has been allocated yet, so returning early
            ' leaks no handle.
            If Not m_Stat = GdPictureStatus.OK Then Return m_Stat
            ' The smoothing mode is set on this call's context only. Since the context is deleted
            ' at the end, the setting does not carry over to later calls.
            Call globals.GdPictureBitmapManager.SetSmoothingMode(hGraphics, IIf(AntiAlias, System.Drawing.Drawing2D.SmoothingMode.AntiAlias, System.Drawing.Drawing2D.SmoothingMode.None))
            m_Stat = globals.GdPictureBitmapManager.CreatePen1(PenColor, PenWidth, 2, hPen)
            If m_Stat = GdPictureStatus.OK Then
                ' The drawing status becomes the result. The results of DeletePen and
                ' DeleteGraphics are discarded, so cleanup never changes what the caller sees.
                m_Stat = globals.GdPictureBitmapManager.DrawArcI(hGraphics, hPen, DstLeft, DstTop, Width, Height, StartAngle, SweepAngle)
                ' The pen is released inside the success branch, so only a pen that was actually
                ' created gets deleted.
                Call globals.GdPictureBitmapManager.DeletePen(hPen)
            End If
            ' The graphics context is released after the pen, on every path past the early return.
            Call globals.GdPictureBitmapManager.DeleteGraphics(hGraphics)
        Else : m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Draw an arc.
    ''' </summary>
    ''' <param name="ImageID">Destination GdPicture image identifier.</param>
    ''' <param name="DstLeft">Left position of the arc.</param>
    ''' <param name="DstTop">Top position of the arc.</param>
    ''' <param name="Width">The arc width dimension in pixels</param>
    ''' <param name="Height">The arc height dimension in pixels</param>
    ''' <param name="StartAngle">The angle measured in degrees clockwise from the x-axis to the starting point of the arc.</param>
    ''' <param name="SweepAngle">The angle measured in degrees clockwise starting from StartAngle to the end point of the arc.</param>
    ''' <param name="PenWidth">Width of the pen in pixel.</param>
    ''' <param name="PenColor">The color of the pen.</param>
    ''' <param name="AntiAlias">Draw anti-aliased image If True.</param>
    Public Function DrawArc(ByVal ImageID As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal StartAngle As Single, ByVal SweepAngle As Single, ByVal PenWidth As Integer, ByVal PenColor As Integer, ByVal AntiAlias As Boolean) As GdPictureStatus
        ' Color.FromArgb reads the Integer as alpha, red, green, blue from the high byte down.
        ' &HFFFF0000 is opaque red. &H00FF0000 has alpha 0, so it draws fully transparent and
        ' leaves no visible mark.
        Return DrawArc(ImageID, DstLeft, DstTop, Width, Height, StartAngle, SweepAngle, PenWidth, Color.FromArgb(PenColor), AntiAlias)
    End Function

    ''' <summary>
    ''' Draws a Bezier curve defined by four points.
    ''' </summary>
    ''' <param name="ImageID">Destination GdPicture image identifier.</param>
    ''' <param name="Left1">The first defining coordinate</param>
    ''' <param name="Top1">The first defining coordinate</param>
    ''' <param name="Left2">The second defining coordinate</param>
    ''' <param name="Top2">The second defining coordinate</param>
    ''' <param name="Left3">The third defining coordinate</param>
    ''' <param name="Top3">The third defining coordinate</param>
    ''' <param name="Left4">The fourth defining coordinate</param>
    ''' <param name="Top4">The fourth defining coordinate</param>
    ''' <param name="PenWidth">Width of the pen in pixel.</param>
    ''' <param name="PenColor">The color of the pen.</param>
    ''' <param name="AntiAlias">Draw anti-aliased image If True.</param>
    Public Function DrawBezier(ByVal ImageID As Integer, ByVal Left1 As Integer, ByVal Top1 As Integer, ByVal Left2 As Integer, ByVal Top2 As Integer, ByVal Left3 As Integer, ByVal Top3 As Integer, ByVal Left4 As Integer, ByVal Top4 As Integer, ByVal PenWidth As Integer, ByVal PenColor As Color, ByVal AntiAlias As Boolean) As GdPictureStatus
        Dim hGraphics, hPen As IntPtr
        resetStatus()
        If globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = globals.GdPictureBitmapManager.GetImageGraphicsContext(ImageID, hGraphics, System.Drawing.Imaging.PixelFormat.Undefined, False)
            If Not m_Stat = GdPictureStatus.OK Then Return m_Stat
            Call globals.GdPictureBitmapManager.SetSmoothingMode(hGraphics, IIf(AntiAlias, System.Drawing.Drawing2D.SmoothingMode.AntiAlias, System.Drawing.Drawing2D.SmoothingMode.None))
            m_Stat = globals.GdPictureBitmapManager.CreatePen1(PenColor, PenWidth, 2, hPen)
            If m_Stat = GdPictureStatus.OK Then
                m_Stat = globals.GdPictureBitmapManager.DrawBezierI(hGraphics, hPen, Left1, Top1, Left2, Top2, Left3, Top3, Left4, Top4)
                Call globals.GdPictureBitmapManager.DeletePen(hPen)
            End If
            Call globals.GdPictureBitmapManager.DeleteGraphics(hGraphics)
        Else : m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Draws a Bezier curve defined by four points.
    ''' </summary>
    ''' <param name="ImageID">Destination GdPicture image identifier.</param>
    ''' <param name="Left1">The first defining coordinate</param>
    ''' <param name="Top1">The first defining coordinate</param>
    ''' <param name="Left2">The second defining coordinate</param>
    ''' <param name="Top2">The second defining coordinate</param>
    ''' <param name="Left3">The third defining coordinate</param>
    ''' <param name="Top3">The third defining coordinate</param>
    ''' <param name="Left4">The fourth defining coordinate</param>
    ''' <param name="Top4">The fourth defining coordinate</param>
    ''' <param name="PenWidth">Width of the pen in pixel.</param>
    ''' <param name="PenColor">The color of the pen.</param>
    ''' <param name="AntiAlias">Draw anti-aliased image If True.</param>
    Public Function DrawBezier(ByVal ImageID As Integer, ByVal Left1 As Integer, ByVal Top1 As Integer, ByVal Left2 As Integer, ByVal Top2 As Integer, ByVal Left3 As Integer, ByVal Top3 As Integer, ByVal Left4 As Integer, ByVal Top4 As Integer, ByVal PenWidth As Integer, ByVal PenColor As Integer, ByVal AntiAlias As Boolean) As GdPictureStatus
        ' The Integer colour is read with alpha in the high byte, so a value without alpha bits
        ' draws transparent.
        Return DrawBezier(ImageID, Left1, Top1, Left2, Top2, Left3, Top3, Left4, Top4, PenWidth, Color.FromArgb(PenColor), AntiAlias)
    End Function

    ''' <summary>
    ''' Draws a circle.
    ''' </summary>
    ''' <param name="ImageID">Destination GdPicture image identifier.</param>
    ''' <param name="DstLeft">Left coordinate of the circle center.</param>
    ''' <param name="DstTop">Top coordinate of the circle center.</param>
    ''' <param name="Diameter">The circle diameter dimension in pixels</param>
    ''' <param name="PenColor">The color of the pen.</param>
    ''' <param name="PenWidth">Width of the pen in pixel.</param>
    ''' <param name="AntiAlias">Draw anti-aliased image If True.</param>
    Public Function DrawCircle(ByVal ImageID As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal Diameter As Integer, ByVal PenColor As Color, ByVal PenWidth As Integer, ByVal AntiAlias As Boolean) As GdPictureStatus
        Dim hGraphics, hPen As IntPtr
        resetStatus()

        If globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = globals.GdPictureBitmapManager.GetImageGraphicsContext(ImageID, hGraphics, System.Drawing.Imaging.PixelFormat.Undefined, False)
            If Not m_Stat = GdPictureStatus.OK Then Return m_Stat
            Call globals.GdPictureBitmapManager.SetSmoothingMode(hGraphics, IIf(AntiAlias, System.Drawing.Drawing2D.SmoothingMode.AntiAlias, System.Drawing.Drawing2D.SmoothingMode.None))
            If m_Stat = GdPictureStatus.OK Then
                m_Stat = globals.GdPictureBitmapManager.CreatePen1(PenColor, PenWidth, 2, hPen)
                If m_Stat = GdPictureStatus.OK Then
                    ' Diameter / 2 is floating division and Int rounds down, so the circle's
                    ' bounding box starts half a diameter up and left of the centre. For example,
                    ' centre (100, 50) with Diameter 9 gives 9 / 2 = 4.5, then 4, so the box spans
                    ' 96..105 by 46..55. The extra pixel of an odd diameter lands on the right and
                    ' bottom.
                    m_Stat = globals.GdPictureBitmapManager.DrawEllipseI(hGraphics, hPen, CInt(DstLeft - Int(Diameter / 2)), CInt(DstTop - Int(Diameter / 2)), Diameter, Diameter)
                    Call globals.GdPictureBitmapManager.DeletePen(hPen)
                End If
            End If
            Call globals.GdPictureBitmapManager.DeleteGraphics(hGraphics)
        Else : m_Stat = GdPictureStatus.InvalidParameter
        End If

        Return m_Stat
    End Function
    ''' <summary>
    ''' Draws a circle.
    ''' </summary>
    ''' <param name="ImageID">Destination GdPicture image identifier.</param>
    ''' <param name="DstLeft">Left coordinate of the circle center.</param>
    ''' <param name="DstTop">Top coordinate of the circle center.</param>
    ''' <param name="Diameter">The circle diameter dimension in pixels</param>
    ''' <param name="PenColor">The color of the pen.</param>
    ''' <param name="PenWidth">Width of the pen in pixel.</param>
    ''' <param name="AntiAlias">Draw anti-aliased image If True.</param>
    Public Function DrawCircle(ByVal ImageID As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal Diameter As Integer, ByVal PenColor As Integer, ByVal PenWidth As Integer, ByVal AntiAlias As Boolean) As GdPictureStatus
        ' The Integer colour is read with alpha in the high byte, so a value without alpha bits
        ' draws transparent.
        Return DrawCircle(ImageID, DstLeft, DstTop, Diameter, Color.FromArgb(PenColor), PenWidth, AntiAlias)
    End Function

    ''' <summary>
    ''' Draws a cardinal spline curve defined by an array of points.
    ''' </summary>
    ''' <param name="ImageID">Destination GdPicture image identifier.</param>
    ''' <param name="arPoints">Array that specifies the points through which the curve passes.</param>
    ''' <param name="PenWidth">Width of the pen in pixel.</param>
    ''' <param name="PenColor">The color of the pen.</param>
    ''' <param name="AntiAlias">Draw anti-aliased image If True.</param>
    Public Function DrawCurve(ByVal ImageID As Integer, ByVal arPoints() As Point, ByVal PenWidth As Integer, ByVal PenColor As Color, ByVal AntiAlias As Boolean) As GdPictureStatus
        Dim hGraphics, hPen As IntPtr
        resetStatus()

        If globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            Dim lCurveLength As Integer
            Dim i, j As Integer
            lCurveLength = arPoints.Length
            ' The copy is sized from arPoints.Length before any handle exists. A Nothing array
            ' throws at .Length, and an empty array gives arPoints2(-1), which is a zero-length
            ' array. A Nothing array throws before a graphics context is acquired. With an empty
            ' array, arPoints2(0) throws after the context and pen exist, and both are released
            ' before the exception is passed on.
            Dim arPoints2(lCurveLength - 1) As Point
            i = 0
            ' .NET arrays start at index 0, so i and j move in step and the copy keeps the
            ' original point order.
            For j = LBound(arPoints) To UBound(arPoints)
                arPoints2(i).X = arPoints(j).X
                arPoints2(i).Y = arPoints(j).Y
                i = i + 1
            Next j

            m_Stat = globals.GdPictureBitmapManager.GetImageGraphicsContext(ImageID, hGraphics, System.Drawing.Imaging.PixelFormat.Undefined, False)
            If Not m_Stat = GdPictureStatus.OK Then Return m_Stat
            Call globals.GdPictureBitmapManager.SetSmoothingMode(hGraphics, IIf(AntiAlias, System.Drawing.Drawing2D.SmoothingMode.AntiAlias, System.Drawing.Drawing2D.SmoothingMode.None))
            m_Stat = globals.GdPictureBitmapManager.CreatePen1(PenColor, PenWidth, 2, hPen)
            If m_Stat = GdPictureStatus.OK Then
                ' arPoints2(0) is passed together with lCurveLength as a start element plus a
                ' count. The count must equal the copied array's length, or the call reads past
                ' the points that were copied.
                Try
                    m_Stat = globals.GdPictureBitmapManager.DrawCurveI(hGraphics, hPen, arPoints2(0), lCurveLength)
                Catch
                    Call globals.GdPictureBitmapManager.DeletePen(hPen)
                    Call globals.GdPictureBitmapManager.DeleteGraphics(hGraphics)
                    Throw
                End Try
                Call globals.GdPictureBitmapManager.DeletePen(hPen)
            End If
            Call globals.GdPictureBitmapManager.DeleteGraphics(hGraphics)
        Else : m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    '''Fills a closed curve defined by the specified points.
    ''' </summary>
    ''' <param name="ImageID">Destination GdPicture image identifier.</param>
    ''' <param name="arPoints">Array that forms the shape of a closed curve.</param>
    ''' <param name="FillColor">Specifies the color of the fill.</param>
    ''' <param name="Tension">Specifies a value greater than or equal to 0.0F that determines the tension of the curve.</param>
    ''' <param name="FillMD">One of the FillMode elements.</param>
    ''' <param name="AntiAlias">Draw anti-aliased image If True.</param>
    Public Function DrawFilledClosedCurve(ByVal ImageID As Integer, ByVal arPoints() As Point, ByVal FillColor As Color, ByVal Tension As Single, ByVal FillMD As FillMode, ByVal AntiAlias As Boolean) As GdPictureStatus
        Dim hGraphics, hBrush As IntPtr
        resetStatus()

        If globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            Dim lCurveLength As Integer
            Dim i, j As Integer
            lCurveLength = arPoints.Length
            ' The copy is sized from arPoints.Length before the context is acquired. A Nothing or
            ' empty array throws here or at arPoints2(0). At arPoints2(0) the context and brush
            ' already exist, and both are released before the exception is passed on.
            Dim arPoints2(lCurveLength - 1) As Point

            i = 0
            For j = LBound(arPoints) To UBound(arPoints)
                arPoints2(i).X = arPoints(j).X
                arPoints2(i).Y = arPoints(j).Y
                i = i + 1
            Next j

            m_Stat = globals.GdPictureBitmapManager.GetImageGraphicsContext(ImageID, hGraphics, System.Drawing.Imaging.PixelFormat.Undefined, False)
            If Not m_Stat = GdPictureStatus.OK Then Return m_Stat
            Call globals.GdPictureBitmapManager.SetSmoothingMode(hGraphics, IIf(AntiAlias, System.Drawing.Drawing2D.SmoothingMode.AntiAlias, System.Drawing.Drawing2D.SmoothingMode.None))
            m_Stat = globals.GdPictureBitmapManager.CreateSolidFill(FillColor, hBrush)
            If m_Stat = GdPictureStatus.OK Then
                ' Tension is passed through unchanged. The documented range is 0 or more. FillMD
                ' decides which areas of a self-intersecting curve count as inside, either
                ' alternate or winding.
                Try
                    m_Stat = globals.GdPictureBitmapManager.FillClosedCurve2I(hGraphics, hBrush, arPoints2(0), lCurveLength, Tension, FillMD)
                Catch
                    Call globals.GdPictureBitmapManager.DeleteBrush(hBrush)
                    Call globals.GdPictureBitmapManager.DeleteGraphics(hGraphics)
                    Throw
                End Try
                Call globals.GdPictureBitmapManager.DeleteBrush(hBrush)
            End If
            Call globals.GdPictureBitmapManager.DeleteGraphics(hGraphics)
        Else : m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    '''Draws a closed curve defined by the specified points.
    ''' </summary>
    ''' <param name="ImageID">Destination GdPicture image identifier.</param>
    ''' <param name="arPoints">Array that forms the shape of a closed curve.</param>
    ''' <param name="PenWidth">Width of the pen in pixel.</param>
    ''' <param name="PenColor">The color of the pen.</param>
    ''' <param name="AntiAlias">Draw anti-aliased image If True.</param>
    Public Function DrawClosedCurve(ByVal ImageID As Integer, ByVal arPoints() As Point, ByVal PenWidth As Integer, ByVal PenColor As Color, ByVal AntiAlias As Boolean) As GdPictureStatus
        Dim hGraphics, hPen As IntPtr
        resetStatus()

        If globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            Dim lCurveLength As Integer
            Dim i, j As Integer
            lCurveLength = arPoints.Length
            Dim arPoints2(lCurveLength - 1) As Point
            i = 0
            For j = LBound(arPoints) To UBound(arPoints)
                arPoints2(i).X = arPoints(j).X
                arPoints2(i).Y = arPoints(j).Y
                i = i + 1
            Next j

            m_Stat = globals.GdPictureBitmapManager.GetImageGraphicsContext(ImageID, hGraphics, System.Drawing.Imaging.PixelFormat.Undefined, False)
            If Not m_Stat = GdPictureStatus.OK Then Return m_Stat
            Call globals.GdPictureBitmapManager.SetSmoothingMode(hGraphics, IIf(AntiAlias, System.Drawing.Drawing2D.SmoothingMode.AntiAlias, System.Drawing.Drawing2D.SmoothingMode.None))
            m_Stat = globals.GdPictureBitmapManager.CreatePen1(PenColor, PenWidth, 2, hPen)
            If m_Stat = GdPictureStatus.OK Then
                ' The closing segment of the curve runs from the last point back to the first, so
                ' the first point is not repeated.
                Try
                    m_Stat = globals.GdPictureBitmapManager.DrawClosedCurveI(hGraphics, hPen, arPoints2(0), lCurveLength)
                Catch
                    Call globals.GdPictureBitmapManager.DeletePen(hPen)
                    Call globals.GdPictureBitmapManager.DeleteGraphics(hGraphics)
                    Throw
                End Try
                Call globals.GdPictureBitmapManager.DeletePen(hPen)
            End If
            Call globals.GdPictureBitmapManager.DeleteGraphics(hGraphics)
        Else : m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Draws a polygon defined by an array of points.
    ''' </summary>
    ''' <param name="ImageID">Destination GdPicture image identifier.</param>
    ''' <param name="arPoints">Array of Point structures.</param>
    ''' <param name="PenWidth">Width of the pen in pixel.</param>
    ''' <param name="PenColor">The color of the pen.</param>
    ''' <param name="AntiAlias">Draw anti-aliased image If True.</param>
    Public Function DrawPolygon(ByVal ImageID As Integer, ByVal arPoints() As Point, ByVal PenWidth As Integer, ByVal PenColor As Color, ByVal AntiAlias As Boolean) As GdPictureStatus
        Dim hGraphics, hPen As IntPtr
        resetStatus()

        If globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            Dim lPolygonLength As Integer
            Dim i, j As Integer
            lPolygonLength = arPoints.Length
            ' The copy is sized from arPoints.Length before the context is acquired. A Nothing
            ' array throws before any handle is created. An empty array throws at arPoints2(0),
            ' after the context and pen exist, and both are released before the exception is
            ' passed on.
            Dim arPoints2(lPolygonLength - 1) As Point

            i = 0
            For j = LBound(arPoints) To UBound(arPoints)
                arPoints2(i).X = arPoints(j).X
                arPoints2(i).Y = arPoints(j).Y
                i = i + 1
            Next j

            m_Stat = globals.GdPictureBitmapManager.GetImageGraphicsContext(ImageID, hGraphics, System.Drawing.Imaging.PixelFormat.Undefined, False)
            If Not m_Stat = GdPictureStatus.OK Then Return m_Stat
            Call globals.GdPictureBitmapManager.SetSmoothingMode(hGraphics, IIf(AntiAlias, System.Drawing.Drawing2D.SmoothingMode.AntiAlias, System.Drawing.Drawing2D.SmoothingMode.None))
            m_Stat = globals.GdPictureBitmapManager.CreatePen1(PenColor, PenWidth, 2, hPen)
            If m_Stat = GdPictureStatus.OK Then
                ' The polygon is closed from the last point back to the first. The caller does not
                ' repeat the first point.
                Try
                    m_Stat = globals.GdPictureBitmapManager.DrawPolygonI(hGraphics, hPen, arPoints2(0), lPolygonLength)
                Catch
                    Call globals.GdPictureBitmapManager.DeletePen(hPen)
                    Call globals.GdPictureBitmapManager.DeleteGraphics(hGraphics)
                    Throw
                End Try
                Call globals.GdPictureBitmapManager.DeletePen(hPen)
            End If
            Call globals.GdPictureBitmapManager.DeleteGraphics(hGraphics)
        Else : m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Draws an ellipse.
    ''' </summary>
    ''' <param name="ImageID">Destination GdPicture image identifier.</param>
    ''' <param name="DstLeft">Left coordinate of the bounding rectangle that defines the ellipse.</param>
    ''' <param name="DstTop">Top coordinate of the bounding rectangle that defines the ellipse.</param>
    ''' <param name="Width">Width, in pixels, of the bounding rectangle that defines the ellipse.</param>
    ''' <param name="Height">Height, in pixels, of the bounding rectangle that defines the ellipse.</param>
    ''' <param name="PenWidth">Width of the pen in pixel.</param>
    ''' <param name="PenColor">The color of the pen.</param>
    ''' <param name="AntiAlias">Draw anti-aliased image If True.</param>
    Public Function DrawEllipse(ByVal ImageID As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal PenColor As Color, ByVal PenWidth As Integer, ByVal AntiAlias As Boolean) As GdPictureStatus
        Dim hGraphics, hPen As IntPtr
        resetStatus()

        If globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = globals.GdPictureBitmapManager.GetImageGraphicsContext(ImageID, hGraphics, System.Drawing.Imaging.PixelFormat.Undefined, False)
            If Not m_Stat = GdPictureStatus.OK Then Return m_Stat
            Call globals.GdPictureBitmapManager.SetSmoothingMode(hGraphics, IIf(AntiAlias, System.Drawing.Drawing2D.SmoothingMode.AntiAlias, System.Drawing.Drawing2D.SmoothingMode.None))
            m_Stat = globals.GdPictureBitmapManager.CreatePen1(PenColor, PenWidth, 2, hPen)
            ' The ellipse is drawn only if the pen was created. Otherwise the status from
            ' CreatePen1 is returned.
            If m_Stat = GdPictureStatus.OK Then m_Stat = globals.GdPictureBitmapManager.DrawEllipseI(hGraphics, hPen, DstLeft, DstTop, Width, Height)
            Call globals.GdPictureBitmapManager.DeletePen(hPen)
            Call globals.GdPictureBitmapManager.DeleteGraphics(hGraphics)
        Else : m_Stat = GdPictureStatus.InvalidParameter
        End If

        Return m_Stat
    End Function
    ''' <summary>
    ''' Draws an ellipse.
    ''' </summary>
    ''' <param name="ImageID">Destination GdPicture image identifier.</param>
    ''' <param name="DstLeft">Left coordinate of the bounding rectangle that defines the ellipse.</param>
    ''' <param name="DstTop">Top coordinate of the bounding rectangle that defines the ellipse.</param>
    ''' <param name="Width">Width, in pixels, of the bounding rectangle that defines the ellipse.</param>
    ''' <param name="Height">Height, in pixels, of the bounding rectangle that defines the ellipse.</param>
    ''' <param name="PenWidth">Width of the pen in pixel.</param>
    ''' <param name="PenColor">The color of the pen.</param>
    ''' <param name="AntiAlias">Draw anti-aliased image If True.</param>
    Public Function DrawEllipse(ByVal ImageID As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal PenColor As Integer, ByVal PenWidth As Integer, ByVal AntiAlias As Boolean) As GdPictureStatus
        ' The Integer colour is read with alpha in the high byte, so a value without alpha bits
        ' draws transparent.
        Return DrawEllipse(ImageID, DstLeft, DstTop, Width, Height, Color.FromArgb(PenColor), PenWidth, AntiAlias)
    End Function

    ''' <summary>
    ''' Draws a rotated ellipse.
    ''' </summary>
    ''' <param name="ImageID">Destination GdPicture image identifier.</param>
    ''' <param name="Angle">Angle of rotation in clockwise direction.</param>
    ''' <param name="DstLeft">Left coordinate of the bounding rectangle that defines the ellipse.</param>
    ''' <param name="DstTop">Top coordinate of the bounding rectangle that defines the ellipse.</param>
    ''' <param name="Width">Width, in pixels, of the bounding rectangle that defines the ellipse.</param>
    ''' <param name="Height">Height, in pixels, of the bounding rectangle that defines the ellipse.</param>
    ''' <param name="PenWidth">Width of the pen in pixel.</param>
    ''' <param name="PenColor">The color of the pen.</param>
    ''' <param name="AntiAlias">Draw anti-aliased image If True.</param>
    Public Function DrawRotatedEllipse(ByVal ImageID As Integer, ByVal Angle As Single, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal PenWidth As Integer, ByVal PenColor As Color, ByVal AntiAlias As Boolean) As GdPictureStatus
        Dim hGraphics, hPen As IntPtr
        Dim ptF As PointF
        resetStatus()

        If globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = globals.GdPictureBitmapManager.GetImageGraphicsContext(ImageID, hGraphics, System.Drawing.Imaging.PixelFormat.Undefined, False)
            If m_Stat = GdPictureStatus.OK Then
                Call globals.GdPictureBitmapManager.SetSmoothingMode(hGraphics, IIf(AntiAlias, System.Drawing.Drawing2D.SmoothingMode.AntiAlias, System.Drawing.Drawing2D.SmoothingMode.None))
                ' The rotation changes the world transform of this context only. Because the
                ' context is deleted at the end of the call, the rotation never carries over to
                ' another drawing call.
                m_Stat = globals.GdPictureBitmapManager.RotateWorldTransform(hGraphics, Angle, 1)

                If m_Stat = GdPictureStatus.OK Then
                    ptF.X = DstLeft
                    ptF.Y = DstTop
                    ' The corner is passed through the rotation just set on the context and
                    ' overwritten in place. The ellipse is then placed at the transformed corner
                    ' while the rotation is still active on the context.
                    Call globals.GdPictureBitmapManager.TransformPoints(hGraphics, 0, 2, ptF, 1)

                    m_Stat = globals.GdPictureBitmapManager.CreatePen1(PenColor, PenWidth, 2, hPen)
                    If m_Stat = GdPictureStatus.OK Then
                        ' CInt rounds the transformed corner to the nearest integer, with ties
                        ' going to the even value. For example, 10.5 becomes 10 and 11.5 becomes
                        ' 12, so the drawn position can shift by half a pixel.
                        m_Stat = globals.GdPictureBitmapManager.DrawEllipseI(hGraphics, hPen, CInt(ptF.X), CInt(ptF.Y), Width, Height)
                    End If
                End If
            End If
            Call globals.GdPictureBitmapManager.DeletePen(hPen)
            ' The context is released outside the inner status checks, so it is deleted on every
            ' path past its creation.
            Call globals.GdPictureBitmapManager.DeleteGraphics(hGraphics)
        Else : m_Stat = GdPictureStatus.InvalidParameter
        End If

        Return m_Stat
    End Function
    ''' <summary>
    ''' Draws a rotated ellipse.
    ''' </summary>
    ''' <param name="ImageID">Destination GdPicture image identifier.</param>
    ''' <param name="Angle">Angle of rotation in clockwise direction.</param>
    ''' <param name="DstLeft">Left coordinate of the bounding rectangle that defines the ellipse.</param>
    ''' <param name="DstTop">Top coordinate of the bounding rectangle that defines the ellipse.</param>
    ''' <param name="Width">Width, in pixels, of the bounding rectangle that defines the ellipse.</param>
    ''' <param name="Height">Height, in pixels, of the bounding rectangle that defines the ellipse.</param>
    ''' <param name="PenWidth">Width of the pen in pixel.</param>
    ''' <param name="PenColor">The color of the pen.</param>
    ''' <param name="AntiAlias">Draw anti-aliased image If True.</param>
    Public Function DrawRotatedEllipse(ByVal ImageID As Integer, ByVal Angle As Single, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal PenWidth As Integer, ByVal PenColor As Integer, ByVal AntiAlias As Boolean) As GdPictureStatus
        ' The Integer colour is read with alpha in the high byte, so a value without alpha bits
        ' draws transparent.
        Return DrawRotatedEllipse(ImageID, Angle, DstLeft, DstTop, Width, Height, PenWidth, Color.FromArgb(PenColor), AntiAlias)
    End Function

    ''' <summary>
    ''' Draws a rotated filled ellipse.
    ''' </summary>
    ''' <param name="ImageID">Destination GdPicture image identifier.</param>
    ''' <param name="Angle">Angle of rotation in clockwise direction.</param>
    ''' <param name="DstLeft">Left coordinate of the bounding rectangle that defines the ellipse.</param>
    ''' <param name="DstTop">Top coordinate of the bounding rectangle that defines the ellipse.</param>
    ''' <param name="Width">Width, in pixels, of the bounding rectangle that defines the ellipse.</param>
    ''' <param name="Height">Height, in pixels, of the bounding rectangle that defines the ellipse.</param>
    ''' <param name="FillColor">The color of the filling.</param>
    ''' <param name="AntiAlias">Draw anti-aliased image If True.</param>
    Public Function DrawRotatedFilledEllipse(ByVal ImageID As Integer, ByVal Angle As Single, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal FillColor As Color, ByVal AntiAlias As Boolean) As GdPictureStatus
        Dim hGraphics, hBrush As IntPtr
        Dim ptF As PointF
        resetStatus()

        If globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            Dim rc As RECTF
            rc.RightRect = Width
            rc.Bottom = Height

            m_Stat = globals.GdPictureBitmapManager.GetImageGraphicsContext(ImageID, hGraphics, System.Drawing.Imaging.PixelFormat.Undefined, False)
            If Not m_Stat = GdPictureStatus.OK Then Return m_Stat
            Call globals.GdPictureBitmapManager.SetSmoothingMode(hGraphics, IIf(AntiAlias, System.Drawing.Drawing2D.SmoothingMode.AntiAlias, System.Drawing.Drawing2D.SmoothingMode.None))
            ' The status of the rotation is checked only later, after the corner has been
            ' transformed. The transform call runs whatever the rotation returned.
            m_Stat = globals.GdPictureBitmapManager.RotateWorldTransform(hGraphics, Angle, 1)

            ptF.X = DstLeft
            ptF.Y = DstTop
            Call globals.GdPictureBitmapManager.TransformPoints(hGraphics, 0, 2, ptF, 1)

            rc.LeftRect = ptF.X
            rc.Top = ptF.Y
            If m_Stat = GdPictureStatus.OK Then
                m_Stat = globals.GdPictureBitmapManager.CreateSolidFill(FillColor, hBrush)
                If m_Stat = GdPictureStatus.OK Then
                    ' The position goes through the same round-to-nearest-even conversion as in
                    ' DrawRotatedEllipse. Width and Height are used unrotated, and the rotation
                    ' stays applied on the context.
                    m_Stat = globals.GdPictureBitmapManager.FillEllipseI(hGraphics, hBrush, CInt(ptF.X), CInt(ptF.Y), Width, Height)
                End If
            End If
            ' The context is released after all drawing steps, whichever status check stopped the
            ' sequence.
            Call globals.GdPictureBitmapManager.DeleteGraphics(hGraphics)
            Call globals.GdPictureBitmapManager.DeleteBrush(hBrush)
        Else : m_Stat = GdPictureStatus.InvalidParameter
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' Draws a filled circle.
    ''' </summary>
    ''' <param name="ImageID">Destination GdPicture image identifier.</param>
    ''' <param name="DstLeft">Left coordinate of the circle center.</param>
    ''' <param name="DstTop">Top coordinate of the circle center.</param>
    ''' <param name="Diameter">The circle diameter dimension in pixels.</param>
    ''' <param name="FillColor">The color used to fill the circle.</param>
    ''' <param name="AntiAlias">Draw anti-aliased image If True.</param>
    Public Function DrawFilledCircle(ByVal ImageID As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal Diameter As Integer, ByVal FillColor As Color, ByVal AntiAlias As Boolean) As GdPictureStatus
        Dim hGraphics, hBrush As IntPtr
        resetStatus()

        If globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = globals.GdPictureBitmapManager.GetImageGraphicsContext(ImageID, hGraphics, System.Drawing.Imaging.PixelFormat.Undefined, False)
            If Not m_Stat = GdPictureStatus.OK Then Return m_Stat
            Call globals.GdPictureBitmapManager.SetSmoothingMode(hGraphics, IIf(AntiAlias, System.Drawing.Drawing2D.SmoothingMode.AntiAlias, System.Drawing.Drawing2D.SmoothingMode.None))
            If m_Stat = GdPictureStatus.OK Then
                m_Stat = globals.GdPictureBitmapManager.CreateSolidFill(FillColor, hBrush)
                If m_Stat = GdPictureStatus.OK Then
                    ' The top-left corner is placed the same way as in DrawCircle. For example,
                    ' Diameter 9 moves the corner 4 pixels up and left of the centre.
                    m_Stat = globals.GdPictureBitmapManager.FillEllipseI(hGraphics, hBrush, CInt(DstLeft - Int(Diameter / 2)), CInt(DstTop - Int(Diameter / 2)), Diameter, Diameter)
                End If
                Call globals.GdPictureBitmapManager.DeleteBrush(hBrush)
            End If
            Call globals.GdPictureBitmapManager.DeleteGraphics(hGraphics)
        Else : m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Draws a filled circle.
    ''' </summary>
    ''' <param name="ImageID">Destination GdPicture image identifier.</param>
    ''' <param name="DstLeft">Left coordinate of the circle center.</param>
    ''' <param name="DstTop">Top coordinate of the circle center.</param>
    ''' <param name="Diameter">The circle diameter dimension in pixels.</param>
    ''' <param name="FillColor">The color used to fill the circle.</param>
    ''' <param name="AntiAlias">Draw anti-aliased image If True.</param>
    Public Function DrawFilledCircle(ByVal ImageID As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal Diameter As Integer, ByVal FillColor As Integer, ByVal AntiAlias As Boolean) As GdPictureStatus
        ' The Integer fill colour is read with alpha in the high byte, so a value without alpha
        ' bits fills transparent.
        Return DrawFilledCircle(ImageID, DstLeft, DstTop, Diameter, Color.FromArgb(FillColor), AntiAlias)
    End Function


    ''' <summary>
    ''' Fills a circle with a texture brush made from a GdPicture image.
    ''' </summary>
    ''' <param name="ImageID">Destination GdPicture image identifier.</param>
    ''' <param name="ImageTexture">The texture GdPicture image identifier.</param>
    ''' <param name="DstLeft">Left coordinate of the circle center.</param>
    ''' <param name="DstTop">Top coordinate of the circle center.</param>
    ''' <param name="Diameter">The circle diameter dimension in pixels.</param>
    ''' <param name="AntiAlias">Draw anti-aliased image If True.</param>
    Public Function DrawFilledCircleTextureFromGdPictureImage(ByVal ImageID As Integer, ByVal ImageTexture As Integer, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal Diameter As Integer, ByVal AntiAlias As Boolean) As GdPictureStatus
        Dim hGraphics, hBrush As IntPtr
        resetStatus()

        If globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = globals.GdPictureBitmapManager.GetImageGraphicsContext(ImageID, hGraphics, System.Drawing.Imaging.PixelFormat.Undefined, False)
            If Not m_Stat = GdPictureStatus.OK Then Return m_Stat
            Call globals.GdPictureBitmapManager.SetSmoothingMode(hGraphics, IIf(AntiAlias, System.Drawing.Drawing2D.SmoothingMode.AntiAlias, System.Drawing.Drawing2D.SmoothingMode.None))
            If m_Stat = GdPictureStatus.OK Then
                ' ImageTexture is not checked with IsValidGdPictureImage here. An unusable texture
                ' image shows up only as the status returned by CreateTexture.
                m_Stat = globals.GdPictureBitmapManager.CreateTexture(ImageTexture, 0, hBrush)
                If m_Stat = GdPictureStatus.OK Then
                    ' The corner is placed the same way as in DrawCircle. The texture tiles across
                    ' the filled circle.
                    m_Stat = globals.GdPictureBitmapManager.FillEllipseI(hGraphics, hBrush, CInt(DstLeft - Int(Diameter / 2)), CInt(DstTop - Int(Diameter / 2)), Diameter, Diameter)
                End If
                Call globals.GdPictureBitmapManager.DeleteBrush(hBrush)
            End If
            Call globals.GdPictureBitmapManager.DeleteGraphics(hGraphics)
        Else : m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Fills a circle with a texture brush made from an image file.
    ''' </summary>
    ''' <param name="ImageID">Destination GdPicture image identifier.</param>
    ''' <param name="TextureFilePath">The texture file path.</param>
    ''' <param name="DstLeft">Left coordinate of the circle center.</param>
    ''' <param name="DstTop">Top coordinate of the circle center.</param>
    ''' <param name="Diameter">The circle diameter dimension in pixels.</param>
    ''' <param name="AntiAlias">Draw anti-aliased image If True.</param>
    Public Function DrawFilledCircleTextureFromFile(ByVal ImageID As Integer, ByVal TextureFilePath As String, ByVal DstLeft As Integer, ByVal DstTop As Integer, ByVal Diameter As Integer, ByVal AntiAlias As Boolean) As GdPictureStatus
        Dim lBMPID As Integer
        resetStatus()

        ' An empty path opens a file selection dialog, so this call can block on user interaction.
        ' Whatever the dialog returns is used as the path from here on.
        If TextureFilePath = "" Then TextureFilePath = modHelper.SelectOneFileOpenDialog(Nothing, "")
        ' This is recorded before loading, so m_LastPath also holds paths that then fail to load.
        ' It also holds a path picked in the dialog.
        m_LastPath = TextureFilePath

        ' The texture file is loaded into a temporary image owned by this call, not by the caller.
        m_Stat = globals.GdPictureBitmapManager.LoadFromFile(lBMPID, TextureFilePath, False, False, True, True, False, DocumentFormat.DocumentFormatUNKNOWN, False, False)
        If m_Stat = GdPictureStatus.OK Then
            ' The called method resets m_Stat at its start. Its status becomes this method's
            ' result and replaces the status of the load.
            m_Stat = Me.DrawFilledCircleTextureFromGdPictureImage(ImageID, lBMPID, DstLeft, DstTop, Diameter, AntiAlias)
            ' The temporary texture image is released right after drawing, and only when it was
            ' loaded. A failed load leaves nothing to dispose.
            Call globals.GdPictureBitmapManager.DisposeImage(lBMPID)
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Fills a polygon defined by an array of points.
    ''' </summary>
    ''' <param name="ImageID">Destination GdPicture image identifier.</param>
    ''' <param name="arPoints">Array of Point structures.</param>
    ''' <param name="FillColor">Color used to fill the polygon.</param>
    ''' <param name="FillMD">One of the FillMode elements.</param>
    ''' <param name="AntiAlias">Draw anti-aliased image If True.</param>
    Public Function DrawFilledPolygon(ByVal ImageID As Integer, ByVal arPoints() As Point, ByVal FillColor As Color, ByVal FillMD As FillMode, ByVal AntiAlias As Boolean) As GdPictureStatus
        Dim hBrush, hGraphics As IntPtr
        resetStatus()

        If globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            Dim lPolygonLength As Integer
            Dim i, j As Integer
            lPolygonLength = arPoints.Length
            ' The copy is sized from arPoints.Length before the context is acquired. A Nothing
            ' array throws before any handle is created. An empty array throws at arPoints2(0),
            ' after the context and brush exist, and both are released before the exception is
            ' passed on.
            Dim arPoints2(lPolygonLength - 1) As Point

            i = 0
            For j = LBound(arPoints) To UBound(arPoints)
                arPoints2(i).X = arPoints(j).X
                arPoints2(i).Y = arPoints(j).Y
                i = i + 1
            Next j

            m_Stat = globals.GdPictureBitmapManager.GetImageGraphicsContext(ImageID, hGraphics, System.Drawing.Imaging.PixelFormat.Undefined, False)
            If Not m_Stat = GdPictureStatus.OK Then Return m_Stat
            Call globals.GdPictureBitmapManager.SetSmoothingMode(hGraphics, IIf(AntiAlias, System.Drawing.Drawing2D.SmoothingMode.AntiAlias, System.Drawing.Drawing2D.SmoothingMode.None))
            m_Stat = globals.GdPictureBitmapManager.CreateSolidFill(FillColor, hBrush)
            If m_Stat = GdPictureStatus.OK Then
                ' FillMD decides how overlapping areas of a self-intersecting polygon are filled,
                ' either alternate or winding.
                Try
                    m_Stat = globals.GdPictureBitmapManager.FillPolygonI(hGraphics, hBrush, arPoints2(0), lPolygonLength, FillMD)
                Catch
                    Call globals.GdPictureBitmapManager.DeleteBrush(hBrush)
                    Call globals.GdPictureBitmapManager.DeleteGraphics(hGraphics)
                    Throw
                End Try
                Call globals.GdPictureBitmapManager.DeleteBrush(hBrush)
            End If
            Call globals.GdPictureBitmapManager.DeleteGraphics(hGraphics)
        Else : m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Fills a polygon defined by an array of points with a texture loaded from a file.
    ''' </summary>
    ''' <param name="ImageID">Destination GdPicture image identifier.</param>
    ''' <param name="TextureFilePath">The texture file path.</param>
    ''' <param name="arPoints">Array of Point structures.</param>
    ''' <param name="FillMD">One of the FillMode elements.</param>
    ''' <param name="AntiAlias">Draw anti-aliased image If True.</param>
    Public Function DrawFilledPolygonTextureFromFile(ByVal ImageID As Integer, ByVal TextureFilePath As String, ByVal arPoints() As Point, ByVal FillMD As FillMode, ByVal AntiAlias As Boolean) As GdPictureStatus
        Dim lBMPID As Integer
        resetStatus()

        ' An empty path opens a file selection dialog here as well. The selected path is then
        ' loaded and stored in m_LastPath.
        If TextureFilePath = "" Then TextureFilePath = modHelper.SelectOneFileOpenDialog(Nothing, "")
        m_LastPath = TextureFilePath

        ' The texture is loaded into a temporary image that lives only for this call.
        m_Stat = globals.GdPictureBitmapManager.LoadFromFile(lBMPID, TextureFilePath, False, False, True, True, False, DocumentFormat.DocumentFormatUNKNOWN, False, False)
        If m_Stat = GdPictureStatus.OK Then
            ' The status of the polygon texture fill replaces the status of the load.
            m_Stat = Me.DrawFilledPolygonTextureFromGdPictureImage(ImageID, lBMPID, arPoints, FillMD, AntiAlias)
            ' The temporary texture image is disposed after drawing, and only when it was loaded.
            Call globals.GdPictureBitmapManager.DisposeImage(lBMPID)
        End If
        Return m_Stat
    End Function
#End Region

End Class
