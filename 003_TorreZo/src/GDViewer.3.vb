' Supports the GdViewer control's display: it converts mouse and region positions between viewer
' and page, works out the zoom factor for each zoom mode, and picks which native image gets
' painted. Bitmap and metafile pages are measured with m_PageWidth, m_PageHeight and m_ResRatio,
' while PDF pages are measured through the modgdpdfplug functions for the current page and
' rotation. The native image and its 32bpp PArgb clone are shared state: the clone is preferred
' for painting when it exists and is always disposed before the native image. CalcNextZoom only
' computes a zoom factor; callers apply it, and CalcZoomMax caps the current zoom through
' UpdateZoom.
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices

Partial Public Class GdViewer
    Inherits UserControl

    ''' <summary>
    ''' Declared WithEvents so the class can handle the events of these objects with Handles
    ''' clauses.
    ''' </summary>
    Private WithEvents m_inet As cInet
    Private WithEvents m_Printer As cPrinter

    ''' <summary>
    ''' Shadows the inherited property and hides it from the editor; the getter always returns
    ''' Nothing and the setter discards the value, so a background image cannot be set through this
    ''' control.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Shadows Property BackgroundImage() As Bitmap
        Get
            Return Nothing
        End Get
        Set(ByVal value As Bitmap)
        End Set
    End Property

    ''' <summary>
    ''' Hidden the same way as BackgroundImage: it always reports None and ignores assignments.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Shadows Property BackgroundImageLayout() As ImageLayout
        Get
            Return ImageLayout.None
        End Get
        Set(ByVal value As ImageLayout)
        End Set
    End Property

#Region "Mouse Move Event"

    ''' <summary>
    ''' Stores the pointer position in page pixels in m_MouseX and m_MouseY, clamped to the page:
    ''' with a page 800 wide, a mapped X of 850 becomes 799 and -5 becomes 0. If there is no image,
    ''' the canvas zoom is zero or the control has no client area, both values are reset to 0.
    ''' </summary>
    Private Sub CalcMousePos(ByVal X As Integer, ByVal y As Integer)
        If m_NativeImage <> 0 And GetCanvasZoom() <> 0 And ClientRectangle.Height > 0 And ClientRectangle.Width > 0 Then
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
    ''' Hit test with a 4-pixel tolerance on every side of m_Rectangle: for Left 10 and Width 100, X
    ''' values from 6 to 114 count as inside, and the result is False whenever IsRect is False.
    ''' </summary>
    Private Function IsOnRect(ByVal X As Integer, ByVal y As Integer) As Boolean
        IsOnRect = IsRect() And ((X >= m_Rectangle.Left - 4) And (X <= m_Rectangle.Left + m_Rectangle.Width + 4) And _
                (y >= m_Rectangle.Top - 4) And (y <= m_Rectangle.Top + m_Rectangle.Height + 4))
    End Function

