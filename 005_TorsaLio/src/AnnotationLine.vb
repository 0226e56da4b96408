' Builds a line annotation as a centred box with a positive size, and recovers the real endpoints
' from the Orientation bits and the FlipX and FlipY flags. The constructor reduces the two picked
' points to that box. GetLineRect turns the box back into a start and an end point, which Render
' joins with a single path. When the type is Ruler, Render also writes the length from
' GetRulerText as text at the end point, so the same Render serves the line subclasses.
' Serialization stores only Orientation here, and subclasses append their own fields after it.
Imports System.Drawing
Imports System.Drawing.Drawing2D
''' <summary>
''' Straight segment between two picked points. Its direction is kept in the Orientation bits
''' and FlipX/FlipY, not in the bounds. Arrows and rulers share this Render.
''' </summary>
Public Class AnnotationLine
	Inherits Annotation

#Region "Constants"

	''' <summary>
	''' The default font for ruler text; AnnotationRuler assigns these and passes the name and style
	''' as defaults when writing XML.
	''' </summary>
	Friend Const DEFAULT_FSTYLE As FontStyle = FontStyle.Regular
	Friend Const DEFAULT_FNAME As String = "Arial"
	Friend Const DEFAULT_FSIZE As Single = 12

#End Region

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
	Public Shadows Property DashStyle As DashStyle
		Get
			Return MyBase.DashStyle
		End Get
		Set(ByVal Value As DashStyle)
			MyBase.DashStyle = Value
		End Set
	End Property
	Public Shadows Property DashCap As System.Drawing.Drawing2D.DashCap
		Get
			Return MyBase.DashCap
		End Get
		Set(ByVal Value As System.Drawing.Drawing2D.DashCap)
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
	Public Shadows Property EndCap As LineCap
		Get
			Return MyBase.EndCap
		End Get
		Set(ByVal Value As LineCap)
			MyBase.EndCap = Value
		End Set
	End Property
	Public Shadows Property StartCap As LineCap
		Get
			Return MyBase.StartCap
		End Get
		Set(ByVal Value As LineCap)
			MyBase.StartCap = Value
		End Set
	End Property
#End Region

#Region "Friend Functions"

	''' <summary>
	''' Return the Ruler Annotation text with the Metric.
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend Function GetRulerText() As String
		' The length is the box diagonal, sqrt(W² + H²), which equals the segment length whatever
		' the flips. The inch case is unscaled, so Width and Height are in inches: W 3 and H 4
		' give 5, which is 12.7 in centimetres. A unit not listed leaves the result at 0 and the
		' suffix empty, giving "0".
		Dim sMetric As String = ""
		Dim dResult As Double = 0
		Select Case Me.MeasurementUnit
			Case UnitMode.Centimeter
				sMetric = "cm"
				dResult =
				Math.Sqrt(Math.Pow(CDbl(Height), 2) + Math.Pow(CDbl(Width), 2)) * 2.54
			Case UnitMode.Millimeter
				sMetric = "mm"
				dResult =
				Math.Sqrt(Math.Pow(CDbl(Height), 2) + Math.Pow(CDbl(Width), 2)) * 25.4
			Case UnitMode.Inch
				sMetric = "in"
				dResult =
				Math.Sqrt(Math.Pow(CDbl(Height), 2) + Math.Pow(CDbl(Width), 2))
			Case UnitMode.Pixel
				sMetric = "pix"
				' Pixel mode scales each axis by its own canvas resolution before taking the
				' diagonal, so unequal X and Y resolutions are measured correctly.
				dResult =
				Math.Sqrt(Math.Pow(CDbl(Height * Me.Owner.GetCanvasResY()), 2) +
				Math.Pow(CDbl(Width * Me.Owner.GetCanvasResX()), 2))
		End Select
		' Rounded to two decimals; ToString uses the current culture, so the decimal separator can
		' vary.
		Return Math.Round(dResult, 2).ToString() & sMetric
	End Function

	Friend Sub GetLineRect(ByRef RectLeft As Single, ByRef RectTop As Single, ByRef RectRight As Single, ByRef RectBottom As Single)
		' Starts from the box's top-left corner, since Left and Top hold the centre. Each swap
		' below reverses one axis, and two swaps on the same axis cancel. For source (10, 50) and
		' destination (60, 20): the box gives left 10, top 20, right 60, bottom 50, and FlipY
		' swaps the vertical pair, giving the line (10, 50) to (60, 20).
		RectLeft = Me.Left - Me.Width / 2.0F
		RectTop = Me.Top - Me.Height / 2.0F
		Dim W As Single = Me.Width
		Dim H As Single = Me.Height
		RectRight = RectLeft + Me.Width
		' Orientation bit 2 makes the vertical coordinate run from the bottom edge upward.
		If (Me.Orientation And 2) <> 0 Then
			RectBottom = RectTop
			RectTop = RectTop + H
		Else
			RectBottom = RectTop + H
		End If

		' Orientation bit 1 makes the horizontal coordinate run from the right edge leftward.
		If (Me.Orientation And 1) <> 0 Then
			Dim T As Single = RectRight
			RectRight = RectLeft
			RectLeft = T
		End If
		' FlipX reverses the horizontal direction again, on top of the Orientation bit.
		If Me.FlipX Then
			Dim sw As Single = RectRight
			RectRight = RectLeft
			RectLeft = sw
		End If
		' FlipY is set by the constructor when the left endpoint is the lower one.
		If Me.FlipY Then
			Dim sw As Single = RectBottom
			RectBottom = RectTop
			RectTop = sw
		End If
	End Sub

	Friend Sub New(ByVal Owner As cAnnotationUnderLayer, ByVal iSrcLeft As Single, ByVal iSrcTop As Single, ByVal iDstLeft As Single, ByVal iDstTop As Single)
		MyBase.New(Owner)
		' For a vertical line, equal X values take the Else branch, so the destination becomes the
		' start and the width is 0.
		RadiusFactor = 0
		AnnotationType = TorreZoAnnotationType.AnnotationTypeLine
		Stroke = True
		Dim loRight As Single
		Dim loBottom As Single
		Dim loLeft As Single
		Dim loTop As Single
		' The left point starts the path and the right point ends it (an arrow's head, a ruler's
		' length), whichever was the source. FlipY marks a left point lower than the right one:
		' source (10,50) and destination (60,20) give FlipY.
		If iSrcLeft < iDstLeft Then
			loLeft = iSrcLeft
			loTop = iSrcTop
			loRight = iDstLeft
			loBottom = iDstTop
		Else
			loRight = iSrcLeft
			loBottom = iSrcTop
			loLeft = iDstLeft
			loTop = iDstTop
		End If

		FlipY = loTop > loBottom
		' Kept as the box's centre and positive size, as GetLineRect reads them.
		SetBounds((loLeft + loRight) / 2, (loTop + loBottom) / 2, loRight - loLeft, Math.Abs(loBottom - loTop))
	End Sub
