' Draws an ellipse annotation from a left, top, width and height box, with all drawing and storage
' left to the Annotation base. The Shadows properties only forward to the base members of the same
' name. The constructor fixes the shape state before calling SetBounds. Render then hands the
' whole job to RenderBoundingPath, and serialization adds nothing beyond the base fields. Render
' here matches AnnotationRectangle's, so any difference in the drawn shape comes from the state
' set in the constructor.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Public Class AnnotationEllipse
	Inherits Annotation


#Region "Public Properties"

	''' <summary>
	''' Read-only here, so callers can inspect the points but cannot replace them through this type.
	''' </summary>
	Public Shadows ReadOnly Property Points As PointF()
		Get
			Return MyBase.Points
		End Get
	End Property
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
	Public Shadows Property DashStyle As DashStyle
		Get
			Return MyBase.DashStyle
		End Get
		Set(ByVal Value As DashStyle)
			MyBase.DashStyle = Value
		End Set
	End Property
	Public Shadows Property DashCap As DashCap
		Get
			Return MyBase.DashCap
		End Get
		Set(ByVal Value As DashCap)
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


#End Region

#Region "Friend Subs"

	Friend Sub New(ByVal Owner As cAnnotationUnderLayer, ByVal iLeft As Single, ByVal iTop As Single, ByVal iWidth As Single, ByVal iHeight As Single)
		MyBase.New(Owner)
		' RadiusFactor 1 and the ellipse type are set before SetBounds, so the bounds are applied
		' to an annotation that already carries its final shape settings.
		RadiusFactor = 1
		AnnotationType = TorreZoAnnotationType.AnnotationTypeEllipse
		Stroke = True
		SetBounds(iLeft, iTop, iWidth, iHeight)
	End Sub


	''' <summary>
	''' Perform the rendering of the Annotation over the Graphics g
	''' </summary>
	''' <param name="g"></param>
	''' <remarks></remarks>
	Friend Overrides Sub Render(ByVal g As Graphics, ByVal interactiveMode As Boolean)

		' RenderBoundingPath is given interactiveMode as well, and only the hit points are added
		' here; no separate selection box is drawn, unlike the image and line annotations.
		RenderBoundingPath(g, interactiveMode)
		If interactiveMode Then DrawHitPoints(g)
	End Sub


	Friend Overrides Function GetCustomXMLFields() As String
		' An empty string means the ellipse writes no XML fields of its own beyond those the base
		' class writes.
		Return ""
	End Function

#End Region

End Class
