' Base class for editable annotations drawn over a viewer canvas. It holds each annotation's
' geometry (center Left/Top, Width/Height, Rotation), style, permissions and path points, and
' writes the shared fields to XML. Geometry setters follow one pattern: SaveBBoxState records the
' current on-screen pixel rectangle, the field changes, the owning cAnnotationUnderLayer is
' flagged HasEdited, and Refresh recomputes the box and path and invalidates the viewer.
' Subclasses supply Render and GetCustomXMLFields, and ToXML wraps both field groups in one
' Annotation element. Hit-testing, handle drawing and box drawing map image coordinates to screen
' pixels through the owner's transformation matrix, prepending the annotation's rotation about its
' center.
Imports System.Drawing.Drawing2D

Partial Public MustInherit Class Annotation
  ''' <summary>
  ''' Half-size, in screen pixels at zoom 1 or below, of the square around an edit handle that
  ''' IsOnPoint treats as a hit. It is scaled up by the canvas zoom.
  ''' </summary>
  Private Const POS_PRECISION As Integer = 5
  Private Const HIT_RAY_UNIT As Integer = 8

#Region "Internal properties"

  ''' <summary>
  ''' Numeric codes of the annotation kinds. Undefined is -1 and the defined kinds run from 0 to 15.
  ''' </summary>
  Public Enum GdPictureAnnotationType
    AnnotationTypeUndefined = -1
    AnnotationTypeRubberStamp = 0
    AnnotationTypeRectangle = 1
    AnnotationTypeRectangleHighlighter = 2
    AnnotationTypeLine = 3
    AnnotationTypeLineArrow = 4
    AnnotationTypeConnectedLines = 5
    AnnotationTypeEllipse = 6
    AnnotationTypeEmbeddedImage = 7
    AnnotationTypeText = 8
    AnnotationTypeStickyNote = 9
    AnnotationTypeFreeHand = 10
    AnnotationTypeFreeHandHighlighter = 11
    AnnotationTypeFreeHandPolygon = 12
    AnnotationTypeLink = 13
    AnnotationTypePolygon = 14
    AnnotationTypeRuler = 15
  End Enum

  Enum UnitMode
    Pixel
    Inch '96 pixels
    Centimeter '37,7952748 pixels
    Millimeter '3,77952748 pixels
  End Enum

  ''' <summary>
  ''' Tells apart the kinds that get special handling: line-arrow pens, forced ellipse radius, and
  ''' extra invalidation margins for sticky notes and rulers. It is written to XML as its name.
  ''' </summary>
  Private m_AnnotationType As TorreZoAnnotationType
  ''' <summary>
  ''' m_Left and m_Top are the center of the bounding box, not its corner. LeftBound, TopBound and
  ''' the other bound properties derive the edges from them by subtracting or adding half the size.
  ''' </summary>
  Private m_Left As Single
  Private m_Top As Single
  Private m_Width As Single
  Private m_Height As Single
  Private m_Rotation As Single
  ''' <summary>
  ''' Multiplies the alpha of the stroke and fill colors when pens and brushes are built, so 0.5
  ''' halves each color's own alpha.
  ''' </summary>
  Private m_Opacity As Single
  Private m_StrokeColor As Color
  Private m_FillColor As Color
  Private m_BorderWidth As Single
  Private m_RadiusFactor As Single
  Private m_Author As String
  Private m_Subject As String
  Private m_CreationTime As Date
  Private m_ModificationTime As Date
  Private m_CanMove As Boolean
  Private m_CanResize As Boolean
  Private m_CanRotate As Boolean
  Private m_CanSelect As Boolean
  Private m_Visible As Boolean
  Private m_Fill As Boolean
  Private m_Stroke As Boolean
  Private m_DashStyle As DashStyle
  Private m_DashCap As DashCap
  Private m_StartCap As LineCap
  Private m_EndCap As LineCap
  Private m_LineJoin As LineJoin
  Private m_Zorder As Integer
  Private m_Tag As String
  Private m_FlipX As Boolean
  Private m_FlipY As Boolean
  Private m_Image As Bitmap
  Private m_Orientation As Integer
  Private m_Text As String
  Private m_FontName As String
  Private m_ForeColor As Color
  Private m_HoverForeColor As Color
  Private m_MeasurementUnit As UnitMode
  Private m_FontStyle As FontStyle
  Private m_FontSize As Single
  Private m_HoverFontStyle As FontStyle
  Private m_ArrowWidth As Single
  Private m_ArrowHeight As Single
  Private m_ArrowFilled As Boolean
  Private m_Printable As Boolean
  Private m_PreventBurning As Boolean
  Private m_CanvasRotation As Integer
  ''' <summary>
  ''' Path points in image space. After FlattenPoints they are relative to the box's top-left
  ''' corner, which lets UpdateWidth and UpdateHeight resize the shape by plain multiplication.
  ''' </summary>
  Private m_Points() As PointF
  Private m_PointsCount As Integer
  Private m_Link As String

  Private m_RenderHover As Boolean
  Private m_ClosePath As Boolean
  ''' <summary>
  ''' Once True, the points are relative to the box, so AddPoint and UpdateLastPoint stop
  ''' re-deriving the bounds from them.
  ''' </summary>
  Private m_PointsFlattened As Boolean
  ''' <summary>
  ''' When True, Refresh still recomputes the box and path but skips invalidating the viewer.
  ''' </summary>
  Private m_LockRendering As Boolean
  ''' <summary>
  ''' Until this is True, Refresh does nothing and RenderBoundingPath draws nothing. Properties can
  ''' therefore be set while loading without repainting.
  ''' </summary>
  Private m_Loaded As Boolean
  ''' <summary>
  ''' Shape outline in image space without rotation. Fill, stroke and hit tests transform it with
  ''' the rotation prepended.
  ''' </summary>
  Private m_BoundingPath As Drawing2D.GraphicsPath
  Private m_Selected As Boolean
  ''' <summary>
  ''' Handle positions in image space, read at indexes 0 to 8. Indexes 0 to 7 are the resize
  ''' handles, where i and i+4 face each other, and index 8 is the rotation handle.
  ''' </summary>
  Friend m_EditPoints() As PointF
  Private m_BBox As RectangleF
  Private m_BBoxAvailable As RectangleF
  Private m_Owner As cAnnotationUnderLayer
  ''' <summary>
  ''' Screen rectangle captured by SaveBBoxState before a change. Refresh(True) uses it so the area
  ''' the annotation leaves is repainted along with the area it moves to.
  ''' </summary>
  Private m_BakBBoxPix As Rectangle

