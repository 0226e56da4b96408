''' <summary>
''' This class provides handling and rendering features for a text annotation. Such annotations are always created in the context of the annotation underlayer feature.
''' </summary>
Public Class AnnotationText
    Inherits Annotation

    Private Const DEFAULT_FSTYLE As FontStyle = FontStyle.Bold
    Private Const DEFAULT_FNAME As String = "Arial"
    ''' <summary>
    ''' Stored in FontSize and converted to inches only in Render, so it is not a size in points or
    ''' pixels.
    ''' </summary>
    Private Const DEFAULT_FSIZE As Single = 12

    ''' <summary>
    ''' Initializes a new instance of the AnnotationText class
    ''' </summary>
    ''' <param name="Owner">Annotation underlayer instance</param>
    ''' <param name="iLeft">Left</param>
    ''' <param name="iTop">Top</param>
    ''' <param name="iWidth">Width</param>
    ''' <param name="iHeight">Height</param>
    Friend Sub New(ByVal Owner As cAnnotationUnderLayer, ByVal iLeft As Single, ByVal iTop As Single, ByVal iWidth As Single, ByVal iHeight As Single)
        MyBase.New(Owner)
        MyBase.AnnotationType = GdPictureAnnotationType.AnnotationTypeText
        MyBase.FontName = DEFAULT_FNAME
        MyBase.FontStyle = DEFAULT_FSTYLE
        'Specific specialized class initialization. Here for a text annotation
        MyBase.FillColor = Color.White
        MyBase.Stroke = False
        MyBase.Fill = False
        MyBase.FontSize = DEFAULT_FSIZE

        MyBase.SetBounds(iLeft, iTop, iWidth, iHeight)
    End Sub

    Friend Overrides Function GetCustomXMLFields() As String
        Dim s As String = ""
        s &= GetXMLField("Text", Text)
        ' Unlike the rubber stamp the font size is saved, because this text is drawn at a fixed
        ' size instead of being fitted to the box.
        s &= GetXMLField("FontSize", FontSize)
        s &= GetXMLField("FontName", MyBase.FontName, DEFAULT_FNAME)
        s &= GetXMLField("ForeColor", ForeColor)
        s &= GetXMLField("FontStyle", FontStyle, DEFAULT_FSTYLE)
        Return s
    End Function

    Friend Overrides Sub Render(ByVal g As Graphics, ByVal interactiveMode As Boolean)
        If Me.Visible Then
            RenderBoundingPath(g, interactiveMode)
            ' Font throws for a size of zero or less, so FontSize must be positive; empty text or
            ' a zero-size box skips only the text, the bounding path above is already drawn.
            If MyBase.FontSize > 0 AndAlso Me.Text.Length > 0 AndAlso MyBase.BBoxAvailable.Width > 0 AndAlso MyBase.BBoxAvailable.Height > 0 Then
                ' Saved before SetGraphConfig, the page unit and the transform change, so the
                ' Finally undoes all three even when DrawString throws.
                Dim gs As Drawing2D.GraphicsState = g.Save
                Owner.SetGraphConfig(g)
                g.PageUnit = GraphicsUnit.Pixel

                'Create a specific matrix for the annotations features. This matrix takes in account the resolution-dependent aspects such as zoom, dpiX/dpiY and eventually the embedded image rotation/mirror information
                Dim M As Drawing2D.Matrix = Me.Owner.GetTransformationMatrix(False, Me.CanvasRotation)

                If Me.Rotation <> 0 Then
                    ' Prepend makes the rotation about (Left, Top) act in document coordinates,
                    ' before the owner's zoom and canvas transform.
                    M.RotateAt(Me.Rotation, New PointF(Me.Left, Me.Top), Drawing2D.MatrixOrder.Prepend)
                End If

                g.Transform = M

                Dim strFormat As New StringFormat
                ' The size is FontSize / PhysicalResolution / 72 inches, e.g. 12 / 300 / 72 ≈
                ' 0.000556 inch; as an inch-based font its pixel size then goes through g's DPI
                ' and the matrix M.
                Dim fnt As New Font(Me.FontName, Me.FontSize / Owner.PhysicalResolution / 72, FontStyle, GraphicsUnit.Inch)
                ' Alpha is ForeColor.A times Opacity, e.g. 255 × 0.5 gives 128 after rounding; a
                ' product above 255 makes CByte throw before the Try is reached.
                Dim brush As New SolidBrush(Color.FromArgb(CByte(Me.ForeColor.A * Me.Opacity), Me.ForeColor.R, Me.ForeColor.G, Me.ForeColor.B))
                Try
                    ' With a default StringFormat the text wraps at BBoxAvailable's width and
                    ' whatever falls outside the box is clipped.
                    g.DrawString(Me.Text, fnt, brush, Me.BBoxAvailable, strFormat)
                Catch
                Finally
                    fnt.Dispose()
                    brush.Dispose()
                    strFormat.Dispose()
                    g.Restore(gs)
                End Try
            End If
        End If
        'Optionnal rendering of interactive features (selection, handles, hitpoints) in the context of annotations created in Interactive Mode
        If interactiveMode Then DrawHitPoints(g)
    End Sub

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


    'Inherited property from Annotation
    Public Shadows Property RadiusFactor() As Single
        Get
            Return MyBase.RadiusFactor
        End Get
        Set(ByVal value As Single)
            MyBase.RadiusFactor = value
        End Set
    End Property

    'Inherited property from Annotation
    Public Shadows Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal value As String)
            MyBase.Text = value
        End Set
    End Property

    'Inherited property from Annotation
    Public Shadows Property FontName() As String
        Get
            Return MyBase.FontName
        End Get
        Set(ByVal value As String)
            MyBase.FontName = value
        End Set
    End Property

    'Inherited property from Annotation
    Public Shadows Property FontStyle() As FontStyle
        Get
            Return MyBase.FontStyle
        End Get
        Set(ByVal value As FontStyle)
            MyBase.FontStyle = value
        End Set
    End Property

    'Inherited property from Annotation
    Public Shadows Property FontSize() As Single
        Get
            Return MyBase.FontSize
        End Get
        Set(ByVal value As Single)
            MyBase.FontSize = value
        End Set
    End Property

    'Inherited property from Annotation
    Public Shadows Property ForeColor() As Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal value As Color)
            MyBase.ForeColor = value
        End Set
    End Property

End Class
