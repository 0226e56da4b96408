' Draws a filled and stroked rectangle from a left, top, width and height box. The Shadows
' properties forward to the base, and also expose RadiusFactor, which the ellipse type leaves
' hidden. All drawing goes through the base RenderBoundingPath, followed by hit points in
' interactive mode. Serialization adds no fields of its own.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Public Class AnnotationRectangle
	Inherits Annotation

#Region "Public Properties"

	Public Shadows Property Opacity As Single
		Get
			Return MyBase.Opacity
		End Get
		Set(ByVal Value As Single)
			MyBase.Opacity = Value
		End Set
	End Property
	Public Shadows Property BorderWidth As Single
		Get
			Return MyBase.BorderWidth
		End Get
		Set(ByVal Value As Single)
			MyBase.BorderWidth = Value
		End Set
	End Property
	Public Shadows Property DashStyle As Drawing2D.DashStyle
		Get
			Return MyBase.DashStyle
		End Get
		Set(ByVal Value As Drawing2D.DashStyle)
			MyBase.DashStyle = Value
		End Set
	End Property
	Public Shadows Property DashCap As Drawing2D.DashCap
		Get
			Return MyBase.DashCap
		End Get
		Set(ByVal Value As Drawing2D.DashCap)
			MyBase.DashCap = Value
		End Set
	End Property
	Public Shadows Property Stroke As Boolean
		Get
			Return MyBase.Stroke
		End Get
		Set(ByVal Value As Boolean)
			MyBase.Stroke = Value
		End Set
	End Property
	Public Shadows Property StrokeColor As Color
		Get
			Return MyBase.StrokeColor
		End Get
		Set(ByVal Value As Color)
			MyBase.StrokeColor = Value
		End Set
	End Property
	Public Shadows Property Fill As Boolean
		Get
			Return MyBase.Fill
		End Get
		Set(ByVal Value As Boolean)
			MyBase.Fill = Value
		End Set
	End Property
	Public Shadows Property FillColor As Color
		Get
			Return MyBase.FillColor
		End Get
		Set(ByVal Value As Color)
			MyBase.FillColor = Value
		End Set
	End Property
	''' <summary>
	''' Exposed so callers can round the corners; the constructor leaves its base default in place.
	''' </summary>
	Public Shadows Property RadiusFactor As Single
		Get
			Return MyBase.RadiusFactor
		End Get
		Set(ByVal Value As Single)
			MyBase.RadiusFactor = Value
		End Set
	End Property


#End Region

#Region "Friend Functions"

	Friend Sub New(ByVal Owner As cAnnotationUnderLayer, ByVal iLeft As Single, ByVal iTop As Single, ByVal iWidth As Single, ByVal iHeight As Single)
		MyBase.New(Owner)
		Me.AnnotationType = TorreZoAnnotationType.AnnotationTypeRectangle
		' Fill defaults to True here, unlike the ellipse, which sets only Stroke.
		Me.Fill = True
		Me.Stroke = True
		' SetBounds comes last, after the type and style flags are set.
		Me.SetBounds(iLeft, iTop, iWidth, iHeight)
	End Sub


	''' <summary>
	''' Perform the rendering of the Annotation over the Graphics g
	''' </summary>
	''' <param name="g"></param>
	''' <remarks></remarks>
	Friend Overrides Sub Render(ByVal g As Graphics, ByVal interactiveMode As Boolean)

		' RenderBoundingPath handles visibility and drawing; only the hit points are added here in
		' interactive mode.
		RenderBoundingPath(g, interactiveMode)

		If interactiveMode Then DrawHitPoints(g)
	End Sub


	Friend Overrides Function GetCustomXMLFields() As String
		' Returns no extra fields, so a rectangle is fully described by the base XML fields.
		Return ""
	End Function


#End Region

End Class