#End Region

  ''' <summary>
  ''' Draws the annotation. interactiveMode tells subclasses whether editing decorations such as the
  ''' selection box should be drawn.
  ''' </summary>
  Friend MustOverride Sub Render(ByVal g As Graphics, ByVal interactiveMode As Boolean)

  ''' <summary>
  ''' Returns the subclass-specific XML lines that ToXML appends after the shared fields.
  ''' </summary>
  Friend MustOverride Function GetCustomXMLFields() As String

#Region "Properties"

  <System.ComponentModel.Description("The date and time when the annotation was created. IE: '29-Mar-11 12:36 PM'")>
  Public Property CreationTime As Date
    Get
      Return m_CreationTime
    End Get
    Set(ByVal value As Date)
      m_CreationTime = value
      ' The setter has no equality check, so assigning the same date still marks the owner as
      ' edited. Like most setters here it dereferences m_Owner, so Owner must be assigned before
      ' any property is set.
      Me.m_Owner.HasEdited = True
    End Set
  End Property

  <System.ComponentModel.Description("The date and time when the annotation was modified. IE: '29-Mar-11 12:36 PM'")>
  Public Property ModificationTime As Date
    Get
      Return m_ModificationTime
    End Get
    Set(value As Date)
      m_ModificationTime = value
      Me.m_Owner.HasEdited = True
    End Set
  End Property

  <System.ComponentModel.Description("Determines if the annotation is visible or not")>
  Public Property Visible As Boolean
    Get
      Return m_Visible
    End Get
    Set(value As Boolean)
      ' The repaint uses only the current rectangle, because showing or hiding does not move the
      ' box.
      If m_Visible <> value Then
        m_Visible = value
        Me.m_Owner.HasEdited = True
        Refresh(False)
      End If
    End Set
  End Property

  <System.ComponentModel.Description("The rotation of the annotation, in degrees, in the range [0;360]")>
  Public Overloads Property Rotation As Single
    Get
      Return m_Rotation
    End Get
    Set(ByVal Value As Single)
      ' The value is normalized into [0;360]. For example, 370 becomes 10, -30 becomes 330, and
      ' -360 becomes 0. 720 loops down to 360, which is kept because the loop only runs while the
      ' value exceeds 360.
      If Value = m_Rotation Then Exit Property
      ' The rectangle is captured before the change so Refresh(True) can also repaint the area the
      ' rotated shape no longer covers.
      SaveBBoxState()
      If Value >= 0 Then
        While Value > 360
          Value = Value - 360
        End While
        m_Rotation = Value
      Else
        While Value < -360
          Value = Value + 360
        End While
        m_Rotation = 360 + Value
      End If
      Me.m_Owner.HasEdited = True
      Refresh(True)
    End Set
  End Property

  <System.ComponentModel.Description("Specifies the the order in which the annotation is rendered from front to back. The annotation having the higher Zorder will be displayed in front of all others")>
  Public Property Zorder As Integer
    Get
      Return m_Zorder
    End Get
    Set(value As Integer)
      ' Negative values are stored as 0. The check below then compares the clamped value, so
      ' setting -5 when Zorder is already 0 does nothing.
      value = Math.Max(value, 0)
      If m_Zorder <> value Then
        m_Zorder = value
        Me.m_Owner.HasEdited = True
        Refresh(False)
      End If
    End Set
  End Property

  <System.ComponentModel.Description("Stores arbitrary value that can be used to store optional information about the annotation")>
  Public Property Tag As String
    Get
      Return m_Tag
    End Get
    Set(value As String)
      ' VB string comparison treats Nothing and "" as equal, so switching between them does not
      ' mark the annotation as edited.
      If m_Tag <> value Then
        m_Tag = value
        Me.m_Owner.HasEdited = True
      End If
    End Set
  End Property

  <System.ComponentModel.Description("The name of the author who created the annotation")>
  Public Property Author As String
    Get
      Return m_Author
    End Get
    Set(value As String)
      If m_Author <> value Then
        m_Author = value
        Me.m_Owner.HasEdited = True
      End If
    End Set
  End Property

  <System.ComponentModel.Description("The subject of the annotation, if any")>
  Public Property Subject As String
    Get
      Return m_Subject
    End Get
    Set(value As String)
      If m_Subject <> value Then
        Me.m_Owner.HasEdited = True
        m_Subject = value
      End If
    End Set
  End Property


  <System.ComponentModel.Description("Left position, in inches, of the middle point of the bounding box of the annotation")>
  Public Property Left As Single
    Get
      Return m_Left
    End Get
    Set(ByVal Value As Single)
      ' Left and Top move the center directly, without touching points or handles. Refresh(True)
      ' then rebuilds the box and repaints both the old and new area.
      If m_Left <> Value Then
        SaveBBoxState()
        m_Left = Value
        Me.m_Owner.HasEdited = True
        Refresh(True)
      End If
    End Set
  End Property

  <System.ComponentModel.Description("Top position, in inches, of the middle point of the bounding box of the annotation")>
  Public Property Top As Single
    Get
      Return m_Top
    End Get
    Set(ByVal Value As Single)
      If m_Top <> Value Then
        SaveBBoxState()
        m_Top = Value
        Me.m_Owner.HasEdited = True
        Refresh(True)
      End If
    End Set
  End Property

  <System.ComponentModel.Description("Width, in inches, of the bounding box of the annotation")>
  Public Property Width As Single
    Get
      Return m_Width
    End Get
    Set(ByVal Value As Single)
      ' A negative width is stored as 0 before the comparison. UpdateWidth then rescales the path
      ' points by the ratio between the new and old width.
      Value = Math.Max(Value, 0)
      If m_Width <> Value Then
        SaveBBoxState()
        UpdateWidth(Value)
        Me.m_Owner.HasEdited = True
        Refresh(True)
      End If
    End Set
  End Property

  <System.ComponentModel.Description("Height, in inches, of the bounding box of the annotation")>
  Public Property Height As Single
    Get
      Return m_Height
    End Get
    Set(ByVal Value As Single)
      ' Clamped the same way as Width. UpdateHeight rescales the points' Y values by the height
      ' ratio.
      Value = Math.Max(Value, 0)
      If m_Height <> Value Then
        SaveBBoxState()
        UpdateHeight(Value)
        Me.m_Owner.HasEdited = True
        Refresh(True)
      End If
    End Set
  End Property

#Region "Permissions"

  <System.ComponentModel.Description("Defines if the annotation can be rotated in design time")>
  Public Property CanRotate As Boolean
    Get
      Return m_CanRotate
    End Get
    Set(ByVal Value As Boolean)
      If Value <> m_CanRotate Then
        m_CanRotate = Value
        Me.m_Owner.HasEdited = True
        ' The handles shown depend on these permissions, so a repaint is only needed while the
        ' annotation is selected and its handles are visible.
        If m_Selected Then Me.Refresh(False)
      End If
    End Set
  End Property

  <System.ComponentModel.Description("Defines if the annotation can be resized in design time")>
  Public Property CanResize As Boolean
    Get
      Return m_CanResize
    End Get
    Set(ByVal Value As Boolean)
      If Value <> m_CanResize Then
        m_CanResize = Value
        Me.m_Owner.HasEdited = True
        If m_Selected Then Me.Refresh(False)
      End If
    End Set
  End Property

  <System.ComponentModel.Description("Defines if the annotation can be moved in design time")>
  Public Property CanMove As Boolean
    Get
      Return m_CanMove
    End Get
    Set(ByVal Value As Boolean)
      If Value <> m_CanMove Then
        m_CanMove = Value
        Me.m_Owner.HasEdited = True
        If m_Selected Then Me.Refresh(False)
      End If
    End Set
  End Property

  <System.ComponentModel.Description("Defines if the annotation can be selected in design time")>
  Public Property CanSelect As Boolean
    Get
      Return m_CanSelect
    End Get
    Set(ByVal Value As Boolean)
      If Value <> m_CanSelect Then
        m_CanSelect = Value
        Me.m_Owner.HasEdited = True
        ' Repaints only when selection becomes impossible, so a selected annotation's handles can
        ' be cleared from the screen.
        If Not m_CanSelect Then Me.Refresh(False)
      End If
    End Set
  End Property

  <System.ComponentModel.Description("Defines if the annotation is selected")>
  Public ReadOnly Property Selected As Boolean
    Get
      Return m_Selected
    End Get
  End Property

#End Region

  <System.ComponentModel.Description("Defines if the annotation is rendered during printing process")>
  Public Property Printable As Boolean
    Get
      Return m_Printable
    End Get
    Set(value As Boolean)
      ' Printing and burning flags only change output elsewhere, so the on-screen view is not
      ' refreshed.
      If m_Printable <> value Then
        Me.m_Owner.HasEdited = True
        m_Printable = value
      End If
    End Set
  End Property

  <System.ComponentModel.Description("Defines if during burning process, the annotation is prevented to be rendered")>
  Public Property PreventBurning As Boolean
    Get
      Return m_PreventBurning
    End Get
    Set(value As Boolean)
      If m_PreventBurning <> value Then
        Me.m_Owner.HasEdited = True
        m_PreventBurning = value
      End If
    End Set
  End Property

  ''' <summary>
  ''' Same value as the AnnotationType property, exposed publicly as a method.
  ''' </summary>
  Public Function GetAnnotationType() As TorreZoAnnotationType
    Return m_AnnotationType
  End Function

