''' <summary>
''' This class provides handling and rendering features for a rubber stamp annotation. Such annotations are always created in the context of the annotation underlayer feature.
''' </summary>
Public Class AnnotationRubberStamp
    Inherits Annotation

    Private Const DEFAULT_FSTYLE As FontStyle = FontStyle.Bold
    Private Const DEFAULT_FNAME As String = "Arial"

    ''' <summary>
    ''' Initializes a new instance of the AnnotationRubberStamp class
    ''' </summary>
    ''' <param name="Owner">Annotation underlayer instance</param>
    ''' <param name="iLeft">Left</param>
    ''' <param name="iTop">Top</param>
    ''' <param name="iWidth">Width</param>
    ''' <param name="iHeight">Height</param>
    Friend Sub New(ByVal Owner As cAnnotationUnderLayer, ByVal iLeft As Single, ByVal iTop As Single, ByVal iWidth As Single, ByVal iHeight As Single)
        MyBase.New(Owner)
        MyBase.AnnotationType = GdPictureAnnotationType.AnnotationTypeRubberStamp
        MyBase.FontName = DEFAULT_FNAME
        MyBase.FontStyle = DEFAULT_FSTYLE
        MyBase.BorderWidth = Annotations.POINT_SIZE_INCH * 10 'hard coded default font width in points
        MyBase.RadiusFactor = 0.25
        MyBase.ForeColor = Color.FromArgb(200, 65, 106, 28)
        MyBase.StrokeColor = Color.FromArgb(200, 65, 106, 28)
        MyBase.Opacity = 0.8
        MyBase.Stroke = True

        MyBase.SetBounds(iLeft, iTop, iWidth, iHeight)
    End Sub

    Friend Overrides Function GetCustomXMLFields() As String
        Dim s As String = ""
        s &= GetXMLField("Text", Text)
        ' No FontSize is written: the text size is derived from the bounding box each time the
        ' path is built.
        s &= GetXMLField("FontName", MyBase.FontName, DEFAULT_FNAME)
        s &= GetXMLField("ForeColor", ForeColor)
        s &= GetXMLField("FontStyle", FontStyle, DEFAULT_FSTYLE)
        Return s
    End Function

    ''' <summary>
    ''' Builds the text outline at a 1 pixel font and returns through mat the matrix that stretches
    ''' it over BBoxAvailable. On OK the caller owns path and mat; on failure path is already
    ''' disposed. A zero measurement or a scale out of range still returns OK with an empty path.
    ''' </summary>
    Private Function getAnnotPath(ByVal g As Graphics, ByRef path As Drawing2D.GraphicsPath, ByRef mat As Drawing2D.Matrix) As GdPictureStatus
        getAnnotPath = GdPictureStatus.OK
        path = New Drawing2D.GraphicsPath
        ' Set before the Save below, so the Restore at the end keeps pixels as the page unit; the
        ' Save in Render undoes it.
        g.PageUnit = GraphicsUnit.Pixel
        'Create a specific matrix for the annotations features. This matrix takes in account the resolution-dependent aspects such as zoom, dpiX/dpiY and eventually the embedded image rotation/mirror information
        mat = Owner.GetTransformationMatrix(False, CanvasRotation)
        ' Saved so the transform set for measuring is undone at the end; the caller applies mat
        ' itself.
        Dim gs As Drawing2D.GraphicsState = g.Save
        g.Transform = mat

        Try
        Using strFormatText As New StringFormat 'The text format should not be changed for hit point detection otherwise wrong offset due to alignment or line span change
            Dim FStyle As FontStyle
            If RenderHover Then
                FStyle = HoverFontStyle
            Else
                FStyle = MyBase.FontStyle
            End If
            Using ff As New FontFamily(FontName)
                'Scale font to intrinsic size
                Using f As Font = New Font(ff, 1, FStyle, GraphicsUnit.Pixel)
                    Dim szText As SizeF = g.MeasureString(Text, f, New PointF(0, 0), strFormatText)
                    Using strFormat As New StringFormat(strFormatText)

                        Dim CharRanges(0) As CharacterRange
                        CharRanges(0) = New CharacterRange(0, Text.Length)
                        Dim rect As RectangleF = New RectangleF(0, 0, szText.Width, szText.Height)
                        Dim Regions() As Region = Nothing
                        strFormat.SetMeasurableCharacterRanges(CharRanges)
                        ' Call MeasureCharacterRanges and get the array of regions back.
                        Regions = g.MeasureCharacterRanges(Text, f, rect, strFormat)
                        If Regions.Length > 0 Then
                            ' Get the bounds of the first region.
                            Dim regionBounds As RectangleF = Regions(0).GetBounds(g)
                            ' When calculating text width, cap text width with first letter region width... Ie kerning font
                            If regionBounds.Height > 0 Then
                                ' Only the height is tightened: MeasureString adds padding that
                                ' MeasureCharacterRanges leaves out, so the glyphs rather than the
                                ' padded line box fill the box vertically.
                                If regionBounds.Height < szText.Height Then
                                    szText.Height = regionBounds.Height
                                End If
                            End If
                        End If
                        For Each rgn As Region In Regions
                            rgn.Dispose()
                        Next

                        If Rotation <> 0 Then
                            mat.RotateAt(Rotation, New PointF(Me.Left, Me.Top), Drawing2D.MatrixOrder.Prepend)
                        End If

                        Try
                            ' Nothing compares as 0 for a Single, so a zero width or height leaves
                            ' the path empty with the status still OK.
                            If Not (szText.Width = Nothing Or szText.Height = Nothing) Then
                                Dim ScaleX As Single = BBoxAvailable.Width / szText.Width
                                ' E.g. a 300 × 60 box with text measured at 6 × 1.2 gives ScaleX =
                                ' ScaleY = 50; the two are computed independently, so the text
                                ' takes the box's aspect ratio.
                                Dim ScaleY As Single = BBoxAvailable.Height / szText.Height

                                If Not (Single.IsInfinity(ScaleX) OrElse Single.IsInfinity(ScaleY)) Then
                                    ' Scales of 0.001 or less add nothing to the path and the
                                    ' status stays OK.
                                    If ScaleX > 0.001 AndAlso ScaleY > 0.001 Then
                                        ' Prepended after the rotation, so points are scaled
                                        ' first, then rotated about (Left, Top), then put through
                                        ' the owner's matrix.
                                        mat.Scale(ScaleX, ScaleY, Drawing2D.MatrixOrder.Prepend)
                                        ' The origin is divided by the scale because the scale
                                        ' also multiplies the path coordinates: Left 100 with
                                        ' ScaleX 50 gives 2, which the matrix maps back to 100.
                                        Dim dpScaleX As Single = BBoxAvailable.Left / ScaleX
                                        Dim dpScaleY As Single = BBoxAvailable.Top / ScaleY
                                        If Not (Single.IsInfinity(dpScaleX) OrElse Single.IsInfinity(dpScaleY)) Then
                                            path.AddString(Text, ff, FStyle, 1, New PointF(dpScaleX, dpScaleY), strFormat)
                                        End If
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            ' Any exception becomes the returned status; the path is disposed
                            ' below and Render then draws no text.
                            getAnnotPath = ToGdPictureStatus(ex)
                        End Try
                    End Using
                End Using
            End Using
        End Using
        Catch ex As Exception
            getAnnotPath = ToGdPictureStatus(ex)
        End Try
        If getAnnotPath <> GdPictureStatus.OK Then
            path.Dispose()
        End If
        g.Restore(gs)
        Return getAnnotPath
    End Function

    Friend Overrides Sub Render(ByVal g As Graphics, ByVal interactiveMode As Boolean)
        If Me.Visible Then
            Owner.SetGraphConfig(g)
            ' The bounding path is drawn first so the text is painted over it; it is drawn even
            ' when the text is empty or the box has no size.
            RenderBoundingPath(g, interactiveMode)
            If Me.Text.Length > 0 AndAlso MyBase.BBoxAvailable.Width > 0 AndAlso MyBase.BBoxAvailable.Height > 0 Then
                ' Saved before getAnnotPath changes the page unit and before the transform is set,
                ' so the Restore below undoes both.
                Dim pfontstyleOld As Drawing2D.GraphicsState = g.Save
                Dim m As Drawing2D.Matrix = Nothing
                Dim gp As Drawing2D.GraphicsPath = Nothing
                If Me.getAnnotPath(g, gp, m) = GdPictureStatus.OK Then
                    Try
                        Dim c As Color
                        ' Hover swaps the fill colour here, and getAnnotPath swaps the font style,
                        ' so the path and its colour change together.
                        If RenderHover Then
                            c = Me.HoverForeColor
                        Else
                            c = Me.ForeColor
                        End If
                        g.Transform = m
                        ' Alpha is c.A times Opacity; with the constructor defaults 200 × 0.8 =
                        ' 160.
                        Using brush As New SolidBrush(Color.FromArgb(CByte(c.A * Me.Opacity), c.R, c.G, c.B))
                            g.FillPath(brush, gp)
                        End Using
                    Catch ex As Exception

                    Finally
                        gp.Dispose()
                    End Try
                End If
                g.Restore(pfontstyleOld)
                If m IsNot Nothing Then m.Dispose()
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
    Public Shadows Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal value As String)
            MyBase.Text = value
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
    Public Shadows Property ForeColor() As Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal value As Color)
            MyBase.ForeColor = value
        End Set
    End Property

End Class