#End Region

    ''' <summary>
    ''' Returns the zoom factor that the current m_ZoomMode calls for, without applying it. The
    ''' usable area leaves out the scrollbar thickness only when scrollbars are forced on.
    ''' </summary>
    Private Function CalcNextZoom() As Double
        Dim dZoom As Double, dViewerRatio As Double
        Dim nHeight As Integer, nWidth As Integer
        Dim dHeight As Double, dWidth As Double

        nWidth = ClientRectangle.Width - CInt(IIf(m_ForceScrollBars, oVScroll.Width, 0))
        nHeight = ClientRectangle.Height - CInt(IIf(m_ForceScrollBars, oHScroll.Height, 0))

        Select Case m_ZoomMode
            Case ViewerZoomMode.ZoomMode100
                dZoom = 1

            Case ViewerZoomMode.ZoomModeFitToViewer
                ' The page is fitted to the tighter dimension. In a 800x600 viewer (ratio 1.333),
                ' a 600x800 page (ratio 0.75) is narrower than the viewer, so it is fitted by
                ' height: 600/800 = 0.75 with m_ResRatio 1.
                dViewerRatio = nWidth / nHeight
                Select Case m_DocumentType
                    Case DocumentType.DocumentTypeBitmap, DocumentType.DocumentTypeMetaFile
                        If GetPageRatio() < dViewerRatio Then
                            ' Height-based zooms are multiplied by m_ResRatio, which matches
                            ' GetPageRatio scaling the width/height ratio by the same factor.
                            dZoom = nHeight / m_PageHeight * m_ResRatio
                        Else
                            dZoom = nWidth / m_PageWidth
                        End If
                    Case DocumentType.DocumentTypePDF
                        If GetPageRatio() < dViewerRatio Then
                            dZoom = modgdpdfplug.GDPDFPLUGGetZoomForHeight(m_NativePdf, nHeight, m_PageRotation, m_CurrentPage)
                        Else
                            dZoom = modgdpdfplug.GDPDFPLUGGetZoomForWidth(m_NativePdf, nWidth, m_PageRotation, m_CurrentPage)
                        End If
                End Select

            ' Fits the width first. If the page then overflows vertically and scrollbars are
            ' enabled, the zoom is recomputed for the width left beside a vertical scrollbar. If
            ' the page no longer overflows after that, it is fitted by height instead. Example:
            ' viewer 800x600, page 1000x760, scrollbar 17: zoom 0.8 gives a height of 608 > 600;
            ' with 783 pixels the height is 595 < 600, so the zoom becomes 600/760 = 0.789.
            Case ViewerZoomMode.ZoomModeWidthViewer
                Select Case m_DocumentType
                    Case DocumentType.DocumentTypeBitmap, DocumentType.DocumentTypeMetaFile
                        dZoom = nWidth / m_PageWidth
                        dWidth = m_PageWidth * dZoom
                        dHeight = dWidth / GetPageRatio()
                        If dHeight > nHeight And m_ScrollBars Then
                            nWidth = ClientRectangle.Width - oVScroll.Width
                            dZoom = nWidth / m_PageWidth
                            dWidth = m_PageWidth * dZoom
                            dHeight = dWidth / GetPageRatio()
                            If dHeight < nHeight Then
                                dZoom = nHeight / m_PageHeight * m_ResRatio
                            End If
                        End If
                    ' Same width-first logic as for bitmaps, with the plugin supplying the zoom
                    ' and the rendered size for the current page and rotation.
                    Case DocumentType.DocumentTypePDF
                        dZoom = modgdpdfplug.GDPDFPLUGGetZoomForWidth(m_NativePdf, nWidth, m_PageRotation, m_CurrentPage)
                        dWidth = modgdpdfplug.GDPDFPLUGGetWidthForZoom(m_NativePdf, dZoom, m_PageRotation, m_CurrentPage)
                        dHeight = modgdpdfplug.GDPDFPLUGGetHeightForZoom(m_NativePdf, dZoom, m_PageRotation, m_CurrentPage)
                        If dHeight > nHeight And m_ScrollBars Then
                            nWidth = ClientRectangle.Width - oVScroll.Width
                            dZoom = modgdpdfplug.GDPDFPLUGGetZoomForWidth(m_NativePdf, nWidth, m_PageRotation, m_CurrentPage)
                            dWidth = modgdpdfplug.GDPDFPLUGGetWidthForZoom(m_NativePdf, dZoom, m_PageRotation, m_CurrentPage)
                            dHeight = modgdpdfplug.GDPDFPLUGGetHeightForZoom(m_NativePdf, dZoom, m_PageRotation, m_CurrentPage)
                            If dHeight < nHeight Then
                                dZoom = modgdpdfplug.GDPDFPLUGGetZoomForHeight(m_NativePdf, nHeight, m_PageRotation, m_CurrentPage)
                            End If
                        End If
                End Select

            ' Mirror of the width mode: fits the height, and if the page overflows horizontally,
            ' retries with room for a horizontal scrollbar. If the page then fits inside the
            ' width, it falls back to a width fit.
            Case ViewerZoomMode.ZoomModeHeightViewer
                Select Case m_DocumentType
                    Case DocumentType.DocumentTypeBitmap, DocumentType.DocumentTypeMetaFile
                        dZoom = nHeight / m_PageHeight * m_ResRatio
                        dWidth = m_PageWidth * dZoom
                        If dWidth > nWidth And m_ScrollBars Then
                            nHeight = ClientRectangle.Height - oHScroll.Height
                            dZoom = nHeight / m_PageHeight * m_ResRatio
                            dWidth = m_PageWidth * dZoom
                            If dWidth < nWidth Then
                                dZoom = nWidth / m_PageWidth
                            End If
                        End If
                    Case DocumentType.DocumentTypePDF
                        dZoom = modgdpdfplug.GDPDFPLUGGetZoomForHeight(m_NativePdf, nHeight, m_PageRotation, m_CurrentPage)
                        dWidth = modgdpdfplug.GDPDFPLUGGetWidthForZoom(m_NativePdf, dZoom, m_PageRotation, m_CurrentPage)
                        If dWidth > nWidth And m_ScrollBars Then
                            nHeight = ClientRectangle.Height - oHScroll.Height
                            dZoom = modgdpdfplug.GDPDFPLUGGetZoomForHeight(m_NativePdf, nHeight, m_PageRotation, m_CurrentPage)
                            dWidth = modgdpdfplug.GDPDFPLUGGetWidthForZoom(m_NativePdf, dZoom, m_PageRotation, m_CurrentPage)
                            If dWidth < nWidth Then
                                dZoom = modgdpdfplug.GDPDFPLUGGetZoomForWidth(m_NativePdf, nWidth, m_PageRotation, m_CurrentPage)
                            End If
                        End If
                End Select

            ' Records the usable size in m_DisplayWidth and m_DisplayHeight. For bitmaps and
            ' metafiles the zoom uses the full client height with no scrollbar subtracted; PDF
            ' pages pick a height or width fit the same way as FitToViewer.
            Case ViewerZoomMode.ZoomModeToViewer
                m_DisplayWidth = nWidth
                m_DisplayHeight = nHeight
                dViewerRatio = nWidth / nHeight
                Select Case m_DocumentType
                    Case DocumentType.DocumentTypeBitmap, DocumentType.DocumentTypeMetaFile
                        dZoom = ClientRectangle.Height / m_PageHeight * m_ResRatio
                    Case DocumentType.DocumentTypePDF
                        If GetPageRatio() < dViewerRatio Then
                            dZoom = modgdpdfplug.GDPDFPLUGGetZoomForHeight(m_NativePdf, nHeight, m_PageRotation, m_CurrentPage)
                        Else
                            dZoom = modgdpdfplug.GDPDFPLUGGetZoomForWidth(m_NativePdf, nWidth, m_PageRotation, m_CurrentPage)
                        End If
                End Select

            ' The value 99999 is a one-shot request to zoom on an area. It clears the selection,
            ' fits the area using the smaller of the two scale factors, then switches to
            ' ZoomModeCustom and sets m_ZoomOnArea, so the next call keeps the zoom. Example: a
            ' 200x100 area in a 800x600 viewer gives min(4, 6) = 4.
            Case CType(99999, ViewerZoomMode)
                ClearRect()
                If m_CustomAreaZoomWidth > 0 And m_CustomAreaZoomHeight > 0 Then
                    Select Case m_DocumentType
                        Case DocumentType.DocumentTypeBitmap, DocumentType.DocumentTypeMetaFile
                            dZoom = nWidth / m_CustomAreaZoomWidth
                            If nHeight / m_CustomAreaZoomHeight < dZoom Then
                                dZoom = nHeight / m_CustomAreaZoomHeight
                            End If
                        ' For PDF the area size is first divided by the current zoom: a 400x200
                        ' area at m_Zoom 2 becomes 200x100, which again gives zoom 4 in a 800x600
                        ' viewer.
                        Case DocumentType.DocumentTypePDF
                            dZoom = nWidth / (m_CustomAreaZoomWidth / m_Zoom)
                            If nHeight / (m_CustomAreaZoomHeight / m_Zoom) < dZoom Then
                                dZoom = nHeight / (m_CustomAreaZoomHeight / m_Zoom)
                            End If
                    End Select
                    m_ZoomMode = ViewerZoomMode.ZoomModeCustom
                    m_ZoomOnArea = True
                Else
                    ' Without a positive area size, the mode stays 99999 and the current zoom is
                    ' kept.
                    dZoom = m_Zoom
                End If

            Case Else
                dZoom = m_Zoom
        End Select

        Return dZoom
    End Function

    ''' <summary>
    ''' Sets m_ZoomMax so the scaled page stays within 32765 pixels plus the visible area along its
    ''' dominant dimension. Example: page 2000x1000, m_ResRatio 1, client 800 wide, scrollbar 17:
    ''' 32765 + 783 = 33548, so m_ZoomMax = 33548 / 2000 = 16.774. An empty page gives 1. If the
    ''' current zoom is above the new maximum, it is lowered through UpdateZoom.
    ''' </summary>
    Private Sub CalcZoomMax()
        Select Case m_DocumentType
            Case DocumentType.DocumentTypeBitmap, DocumentType.DocumentTypeMetaFile
                Dim nMaxHeight As Integer
                Dim nMaxWidth As Integer = 32765 + ClientRectangle.Width - oVScroll.Width
                nMaxHeight = 32765 + ClientRectangle.Height - oHScroll.Height
                If m_PageWidth > 0 And m_PageHeight > 0 Then
                    If m_PageWidth > m_PageHeight / m_ResRatio Then
                        m_ZoomMax = nMaxWidth / m_PageWidth
                    Else
                        m_ZoomMax = nMaxHeight / (m_PageHeight / m_ResRatio)
                    End If
                Else
                    m_ZoomMax = 1
                End If
            ' For PDF the limit is whichever zoom renders the page at 10000 pixels in its larger
            ' dimension, that is, the smaller of the two zooms.
            Case DocumentType.DocumentTypePDF
                Dim dZoomWidth As Double = modgdpdfplug.GDPDFPLUGGetZoomForWidth(m_NativePdf, 10000, m_PageRotation, m_CurrentPage)
                Dim dZoomHeight As Double = modgdpdfplug.GDPDFPLUGGetZoomForHeight(m_NativePdf, 10000, m_PageRotation, m_CurrentPage)
                If dZoomHeight > dZoomWidth Then
                    m_ZoomMax = dZoomWidth
                Else
                    m_ZoomMax = dZoomHeight
                End If
        End Select
        If m_Zoom > m_ZoomMax Then
            UpdateZoom(m_ZoomMax)
        End If
    End Sub

    ''' <summary>
    ''' Disposes any previous clone first, so only one clone exists at a time, then converts
    ''' m_NativeImage into a new 32bpp PArgb image held in m_ClonedNativeImage. Returns the
    ''' conversion status.
    ''' </summary>
    Private Function CloneNativeImage() As GdPictureStatus
        CloseClonedNativeImage()
        Return modMain.ConvertPixelFormat(m_NativeImage, PixelFormat.Format32bppPArgb, True, m_ClonedNativeImage, False)
    End Function

    ''' <summary>
    ''' Resetting to 0 makes repeated calls harmless and lets GetDisplayedImage and DisplayImage
    ''' fall back to the native image.
    ''' </summary>
    Private Sub CloseClonedNativeImage()
        If m_ClonedNativeImage <> 0 Then
            modMain.DisposeImage(m_ClonedNativeImage)
            m_ClonedNativeImage = 0
        End If
    End Sub

    ''' <summary>
    ''' The clone is released before the native image. An external image is not disposed here, only
    ''' its handle is dropped and OK is reported. With no native image open, the previous m_Stat is
    ''' returned unchanged.
    ''' </summary>
    Private Function CloseNativeImage() As GdPictureStatus
        CloseClonedNativeImage()
        If m_NativeImage <> 0 Then
            If m_ExternalImage Then
                m_Stat = GdPictureStatus.OK
            Else
                m_Stat = modMain.DisposeImage(m_NativeImage)
            End If
            m_NativeImage = 0
            DeleteTmpImageFilePath()
        End If
        m_NativeImage = 0
        Return m_Stat
    End Function

    ''' <summary>
    ''' Errors while deleting the temporary file are ignored, and the flag is cleared either way, so
    ''' deletion is attempted only once per temporary path.
    ''' </summary>
    Private Sub DeleteTmpImageFilePath()
        If m_IsTmpImageFilePath Then
            Try
                If File.Exists(m_TmpImageFilePath) Then
                    Kill(m_TmpImageFilePath)
                End If
            Catch ex As Exception
            End Try
            m_IsTmpImageFilePath = False
        End If
    End Sub

    ''' <summary>
    ''' Chooses the image to paint: an explicit nImageRef, otherwise the clone, otherwise the native
    ''' image. Nothing is painted when this resolves to 0. m_ForceHQ is stored for the painting code
    ''' that follows.
    ''' </summary>
    Private Sub DisplayImage(Optional ByVal nImageRef As Integer = 0, Optional ByVal ForceHQ As Boolean = False)
        m_ForceHQ = ForceHQ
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
        If m_ImageForPaintID <> 0 Then
            ' With drawing optimisation on, a non-GIF bitmap that is not already 32bpp PArgb and
            ' is not external gets converted before it is painted.
            If m_OptimizeDrawingSpeed And m_DocumentType = DocumentType.DocumentTypeBitmap And Not (modMain.GetDescriptorImageFormat(m_ImageForPaintID) = DocumentFormat.DocumentFormatGIF) Then
                Dim nPixelFormat As PixelFormat = modMain.GetImagePixelFormat2(m_ImageForPaintID)
                If nPixelFormat <> PixelFormat.Format32bppPArgb AndAlso Not m_ExternalImage Then
                    ' The document type is already Bitmap here, so this branches on page count.
                    ' Single-page images are converted in place, while multi-page bitmaps get a
                    ' converted clone, which then becomes the painted image.
                    If Not (m_DocumentType = DocumentType.DocumentTypeBitmap And m_PageCount > 1) Then
                        modMain.ConvertPixelFormat(m_ImageForPaintID, PixelFormat.Format32bppPArgb, False, 0, False)
                    ElseIf CloneNativeImage() = GdPictureStatus.OK Then
                        m_ImageForPaintID = m_ClonedNativeImage
                    End If
                End If
            End If
            m_ImageForPaintBITMAP = modMain.GetGdiplusBitmap(m_ImageForPaintID)
            PaintImage()
        End If
    End Sub

    ''' <summary>
    ''' Only bitmaps and metafiles are scaled on the canvas by m_Zoom. PDF and other types report 1,
    ''' so viewer-side scaling in methods such as RegionCoordsToViewerCoords and
    ''' GetInterpolationMode treats them as unscaled.
    ''' </summary>
    Private Function GetCanvasZoom() As Double
        Select Case m_DocumentType
            Case DocumentType.DocumentTypeBitmap, DocumentType.DocumentTypeMetaFile
                Return m_Zoom
            Case DocumentType.DocumentTypePDF
                Return 1
            Case Else
                Return 1
        End Select
    End Function

    ''' <summary>
    ''' Uses the same preference as DisplayImage: the clone when one exists, otherwise the native
    ''' image.
    ''' </summary>
    Private Function GetDisplayedImage() As Integer
        Dim nImageID As Integer
        If m_ClonedNativeImage = 0 Then
            nImageID = m_NativeImage
        Else
            nImageID = m_ClonedNativeImage
        End If
        Return nImageID
    End Function

    ''' <summary>
    ''' Returns the open document handle as an Integer for the current document type, or 0 for any
    ''' other type.
    ''' </summary>
    Private Function GetNativePdfOrImage() As Integer
        Select Case m_DocumentType
            Case DocumentType.DocumentTypeBitmap, DocumentType.DocumentTypeMetaFile
                Return m_NativeImage
            Case DocumentType.DocumentTypePDF
                Return m_NativePdf.ToInt32()
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Returns the smallest rectangle covering both the source and destination regions, grown by
    ''' BorderWidth. Example: source (10,10,50,20), destination (30,5,50,20), border 2: X = 8, Y =
    ''' 3, Width = 80 - 8 + 4 = 76, Height = 30 - 3 + 4 = 31.
    ''' </summary>
    Private Function CalcInvalidateRect(ByVal SrcRegLeft As Double, ByVal SrcRegTop As Double, ByVal SrcRegWidth As Double, ByVal SrcRegHeight As Double, ByVal DstRegLeft As Double, ByVal DstRegTop As Double, ByVal DstRegWidth As Double, ByVal DstRegHeight As Double, ByVal BorderWidth As Integer) As System.Drawing.Rectangle
        Dim dDstBottom As Double, dDstRight As Double
        Dim rcInvalidate As System.Drawing.Rectangle
        Dim dSrcBottom As Double
        Dim dSrcRight As Double = SrcRegLeft + SrcRegWidth
        dSrcBottom = SrcRegTop + SrcRegHeight
        dDstRight = DstRegLeft + DstRegWidth
        dDstBottom = DstRegTop + DstRegHeight
        rcInvalidate.X = CInt(Math.Round(Math.Min(SrcRegLeft, DstRegLeft) - BorderWidth))
        rcInvalidate.Y = CInt(Math.Round(Math.Min(SrcRegTop, DstRegTop) - BorderWidth))
        rcInvalidate.Width = CInt(Math.Round(Math.Max(dSrcRight, dDstRight) - rcInvalidate.X + BorderWidth * 2))
        rcInvalidate.Height = CInt(Math.Round(Math.Max(dSrcBottom, dDstBottom) - rcInvalidate.Y + BorderWidth * 2))
        Return rcInvalidate
    End Function

    ''' <summary>
    ''' Returns the code number, followed by a description for known plugin codes; unknown codes
    ''' return the number alone. Trim removes the leading space that Str adds for non-negative
    ''' numbers, so 404 yields "404: Invalid password."
    ''' </summary>
    Private Function GetGdpdfplugErrorString(ByVal nErrorNo As Integer) As String
        Dim sError As String = Trim(Str(nErrorNo))
        Select Case nErrorNo
            Case 101
                sError &= ": The Strength parameter passed to the Encrypt function was invalid."
            Case 102
                sError &= ": The Permissions parameter passed to the Encrypt function was invalid."
            Case 103
                sError &= ": The Encrypt function was used on a document that was already encrypted."
            Case 104
                sError &= ": The Encrypt function failed for an unknown reason."
            Case 201
                sError &= ": The SetInformation function failed because the document is encrypted."
            Case 202
                sError &= ": The Key parameter passed to the SetInformation function was out of range."
            Case 301
                sError &= ": An invalid combination of barcode and option was sent to the DrawBarcode function."
            Case 302
                sError &= ": Non-numeric characters were sent to DrawBarcode using EAN-13."
            Case 303
                sError &= ": The EAN-13 barcode has an invalid checksum character."
            Case 401
                sError &= ": Could not open input file."
            Case 402
                sError &= ": Output file already exists and could not be deleted."
            Case 403
                sError &= ": Could not open output file."
            Case 404
                sError &= ": Invalid password."
            Case 405
                sError &= ": Document is not encrypted."
            Case 406
                sError &= ": Document is already encrypted."
            Case 407
                sError &= ": Invalid encryption strength."
            Case 408
                sError &= ": Invalid permissions."
            Case 409
                sError &= ": Invalid file structure, file is damaged."
            Case 410
                sError &= ": One of the input files is encrypted."
            Case 501
                sError &= ": The specified FileHandle was invalid."
            Case 999
                sError &= ": The function could not be used because the library is not unlocked."
        End Select
        Return sError
    End Function

    ''' <summary>
    ''' At a canvas zoom of exactly 1, which includes every PDF, nearest neighbour is always used.
    ''' In automatic mode m_AskQualityHQ chooses between high-quality bicubic and nearest neighbour,
    ''' and the choice is written back to m_DisplayQuality. In manual mode the plain and HQ variants
    ''' of bilinear and bicubic map to the same GDI+ mode, and unlisted values keep Default.
    ''' </summary>
    Private Function GetInterpolationMode() As InterpolationMode
        Dim nMode As InterpolationMode = InterpolationMode.Default
        If GetCanvasZoom() <> 1 Then
            If m_DisplayQualityAuto Then
                If m_AskQualityHQ Then
                    nMode = InterpolationMode.HighQualityBicubic
                    m_DisplayQuality = TorreZo.DisplayQuality.DisplayQualityBicubicHQ
                Else
                    nMode = InterpolationMode.NearestNeighbor
                    m_DisplayQuality = TorreZo.DisplayQuality.DisplayQualityLow
                End If
            Else
                Select Case Me.DisplayQuality
                    Case TorreZo.DisplayQuality.DisplayQualityLow
                        nMode = InterpolationMode.NearestNeighbor
                    Case TorreZo.DisplayQuality.DisplayQualityBilinear
                        nMode = InterpolationMode.HighQualityBilinear
                    Case TorreZo.DisplayQuality.DisplayQualityBicubic
                        nMode = InterpolationMode.HighQualityBicubic
                    Case TorreZo.DisplayQuality.DisplayQualityBilinearHQ
                        nMode = InterpolationMode.HighQualityBilinear
                    Case TorreZo.DisplayQuality.DisplayQualityBicubicHQ
                        nMode = InterpolationMode.HighQualityBicubic
                End Select
            End If
        Else
            nMode = InterpolationMode.NearestNeighbor
        End If
        Return nMode
    End Function

    ''' <summary>
    ''' Width divided by height of the current page, with bitmap and metafile ratios scaled by
    ''' m_ResRatio: an 800x600 page with m_ResRatio 1 gives 1.333. PDF sizes come from the plugin
    ''' for the current rotation. A non-positive size gives 1.
    ''' </summary>
    Private Function GetPageRatio() As Double
        Dim dRatio As Double = 1
        Dim dHeight As Double, dWidth As Double
        Select Case m_DocumentType
            Case DocumentType.DocumentTypeBitmap, DocumentType.DocumentTypeMetaFile
                If m_PageWidth > 0 And m_PageHeight > 0 Then
                    dRatio = m_PageWidth / m_PageHeight * m_ResRatio
                End If
            Case DocumentType.DocumentTypePDF
                modgdpdfplug.GDPDFPLUGPageSizes(m_NativePdf, dWidth, dHeight, m_PageRotation, m_CurrentPage)
                If dWidth > 0 And dHeight > 0 Then
                    dRatio = dWidth / dHeight
                End If
        End Select
        Return dRatio
    End Function

    ''' <summary>
    ''' Converts a region into a viewer rectangle: the region's origin is multiplied by the
    ''' resolutions and mapped through CoordDocumentToViewer, and its size is scaled by resolution
    ''' and canvas zoom. When ForRegPainting is set, the top is moved to the region's vertical
    ''' middle.
    ''' </summary>
    Private Sub RegionCoordsToViewerCoords(ByVal Reg As GdViewer.HRegion, ByRef RectLeft As Integer, ByRef RectTop As Integer, ByRef RectWidth As Integer, ByRef RectHeight As Integer, ByVal ForRegPainting As Boolean)
        Dim dLeft As Double, dTop As Double
        CoordDocumentToViewer(Reg.Left * m_HorizontalResolution, Reg.Top * m_VerticalResolution, dLeft, dTop, False)
        RectLeft = CInt(dLeft)
        If ForRegPainting Then
            RectTop = CInt(dTop + Reg.Height * m_VerticalResolution * GetCanvasZoom() / 2)
        Else
            RectTop = CInt(dTop)
        End If
        RectHeight = CInt(Reg.Height * m_VerticalResolution * GetCanvasZoom())
        RectWidth = CInt(Reg.Width * m_HorizontalResolution * GetCanvasZoom())
        ' For rotated pages the mapped origin lands on a different corner, so the rectangle is
        ' shifted, and for 90 and 270 degrees its width and height are swapped. Example at 90
        ' degrees: left 100, top 50, width 40, height 10 becomes left 90, width 10, height 40,
        ' with the top staying 50, or 65 when painting.
        If m_PageRotation <> RotateFlipType.RotateNoneFlipNone Then
            Dim nHeight As Integer
            Dim nLeft As Integer = RectLeft
            Dim nTop As Integer = RectTop
            Dim nWidth As Integer = RectWidth
            nHeight = RectHeight
            Select Case m_PageRotation
                Case RotateFlipType.Rotate90FlipNone
                    nLeft = RectLeft - RectHeight
                    nHeight = RectWidth
                    nWidth = RectHeight
                    If ForRegPainting Then
                        nTop = CInt(RectTop + (RectWidth - RectHeight) / 2)
                    Else
                        nTop = RectTop
                    End If
                Case RotateFlipType.Rotate180FlipNone
                    nLeft = RectLeft - RectWidth
                    nTop = RectTop - RectHeight
                ' At 270 degrees without painting, the top becomes RectTop minus RectWidth: top
                ' 50, width 40, height 10 gives 10. When painting, it gives 50 - 10 - 15 = 25.
                Case RotateFlipType.Rotate270FlipNone
                    If ForRegPainting Then
                        nTop = CInt(RectTop - RectHeight - (RectWidth - RectHeight) / 2)
                    Else
                        nTop = RectTop - RectHeight - (RectWidth - RectHeight)
                    End If
                    nHeight = RectWidth
                    nWidth = RectHeight
            End Select
            RectLeft = nLeft
            RectTop = nTop
            RectWidth = nWidth
            RectHeight = nHeight
        End If
    End Sub

End Class