#End Region

  <System.ComponentModel.Description("Opacity (or blending level) of the annotation in the range [0;1]. 0 means full transparency, 1 means full opacity")>
  Friend Property Opacity As Single
    Get
      Return m_Opacity
    End Get
    Set(ByVal Value As Single)
      ' The comparison uses the raw value and the clamp happens afterwards, so 1.5 is stored as 1
      ' and -0.2 as 0.
      If Value = m_Opacity Then Exit Property
      m_Opacity = Math.Min(Math.Max(Value, 0), 1)
      Me.m_Owner.HasEdited = True
      Refresh(False)
    End Set
  End Property

  <System.ComponentModel.Description("The width, in inches, of each lines in stroking operations")>
  Friend Property BorderWidth As Single
    Get
      Return m_BorderWidth
    End Get
    Set(ByVal Value As Single)
      If Value <> m_BorderWidth Then
        SaveBBoxState()
        ' Border width feeds both the pen and the invalidation margin in GetBBoxPix, so the box
        ' state is saved before the change.
        m_BorderWidth = Math.Max(Value, 0)
        Me.m_Owner.HasEdited = True
        Refresh(True)
      End If
    End Set
  End Property

  <System.ComponentModel.Description("Determines if the annotation must be stroked or not")>
  Friend Property Stroke As Boolean
    Get
      Return m_Stroke
    End Get
    Set(ByVal Value As Boolean)
      If m_Stroke <> Value Then
        SaveBBoxState()
        m_Stroke = Value
        Me.m_Owner.HasEdited = True
        Refresh(True)
      End If
    End Set
  End Property

  <System.ComponentModel.Description("The color to be used for line painting of the annotation. The width of the stroked line is determined by the BorderWidth parameter")>
  Friend Property StrokeColor As Color
    Get
      Return m_StrokeColor
    End Get
    Set(ByVal Value As Color)
      ' Colors are compared by their ARGB value, so a named color and an unnamed color with the
      ' same components count as equal.
      If m_StrokeColor.ToArgb <> Value.ToArgb Then
        m_StrokeColor = Value
        Me.m_Owner.HasEdited = True
        Refresh(False)
      End If
    End Set
  End Property

  <System.ComponentModel.Description("Determines if the annotation must be filled or not")>
  Friend Property Fill As Boolean
    Get
      Return m_Fill
    End Get
    Set(ByVal Value As Boolean)
      If m_Fill <> Value Then
        SaveBBoxState()
        m_Fill = Value
        Me.m_Owner.HasEdited = True
        Refresh(True)
      End If
    End Set
  End Property

  <System.ComponentModel.Description("The color to be used for filling the annotation.")>
  Friend Property FillColor As Color
    Get
      Return m_FillColor
    End Get
    Set(ByVal Value As Color)
      If m_FillColor.ToArgb <> Value.ToArgb Then
        m_FillColor = Value
        Me.m_Owner.HasEdited = True
        Refresh(False)
      End If
    End Set
  End Property

  <System.ComponentModel.Description("The radius factor used to draw rounded borders, in the range [0;1]. 0 means: 0% rounded borders, 1 means 100% rounded")>
  Friend Property RadiusFactor As Single
    Get
      Return m_RadiusFactor
    End Get
    Set(ByVal Value As Single)
      ' Ellipses always use a factor of 1, whatever is passed. Other kinds are clamped to [0;1]
      ' after the comparison.
      If m_AnnotationType = TorreZoAnnotationType.AnnotationTypeEllipse Then Value = 1.0F
      If Value <> m_RadiusFactor Then
        SaveBBoxState()
        m_RadiusFactor = Math.Min(Math.Max(Value, 0), 1)
        Me.m_Owner.HasEdited = True
        Refresh(True)
      End If
    End Set
  End Property

  <System.ComponentModel.Description("The destination of the link")>
  Friend Property Link As String
    Get
      Return m_Link
    End Get
    Set(ByVal Value As String)
      ' Stored without marking the owner as edited and without a repaint.
      m_Link = Value
    End Set
  End Property

  <System.ComponentModel.Description("The image to be rendered")>
  Friend Property Image As Bitmap
    Get
      Return m_Image
    End Get
    Set(ByVal Value As Bitmap)
      ' The previous bitmap is disposed before replacement. The stored bitmap is a new copy of
      ' Value, so the caller keeps ownership of the one it passed and may dispose it.
      If m_Image IsNot Nothing Then
        m_Image.Dispose()
        m_Image = Nothing
      End If
      If (Value IsNot Nothing) Then _
        m_Image = New Bitmap(CType(Value, Image))
      Me.m_Owner.HasEdited = True
      Refresh(False)
    End Set
  End Property

  <System.ComponentModel.Description("The text to display")>
  Friend Property Text As String
    Get
      Return m_Text
    End Get
    Set(ByVal Value As String)
      ' Text, font and arrow settings change the rendered extent, so these setters save the old
      ' rectangle and repaint both old and new areas.
      If m_Text <> Value Then
        SaveBBoxState()
        m_Text = Value
        Me.m_Owner.HasEdited = True
        Refresh(True)
      End If
    End Set
  End Property

  <System.ComponentModel.Description("The name of the font to be used to render the text")>
  Friend Property FontName As String
    Get
      Return m_FontName
    End Get
    Set(ByVal Value As String)
      If m_FontName <> Value Then
        SaveBBoxState()
        m_FontName = Value
        Me.m_Owner.HasEdited = True
        Refresh(True)
      End If
    End Set
  End Property

  <System.ComponentModel.Description("The size of the font to be used to render the text")>
  Friend Property FontSize As Single
    Get
      Return m_FontSize
    End Get
    Set(ByVal Value As Single)
      If m_FontSize <> Value Then
        SaveBBoxState()
        m_FontSize = Value
        Me.m_Owner.HasEdited = True
        Refresh(True)
      End If
    End Set
  End Property

  <System.ComponentModel.Description("The style of the font to be used to render the text")>
  Friend Property FontStyle As FontStyle
    Get
      Return m_FontStyle
    End Get
    Set(ByVal Value As FontStyle)
      If m_FontStyle <> Value Then
        SaveBBoxState()
        m_FontStyle = Value
        Me.m_Owner.HasEdited = True
        Refresh(True)
      End If
    End Set
  End Property

  <System.ComponentModel.Description("The style of the font to be used to render the hovered text")>
  Friend Property HoverFontStyle As FontStyle
    Get
      Return m_HoverFontStyle
    End Get
    Set(ByVal Value As FontStyle)
      If m_HoverFontStyle <> Value Then
        SaveBBoxState()
        m_HoverFontStyle = Value
        Me.m_Owner.HasEdited = True
        Refresh(True)
      End If
    End Set
  End Property

  <System.ComponentModel.Description("The width of the arrow, in inches")>
  Friend Property ArrowWidth As Single
    Get
      Return m_ArrowWidth
    End Get
    Set(ByVal Value As Single)
      If m_ArrowWidth <> Value Then
        SaveBBoxState()
        m_ArrowWidth = Value
        Me.m_Owner.HasEdited = True
        Refresh(True)
      End If
    End Set
  End Property

  <System.ComponentModel.Description("The height of the arrow, in inches")>
  Friend Property ArrowHeight As Single
    Get
      Return m_ArrowHeight
    End Get
    Set(ByVal Value As Single)
      If m_ArrowHeight <> Value Then
        SaveBBoxState()
        m_ArrowHeight = Value
        Me.m_Owner.HasEdited = True
        Refresh(True)
      End If
    End Set
  End Property

  <System.ComponentModel.Description("Defines if the arrow must be filled or not")>
  Friend Property ArrowFilled As Boolean
    Get
      Return m_ArrowFilled
    End Get
    Set(ByVal Value As Boolean)
      If m_ArrowFilled <> Value Then
        SaveBBoxState()
        m_ArrowFilled = Value
        Me.m_Owner.HasEdited = True
        Refresh(True)
      End If
    End Set
  End Property

  <System.ComponentModel.Description("Defines the color of the font")>
  Friend Property ForeColor As Color
    Get
      Return m_ForeColor
    End Get
    Set(ByVal Value As Color)
      If m_ForeColor.ToArgb <> Value.ToArgb Then
        m_ForeColor = Value
        Me.m_Owner.HasEdited = True
        Refresh(False)
      End If
    End Set
  End Property

  <System.ComponentModel.Description("Defines the color of the font when the text is hovered")>
  Friend Property HoverForeColor As Color
    Get
      Return m_HoverForeColor
    End Get
    Set(ByVal Value As Color)
      If m_HoverForeColor.ToArgb <> Value.ToArgb Then
        m_HoverForeColor = Value
        Me.m_Owner.HasEdited = True
        Refresh(False)
      End If
    End Set
  End Property

  <System.ComponentModel.Description("Defines the measurement unit used")>
  Friend Property MeasurementUnit As UnitMode
    Get
      Return m_MeasurementUnit
    End Get
    Set(ByVal Value As UnitMode)
      If m_MeasurementUnit <> Value Then
        SaveBBoxState()
        m_MeasurementUnit = Value
        Me.m_Owner.HasEdited = True
        Refresh(True)
      End If
    End Set
  End Property

  <System.ComponentModel.Description("Defines the cap style used at the end of lines drawn")>
  Friend Property EndCap As LineCap
    Get
      Return m_EndCap
    End Get
    Set(ByVal Value As LineCap)
      If m_EndCap <> Value Then
        SaveBBoxState()
        m_EndCap = Value
        Me.m_Owner.HasEdited = True
        Refresh(True)
      End If
    End Set
  End Property

  <System.ComponentModel.Description("Defines the cap style used at the start of lines drawn")>
  Friend Property StartCap As LineCap
    Get
      Return m_StartCap
    End Get
    Set(ByVal Value As LineCap)
      If m_StartCap <> Value Then
        SaveBBoxState()
        m_StartCap = Value
        Me.m_Owner.HasEdited = True
        Refresh(True)
      End If
    End Set
  End Property

  <System.ComponentModel.Description("Defines the the join style for the ends of two consecutive lines drawn")>
  Friend Property LineJoin As LineJoin
    Get
      Return m_LineJoin
    End Get
    Set(ByVal Value As LineJoin)
      If m_LineJoin <> Value Then
        SaveBBoxState()
        m_LineJoin = Value
        Me.m_Owner.HasEdited = True
        Refresh(True)
      End If
    End Set
  End Property

  <System.ComponentModel.Description("Determines the dash style for stroking operations")>
  Friend Property DashStyle As DashStyle
    Get
      Return m_DashStyle
    End Get
    Set(ByVal Value As DashStyle)
      If m_DashStyle <> Value Then
        SaveBBoxState()
        m_DashStyle = Value
        Me.m_Owner.HasEdited = True
        Refresh(True)
      End If
    End Set
  End Property

  <System.ComponentModel.Description("Determines the cap style for stroking operations whend DashStyle is different of Solid. Cap is used at the end of the dashes that make up dashed lines drawn")>
  Friend Property DashCap As DashCap
    Get
      Return m_DashCap
    End Get
    Set(ByVal Value As DashCap)
      If m_DashCap <> Value Then
        SaveBBoxState()
        m_DashCap = Value
        Me.m_Owner.HasEdited = True
        Refresh(True)
      End If
    End Set
  End Property

  <System.ComponentModel.Description("The points of the path of the annotation")>
  Friend Property Points As PointF()
    Get
      Return m_Points
    End Get
    Set(ByVal Value As PointF())
      ' The array is stored by reference, not copied, so later changes to the caller's array show
      ' through. The setter always marks the annotation as edited and repaints.
      SaveBBoxState()
      m_Points = Value
      Me.m_Owner.HasEdited = True
      Refresh(True)
    End Set
  End Property

  Friend Property AnnotationType As TorreZoAnnotationType
    Get
      Return m_AnnotationType
    End Get
    Set(ByVal Value As TorreZoAnnotationType)
      ' Set by subclasses or loaders. It causes no refresh and no edit flag.
      m_AnnotationType = Value
    End Set
  End Property

  Friend Property CanvasRotation As Integer
    Get
      Return m_CanvasRotation
    End Get
    Set(ByVal Value As Integer)
      ' Passed to the owner's GetTransformationMatrix by every drawing and hit-test method.
      ' Changing it triggers no refresh.
      m_CanvasRotation = Value
    End Set
  End Property

  Friend Property RenderHover As Boolean
    Get
      Return m_RenderHover
    End Get
    Set(ByVal Value As Boolean)
      ' Hover, close-path and internal selection state are display-only. They repaint but do not
      ' mark the document as edited.
      If Value <> m_RenderHover Then
        m_RenderHover = Value
        Refresh(False)
      End If
    End Set
  End Property

  Friend Property ClosePath As Boolean
    Get
      Return m_ClosePath
    End Get
    Set(ByVal Value As Boolean)
      If Value <> m_ClosePath Then
        m_ClosePath = Value
        Refresh(False)
      End If
    End Set
  End Property

  Friend ReadOnly Property BoundingPath As Drawing2D.GraphicsPath
    Get
      Return m_BoundingPath
    End Get
  End Property

  Friend Property Owner As cAnnotationUnderLayer
    Get
      Return m_Owner
    End Get
    Set(ByVal Value As cAnnotationUnderLayer)
      ' Must be set before any other setter runs, because nearly all setters and Refresh
      ' dereference m_Owner.
      m_Owner = Value
    End Set
  End Property

  Friend Property Selected_Internal As Boolean
    Get
      Return m_Selected
    End Get
    Set(ByVal Value As Boolean)
      ' Selection changes only what is drawn on top, so the repaint uses the current rectangle.
      If Value <> m_Selected Then
        m_Selected = Value
        Refresh(False)
      End If
    End Set
  End Property

  Friend Property Loaded As Boolean
    Get
      Return m_Loaded
    End Get
    Set(ByVal value As Boolean)
      m_Loaded = value
    End Set
  End Property

  Friend Property PointsFlattened As Boolean
    Get
      Return m_PointsFlattened
    End Get
    Set(ByVal Value As Boolean)
      m_PointsFlattened = Value
    End Set
  End Property

  Friend Property Orientation As Integer
    Get
      Return m_Orientation
    End Get
    Set(ByVal Value As Integer)
      If m_Orientation <> Value Then
        m_Orientation = Math.Min(Math.Max(Value, 0), 3) 'We limit the Orientation to values from 0 to 3
        Me.m_Owner.HasEdited = True
      End If
    End Set
  End Property

  Friend Property FlipX As Boolean
    Get
      Return m_FlipX
    End Get
    Set(ByVal Value As Boolean)
      ' Flips mark the annotation as edited but do not repaint here.
      If Value <> m_FlipX Then
        m_FlipX = Value
        Me.m_Owner.HasEdited = True
      End If
    End Set
  End Property

  Friend Property FlipY As Boolean
    Get
      Return m_FlipY
    End Get
    Set(ByVal Value As Boolean)
      If Value <> m_FlipY Then
        m_FlipY = Value
        Me.m_Owner.HasEdited = True
      End If
    End Set
  End Property

  Friend ReadOnly Property BBoxAvailable As RectangleF
    Get
      Return m_BBoxAvailable
    End Get
  End Property

