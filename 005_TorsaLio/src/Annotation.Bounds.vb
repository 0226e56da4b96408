Imports System.Drawing.Drawing2D

' The constructor that the kinds of Annotation call, and the rebuilding of the bounding box, the
' edit handles and the bounding path.
Partial Public MustInherit Class Annotation

  ''' <summary>
  ''' Distance of the rotation handle (8) above the top edge, in screen pixels at zoom 1.
  ''' </summary>
  Private Const ROTATION_HANDLE_PIXELS As Integer = 20

  ''' <summary>
  ''' The defaults every kind starts from: visible, opaque, movable, resizable, rotatable and
  ''' selectable, a black solid outline, white fill, a 12 point Arial text, and the minimum size.
  ''' Each kind then sets its own type and fill/stroke choice.
  ''' </summary>
  Friend Sub New(ByVal Owner As cAnnotationUnderLayer)
    m_Owner = Owner
    m_Visible = True
    m_Opacity = 1
    m_CanMove = True
    m_CanResize = True
    m_CanRotate = True
    m_CanSelect = True
    m_Printable = True
    m_StrokeColor = Color.Black
    m_FillColor = Color.White
    m_BorderWidth = POINT_SIZE_INCH
    m_DashStyle = DashStyle.Solid
    m_DashCap = DashCap.Flat
    m_StartCap = LineCap.Flat
    m_EndCap = LineCap.Flat
    m_LineJoin = LineJoin.Miter
    m_ArrowWidth = 5
    m_ArrowHeight = 5
    m_ArrowFilled = True
    m_FontName = "Arial"
    m_FontSize = 12
    m_FontStyle = FontStyle.Regular
    m_ForeColor = Color.Black
    m_HoverForeColor = Color.Blue
    m_Text = ""
    m_Author = ""
    m_Subject = ""
    m_Tag = ""
    m_Link = ""
    m_CreationTime = Date.Now
    m_ModificationTime = m_CreationTime
    m_Width = POINT_SIZE_INCH
    m_Height = POINT_SIZE_INCH
    ReDim m_EditPoints(8)
    m_BoundingPath = New GraphicsPath
    If Owner IsNot Nothing Then m_CanvasRotation = Owner.CanvasRotation
    UpdateBBox()
    UpdateBoundingPath()
  End Sub

  ''' <summary>
  ''' Rebuilds the edit handles and the box around the annotation from its centre, size and
  ''' rotation (image coordinates, in inches). Handles run clockwise from the top-left corner:
  ''' 0 corner, 1 middle of the top edge, 2 corner, 3 right edge, 4 corner, 5 bottom edge,
  ''' 6 corner, 7 left edge; 8 is the rotation handle above the top edge. The box is the upright
  ''' rectangle around the turned corners.
  ''' </summary>
  Friend Sub UpdateBBox()
    Dim hw As Single = m_Width / 2
    Dim hh As Single = m_Height / 2
    Dim handleGap As Single = ROTATION_HANDLE_PIXELS * POINT_SIZE_INCH
    If m_Owner IsNot Nothing Then handleGap = handleGap / CSng(Math.Max(m_Owner.GetCanvasZoomEx, 0.01))
    Dim pts() As PointF = {
      New PointF(m_Left - hw, m_Top - hh), New PointF(m_Left, m_Top - hh), New PointF(m_Left + hw, m_Top - hh),
      New PointF(m_Left + hw, m_Top), New PointF(m_Left + hw, m_Top + hh), New PointF(m_Left, m_Top + hh),
      New PointF(m_Left - hw, m_Top + hh), New PointF(m_Left - hw, m_Top), New PointF(m_Left, m_Top - hh - handleGap)}
    If m_Rotation <> 0 Then
      Using m As New Matrix
        m.RotateAt(m_Rotation, New PointF(m_Left, m_Top))
        m.TransformPoints(pts)
      End Using
    End If
    If m_EditPoints Is Nothing OrElse m_EditPoints.Length < 9 Then ReDim m_EditPoints(8)
    Array.Copy(pts, m_EditPoints, 9)
    Dim minX As Single = pts(0).X, maxX As Single = pts(0).X, minY As Single = pts(0).Y, maxY As Single = pts(0).Y
    For i As Integer = 1 To 7
      minX = Math.Min(minX, pts(i).X) : maxX = Math.Max(maxX, pts(i).X)
      minY = Math.Min(minY, pts(i).Y) : maxY = Math.Max(maxY, pts(i).Y)
    Next
    m_BBox = New RectangleF(minX, minY, maxX - minX, maxY - minY)
    ' The annotation's own box before rotation, which the kinds drawing text or a picture fill
    ' (their transform turns it about the centre).
    m_BBoxAvailable = New RectangleF(m_Left - hw, m_Top - hh, m_Width, m_Height)
  End Sub

  ''' <summary>
  ''' Rebuilds the outline used for hit tests, in image coordinates and before rotation (the
  ''' tests turn it): the path through the points for the kinds drawn from points (relative to
  ''' the box once flattened), an ellipse for ellipses, otherwise the box.
  ''' </summary>
  Friend Sub UpdateBoundingPath()
    Dim path As New GraphicsPath
    Dim box As New RectangleF(m_Left - m_Width / 2, m_Top - m_Height / 2, m_Width, m_Height)
    Dim count As Integer = GetPointsCount()
    If count >= 2 Then
      Dim pts(count - 1) As PointF
      For i As Integer = 0 To count - 1
        pts(i) = m_Points(i)
        If m_PointsFlattened Then pts(i) = New PointF(pts(i).X + box.Left, pts(i).Y + box.Top)
      Next
      path.AddLines(pts)
      If m_ClosePath Then path.CloseFigure()
    ElseIf m_AnnotationType = GdPictureAnnotationType.AnnotationTypeEllipse Then
      path.AddEllipse(box)
    Else
      path.AddRectangle(box)
    End If
    If m_BoundingPath IsNot Nothing Then m_BoundingPath.Dispose()
    m_BoundingPath = path
  End Sub

End Class
