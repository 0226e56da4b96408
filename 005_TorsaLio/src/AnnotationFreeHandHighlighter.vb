''' <summary>
''' This class provides handling and rendering features for a free hand highlighter annotation. Such annotations are always created in the context of the annotation underlayer feature.
''' </summary>
Public Class AnnotationFreeHandHighlighter
    Inherits TorsaLio.Annotation

    ''' <summary>
    ''' Initializes a new instance of the AnnotationFreeHandHighlighter class
    ''' </summary>
    ''' <param name="Owner">Annotation underlayer instance</param>
    ''' <param name="APoints">Annotation points</param>
    Friend Sub New(ByVal Owner As cAnnotationUnderLayer, ByVal APoints() As PointF)
        ' The base constructor binds the annotation to its owning underlayer, which later supplies
        ' the transformation matrix and canvas resolution used by Render.
        MyBase.New(Owner)
        ' A highlighter is drawn only as a stroked polyline, so fill is switched off and stroke
        ' on.
        Fill = False
        Stroke = True
        MyBase.AnnotationType = GdPictureAnnotationType.AnnotationTypeFreeHandHighlighter
        MyBase.SetPoints(APoints)
    End Sub

    ''' <summary>
    ''' Render draws the freehand points through the GDI device context rather than through GDI+
    ''' drawing calls, so that the raster mode set below applies to the stroke; every GDI handle is
    ''' released in Finally.
    ''' </summary>
    Friend Overrides Sub Render(ByVal g As Graphics, ByVal interactiveMode As Boolean)
        If Me.Visible AndAlso Me.Points IsNot Nothing Then
            Dim pbrush As IntPtr = Nothing
            Dim oldPen As IntPtr = Nothing
            Dim hdc As IntPtr = Nothing
            Try
                Dim Pts() As PointF = Nothing
                ' The points are copied so that the offset and matrix transform below never change
                ' the stored Points.
                ReDim Pts(Me.Points.Length - 1)
                Array.Copy(Me.Points, Pts, Me.Points.Length)
                If Me.PointsFlattened Then
                    ' Flattened points are stored relative to the shape, so they are shifted by
                    ' Left minus half the Width and Top minus half the Height. For example,
                    ' Left=100 and Width=40 give dX=80, so a stored X of 5 becomes 85.
                    Dim dX As Single = (Me.Left - (Me.Width / 2))
                    Dim dY As Single = (Me.Top - (Me.Height / 2))
                    For i As Integer = 0 To Pts.Length - 1
                        Pts(i).X += dX
                        Pts(i).Y += dY
                    Next
                End If
                Using M As Drawing2D.Matrix = Owner.GetTransformationMatrix(False, Me.CanvasRotation)
                    If Me.Rotation <> 0 Then
                        ' The rotation is prepended, so it turns the points about (Left, Top) in
                        ' annotation space before the owner's zoom and resolution transform is
                        ' applied.
                        M.RotateAt(Me.Rotation, New PointF(Me.Left, Me.Top), Drawing2D.MatrixOrder.Prepend)
                    End If
                    M.TransformPoints(Pts)
                    ' While the HDC is held, g must not be used for drawing until ReleaseHdc runs
                    ' in Finally.
                    hdc = g.GetHdc
                    SetROP2(hdc, 9)
                    Dim lb As LOGBRUSH = Nothing
                    With lb
                        .lbStyle = 0
                        ' RGB keeps only red, green and blue, so the alpha of StrokeColor has no
                        ' effect on this pen.
                        .lbColor = RGB(StrokeColor.R, StrokeColor.G, StrokeColor.B)
                        .lbHatch = 0
                    End With
                    ' The pen width is BorderWidth multiplied by Owner.GetCanvasResYEx2, which
                    ' turns it into device pixels.
                    pbrush = ExtCreatePen(66048, BorderWidth * Owner.GetCanvasResYEx2, lb, 0, Nothing)
                    oldPen = SelectObject(hdc, pbrush)
                    ' The whole polyline is built as one path and stroked once, so each joint is
                    ' drawn a single time.
                    BeginPath(hdc)
                    MoveToEx(hdc, Pts(0).X, Pts(0).Y, Nothing)
                    For i As Integer = 1 To Pts.Length - 1
                        LineTo(hdc, Pts(i).X, Pts(i).Y)
                    Next
                    EndPath(hdc)
                    StrokePath(hdc)
                End Using
            Catch
            Finally
                ' The old pen is selected back before the new pen is deleted, and only then is the
                ' HDC released.
                If oldPen <> Nothing Then
                    SelectObject(hdc, oldPen)
                End If
                If pbrush <> Nothing Then
                    DeleteObject(pbrush)
                End If
                If hdc <> Nothing Then
                    g.ReleaseHdc(hdc)
                End If
            End Try
        End If
        'Optionnal rendering of interactive features (selection, handles, hitpoints) in the context of annotations created in Interactive Mode
        If interactiveMode AndAlso Selected Then DrawBBox(g, True)
        ' Hit points are drawn after the HDC has been released, so this drawing goes through GDI+
        ' again.
        If interactiveMode Then DrawHitPoints(g)
    End Sub

    ''' <summary>
    ''' One "Point" field is emitted per point, in order; with no points the result is an empty
    ''' string.
    ''' </summary>
    Friend Overrides Function GetCustomXMLFields() As String
        Dim s As String = ""
        For i As Integer = 0 To Me.GetPointsCount - 1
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
    Public Shadows Property StrokeColor() As Color
        Get
            Return MyBase.StrokeColor
        End Get
        Set(ByVal value As Color)
            MyBase.StrokeColor = value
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
End Class
