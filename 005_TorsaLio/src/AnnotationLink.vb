' Makes a link annotation by restyling an AnnotationRubberStamp built from two picked points. The
' constructor sets the text blue and underlined, with no border, and sets the hover style to red,
' bold and underlined. Serialization appends the link target and hover settings to the rubber
' stamp's fields.
Imports System.Drawing
Public Class AnnotationLink
	Inherits AnnotationRubberStamp

#Region "Friend Functions"

#Region "Public Properties "

	Public Shadows Property HoverForeColor As Color
		Get
			Return MyBase.HoverForeColor
		End Get
		Set(ByVal Value As Color)
			MyBase.HoverForeColor = Value
		End Set
	End Property
	Public Shadows Property HoverFontStyle As FontStyle
		Get
			Return MyBase.HoverFontStyle
		End Get
		Set(ByVal Value As FontStyle)
			MyBase.HoverFontStyle = Value
		End Set
	End Property
	Public Shadows Property Link As String
		Get
			Return MyBase.Link
		End Get
		Set(ByVal Value As String)
			MyBase.Link = Value
		End Set
	End Property
#End Region


	Friend Sub New(ByVal Owner As cAnnotationUnderLayer, ByVal iSrcLeft As Single, ByVal iSrcTop As Single, ByVal iDstLeft As Single, ByVal iDstTop As Single)
		MyBase.New(Owner, iSrcLeft, iSrcTop, iDstLeft, iDstTop)
		' Type and styling are applied after the base constructor, so they replace whatever
		' AnnotationRubberStamp set.
		AnnotationType = TorreZoAnnotationType.AnnotationTypeLink
		RadiusFactor = 0
		' Stroke off and BorderWidth 0 leave the link as text with no frame.
		Stroke = False
		StrokeColor = Color.Black
		BorderWidth = 0
		ForeColor = Color.Blue
		HoverForeColor = Color.Red
		FontStyle = FontStyle.Underline
		' The hover style keeps the underline and adds bold, since the two flags are combined with
		' Or.
		HoverFontStyle = FontStyle.Bold Or FontStyle.Underline
	End Sub

	Friend Overrides Function GetCustomXMLFields() As String
		Dim sRet As String = MyBase.GetCustomXMLFields()
		sRet &= GetXMLField("Link", Link)
		sRet &= GetXMLField("HoverForeColor", HoverForeColor)
		' The hover style is written as its integer flag value, so Bold Or Underline is stored as
		' one number.
		sRet &= GetXMLField("HoverFontStyle", CInt(HoverFontStyle))
		Return sRet
	End Function

#End Region

End Class
