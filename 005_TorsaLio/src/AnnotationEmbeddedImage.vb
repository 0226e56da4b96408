' Places a bitmap inside an annotation box and saves it as PNG data encoded in Base64. Render
' first draws the bounding path, then draws the image into BBoxAvailable under the owner's
' transformation matrix, turned by Rotation about (Left, Top). Below full opacity, the image goes
' through a ColorMatrix that scales only the alpha channel. The graphics state is saved before the
' owner's settings are applied and restored in Finally. After that, the selection box and hit
' points are drawn in interactive mode, whether or not the image itself was drawn.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Public Class AnnotationEmbeddedImage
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
	Public Shadows Property RadiusFactor As Single
		Get
			Return MyBase.RadiusFactor
		End Get
		Set(ByVal Value As Single)
			MyBase.RadiusFactor = Value
		End Set
	End Property
	''' <summary>
	''' Setting this replaces the bitmap that Render draws and GetCustomXMLFields encodes; Nothing
	''' suppresses both.
	''' </summary>
	Public Shadows Property Image As Bitmap
		Get
			Return MyBase.Image
		End Get
		Set(ByVal Value As Bitmap)
			MyBase.Image = Value
		End Set
	End Property
#End Region

#Region "Friend Functions"

	''' <summary>
	''' Create a new AnnotationEmbeddedImage with its Bounds.
	''' </summary>
	''' <param name="Owner">The Owner.</param>
	''' <param name="iLeft">The X Coordinate of the Annotation.</param>
	''' <param name="iTop">The Y Coordinate of the Annotation.</param>
	''' <param name="iWidth">The Width of the Annotation.</param>
	''' <param name="iHeight">The Height of the Annotation.</param>
	Friend Sub New(ByVal Owner As cAnnotationUnderLayer, ByVal iLeft As Single, ByVal iTop As Single, ByVal iWidth As Single, ByVal iHeight As Single)
		MyBase.New(Owner)
		' Fill and Stroke are not set here, so the image frame uses whatever defaults the base
		' class holds.
		Me.AnnotationType = TorreZoAnnotationType.AnnotationTypeEmbeddedImage
		Me.SetBounds(iLeft, iTop, iWidth, iHeight)
	End Sub

	Friend Overrides Sub Render(ByVal g As Graphics, ByVal interactiveMode As Boolean)

		' Called before the visibility and image checks, so the bounding path is requested even
		' when there is no bitmap to draw.
		RenderBoundingPath(g, interactiveMode)
		If Not Visible OrElse Image Is Nothing Then
			GoTo lInteractiveMode
		End If

		' The saved state is restored in the inner Finally, so SetGraphConfig, the pixel page unit
		' and the transform do not carry over to whatever is drawn next on g.
		Dim gState As GraphicsState = g.Save
		Owner.SetGraphConfig(g)
		g.PageUnit = GraphicsUnit.Pixel

		Using m As Matrix = Owner.GetTransformationMatrix(False, Me.CanvasRotation)

			Dim Dst As PointF()
			' Prepend applies the rotation in annotation coordinates before the owner's matrix.
			' For example, Rotation 90 with Left, Top at (100, 50) turns the image a quarter turn
			' about that point, and the owner's mapping is applied after.
			If Rotation <> 0 Then m.RotateAt(Rotation, New PointF(Left, Top), MatrixOrder.Prepend)
			g.Transform = m
			Using ia As ImageAttributes = New ImageAttributes
				Try
					' At Opacity 1, the plain DrawImage path avoids the colour matrix entirely.
					If Opacity <> 1 Then
						' The matrix is the identity except the fourth diagonal entry, so only
						' alpha is scaled. Opacity 0.5 draws each pixel at half its alpha and
						' leaves its colour channels unchanged.
						Dim cm As ColorMatrix = New ColorMatrix(New Single()() {
					New Single() {1, 0, 0, 0, 0},
					New Single() {0, 1, 0, 0, 0},
					New Single() {0, 0, 1, 0, 0},
					New Single() {0, 0, 0, Opacity, 0},
					New Single() {0, 0, 0, 0, 1}
				})
						ia.SetColorMatrix(cm)
						' This DrawImage overload takes the upper-left, upper-right and lower-left
						' corners of the target; GDI+ infers the fourth, so the image fills
						' BBoxAvailable just as in the opaque branch.
						Dst = New PointF() {
						New PointF(BBoxAvailable.X, BBoxAvailable.Y),
						New PointF(BBoxAvailable.X + BBoxAvailable.Width, BBoxAvailable.Y),
						New PointF(BBoxAvailable.X, BBoxAvailable.Y + BBoxAvailable.Height)}
						' The source rectangle spans the whole bitmap in pixels, so none of the
						' image is cropped.
						g.DrawImage(Image, Dst, New Rectangle(0, 0, Image.Width, Image.Height),
							GraphicsUnit.Pixel, ia)
					Else
						' Stretches the whole bitmap to BBoxAvailable, without any
						' ImageAttributes.
						g.DrawImage(Image, BBoxAvailable)
					End If
				Catch
					' hum, strange, shouldn't occur !
				Finally
					g.Restore(gState)
				End Try

			End Using

		End Using
' Reached both after normal drawing and by the GoTo, so the selection box and hit points appear
' even for a hidden or empty annotation.
lInteractiveMode:
		If interactiveMode AndAlso Selected Then DrawBBox(g, True)
		If interactiveMode Then DrawHitPoints(g)
	End Sub

#End Region

#Region "Friend Shared Functions"

	''' <summary>
	''' Returns an empty string when there is no image; otherwise it returns one Image field holding
	''' the PNG bytes in Base64.
	''' </summary>
	Friend Overrides Function GetCustomXMLFields() As String
		Dim sRet As String = ""
		If Image IsNot Nothing Then
			Dim ts As Stream = New MemoryStream
			Image.Save(ts, ImageFormat.Png)
			If ts.Length > 0 Then
				' The bound is Length - 1 because VB array bounds are upper indices; CInt limits
				' the encoded image to what fits in an Integer.
				Dim bazf(CInt(ts.Length) - 1) As Byte
				' Image.Save leaves the stream position at the end, so it must be rewound before
				' Read can return the bytes.
				ts.Seek(0, SeekOrigin.Begin)
				ts.Read(bazf, 0, CInt(ts.Length))
				ts.Flush()
				sRet &= GetXMLField("Image", System.Convert.ToBase64String(bazf))
			End If
			ts.Dispose()
		End If
		Return sRet
	End Function

#End Region

End Class
