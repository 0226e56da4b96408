' Public surface of a Windows Forms viewer control. It covers region lookups and edits, page
' navigation, closing documents, querying and setting the selection rectangle, GIF playback and
' loading from streams. Each region member scans the first m_RegionCount entries of m_arRegion for
' a matching ID and acts on the first hit. Every page move funnels into the private DisplayPage,
' which selects a bitmap frame or renders a PDF page into m_NativeImage. A successful page change
' or load always runs BeforePageChanged, LoadImageProperties, RefreshControl and AfterPageChanged
' in that order. The rectangle members convert between the viewer's m_Rectangle and page pixels or
' inches, optionally undoing page rotation.
Option Strict On
Option Explicit On

Imports System.IO
Imports TorsaLio.GdImgPlugImports
Imports TorsaLio.Globals

Partial Public Class GdViewer
    Inherits System.Windows.Forms.UserControl

    '
    ' ----- Variables non publiques communes à plusieurs méthodes et propriétés
    '


#Region "Publics functions"

    ''' <summary>
    ''' Returns the stored border width of the first region whose ID matches. If no region matches,
    ''' or the list is empty (m_RegionCount 0), the loop body never returns and -1 signals the miss.
    ''' </summary>
    Public Function GetRegionBorderWidth(ByVal RegionID As Integer) As Integer
        For reg As Integer = 0 To m_RegionCount - 1
            If m_arRegion(reg).ID = RegionID Then
                Return m_arRegion(reg).BorderWidth
            End If
        Next reg
        Return -1
    End Function

    ''' <summary>
    ''' Same first-match scan as the other region getters. An unknown ID yields -1, which callers
    ''' must tell apart from a real page number.
    ''' </summary>
    Public Function GetRegionPage(ByVal RegionID As Integer) As Integer
        For reg As Integer = 0 To m_RegionCount - 1
            If m_arRegion(reg).ID = RegionID Then
                Return m_arRegion(reg).Page
            End If
        Next reg
        Return -1
    End Function

    ''' <summary>
    ''' An unknown ID and an existing but unselected region both return False, so the result alone
    ''' cannot prove the region exists.
    ''' </summary>
    Public Function GetRegionSelected(ByVal RegionID As Integer) As Boolean
        For reg As Integer = 0 To m_RegionCount - 1
            If m_arRegion(reg).ID = RegionID Then
                Return m_arRegion(reg).Selected
            End If
        Next reg
        'Region ID not found
        Return False
    End Function

    ''' <summary>
    ''' Unlike the other region setters, this one repaints at once. It stores the flag, works out
    ''' where the region sits on the viewer, and invalidates only that area so the selection look
    ''' updates without a full redraw. It returns False without touching anything when the ID is
    ''' absent.
    ''' </summary>
    Public Function SetRegionSelected(ByVal RegionID As Integer, ByVal Selected As Boolean) As Boolean
        For reg As Integer = 0 To m_RegionCount - 1
            If m_arRegion(reg).ID = RegionID Then
                m_arRegion(reg).Selected = Selected
                ' m_RegRectUpdate is handed over to receive the region's area in viewer
                ' coordinates. The Invalidate call just below depends on it holding that area, so
                ' the two steps must stay in this order.
                RegionCoordsToViewerCoords(m_arRegion(reg), m_RegRectUpdate.X, m_RegRectUpdate.Y, m_RegRectUpdate.Width, m_RegRectUpdate.Height, False)
                If Not m_LockViewer Then
                    Me.Invalidate(m_RegRectUpdate)
                End If
                Return True
            End If
        Next reg
        'Region ID not found
        Return False
    End Function

    ''' <summary>
    ''' Returns the raw stored Left value, in the same unit the region was created with. The Pixels
    ''' variant below multiplies this value by the image resolution. -1 means the ID was not found.
    ''' </summary>
    Public Function GetRegionLeft(ByVal RegionID As Integer) As Single
        Dim reg As Integer
        For reg = 0 To m_RegionCount - 1
            If m_arRegion(reg).ID = RegionID Then
                Return m_arRegion(reg).Left
            End If
        Next reg
        'Region ID not found
        Return -1
    End Function

    ''' <summary>
    ''' The horizontal resolution of m_NativeImage is read before the search, even when the ID turns
    ''' out to be missing. Example: Left 1.5 at 200 dpi gives 300 pixels. Math.Round rounds halves
    ''' to the even neighbour, so 2.5 becomes 2.
    ''' </summary>
    Public Function GetRegionLeftPixels(ByVal RegionID As Integer) As Integer
        Dim HorizontalResolution As Single
        Dim reg As Integer
        GdPictureBitmapManager.GetHorizontalResolution(m_NativeImage, HorizontalResolution)

        For reg = 0 To m_RegionCount - 1
            If m_arRegion(reg).ID = RegionID Then
                ' CInt after Math.Round keeps the conversion explicit under Option Strict.
                Return CInt(Math.Round(m_arRegion(reg).Left * HorizontalResolution))
            End If
        Next reg
        'Region ID not found
        Return -1
    End Function

    ''' <summary>
    ''' First-match lookup of Top. -1 when absent, a value a real region could also hold.
    ''' </summary>
    Public Function GetRegionTop(ByVal RegionID As Integer) As Single
        Dim reg As Integer
        For reg = 0 To m_RegionCount - 1
            If m_arRegion(reg).ID = RegionID Then
                Return m_arRegion(reg).Top
            End If
        Next reg
        'Region ID not found
        Return -1
    End Function

    ''' <summary>
    ''' Uses the vertical resolution because Top is a vertical measure. Example: Top 0.25 at 300 dpi
    ''' gives 75 pixels.
    ''' </summary>
    Public Function GetRegionTopPixels(ByVal RegionID As Integer) As Integer
        Dim VerticalResolution As Single
        Dim reg As Integer
        GdPictureBitmapManager.GetVerticalResolution(m_NativeImage, VerticalResolution)

        For reg = 0 To m_RegionCount - 1
            If m_arRegion(reg).ID = RegionID Then
                Return CInt(Math.Round(m_arRegion(reg).Top * VerticalResolution))
            End If
        Next reg
        'Region ID not found
        Return -1
    End Function

    ''' <summary>
    ''' Returns the stored Width of the first matching region, or -1 when none matches.
    ''' </summary>
    Public Function GetRegionWidth(ByVal RegionID As Integer) As Single
        For reg As Integer = 0 To m_RegionCount - 1
            If m_arRegion(reg).ID = RegionID Then
                Return m_arRegion(reg).Width
            End If
        Next reg
        Return -1
    End Function

    ''' <summary>
    ''' Width is scaled by the horizontal resolution. Example: 2.1 at 96 dpi gives 201.6, which
    ''' rounds to 202.
    ''' </summary>
    Public Function GetRegionWidthPixels(ByVal RegionID As Integer) As Integer
        Dim HorizontalResolution As Single
        Dim reg As Integer
        GdPictureBitmapManager.GetHorizontalResolution(m_NativeImage, HorizontalResolution)

        For reg = 0 To m_RegionCount - 1
            If m_arRegion(reg).ID = RegionID Then
                Return CInt(Math.Round(m_arRegion(reg).Width * HorizontalResolution))
            End If
        Next reg
        Return -1
    End Function

    ''' <summary>
    ''' Height is scaled by the vertical resolution, so images with unequal horizontal and vertical
    ''' dpi still convert each axis correctly.
    ''' </summary>
    Public Function GetRegionHeightPixels(ByVal RegionID As Integer) As Integer
        Dim VerticalResolution As Single
        Dim reg As Integer
        GdPictureBitmapManager.GetVerticalResolution(m_NativeImage, VerticalResolution)

        For reg = 0 To m_RegionCount - 1
            If m_arRegion(reg).ID = RegionID Then
                Return CInt(Math.Round(m_arRegion(reg).Height * VerticalResolution))
            End If
        Next reg
        Return -1
    End Function

    ''' <summary>
    ''' Returns the stored Height of the first matching region, or -1 when none matches.
    ''' </summary>
    Public Function GetRegionHeight(ByVal RegionID As Integer) As Single
        For reg As Integer = 0 To m_RegionCount - 1
            If m_arRegion(reg).ID = RegionID Then
                Return m_arRegion(reg).Height
            End If
        Next reg
        Return -1
    End Function

    ''' <summary>
    ''' ForegroundMixModeUNDEFINED is the not-found result here, since -1 is not available for an
    ''' enum return.
    ''' </summary>
    Public Function GetRegionMixMode(ByVal RegionID As Integer) As ForegroundMixMode
        For reg As Integer = 0 To m_RegionCount - 1
            If m_arRegion(reg).ID = RegionID Then
                Return m_arRegion(reg).MixMode
            End If
        Next reg
        Return ForegroundMixMode.ForegroundMixModeUNDEFINED
    End Function

    ''' <summary>
    ''' Like the other SetRegion setters below, this returns True after updating the first match and
    ''' False when no region has the ID. These setters do not invalidate the control, so the change
    ''' shows only on the next repaint.
    ''' </summary>
    Public Function SetRegionName(ByVal RegionID As Integer, ByVal Name As String) As Boolean
        Dim reg As Integer
        For reg = 0 To m_RegionCount - 1
            If m_arRegion(reg).ID = RegionID Then
                m_arRegion(reg).Name = Name
                Return True
            End If
        Next reg
        'Region ID not found
        Return False
    End Function

    ''' <summary>
    ''' Sets the region's normal background colour. The selected look uses BgColorSelected, set
    ''' separately.
    ''' </summary>
    Public Function SetRegionColor(ByVal RegionID As Integer, ByVal Color As Color) As Boolean
        For reg As Integer = 0 To m_RegionCount - 1
            If m_arRegion(reg).ID = RegionID Then
                m_arRegion(reg).BgColor = Color
                Return True
            End If
        Next reg
        Return False
    End Function

    ''' <summary>
    ''' The Integer is read as packed ARGB by Color.FromArgb. For example, &amp;HFFFF0000 (-65536)
    ''' is opaque red, and an alpha byte of 0 gives a fully transparent colour.
    ''' </summary>
    Public Function SetRegionColor(ByVal RegionID As Integer, ByVal Color As Integer) As Boolean
        Return Me.SetRegionColor(RegionID, System.Drawing.Color.FromArgb(Color))
    End Function

    ''' <summary>
    ''' Stores the colour used while the region is selected, kept apart from BgColor.
    ''' </summary>
    Public Function SetRegionColorSelection(ByVal RegionID As Integer, ByVal ColorSelection As Color) As Boolean
        Dim reg As Integer
        For reg = 0 To m_RegionCount - 1
            If m_arRegion(reg).ID = RegionID Then
                m_arRegion(reg).BgColorSelected = ColorSelection
                Return True
            End If
        Next reg
        'Region ID not found
        Return False
    End Function

    ''' <summary>
    ''' Assigning to the function name sets the return value the same way Return would.
    ''' </summary>
    Public Function SetRegionColorSelection(ByVal RegionID As Integer, ByVal ColorSelection As Integer) As Boolean
        SetRegionColorSelection = Me.SetRegionColorSelection(RegionID, System.Drawing.Color.FromArgb(ColorSelection))
    End Function

    ''' <summary>
    ''' Stores the outline colour of the first region with this ID. False when none matches.
    ''' </summary>
    Public Function SetRegionBorderColor(ByVal RegionID As Integer, ByVal BorderColor As Color) As Boolean
        Dim reg As Integer
        For reg = 0 To m_RegionCount - 1
            If m_arRegion(reg).ID = RegionID Then
                m_arRegion(reg).BorderColor = BorderColor
                Return True
            End If
        Next reg
        'Region ID not found
        Return False
    End Function

    ''' <summary>
    ''' Packed ARGB integer overload, converted with Color.FromArgb the same way as SetRegionColor.
    ''' </summary>
    Public Function SetRegionBorderColor(ByVal RegionID As Integer, ByVal BorderColor As Integer) As Boolean
        Return Me.SetRegionBorderColor(RegionID, System.Drawing.Color.FromArgb(BorderColor))
    End Function

    ''' <summary>
    ''' The width is stored as given, with no range check, so zero or negative values reach the
    ''' drawing code unchanged.
    ''' </summary>
    Public Function SetRegionBorderWidth(ByVal RegionID As Integer, ByVal BorderWidth As Integer) As Boolean
        Dim reg As Integer
        For reg = 0 To m_RegionCount - 1
            If m_arRegion(reg).ID = RegionID Then
                m_arRegion(reg).BorderWidth = BorderWidth
                Return True
            End If
        Next reg
        'Region ID not found
        Return False
    End Function

    ''' <summary>
    ''' The page number is stored without being checked against PageCount.
    ''' </summary>
    Public Function SetRegionPage(ByVal RegionID As Integer, ByVal Page As Integer) As Boolean
        Dim reg As Integer
        For reg = 0 To m_RegionCount - 1
            If m_arRegion(reg).ID = RegionID Then
                m_arRegion(reg).Page = Page
                Return True
            End If
        Next reg
        'Region ID not found
        Return False
    End Function

    ''' <summary>
    ''' Left is stored in the region's own unit, not pixels. GetRegionLeftPixels shows the pixel
    ''' value is this times the image resolution.
    ''' </summary>
    Public Function SetRegionLeft(ByVal RegionID As Integer, ByVal Left As Single) As Boolean
        Dim reg As Integer
        For reg = 0 To m_RegionCount - 1
            If m_arRegion(reg).ID = RegionID Then
                m_arRegion(reg).Left = Left
                Return True
            End If
        Next reg
        'Region ID not found
        Return False
    End Function

    ''' <summary>
    ''' Stores Top in the same unit as SetRegionLeft, without range checks.
    ''' </summary>
    Public Function SetRegionTop(ByVal RegionID As Integer, ByVal Top As Single) As Boolean
        Dim reg As Integer
        For reg = 0 To m_RegionCount - 1
            If m_arRegion(reg).ID = RegionID Then
                m_arRegion(reg).Top = Top
                Return True
            End If
        Next reg
        'Region ID not found
        Return False
    End Function

    ''' <summary>
    ''' Stores Width in the region's own unit. No check for zero or negative sizes.
    ''' </summary>
    Public Function SetRegionWidth(ByVal RegionID As Integer, ByVal Width As Single) As Boolean
        Dim reg As Integer
        For reg = 0 To m_RegionCount - 1
            If m_arRegion(reg).ID = RegionID Then
                m_arRegion(reg).Width = Width
                Return True
            End If
        Next reg
        'Region ID not found
        Return False
    End Function

    ''' <summary>
    ''' Stores Height in the region's own unit. No check for zero or negative sizes.
    ''' </summary>
    Public Function SetRegionHeight(ByVal RegionID As Integer, ByVal Height As Single) As Boolean
        Dim reg As Integer
        For reg = 0 To m_RegionCount - 1
            If m_arRegion(reg).ID = RegionID Then
                m_arRegion(reg).Height = Height
                Return True
            End If
        Next reg
        'Region ID not found
        Return False
    End Function

    ''' <summary>
    ''' Stores the editable flag on the first matching region. False when the ID is unknown.
    ''' </summary>
    Public Function SetRegionEditable(ByVal RegionID As Integer, ByVal Editable As Boolean) As Boolean
        Dim reg As Integer
        For reg = 0 To m_RegionCount - 1
            If m_arRegion(reg).ID = RegionID Then
                m_arRegion(reg).Editable = Editable
                Return True
            End If
        Next reg
        'Region ID not found
        Return False
    End Function

    ''' <summary>
    ''' Stores the mix mode used when the region is drawn over the image.
    ''' </summary>
    Public Function SetRegionMixMode(ByVal RegionID As Integer, ByVal MixMode As ForegroundMixMode) As Boolean
        Dim reg As Integer
        For reg = 0 To m_RegionCount - 1
            If m_arRegion(reg).ID = RegionID Then
                m_arRegion(reg).MixMode = MixMode
                Return True
            End If
        Next reg
        'Region ID not found
        Return False
    End Function

    ''' <summary>
    ''' Only the first region with this name is removed, even when several share it. The work and
    ''' the result are delegated to RemoveRegionByID using that region's ID.
    ''' </summary>
    Public Function RemoveRegionByName(ByVal Name As String) As Boolean
        For reg As Integer = 0 To m_RegionCount - 1
            If m_arRegion(reg).Name = Name Then
                Return Me.RemoveRegionByID(m_arRegion(reg).ID)
            End If
        Next reg
        Return False
    End Function

    ''' <summary>
    ''' Drops the whole region array and repaints at once with Refresh. With no regions it returns
    ''' False and skips the redraw. m_RegionlastID is not reset here, unlike in CloseDocument, so
    ''' later IDs keep counting up.
    ''' </summary>
    Public Function RemoveAllRegions() As Boolean
        If m_RegionCount > 0 Then
            m_RegionCount = 0
            m_arRegion = Nothing
            Me.Refresh()
            Return True
        End If
        Return False
    End Function

    Public Function RegionCount() As Integer
        Return m_RegionCount
    End Function

    ''' <summary>
    ''' Navigation moves only when the target page exists. When no move happens, the returned m_Stat
    ''' is whatever status the previous operation left behind.
    ''' </summary>
    Public Overloads Function DisplayNextPage() As GdPictureStatus
        If CurrentPage < PageCount Then
            Me.DisplayPage(CurrentPage + 1)
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Stops at page 1, because pages are numbered from 1 here.
    ''' </summary>
    Public Overloads Function DisplayPreviousPage() As GdPictureStatus
        If CurrentPage > 1 Then
            Me.DisplayPage(CurrentPage - 1)
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Skips reloading when already on the first page.
    ''' </summary>
    Public Overloads Function DisplayFirstPage() As GdPictureStatus
        If CurrentPage <> 1 Then
            DisplayPage(1)
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Skips reloading when already on the last page, as given by PageCount.
    ''' </summary>
    Public Overloads Function DisplayLastPage() As GdPictureStatus
        If CurrentPage <> PageCount Then
            Me.DisplayPage(Me.PageCount)
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' The public entry point always passes False for both reload and rotation flags, so a page
    ''' change does not keep the current rotation.
    ''' </summary>
    Public Overloads Function DisplayPage(ByVal Page As Integer) As GdPictureStatus
        Return Me.DisplayPage(Page, False, False)
    End Function

    ''' <summary>
    ''' Central page switcher. It checks the range, saves annotations of the outgoing page, then
    ''' either selects a frame of the loaded bitmap or re-renders the PDF page and rebuilds its link
    ''' list. It then refreshes the view or clears it on failure. The result is m_Stat.
    ''' </summary>
    Private Overloads Function DisplayPage(ByVal Page As Integer, bReloadIfCurrent As Boolean, Optional KeepRotation As Boolean = False) As GdPictureStatus
        ' 1. Tests de validité 
        ' 2. Libérations de mémoires 
        ' 3. décodage de la page 
        ' 4. Chargement des variables publique de controle 
        resetStatus()
        ' Pages are 1-based. An out-of-range page skips everything and returns the status set by
        ' resetStatus.
        If Page <= Me.PageCount And Page > 0 Then

            ' For PDF, asking for the page already shown does not save annotations, but the page
            ' is still rendered again below. For bitmaps, annotations are always saved.
            Dim loadpage As Boolean = True
            If m_DocumentType = DocumentType.DocumentTypePDF Then
                If CurrentPage = Page Then loadpage = False
            End If

            If loadpage = True Then
                ' Annotations must be written back before the native image changes page, or edits
                ' on the outgoing page would be applied to the wrong page.
                SaveAnnotationsToPage()
            End If

            '
            ' ----- TIFF, BMP , WMF , GIF
            '
            Select Case m_DocumentType

                Case DocumentType.DocumentTypeBitmap, DocumentType.DocumentTypeMetaFile
                    ' Both never-scroll flags are set only while no GIF animation is running.
                    If Not m_GifIsPlaying Then
                        m_NeverScrollH = True
                        m_NeverScrollV = True
                    End If

                    ' Any cloned copy of the native image is released before a different frame is
                    ' selected.
                    Me.CloseClonedNativeImage()

                    ' Frame and page selection in the bitmap manager is zero-based, hence Page -
                    ' 1. The checks run animated GIF, then multipage TIFF, then multipage JB2. A
                    ' single-page bitmap matches none of them and keeps the status from
                    ' resetStatus.
                    If (m_IsAnimatedGif) Then
                        m_Stat = GdPictureBitmapManager.GifSelectFrame(m_NativeImage, Page - 1)
                    Else
                        If GdPictureBitmapManager.TiffIsMultiBitmapTiff(m_NativeImage) Then
                            m_Stat = GdPictureBitmapManager.TiffSelectPage(m_NativeImage, Page - 1)
                        Else
                            If GdPictureBitmapManager.JB2IsMultiBitmapJB2(m_NativeImage) Then
                                m_Stat = GdPictureBitmapManager.JB2SelectPage(m_NativeImage, Page - 1)
                            End If
                        End If
                    End If

                    '
                    ' ----- PDF
                    '
                Case DocumentType.DocumentTypePDF
                    ' Resets viewer state for the new page. KeepRotation is forwarded so rotation
                    ' is kept only when the caller asks for it.
                    ReinitViewer(False, True, True, True, True, KeepRotation, False)
                    ' The PDF object takes a 1-based page number, unlike the zero-based bitmap
                    ' selection above.
                    m_NativePdf.SelectPage(Page)
                    ' Zoom limits depend on the page size, so they are recomputed for the new page
                    ' before the zoom is chosen.
                    CalcZoomRanges()
                    Me.UpdateZoom(CalcNextZoom)
                    ' The zoom used for this render is remembered in m_LastPdfZoom.
                    m_LastPdfZoom = m_Zoom
                    ' Rasterizes the selected page into m_NativeImage at the current zoom and 96
                    ' dpi, with the current rotation, as 32bpp premultiplied ARGB for screen
                    ' display.
                    m_Stat = m_NativePdf.GDPDFPLUGRenderPageToGdPictureImage(m_NativeImage, m_Zoom, 96, m_SilentMode, m_PdfDisplayFormField, m_PageRotation, GdPicturePDFGlobals.PdfRasterDestinationDev.PRDScreen, 0, 0, System.Drawing.Imaging.PixelFormat.Format32bppPArgb, False, Nothing, False)
                    '
                    ' ----- PDF Links
                    '
                    If m_Stat = GdPictureStatus.OK Then
                        ' The link list is rebuilt for every rendered page, so links from the
                        ' previous page never stay active.
                        m_PDFLinksCount = m_NativePdf.GetLinkCount()
                        If m_PDFLinksCount > 0 Then
                            ReDim m_arPDFLinks(m_PDFLinksCount - 1)
                            Dim X0, X1, Y0, Y1 As Double
                            For i As Integer = 0 To m_PDFLinksCount - 1
                                ' Link accessors are 1-based while m_arPDFLinks is 0-based, hence
                                ' i + 1.
                                X0 = m_NativePdf.GetLinkX0(i + 1)
                                X1 = m_NativePdf.GetLinkX1(i + 1)
                                Y0 = m_NativePdf.GetLinkY0(i + 1)
                                Y1 = m_NativePdf.GetLinkY1(i + 1)
                                m_arPDFLinks(i).ActionID = m_NativePdf.GetLinkActionID(i + 1)
                                ' Corners are normalized so X and Y are the minimum and the sizes
                                ' are absolute. Example: X0 300 and X1 100 give X 100 and Width
                                ' 200.
                                m_arPDFLinks(i).X = CType(Math.Min(X0, X1), Double)
                                m_arPDFLinks(i).Y = CType(Math.Min(Y0, Y1), Double)
                                m_arPDFLinks(i).Width = CType(Math.Abs(X0 - X1), Double)
                                m_arPDFLinks(i).Height = CType(Math.Abs(Y0 - Y1), Double)
                            Next i
                        End If
                    Else
                        ' A failed render leaves no links, so hit tests cannot use stale
                        ' rectangles.
                        m_PDFLinksCount = 0
                    End If

            End Select


            ' ----- Test du status de GdPicture.NET 
            '
            If m_Stat = GdPictureStatus.OK Then
                ' Page-change notifications wrap the property reload and the redraw, so handlers
                ' see the new page only after BeforePageChanged.
                BeforePageChanged(Page)
                LoadImageProperties(0, False)
                RefreshControl(0)
                AfterPageChanged(Page)
            Else
                ' Any failure, bitmap or PDF, clears the viewer instead of showing a half-loaded
                ' page.
                Clear()
            End If
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Default close also clears the display.
    ''' </summary>
    Public Overloads Sub CloseDocument()
        CloseDocument(False)
    End Sub

    ''' <summary>
    ''' Notes whether a bitmap handle or a PDF object was open before anything is released, so
    ''' DocumentClosed fires only when something was actually closed. Regions are dropped and the ID
    ''' counter reset, so region IDs start again for the next document.
    ''' </summary>
    Public Overloads Sub CloseDocument(ByVal NoCLear As Boolean)
        Dim previousNativeDocument As Boolean = False
        If m_NativeImage <> 0 Or m_NativePdf IsNot Nothing Then
            previousNativeDocument = True
        End If
        m_arRegion = Nothing
        m_RegionCount = 0
        m_RegionlastID = 0
        PdfCloseNativePdf()
        ' NoCLear is passed to the first two reset options, which lets a caller keep the current
        ' display.
        ReinitViewer(NoCLear, NoCLear, False, False, False, False, False)
        If previousNativeDocument Then
            RaiseEvent DocumentClosed()
        End If
        ' The last-document references are cleared so nothing points at the closed document.
        m_LastNativeImage = 0
        m_LastNativePdf = Nothing
        ' The stored source stream is disposed along with the document.
        SafeStreamDispose(m_Stream)
        If m_AnnotationManager IsNot Nothing Then
            m_AnnotationManager.Close()
        End If
        ' The seekable wrapper around the caller's stream is released and the field set to
        ' Nothing, so a later close or load does not dispose it twice.
        If m_SeekableStreamAdapter IsNot Nothing Then
            m_SeekableStreamAdapter.Dispose()
            m_SeekableStreamAdapter = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Checks for Nothing before reading sizes and needs both sides wider than 1 pixel. The
    ''' coordinate getters below accept a rectangle when either side exceeds 1.
    ''' </summary>
    Public Function IsRect() As Boolean
        If m_Rectangle IsNot Nothing AndAlso m_Rectangle.Width > 1 AndAlso m_Rectangle.Height > 1 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function IsRectDrawing() As Boolean
        Return m_DrawingRect
    End Function

    Public Function IsRectEditing() As Boolean
        Return m_EditingRect
    End Function

    ''' <summary>
    ''' Reports which part of the image is on screen, in image pixels, converted to Integer with VB
    ''' rounding.
    ''' </summary>
    Public Sub GetDisplayedArea(ByRef Left As Integer, ByRef Top As Integer, ByRef Width As Integer, ByRef Height As Integer)
        Left = CType(m_ImageSrcLeft, Integer)
        Top = CType(m_ImageSrcTop, Integer)
        Width = CType(m_ImageSrcWidth, Integer)
        Height = CType(m_ImageSrcHeight, Integer)
    End Sub

    ''' <summary>
    ''' Converts the displayed source area to inches by dividing by the image resolution. Example:
    ''' 600 pixels at 300 dpi gives 2 inches. A resolution of zero or less yields 0 for that axis
    ''' instead of dividing.
    ''' </summary>
    Public Sub GetDisplayedAreaInches(ByRef Left As Single, ByRef Top As Single, ByRef Width As Single, ByRef Height As Single)
        If m_VerticalResolution > 0 Then
            Height = CType(m_ImageSrcHeight / m_VerticalResolution, Single)
            Top = CType(m_ImageSrcTop / m_VerticalResolution, Single)
        Else
            Height = 0
            Top = 0
        End If
        If m_HorizontalResolution > 0 Then
            Left = CType(m_ImageSrcLeft / m_HorizontalResolution, Single)
            Width = CType(m_ImageSrcWidth / m_HorizontalResolution, Single)
        Else
            Left = 0
            Width = 0
        End If
    End Sub

    ''' <summary>
    ''' Calls the Double overload with IgnoreRotation True, so pixel results are always in unrotated
    ''' page coordinates. They are then rounded to Integer.
    ''' </summary>
    Public Overloads Sub GetRectCoordinatesOnDocument(ByRef Left As Integer, ByRef Top As Integer, ByRef Width As Integer, ByRef Height As Integer)
        Dim leftDbl, topDbl, widthDbl, heightDbl As Double
        GetRectCoordinatesOnDocument(leftDbl, topDbl, widthDbl, heightDbl, True)
        Left = CType(leftDbl, Integer)
        Top = CType(topDbl, Integer)
        Width = CType(widthDbl, Integer)
        Height = CType(heightDbl, Integer)

    End Sub

    ''' <summary>
    ''' Maps both corners of m_Rectangle through CoordViewerToDocument and takes the differences as
    ''' the size. It clips to the page and, if asked, remaps for rotation. It assumes m_Rectangle
    ''' exists, since it is read without the Nothing check IsRect makes.
    ''' </summary>
    Private Overloads Sub GetRectCoordinatesOnDocument(ByRef Left As Double, ByRef Top As Double, ByRef Width As Double, ByRef Height As Double, IgnoreRotation As Boolean)
        Dim x, y As Integer
        If m_Rectangle.Width > 1 Or m_Rectangle.Height > 1 Then
            CoordViewerToDocument(m_Rectangle.Left, m_Rectangle.Top, Left, Top)
            CoordViewerToDocument(m_Rectangle.Left + m_Rectangle.Width, m_Rectangle.Top + m_Rectangle.Height, x, y)

            Height = y - Top
            Width = x - Left

            ' Clips overhang at the page edge. Example: Top 900, Height 150 and page height 1000
            ' give Height 100.
            If Height + Top > m_PageHeight Then Height = m_PageHeight - Top
            If Width + Left > m_PageWidth Then Width = m_PageWidth - Left
            ' The rotated rectangle is built in locals so each formula still reads the unrotated
            ' values.
            If m_PageRotation <> System.Drawing.RotateFlipType.RotateNoneFlipNone And Not IgnoreRotation Then

                Dim l As Double = Left
                Dim t As Double = Top
                Dim w As Double = Width
                Dim h As Double = Height

                Select Case m_PageRotation
                    ' 90 degrees swaps the axes. Example: display width 1000 with Left 100, Width
                    ' 200, Top 50 and Height 80 gives l 50, t 700, w 80, h 200.
                    Case System.Drawing.RotateFlipType.Rotate90FlipNone
                        l = Top
                        t = m_DisplayWidth - (Left + Width)
                        w = Height
                        h = Width
                    Case System.Drawing.RotateFlipType.Rotate180FlipNone
                        ' 180 degrees mirrors both axes and keeps the size. Example: display 1000
                        ' by 800 with Left 100, Width 200, Top 50 and Height 80 gives l 700 and t
                        ' 670.
                        l = m_DisplayWidth - (Left + Width)
                        t = m_DisplayHeight - (Top + Height)
                    Case System.Drawing.RotateFlipType.Rotate270FlipNone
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
            ' A rectangle of 1 pixel or less on both sides counts as no selection and returns all
            ' zeros.
            Top = 0 : Left = 0 : Width = 0 : Height = 0
        End If
    End Sub

    ''' <summary>
    ''' Unlike the pixel version, this public call applies page rotation, because it passes
    ''' IgnoreRotation False.
    ''' </summary>
    Public Overloads Sub GetRectCoordinatesOnDocumentInches(ByRef Left As Single, ByRef Top As Single, ByRef Width As Single, ByRef Height As Single)
        GetRectCoordinatesOnDocumentInches(Left, Top, Width, Height, False)
    End Sub

    ''' <summary>
    ''' Clips in pixels first, then divides by resolution, then applies rotation using the page size
    ''' in inches. A resolution of zero or less gives 0 for that axis.
    ''' </summary>
    Private Overloads Sub GetRectCoordinatesOnDocumentInches(ByRef Left As Single, ByRef Top As Single, ByRef Width As Single, ByRef Height As Single, IgnoreRotation As Boolean)
        Dim x, y As Integer
        If m_Rectangle.Width > 1 Or m_Rectangle.Height > 1 Then
            CoordViewerToDocument(m_Rectangle.Left, m_Rectangle.Top, Left, Top)
            CoordViewerToDocument(m_Rectangle.Left + m_Rectangle.Width, m_Rectangle.Top + m_Rectangle.Height, x, y)

            Height = y - Top
            Width = x - Left

            If Height + Top > m_PageHeight Then Height = m_PageHeight - Top
            If Width + Left > m_PageWidth Then Width = m_PageWidth - Left

            If m_VerticalResolution > 0 Then
                Top = CType(Top / m_VerticalResolution, Single)
                Height = CType(Height / m_VerticalResolution, Single)
            Else
                Top = 0 : Height = 0
            End If
            If m_HorizontalResolution > 0 Then
                Left = CType(Left / m_HorizontalResolution, Single)
                Width = CType(Width / m_HorizontalResolution, Single)
            Else
                Left = 0 : Width = 0
            End If
            If m_PageRotation <> System.Drawing.RotateFlipType.RotateNoneFlipNone And Not IgnoreRotation Then

                Dim l As Single = Left
                Dim t As Single = Top
                Dim w As Single = Width
                Dim h As Single = Height

                Select Case m_PageRotation
                    Case System.Drawing.RotateFlipType.Rotate90FlipNone
                        l = Top
                        ' Page size in inches comes from the pixel size over the resolution.
                        ' Example: a 2550-pixel-wide page at 300 dpi is 8.5 inches, so Left 1 and
                        ' Width 2 give t 5.5.
                        t = CType(m_PageWidth / m_HorizontalResolution, Single) - (Left + Width)
                        w = Height
                        h = Width
                    Case System.Drawing.RotateFlipType.Rotate180FlipNone
                        ' 180 degrees mirrors both axes within the page size in inches and keeps
                        ' width and height.
                        l = CType(m_PageWidth / m_HorizontalResolution, Single) - (Left + Width)
                        t = CType(m_PageHeight / m_VerticalResolution, Single) - (Top + Height)
                    Case System.Drawing.RotateFlipType.Rotate270FlipNone
                        l = CType(m_PageHeight / m_VerticalResolution, Single) - (Top + Height)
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
            Top = 0 : Left = 0 : Width = 0 : Height = 0
        End If
    End Sub

    ''' <summary>
    ''' Returns m_Rectangle as it is, in control coordinates, with no clipping or rotation.
    ''' </summary>
    Public Sub GetRectCoordinatesOnViewer(ByRef Left As Integer, ByRef Top As Integer, ByRef Width As Integer, ByRef Height As Integer)
        If m_Rectangle.Width > 1 Or m_Rectangle.Height > 1 Then
            Left = CType(m_Rectangle.Left, Integer)
            Top = CType(m_Rectangle.Top, Integer)
            Width = CType(m_Rectangle.Width, Integer)
            Height = CType(m_Rectangle.Height, Integer)
        Else
            Top = 0 : Left = 0 : Width = 0 : Height = 0
        End If
    End Sub

    ''' <summary>
    ''' Each single-value getter recomputes the whole rectangle, so reading all four values repeats
    ''' the conversion four times.
    ''' </summary>
    Public Function GetRectLeftOnDocument() As Integer
        Dim h, t, l, w As Integer
        GetRectCoordinatesOnDocument(l, t, w, h)
        Return l
    End Function

    Public Function GetRectLeftOnViewer() As Integer
        Dim h, t, l, w As Integer
        GetRectCoordinatesOnViewer(l, t, w, h)
        Return l
    End Function

    Public Function GetRectTopOnDocument() As Integer
        Dim h, t, l, w As Integer
        GetRectCoordinatesOnDocument(l, t, w, h)
        Return t
    End Function

    Public Function GetRectTopOnViewer() As Integer
        Dim h, t, l, w As Integer
        GetRectCoordinatesOnViewer(l, t, w, h)
        Return t
    End Function

    Public Function GetRectHeightOnDocument() As Integer
        Dim h, t, l, w As Integer
        GetRectCoordinatesOnDocument(l, t, w, h)
        Return h
    End Function

    Public Function GetRectWidthOnDocument() As Integer
        Dim h, t, l, w As Integer
        GetRectCoordinatesOnDocument(l, t, w, h)
        Return w
    End Function

    Public Function GetRectWidthOnViewer() As Integer
        Dim h, t, l, w As Integer
        GetRectCoordinatesOnViewer(l, t, w, h)
        Return w
    End Function

    Public Function GetRectHeightOnViewer() As Integer
        Dim h, t, l, w As Integer
        GetRectCoordinatesOnViewer(l, t, w, h)
        Return h
    End Function

    ''' <summary>
    ''' RectValues gets IgnoreRotation True, so the inputs are taken as unrotated page pixels. The
    ''' rectangle state is then saved.
    ''' </summary>
    Public Sub SetRectCoordinatesOnDocument(ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer)
        RectValues(m_Rectangle, Left, Top, Width, Height, True)
        SaveRectState(False, False)
    End Sub

    Public Overloads Sub SetRectCoordinatesOnDocumentInches(ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single)
        SetRectCoordinatesOnDocumentInches(Left, Top, Width, Height, True)
    End Sub

    ''' <summary>
    ''' Converts inches to page pixels per axis before RectValues. Example: 2 inches at 300 dpi
    ''' becomes 600.
    ''' </summary>
    Private Overloads Sub SetRectCoordinatesOnDocumentInches(ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single, IgnoreRotation As Boolean)
        RectValues(m_Rectangle, Left * m_HorizontalResolution, Top * m_VerticalResolution, Width * m_HorizontalResolution, Height * m_VerticalResolution, IgnoreRotation)
        SaveRectState(False, False)
    End Sub

    ''' <summary>
    ''' A zero or negative size leaves the rectangle unchanged, but the state is saved either way.
    ''' </summary>
    Public Sub SetRectCoordinatesOnViewer(ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer)
        If Width > 0 And Height > 0 Then
            m_Rectangle.SetBounds(Left, Top, Width, Height)
        End If
        SaveRectState(False, False)
    End Sub

    ''' <summary>
    ''' Starts only for an animated GIF that is not already playing. The timer is switched off
    ''' before its settings change and on again afterwards, so playback restarts from frame index 1.
    ''' The menu items are swapped to match.
    ''' </summary>
    Public Sub GifPlay()
        If Not m_GifIsPlaying AndAlso m_IsAnimatedGif Then
            m_AnimateGIF = True
            m_GifIsPlaying = True
            TmGifFire.Enabled = False

            m_GifNextFrame = 1
            TmGifFire.Enabled = True
            mnstopgif.Enabled = True
            mnplaygif.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Safe to call at any time. It always halts the timer and disables Stop, but re-enables Play
    ''' only when the image is an animated GIF.
    ''' </summary>
    Public Sub GifStop()
        TmGifFire.Enabled = False
        mnstopgif.Enabled = False
        If m_IsAnimatedGif Then mnplaygif.Enabled = True
        m_GifIsPlaying = False
        m_AnimateGIF = False
    End Sub


    ''' <summary>
    ''' Load a document in the GdViewer from a stream.
    ''' </summary>
    ''' <param name="Stream">The stream to be read.</param>
    Public Overloads Function DisplayFromStream(ByVal Stream As Stream) As GdPictureStatus
        ' Delegates with an empty password.
        Return Me.DisplayFromStream(Stream, "")
    End Function

    ''' <summary>
    ''' Load a document in the GdViewer from a stream.
    ''' </summary>
    ''' <param name="Stream">The stream to be read.</param>
    ''' <param name="PassWord">Passwords for readable and editable PDF.</param>
    Public Overloads Function DisplayFromStream(ByVal Stream As Stream, ByVal PassWord As String) As GdPictureStatus
        ' Delegates with an unknown format, so the format is detected from the stream content.
        Return Me.DisplayFromStream(Stream, PassWord, DocumentFormat.DocumentFormatUNKNOWN)
    End Function


    ''' <summary>
    ''' Loads an image from the specified stream.
    ''' </summary>
    ''' <param name="Stream">The stream being read.</param>
    ''' <param name="Password">Passwords for readable and editable PDF.</param>
    ''' <param name="DocumentFormat">The format of the stream being read, which can be specified if the format is already known, for increased speed</param>
    Public Overloads Function DisplayFromStream(ByVal Stream As System.IO.Stream, ByVal PassWord As String, ByVal DocumentFormat As DocumentFormat) As GdPictureStatus
        '
        ' ----- Test si un fichier PDF est décodés est libération des resources
        '
        If m_DocumentType = DocumentType.DocumentTypePDF Then PdfCloseNativePdf()

        ' ----- Tests de validité 
        ' ----- Libérations de mémoires 
        EnableGdImgPlug(True)
        ' Resets the viewer before decoding, so a failed load does not leave the previous page
        ' shown with stale state.
        ReinitViewer(False, False, False, False, False, False, False)
        ' The caller's stream is wrapped, and format detection and loading both read through the
        ' wrapper. The adapter is kept in a field and disposed in CloseDocument or when the next
        ' stream is loaded.
        If m_SeekableStreamAdapter IsNot Nothing Then m_SeekableStreamAdapter.Dispose()
        m_SeekableStreamAdapter = New SeekableStreamAdapter(Stream)
        Stream = m_SeekableStreamAdapter
        ' Detection happens only when the caller gave no format. A known format skips reading the
        ' header.
        If DocumentFormat = Global.TorreZo.DocumentFormat.DocumentFormatUNKNOWN Then
            DocumentFormat = GdPictureBitmapManager.GetDocumentFormatFromStream(Stream)
        End If
        ' PDF streams go to the PDF loader. Every other format is decoded as a bitmap.
        If DocumentFormat = Global.TorreZo.DocumentFormat.DocumentFormatPDF Then
            DisplayFromPdfStream(Stream, PassWord, True)
        Else
            ' The second argument is False, the only difference from the ICM loader below, which
            ' passes True to convert colours during loading.
            m_Stat = GdPictureBitmapManager.LoadFromStream(m_NativeImage, Stream, False, True, True, False, DocumentFormat)

            ' ----- Test du status
            '
            If m_Stat = GdPictureStatus.OK Then
                ' The document type is set to bitmap only after a successful decode.
                m_DocumentType = DocumentType.DocumentTypeBitmap

                ' A freshly loaded image always starts on page 1.
                BeforePageChanged(1)
                LoadImageProperties(0, True)
                RefreshControl(0)
                AfterPageChanged(1)
            End If
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' Loads an image from the specified stream while specifying a file name.
    ''' </summary>
    ''' <param name="Stream">The stream being read.</param>
    ''' <param name="PassWord">Passwords for readable and editable PDF.</param>
    ''' <param name="FileName">The name of the image to read.</param>
    ''' <remarks>The filename is used to determine the current loading format.</remarks>
    Public Overloads Function DisplayFromStream(ByVal Stream As System.IO.Stream, ByVal PassWord As String, ByVal FileName As String) As GdPictureStatus
        ' The format is chosen from the file name's extension instead of the stream's content.
        Return DisplayFromStream(Stream, PassWord, GdPictureBitmapManager.GetDocumentFormatFromFileName(FileName))
    End Function

    ''' <summary>
    ''' Load a document in the GdViewer from a COM Stream.
    ''' </summary>
    ''' <param name="Stream">The stream to be read.</param>
    ''' <param name="PassWord">Passwords for readable and editable PDF.</param>
    Public Overloads Function DisplayFromIStream(ByVal Stream As System.Runtime.InteropServices.ComTypes.IStream, ByVal PassWord As String) As GdPictureStatus
        ' Wraps the COM stream in ComStream so it goes through the same stream path, including the
        ' seekable adapter.
        Return DisplayFromStream(New ComStream(Stream), PassWord)
    End Function

    ''' <summary>
    ''' Load a document in the GdViewer from a COM Stream, converting the source to sRGB color space during the loading process (ICM).
    ''' </summary>
    ''' <param name="Stream">The stream to be read.</param>
    Public Overloads Function DisplayFromIStreamICM(ByVal Stream As System.Runtime.InteropServices.ComTypes.IStream) As GdPictureStatus
        ' Wraps the COM stream and routes it through the ICM loading path.
        Return DisplayFromStreamICM(New ComStream(Stream))
    End Function

    ''' <summary>
    ''' Load a document in the GdViewer from a stream, converting the source to sRGB color space during the loading process (ICM).
    ''' </summary>
    ''' <param name="Stream">The stream to be read.</param>
    Public Overloads Function DisplayFromStreamICM(ByVal Stream As System.IO.Stream) As GdPictureStatus
        ' Delegates with an unknown format, so the loader decides the format itself.
        Return DisplayFromStreamICM(Stream, DocumentFormat.DocumentFormatUNKNOWN)
    End Function

    ''' <summary>
    ''' Loads an image from the specified stream while converting the source to sRGB color space during the loading process (ICM). 
    ''' </summary>
    ''' <param name="Stream">The stream being read.</param>
    ''' <param name="DocumentFormat">The format of the stream being read, which can be specified if the format is already known, for increased speed</param>
    Public Overloads Function DisplayFromStreamICM(ByVal Stream As System.IO.Stream, ByVal DocumentFormat As DocumentFormat) As GdPictureStatus
        ' ----- Test si un fichier PDF est décodés est libération des resources 
        If m_DocumentType = DocumentType.DocumentTypePDF Then PdfCloseNativePdf()

        ' ----- Tests de validité 
        ' ----- Libérations de mémoires 
        ReinitViewer(False, False, False, False, False, False, False)

        ' Here the caller's stream is read directly, with no seekable wrapper and no
        ' EnableGdImgPlug call. The True argument asks for colour conversion during loading.
        m_Stat = GdPictureBitmapManager.LoadFromStream(m_NativeImage, Stream, True, True, True, False, DocumentFormat)

        ' ----- Test du status 
        If m_Stat = GdPictureStatus.OK Then
            ' Marks the document as a bitmap only after a successful decode.
            m_DocumentType = DocumentType.DocumentTypeBitmap

            ' Runs the same page-1 notification sequence as the non-ICM loader.
            BeforePageChanged(1)
            LoadImageProperties(0, True)
            RefreshControl(0)
            AfterPageChanged(1)
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' Loads an image from the specified stream while converting the source to sRGB color space during the loading process (ICM) while specifying a file name.
    ''' </summary>
    ''' <param name="Stream">The stream being read.</param>
    ''' <param name="FileName">The name of the image to read.</param>
    ''' <remarks>The filename is used to determine the current loading format.</remarks>
    Public Overloads Function DisplayFromStreamICM(ByVal Stream As System.IO.Stream, ByVal FileName As String) As GdPictureStatus
        ' The format comes from the file name, and loading goes through the ICM path.
        Return DisplayFromStreamICM(Stream, GdPictureBitmapManager.GetDocumentFormatFromFileName(FileName))
    End Function

#End Region

    '
    ' ----- Annotations
    '

End Class