#End Region

	Friend Overrides Sub Render(ByVal g As Graphics, ByVal interactiveMode As Boolean)

		' A hidden line skips drawing, but the interactive overlay is still drawn.
		If Not Visible Then
			GoTo lInteractiveMode
		End If

		Dim gState As GraphicsState = g.Save
		Owner.SetGraphConfig(g)
		g.PageUnit = GraphicsUnit.Pixel

		Using m As Matrix = Owner.GetTransformationMatrix(False, Me.CanvasRotation)

			' Same pivot and matrix order as the other annotations, so a rotated line turns about
			' (Left, Top) before the owner's mapping.
			If Rotation <> 0 Then m.RotateAt(Rotation, New PointF(Left, Top), MatrixOrder.Prepend)
			g.Transform = m

			Using p As Pen = GetPen()
				p.Alignment = PenAlignment.Center
				Using gPath As New GraphicsPath
					Try
						Dim linerectleft As Single
						Dim linerectright As Single
						Dim linerecttop As Single
						Dim linerectbottom As Single
						' The endpoints are recomputed on every render, so changes to Orientation
						' or the flips take effect at the next draw.
						GetLineRect(linerectleft, linerecttop, linerectright, linerectbottom)
						gPath.AddLine(linerectleft, linerecttop, linerectright, linerectbottom)
						g.DrawPath(p, gPath)
						' The type is tested rather than the class, so only an annotation whose
						' AnnotationType is Ruler gets the measurement text.
						If Me.AnnotationType = TorreZoAnnotationType.AnnotationTypeRuler Then
							Using ff As New FontFamily(FontName),
								sf As New StringFormat()
								Using gp As New GraphicsPath()
									' FontSize / 72 converts points to inches, the unit the length
									' is measured in. The text is anchored at the line's end
									' point, so flipping the line moves the label.
									gp.AddString(GetRulerText(), ff, Me.FontStyle, FontSize / 72.0F, New PointF(linerectright, linerectbottom), sf)
									g.FillPath(New SolidBrush(ForeColor), gp)
								End Using
							End Using
						End If
					Catch
					Finally
						g.Restore(gState)
					End Try
				End Using

			End Using
		End Using
lInteractiveMode:
		If interactiveMode AndAlso Selected Then DrawBBox(g, True)
		If interactiveMode Then DrawHitPoints(g)
	End Sub


	''' <summary>
	''' Only Orientation is written here; FlipY is not among these fields.
	''' </summary>
	Friend Overrides Function GetCustomXMLFields() As String
		Return GetXMLField("Orientation", Orientation)
	End Function


End Class
