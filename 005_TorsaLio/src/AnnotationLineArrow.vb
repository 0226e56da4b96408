' Draws an arrow as a line whose start and end caps are fixed: through this type, the cap setters
' accept a value and drop it. The constructor lets AnnotationLine build the geometry, then sets
' arrow defaults and its own type. Serialization extends the line's fields with the three arrow
' settings.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Public Class AnnotationLineArrow
	Inherits AnnotationLine

#Region "Friend Functions"

#Region "Public Properties"

	''' <summary>
	''' The setter is empty and hidden from IntelliSense, so assigning StartCap through this type
	''' changes nothing.
	''' </summary>
	<EditorBrowsable(EditorBrowsableState.Never)> _
	Public Overloads Property StartCap As LineCap
		Get
			Return MyBase.StartCap
		End Get
		Set(ByVal Value As LineCap)
		End Set
	End Property

	<EditorBrowsable(EditorBrowsableState.Never)> _
	Public Overloads Property EndCap As LineCap
		Get
			Return MyBase.EndCap
		End Get
		Set(ByVal Value As LineCap)
		End Set
	End Property

	Public Shadows Property ArrowWidth As Single
		Get
			Return MyBase.ArrowWidth
		End Get
		Set(ByVal Value As Single)
			MyBase.ArrowWidth = Value
		End Set
	End Property
	Public Shadows Property ArrowHeight As Single
		Get
			Return MyBase.ArrowHeight
		End Get
		Set(ByVal Value As Single)
			MyBase.ArrowHeight = Value
		End Set
	End Property
	Public Shadows Property ArrowFilled As Boolean
		Get
			Return MyBase.ArrowFilled
		End Get
		Set(ByVal Value As Boolean)
			MyBase.ArrowFilled = Value
		End Set
	End Property

#End Region

	Friend Sub New(ByVal Owner As cAnnotationUnderLayer, ByVal iSrcLeft As Single, ByVal iSrcTop As Single, ByVal iDstLeft As Single, ByVal iDstTop As Single)
		MyBase.New(Owner, iSrcLeft, iSrcTop, iDstLeft, iDstTop)
		' Defaults to a filled arrowhead with width 3 and height 5, in whatever units the base
		' class uses for ArrowWidth and ArrowHeight.
		Me.ArrowWidth = 3
		Me.ArrowHeight = 5
		Me.ArrowFilled = True
		' Set after the base constructor, replacing the Line type it assigned.
		AnnotationType = TorreZoAnnotationType.AnnotationTypeLineArrow
	End Sub


	Friend Overrides Function GetCustomXMLFields() As String
		' The Orientation field comes first, followed by the three arrow fields.
		Dim sRet As String = MyBase.GetCustomXMLFields()
		sRet &= GetXMLField("ArrowWidth", Me.ArrowWidth)
		sRet &= GetXMLField("ArrowHeight", Me.ArrowHeight)
		sRet &= GetXMLField("ArrowFilled", Me.ArrowFilled)
		Return sRet
	End Function

#End Region

End Class