#Region "Bounds"

  Private ReadOnly Property BBox As RectangleF
    Get
      Return m_BBox
    End Get
  End Property

  ''' <summary>
  ''' The bound properties are edge positions derived from the center and size. Their setters resize
  ''' from one edge while keeping the opposite handle where it was.
  ''' </summary>
  Private Property BottomBound As Single
    Get
      Return m_Top + m_Height / 2
    End Get
    Set(ByVal Value As Single)
      If Value = BottomBound Then Exit Property
      Dim newHeight, dX, dY As Single
      ' The new height is measured from the current top edge and never drops below
      ' POINT_SIZE_INCH. For example, Top 5 and Height 2 give TopBound 4; setting BottomBound to 7
      ' gives a height of 3.
      newHeight = Math.Max(Value - TopBound, POINT_SIZE_INCH)
      Dim P1, P2 As PointF
      ' Handle 0 is read before the resize and again after UpdateBBox has rebuilt the handles. The
      ' center is then moved by the difference, so handle 0 stays fixed on screen even when the
      ' box is rotated.
      P1 = Me.m_EditPoints(0)
      UpdateHeight(newHeight)
      UpdateBBox()
      P2 = Me.m_EditPoints(0)
      dX = P1.X - P2.X
      dY = P1.Y - P2.Y
      m_Left = m_Left + dX
      m_Top = m_Top + dY
      ' The box is rebuilt a second time because the center has just moved.
      UpdateBBox()
    End Set
  End Property

  Private Property LeftBound As Single
    Get
      Return m_Left - m_Width / 2
    End Get
    Set(ByVal Value As Single)
      If Value = LeftBound Then Exit Property
      Dim newWidth, dX, dY As Single
      ' The width grows by however far the left edge moves out. For example, Left 5 and Width 2
      ' give LeftBound 4; setting it to 3 gives a width of 3. Handle 2 is the anchor that is kept
      ' in place.
      newWidth = Math.Max(LeftBound - Value + m_Width, POINT_SIZE_INCH)
      Dim P1, P2 As PointF
      UpdateWidth(newWidth)
      P1 = Me.m_EditPoints(2)
      UpdateBBox()
      P2 = Me.m_EditPoints(2)
      dX = P1.X - P2.X
      dY = P1.Y - P2.Y
      m_Left = m_Left + dX
      m_Top = m_Top + dY
      UpdateBBox()
    End Set
  End Property

  Private Property TopBound As Single
    Get
      Return m_Top - m_Height / 2
    End Get
    Set(ByVal Value As Single)
      If Value = TopBound Then Exit Property
      Dim newHeight, dX, dY As Single
      ' The height grows by however far the top edge moves up, with a floor of POINT_SIZE_INCH.
      ' Handle 4, the mirror of handle 0, is kept in place.
      newHeight = Math.Max(TopBound - Value + m_Height, POINT_SIZE_INCH)
      Dim P1, P2 As PointF
      UpdateHeight(newHeight)
      P1 = Me.m_EditPoints(4)
      Me.Height = newHeight
      UpdateBBox()
      P2 = Me.m_EditPoints(4)
      dX = P1.X - P2.X
      dY = P1.Y - P2.Y
      m_Left = m_Left + dX
      m_Top = m_Top + dY
      UpdateBBox()
    End Set
  End Property

  Private Property RightBound As Single
    Get
      Return m_Left + m_Width / 2
    End Get
    Set(ByVal Value As Single)
      If Value = RightBound Then Exit Property
      Dim newWidth, dX, dY As Single
      ' The width is measured from the current left edge. Handle 0 is the anchor, as in
      ' BottomBound.
      newWidth = Math.Max(Value - LeftBound, POINT_SIZE_INCH)
      Dim P1, P2 As PointF
      UpdateWidth(newWidth)
      P1 = Me.m_EditPoints(0)
      UpdateBBox()
      P2 = Me.m_EditPoints(0)
      dX = P1.X - P2.X
      dY = P1.Y - P2.Y
      m_Left = m_Left + dX
      m_Top = m_Top + dY
      UpdateBBox()
      Me.m_Owner.HasEdited = True
    End Set
  End Property

