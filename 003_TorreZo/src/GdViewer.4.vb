' Loads, measures, lays out and paints the viewer's current page, and maps between viewer pixels
' and document positions for regions and PDF links. LoadFromByteArray writes the bytes to a
' temporary file and displays it. LoadImageProperties then reads the page count, frame delays, tag
' rotation, size and resolution into the shared page fields. RefreshControl turns those fields and
' the zoom into the display rectangle, alignment and scroll values, then calls DisplayImage.
' PaintImage reads the same display fields to choose the source rectangle it draws into the
' background buffer. PdfCloseNativePdf releases the PDF handle and deletes its temporary file.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO

Partial Public Class GdViewer
    Inherits UserControl

    ''' <summary>
    ''' Converts a viewer rectangle into region units: the corner goes through
    ''' CoordViewerToDocument, and the sizes are divided by resolution times canvas zoom. For
    ''' example, at resolution 200 and zoom 0.5, a RectWidth of 100 gives a region width of 100 /
    ''' (200 * 0.5) = 1.
    ''' </summary>
    Private Sub ViewerCoordsToRegionCoords(ByRef Reg As HRegion, ByVal RectLeft As Integer, ByVal RectTop As Integer, ByVal RectWidth As Integer, ByVal RectHeight As Integer)
        Dim dL As Double, dt As Double
        CoordViewerToDocument(RectLeft, RectTop, dL, dt)
        Reg.Left = dL / m_HorizontalResolution
        Reg.Top = dt / m_VerticalResolution
        Reg.Width = RectWidth / (m_HorizontalResolution * GetCanvasZoom)
        Reg.Height = RectHeight / (m_VerticalResolution * GetCanvasZoom)
    End Sub

    ''' <summary>
    ''' Maps the region back to viewer pixels and accepts points up to 4 pixels outside its edges,
    ''' so a thin border is easy to grab. A region at left 10 with width 50 accepts X from 6 to 64.
    ''' Regions that are not editable never match.
    ''' </summary>
    Private Function IsOnRegion(ByVal X As Integer, ByVal y As Integer, ByRef Reg As HRegion) As Boolean
        Dim rRegH As Integer, rRegL As Integer, rRegT As Integer, rRegW As Integer
        RegionCoordsToViewerCoords(Reg, rRegL, rRegT, rRegW, rRegH, False)
        Return Reg.Editable And (X >= rRegL - 4) And (X <= rRegL + rRegW + 4) And (y >= rRegT - 4) And (y <= rRegT + rRegH + 4)
    End Function

    ''' <summary>
    ''' Returns the index of the first region on the current page under the point, scanning in array
    ''' order, or -1 when none matches. Where regions overlap, the lower index wins.
    ''' </summary>
    Private Function IsOnRegion(ByVal X As Integer, ByVal y As Integer) As Integer
        Dim i As Integer
        IsOnRegion = -1
        For i = 0 To m_RegionCount - 1
            If (m_arRegion(i).Page = m_CurrentPage) Then
                If IsOnRegion(X, y, m_arRegion(i)) Then
                    IsOnRegion = i
                    Exit Function
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' The test is inclusive on all four edges. X and y must be in the same units as the link's
    ''' fields.
    ''' </summary>
    Private Function IsOnPdfLink(ByVal X As Double, ByVal y As Double, ByRef Link As PDFLink) As Boolean
        IsOnPdfLink = (X >= Link.X) And (X <= Link.X + Link.Width) And (y >= Link.Y) And (y <= Link.Y + Link.Height)
    End Function

    ''' <summary>
    ''' Maps tag values 2 to 8 to the matching RotateFlipType. Value 1, or any value outside 2 to 8,
    ''' means no rotation or flip.
    ''' </summary>
    Private Function GetTagRotation() As RotateFlipType
        Select Case m_TagRotation
            Case 2
                Return RotateFlipType.RotateNoneFlipX
            Case 3
                Return RotateFlipType.Rotate180FlipNone
            Case 4
                Return RotateFlipType.Rotate180FlipX
            Case 5
                Return RotateFlipType.Rotate90FlipX
            Case 6
                Return RotateFlipType.Rotate90FlipNone
            Case 7
                Return RotateFlipType.Rotate270FlipX
            Case 8
                Return RotateFlipType.Rotate270FlipNone
        End Select
        Return RotateFlipType.RotateNoneFlipNone
    End Function

    ''' <summary>
    ''' The temporary file is kept only after a successful load as a bitmap, metafile or PDF. Its
    ''' path is stored in the matching field, and the Exit Sub skips the Kill, so the file remains
    ''' while the document is open. PdfCloseNativePdf deletes the PDF copy later. A failed load, or
    ''' any other document type, deletes the file right away.
    ''' </summary>
    Private Sub LoadFromByteArray(ByRef Bin() As Byte, Optional ByVal bUseICM As Boolean = False)
        Dim sFichierImage As String, fihandle As Integer
        sFichierImage = GetNewTmpFile()
        fihandle = FreeFile()

        FileOpen(fihandle, sFichierImage, OpenMode.Binary, OpenAccess.Write)
        FilePut(fihandle, Bin)
        FileClose(fihandle)

        If bUseICM Then
            m_Stat = DisplayFromFileICM(sFichierImage)
        Else
            m_Stat = DisplayFromFile(sFichierImage)
        End If

        If m_Stat = TorreZoStatus.OK Then
            Select Case m_DocumentType
                Case DocumentType.DocumentTypeBitmap, DocumentType.DocumentTypeMetaFile
                    m_IsTmpImageFilePath = True
                    m_TmpImageFilePath = sFichierImage
                    Exit Sub
                Case DocumentType.DocumentTypePDF
                    m_IsTmpPDfFilePath = True
                    m_TmpPDfFilePath = sFichierImage
                    Exit Sub
            End Select
        End If

        Kill(sFichierImage)
    End Sub

    ''' <summary>
    ''' nImageRef 0 means the native image is used: its format is read and the page count block
    ''' below runs. A nonzero reference skips that block and only reads size and resolution.
    ''' </summary>
    Private Sub LoadImageProperties(Optional ByVal nImageRef As Integer = 0)
        Dim eFormat As DocumentFormat
        Dim i As Integer
        Dim bByPassNative As Boolean = False

        ' In a single-line If, every statement after Then that is joined by a colon runs only when
        ' the condition holds. So eFormat is set only for the native image, and only the Else
        ' branch sets bByPassNative.
        If nImageRef = 0 Then nImageRef = m_NativeImage : eFormat = GetDescriptorImageFormat(nImageRef) Else bByPassNative = True

        If (m_DocumentType = DocumentType.DocumentTypeBitmap Or m_DocumentType = DocumentType.DocumentTypeMetaFile) And Not bByPassNative Then
            Select Case eFormat
                Case DocumentFormat.DocumentFormatGIF
                    ' A failed frame count falls back to a single page.
                    If GifGetFrameCount(nImageRef, m_PageCount) <> TorreZoStatus.OK Then m_PageCount = 1
                    If m_PageCount > 1 Then
                        ReDim m_arFramesDelay(0 To m_PageCount - 1)
                        GifGetFrameDelay(nImageRef, m_arFramesDelay)
                        For i = 0 To m_PageCount - 1
                            ' A zero delay becomes 100, and any other delay is multiplied by 10.
                            ' For example, a stored delay of 5 becomes 50.
                            If m_arFramesDelay(i) = 0 Then
                                m_arFramesDelay(i) = 100
                            Else
                                m_arFramesDelay(i) = m_arFramesDelay(i) * 10
                            End If
                        Next
                    End If
                    m_IsAnimatedGif = (m_PageCount > 1)
                Case DocumentFormat.DocumentFormatTIFF
                    m_IsAnimatedGif = False
                    If TiffGetPageCount(nImageRef, m_PageCount) <> TorreZoStatus.OK Then m_PageCount = 1
                Case DocumentFormat.DocumentFormatPNG
                    m_PageCount = 1
                Case Else
                    m_PageCount = 1
            End Select
            ' Animation starts right away when it is enabled. Otherwise the play menu item is
            ' enabled only for an animated GIF.
            If m_IsAnimatedGif And m_AnimateGIF Then
                GifPlay()
            Else
                mnplaygif.Enabled = m_IsAnimatedGif
            End If
        End If

        ' A nonzero integer counts as True here. This block measures the image that will actually
        ' be shown.
        If nImageRef Then
            ' try to get tag rotation
            If Not m_ExternalImage And Not m_TagRotationApplyed And (m_DocumentType = DocumentType.DocumentTypeBitmap) Then
                ' The tag rotation is applied only to bitmaps that are not external and have not
                ' been rotated yet. After Rotate, later reads use m_ClonedNativeImage, so the
                ' width and height come from the rotated image.
                m_TagRotation = modMain.GetTagRotation(nImageRef)
                If (m_TagRotation > 1) And (m_TagRotation <= 8) Then
                    Rotate(GetTagRotation, True)
                    nImageRef = m_ClonedNativeImage
                End If
            End If
            ' get W & H
            m_Stat = GetHeight(nImageRef, m_PageHeight)
            If m_Stat = TorreZoStatus.OK Then
                m_Stat = GetWidth(nImageRef, m_PageWidth)
                If m_Stat = TorreZoStatus.OK Then
                    m_Stat = GetHorizontalResolution(nImageRef, m_HorizontalResolution)
                    If m_Stat = TorreZoStatus.OK Or m_HorizontalResolution = 0 Then
                        m_Stat = GetVerticalResolution(nImageRef, m_VerticalResolution)
                        If m_Stat <> TorreZoStatus.OK Or m_VerticalResolution = 0 Then
                            If Not m_SilentMode Then
                                MsgBox("Invalid image: Can not get picture vertical resolution", MsgBoxStyle.Critical)
                            End If
                        End If
                    Else
                        If Not m_SilentMode Then
                            MsgBox("Invalid image: Can not get picture horizontal resolution", MsgBoxStyle.Critical)
                        End If
                    End If
                    If m_Stat = TorreZoStatus.OK Then
                        If m_HorizontalResolution <> 0 And Not m_IgnoreDocumentResolution Then
                            ' m_ResRatio rescales vertical pixels for non-square resolutions. For
                            ' example, 300 vertical over 150 horizontal gives 2. PaintImage
                            ' multiplies its vertical source values by this ratio.
                            m_ResRatio = m_VerticalResolution / m_HorizontalResolution
                        Else
                            m_ResRatio = 1
                        End If
                        ' Width and height are raised to at least 1 before CalcZoomMax, so later
                        ' divisions by page size never see zero.
                        If m_PageWidth < 1 Then m_PageWidth = 1
                        If m_PageHeight < 1 Then m_PageHeight = 1
                        CalcZoomMax()
                    End If
                Else
                    If Not m_SilentMode Then
                        MsgBox("Invalid image: Can not get picture width", MsgBoxStyle.Critical)
                    End If
                End If
            Else
                If Not m_SilentMode Then
                    MsgBox("Invalid image: Can not get picture height.", MsgBoxStyle.Critical)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws the visible part of the page into the background buffer m_bgGraphics, then refreshes
    ''' the control. It relies on m_DisplayLeft, Top, Width and Height and the scroll state, which
    ''' RefreshControl sets.
    ''' </summary>
    Private Sub PaintImage()
        Dim ImgAttrib As New ImageAttributes
        Dim bGammaOn As Boolean = False
        Dim bDocChanged As Boolean
        Dim nimSampleThumb As System.Drawing.Image
        Dim NULL_Pointer As New IntPtr
        Dim dst_recty, dst_rectH As Double
        Dim dst_rectx, dst_rectW As Double
        Dim MaxH As Integer
        Dim MaxW As Integer

        ' The quality timer stays off while painting and is turned back on near the end, only when
        ' automatic quality is on and high quality was not requested.
        TmQual.Enabled = False

        SetScrollDisplay()

        ' A zoom of zero or less paints nothing and sets the status to Aborted.
        If GetCanvasZoom() > 0 Then

            m_Stat = TorreZoStatus.OK
            ' BeforeDocumentChange is raised only when the native handle changes to a nonzero
            ' value. The matching AfterDocumentChange is raised after painting.
            If GetNativePdfOrImage() <> m_LastNativePdfOrImage Then
                If Not GetNativePdfOrImage() = 0 Then
                    RaiseEvent BeforeDocumentChange()
                    bDocChanged = True
                    m_LastNativePdfOrImage = GetNativePdfOrImage()
                End If
            End If
            ' double buffering : make a background layer
            If Not LockViewer Then
                If m_DisplayQualityAuto And Not m_ForceHQ Then
                    m_AskQualityHQ = False
                End If
                ' The drawable area leaves out any visible scrollbar. IIf evaluates both branches,
                ' so both scrollbars must exist even when hidden.
                MaxW = Me.ClientRectangle.Width - CInt(IIf(oVScroll.Visible, oVScroll.Width, 0))
                MaxH = Me.ClientRectangle.Height - CInt(IIf(oHScroll.Visible, oHScroll.Height, 0))

                ' Gamma Correction added in version v2.5.2.1
                If m_Gamma <> 1 Then
                    bGammaOn = True
                    ImgAttrib.SetGamma(m_Gamma)
                End If

                ' v3
                If m_ZoomMode <> ViewerZoomMode.ZoomModeToViewer Then
                    ' When the page is wider than the area, only the visible strip is taken from
                    ' the source. For example, with MaxW 800, display width 1600, m_DisplayLeft
                    ' -400 and zoom 2, the source left is 200 and the width is 400. m_DisplayRight
                    ' becomes 1600 - 800 - 400 = 400, which is the width still hidden on the
                    ' right.
                    If m_DisplayWidth > MaxW Then
                        m_ImageSrcLeft = CInt(-m_DisplayLeft / GetCanvasZoom())
                        dst_rectx = 0
                        dst_rectW = MaxW
                        m_ImageSrcWidth = CInt(MaxW / GetCanvasZoom())
                        m_DisplayRight = m_DisplayWidth - MaxW + m_DisplayLeft
                    Else
                        m_ImageSrcLeft = 0
                        dst_rectx = m_DisplayLeft
                        dst_rectW = m_DisplayWidth
                        m_ImageSrcWidth = m_PageWidth
                        m_DisplayRight = MaxW - m_DisplayLeft - m_DisplayWidth
                    End If
                    If m_DisplayHeight > MaxH Then
                        dst_recty = 0
                        dst_rectH = MaxH
                        ' Vertical source values are also multiplied by m_ResRatio, so the image's
                        ' own pixel rows are read even when the vertical and horizontal
                        ' resolutions differ.
                        m_ImageSrcTop = -m_DisplayTop / GetCanvasZoom() * m_ResRatio
                        m_ImageSrcHeight = MaxH / GetCanvasZoom() * m_ResRatio
                        m_DisplayBottom = m_DisplayHeight - MaxH + m_DisplayTop
                    Else
                        m_ImageSrcTop = 0
                        dst_recty = m_DisplayTop
                        dst_rectH = m_DisplayHeight
                        m_ImageSrcHeight = m_PageHeight
                        m_DisplayBottom = MaxH - m_DisplayTop - m_DisplayHeight
                    End If
                Else
                    ' In fit-to-viewer mode the whole page is stretched over the whole drawable
                    ' area, so there are no offsets or margins.
                    m_DisplayRight = 0
                    m_DisplayBottom = 0
                    dst_rectx = 0
                    dst_recty = 0
                    dst_rectH = MaxH
                    dst_rectW = MaxW
                    m_ImageSrcLeft = 0
                    m_ImageSrcTop = 0
                    m_ImageSrcWidth = m_PageWidth
                    m_ImageSrcHeight = m_PageHeight
                End If
                ' October 9, 2008 : Fix
                ' If the picture is too large to fit into the ImageSource Rotangle we crop it
                ' which makes with the windows forms the image crispy
                If m_ImageSrcWidth + m_ImageSrcLeft > m_PageWidth Then m_ImageSrcLeft = m_PageWidth - m_ImageSrcWidth
                If m_ImageSrcHeight + m_ImageSrcTop > m_PageHeight Then m_ImageSrcTop = m_PageHeight - m_ImageSrcHeight

                ' The buffer is cleared to the back colour first, so the margins around a page
                ' that does not fill the area are painted.
                m_bgGraphics.Clear(BackColor)

                m_bgGraphics.SmoothingMode = SmoothingMode.None
                m_bgGraphics.CompositingQuality = CompositingQuality.HighSpeed
                m_bgGraphics.InterpolationMode = GetInterpolationMode()
                m_bgGraphics.PixelOffsetMode = PixelOffsetMode.Half
                ' Memory failures are retried step by step. After a garbage collection the same
                ' draw is tried once more. If it fails again, a thumbnail one third the size is
                ' drawn instead, with every source value divided by 3 (left 300 becomes 100). If
                ' that fails too, the status becomes OutOfMemory.
                Try
                    If Not bGammaOn Then
                        m_bgGraphics.DrawImage(m_ImageForPaintBITMAP, New System.Drawing.Rectangle(CInt(dst_rectx), CInt(dst_recty), CInt(dst_rectW), CInt(dst_rectH)), CInt(m_ImageSrcLeft), CInt(m_ImageSrcTop), CInt(m_ImageSrcWidth), CInt(m_ImageSrcHeight), GraphicsUnit.Pixel)
                    Else
                        'version 5.9
                        m_bgGraphics.DrawImage(m_ImageForPaintBITMAP, New System.Drawing.Rectangle(CInt(dst_rectx), CInt(dst_recty), CInt(dst_rectW), CInt(dst_rectH)), CInt(m_ImageSrcLeft), CInt(m_ImageSrcTop), CInt(m_ImageSrcWidth), CInt(m_ImageSrcHeight), GraphicsUnit.Pixel, ImgAttrib)
                    End If
                Catch exOutOfMemory As OutOfMemoryException
                    GC.Collect()
                    Try
                        If Not bGammaOn Then
                            m_bgGraphics.DrawImage(m_ImageForPaintBITMAP, New System.Drawing.Rectangle(CInt(dst_rectx), CInt(dst_recty), CInt(dst_rectW), CInt(dst_rectH)), CInt(m_ImageSrcLeft), CInt(m_ImageSrcTop), CInt(m_ImageSrcWidth), CInt(m_ImageSrcHeight), GraphicsUnit.Pixel)
                        Else
                            'version 5.9
                            m_bgGraphics.DrawImage(m_ImageForPaintBITMAP, New System.Drawing.Rectangle(CInt(dst_rectx), CInt(dst_recty), CInt(dst_rectW), CInt(dst_rectH)), CInt(m_ImageSrcLeft), CInt(m_ImageSrcTop), CInt(m_ImageSrcWidth), CInt(m_ImageSrcHeight), GraphicsUnit.Pixel, ImgAttrib)
                        End If
                    Catch exOutOfMemory2 As OutOfMemoryException
                        Try
                            nimSampleThumb = m_ImageForPaintBITMAP.GetThumbnailImage(CInt(m_ImageForPaintBITMAP.Width / 3), CInt(m_ImageForPaintBITMAP.Height / 3), Nothing, NULL_Pointer)
                            Try
                                If Not bGammaOn Then
                                    m_bgGraphics.DrawImage(nimSampleThumb, New System.Drawing.Rectangle(CInt(dst_rectx), CInt(dst_recty), CInt(dst_rectW), CInt(dst_rectH)), CInt(m_ImageSrcLeft / 3), CInt(m_ImageSrcTop / 3), CInt(m_ImageSrcWidth / 3), CInt(m_ImageSrcHeight / 3), GraphicsUnit.Pixel)
                                Else
                                    'version 5.9
                                    m_bgGraphics.DrawImage(nimSampleThumb, New System.Drawing.Rectangle(CInt(dst_rectx), CInt(dst_recty), CInt(dst_rectW), CInt(dst_rectH)), CInt(m_ImageSrcLeft / 3), CInt(m_ImageSrcTop / 3), CInt(m_ImageSrcWidth / 3), CInt(m_ImageSrcHeight / 3), GraphicsUnit.Pixel, ImgAttrib)
                                End If
                            Catch
                                m_Stat = TorreZoStatus.OutOfMemory
                            End Try
                            nimSampleThumb.Dispose()
                        Catch
                            m_Stat = TorreZoStatus.OutOfMemory
                        End Try
                        If m_Stat = TorreZoStatus.OutOfMemory Then
                            If Not m_SilentMode Then
                                MsgBox("Not enough memory to render the image.")
                            End If
                        End If
                    End Try
                Catch exException As Exception
                    If Not m_SilentMode Then
                        MsgBox("Unable to render this image.")
                    End If
                    m_Stat = TorreZoStatus.GenericError
                End Try
                RaiseEvent PageDisplayed()
                If Not m_AskQualityHQ Then
                    TmQual.Enabled = m_DisplayQualityAuto
                End If
            End If
            ImgAttrib.Dispose()
            If bDocChanged Then
                RaiseEvent AfterDocumentChange()
            End If
        Else
            ImgAttrib.Dispose()
            m_Stat = TorreZoStatus.Aborted
        End If
        ' A kept selection rectangle is moved to the new viewer coordinates after every paint, so
        ' it stays fixed to the document as the view zooms or scrolls.
        If m_KeepRect And m_ImageForPaintID <> 0 Then
            RectValues(m_Rectangle, m_RectLeft, m_RectTop, m_RectWidth, m_RectHeight, True)
        End If
        MyBase.Refresh()

        ' RefreshControl clears this flag while it sets the scrollbar values itself. It is set
        ' back to True here and at the end of RefreshControl.
        m_ManualScroll = True
    End Sub

    ''' <summary>
    ''' Returns 0 when an open PDF was closed, or -1 when none was open. Closing also resets the
    ''' link count and page rotation, and deletes the temporary PDF written by LoadFromByteArray.
    ''' </summary>
    Private Function PdfCloseNativePdf() As Integer
        If m_NativePdf <> Nothing Then
            GDPDFPLUGClose(m_NativePdf)
            m_NativePdf = Nothing
            m_PDFLinksCount = 0
            m_PageRotation = RotateFlipType.RotateNoneFlipNone
            PdfCloseNativePdf = 0
            If m_IsTmpPDfFilePath Then
                If File.Exists(m_TmpPDfFilePath) Then Kill(m_TmpPDfFilePath)
                m_IsTmpPDfFilePath = False
            End If
        Else
            PdfCloseNativePdf = -1
        End If
    End Function

    ''' <summary>
    ''' Converts a document rectangle to viewer coordinates through its two opposite corners. A
    ''' rotation can reverse their order, so the values are swapped back so that left is no more
    ''' than right and top is no more than bottom.
    ''' </summary>
    Private Sub RectValues(ByVal rct As Rectangle, ByVal Left As Double, ByVal Top As Double, ByVal Width As Double, ByVal Height As Double, ByVal IgnoreRotation As Boolean)
        Dim tmpH As Double
        Dim rctTop As Double
        Dim rctBottom As Double
        Dim rctLeft As Double
        Dim rctRight As Double
        Dim tmpW As Double
        Dim tmp As Double

        CoordDocumentToViewer(Left, Top, rctLeft, rctTop, IgnoreRotation)
        CoordDocumentToViewer(Left + Width, Top + Height, rctRight, rctBottom, IgnoreRotation)

        If rctRight < rctLeft Then tmp = rctRight : rctRight = rctLeft : rctLeft = tmp
        If rctBottom < rctTop Then tmp = rctBottom : rctBottom = rctTop : rctTop = tmp

        tmpH = rctBottom - rctTop
        tmpW = rctRight - rctLeft

        ' A zero width or height is raised to 1, so a collapsed rectangle still has a size.
        If tmpH = 0 Then
            tmpH = 1
        End If
        If tmpW = 0 Then
            tmpW = 1
        End If
        rct.SetBounds(rctLeft, rctTop, tmpW, tmpH)
    End Sub

    ''' <summary>
    ''' Recomputes zoom, display size, scroll ranges and alignment, then paints nImageRef, or the
    ''' cloned image if there is one, otherwise the native image.
    ''' </summary>
    Private Sub RefreshControl(Optional ByVal nImageRef As Integer = 0)
        Dim bBoolZoomChange As Boolean = False
        Dim ZoomTmp As Double
        Dim PtrSrcV As Double
        Dim PtrSrcH As Double
        Dim MaxH As Integer
        Dim MaxW As Integer

        m_AskQualityHQ = False

        If nImageRef = 0 Then
            If m_ClonedNativeImage = 0 Then
                nImageRef = m_NativeImage
            Else
                nImageRef = m_ClonedNativeImage
            End If
        End If

        ' ### start - if the Vscrl is forceshow - reserve border space  for the Vscrl width:
        MaxW = Me.ClientRectangle.Width - CInt(IIf(m_ForceScrollBars, oVScroll.Width, 0))
        ' ### end

        ' ### start - if the Hscrl is forceshow - reserve border space  for the Hscrl height:
        MaxH = Me.ClientRectangle.Height - CInt(IIf(m_ForceScrollBars, oHScroll.Height, 0))
        ' ### end

        If MaxH > 0 And MaxW > 0 Then
            ' For a PDF, a zoom change needs the page rendered again, so DisplayPage is called and
            ' the method returns at once. The flag resets at the end of this method do not run on
            ' that path.
            ZoomTmp = CalcNextZoom()
            UpdateZoom(ZoomTmp)

            If m_DocumentType = DocumentType.DocumentTypePDF Then
                If m_LastPdfZoom <> m_Zoom Then
                    m_RedrawPdfpage = True
                    ' The custom area offset is rescaled to the new zoom. For example, a left of
                    ' 200 at the last zoom of 1 becomes 400 at zoom 2. A last zoom of zero or less
                    ' is skipped, to avoid dividing by zero.
                    If m_LastPdfZoom > 0 Then
                        ' when zommed custom area
                        m_CustomAreaZoomLeft = CInt(m_CustomAreaZoomLeft / m_LastPdfZoom * m_Zoom)
                        m_CustomAreaZoomTop = CInt(m_CustomAreaZoomTop / m_LastPdfZoom * m_Zoom)
                    End If
                    DisplayPage(m_CurrentPage, True, True)
                    Exit Sub
                End If
            End If
            If m_LastZoom <> m_Zoom Then
                If m_DocumentType = DocumentType.DocumentTypePDF Then ClearRect()
                bBoolZoomChange = True
                RaiseEvent BeforeZoomChange()
            End If
            m_LastZoom = m_Zoom

            ' memo: gdDocumentToViewer
            If m_ZoomMode <> ViewerZoomMode.ZoomModeToViewer Then
                ' The height is taken from the width and the page ratio, not from the page height
                ' times zoom.
                m_DisplayWidth = m_PageWidth * GetCanvasZoom()
                m_DisplayHeight = m_DisplayWidth / GetPageRatio()
            End If

            ' memo: cdw - must occur before maxh is checked below.
            If m_VscrollMax > 0 Then
                PtrSrcV = oVScroll.Value / m_VscrollMax
            Else
                PtrSrcV = 0
            End If
            If m_HscrollMax > 0 Then
                PtrSrcH = oHScroll.Value / m_HscrollMax
            Else
                PtrSrcH = 0
            End If

            SetScrollMaxValues()
            m_ManualScroll = False
            ' Zoom to area scrolls directly to the zoomed offset. The offset is clamped between
            ' the negative scroll maximum and 0, so it stays within the scrollbar's range.
            If m_ZoomOnArea Then
                m_DisplayLeft = -(m_CustomAreaZoomLeft * GetCanvasZoom())
                m_DisplayTop = -(m_CustomAreaZoomTop * GetCanvasZoom())

                If m_DisplayLeft < -m_HscrollMax Then
                    m_DisplayLeft = -m_HscrollMax
                ElseIf m_DisplayLeft > 0 Then
                    m_DisplayLeft = 0
                End If

                If m_DisplayTop < -m_VscrollMax Then
                    m_DisplayTop = -m_VscrollMax
                ElseIf m_DisplayTop > 0 Then
                    m_DisplayTop = 0
                End If

                oHScroll.Value = CInt(-m_DisplayLeft)
                oVScroll.Value = CInt(-m_DisplayTop)
                m_NeverScrollV = False
                m_NeverScrollH = False
            End If
            ' it could lead to minimum width using VscrollMax
            ' Autosize mode can fail using maxh
            ' reduce maxh if hscroll visible
            If m_ScrollBars Then
                If m_HscrollMax > 0 Or m_ForceScrollBars Then
                    MaxH = Me.ClientRectangle.Height - oHScroll.Height
                Else
                    MaxH = Me.ClientRectangle.Height
                End If
                If m_VscrollMax > 0 Or m_ForceScrollBars Then
                    MaxW = Me.ClientRectangle.Width - oVScroll.Width
                Else
                    MaxW = Me.ClientRectangle.Width
                End If
            End If

            ' v4 : Horizontal Alignment
            If m_DisplayWidth <= MaxW Then
                Select Case m_DocumentPosition
                    Case ViewerDocumentPosition.DocumentPositionMiddleRight, ViewerDocumentPosition.DocumentPositionTopRight, ViewerDocumentPosition.DocumentPositionBottomRight
                        m_DisplayLeft = MaxW - m_DisplayWidth
                    Case ViewerDocumentPosition.DocumentPositionMiddleCenter, ViewerDocumentPosition.DocumentPositionTopCenter, ViewerDocumentPosition.DocumentPositionBottomCenter
                        m_DisplayLeft = (MaxW - m_DisplayWidth) / 2
                    Case ViewerDocumentPosition.DocumentPositionMiddleLeft, ViewerDocumentPosition.DocumentPositionTopLeft, ViewerDocumentPosition.DocumentPositionBottomLeft
                        m_DisplayLeft = 0
                End Select
            Else
                If Not m_ZoomOnArea Then
                    ' The alignment fraction replaces the saved scroll fraction only on the first
                    ' load, or when the user has never scrolled and the position is not being
                    ' kept. Otherwise the previous relative position is restored.
                    If (m_NeverScrollH And Not (m_KeepDocumentPosition And Not m_BypassKeepImagePosition) And Not m_KeepDocumentPositionH) Or m_DocumentNeverLoaded Then
                        Select Case m_DocumentAlignment
                            Case ViewerDocumentAlignment.DocumentAlignmentMiddleRight, ViewerDocumentAlignment.DocumentAlignmentTopRight, ViewerDocumentAlignment.DocumentAlignmentBottomRight
                                PtrSrcH = 1
                            Case ViewerDocumentAlignment.DocumentAlignmentMiddleCenter, ViewerDocumentAlignment.DocumentAlignmentTopCenter, ViewerDocumentAlignment.DocumentAlignmentBottomCenter
                                PtrSrcH = 1 / 2
                            Case ViewerDocumentAlignment.DocumentAlignmentMiddleLeft, ViewerDocumentAlignment.DocumentAlignmentTopLeft, ViewerDocumentAlignment.DocumentAlignmentBottomLeft
                                PtrSrcH = 0
                        End Select
                    End If

                    oHScroll.Value = CInt(m_HscrollMax * PtrSrcH)
                    m_DisplayLeft = -oHScroll.Value
                End If
                If m_KeepDocumentPosition And Not m_BypassKeepImagePosition Then
                    m_NeverScrollH = False
                End If
            End If

            ' v4 : Vertical Alignment
            If m_DisplayHeight <= MaxH Then
                Select Case m_DocumentPosition
                    Case ViewerDocumentPosition.DocumentPositionTopLeft, ViewerDocumentPosition.DocumentPositionTopRight, ViewerDocumentPosition.DocumentPositionTopCenter
                        m_DisplayTop = 0
                    Case ViewerDocumentPosition.DocumentPositionMiddleLeft, ViewerDocumentPosition.DocumentPositionMiddleRight, ViewerDocumentPosition.DocumentPositionMiddleCenter
                        m_DisplayTop = (MaxH - m_DisplayHeight) / 2
                    Case ViewerDocumentPosition.DocumentPositionBottomLeft, ViewerDocumentPosition.DocumentPositionBottomRight, ViewerDocumentPosition.DocumentPositionBottomCenter
                        m_DisplayTop = (MaxH - m_DisplayHeight)
                End Select
            Else
                If Not m_ZoomOnArea Then

                    If (m_NeverScrollV And Not (m_KeepDocumentPosition And Not m_BypassKeepImagePosition)) Or m_DocumentNeverLoaded Then
                        Select Case m_DocumentAlignment
                            Case ViewerDocumentAlignment.DocumentAlignmentTopLeft, ViewerDocumentAlignment.DocumentAlignmentTopRight, ViewerDocumentAlignment.DocumentAlignmentTopCenter
                                PtrSrcV = 0
                            Case ViewerDocumentAlignment.DocumentAlignmentMiddleLeft, ViewerDocumentAlignment.DocumentAlignmentMiddleRight, ViewerDocumentAlignment.DocumentAlignmentMiddleCenter
                                PtrSrcV = 1 / 2
                            Case ViewerDocumentAlignment.DocumentAlignmentBottomLeft, ViewerDocumentAlignment.DocumentAlignmentBottomRight, ViewerDocumentAlignment.DocumentAlignmentBottomCenter
                                PtrSrcV = 1
                        End Select
                    End If
                    oVScroll.Value = CInt(m_VscrollMax * PtrSrcV)
                    m_DisplayTop = -oVScroll.Value
                End If
                If m_KeepDocumentPosition And Not m_BypassKeepImagePosition Then
                    m_NeverScrollV = False
                End If
            End If
            '
            If nImageRef Then
                DisplayImage(nImageRef, False)
                If bBoolZoomChange Then
                    RaiseEvent AfterZoomChange()
                End If
                SetMousePointerNoAction()
            End If
        End If
        ' Single-use flags are reset after each completed refresh. m_BypassKeepImagePosition
        ' returns to True, so a kept position applies only if it is cleared again before the next
        ' call. The first-load state ends once a document type is known.
        UpdateMenuOptions()
        m_RedrawPdfpage = False
        m_ZoomOnArea = False
        m_ManualScroll = True
        m_BypassKeepImagePosition = True
        If m_DocumentType <> DocumentType.DocumentTypeUnknown Then m_DocumentNeverLoaded = False
    End Sub

End Class
