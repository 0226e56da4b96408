' Turns a line annotation into a ruler that shows its measured length. The constructor reuses
' AnnotationLine's geometry, then sets the unit, the default font and its own type. Because
' AnnotationLine.Render writes GetRulerText only when the type is Ruler, that type must be set
' here. The cap setters are hidden and discard values, as on the arrow. Serialization appends the
' unit and text settings to Orientation.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Public Class AnnotationRuler
	Inherits AnnotationLine
	Friend Sub New(ByVal Owner As cAnnotationUnderLayer, ByVal iSrcLeft As Single, ByVal iSrcTop As Single, ByVal iDstLeft As Single, ByVal iDstTop As Single, ByVal MeasurementUnit As UnitMode)
		MyBase.New(Owner, iSrcLeft, iSrcTop, iDstLeft, iDstTop)
		' Me. is needed because the parameter has the same name as the property.
		Me.MeasurementUnit = MeasurementUnit
		Me.FontName = DEFAULT_FNAME
		Me.FontStyle = DEFAULT_FSTYLE
		FillColor = Color.White
		Stroke = False
		Fill = False
		FontSize = DEFAULT_FSIZE
		' The Ruler type is what makes AnnotationLine.Render draw the length label.
		AnnotationType = TorreZoAnnotationType.AnnotationTypeRuler
	End Sub

#Region "Public Properties"

	''' <summary>
	''' The setter is empty and hidden from IntelliSense, so StartCap cannot be changed through this
	''' type.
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

	Public Shadows Property MeasurementUnit As UnitMode
		Get
			Return MyBase.MeasurementUnit
		End Get
		Set(ByVal Value As UnitMode)
			MyBase.MeasurementUnit = Value
		End Set
	End Property
	Public Shadows Property FontName As String
		Get
			Return MyBase.FontName
		End Get
		Set(ByVal Value As String)
			MyBase.FontName = Value
		End Set
	End Property
	Public Shadows Property FontStyle As FontStyle
		Get
			Return MyBase.FontStyle
		End Get
		Set(ByVal Value As FontStyle)
			MyBase.FontStyle = Value
		End Set
	End Property
	Public Shadows Property FontSize As Single
		Get
			Return MyBase.FontSize
		End Get
		Set(ByVal Value As Single)
			MyBase.FontSize = Value
		End Set
	End Property
	Public Shadows Property ForeColor As Color
		Get
			Return MyBase.ForeColor
		End Get
		Set(ByVal Value As Color)
			MyBase.ForeColor = Value
		End Set
	End Property
#End Region

#Region "Friend Functions"

	Friend Overrides Function GetCustomXMLFields() As String
		Dim sRet As String = MyBase.GetCustomXMLFields()
		' The unit is stored as its integer enum value.
		sRet &= GetXMLField("MeasurementUnit", CInt(MeasurementUnit))
		sRet &= GetXMLField("FontSize", FontSize)
		' The third argument passes the default font name to GetXMLField, alongside the value.
		sRet &= GetXMLField("FontName", FontName, DEFAULT_FNAME)
		sRet &= GetXMLField("ForeColor", ForeColor)
		sRet &= GetXMLField("FontStyle", FontStyle, DEFAULT_FSTYLE)
		Return sRet
	End Function


#End Region

End Class