#End Region

#Region "Download private only"

  Friend Sub Move(ByVal dX As Single, ByVal dY As Single)
    ' A zero move returns early, so nothing is marked edited and nothing is repainted.
    If dX = 0 And dY = 0 Then Exit Sub
    SaveBBoxState()
    If dX <> 0 Then m_Left = m_Left + dX
    If dY <> 0 Then m_Top = m_Top + dY
    Me.m_Owner.HasEdited = True
    Refresh(True)
  End Sub

  ''' <summary>
  ''' Scales every point's X by the new-to-old width ratio. For example, 2 to 3 multiplies each X by
  ''' 1.5. This only keeps the shape inside the box when the points are relative to the box's left
  ''' edge, as FlattenPoints makes them.
  ''' </summary>
  Private Sub UpdateWidth(ByVal value As Single)
    Dim ratio As Single
    If Points IsNot Nothing Then
      'Scale width points of annotation
      ratio = value / m_Width
      For I As Integer = 0 To Points.Length - 1
        Points(I).X = Points(I).X * ratio
      Next
    End If
    m_Width = value
  End Sub

  ''' <summary>
  ''' Height counterpart of UpdateWidth, scaling each point's Y by the height ratio.
  ''' </summary>
  Private Sub UpdateHeight(ByVal value As Single)
    Dim ratio As Single
    If Points IsNot Nothing Then
      'Scale height points of annotation
      ratio = value / m_Height
      For I As Integer = 0 To Points.Length - 1
        Points(I).Y = Points(I).Y * ratio
      Next
    End If
    m_Height = value
  End Sub

  ''' <summary>
  ''' Moves each edge outward by the given amount, in the order left, top, right, bottom. Each bound
  ''' setter reads the geometry as the previous one left it.
  ''' </summary>
  Friend Sub EnlargeBounds(ByVal AddLeft As Single, ByVal AddTop As Single, ByVal AddRight As Single, ByVal AddBottom As Single)
    SaveBBoxState()
    LeftBound = LeftBound + AddLeft
    TopBound = TopBound + AddTop
    RightBound = RightBound + AddRight
    BottomBound = BottomBound + AddBottom
    Refresh(True)
  End Sub

  Private Function IsOnPoint(ByVal X As Integer, ByVal Y As Integer, ByVal Pnt As PointF) As Boolean
    ' The hit square grows with zoom but never shrinks below POS_PRECISION. For example, a zoom of
    ' 2 gives a range of 10, so a handle at (100,100) is hit for X and Y between 90 and 110.
    Dim CanvasRange As Integer = CInt(Math.Max(m_Owner.GetCanvasZoomEx, 1) * POS_PRECISION)
    Return (X >= (Pnt.X - CanvasRange)) AndAlso (X <= (Pnt.X + CanvasRange)) AndAlso
    (Y >= (Pnt.Y - CanvasRange)) AndAlso (Y <= (Pnt.Y + CanvasRange))
  End Function

  Private Sub SaveBBoxState()
    ' Called before any change that can move or resize the drawn area, so that Refresh(True) can
    ' repaint where the annotation used to be.
    m_BakBBoxPix = GetBBoxPix(True)
  End Sub

  Friend Sub Refresh(ByVal UseBackBBox As Boolean)
    ' Before loading, or without a viewer, even the box and path are not recomputed. Callers that
    ' need them earlier use SetBounds.
    If Not m_Loaded Then Exit Sub
    If m_Owner.GdViewer Is Nothing Then Exit Sub
    ' The box (and the handles read by the bound setters) is rebuilt before the path, and both
    ' before GetBBoxPix is called, so the invalidated rectangle reflects the new geometry.
    UpdateBBox()
    UpdateBoundingPath()
    If Not m_LockRendering AndAlso m_Owner.GdViewer IsNot Nothing Then
      If UseBackBBox Then
        ' Passes both the saved pre-change rectangle and the current one to GetRectsBounds, so the
        ' repaint covers the old and the new position.
        m_Owner.GdViewer.Invalidate(GetRectsBounds(m_BakBBoxPix, GetBBoxPix(True)))
      Else
        m_Owner.GdViewer.Invalidate(GetBBoxPix(True))
      End If
    End If
  End Sub

  Friend Function GetPen() As Pen
    ' Alpha is scaled by opacity: stroke alpha 200 with opacity 0.5 gives 100. The caller owns the
    ' returned pen and must dispose it.
    Dim ThePen As Pen = New Pen(Color.FromArgb(CByte(m_StrokeColor.A * m_Opacity), m_StrokeColor.R, m_StrokeColor.G, m_StrokeColor.B), m_BorderWidth)
    ThePen.DashCap = m_DashCap
    ThePen.DashStyle = m_DashStyle
    Select Case m_AnnotationType
      ' Arrow lines get a fresh AdjustableArrowCap at the end and ignore StartCap and EndCap.
      ' Every other kind uses the stored caps.
      Case TorreZoAnnotationType.AnnotationTypeLineArrow
        'DO NOT reuse CustomLineCap objects in different pens!!
        ThePen.EndCap = LineCap.Custom
        ThePen.CustomEndCap = New AdjustableArrowCap(m_ArrowWidth, m_ArrowHeight, m_ArrowFilled)
      Case Else
        ThePen.StartCap = m_StartCap
        ThePen.EndCap = m_EndCap
    End Select
    ThePen.LineJoin = m_LineJoin
    Return ThePen
  End Function

  ''' <summary>
  ''' Sets the geometry without saving state, marking the owner as edited or invalidating the
  ''' viewer. Width and height are floored at POINT_SIZE_INCH, so a zero-size box still has a hit
  ''' area.
  ''' </summary>
  Friend Sub SetBounds(ByVal lLeft As Single, ByVal lTop As Single, ByVal lWidth As Single, ByVal lHeight As Single)
    m_Left = lLeft
    m_Top = lTop
    m_Width = Math.Max(lWidth, POINT_SIZE_INCH)
    m_Height = Math.Max(lHeight, POINT_SIZE_INCH)
    UpdateBBox()
    UpdateBoundingPath()
  End Sub

  Friend Sub AddPoint(ByVal NewPoint As PointF)
    Dim PointsCount As Integer = GetPointsCount()
    ' ReDim Preserve on the Points property goes through its setter. Growing the array therefore
    ' already saves the box state, marks the annotation as edited and refreshes.
    ReDim Preserve Points(0 To PointsCount)
    Points(PointsCount) = NewPoint
    ' Until the points are flattened they are absolute, so the box is re-fitted to include the new
    ' point.
    If Not m_PointsFlattened Then UpdateBoundsByPoints()
    Refresh(False)
  End Sub

  Friend Sub SetPoints(ByVal NewPoints As PointF())
    ' Goes through the Points setter and then re-fits the box unconditionally, even if the points
    ' were flattened.
    Points = NewPoints
    UpdateBoundsByPoints()
  End Sub

  Friend Sub UpdateLastPoint(ByVal NewPoint As PointF)
    Dim PointsCount As Integer = GetPointsCount()
    ' With no points this is a no-op. Otherwise only the last point is replaced, which suits
    ' dragging the end of a shape being drawn.
    If PointsCount > 0 Then
      SaveBBoxState()
      m_Points(PointsCount - 1) = NewPoint
      If Not m_PointsFlattened Then UpdateBoundsByPoints()
      Refresh(True)
    End If
  End Sub

  Friend Function GetPointsCount() As Integer
    If Points Is Nothing Then
      Return 0
    Else
      Return Points.Length
    End If
  End Function

  ''' <summary>
  ''' Fits the box to the points' extremes. For example, (1,1) and (3,4) give width 2, height 3 and
  ''' center (2, 2.5). SetBounds then floors the size, so a single point yields a minimum-size box.
  ''' </summary>
  Friend Sub UpdateBoundsByPoints()
    Dim NewWidth, NewHeight As Single
    If m_Points IsNot Nothing Then
      Dim dLeft As Single = 0
      Dim dTop As Single = 0
      Dim dRight As Single = 0
      Dim dBottom As Single = 0
      For I As Integer = 0 To m_Points.Length - 1
        ' The first point seeds all four extremes. Starting from 0 would wrongly pull the box
        ' toward the origin.
        If (I > 0) Then
          dLeft = Math.Min(dLeft, m_Points(I).X)
          dTop = Math.Min(dTop, m_Points(I).Y)
          dRight = Math.Max(dRight, m_Points(I).X)
          dBottom = Math.Max(dBottom, m_Points(I).Y)
        Else
          dLeft = m_Points(I).X
          dTop = m_Points(I).Y
          dRight = m_Points(I).X
          dBottom = m_Points(I).Y
        End If
      Next
      NewWidth = dRight - dLeft
      NewHeight = dBottom - dTop
      SetBounds(dLeft + NewWidth / 2, dTop + NewHeight / 2, NewWidth, NewHeight)
    End If
  End Sub

  ''' <summary>
  ''' Converts absolute points to offsets from the box's top-left corner, once only because of the
  ''' flag. For example, center (5,5) with size 2x2 puts the corner at (4,4), so the point (4.5,6)
  ''' becomes (0.5,2).
  ''' </summary>
  Friend Sub FlattenPoints()
    If (Points IsNot Nothing) AndAlso (Not m_PointsFlattened) Then
      Dim dFlattenLeft As Single = m_Left - m_Width / 2
      Dim dFlattenTop As Single = m_Top - m_Height / 2
      For I As Integer = 0 To Points.Length - 1
        Points(I).X = Points(I).X - dFlattenLeft
        Points(I).Y = Points(I).Y - dFlattenTop
      Next
      m_PointsFlattened = True
    End If
  End Sub

  ''' <summary>
  ''' Gives the angle used to orient a handle's cursor or glyph: the canvas rotation, plus the
  ''' annotation rotation, plus a per-handle offset in 45-degree steps. For example, canvas 90,
  ''' rotation 30 and handle 0 give 435, which wraps to 75. Values above 360 are reduced, but 360
  ''' itself is kept.
  ''' </summary>
  Friend Function GetEditPointAngle(ByVal HintNo As Integer) As Single
    Dim Add As Single = 0
    Select Case m_Owner.CanvasRotation
      Case RotateFlipType.Rotate90FlipNone
        Add = 90
      Case RotateFlipType.Rotate180FlipNone
        Add = 180
      Case RotateFlipType.Rotate270FlipNone
        Add = 270
    End Select
    ' HintNo values outside 0 to 7, such as the rotation handle 8, add no offset.
    Select Case HintNo
      Case 0 : Add += Me.m_Rotation + 315
      Case 1 : Add += Me.m_Rotation
      Case 2 : Add += Me.m_Rotation + 45
      Case 3 : Add += Me.m_Rotation + 90
      Case 4 : Add += Me.m_Rotation + 135
      Case 5 : Add += Me.m_Rotation + 180
      Case 6 : Add += Me.m_Rotation + 225
      Case 7 : Add += Me.m_Rotation + 270
    End Select
    While Add > 360
      Add = Add - 360
    End While
    Return Add
  End Function

