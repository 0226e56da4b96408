' Maps mouse positions onto the page, works out and bounds the zoom for the current zoom mode, and
' manages the native image handles that the viewer paints. CalcNextZoom, CalcZoomRanges and
' CalcMousePos all read shared page state such as m_PageWidth, m_PageHeight, m_ResRatio,
' m_DocumentType and m_PageRotation. For PDF pages they ask m_NativePdf for zooms and sizes
' instead. DisplayImage picks one image handle to paint: a handle passed to it, the cloned copy,
' or the native image. It may turn that image into premultiplied 32bpp ARGB before handing a GDI+
' bitmap to PaintImage. CloseNativeImage releases the clone first, then the native image, then any
' temporary file.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO

Imports System
Imports TorsaLio.GdPictureDocument
Imports TorsaLio.GdPicturePDF

Partial Public Class GdViewer
	Inherits System.Windows.Forms.UserControl

	''' <summary>
	''' In the width-fit and height-fit zoom modes, the other scroll bar's size is taken off the
	''' client area when the page would overflow. CalcZoomRanges also uses these sizes.
	''' </summary>
	Private WithEvents m_VScroll As New VScrollBarEx
	Private WithEvents m_HScroll As New HScrollBarEx

	Private WithEvents m_WebTransfer As New cWebTransfer
	Private WithEvents m_Printer As New cPrinter

	Friend Property HasCustomCursor() As Boolean
		Get
			Return m_HasCustomCursor
		End Get
		Set(ByVal value As Boolean)
			m_HasCustomCursor = value
		End Set
	End Property

	''' <summary>
	''' Handle of the 32bpp premultiplied copy made by CloneNativeImage. A value of 0 means no clone
	''' exists, so the native image is painted directly.
	''' </summary>
	Friend ReadOnly Property ClonedNativeImage() As Integer
		Get
			Return m_ClonedNativeImage
		End Get
	End Property

	Friend ReadOnly Property AnnotationManager() As AnnotationManager
		Get
			Return m_AnnotationManager
		End Get
	End Property

	Friend Property PageRotation() As RotateFlipType
		Get
			Return m_PageRotation
		End Get
		Set(ByVal value As RotateFlipType)
			m_PageRotation = value
		End Set
	End Property

	Private WithEvents m_AnnotationManager As AnnotationManager

	''' <summary>
	''' Hidden from the editor. The getter always returns Nothing and the setter discards the value,
	''' so the control never shows a background image.
	''' </summary>
	<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
	Public Overloads Property BackgroundImage As Bitmap
		Get
			Return Nothing
		End Get
		Set(ByVal value As Bitmap)
		End Set
	End Property

	''' <summary>
	''' Always reports ImageLayout.None and ignores any assignment, to match the hidden
	''' BackgroundImage.
	''' </summary>
	<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
	Public Overloads Property BackgroundImageLayout As ImageLayout
		Get
			Return System.Windows.Forms.ImageLayout.None
		End Get
		Set(ByVal value As ImageLayout)
		End Set
	End Property

	''' <summary>
	''' Turns viewer pixels into document coordinates and clamps them to 0 through page size minus
	''' 1. For example, with a page width of 800, a mapped x of -5 becomes 0 and 812 becomes 799.
	''' With no image, a zero canvas zoom or an empty client area, both coordinates are reset to 0.
	''' </summary>
	Private Sub CalcMousePos(ByVal X As Integer, ByVal y As Integer)
		If m_NativeImage <> 0 And GetCanvasZoom() <> 0 And Me.ClientRectangle.Height > 0 And Me.ClientRectangle.Width > 0 Then
			CoordViewerToDocument(X, y, m_MouseX, m_MouseY)
			If m_MouseX < 0 Then
				m_MouseX = 0
			ElseIf m_MouseX > m_PageWidth - 1 Then
				m_MouseX = m_PageWidth - 1
			End If
			If m_MouseY < 0 Then
				m_MouseY = 0
			ElseIf m_MouseY > m_PageHeight - 1 Then
				m_MouseY = m_PageHeight - 1
			End If
		Else
			m_MouseX = 0
			m_MouseY = 0
		End If
	End Sub

	''' <summary>
	''' Returns the zoom for m_ZoomMode without applying it. Bitmaps and metafiles compute the zoom
	''' from page pixels, and height-based zooms are multiplied by m_ResRatio. PDF pages ask the
	''' native PDF object for the zoom that fits a pixel width or height at the current rotation.
	''' </summary>
	Private Function CalcNextZoom() As Double
		Dim NewZoom As Double
		Dim ClientHeight As Integer = Nothing
		Dim ClientWidth As Integer = Nothing
		GetClientSize(ClientWidth, ClientHeight)
		Dim myPageRatio As Double
		Dim NZHeight As Double
		Dim NZWidth As Double
		Select Case m_ZoomMode
			Case ViewerZoomMode.ZoomMode100
				NewZoom = 1
			Case ViewerZoomMode.ZoomModeFitToViewer
				' Whichever side limits the page is fitted. With a client of 1000x500 (ratio 2)
				' and a page ratio of 0.75, the page is relatively taller, so the zoom fits the
				' height.
				myPageRatio = ClientWidth / ClientHeight
				Select Case m_DocumentType
					Case DocumentType.DocumentTypeBitmap, DocumentType.DocumentTypeMetaFile
						If GetPageRatio() < myPageRatio Then
							NewZoom = ClientHeight / m_PageHeight * m_ResRatio
						Else
							NewZoom = ClientWidth / m_PageWidth
						End If
					Case DocumentType.DocumentTypePDF
						If GetPageRatio() < myPageRatio Then
							NewZoom = m_NativePdf.GDPDFPLUGGetZoomForHeight(ClientHeight, m_PageRotation)
						Else
							NewZoom = m_NativePdf.GDPDFPLUGGetZoomForWidth(ClientWidth, m_PageRotation)
						End If
				End Select
			Case ViewerZoomMode.ZoomModeWidthViewer
				Select Case m_DocumentType
					Case DocumentType.DocumentTypeBitmap, DocumentType.DocumentTypeMetaFile
						NewZoom = ClientWidth / m_PageWidth
						NZWidth = m_PageWidth * NewZoom
						NZHeight = NZWidth / GetPageRatio()
						' Fitting the width made the page taller than the client, so a vertical
						' scroll bar would appear and take up width. The zoom is therefore
						' recomputed for the narrower area. If the page then no longer overflows
						' vertically, the code falls back to fitting the height.
						If NZHeight > ClientHeight And m_ScrollBars Then
							ClientWidth = Me.ClientRectangle.Width - m_VScroll.Width
							NewZoom = ClientWidth / m_PageWidth
							NZWidth = m_PageWidth * NewZoom
							NZHeight = NZWidth / GetPageRatio()
							If NZHeight < ClientHeight Then
								NewZoom = ClientHeight / m_PageHeight * m_ResRatio
							End If
						End If
						Exit Select
					Case DocumentType.DocumentTypePDF
						NewZoom = m_NativePdf.GDPDFPLUGGetZoomForWidth(ClientWidth, m_PageRotation)
						NZWidth = m_NativePdf.GDPDFPLUGGetWidthForZoom(NewZoom, m_PageRotation)
						NZHeight = m_NativePdf.GDPDFPLUGGetHeightForZoom(NewZoom, m_PageRotation)
						If NZHeight > ClientHeight And m_ScrollBars Then
							ClientWidth = Me.ClientRectangle.Width - m_VScroll.Width
							NewZoom = m_NativePdf.GDPDFPLUGGetZoomForWidth(ClientWidth, m_PageRotation)
							NZWidth = m_NativePdf.GDPDFPLUGGetWidthForZoom(NewZoom, m_PageRotation)
							NZHeight = m_NativePdf.GDPDFPLUGGetHeightForZoom(NewZoom, m_PageRotation)
							If NZHeight < ClientHeight Then
								NewZoom = m_NativePdf.GDPDFPLUGGetZoomForHeight(ClientHeight, m_PageRotation)
							End If
						End If
						Exit Select
				End Select
			Case ViewerZoomMode.ZoomModeHeightViewer
				Select Case m_DocumentType
					Case DocumentType.DocumentTypeBitmap, DocumentType.DocumentTypeMetaFile
						NewZoom = ClientHeight / m_PageHeight * m_ResRatio
						NZWidth = m_PageWidth * NewZoom
						' Mirror of the width-fit case: the horizontal scroll bar's height is
						' taken off, and the code falls back to fitting the width if the page
						' becomes narrower than the client.
						If NZWidth > ClientWidth And m_ScrollBars Then
							ClientHeight = Me.ClientRectangle.Height - m_HScroll.Height
							NewZoom = ClientHeight / m_PageHeight * m_ResRatio
							NZWidth = m_PageWidth * NewZoom
							If NZWidth < ClientWidth Then NewZoom = ClientWidth / m_PageWidth
						End If
					Case DocumentType.DocumentTypePDF
						NewZoom = m_NativePdf.GDPDFPLUGGetZoomForHeight(ClientHeight, m_PageRotation)
						NZWidth = m_NativePdf.GDPDFPLUGGetWidthForZoom(NewZoom, m_PageRotation)
						If NZWidth > ClientWidth And m_ScrollBars Then
							ClientHeight = Me.ClientRectangle.Height - m_HScroll.Height
							NewZoom = m_NativePdf.GDPDFPLUGGetZoomForHeight(ClientHeight, m_PageRotation)
							NZWidth = m_NativePdf.GDPDFPLUGGetWidthForZoom(NewZoom, m_PageRotation)
							If NZWidth < ClientWidth Then NewZoom = m_NativePdf.GDPDFPLUGGetZoomForWidth(ClientWidth, m_PageRotation)
						End If
				End Select
			Case ViewerZoomMode.ZoomModeToViewer
				' Unlike the other modes, this one also sets the display size to the client area.
				' Its bitmap branch uses the full ClientRectangle height rather than ClientHeight.
				m_DisplayWidth = ClientWidth
				m_DisplayHeight = ClientHeight
				myPageRatio = ClientWidth / ClientHeight
				Select Case m_DocumentType
					Case DocumentType.DocumentTypeBitmap, DocumentType.DocumentTypeMetaFile
						NewZoom = Me.ClientRectangle.Height / m_PageHeight * m_ResRatio
					Case DocumentType.DocumentTypePDF
						If GetPageRatio() < myPageRatio Then
							NewZoom = m_NativePdf.GDPDFPLUGGetZoomForHeight(ClientHeight, m_PageRotation)
						Else
							NewZoom = m_NativePdf.GDPDFPLUGGetZoomForWidth(ClientWidth, m_PageRotation)
						End If
				End Select
			' Zoom-to-area request. The custom area is fitted by the smaller of the width and
			' height ratios; for example, a client of 800x600 and an area of 200x300 give 4 and 2,
			' so 2 is used. The mode then switches to ZoomModeCustom, so the request is handled
			' once. For PDF the area is first divided by m_Zoom.
			Case 99999
				ClearRect()
				If m_CustomAreaZoomWidth > 0 And m_CustomAreaZoomHeight > 0 Then
					Select Case m_DocumentType
						Case DocumentType.DocumentTypeBitmap, DocumentType.DocumentTypeMetaFile
							NewZoom = ClientWidth / m_CustomAreaZoomWidth
							If (ClientHeight / m_CustomAreaZoomHeight) < NewZoom Then
								NewZoom = ClientHeight / m_CustomAreaZoomHeight
							End If
						Case DocumentType.DocumentTypePDF
							NewZoom = ClientWidth / (m_CustomAreaZoomWidth / m_Zoom)
							If (ClientHeight / (m_CustomAreaZoomHeight / m_Zoom)) < NewZoom Then
								NewZoom = ClientHeight / (m_CustomAreaZoomHeight / m_Zoom)
							End If
					End Select
					m_ZoomMode = ViewerZoomMode.ZoomModeCustom
					m_ZoomOnArea = True
				Else
					' An empty area leaves the zoom unchanged, and the mode stays 99999.
					NewZoom = m_Zoom
				End If
			Case Else
				' Custom and any other modes keep the current zoom.
				NewZoom = m_Zoom
		End Select
		Return NewZoom
	End Function

	''' <summary>
	''' Sets m_ZoomMin and m_ZoomMax for the current page, pushes an out-of-range m_Zoom back inside
	''' through UpdateZoom, and keeps m_ZoomMaxUser within the same range.
	''' </summary>
	Private Sub CalcZoomRanges()
		Dim nWidth As Integer
		Dim nHeight As Integer
		Select Case m_DocumentType
			Case DocumentType.DocumentTypeBitmap, DocumentType.DocumentTypeMetaFile
				' For bitmaps, the page's larger side may grow to the client size (less the scroll
				' bar) plus 32765 pixels, and may shrink to 1 pixel. Example: page width 2000 is
				' the larger side and the client width is 1017 with a 17-pixel scroll bar, so
				' nWidth is 33765, the maximum is about 16.88 and the minimum is 0.0005.
				nWidth = 32765 + Me.ClientRectangle.Width - m_VScroll.Width
				nHeight = 32765 + Me.ClientRectangle.Height - m_HScroll.Height
				If m_PageWidth > 0 And m_PageHeight > 0 Then
					If m_PageWidth > m_PageHeight / m_ResRatio Then
						m_ZoomMax = nWidth / m_PageWidth
						m_ZoomMin = 1 / m_PageWidth
					Else
						m_ZoomMax = nHeight / (m_PageHeight / m_ResRatio)
						m_ZoomMin = 1 / (m_PageHeight / m_ResRatio)
					End If
				Else
					' With no page size known, the range collapses to exactly 1.
					m_ZoomMax = 1
					m_ZoomMin = 1
				End If
			Case DocumentType.DocumentTypePDF
				Dim zmax1 As Double, zmax2 As Double
				Dim zmin1 As Double, zmin2 As Double
				' For PDF, the maximum is the smaller zoom that keeps both sides within the
				' rendering pixel limit. The minimum is the larger zoom that makes either side 1
				' pixel.
				zmax1 = m_NativePdf.GDPDFPLUGGetZoomForWidth(GdPicturePDFGlobals.Get_MAX_MAX_PIXEL_FOR_PDF_RENDERING(), m_PageRotation)
				zmax2 = m_NativePdf.GDPDFPLUGGetZoomForHeight(GdPicturePDFGlobals.Get_MAX_MAX_PIXEL_FOR_PDF_RENDERING(), m_PageRotation)
				zmin1 = m_NativePdf.GDPDFPLUGGetZoomForWidth(1, m_PageRotation)
				zmin2 = m_NativePdf.GDPDFPLUGGetZoomForHeight(1, m_PageRotation)
				m_ZoomMax = System.Math.Min(zmax1, zmax2)
				m_ZoomMin = System.Math.Max(zmin1, zmin2)
		End Select
		If m_Zoom > m_ZoomMax Then
			UpdateZoom(m_ZoomMax)
		ElseIf m_Zoom < m_ZoomMin Then
			UpdateZoom(m_ZoomMin)
		End If
		' Clamps the user maximum as Min(Max(user, min), max), so it always lies between m_ZoomMin
		' and m_ZoomMax.
		m_ZoomMaxUser = System.Math.Min(System.Math.Max(m_ZoomMaxUser, m_ZoomMin), m_ZoomMax)
	End Sub

	''' <summary>
	''' Disposes any earlier clone, then converts the native image into a new premultiplied 32bpp
	''' handle stored in m_ClonedNativeImage. DisplayImage uses the clone only when this returns OK.
	''' </summary>
	Private Function CloneNativeImage() As GdPictureStatus
		CloseClonedNativeImage()
		Return GdPictureBitmapManager.ConvertPixelFormat(m_NativeImage, PixelFormat.Format32bppPArgb, True, m_ClonedNativeImage, False, False)
	End Function

	Friend Sub CloseClonedNativeImage()
		If m_ClonedNativeImage <> 0 Then
			GdPictureBitmapManager.DisposeImage(m_ClonedNativeImage)
			m_ClonedNativeImage = 0
		End If
	End Sub

	''' <summary>
	''' The clone is released before the native image. The native handle is disposed only when the
	''' viewer owns it (not m_ExternalImage), but it is zeroed in both cases. m_Stat keeps the
	''' result of the dispose call.
	''' </summary>
	Private Sub CloseNativeImage()
		resetStatus()
		CloseClonedNativeImage()
		If m_NativeImage <> 0 Then
			If Not m_ExternalImage Then
				m_Stat = GdPictureBitmapManager.DisposeImage(m_NativeImage)
			End If
			m_NativeImage = 0
			DeleteTmpImageFilePath()
		End If
	End Sub

	''' <summary>
	''' Delete failures are swallowed, and the flag is cleared anyway, so the deletion is not
	''' attempted again.
	''' </summary>
	Private Sub DeleteTmpImageFilePath()
		If m_IsTmpImageFilePath Then
			Try
				If File.Exists(m_TmpImageFilePath) Then
					File.Delete(m_TmpImageFilePath)
				End If
			Catch
			End Try
			m_IsTmpImageFilePath = False
		End If
	End Sub

	''' <summary>
	''' Does nothing while m_LockViewer is set and creates background objects on first use.
	''' Annotations get a vertical zoom scaled by the resolution ratio; for example, 300 dpi
	''' horizontal and 150 dpi vertical give a ratio of 0.5, so the vertical zoom is twice the
	''' horizontal one.
	''' </summary>
	Private Sub DisplayImage(Optional ByVal nImageRef As Integer = 0I, Optional ByVal ForceHQ As Boolean = False)
		If m_LockViewer Then Exit Sub
		If m_bgGraphics Is Nothing Then CreateBackgroundObjects()
		If m_RenderGdPictureAnnots Then
			If m_AnnotationManager IsNot Nothing Then
				Dim ratio As Single = m_VerticalResolution / m_HorizontalResolution
				m_AnnotationManager.AnnotationUnderLayer.SetCanvasState(Me.GetCanvasZoom, Me.GetCanvasZoom / ratio, m_HorizontalResolution, m_VerticalResolution, m_DisplayLeft, m_DisplayTop, m_DisplayWidth, m_DisplayHeight, m_DocumentType = DocumentType.DocumentTypePDF, m_PageRotation)
			End If
		End If
		m_ForceHQ = ForceHQ
		' An explicit nImageRef wins; otherwise the clone is preferred over the native image.
		If nImageRef = 0 Then
			If m_ClonedNativeImage = 0 Then
				If m_ImageForPaintID <> m_NativeImage Then
					m_ImageForPaintID = m_NativeImage
				End If
			ElseIf m_ImageForPaintID <> m_ClonedNativeImage Then
				m_ImageForPaintID = m_ClonedNativeImage
			End If
		ElseIf m_ImageForPaintID <> nImageRef Then
			m_ImageForPaintID = nImageRef
		End If

		' No image is available, so nothing is painted.
		If m_ImageForPaintID = 0 Then Exit Sub
		' Bitmaps other than GIF are brought to premultiplied 32bpp when drawing speed is
		' optimized. Multi-page bitmaps get a clone so the native page keeps its format,
		' single-page ones are converted in place, and external images are left untouched.
		If (m_OptimizeDrawingSpeed And m_DocumentType = DocumentType.DocumentTypeBitmap) And GdPictureBitmapManager.GetDescriptorImageFormat(m_ImageForPaintID) <> DocumentFormat.DocumentFormatGIF Then
			Dim DisplayedPixelFormat As PixelFormat = GdPictureBitmapManager.GetGdPictureImagePixelFormat(m_ImageForPaintID)

			If DisplayedPixelFormat <> PixelFormat.Format32bppPArgb Then
				If Not m_ExternalImage Then
					If m_DocumentType = DocumentType.DocumentTypeBitmap And PageCount > 1 Then
						If CloneNativeImage() = GdPictureStatus.OK Then
							m_ImageForPaintID = m_ClonedNativeImage
						End If
					Else
						GdPictureBitmapManager.ConvertPixelFormat(m_ImageForPaintID, PixelFormat.Format32bppPArgb, False, 0I, False, False)
					End If
				End If
			End If
		End If
		' The GDI+ bitmap is fetched only after any conversion, so it has the final pixel format.
		m_ImageForPaintBITMAP = GdPictureBitmapManager.GetGdiplusBitmap(m_ImageForPaintID)
		PaintImage()
	End Sub

	''' <summary>
	''' Bitmaps and metafiles are drawn scaled by m_Zoom. PDF pages and any other type use a canvas
	''' scale of 1.
	''' </summary>
	Private Function GetCanvasZoom() As Double
		Select Case m_DocumentType
			Case DocumentType.DocumentTypeBitmap, DocumentType.DocumentTypeMetaFile
				Return m_Zoom
			Case DocumentType.DocumentTypePDF
				Return 1
		End Select
		Return 1
	End Function

	''' <summary>
	''' Uses the same preference as DisplayImage's default: the clone if it exists, otherwise the
	''' native image.
	''' </summary>
	Private Function GetDisplayedImage() As Integer
		Dim nImage As Integer
		If m_ClonedNativeImage = 0 Then
			nImage = m_NativeImage
		Else
			nImage = m_ClonedNativeImage
		End If
		Return nImage
	End Function
End Class
