' Private helpers of the viewer control that convert between document, region and screen
' coordinates, choose the interpolation mode, read image properties and render the current page
' into the m_bgGraphics back buffer. PaintImage is the central path: it works out which part of
' the page is visible from the zoom mode, display offsets and client size, clamps that slice to
' the page, draws it with retry fallbacks, raises the document and page events, then refreshes the
' control. LoadImageProperties fills the page size, resolutions and m_ResRatio that GetPageRatio,
' PaintImage and the coordinate helpers read. The rectangle and region hit tests share a 4-pixel
' tolerance and go through CoordDocumentToViewer and CoordViewerToDocument.
Imports System.Drawing.Printing

Partial Public Class GdViewer
    Inherits System.Windows.Forms.UserControl


#Region "Variables"

#End Region

#Region "Private Members"
    ''' <summary>
    ''' Returns the union of the source and destination rectangles, widened for a border. Left and
    ''' top move out by BorderWidth, and right and bottom end 2*BorderWidth past the larger edge.
    ''' Example: src (10,10,20,20), dst (15,5,20,20), border 2 gives X=8, Y=3, Width=35-8+4=31,
    ''' Height=30-3+4=31.
    ''' </summary>
    Private Function CalcInvalidateRect(ByVal SrcRegLeft As Double, ByVal SrcRegTop As Double, ByVal SrcRegWidth As Double, ByVal SrcRegHeight As Double, ByVal DstRegLeft As Double, ByVal DstRegTop As Double, ByVal DstRegWidth As Double, ByVal DstRegHeight As Double, ByVal BorderWidth As Integer) As Rectangle
        Dim rRect As Rectangle
        Dim SrcRegRight As Double
        Dim SrcRegBottom As Double
        Dim DstRegRight As Double
        Dim DstRegBottom As Double
        SrcRegRight = SrcRegLeft + SrcRegWidth
        SrcRegBottom = SrcRegTop + SrcRegHeight
        DstRegRight = DstRegLeft + DstRegWidth
        DstRegBottom = DstRegTop + DstRegHeight
        rRect.X = CInt(Math.Round(CDbl(Math.Min(SrcRegLeft, DstRegLeft)) - CDbl(BorderWidth)))
        rRect.Y = CInt(Math.Round(CDbl(Math.Min(SrcRegTop, DstRegTop)) - CDbl(BorderWidth)))
        rRect.Width = CInt(Math.Round(CDbl(Math.Max(SrcRegRight, DstRegRight)) - CDbl(rRect.X) + CDbl(BorderWidth) * 2))
        rRect.Height = CInt(Math.Round(CDbl(Math.Max(SrcRegBottom, DstRegBottom)) - CDbl(rRect.Y) + CDbl(BorderWidth) * 2))

        CalcInvalidateRect = rRect
    End Function

    ''' <summary>
    ''' At a zoom of exactly 1, pixels map one to one, so NearestNeighbor is used whatever the
    ''' quality setting. In auto quality mode this function also writes m_DisplayQuality as a side
    ''' effect: the high-quality flag picks bicubic, and otherwise it picks the low setting. In
    ''' manual mode both bilinear settings map to HighQualityBilinear, and a value not listed keeps
    ''' Default.
    ''' </summary>
    Private Function GetInterpolationMode() As System.Drawing.Drawing2D.InterpolationMode
        Dim lInterpolationMode As System.Drawing.Drawing2D.InterpolationMode = Drawing.Drawing2D.InterpolationMode.Default

        If Me.GetCanvasZoom <> 1 Then
            If m_DisplayQualityAuto Then
                If m_AskQualityHQ Then
                    lInterpolationMode = Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
                    m_DisplayQuality = TorsaLio.DisplayQuality.DisplayQualityBicubicHQ
                Else
                    lInterpolationMode = Drawing.Drawing2D.InterpolationMode.NearestNeighbor
                    m_DisplayQuality = TorsaLio.DisplayQuality.DisplayQualityLow
                End If
            Else
                Select Case Me.DisplayQuality
                    Case TorsaLio.DisplayQuality.DisplayQualityLow
                        lInterpolationMode = Drawing.Drawing2D.InterpolationMode.NearestNeighbor
                    Case TorsaLio.DisplayQuality.DisplayQualityBilinear
                        lInterpolationMode = Drawing.Drawing2D.InterpolationMode.HighQualityBilinear
                    Case TorsaLio.DisplayQuality.DisplayQualityBicubic
                        lInterpolationMode = Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
                    Case TorsaLio.DisplayQuality.DisplayQualityBilinearHQ
                        lInterpolationMode = Drawing.Drawing2D.InterpolationMode.HighQualityBilinear
                    Case TorsaLio.DisplayQuality.DisplayQualityBicubicHQ
                        lInterpolationMode = Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
                End Select
            End If
        Else
            lInterpolationMode = Drawing.Drawing2D.InterpolationMode.NearestNeighbor
        End If

        GetInterpolationMode = lInterpolationMode
    End Function

    ''' <summary>
    ''' Returns page width divided by height, or 1 when the sizes are not positive or the document
    ''' type is not handled. For bitmaps the ratio is multiplied by m_ResRatio (vertical over
    ''' horizontal resolution). Example: 200x100 pixels at 300 horizontal and 150 vertical dpi gives
    ''' 2*0.5=1. PDF sizes come from the plugin under the current page rotation.
    ''' </summary>
    Private Function GetPageRatio() As Double
        Dim dRatio As Double
        Dim dWidth As Double
        Dim dHeight As Double

        dRatio = 1

        Select Case m_DocumentType
            Case DocumentType.DocumentTypeBitmap, DocumentType.DocumentTypeMetaFile
                If m_PageWidth > 0 And m_PageHeight > 0 Then
                    dRatio = (CDbl(m_PageWidth) / CDbl(m_PageHeight)) * m_ResRatio
                End If
            Case TorsaLio.DocumentType.DocumentTypePDF
                Call m_NativePdf.GDPDFPLUGPageSizes(dWidth, dHeight, m_PageRotation)
                If dWidth > 0 And dHeight > 0 Then
                    dRatio = dWidth / dHeight
                End If
        End Select

        GetPageRatio = dRatio
    End Function

    ''' <summary>
    ''' True only when a rectangle exists and the point lies inside it, with the rectangle grown by
    ''' 4 pixels on every side to ease grabbing its edges.
    ''' </summary>
    Private Function IsOnRect(ByVal X As Integer, ByVal y As Integer) As Boolean
        IsOnRect = IsRect() And (X >= m_Rectangle.Left - 4 And X <= m_Rectangle.Left + m_Rectangle.Width + 4 And y >= m_Rectangle.Top - 4 And y <= m_Rectangle.Top + m_Rectangle.Height + 4)
    End Function

    ''' <summary>
    ''' Maps a region to viewer pixels. Region values are multiplied by the resolution to get
    ''' document pixels, and the size is then scaled by the canvas zoom. The corner is converted
    ''' with rotation applied, so the rotation cases below move it and swap the extents so the
    ''' outputs describe the on-screen box.
    ''' </summary>
    Private Sub RegionCoordsToViewerCoords(ByVal Reg As HRegion, ByRef RectLeft As Integer, ByRef RectTop As Integer, ByRef RectWidth As Integer, ByRef RectHeight As Integer, ByVal ForRegPainting As Boolean)
        Dim l As Integer
        Dim T As Integer
        Dim h As Integer
        Dim W As Integer
        Dim LeftDbl As Double
        Dim TopDbl As Double

        Call CoordDocumentToViewer(CDbl(Reg.Left * m_HorizontalResolution), CDbl(Reg.Top * m_VerticalResolution), LeftDbl, TopDbl, False)
        RectLeft = CInt(LeftDbl)

        ' For painting, the top is moved down by half the scaled height, giving the region's
        ' vertical middle instead of its top edge.
        If ForRegPainting Then
            RectTop = CInt(TopDbl + Reg.Height * m_VerticalResolution * GetCanvasZoom / 2)
        Else
            RectTop = CInt(TopDbl)
        End If

        RectHeight = CInt(Reg.Height * m_VerticalResolution * GetCanvasZoom)
        RectWidth = CInt(Reg.Width * m_HorizontalResolution * GetCanvasZoom)

        ' Example for Rotate90: left 100, width 40, height 20 becomes left 80, width 20, height
        ' 40. When painting, the top is shifted by (40-20)/2=10.
        If m_PageRotation <> Drawing.RotateFlipType.RotateNoneFlipNone Then
            l = RectLeft
            T = RectTop
            W = RectWidth
            h = RectHeight

            Select Case m_PageRotation
                Case RotateFlipType.Rotate90FlipNone
                    l = RectLeft - RectHeight
                    h = RectWidth
                    W = RectHeight
                    If ForRegPainting Then
                        T = CInt(RectTop + (CDbl(RectWidth) - CDbl(RectHeight)) / 2)
                    Else
                        T = RectTop
                    End If
                Case RotateFlipType.Rotate180FlipNone
                    l = RectLeft - RectWidth
                    T = RectTop - RectHeight
                Case RotateFlipType.Rotate270FlipNone
                    If ForRegPainting Then
                        T = CInt(RectTop - RectHeight - (CDbl(RectWidth) - CDbl(RectHeight)) / 2)
                    Else
                        ' This reduces to RectTop - RectWidth. Example: top 200 and width 40 give
                        ' 160.
                        T = RectTop - RectHeight - (RectWidth - RectHeight)
                    End If
                    h = RectWidth
                    W = RectHeight
            End Select

            RectLeft = l
            RectTop = T
            RectWidth = W
            RectHeight = h
        End If
    End Sub

    ''' <summary>
    ''' Inverse of RegionCoordsToViewerCoords for the corner, which is converted back through
    ''' CoordViewerToDocument and then divided by resolution. The size is divided by resolution
    ''' times zoom, with no rotation cases.
    ''' </summary>
    Private Sub ViewerCoordsToRegionCoords(ByRef Reg As HRegion, ByVal RectLeft As Integer, ByVal RectTop As Integer, ByVal RectWidth As Integer, ByVal RectHeight As Integer)
        Dim l As Double
        Dim t As Double

        Call CoordViewerToDocument(RectLeft, RectTop, l, t)
        Reg.Left = CSng(l / m_HorizontalResolution)
        Reg.Top = CSng(t / m_VerticalResolution)
        Reg.Width = CSng(CDbl(RectWidth) / (CDbl(m_HorizontalResolution) * Me.GetCanvasZoom))
        Reg.Height = CSng(CDbl(RectHeight) / (CDbl(m_VerticalResolution) * Me.GetCanvasZoom))
    End Sub

    ''' <summary>
    ''' Non-editable regions never count as hit. An editable region is hit when the point is within
    ''' 4 pixels of its unrotated viewer box (ForRegPainting False).
    ''' </summary>
    Private Function IsOnRegion(ByVal X As Integer, ByVal y As Integer, ByRef Reg As HRegion) As Boolean
        Dim lH As Integer
        Dim lL As Integer
        Dim lt As Integer
        Dim lW As Integer

        Call RegionCoordsToViewerCoords(Reg, lL, lt, lW, lH, False)
        IsOnRegion = Reg.Editable And (X >= lL - 4 And X <= lL + lW + 4 And y >= lt - 4 And y <= lt + lH + 4)
    End Function

    ''' <summary>
    ''' Returns the index of the first region on the current page that the point hits, or -1. When
    ''' regions overlap, the lower index wins.
    ''' </summary>
    Private Function IsOnRegion(ByVal X As Integer, ByVal y As Integer) As Integer
        Dim i As Integer
        Dim lIsOnRegion As Integer = -1

        For i = 0 To m_RegionCount - 1
            If m_arRegion(i).Page = CurrentPage Then
                If IsOnRegion(X, y, m_arRegion(i)) Then
                    lIsOnRegion = i
                    Exit For
                End If
            End If
        Next i

        IsOnRegion = lIsOnRegion
    End Function

    ''' <summary>
    ''' Inclusive bounds test with no tolerance. X and y must already be in the same coordinate
    ''' space as the link.
    ''' </summary>
    Private Function IsOnPdfLink(ByVal X As Double, ByVal y As Double, ByRef Link As PDFLink) As Boolean
        IsOnPdfLink = X >= Link.X And X <= Link.X + Link.Width And y >= Link.Y And y <= Link.Y + Link.Height
    End Function

    ''' <summary>
    ''' A zero nImageRef means the current native image. The frame and animation information is
    ''' always read from m_NativeImage, while the size and resolution are read from nImageRef.
    ''' </summary>
    Private Sub LoadImageProperties(ByVal nImageRef As Integer, ByVal LoadFrameInfo As Boolean)
        Dim lFormat As DocumentFormat
        Dim lFramesCount As Integer

        If nImageRef = 0 Then nImageRef = m_NativeImage

        If LoadFrameInfo Then
            If m_DocumentType = DocumentType.DocumentTypeBitmap Or m_DocumentType = DocumentType.DocumentTypeMetaFile Then
                lFormat = Globals.GdPictureBitmapManager.GetDescriptorImageFormat(m_NativeImage)
                If lFormat = DocumentFormat.DocumentFormatGIF Then
                    If PageCount > 1 Then
                        ' GIF frame delays are stored in hundredths of a second, and multiplying
                        ' by 10 gives milliseconds. For example, a delay of 5 becomes 50. A zero
                        ' delay becomes 100 so that no frame is shown for no time.
                        ReDim m_arFramesDelay(PageCount - 1)
                        Call Globals.GdPictureBitmapManager.GifGetFrameDelay(m_NativeImage, m_arFramesDelay)
                        For lFramesCount = 0 To PageCount - 1
                            If m_arFramesDelay(lFramesCount) = 0 Then
                                m_arFramesDelay(lFramesCount) = 100
                            Else
                                m_arFramesDelay(lFramesCount) = m_arFramesDelay(lFramesCount) * 10
                            End If
                        Next lFramesCount
                    End If

                    ' Only a multi-frame GIF counts as animated. TIFF and JBIG2 clear the flag,
                    ' and other formats leave it as it was.
                    m_IsAnimatedGif = (PageCount > 1)
                ElseIf lFormat = DocumentFormat.DocumentFormatTIFF Then
                    m_IsAnimatedGif = False
                ElseIf lFormat = DocumentFormat.DocumentFormatJBIG2 Then
                    m_IsAnimatedGif = False
                End If
                ' Playback starts automatically when allowed. Otherwise the play menu item is only
                ' enabled for animated GIFs.
                If m_IsAnimatedGif And m_AnimateGIF Then
                    Me.GifPlay()
                Else
                    Me.mnplaygif.Enabled = m_IsAnimatedGif
                End If
            End If
        End If

        ' Each property is read only if the previous read succeeded, so m_Stat keeps the first
        ' failure. The clamping and CalcZoomRanges run only when every read returned OK.
        If nImageRef <> 0 Then
            m_Stat = Globals.GdPictureBitmapManager.GetHeight(nImageRef, m_PageHeight)
            If m_Stat = GdPictureStatus.OK Then
                m_Stat = Globals.GdPictureBitmapManager.GetWidth(nImageRef, m_PageWidth)
                If m_Stat = GdPictureStatus.OK Then
                    m_Stat = Globals.GdPictureBitmapManager.GetHorizontalResolution(nImageRef, m_HorizontalResolution)
                    If m_Stat = GdPictureStatus.OK Then
                        m_Stat = Globals.GdPictureBitmapManager.GetVerticalResolution(nImageRef, m_VerticalResolution)
                    End If
                    If m_Stat = GdPictureStatus.OK Then
                        ' The ratio is computed from the raw resolutions before clamping. It stays
                        ' 1 when resolution is ignored or the horizontal value is zero, which
                        ' avoids a division by zero.
                        If m_HorizontalResolution <> 0 And Not m_IgnoreDocumentResolution Then
                            m_ResRatio = m_VerticalResolution / m_HorizontalResolution
                        Else
                            m_ResRatio = 1
                        End If

                        ' Floors of 1 keep later divisions by resolution and page size from
                        ' hitting zero or negative values.
                        If m_HorizontalResolution <= 0F Then m_HorizontalResolution = 1F
                        If m_VerticalResolution <= 0F Then m_VerticalResolution = 1F
                        If m_PageHeight < 1 Then m_PageHeight = 1
                        If m_PageHeight < 1 Then m_PageHeight = 1

                        CalcZoomRanges()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Renders the visible part of the current page into m_bgGraphics and refreshes the control.
    ''' Status is reset at the start, and a zoom of zero or less aborts without drawing.
    ''' </summary>
    Private Sub PaintImage()
        Dim hDC As Integer
        Dim wDC As Integer
        Dim lDisplayLeft As Double
        Dim lDisplayTop As Double
        Dim lDisplayWidth As Double
        Dim lDisplayHeight As Double
        Dim lOnDocumentChange As Boolean
        Dim lImageAttributes As System.Drawing.Imaging.ImageAttributes

        Call resetStatus()
        lImageAttributes = New System.Drawing.Imaging.ImageAttributes

        Try
            ' Mirrored tiling makes edge pixels sample their own mirror instead of empty space
            ' when scaled, which avoids faint borders along the image edges.
            Call lImageAttributes.SetWrapMode(Drawing.Drawing2D.WrapMode.TileFlipXY)
            ' The quality timer is stopped while painting. It is re-enabled near the end after a
            ' low-quality auto paint, so a later high-quality repaint can follow.
            Me.TmQual.Enabled = False
            Call SetScrollDisplay()
            If Me.GetCanvasZoom > 0 Then

                Select Case m_DocumentType
                    Case DocumentType.DocumentTypeBitmap, DocumentType.DocumentTypeMetaFile
                        ' A document change is detected by comparing against the last painted
                        ' image handle or PDF object. BeforeDocumentChange is raised here, and
                        ' AfterDocumentChange is raised once drawing is done, even when the viewer
                        ' is locked.
                        If m_LastNativeImage <> m_NativeImage Then
                            RaiseEvent BeforeDocumentChange()
                            lOnDocumentChange = True
                            m_LastNativeImage = m_NativeImage
                        End If
                    Case DocumentType.DocumentTypePDF
                        If m_LastNativePdf IsNot m_NativePdf Then
                            RaiseEvent BeforeDocumentChange()
                            lOnDocumentChange = True
                            m_LastNativePdf = m_NativePdf
                        End If
                End Select

                If Not Me.LockViewer Then
                    ' In auto quality mode, each paint starts in low quality unless high quality
                    ' is forced.
                    If m_DisplayQualityAuto And Not (m_ForceHQ) Then
                        m_AskQualityHQ = False
                    End If
                    Call GetClientSize(wDC, hDC)

                    If m_Gamma <> 1.0F Then
                        Call lImageAttributes.SetGamma(m_Gamma)
                    End If

                    ' Each axis is handled separately. When the zoomed page is larger than the
                    ' client area, only the visible slice is drawn: the source start is the
                    ' negative display offset divided by zoom. Example: zoom 2, m_DisplayLeft -300
                    ' and client width 800 give source left 150 and source width 400. Otherwise
                    ' the whole width is drawn at the display offset. m_DisplayRight and
                    ' m_DisplayBottom hold the remaining margin.
                    If m_ZoomMode <> ViewerZoomMode.ZoomModeToViewer Then

                        If m_DisplayWidth > wDC Then
                            m_ImageSrcLeft = CInt(-m_DisplayLeft / GetCanvasZoom())
                            lDisplayLeft = 0
                            lDisplayWidth = wDC
                            m_ImageSrcWidth = CInt(wDC / GetCanvasZoom())
                            m_DisplayRight = m_DisplayWidth - wDC + m_DisplayLeft

                        Else
                            m_ImageSrcLeft = 0
                            lDisplayLeft = m_DisplayLeft
                            lDisplayWidth = m_DisplayWidth
                            m_ImageSrcWidth = m_PageWidth
                            m_DisplayRight = wDC - m_DisplayLeft - m_DisplayWidth

                        End If

                        If m_DisplayHeight > hDC Then
                            lDisplayTop = 0
                            lDisplayHeight = hDC
                            ' The vertical source values also use m_ResRatio, because the
                            ' displayed height includes the resolution ratio.
                            m_ImageSrcTop = -m_DisplayTop / GetCanvasZoom() * m_ResRatio
                            m_ImageSrcHeight = hDC / GetCanvasZoom() * m_ResRatio
                            m_DisplayBottom = m_DisplayHeight - hDC + m_DisplayTop

                        Else
                            m_ImageSrcTop = 0
                            lDisplayTop = m_DisplayTop
                            lDisplayHeight = m_DisplayHeight
                            m_ImageSrcHeight = m_PageHeight
                            m_DisplayBottom = hDC - m_DisplayTop - m_DisplayHeight

                        End If
                    Else
                        ' Fit-to-viewer mode stretches the whole page over the full client area
                        ' with no margins.
                        m_DisplayRight = 0
                        m_DisplayBottom = 0
                        lDisplayLeft = 0
                        lDisplayTop = 0
                        lDisplayHeight = hDC
                        lDisplayWidth = wDC
                        m_ImageSrcLeft = 0
                        m_ImageSrcTop = 0
                        m_ImageSrcWidth = m_PageWidth
                        m_ImageSrcHeight = m_PageHeight

                    End If

                    ' Clamps the slice so it never runs past the page, shifting it back instead of
                    ' shrinking it. Example: page width 1000, slice width 400 and left 700 give
                    ' left 600.
                    If m_ImageSrcWidth + m_ImageSrcLeft > m_PageWidth Then
                        m_ImageSrcLeft = m_PageWidth - m_ImageSrcWidth
                    End If

                    If m_ImageSrcHeight + m_ImageSrcTop > m_PageHeight Then
                        m_ImageSrcTop = m_PageHeight - m_ImageSrcHeight
                    End If


                    Call m_bgGraphics.Clear(MyBase.BackColor)
                    m_bgGraphics.SmoothingMode = Drawing.Drawing2D.SmoothingMode.None
                    m_bgGraphics.CompositingQuality = Drawing.Drawing2D.CompositingQuality.HighSpeed
                    m_bgGraphics.InterpolationMode = GetInterpolationMode()
                    m_bgGraphics.PixelOffsetMode = Drawing.Drawing2D.PixelOffsetMode.Half

                    ' Metafile bounds may not start at zero, so the source origin is offset by the
                    ' bounds' origin.
                    If m_DocumentType = DocumentType.DocumentTypeMetaFile Then
                        Dim w As RectangleF = m_ImageForPaintBITMAP.GetBounds(GraphicsUnit.Pixel)
                        m_ImageSrcLeft += w.Left
                        m_ImageSrcTop += w.Top
                    End If

                    ' On an out-of-memory or overflow error, the draw is retried once. If it fails
                    ' again, a thumbnail a third the size is drawn with every source value divided
                    ' by 3. A final failure sets OutOfMemory, and any other draw error sets
                    ' GenericError. Both show a message unless silent mode is on.
                    Try
                        m_bgGraphics.DrawImage(m_ImageForPaintBITMAP, New Rectangle(CInt(lDisplayLeft), CInt(lDisplayTop), CInt(lDisplayWidth), CInt(lDisplayHeight)), CInt(m_ImageSrcLeft), CInt(m_ImageSrcTop), CInt(m_ImageSrcWidth), CInt(m_ImageSrcHeight), Drawing.GraphicsUnit.Pixel, lImageAttributes)
                    Catch rDrawException As Exception When TypeOf rDrawException Is OutOfMemoryException OrElse TypeOf rDrawException Is OverflowException
                        Try
                            m_bgGraphics.DrawImage(m_ImageForPaintBITMAP, New Rectangle(CInt(lDisplayLeft), CInt(lDisplayTop), CInt(lDisplayWidth), CInt(lDisplayHeight)), CInt(m_ImageSrcLeft), CInt(m_ImageSrcTop), CInt(m_ImageSrcWidth), CInt(m_ImageSrcHeight), Drawing.GraphicsUnit.Pixel, lImageAttributes)
                        Catch rDrawException2 As Exception When TypeOf rDrawException2 Is OutOfMemoryException OrElse TypeOf rDrawException2 Is OverflowException
                            Try
                                Dim rImage As Image = m_ImageForPaintBITMAP.GetThumbnailImage(CInt(m_ImageForPaintBITMAP.Width / 3), CInt(m_ImageForPaintBITMAP.Height / 3), Nothing, Nothing)
                                Try
                                    m_bgGraphics.DrawImage(rImage, New Rectangle(CInt(lDisplayLeft), CInt(lDisplayTop), CInt(lDisplayWidth), CInt(lDisplayHeight)), CInt(m_ImageSrcLeft / 3), CInt(m_ImageSrcTop / 3), CInt(m_ImageSrcWidth / 3), CInt(m_ImageSrcHeight / 3), Drawing.GraphicsUnit.Pixel, lImageAttributes)
                                Catch

                                    m_Stat = GdPictureStatus.OutOfMemory
                                Finally

                                    If rImage IsNot Nothing Then
                                        rImage.Dispose()
                                    End If
                                End Try

                            Catch
                                m_Stat = GdPictureStatus.OutOfMemory
                            End Try
                            If m_Stat = GdPictureStatus.OutOfMemory Then
                                If Not (m_SilentMode) Then MsgBox("Not enough memory to render the document.")
                            End If
                        End Try
                    Catch
                        If Not (m_SilentMode) Then MsgBox("This document can no be rendered.")
                        m_Stat = GdPictureStatus.GenericError
                    End Try
                    ' PageDisplayed is raised after any drawing attempt that is not locked,
                    ' including failed ones.
                    RaiseEvent PageDisplayed()
                    If Not (m_AskQualityHQ) Then Me.TmQual.Enabled = m_DisplayQualityAuto
                End If

                If lOnDocumentChange Then RaiseEvent AfterDocumentChange()
            Else
                m_Stat = GdPictureStatus.Aborted

            End If
        Finally
            If lImageAttributes IsNot Nothing Then
                lImageAttributes.Dispose()
                lImageAttributes = Nothing
            End If
        End Try

        ' Re-places the kept rectangle from its stored document coordinates, so it follows the new
        ' zoom and scroll position.
        If m_KeepRect And m_ImageForPaintID <> 0 Then Call RectValues(m_Rectangle, m_RectLeft, m_RectTop, m_RectWidth, m_RectHeight, True)
        MyBase.Refresh()
    End Sub

    ''' <summary>
    ''' Returns 0 after closing and -1 when no PDF was open. A PDF supplied from outside is only
    ''' released, not closed. A temporary file is deleted if it still exists.
    ''' </summary>
    Private Function PdfCloseNativePdf() As Integer
        Dim rResult As Integer

        If m_NativePdf IsNot Nothing Then
            If Not (m_ExternalPDF) Then m_NativePdf.CloseDocument()
            m_NativePdf = Nothing
            m_ExternalPDF = False
            m_PDFLinksCount = 0
            rResult = 0
            If m_IsTmpPDfFilePath Then
                If System.IO.File.Exists(m_TmpPDfFilePath) Then System.IO.File.Delete(m_TmpPDfFilePath)
                m_IsTmpPDfFilePath = False
            End If
        Else
            rResult = -1
        End If

        Return rResult
    End Function

    ''' <summary>
    ''' Converts a document-space rectangle to viewer space through its two opposite corners. The
    ''' values are swapped when rotation reverses their order, and a zero width or height is raised
    ''' to 1. Passing Nothing does nothing.
    ''' </summary>
    Private Sub RectValues(ByVal rct As GdViewerRectangle, ByVal Left As Double, ByVal Top As Double, ByVal Width As Double, ByVal Height As Double, ByVal IgnoreRotation As Boolean)
        Dim dblTmp As Double
        Dim dRight As Double
        Dim x As Double
        Dim lBottom As Double
        Dim lHeight As Double
        Dim lWidth As Double
        Dim y As Double

        If rct Is Nothing Then Exit Sub

        Call CoordDocumentToViewer(Left, Top, x, y, IgnoreRotation)
        Call CoordDocumentToViewer(Left + Width, Top + Height, dRight, lBottom, IgnoreRotation)

        If dRight < x Then
            dblTmp = dRight
            dRight = x
            x = dblTmp
        End If

        If lBottom < y Then
            dblTmp = lBottom
            lBottom = y
            y = dblTmp
        End If

        lHeight = lBottom - y
        lWidth = dRight - x

        If lHeight = 0 Then lHeight = 1
        If lWidth = 0 Then lWidth = 1

        rct.SetBounds(x, y, lWidth, lHeight)
    End Sub

    ''' <summary>
    ''' Removes scrollbar thickness from the client size. Because And binds tighter than Or, the
    ''' scrollbar is subtracted when it is visible and enabled, or whenever scrollbars are forced.
    ''' </summary>
    Private Sub GetClientSize(ByRef Width As Integer, ByRef Height As Integer)
        Width = Me.ClientRectangle.Width - CInt(IIf(m_VScroll.Visible And m_ScrollBars Or m_ForceScrollBars, m_VScroll.Width, 0))
        Height = Me.ClientRectangle.Height - CInt(IIf(m_HScroll.Visible And m_ScrollBars Or m_ForceScrollBars, m_HScroll.Height, 0))
    End Sub
#End Region

End Class