#End Region

  ''' <summary>
  ''' Returns the handle diametrically opposite HintNo (i and i+4). For any other HintNo, such as 8,
  ''' no case matches and the default empty PointF is returned.
  ''' </summary>
  Friend Function GetEditPointMirror(ByVal HintNo As Integer) As PointF
    Select Case HintNo

      Case 0 : Return Me.m_EditPoints(4)
      Case 1 : Return Me.m_EditPoints(5)
      Case 2 : Return Me.m_EditPoints(6)
      Case 3 : Return Me.m_EditPoints(7)

      Case 4 : Return Me.m_EditPoints(0)
      Case 5 : Return Me.m_EditPoints(1)
      Case 6 : Return Me.m_EditPoints(2)
      Case 7 : Return Me.m_EditPoints(3)
    End Select
  End Function

  ''' <summary>
  ''' Index form of GetEditPointMirror. Values outside 0 to 7 are returned unchanged, so 8 maps to
  ''' 8.
  ''' </summary>
  Friend Function GetEditPointMirrorEx(ByVal HintNo As Integer) As Integer
    Select Case HintNo

      Case 0 : Return 4
      Case 1 : Return 5
      Case 2 : Return 6
      Case 3 : Return 7

      Case 4 : Return 0
      Case 5 : Return 1
      Case 6 : Return 2
      Case 7 : Return 3
    End Select
    Return HintNo
  End Function

  ''' <summary>
  ''' For a corner handle (even index), returns the two corners beside it. For an odd HintNo, P1 and
  ''' P2 are left as the caller passed them.
  ''' </summary>
  Friend Sub GetEditPointAdjacent(ByVal HintNo As Integer, ByRef P1 As PointF, ByRef P2 As PointF)
    Select Case HintNo
      Case 0 : P1 = Me.m_EditPoints(6) : P2 = Me.m_EditPoints(2)
      Case 2 : P1 = Me.m_EditPoints(4) : P2 = Me.m_EditPoints(0)
      Case 4 : P1 = Me.m_EditPoints(2) : P2 = Me.m_EditPoints(6)
      Case 6 : P1 = Me.m_EditPoints(0) : P2 = Me.m_EditPoints(4)
    End Select
  End Sub

  ''' <summary>
  ''' Index form of GetEditPointAdjacent, with the same pairs and the same untouched outputs for odd
  ''' HintNo.
  ''' </summary>
  Friend Sub GetEditPointAdjacentEx(ByVal HintNo As Integer, ByRef P1 As Integer, ByRef P2 As Integer)
    Select Case HintNo
      Case 0 : P1 = 6 : P2 = 2
      Case 2 : P1 = 4 : P2 = 0
      Case 4 : P1 = 2 : P2 = 6
      Case 6 : P1 = 0 : P2 = 4
    End Select
  End Sub

  ''' <summary>
  ''' Draws handles only for a selected annotation, in page points with an identity transform. This
  ''' keeps the dots 8 points wide at any zoom or rotation.
  ''' </summary>
  Protected Sub DrawHitPoints(ByVal g As Graphics)
    If Not m_Selected Then Exit Sub
    Dim gs As Drawing2D.GraphicsState
    gs = g.Save()
    Me.Owner.SetGraphConfig(g)
    g.PageUnit = GraphicsUnit.Point
    g.Transform = New Drawing2D.Matrix
    Dim Width As Single = 8 'Points
    Using ImageToScreen As Drawing2D.Matrix = m_Owner.GetTransformationMatrix(False, CanvasRotation)
      ' The eight resize handles are drawn only when resizing is allowed and the owner is in
      ' editor mode.
      If m_CanResize AndAlso m_Owner.EditorMode Then
        For HintNo As Integer = 0 To 7
          Dim Pnt As PointF = TranslatePoint(ImageToScreen, Me.m_EditPoints(HintNo)) 'in pixels
          ' Converts a screen pixel to points: at a PhysicalResolution of 96, pixel 96 becomes 72
          ' points.
          Pnt.X = Pnt.X * 72 / m_Owner.PhysicalResolution
          Pnt.Y = Pnt.Y * 72 / m_Owner.PhysicalResolution
          g.FillEllipse(Brushes.Navy, Pnt.X - Width / 2, Pnt.Y - Width / 2, Width, Width)
        Next
      End If
      ' Handle 8 is the rotation handle and is drawn only when rotating is allowed.
      If m_CanRotate AndAlso m_Owner.EditorMode Then
        Dim Pnt As PointF = TranslatePoint(ImageToScreen, Me.m_EditPoints(8)) 'in pixels
        Pnt.X = Pnt.X * 72 / m_Owner.PhysicalResolution
        Pnt.Y = Pnt.Y * 72 / m_Owner.PhysicalResolution
        g.FillEllipse(Brushes.Navy, Pnt.X - Width / 2, Pnt.Y - Width / 2, Width, Width)
      End If
    End Using
    ' Restores the page unit and transform changed above, so later drawing on g is unaffected.
    g.Restore(gs)
  End Sub

  Friend Function GetXMLField(ByVal Field As String, ByVal Data As Single) As String
    ' Formats with the invariant culture to at most five decimals, with no trailing zeros, so
    ' files read the same on any locale. For example, 1.234567 is written as 1.23457 and 2 as 2.
    Return "               <" & Field & ">" & String.Format(Globalization.CultureInfo.InvariantCulture.NumberFormat, "{0:0.#####}", Data) & "</" & Field & ">" & vbCrLf
  End Function

  Friend Function GetXMLField(ByVal Field As String, ByVal Data As Integer) As String
    Return "               <" & Field & ">" & Data.ToString & "</" & Field & ">" & vbCrLf
  End Function

  Friend Function GetXMLField(ByVal Field As String, ByVal Data As PointF) As String
    Return "               <" & Field & ">{X=" & String.Format(Globalization.CultureInfo.InvariantCulture.NumberFormat, "{0:0.#####}", Data.X) & ", Y=" & String.Format(Globalization.CultureInfo.InvariantCulture.NumberFormat, "{0:0.#####}", Data.Y) & "}</" & Field & ">" & vbCrLf
  End Function

  ''' <summary>
  ''' Overloads that take a DefaultValue return "" when the data equals it. A reader must therefore
  ''' assume the default for a missing element.
  ''' </summary>
  Friend Function GetXMLField(ByVal Field As String, ByVal Data As Integer, ByVal DefaultValue As Integer) As String
    If Data <> DefaultValue Then
      Return "               <" & Field & ">" & Data.ToString & "</" & Field & ">" & vbCrLf
    Else
      Return ""
    End If
  End Function

  Friend Function GetXMLField(ByVal Field As String, ByVal Data As TorreZoAnnotationType) As String
    Return "               <" & Field & ">" & Data.ToString & "</" & Field & ">" & vbCrLf
  End Function

  Friend Function GetXMLField(ByVal Field As String, ByVal Data As DashStyle, ByVal DefaultValue As DashStyle) As String
    If Data <> DefaultValue Then
      Return "               <" & Field & ">" & Data.ToString & "</" & Field & ">" & vbCrLf
    Else
      Return ""
    End If
  End Function

  Friend Function GetXMLField(ByVal Field As String, ByVal Data As DashCap, ByVal DefaultValue As DashCap) As String
    If Data <> DefaultValue Then
      Return "               <" & Field & ">" & Data.ToString & "</" & Field & ">" & vbCrLf
    Else
      Return ""
    End If
  End Function

  Friend Function GetXMLField(ByVal Field As String, ByVal Data As LineCap, ByVal DefaultValue As LineCap) As String
    If Data <> DefaultValue Then
      Return "               <" & Field & ">" & Data.ToString & "</" & Field & ">" & vbCrLf
    Else
      Return ""
    End If
  End Function

  Friend Function GetXMLField(ByVal Field As String, ByVal Data As LineJoin, ByVal DefaultValue As LineJoin) As String
    If Data <> DefaultValue Then
      Return "               <" & Field & ">" & Data.ToString & "</" & Field & ">" & vbCrLf
    Else
      Return ""
    End If
  End Function

  Friend Function GetXMLField(ByVal Field As String, ByVal Data As FontStyle, ByVal DefaultValue As FontStyle) As String
    If Data <> DefaultValue Then
      Return "               <" & Field & ">" & Data.ToString & "</" & Field & ">" & vbCrLf
    Else
      Return ""
    End If
  End Function

  Friend Function GetXMLField(ByVal Field As String, ByVal Data As Color) As String
    ' Written as the signed 32-bit ARGB integer, so opaque red comes out as -65536.
    Return "               <" & Field & ">" & CType(Data.ToArgb, Integer).ToString & "</" & Field & ">" & vbCrLf
  End Function

  Private Function EscapeForXML(ByVal Data As String) As String
    Dim UnsafeChars() As Char = "<"">'&".ToCharArray
    ' Strings without any markup character are returned unchanged.
    If Data.IndexOfAny(UnsafeChars) = -1 Then Return Data
    ' "&" goes first; replacing it later would turn the "&" of the entities added below into
    ' "&amp;".
    Dim Temp As String = Replace(Data, "&", "&amp;")
    Temp = Replace(Temp, ">", "&gt;")
    Temp = Replace(Temp, "<", "&lt;")
    Temp = Replace(Temp, """", "&quot;")
    Return Replace(Temp, "'", "&apos;")
  End Function

  Friend Function GetXMLField(ByVal Field As String, ByVal Data As String) As String
    Return "               <" & Field & ">" & EscapeForXML(Data) & "</" & Field & ">" & vbCrLf
  End Function

  Friend Function GetXMLField(ByVal Field As String, ByVal Data As String, ByVal DefaultValue As String) As String
    If Data <> DefaultValue Then
      Return "               <" & Field & ">" & EscapeForXML(Data) & "</" & Field & ">" & vbCrLf
    Else
      Return ""
    End If
  End Function

  Friend Function GetXMLField(ByVal Field As String, ByVal Data As Boolean) As String
    Return "               <" & Field & ">" & Data.ToString & "</" & Field & ">" & vbCrLf
  End Function

  Friend Function GetXMLField(ByVal Field As String, ByVal Data As Date) As String
    ' Dates are written with Date.ToString, which uses the current culture's general format.
    Return "               <" & Field & ">" & Data.ToString & "</" & Field & ">" & vbCrLf
  End Function

  ''' <summary>
  ''' Emits the fields shared by every annotation, always in this order with Type first. DashStyle,
  ''' DashCap, StartCap, EndCap, LineJoin and CanvasRotation are left out when they equal their
  ''' defaults.
  ''' </summary>
  Friend Function GetInheritableXMLFields() As String
    Dim Temp As String = ""
    Temp &= GetXMLField("Type", Me.m_AnnotationType)
    Temp &= GetXMLField("Left", m_Left)
    Temp &= GetXMLField("Top", m_Top)
    Temp &= GetXMLField("Width", m_Width)
    Temp &= GetXMLField("Height", m_Height)
    Temp &= GetXMLField("Rotation", m_Rotation)
    Temp &= GetXMLField("Opacity", m_Opacity)
    Temp &= GetXMLField("StrokeColor", m_StrokeColor)
    Temp &= GetXMLField("FillColor", m_FillColor)
    Temp &= GetXMLField("BorderWidth", m_BorderWidth)
    Temp &= GetXMLField("RadiusFactor", m_RadiusFactor)
    Temp &= GetXMLField("Author", m_Author)
    Temp &= GetXMLField("Subject", m_Subject)
    Temp &= GetXMLField("CreationTime", m_CreationTime)
    Temp &= GetXMLField("ModificationTime", m_ModificationTime)
    Temp &= GetXMLField("CanMove", m_CanMove)
    Temp &= GetXMLField("CanResize", m_CanResize)
    Temp &= GetXMLField("CanRotate", m_CanRotate)
    Temp &= GetXMLField("CanSelect", m_CanSelect)
    Temp &= GetXMLField("Printable", m_Printable)
    Temp &= GetXMLField("PreventBurning", m_PreventBurning)
    Temp &= GetXMLField("Visible", m_Visible)
    Temp &= GetXMLField("Fill", m_Fill)
    Temp &= GetXMLField("Stroke", m_Stroke)
    Temp &= GetXMLField("DashStyle", m_DashStyle, DashStyle.Solid)
    Temp &= GetXMLField("DashCap", m_DashCap, DashCap.Flat)
    Temp &= GetXMLField("StartCap", m_StartCap, LineCap.Flat)
    Temp &= GetXMLField("EndCap", m_EndCap, LineCap.Flat)
    Temp &= GetXMLField("LineJoin", m_LineJoin, LineJoin.Miter)
    Temp &= GetXMLField("Zorder", m_Zorder)
    Temp &= GetXMLField("Tag", m_Tag)
    Temp &= GetXMLField("FlipX", m_FlipX)
    Temp &= GetXMLField("FlipY", m_FlipY)
    Temp &= GetXMLField("CanvasRotation", m_CanvasRotation, 0)
    Return Temp
  End Function

  Friend Function ToXML() As String
    Dim Temp As String = ""
    Temp &= "            <Annotation>" & vbCrLf
    Temp &= GetInheritableXMLFields()
    Temp &= GetCustomXMLFields()
    Temp &= "            </Annotation>" & vbCrLf
    Return Temp
  End Function

  Friend Overloads Sub RenderBoundingPath(ByVal g As Graphics, ByVal interactiveMode As Boolean)
    ' Hidden or not yet loaded annotations draw nothing, not even the selection box.
    If (Not m_Visible) OrElse (Not m_Loaded) Then Exit Sub
    ' With neither fill nor stroke, only the selection box further down can be drawn.
    If (Not m_Fill) And (Not m_Stroke) Then
      'Nothing to render
    Else
      Dim gs As Drawing2D.GraphicsState = g.Save
      Me.Owner.SetGraphConfig(g)
      g.PageUnit = GraphicsUnit.Pixel
      Using ImageToScreen As Drawing2D.Matrix = m_Owner.GetTransformationMatrix(False, CanvasRotation)
        If m_Rotation <> 0 Then
          ' Prepending the rotation turns the path about its center in image space before the
          ' image-to-screen mapping is applied.
          ImageToScreen.RotateAt(m_Rotation, New PointF(m_Left, m_Top), Drawing2D.MatrixOrder.Prepend)
        End If
        g.Transform = ImageToScreen
        If m_Fill Then
          ' Fill alpha is scaled by opacity the same way the pen's is in GetPen.
          Dim FillBrush As Brush = New SolidBrush(Color.FromArgb(CByte(m_FillColor.A * m_Opacity), m_FillColor.R, m_FillColor.G, m_FillColor.B))
          g.FillPath(FillBrush, Me.m_BoundingPath)
          FillBrush.Dispose()
        End If
        If m_Stroke AndAlso m_BorderWidth > 0 Then
          Dim ThePen As Pen = GetPen()
          Try
            ' Inset alignment keeps the stroke inside the path, so thick borders do not spill past
            ' the box used for invalidation and hit tests.
            ThePen.Alignment = Drawing2D.PenAlignment.Inset
            g.DrawPath(ThePen, Me.m_BoundingPath)
          Finally
            If ThePen IsNot Nothing Then CType(ThePen, IDisposable).Dispose()
          End Try
        End If
      End Using
      g.Restore(gs)
    End If
    ' In interactive mode a selected annotation also gets its rotated outline from DrawBBox.
    If interactiveMode And Me.m_Selected Then
      DrawBBox(g, True)
    End If
  End Sub

  ''' <summary>
  ''' Maps the unrotated box through the image-to-screen matrix and returns the bounding pixel
  ''' rectangle. With ForInvalidate it adds margins for stroke width, arrow caps, sticky-note
  ''' decoration and ruler text.
  ''' </summary>
  Friend Function GetBBoxPix(ByVal ForInvalidate As Boolean) As Rectangle
    With Me
      Using P As Drawing2D.GraphicsPath = New Drawing2D.GraphicsPath
        P.AddRectangle(Me.BBox)
        Using ImageToScreen As Drawing2D.Matrix = m_Owner.GetTransformationMatrix(False, CanvasRotation)
          Dim R As RectangleF = P.GetBounds(ImageToScreen)
          If ForInvalidate Then
            Dim X As Single
            Dim ArrowSize As Single
            ArrowSize = Math.Max(Math.Max(m_ArrowHeight, m_ArrowWidth), 5)
            ' The margin is at least 9 pixels and otherwise grows with border width times arrow
            ' size times the larger of the scaled X and Y resolutions. For example, border 0.02,
            ' arrow size 5 and scale 96 give 0.02*5*96+1 = 10.6.
            X = System.Math.Max(9, (m_BorderWidth * ArrowSize * System.Math.Max(m_Owner.GetCanvasResX * m_Owner.GetCanvasScaleX, m_Owner.GetCanvasResY * m_Owner.GetCanvasScaleY)) + 1)
            R.X = R.X - X
            R.Y = R.Y - X
            R.Width = R.Width + X * 2
            R.Height = R.Height + X * 2
            If m_AnnotationType = TorreZoAnnotationType.AnnotationTypeStickyNote Then
              ' Sticky notes get an extra 7 pixels per unit of zoom on each side.
              X = 7 * m_Owner.GetCanvasZoomEx
              R.X = R.X - X
              R.Y = R.Y - X
              R.Width = R.Width + X * 2
              R.Height = R.Height + X * 2
            ElseIf m_AnnotationType = TorreZoAnnotationType.AnnotationTypeRuler Then
              ' Ruler annotations are cast to AnnotationLine to get their label. The margin is
              ' then widened by the size of that text's path at the stored font.
              Dim RulerText As String = CType(Me, AnnotationLine).GetRulerText()
              Using FontFam As FontFamily = New FontFamily(FontName)
                Using Sf As StringFormat = New StringFormat
                  Using TextPath As Drawing2D.GraphicsPath = New Drawing2D.GraphicsPath
                    TextPath.AddString(RulerText, FontFam, Me.FontStyle, CType(Me.FontSize / 72, Single), New PointF, Sf)
                    If Rotation <> 0 Then
                      ' The rotation is prepended only after R has been computed, so it affects
                      ' the text measurement alone.
                      ImageToScreen.RotateAt(Rotation, New PointF(0, 0), Drawing2D.MatrixOrder.Prepend)
                    End If
                    Dim ro As RectangleF = TextPath.GetBounds(ImageToScreen)
                    R.X = R.X - ro.Width
                    R.Y = R.Y - ro.Height
                    R.Width = R.Width + ro.Width * 2
                    R.Height = R.Height + ro.Height * 2
                  End Using
                End Using
              End Using
            End If
          End If
          ' CInt rounds each coordinate to the nearest integer rather than truncating.
          Return New Rectangle(CInt(R.Left), CInt(R.Top), CInt(R.Width), CInt(R.Height))
        End Using
      End Using
    End With
  End Function

  Friend Sub DrawBBox(ByVal g As Graphics, ByVal ApplyTransformation As Boolean)
    Dim gs As Drawing2D.GraphicsState = g.Save
    ' The transformed branch draws the rotated outline in image space. The other branch draws the
    ' axis-aligned pixel rectangle from GetBBoxPix in raw screen pixels.
    If ApplyTransformation Then
      Me.Owner.SetGraphConfig(g)
      g.PageUnit = GraphicsUnit.Pixel
      Using ImageToScreen As Drawing2D.Matrix = m_Owner.GetTransformationMatrix(False, CanvasRotation)
        If m_Rotation <> 0 Then
          ImageToScreen.RotateAt(m_Rotation, New PointF(m_Left, m_Top), Drawing2D.MatrixOrder.Prepend)
        End If
        g.Transform = ImageToScreen
        Using p As Pen = New Pen(Color.FromArgb(255, 255, 0, 0))
          Using path As Drawing2D.GraphicsPath = New Drawing2D.GraphicsPath
            path.AddRectangle(New RectangleF(m_Left - m_Width / 2, m_Top - m_Height / 2, m_Width, m_Height))
            p.Width = -1
            g.DrawPath(p, path)
          End Using
        End Using
      End Using
    Else
      g.PageUnit = GraphicsUnit.Pixel
      g.ResetTransform()
      Dim P As Pen = New Pen(Brushes.Black, 1)
      Dim Path As Drawing2D.GraphicsPath = New Drawing2D.GraphicsPath
      Path.AddRectangle(GetBBoxPix(False))
      g.DrawPath(P, Path)
      Path.Dispose()
      P.Dispose()
    End If
    g.Restore(gs)
  End Sub

  ''' <summary>
  ''' Tests the handles in index order 0 to 8 and returns the first one hit, or -1 if none is hit.
  ''' Permissions are not checked here, so callers must honor CanResize and CanRotate themselves.
  ''' </summary>
  Friend Function IsOverEditPoints(ByVal x As Integer, ByVal y As Integer) As Integer
    Dim Found As Integer = -1
    Using ImageToScreen As Drawing2D.Matrix = m_Owner.GetTransformationMatrix(False, CanvasRotation)
      For HintNo As Integer = 0 To 8
        Dim P As PointF = TranslatePoint(ImageToScreen, Me.m_EditPoints(HintNo))
        If IsOnPoint(x, y, P) Then
          Found = HintNo
          Exit For
        End If
      Next
    End Using
    Return Found
  End Function


  Friend Function IsVisible(ByVal x As Integer, ByVal y As Integer) As Boolean
    ' The path is cloned so that transforming it for the test leaves the stored image-space path
    ' unchanged.
    Using P As Drawing2D.GraphicsPath = CType(m_BoundingPath.Clone, Drawing2D.GraphicsPath)
      Using ImageToScreen As Drawing2D.Matrix = m_Owner.GetTransformationMatrix(False, CanvasRotation)
        If m_Rotation <> 0 Then
          ImageToScreen.RotateAt(m_Rotation, New PointF(m_Left, m_Top), Drawing2D.MatrixOrder.Prepend)
        End If
        P.Transform(ImageToScreen)
        Dim isv As Boolean = P.IsVisible(x, y)
        ' A box whose width or height sits at the POINT_SIZE_INCH floor, such as a flat line, has
        ' almost no interior. It also counts as hit when the point is on one of its handles.
        If (Not isv) AndAlso (Width = POINT_SIZE_INCH Or Height = POINT_SIZE_INCH) Then
          isv = (IsOverEditPoints(x, y) <> -1)
        End If
        Return isv
      End Using
    End Using
  End Function

  Friend Function IsOutlineVisible(ByVal x As Integer, ByVal y As Integer) As Boolean
    Using P As Drawing2D.GraphicsPath = CType(m_BoundingPath.Clone, Drawing2D.GraphicsPath)
      Using ImageToScreen As Drawing2D.Matrix = m_Owner.GetTransformationMatrix(False, CanvasRotation)
        If m_Rotation <> 0 Then
          ImageToScreen.RotateAt(m_Rotation, New PointF(m_Left, m_Top), Drawing2D.MatrixOrder.Prepend)
        End If
        P.Transform(ImageToScreen)
        ' Pens.Black makes the hit band the width of a one-pixel outline around the transformed
        ' path.
        Return P.IsOutlineVisible(x, y, Pens.Black)
      End Using
    End Using
  End Function

End Class
