Imports System.Runtime.InteropServices
Imports System.Drawing.Printing

Partial Public Class GdViewer
	Inherits System.Windows.Forms.UserControl

#Region "Declarations Privées"

#Disable Warning IDE1006

#Enable Warning IDE1006

	'nécessaires pour convertir les zooms pixel en pouces


#Disable Warning IDE0051 ' Supprimer les membres privés inutilisés

#Disable Warning IDE1006

#Enable Warning IDE1006

#Enable Warning IDE0051 ' Supprimer les membres privés inutilisés

#End Region

	''' <summary>Sets a region border color.</summary>
	''' <param name="RegionID">The region unique ID.</param>
	''' <param name="BorderColor">The region border color.</param>
	''' <returns>True if successful.</returns>
	Public Function SetRegionBorderColor(ByVal RegionID As Integer, ByVal BorderColor As Color) As Boolean
		Dim result As Boolean = False

		' This is a linear search that stops at the first region with this ID. With no regions the
		' loop does not run, and False is returned.
		For i As Integer = 0 To m_RegionCount - 1
			If m_arRegion(i).ID = RegionID Then
				m_arRegion(i).BorderColor = BorderColor
				result = True
				Exit For
			End If
		Next

		Return result
	End Function

	''' <summary>Sets a region border width.</summary>
	''' <param name="RegionID">The region unique ID.</param>
	''' <param name="BorderWidth">The region border width.</param>
	''' <returns>True if successful.</returns>
	Public Function SetRegionBorderWidth(ByVal RegionID As Integer, ByVal BorderWidth As Integer) As Boolean
		Dim result As Boolean = False

		For i As Integer = 0 To m_RegionCount - 1
			If m_arRegion(i).ID = RegionID Then
				m_arRegion(i).BorderWidth = BorderWidth
				result = True
				Exit For
			End If
		Next

		Return result
	End Function

	''' <summary>Sets a region page.</summary>
	''' <param name="RegionID">The region unique ID.</param>
	''' <param name="Page">The new page value.</param>
	''' <returns>True if successful.</returns>
	Public Function SetRegionPage(ByVal RegionID As Integer, ByVal Page As Integer) As Boolean
		Dim result As Boolean = False

		For i As Integer = 0 To m_RegionCount - 1
			If m_arRegion(i).ID = RegionID Then
				m_arRegion(i).Page = Page
				result = True
				Exit For
			End If
		Next

		Return result
	End Function

	''' <summary>Sets the left value of a region.</summary>
	''' <param name="RegionID">The region unique ID.</param>
	''' <param name="Left">The new left value.</param>
	''' <returns>True if successful.</returns>
	Public Function SetRegionLeft(ByVal RegionID As Integer, ByVal Left As Single) As Boolean
		Dim result As Boolean = False

		For i As Integer = 0 To m_RegionCount - 1
			If m_arRegion(i).ID = RegionID Then
				m_arRegion(i).Left = Left
				result = True
				Exit For
			End If
		Next

		Return result
	End Function

	''' <summary>Sets the top value of a region</summary>
	''' <param name="RegionID">The region unique ID.</param>
	''' <param name="Top">The new top value.</param>
	''' <returns>True if successful.</returns>
	Public Function SetRegionTop(ByVal RegionID As Integer, ByVal Top As Single) As Boolean
		Dim result As Boolean = False

		For i As Integer = 0 To m_RegionCount - 1
			If m_arRegion(i).ID = RegionID Then
				m_arRegion(i).Top = Top
				result = True
				Exit For
			End If
		Next

		Return result
	End Function

	''' <summary>Sets the width value of a region.</summary>
	''' <param name="RegionID">The region unique ID.</param>
	''' <param name="Width">The new width value.</param>
	''' <returns>True if successful.</returns>
	Public Function SetRegionWidth(ByVal RegionID As Integer, ByVal Width As Single) As Boolean
		Dim result As Boolean = False

		For i As Integer = 0 To m_RegionCount - 1
			If m_arRegion(i).ID = RegionID Then
				m_arRegion(i).Width = Width
				result = True
				Exit For
			End If
		Next

		Return result
	End Function

	''' <summary>Sets the height value of a region.</summary>
	''' <param name="RegionID">The region unique ID.</param>
	''' <param name="Height">The new height value.</param>
	''' <returns>True if successful.</returns>
	Public Function SetRegionHeight(ByVal RegionID As Integer, ByVal Height As Single) As Boolean
		Dim result As Boolean = False

		For i As Integer = 0 To m_RegionCount - 1
			If m_arRegion(i).ID = RegionID Then
				m_arRegion(i).Height = Height
				result = True
				Exit For
			End If
		Next

		Return result
	End Function

	''' <summary>Sets a region editable state.</summary>
	''' <param name="RegionID">The region unique ID.</param>
	''' <param name="Editable">The new region editable state.</param>
	''' <returns>True if successful.</returns>
	Public Function SetRegionEditable(ByVal RegionID As Integer, ByVal Editable As Boolean) As Boolean
		Dim result As Boolean = False

		For i As Integer = 0 To m_RegionCount - 1
			If m_arRegion(i).ID = RegionID Then
				m_arRegion(i).Editable = Editable
				result = True
				Exit For
			End If
		Next

		Return result
	End Function

	''' <summary>Sets a region mix mode.</summary>
	''' <param name="RegionID">The region unique ID.</param>
	''' <param name="MixMode">The new region mixmode.</param>
	''' <returns>True if successful.</returns>
	Public Function SetRegionMixMode(ByVal RegionID As Integer, ByVal MixMode As ForegroundMixMode) As Boolean
		Dim result As Boolean = False

		For i As Integer = 0 To m_RegionCount - 1
			If m_arRegion(i).ID = RegionID Then
				m_arRegion(i).MixMode = MixMode
				result = True
				Exit For
			End If
		Next

		Return result
	End Function

	''' <summary>Removes a region by its name.</summary>
	''' <param name="Name">The region name.</param>
	''' <returns>True if successful.</returns>
	Public Function RemoveRegionByName(ByVal Name As String) As Boolean
		Dim result As Boolean = False

		For i As Integer = 0 To m_RegionCount - 1
			If m_arRegion(i).Name = Name Then
				result = RemoveRegionByID(m_arRegion(i).ID)
			End If
		Next

		Return result
	End Function

	''' <summary>Removes all regions.</summary>
	''' <returns>True if successful.</returns>
	Public Function RemoveAllRegions() As Boolean
		Dim result As Boolean

		' Returns False when there were no regions to remove.
		If m_RegionCount > 0 Then
			m_RegionCount = 0
			m_arRegion = Nothing
			result = True
		Else
			result = False
		End If

		Return result
	End Function

	''' <summary>Gets the regions count.</summary>
	''' <returns>Number of existing regions.</returns>
	Public Function RegionCount() As Integer
		Return m_RegionCount
	End Function

	''' <summary>Displays the next page in the viewer.</summary>
	Public Function DisplayNextPage() As TorreZoStatus
		' Pages are numbered from 1 to m_PageCount. The guard stops paging past either end.
		If (m_CurrentPage < m_PageCount) Then DisplayPage(m_CurrentPage + 1)

		Return m_Stat
	End Function

	''' <summary>Displays the previous page in the viewer.</summary>
	Public Function DisplayPreviousPage() As TorreZoStatus
		If (m_CurrentPage > 1) Then DisplayPage(m_CurrentPage - 1)

		Return m_Stat
	End Function

	''' <summary>Displays the first page in the viewer.</summary>
	Public Function DisplayFirstPage() As TorreZoStatus
		If m_CurrentPage <> 1 Then DisplayPage(1)

		Return m_Stat
	End Function

	''' <summary>Displays the final page in the viewer. </summary>
	Public Function DisplayLastPage() As TorreZoStatus
		If m_CurrentPage <> m_PageCount Then DisplayPage(m_PageCount)

		Return m_Stat
	End Function

	''' <summary>Displays the given page in the viewer.</summary>
	''' <param name="Page">The page to display.</param>
	Public Function DisplayPage(ByVal Page As Integer) As TorreZoStatus
		Return DisplayPage(Page, False)
	End Function

	Private Function DisplayPage(ByVal Page As Integer, ByVal bReloadIfCurrent As Boolean, Optional ByVal KeepRotation As Boolean = False) As TorreZoStatus
		m_Stat = TorreZoStatus.OK

		' A page outside 1..m_PageCount is ignored: nothing is redrawn, and OK is returned.
		If (Page <= m_PageCount And Page > 0) Then
			Select Case m_DocumentType

				Case DocumentType.DocumentTypeBitmap, DocumentType.DocumentTypeMetaFile

					' The scroll flags are left alone while a GIF is playing, so animation frames
					' do not reset them.
					If Not (m_GifIsPlaying) Then
						m_NeverScrollH = True
						m_NeverScrollV = True
					End If

					CloseClonedNativeImage()

					If (m_IsAnimatedGif) Then
						'GIF

						m_Stat = GifSelectFrame(m_NativeImage, Page - 1)
						UpdateCurrentPage(Page)
					ElseIf (TiffIsMultiBitmapTiff(m_NativeImage)) Then
						'TIFF MULTIPAGE

						m_Stat = TiffSelectPage(m_NativeImage, Page - 1)
						' The current page is read back from the TIFF after selection, rather than
						' taken from Page.
						UpdateCurrentPage(TiffGetSelectedPage(m_NativeImage) + 1)

					Else
						'NON ANIMÉ
						UpdateCurrentPage(1)

					End If

				Case DocumentType.DocumentTypePDF

					' A PDF page is re-rendered at 96 DPI on every page change. The zoom is
					' recomputed first because rendering uses m_Zoom, and m_LastPdfZoom records
					' the zoom the page was rendered at.
					ReinitViewer(True, False, True, True, True, True, KeepRotation, False)

					UpdateCurrentPage(Page)
					CalcZoomMax()
					UpdateZoom(CalcNextZoom())
					m_LastPdfZoom = m_Zoom

					m_Stat = modgdpdfplug.GDPDFPLUGRenderPageToGdPictureImage(m_NativeImage, m_NativePdf,
						m_CurrentPage, m_Zoom, 96, m_SilentMode, m_PdfDisplayFormField,
						m_PageRotation, modgdpdfplug.PdfRasterDestinationDev.PRDScreen, 0, 0)

			End Select

			' Any failure from frame selection or rendering clears the viewer.
			If (m_Stat = TorreZoStatus.OK) Then
				LoadImageProperties(0)
				RefreshControl(0)
			Else
				Clear()
			End If
		End If
		Return m_Stat
	End Function

	''' <overloads>Switches to a fine default state.</overloads>
	''' <summary>Switches to a fine default state.</summary>
	Public Sub CloseDocument()
		CloseDocument(False)
	End Sub

	''' <param name="NoCLear">Set to true to keep the viewer appearance unchanged.</param>
	Public Sub CloseDocument(ByVal NoCLear As Boolean)
		Dim b As Boolean = False

		If (m_NativeImage <> 0 Or m_NativePdf <> Nothing) Then b = True
		' Regions are dropped and the ID counter is reset, so region IDs start again for the next
		' document.
		m_arRegion = Nothing
		m_RegionCount = 0
		m_RegionlastID = 0

		' The PDF handle is closed before ReinitViewer.
		PdfCloseNativePdf()
		ReinitViewer(False, NoCLear, NoCLear, False, False, False, False, False)
		m_LastNativePdfOrImage = 0
	End Sub

	''' <param name="ImageID">Image ID to release.</param>
	Public Function ReleaseTorreZoImage(ByVal ImageID As Integer) As TorreZoStatus

		If (ImageID <> 0) Then

			m_Stat = DisposeImage(ImageID)

			' m_NativeImage is reset only when the released image is the one displayed, so it
			' never keeps a disposed ID. An ID of 0 means no image, and it is rejected above.
			If (m_Stat = TorreZoStatus.OK) AndAlso (ImageID = m_NativeImage) Then
				m_NativeImage = 0
			End If

		Else
			m_Stat = TorreZoStatus.InvalidParameter
		End If

		Return m_Stat
	End Function

	''' <summary>Tests whether a rectangle exists in the viewer.</summary>
	''' <returns>True or False.</returns>
	Function IsRect() As Boolean
		' A rectangle counts only when both sides are larger than 1 pixel.
		If (m_Rectangle.Width > 1 And m_Rectangle.Height > 1) Then
			IsRect = True
		Else
			IsRect = False
		End If
	End Function

	''' <summary>Tests whether a rectangle is being drawn in the viewer.</summary>
	''' <returns>True or False.</returns>
	Function IsRectDrawing() As Boolean
		IsRectDrawing = m_DrawingRect
	End Function

	''' <summary>Tests whether a rectangle is being edited in the viewer.</summary>
	''' <returns>True or False.</returns>
	Function IsRectEditing() As Boolean
		IsRectEditing = m_EditingRect
	End Function

	''' <summary>Get the image part is displayed in pixels.</summary>
	Sub GetDisplayedArea(ByRef Left As Integer, ByRef Top As Integer, ByRef Width As Integer, ByRef Height As Integer)
		Left = CInt(m_ImageSrcLeft)
		Top = CInt(m_ImageSrcTop)
		Width = CInt(m_ImageSrcWidth)
		Height = CInt(m_ImageSrcHeight)
	End Sub

	''' <summary>Get the image part is displayed in inches.</summary>
	Sub GetDisplayedAreaInches(ByRef Left As Single, ByRef Top As Single, ByRef Width As Single, ByRef Height As Single)

		' A resolution of 0 returns zeros for that axis instead of dividing. For example, 300
		' pixels at 150 dpi is 2 inches.
		If (m_VerticalResolution > 0) Then
			Height = CSng(m_ImageSrcHeight / m_VerticalResolution)
			Top = CSng(m_ImageSrcTop / m_VerticalResolution)
		Else
			Height = 0
			Top = 0
		End If

		If (m_HorizontalResolution > 0) Then
			Left = CSng(m_ImageSrcLeft / m_HorizontalResolution)
			Width = CSng(m_ImageSrcWidth / m_HorizontalResolution)
		Else
			Left = 0
			Width = 0
		End If
	End Sub

	''' <summary>Gets the current rectangle coordinates on the displayed page. </summary>
	''' <param name="Left">Variable that will receive the rectangle left position in pixels.</param>
	''' <param name="Top">Variable that will receive the rectangle top position in pixels.</param>
	''' <param name="Width">Variable that will receive the rectangle width in pixels.</param>
	''' <param name="Height">Variable that will receive the rectangle height in pixels.</param>
	Sub GetRectCoordinatesOnDocument(ByRef Left As Integer, ByRef Top As Integer, ByRef Width As Integer, ByRef Height As Integer)
		Dim dLeft As Double, dTop As Double, dWidth As Double, dHeight As Double

		' The integer overload passes IgnoreRotation = True, so it always reports unrotated pixel
		' coordinates. The public inches overload applies rotation.
		GetRectCoordinatesOnDocument(dLeft, dTop, dWidth, dHeight, True)

		Left = CInt(dLeft)
		Top = CInt(dTop)
		Width = CInt(dWidth)
		Height = CInt(dHeight)
	End Sub

	''' <param name="IgnoreRotation">Set to true to ignore the page rotation.</param>
	Private Sub GetRectCoordinatesOnDocument(ByRef Left As Double, ByRef Top As Double, ByRef Width As Double, ByRef Height As Double, ByVal IgnoreRotation As Boolean)
		Dim PageBottom As Integer, PageRight As Integer

		If (m_Rectangle.Width > 1 Or m_Rectangle.Height > 1) Then

			CoordViewerToDocument(m_Rectangle.Left, m_Rectangle.Top, Left, Top)

			'cheat : when the rect is displayed half outside the page ...

			CoordViewerToDocument(m_Rectangle.Left + m_Rectangle.Width, m_Rectangle.Top + m_Rectangle.Height, PageRight, PageBottom)

			Height = PageBottom - Top
			Width = PageRight - Left

			If (Height + Top > m_PageHeight) Then Height = m_PageHeight - Top
			If (Width + Left > m_PageWidth) Then Width = m_PageWidth - Left

			If m_PageRotation <> RotateFlipType.RotateNoneFlipNone And IgnoreRotation = False Then
				Dim t As Double, l As Double, w As Double, h As Double

				l = Left
				t = Top
				w = Width
				h = Height

				' This maps the rectangle into the rotated page frame. For Rotate90 with
				' m_DisplayWidth 800, Left 100 and Width 50, the new Top is 800 - 150 = 650, and
				' width and height swap. Rotate180 mirrors both axes and keeps the size.
				Select Case (m_PageRotation)
					Case RotateFlipType.Rotate90FlipNone
						l = Top
						t = m_DisplayWidth - (Left + Width)
						w = Height
						h = Width
					Case RotateFlipType.Rotate180FlipNone
						l = m_DisplayWidth - (Left + Width)
						t = m_DisplayHeight - (Top + Height)
					Case RotateFlipType.Rotate270FlipNone
						l = m_DisplayHeight - (Top + Height)
						t = Left
						w = Height
						h = Width
				End Select

				Left = l
				Top = t
				Height = h
				Width = w
			End If

		Else
			Top = 0
			Left = 0
			Width = 0
			Height = 0
		End If
	End Sub

	''' <summary>Gets the current rectangle coordinates on the displayed page (in inches).</summary>
	Sub GetRectCoordinatesOnDocumentInches(ByRef Left As Single, ByRef Top As Single, ByRef Width As Single, ByRef Height As Single)
		GetRectCoordinatesOnDocumentInches(Left, Top, Width, Height, False)
	End Sub

	Private Sub GetRectCoordinatesOnDocumentInches(ByRef Left As Single, ByRef Top As Single, ByRef Width As Single, ByRef Height As Single, ByVal IgnoreRotation As Boolean)
		Dim PageBottom As Integer, PageRight As Integer

		If (m_Rectangle.Width > 1 Or m_Rectangle.Height > 1) Then

			CoordViewerToDocument(m_Rectangle.Left, m_Rectangle.Top, Left, Top)

			'cheat : when the rect is displayed half outside the page ...
			CoordViewerToDocument(m_Rectangle.Left + m_Rectangle.Width, m_Rectangle.Top + m_Rectangle.Height, PageRight, PageBottom)

			Height = PageBottom - Top
			Width = PageRight - Left

			If (Height + Top > m_PageHeight) Then Height = m_PageHeight - Top
			If (Width + Left > m_PageWidth) Then Width = m_PageWidth - Left

			' The values are turned into inches before rotation, so the rotated offsets below use
			' page size divided by resolution rather than pixel sizes. A resolution of 0 gives
			' zeros instead of dividing by zero.
			If m_VerticalResolution > 0 Then
				Top = Top / m_VerticalResolution
				Height = Height / m_VerticalResolution
			Else
				Top = 0
				Height = 0
			End If

			If m_HorizontalResolution > 0 Then
				Left = Left / m_HorizontalResolution
				Width = Width / m_HorizontalResolution
			Else
				Left = 0
				Width = 0
			End If

			If m_PageRotation <> RotateFlipType.RotateNoneFlipNone And IgnoreRotation = False Then
				Dim t As Single, l As Single, w As Single, h As Single

				l = Left
				t = Top
				w = Width
				h = Height

				Select Case (m_PageRotation)
					Case RotateFlipType.Rotate90FlipNone
						l = Top
						t = m_PageWidth / m_HorizontalResolution - (Left + Width)
						w = Height
						h = Width
					Case RotateFlipType.Rotate180FlipNone
						l = m_PageWidth / m_HorizontalResolution - (Left + Width)
						t = m_PageHeight / m_VerticalResolution - (Top + Height)
					Case RotateFlipType.Rotate270FlipNone
						l = m_PageHeight / m_VerticalResolution - (Top + Height)
						t = Left
						w = Height
						h = Width
				End Select

				Left = l
				Top = t
				Height = h
				Width = w
			End If

		Else
			Top = 0
			Left = 0
			Width = 0
			Height = 0
		End If
	End Sub

	''' <summary>Gets the current rectangle coordinates on the displayed page.</summary>
	Sub GetRectCoordinatesOnViewer(ByRef Left As Integer, ByRef Top As Integer, ByRef Width As Integer, ByRef Height As Integer)
		If (m_Rectangle.Width > 1 Or m_Rectangle.Height > 1) Then
			Left = CInt(m_Rectangle.Left)
			Top = CInt(m_Rectangle.Top)
			Width = CInt(m_Rectangle.Width)
			Height = CInt(m_Rectangle.Height)
		Else
			Top = 0
			Left = 0
			Width = 0
			Height = 0
		End If
	End Sub

	Function GetRectLeftOnDocument() As Integer
		Dim Top As Integer, Width As Integer, Height As Integer, Left As Integer
		GetRectCoordinatesOnDocument(Left, Top, Width, Height)
		Return Left
	End Function

	Function GetRectLeftOnViewer() As Integer
		Dim Top As Integer, Width As Integer, Height As Integer, Left As Integer
		GetRectCoordinatesOnViewer(Left, Top, Width, Height)
		Return Left
	End Function

	Function GetRectTopOnDocument() As Integer
		Dim Top As Integer, Width As Integer, Height As Integer, Left As Integer
		GetRectCoordinatesOnDocument(Left, Top, Width, Height)
		Return Top
	End Function

	Function GetRectTopOnViewer() As Integer
		Dim Top As Integer, Width As Integer, Height As Integer, Left As Integer
		GetRectCoordinatesOnViewer(Left, Top, Width, Height)
		Return Top
	End Function

	Function GetRectHeightOnDocument() As Integer
		Dim Top As Integer, Width As Integer, Height As Integer, Left As Integer
		GetRectCoordinatesOnDocument(Left, Top, Width, Height)
		Return Height
	End Function

	Function GetRectWidthOnDocument() As Integer
		Dim Top As Integer, Width As Integer, Height As Integer, Left As Integer
		GetRectCoordinatesOnDocument(Left, Top, Width, Height)
		Return Width
	End Function

	Function GetRectWidthOnViewer() As Integer
		Dim Top As Integer, Width As Integer, Height As Integer, Left As Integer
		GetRectCoordinatesOnViewer(Left, Top, Width, Height)
		Return Width
	End Function

	Function GetRectHeightOnViewer() As Integer
		Dim Top As Integer, Width As Integer, Height As Integer, Left As Integer
		GetRectCoordinatesOnViewer(Left, Top, Width, Height)
		Return Height
	End Function

	''' <summary>Sets the rectangle placement in the displayed page, exprimed in pixels valued.</summary>
	''' <param name="Left">Set the rectangle left position in pixels.</param>
	''' <param name="Top">Set the rectangle top position in pixels.</param>
	''' <param name="Width">Set the given rectangle width in pixels.</param>
	''' <param name="Height">Set the given rectangle height in pixels.</param>
	Sub SetRectCoordinatesOnDocument(ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer)
		RectValues(m_Rectangle, Left, Top, Width, Height, True)
		SaveRectState(False, False)
	End Sub

	''' <summary>Sets the rectangle placement in the displayed page, exprimed in inches.</summary>
	''' <param name="Left">Sets the rectangle left position in inches.</param>
	''' <param name="Top">Sets the rectangle top position in inches.</param>
	''' <param name="Width">Sets the given rectangle width in inches.</param>
	''' <param name="Height">Sets the given rectangle height in inches.</param>
	Sub SetRectCoordinatesOnDocumentInches(ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single)
		SetRectCoordinatesOnDocumentInches(Left, Top, Width, Height, True)
	End Sub

	Private Sub SetRectCoordinatesOnDocumentInches(ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single, ByVal IgnoreRotation As Boolean)
		' Inches are multiplied by the resolution. For example, 2 inches at 150 dpi is 300 pixels.
		' With a resolution of 0 every value becomes 0.
		RectValues(m_Rectangle, Left * m_HorizontalResolution, Top * m_VerticalResolution, Width * m_HorizontalResolution, Height * m_VerticalResolution, IgnoreRotation)
		SaveRectState(False, False)
	End Sub

	''' <summary>Sets the rectangle placement in the viewer.</summary>
	''' <param name="Left">Sets the rectangle left position.</param>
	''' <param name="Top">Sets the rectangle top position.</param>
	''' <param name="Width">Sets the given rectangle width.</param>
	''' <param name="Height">Sets the given rectangle height.</param>
	Sub SetRectCoordinatesOnViewer(ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer)
		' A size of zero or less leaves the rectangle unchanged, but its state is still saved.
		If Width > 0 And Height > 0 Then m_Rectangle.SetBounds(Left, Top, Width, Height)

		SaveRectState(False, False)
	End Sub

	''' <summary>Starts the animation for a gif file.</summary>
	Public Sub GifPlay()
		If Not (m_GifIsPlaying) AndAlso m_IsAnimatedGif Then

			m_AnimateGIF = True

			m_GifIsPlaying = True
			' The timer is stopped before the frame index is reset, so the restart begins a full
			' interval.
			TmGifFire.Enabled = False
			m_GifNextFrame = 1
			TmGifFire.Enabled = True

			mnstopgif.Enabled = True
			mnplaygif.Enabled = False

		End If
	End Sub

	''' <summary>Stops the animation of a gif file.</summary>
	Public Sub GifStop()

		TmGifFire.Enabled = False
		mnstopgif.Enabled = False

		' The play menu is re-enabled only when the document is an animated GIF.
		If m_IsAnimatedGif Then mnplaygif.Enabled = True

		m_GifIsPlaying = False
		m_AnimateGIF = False

	End Sub

	''' <param name="Stream">Stream to load.</param>
	Public Function DisplayFromStream(ByVal [Stream] As System.IO.Stream) As TorreZoStatus
		Return DisplayFromStream([Stream], "")
	End Function

	''' <param name="PassWord">PDF password if needed.</param>
	Public Function DisplayFromStream(ByVal [Stream] As System.IO.Stream, ByVal PassWord As String) As TorreZoStatus

		' The buffer holds 11 bytes but only 10 are read. "%PDF" is matched anywhere in those
		' first 10 bytes, ignoring case. A stream of 10 bytes or fewer skips this test and goes
		' straight to the image loader.
		Dim tvByte(0 To 10) As Byte
		Dim bIsPDF As Boolean = False

		If m_DocumentType = DocumentType.DocumentTypePDF Then PdfCloseNativePdf()

		ReinitViewer(False, False, False, False, False, False, False, False)

		If [Stream].Length > 10 Then
			[Stream].Read(tvByte, 0, 10)
			bIsPDF = InStr(System.Text.Encoding.Default.GetString(tvByte), "%PDF", CompareMethod.Text) > 0
			' The stream is rewound to 0 after the probe so the PDF or image loader reads it from
			' the start. This requires a seekable stream.
			[Stream].Seek(0, IO.SeekOrigin.Begin)
			If bIsPDF Then DisplayFromPdfStream([Stream], PassWord, True)
		End If

		If bIsPDF = False Then
			m_Stat = LoadFromStream(m_NativeImage, [Stream], False, True, True)

			If (m_Stat = TorreZoStatus.OK) Then
				m_DocumentType = DocumentType.DocumentTypeBitmap
				LoadImageProperties(0)
				UpdateCurrentPage(1)
				RefreshControl(0)
			End If

		End If
		Return m_Stat
	End Function

	''' <param name="Stream">Stream to load.</param>
	Public Function DisplayFromStreamICM(ByVal [Stream] As System.IO.Stream) As TorreZoStatus

		If m_DocumentType = DocumentType.DocumentTypePDF Then PdfCloseNativePdf()

		ReinitViewer(False, False, False, False, False, False, False, False)

		m_Stat = LoadFromStream(m_NativeImage, [Stream], True, True, True)

		If (m_Stat = TorreZoStatus.OK) Then
			m_DocumentType = DocumentType.DocumentTypeBitmap
			LoadImageProperties(0)
			UpdateCurrentPage(1)
			RefreshControl(0)
		End If

		Return m_Stat
	End Function

	''' <summary>Downloads the given file on the FTP server and loads it into the viewer.</summary>
	''' <param name="Host">FTP server url or IP address.</param>
	''' <param name="Path">Path of the file to load (example : /folder/file.jpg).</param>
	''' <param name="Login">Username for FTP authentification.</param>
	''' <param name="Password">Password for FTP authentification.</param>
	''' <param name="FTPPort">Port for FTP connection (usually 21).</param>
	Public Function DisplayFromFTP(ByVal Host As String, ByVal Path As String, ByVal Login As String, ByVal Password As String, ByVal FTPPort As Integer) As TorreZoStatus

		' Each FTP load creates a new cInet, and it is closed at the end of the call.
		m_inet = New cInet

		If m_DocumentType = DocumentType.DocumentTypePDF Then PdfCloseNativePdf()
		ReinitViewer(False, False, False, False, False, False, False, False)

		If m_inet.hInternet <> 0 Then

			m_inet.bFtpPassiveMode = m_FtpPassiveMode

			Dim hFTPSession As Integer = m_inet.FtpOpenSession(Host, CType(FTPPort, INETPORT), Login, Password)

			If hFTPSession <> 0 Then

				Randomize()
				Dim TmpPath As String = GetNewTmpFile()

				' Backslashes become slashes, and up to two leading slashes are removed.
				' "//dir/a.jpg" becomes "dir/a.jpg"; a third leading slash would stay.
				Path = Trim(Replace(Path, "\", "/", 1, -1, CompareMethod.Binary))

				If Mid(Path, 1, 1) = "/" Then Path = Mid(Path, 2)
				If Mid(Path, 1, 1) = "/" Then Path = Mid(Path, 2)

				If FtpGetFile(hFTPSession, Path, TmpPath, False, 0, 0, 0) Then

					' On success, the temporary file is handed to ForceRemoveFileSource together
					' with the loaded image. On failure it is deleted here, and any error from the
					' delete is ignored.
					If (DisplayFromFile(TmpPath) = TorreZoStatus.OK) Then
						ForceRemoveFileSource(m_NativeImage, TmpPath)
					Else
						Try
							Kill(TmpPath)
						Catch
						End Try
					End If

				Else
					m_Stat = TorreZoStatus.InternetFtpGetFileError
				End If

				' The FTP session handle is closed before the connection that owns it.
				InternetCloseHandle(hFTPSession)

			Else
				m_Stat = TorreZoStatus.InternetConnectError
			End If

			m_inet.CloseCnx()

		Else
			m_Stat = TorreZoStatus.InternetOpenError
		End If

		Return m_Stat
	End Function

	''' <summary>Sets the byte size of buffer for HTTP file download.</summary>
	''' <param name="Buffersize">Buffer size.</param>
	Public Sub SetHttpTransfertBufferSize(ByVal Buffersize As Integer)
		m_HttpBufferSize = Buffersize
	End Sub

	''' <summary>Sets the FTP passive mode state.</summary>
	Public Sub SetFtpPassiveMode(ByVal PassiveMode As Boolean)
		m_FtpPassiveMode = PassiveMode
	End Sub

	''' <summary>Stops the download of a file while being loaded by SetDirURL.</summary>
	Public Sub DisplayFromHTTPStop()
		' This only acts during a DisplayFromHTTP load. It sets the stop flag on m_inet and closes
		' its connection.
		If m_LoadingURL Then

			m_inet.bStopReadArray = True
			m_inet.CloseCnx()

		End If
	End Sub

	Public Function DisplayFromHTTP(ByVal Host As String, ByVal Path As String, ByVal HTTPPort As Integer) As TorreZoStatus
		Dim arByte() As Byte
		ReDim arByte(0)

		If Not CheckLicenseImageViewer() Then

			m_Stat = TorreZoStatus.Aborted

		Else

			If m_DocumentType = DocumentType.DocumentTypePDF Then PdfCloseNativePdf()

			Dim Size As Integer

			' This is a re-entrancy guard. While an HTTP load is running, a second call does
			' nothing and returns the current m_Stat.
			If m_LoadingURL = False Then

			m_inet = New cInet

			ReinitViewer(False, False, False, False, False, False, False, False)
			If m_inet.hInternet <> 0 Then

				m_inet.BufferSize = m_HttpBufferSize
				m_LoadingURL = True

				If (UCase(Mid(Trim(Host), 1, 7)) = "HTTP://") Then Host = Mid(Trim(Host), 8)
				If (UCase(Mid(Trim(Host), 1, 8)) = "HTTPS://") Then Host = Mid(Trim(Host), 9)

				Path = Replace(Path, "\", "/", 1, -1, CompareMethod.Binary)

				If (m_inet.Request("GET", Host, Path, CType(HTTPPort, INETPORT), INETSERVICE.INTERNET_SERVICE_HTTP, "*/*") <> 0) Then

					If (m_inet.SendRequest(Nothing, Nothing) <> 0) Then

						' The download needs a numeric Content-Length. A missing header gives
						' InternetHttpQueryError, and a length of 0 gives
						' InternetHttpInvalidFileLength. The length sets how many bytes ReadArray
						' is asked for.
						If (m_inet.QueryInfo(HTTPQUERY.HTTP_QUERY_CONTENT_LENGTH Or HTTPQUERY.HTTP_QUERY_FLAG_NUMBER, Nothing, Size) <> 0) Then

							If (Size > 0) Then
								If (m_inet.ReadArray(arByte, Size) = True) Then
									m_Stat = DisplayFromByteArray(arByte)
								Else
									m_Stat = TorreZoStatus.InternetHttpTransferError
								End If
							Else
								m_Stat = TorreZoStatus.InternetHttpInvalidFileLength
							End If
						Else
							m_Stat = TorreZoStatus.InternetHttpQueryError
						End If
					Else
						m_Stat = TorreZoStatus.InternetHttpSendRequestError
					End If
				Else
					' A failed request is split by whether a session handle was opened: no session
					' means the connection itself failed.
					If m_inet.hSession = 0 Then
						m_Stat = TorreZoStatus.InternetConnectError
					Else
						m_Stat = TorreZoStatus.InternetHttpOpenRequestError
					End If
				End If

			Else
				m_Stat = TorreZoStatus.InternetOpenError
			End If

			' m_LoadingURL is cleared and the connection closed on every path inside the guard.
			' This also runs after a stop request from DisplayFromHTTPStop.
			m_LoadingURL = False
			m_inet.CloseCnx()

			End If
		End If

		Erase arByte

		Return m_Stat
	End Function

	''' <param name="arBytes">Array of bytes to load</param>
	Public Function DisplayFromByteArray(ByRef arBytes() As Byte) As TorreZoStatus

		If Not (CheckLicenseImageViewer()) Then
			m_Stat = TorreZoStatus.Aborted
		Else
			LoadFromByteArray(arBytes, False)
		End If

		Return m_Stat

	End Function

	''' <param name="arBytes">Array of bytes to load</param>
	Public Function DisplayFromByteArrayICM(ByRef arBytes() As Byte) As TorreZoStatus
		If Not (CheckLicenseImageViewer()) Then
			m_Stat = TorreZoStatus.Aborted
		Else
			LoadFromByteArray(arBytes, True)
		End If
		Return m_Stat
	End Function


	''' <summary>Loads the given string into the viewer.</summary>
	''' <param name="Data">Data to load</param>
	Public Function DisplayFromString(ByVal Data As String) As TorreZoStatus
		Dim arByte() As Byte, SLen As Integer

		SLen = Len(Data)

		If SLen > 0 Then
			' Code page 1252 is single-byte, so each character becomes one byte. Characters
			' outside that code page do not round-trip.
			arByte = System.Text.Encoding.GetEncoding(1252).GetBytes(Data)

			' UBound > 0 needs at least two bytes. A one-character string therefore ends in
			' GenericError.
			If UBound(arByte) > 0 Then
				' The load status comes back through m_Stat.
				DisplayFromByteArray(arByte)
			Else
				m_Stat = TorreZoStatus.GenericError
			End If

		Else
			m_Stat = TorreZoStatus.InvalidParameter
		End If

		Erase arByte
		Return m_Stat
	End Function

	''' <param name="Data">Data to load</param>
	Public Function DisplayFromStringICM(ByVal Data As String) As TorreZoStatus
		Dim arByte() As Byte, SLen As Integer

		SLen = Len(Data)

		If SLen > 0 Then
			arByte = System.Text.Encoding.GetEncoding(1252).GetBytes(Data)

			If UBound(arByte) > 0 Then
				DisplayFromByteArrayICM(arByte)
			Else
				m_Stat = TorreZoStatus.GenericError
			End If

		Else
			m_Stat = TorreZoStatus.InvalidParameter
		End If

		Erase arByte
		Return m_Stat
	End Function

	''' <summary>Loads the given file into the viewer.</summary>
	''' <param name="FilePath">Path to the file to load</param>
	Public Function DisplayFromFile(ByVal FilePath As String) As TorreZoStatus
		Return DisplayFromFile(FilePath, "")
	End Function

	Public Function DisplayFromFile(ByVal FilePath As String, ByVal PassWord As String) As TorreZoStatus
		Return DisplayFromFile(FilePath, PassWord, False)
	End Function

	Private Function DisplayFromFile(ByVal FilePath As String, ByVal PassWord As String, ByVal bUseICM As Boolean) As TorreZoStatus
		Dim Format As DocumentFormat, bIgnorePdf As Boolean = False, s As TorreZoStatus

		If Not (CheckLicenseImageViewer()) Then

			m_Stat = TorreZoStatus.Aborted

		Else

			If m_DocumentType = DocumentType.DocumentTypePDF Then PdfCloseNativePdf()

			ReinitViewer(False, False, False, False, False, False, False, False)

			' An empty or blank path opens a file dialog instead.
			If Len(Trim(FilePath)) = 0 Then FilePath = SelectOneFileOpenDialog(Me)

			FilePath = GoodPath(FilePath)

			If System.IO.File.Exists(FilePath) Then

				Format = GetDocumentFormatFromFile(FilePath)

				Select Case (Format)

					Case DocumentFormat.DocumentFormatEMF, DocumentFormat.DocumentFormatWMF

						DisplayFromMetaFile(FilePath)

					Case DocumentFormat.DocumentFormatPDF

						' A PDF is opened with False here. The retry path below passes True.
						DisplayFromPdfFile(FilePath, PassWord, False)
						bIgnorePdf = True

					Case Else

						DisplayFromImageFile(FilePath, bUseICM)

				End Select

				' When the first loader fails, the file is tried again as a metafile and then as a
				' PDF. If both retries fail, the caller gets the first error (s), not the last
				' one. A PDF that fails to open is not retried, because bIgnorePdf is set.
				If Not m_Stat = TorreZoStatus.OK And Not bIgnorePdf Then

					s = m_Stat
					m_Stat = TorreZoStatus.OK

					DisplayFromMetaFile(FilePath)

					If (m_Stat <> TorreZoStatus.OK) Then
						m_Stat = TorreZoStatus.OK
						DisplayFromPdfFile(FilePath, PassWord, True)
					End If

					If (m_Stat <> TorreZoStatus.OK) Then m_Stat = s

				End If
			Else
				m_Stat = TorreZoStatus.FileNotFound
			End If
		End If

		Return m_Stat
	End Function

	''' <param name="FilePath">Path to the file to load</param>
	Private Sub DisplayFromImageFile(ByVal FilePath As String, ByVal bUseICM As Boolean)

		' The image is loaded from a temporary copy only if the copy exists; otherwise the
		' original path is used.
		If (m_ForceTemporaryModeForImage) Then
			FileCopy(FilePath, m_TmpImageFilePath)
			If System.IO.File.Exists(m_TmpImageFilePath) Then
				m_IsTmpImageFilePath = True
				FilePath = m_TmpImageFilePath
			End If
		End If

		m_Stat = LoadFromFile(m_NativeImage, FilePath, bUseICM, False, True, Nothing, True, True)

		If (m_Stat = TorreZoStatus.OK) Then

			m_DocumentType = DocumentType.DocumentTypeBitmap
			LoadImageProperties(0)
			UpdateCurrentPage(1)
			RefreshControl(0)

		ElseIf (m_IsTmpImageFilePath) Then

			DeleteTmpImageFilePath()

		End If

	End Sub

End Class
