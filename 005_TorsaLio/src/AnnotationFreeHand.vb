' Draws a freehand polyline through the points given at construction, stroked with the base pen
' and never filled. Render skips drawing when the annotation is hidden or has no points, but still
' adds the interactive overlay. When PointsFlattened is set, the stored points are relative to the
' box and are shifted onto it before drawing. Serialization writes each stored point as its own
' Point field.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Public Class AnnotationFreeHand
	Inherits Annotation

#Region "Public Properties"

	''' <summary>
	''' Read-only here; the points are supplied once, through SetPoints in the constructor.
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
	Public Shadows Property StrokeColor As Color
		Get
			Return MyBase.StrokeColor
		End Get
		Set(ByVal Value As Color)
			MyBase.StrokeColor = Value
		End Set
	End Property

#End Region

#Region "Friend Functions"


	Friend Sub New(ByVal Owner As cAnnotationUnderLayer, ByVal APoints As PointF())
		MyBase.New(Owner)
		' RadiusFactor 0 and Fill False leave the path as a bare stroked line with no rounded or
		' filled interior.
		RadiusFactor = 0
		AnnotationType = TorreZoAnnotationType.AnnotationTypeFreeHand
		Stroke = True
		Fill = False
		SetPoints(APoints)
	End Sub


	''' <summary>
	''' Perform the rendering of the Annotation over the Graphics g
	''' </summary>
	''' <param name="g"></param>
	''' <remarks></remarks>
	Friend Overrides Sub Render(ByVal g As Graphics, ByVal interactiveMode As Boolean)

		' Skips the drawing when the annotation is hidden or has no points, but the interactive
		' overlay at lInteractiveMode is still drawn.
		If Not Visible OrElse Points Is Nothing Then
			GoTo lInteractiveMode
		End If

		Dim gState As GraphicsState = g.Save
		Owner.SetGraphConfig(g)
		g.PageUnit = GraphicsUnit.Pixel

		Using m As Matrix = Owner.GetTransformationMatrix(False, Me.CanvasRotation)
			If Rotation <> 0 Then
				m.RotateAt(Rotation, New PointF(Left, Top), MatrixOrder.Prepend)
			End If
			g.Transform = m
			Using p As Pen = GetPen()
				p.Alignment = PenAlignment.Center
				Dim gPath As New GraphicsPath
				Try
					' Unflattened points are already in annotation coordinates and are added as
					' they are.
					If Not PointsFlattened Then
						gPath.AddLines(Points)
					Else
						' The shift is done on a copy, so the stored Points keep their relative
						' values and repeated renders do not accumulate the offset.
						Dim iPoints As PointF() = New PointF(Points.Length - 1) {}
						Array.Copy(Points, iPoints, Points.Length)
						' Left and Top are taken as the box centre, as GetLineRect also does. With
						' Left 100, Width 40, Top 60 and Height 20, the offset is (80, 50), so the
						' point (5, 10) is drawn at (85, 60).
						Dim iLeft As Single = Left - Width / 2
						Dim iTop As Single = Top - Height / 2
						For i As Integer = 0 To iPoints.Length - 1
							iPoints(i).X += iLeft
							iPoints(i).Y += iTop
						Next
						gPath.AddLines(iPoints)
					End If
					g.DrawPath(p, gPath)
				Catch
				Finally
					' The path is disposed and the graphics state restored even if AddLines or
					' DrawPath throws, and the empty Catch swallows such errors.
					gPath.Dispose()
					g.Restore(gState)

				End Try
			End Using
		End Using
lInteractiveMode:
		If interactiveMode AndAlso Selected Then DrawBBox(g, True)
		If interactiveMode Then DrawHitPoints(g)
	End Sub


	''' <summary>
	''' Writes one Point field per stored point, in order. For flattened points, these are the
	''' relative values, not the shifted ones Render draws.
	''' </summary>
	Friend Overrides Function GetCustomXMLFields() As String
		Dim sRet As String = ""
		For i As Integer = 0 To GetPointsCount() - 1
			sRet &= GetXMLField("Point", Points(i))
		Next
		Return sRet
	End Function

#End Region

End Class
