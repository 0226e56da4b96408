#If Not DISABLE_ANNOTATION Then

Imports System.Drawing.Drawing2D

''' <summary>
''' Sticky note drawn as a filled box with a translucent shadow on its bottom and right edges,
''' with its text clipped to the available box.
''' </summary>
Public Class AnnotationStickyNote
    Inherits Annotation

    Private Const DEFAULT_FSTYLE As FontStyle = FontStyle.Bold
    Private Const DEFAULT_FNAME As String = "Arial"
    Private Const DEFAULT_FSIZE As Single = 14

    ''' <summary>
    ''' Returns or sets the annotation opacity (0.0-1.0). Alpha component of the annotation original forecolor is multiplied by this value.
    ''' </summary>
    ''' <value>New opacity</value>
    Public Shadows Property Opacity() As Single
        Get
            Return MyBase.Opacity
        End Get
        Set(ByVal Value As Single)
            MyBase.Opacity = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns or sets a value which states the favored drawing brush in regards to FillColor and Forecolor. True is FillColor, False is Forecolor.
    ''' </summary>
    ''' <value>New fill value</value>
    Public Shadows Property Fill() As Boolean
        Get
            Return MyBase.Fill
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Fill = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns or sets the fill color of the annotation as an ARGB value.
    ''' </summary>
    ''' <value>New fillcolor</value>
    Public Shadows Property FillColor() As Color
        Get
            Return MyBase.FillColor
        End Get
        Set(ByVal Value As Color)
            MyBase.FillColor = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns or sets the content of the Sticky Note.
    ''' </summary>
    ''' <value>New Text</value>
    Public Shadows Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal Value As String)
            MyBase.Text = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns or sets the name of the font applied on the sticky note text.
    ''' </summary>
    Public Shadows Property FontName() As String
        Get
            Return MyBase.FontName
        End Get
        Set(ByVal Value As String)
            MyBase.FontName = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns or sets the FontStyle applied on the sticky note text.
    ''' </summary>
    Public Shadows Property FontStyle() As FontStyle
        Get
            Return MyBase.FontStyle
        End Get
        Set(ByVal Value As FontStyle)
            MyBase.FontStyle = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns or sets the font size applied on the sticky note text.
    ''' </summary>
    Public Shadows Property FontSize() As Single
        Get
            Return MyBase.FontSize
        End Get
        Set(ByVal Value As Single)
            MyBase.FontSize = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns or sets the color of the font applied on the sticky note text.
    ''' </summary>
    Public Shadows Property ForeColor() As Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal Value As Color)
            MyBase.ForeColor = Value
        End Set
    End Property
    ''' <exclude/>
    Friend Overrides Function GetCustomXMLFields() As String
        Dim sRet As String = ""
        sRet &= GetXMLField("Text", Me.Text)
        sRet &= GetXMLField("FontSize", Me.FontSize)
        sRet &= GetXMLField("FontName", Me.FontName, DEFAULT_FNAME)
        sRet &= GetXMLField("ForeColor", Me.ForeColor)
        sRet &= GetXMLField("FontStyle", Me.FontStyle, DEFAULT_FSTYLE)
        Return sRet
    End Function
    ''' <exclude/>
    Friend Overrides Sub Render(ByVal g As Graphics, ByVal interactiveMode As Boolean)
        If Visible Then
            RenderBoundingPath(g, interactiveMode)
            If Me.BBoxAvailable.Width > 0 AndAlso Me.BBoxAvailable.Height > 0 Then
                Dim gs0 As Drawing2D.GraphicsState = g.Save
                Owner.SetGraphConfig(g)
                g.PageUnit = GraphicsUnit.Pixel
                Dim matrix As Drawing2D.Matrix = Owner.GetTransformationMatrix(False, Me.CanvasRotation)
                ' Prepend applies the note's own rotation about its top-left corner in
                ' annotation space, before the canvas scale and rotation.
                If Rotation <> 0 Then matrix.RotateAt(Rotation, New PointF(Me.Left, Me.Top), MatrixOrder.Prepend)
                g.Transform = matrix
                matrix.Dispose()
                Using penBorder As New Pen(Brushes.Black, 0.0! - 1.0!)
                    penBorder.Alignment = Drawing2D.PenAlignment.Outset
                    g.DrawPath(penBorder, Me.BoundingPath)
                End Using
                'Draw the shadow
                Dim shadowWidth As Single = 6.0! / Owner.GetCanvasResYEx
                Dim shadowDepth As Single = 2.0! / Owner.GetCanvasResYEx

                ' With a 100x50 box at the origin, width 6 and depth 2: the bottom strip is x
                ' 8..100, y 50..56, and the right strip is x 100..106, y 8..56.
                Dim rectBorderBottom As New RectangleF(Me.BBoxAvailable.Left + shadowWidth + shadowDepth, Me.BBoxAvailable.Top + Me.BBoxAvailable.Height, Me.BBoxAvailable.Width - (shadowWidth + shadowDepth), shadowWidth)
                Dim rectBorderRight As New RectangleF(Me.BBoxAvailable.Left + Me.BBoxAvailable.Width, Me.BBoxAvailable.Top + shadowWidth + shadowDepth, shadowWidth, Me.BBoxAvailable.Height - shadowDepth)

                ' Alpha 90 of 255 keeps the shadow translucent over the page.
                Using shadowBrush As New SolidBrush(Color.FromArgb(90, 0, 0, 0))
                    g.FillRectangle(shadowBrush, rectBorderBottom)
                    g.FillRectangle(shadowBrush, rectBorderRight)
                End Using

                ' Restores the state so the text pass starts again from the caller's
                ' transform.
                g.Restore(gs0)
            End If

            If Me.FontSize > 0 AndAlso Me.Visible AndAlso Me.Text.Length > 0 AndAlso Me.BBoxAvailable.Width > 0 AndAlso Me.BBoxAvailable.Height > 0 Then
                Dim gs As GraphicsState = g.Save
                Owner.SetGraphConfig(g)
                g.PageUnit = GraphicsUnit.Pixel
                Using matrix As Drawing2D.Matrix = Owner.GetTransformationMatrix(False, Me.CanvasRotation)
                    If Rotation <> 0 Then matrix.RotateAt(Rotation, New PointF(Me.Left, Me.Top), MatrixOrder.Prepend)
                    g.Transform = matrix
                    Dim sf As New StringFormat
                    ' Size is converted to inches. FontSize 14 with PhysicalResolution 1 gives
                    ' 14/72, about 0.194 inch.
                    Dim f As New Font(FontName, CSng(FontSize / Owner.PhysicalResolution / 72), Me.FontStyle, GraphicsUnit.Inch)
                    ' Opacity scales only the alpha. A 255 with 0.5 gives 127.5, which CByte
                    ' rounds to 128. An Opacity outside 0..1 makes CByte throw before the Try.
                    Dim sb As New SolidBrush(Color.FromArgb(CByte(ForeColor.A * Opacity), ForeColor.R, ForeColor.G, ForeColor.B))
                    ' DrawString errors are swallowed, while Finally still disposes the
                    ' objects and restores the graphics state.
                    Try
                        g.DrawString(Text, f, sb, Me.BBoxAvailable, sf)
                    Catch
                    Finally
                        sb.Dispose()
                        sf.Dispose()
                        f.Dispose()
                        g.Restore(gs)
                    End Try
                End Using
            End If
        End If
        ' Hit points are drawn even for hidden notes, under the caller's transform.
        If interactiveMode Then DrawHitPoints(g)
    End Sub
    ''' <summary>
    ''' Defaults are set before SetBounds, so the note starts as a filled yellow box with no
    ''' stroke and 14-point bold Arial text.
    ''' </summary>
    Friend Sub New(ByVal Owner As cAnnotationUnderLayer, ByVal iLeft As Single, ByVal iTop As Single, ByVal iWidth As Single, ByVal iHeight As Single)
        MyBase.New(Owner)
        Me.AnnotationType = TorreZoAnnotationType.AnnotationTypeStickyNote
        'init with defaults
        FontName = DEFAULT_FNAME
        FontStyle = DEFAULT_FSTYLE
        FillColor = Color.FromArgb(253, 253, 50)
        BorderWidth = 0
        Stroke = False
        Fill = True
        FontSize = DEFAULT_FSIZE
        Me.SetBounds(iLeft, iTop, iWidth, iHeight)
    End Sub
End Class

#End If
