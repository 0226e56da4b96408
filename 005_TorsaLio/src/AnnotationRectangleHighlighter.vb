''' <summary>
''' This class provides handling and rendering features for a rectangle highlighter annotation. Such annotations are always created in the context of the annotation underlayer feature.
''' </summary>
Public Class AnnotationRectangleHighlighter
    Inherits TorsaLio.Annotation

    ''' <summary>
    ''' Initializes a new instance of the AnnotationRectangleHighlighter class
    ''' </summary>
    ''' <param name="Owner">Annotation underlayer instance</param>
    ''' <param name="iLeft">Left</param>
    ''' <param name="iTop">Top</param>
    ''' <param name="iWidth">Width</param>
    ''' <param name="iHeight">Height</param>
    Friend Sub New(ByVal Owner As cAnnotationUnderLayer, ByVal iLeft As Single, ByVal iTop As Single, ByVal iWidth As Single, ByVal iHeight As Single)
        MyBase.New(Owner)
        ' The rectangle highlighter is drawn as fill only, with no border width of its own.
        Stroke = False
        Fill = True
        BorderWidth = 0
        MyBase.AnnotationType = GdPictureAnnotationType.AnnotationTypeRectangleHighlighter
        MyBase.SetBounds(iLeft, iTop, iWidth, iHeight)
    End Sub

    ''' <summary>
    ''' The rectangle is painted as a single thick GDI line through its middle. The pen width equals
    ''' the rectangle's height on screen, so the stroke covers the rectangle's area.
    ''' </summary>
    Friend Overrides Sub Render(ByVal g As System.Drawing.Graphics, ByVal interactiveMode As Boolean)
        Dim hpen As IntPtr = Nothing
        Dim hOldPen As IntPtr = Nothing
        Dim hdc As IntPtr = Nothing
        Dim pt() As PointF = Nothing
        If Me.Visible Then
            Try
                Using M As Drawing2D.Matrix = Me.Owner.GetTransformationMatrix(False, Me.CanvasRotation)
                    Dim iBorderWidth As Integer = 0

                    ReDim pt(1)
                    pt(0) = New PointF(0, 0)
                    pt(1) = New PointF(Me.Width, Me.Height)
                    M.TransformPoints(pt)
                    ' The pen width is the screen-space vertical distance between the transformed
                    ' (0,0) and (Width, Height). For example, a matrix scale of 2 with Height=15
                    ' gives 30.
                    iBorderWidth = CInt(pt(1).Y - pt(0).Y)

                    'compute screen bounding box of rectangle
                    Dim lCanvasRotation As Integer = Me.CanvasRotation
                    ' The annotation's own CanvasRotation is added to the owner's rotation in
                    ' degrees. RotateFlipType values that are not listed add nothing.
                    Select Case Me.Owner.CanvasRotation
                        Case RotateFlipType.Rotate90FlipNone : lCanvasRotation += 90
                        Case RotateFlipType.Rotate180FlipNone : lCanvasRotation += 180
                        Case RotateFlipType.Rotate270FlipNone : lCanvasRotation += 270
                    End Select
                    ' For example, 180 plus Rotate270FlipNone gives 450, which becomes 90 and so
                    ' selects the portrait branch. A total of 90+270=360 is left as 360 and takes
                    ' the landscape branch.
                    If lCanvasRotation > 360 Then
                        lCanvasRotation -= 360
                    End If

                    ' At 90 or 270 degrees the line runs from top-middle to bottom-middle, so the
                    ' pen width still spans the rectangle's screen height.
                    If lCanvasRotation = 90 Or lCanvasRotation = 270 Then
                        'portrait
                        ReDim pt(1)
                        pt(0) = Me.m_EditPoints(1) 'MiddleTopPoint
                        pt(1) = Me.m_EditPoints(5) 'MiddleBottomPoint
                    Else
                        'landscape
                        ReDim pt(1)
                        pt(0) = Me.m_EditPoints(7) 'MiddleLeftPoint
                        pt(1) = Me.m_EditPoints(3) 'MiddleRightPoint
                    End If

                    ' The chosen middle edit points are mapped into screen coordinates with the
                    ' same matrix that gave the pen width.
                    M.TransformPoints(pt)

                    hdc = g.GetHdc
                    SetROP2(hdc, 9)

                    Dim lb As LOGBRUSH = Nothing
                    With lb
                        .lbStyle = 0
                        ' Only the RGB of FillColor reaches the pen, so its alpha is ignored.
                        .lbColor = RGB(Me.FillColor.R, Me.FillColor.G, Me.FillColor.B)
                        .lbHatch = 0
                    End With
                    hpen = ExtCreatePen(66048, iBorderWidth, lb, 0, Nothing)

                    hOldPen = SelectObject(hdc, hpen)

                    MoveToEx(hdc, Math.Round(pt(0).X), pt(0).Y, Nothing)
                    LineTo(hdc, pt(1).X, pt(1).Y)
                End Using
            Catch
            Finally
                ' Cleanup follows the same order as the freehand highlighter: restore the old pen,
                ' delete the new pen, then release the HDC.
                If hOldPen <> Nothing Then
                    SelectObject(hdc, hOldPen)
                End If
                If hpen <> Nothing Then
                    DeleteObject(hpen)
                End If
                If hdc <> Nothing Then
                    g.ReleaseHdc(hdc)
                End If
            End Try
        End If
        'Optionnal rendering of interactive features (selection, handles, hitpoints) in the context of annotations created in Interactive Mode
        If interactiveMode AndAlso Selected Then DrawBBox(g, True)
        If interactiveMode Then DrawHitPoints(g)
    End Sub

    Friend Overrides Function GetCustomXMLFields() As String
        ' This annotation adds no XML fields of its own.
        Return ""
    End Function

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
