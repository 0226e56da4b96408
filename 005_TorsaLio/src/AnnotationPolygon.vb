''' <summary>
''' This class provides handling and rendering features for a polygon annotation. Such annotations are always created in the context of the annotation underlayer feature.
''' </summary>
Public Class AnnotationPolygon
    Inherits Annotation

    ''' <summary>
    ''' Initializes a new instance of the AnnotationPolygon class
    ''' </summary>
    ''' <param name="Owner">Annotation underlayer instance</param>
    ''' <param name="APoints">Annotation points</param>
    Friend Sub New(ByVal Owner As cAnnotationUnderLayer, ByVal APoints() As PointF)
        MyBase.New(Owner)
        RadiusFactor = 0
        MyBase.AnnotationType = GdPictureAnnotationType.AnnotationTypePolygon
        Stroke = True
        Fill = True
        ClosePath = True
        Me.SetPoints(APoints)
    End Sub

    Friend Overrides Sub Render(ByVal g As Graphics, ByVal interactiveMode As Boolean)
        If Me.Visible AndAlso Me.Points IsNot Nothing Then
            ' Saved before SetGraphConfig and the page unit change, so the Restore in Finally
            ' undoes both even when drawing throws.
            Dim gs As Drawing2D.GraphicsState = g.Save
            Owner.SetGraphConfig(g)
            g.PageUnit = GraphicsUnit.Pixel
            'Create a specific matrix for the annotations features. This matrix takes in account the resolution-dependent aspects such as zoom, dpiX/dpiY and eventually the embedded image rotation/mirror information
            Dim M As Drawing2D.Matrix = Owner.GetTransformationMatrix(False, CanvasRotation)
            If Rotation <> 0 Then
                ' Prepend makes the rotation about (Left, Top) act in document coordinates, before
                ' the owner's zoom and canvas transform.
                M.RotateAt(Rotation, New PointF(Me.Left, Me.Top), Drawing2D.MatrixOrder.Prepend)
            End If
            g.Transform = M
            Using p As Pen = GetPen()
                ' Centre alignment puts half the pen width inside the outline; the fill, painted
                ' after the stroke, covers that inner half.
                p.Alignment = Drawing2D.PenAlignment.Center
                Dim hPath As New Drawing2D.GraphicsPath
                Try
                    If Not PointsFlattened Then
                        'the points are already expressed in screen coordinates, add them into an underlayer-dependent path
                        hPath.AddLines(Points)
                    Else
                        'points need to be transformed into absolute screen coordinates (with dpiX/dpiY changes). Using such flattened points is the only way to preserve the proper rendering in complex scenario involving image rotation/mirror and zoomed output.
                        Dim pFlattenedPoints() As PointF = Nothing 'list of flattened points to be regenerated
                        ReDim pFlattenedPoints(Points.Length - 1)
                        ' Work on a copy so the offset below never writes into the array returned
                        ' by Points.
                        Array.Copy(Points, pFlattenedPoints, Points.Length)

                        ' Flattened points are stored relative to the annotation; e.g. Left 100
                        ' and Width 40 give dX = 80, so a stored X of 10 lands at 90 before the
                        ' matrix applies.
                        Dim dX As Single = (MyBase.Left - (MyBase.Width / 2))
                        Dim dY As Single = (MyBase.Top - (MyBase.Height / 2))
                        For i As Integer = 0 To pFlattenedPoints.Length - 1
                            pFlattenedPoints(i).X += dX
                            pFlattenedPoints(i).Y += dY
                        Next
                        hPath.AddLines(pFlattenedPoints)
                    End If

                    ' Closing adds the segment back to the first point; without it the stroke ends
                    ' at the last point, though FillPath still fills as if the figure were closed.
                    If ClosePath Then hPath.CloseFigure()
                    If [Stroke] Then g.DrawPath(p, hPath)
                    If Fill Then
                        ' Alpha is FillColor.A times Opacity, e.g. 200 × 0.5 = 100; a product
                        ' above 255 makes CByte throw, and the empty Catch then skips the fill.
                        Using b As New SolidBrush(Color.FromArgb(CByte(FillColor.A * Opacity), FillColor.R, FillColor.G, FillColor.B))
                            g.FillPath(b, hPath)
                        End Using
                    End If
                Catch
                Finally
                    hPath.Dispose()
                    g.Restore(gs)
                End Try
            End Using
        End If
        'Optionnal rendering of interactive features (selection, handles, hitpoints) in the context of annotations created in Interactive Mode
        If interactiveMode AndAlso Selected Then DrawBBox(g, True)
        ' Hit points are drawn in interactive mode even when the annotation is not visible or has
        ' no points.
        If interactiveMode Then DrawHitPoints(g)
    End Sub

    Friend Overrides Function GetCustomXMLFields() As String
        Dim s As String = ""
        For i As Integer = 0 To Me.GetPointsCount - 1
            ' One Point field per point, in stored order; with no points the result is an empty
            ' string.
            s &= Me.GetXMLField("Point", Me.Points(i))
        Next
        Return s
    End Function

    'Inherited property from Annotation
    Public Shadows ReadOnly Property Points() As PointF()
        Get
            Return MyBase.Points
        End Get
    End Property

    'Inherited property from Annotation
    Public Shadows Property Opacity() As Single
        Get
            Return MyBase.Opacity
        End Get
        Set(ByVal value As Single)
            MyBase.Opacity = value
        End Set
    End Property

    'Inherited property from Annotation
    Public Shadows Property BorderWidth() As Single
        Get
            Return MyBase.BorderWidth
        End Get
        Set(ByVal value As Single)
            MyBase.BorderWidth = value
        End Set
    End Property

    'Inherited property from Annotation
    Public Shadows Property DashStyle() As Drawing2D.DashStyle
        Get
            Return MyBase.DashStyle
        End Get
        Set(ByVal value As Drawing2D.DashStyle)
            MyBase.DashStyle = value
        End Set
    End Property

    'Inherited property from Annotation
    Public Shadows Property DashCap() As Drawing2D.DashCap
        Get
            Return MyBase.DashCap
        End Get
        Set(ByVal value As Drawing2D.DashCap)
            MyBase.DashCap = value
        End Set
    End Property

    'Inherited property from Annotation
    Public Shadows Property [Stroke]() As Boolean
        Get
            Return MyBase.Stroke
        End Get
        Set(ByVal value As Boolean)
            MyBase.Stroke = value
        End Set
    End Property

    'Inherited property from Annotation
    Public Shadows Property StrokeColor() As Color
        Get
            Return MyBase.StrokeColor
        End Get
        Set(ByVal value As Color)
            MyBase.StrokeColor = value
        End Set
    End Property

    'Inherited property from Annotation
    Public Shadows Property Fill() As Boolean
        Get
            Return MyBase.Fill
        End Get
        Set(ByVal value As Boolean)
            MyBase.Fill = value
        End Set
    End Property

    'Inherited property from Annotation
    Public Shadows Property FillColor() As Color
        Get
            Return MyBase.FillColor
        End Get
        Set(ByVal value As Color)
            MyBase.FillColor = value
        End Set
    End Property
End Class


''' <summary>
''' This class provides handling and rendering features for a freehand polygon annotation. Such annotations are always created in the context of the annotation underlayer feature.
''' </summary>
Public Class AnnotationFreehandPolygon
    Inherits TorsaLio.AnnotationPolygon

    ''' <summary>
    ''' Initializes a new instance of the AnnotationFreehandPolygon class
    ''' </summary>
    ''' <param name="Owner">Annotation underlayer instance</param>
    ''' <param name="APoints">Annotation points</param>
    Friend Sub New(ByVal Owner As cAnnotationUnderLayer, ByVal APoints() As PointF)
        MyBase.New(Owner, APoints)
        ' Only the type tag differs; rendering and XML come from AnnotationPolygon.
        MyBase.AnnotationType = GdPictureAnnotationType.AnnotationTypeFreeHandPolygon
    End Sub

End Class

''' <summary>
''' This class provides handling and rendering features for a connected lines annotation. Such annotations are always created in the context of the annotation underlayer feature.
''' </summary>
Public Class AnnotationConnectedLines
    Inherits TorsaLio.AnnotationPolygon

    ''' <summary>
    ''' Initializes a new instance of the AnnotationConnectedLines class
    ''' </summary>
    ''' <param name="Owner">Annotation underlayer instance</param>
    ''' <param name="APoints">Annotation points</param>
    Friend Sub New(ByVal Owner As cAnnotationUnderLayer, ByVal APoints() As PointF)
        MyBase.New(Owner, APoints)
        ' The polygon constructor has already run with its defaults; these lines turn the shape
        ' into an open, stroked, unfilled path and set the points again.
        RadiusFactor = 0
        MyBase.AnnotationType = GdPictureAnnotationType.AnnotationTypeConnectedLines

        Stroke = True
        Fill = False
        ClosePath = False
        MyBase.SetPoints(APoints)
    End Sub

End Class
