' Adds page navigation, zoom, thumbnail, PDF text search, PDF metadata and coordinate-conversion
' members to the viewer control. Most members read or change shared viewer state: the scroll bars,
' the selection rectangle, m_ZoomMode, m_LockViewer, and the native image or PDF object. Failures
' are reported through m_Stat. Thumbnails and text search select the page they need on the native
' object, then reselect the page that was current, so the displayed page does not change. Zoom and
' search routines save the user's selection rectangle, use it as a working area, and then restore
' or clear it. m_LockViewer is raised during these multi-step changes and restored afterwards.
Imports TorsaLio.Globals
Imports System.Runtime.InteropServices
Imports System.Drawing.Printing

Partial Public Class GdViewer
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Combines a requested quarter-turn rotation with the page's current rotation m_PageRotation,
    ''' adding the angles modulo 360. For example, a current 270 plus a requested 180 gives 90. When
    ''' the page is unrotated, the request is returned as is.
    ''' </summary>
    Private Function AddPageRotation(ByVal Rotation As RotateFlipType) As RotateFlipType
        ' Each inner Select handles only the three non-zero page rotations, because the unrotated
        ' case is handled by the Else branch.
        If Not (m_PageRotation = RotateFlipType.RotateNoneFlipNone) Then
            Select Case Rotation
                Case RotateFlipType.Rotate90FlipNone
                    Select Case m_PageRotation
                        Case RotateFlipType.Rotate90FlipNone
                            Return RotateFlipType.Rotate180FlipNone
                        Case RotateFlipType.Rotate180FlipNone
                            Return RotateFlipType.Rotate270FlipNone
                        Case RotateFlipType.Rotate270FlipNone
                            Return RotateFlipType.RotateNoneFlipNone
                    End Select
                Case RotateFlipType.Rotate180FlipNone
                    Select Case m_PageRotation
                        Case RotateFlipType.Rotate90FlipNone
                            Return RotateFlipType.Rotate270FlipNone
                        Case RotateFlipType.Rotate180FlipNone
                            Return RotateFlipType.RotateNoneFlipNone
                        Case RotateFlipType.Rotate270FlipNone
                            Return RotateFlipType.Rotate90FlipNone
                    End Select
                Case RotateFlipType.Rotate270FlipNone
                    Select Case m_PageRotation
                        Case RotateFlipType.Rotate90FlipNone
                            Return RotateFlipType.RotateNoneFlipNone
                        Case RotateFlipType.Rotate180FlipNone
                            Return RotateFlipType.Rotate90FlipNone
                        Case RotateFlipType.Rotate270FlipNone
                            Return RotateFlipType.Rotate180FlipNone
                    End Select
            End Select
        Else
            Return Rotation
        End If
        ' Reached when a pair of values has no matching Case in the selects above.
        Return RotateFlipType.RotateNoneFlipNone
    End Function

#Region "Viewer"
    ''' <summary>
    ''' Reports which native object, bitmap/metafile or PDF, currently backs the viewer; the
    ''' thumbnail and search members branch on this value.
    ''' </summary>
    Public Function GetDocumentType() As DocumentType
        Return m_DocumentType
    End Function

    ''' <summary>
    ''' These getters expose the extended scroll-bar range and position, in the same units the
    ''' setters below accept.
    ''' </summary>
    Public Function GetHScrollBarMaxPosition() As Integer
        Return m_HScroll.MaximumEx
    End Function
    Public Function GetVScrollBarMaxPosition() As Integer
        Return m_VScroll.MaximumEx
    End Function
    Public Function GetHScrollBarPosition() As Integer
        Return m_HScroll.ValueEx
    End Function
    Public Function GetVScrollBarPosition() As Integer
        Return m_VScroll.ValueEx
    End Function
    Public Sub SetHScrollBarPosition(ByVal NewPos As Integer)
        ' Negative positions are clamped to 0. The change handler is then called directly, so the
        ' display follows the new value right away.
        If NewPos < 0 Then NewPos = 0
        m_HScroll.ValueEx = NewPos
        Me.oHScroll_Change()
    End Sub
    Public Sub SetVScrollBarPosition(ByVal NewPos As Integer)
        ' Same clamping and immediate redraw as the horizontal setter, for the vertical bar.
        If NewPos < 0 Then NewPos = 0
        m_VScroll.ValueEx = NewPos
        Me.oVScroll_Change()
    End Sub
    ''' <summary>
    ''' Moves both scroll bars as one step. Unlike the single-axis setters, it does not clamp
    ''' negative values.
    ''' </summary>
    Public Sub SetHVScrollBarPosition(ByVal NewPosH As Integer, ByVal NewPosV As Integer)
        Dim booOldLock As Boolean

        ' The caller's lock state is saved. If the caller already holds the lock, this method
        ' leaves the refresh to the caller instead of redrawing in the middle of the caller's
        ' sequence.
        booOldLock = LockViewer
        LockViewer = True

        ' Both values are written while LockViewer is True, so no intermediate state with only one
        ' axis moved is processed on its own.
        m_VScroll.ValueEx = NewPosV
        m_HScroll.ValueEx = NewPosH

        If booOldLock = False Then
            ' Clears the never-scroll flags before the single RefreshControl call applies the new
            ' positions.
            m_NeverScrollH = False
            m_NeverScrollV = False
            LockViewer = False
            RefreshControl(0)
        End If

    End Sub

    ' zoom the last drawn rect only to the control size
    Public Function ZoomRect() As TorreZoStatus
        Dim dblLeft As Double
        Dim dblTop As Double
        Dim dblWidth As Double
        Dim dblHeight As Double

        ' Does nothing when there is no selection rectangle; m_Stat is then returned unchanged
        ' from earlier calls.
        If IsRect() Then
            ' Reads the rectangle in document coordinates and rounds each value with CInt, so
            ' ZoomArea receives whole document units.
            GetRectCoordinatesOnDocument(dblLeft, dblTop, dblWidth, dblHeight, True)
            ZoomArea(CInt(dblLeft), CInt(dblTop), CInt(dblWidth), CInt(dblHeight))
        End If

        Return m_Stat

    End Function

    ' zoom a specific area to the control size
    Public Function ZoomArea(ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer) As TorreZoStatus

        ' Remembers the caller's lock state so it can be restored once the temporary rectangle
        ' juggling below is finished.
        Dim booLockTrace As Boolean = m_LockViewer

        ' A zero or negative size, or a zoom lock on the control, makes the call fail with
        ' InvalidParameter and leaves the view untouched.
        If Width > 0 And Height > 0 And Not m_LockControlZoom Then

            Dim dblLeft As Single
            Dim dblTop As Single
            Dim dblWidth As Single
            Dim dblHeight As Single

            ' The user's own rectangle is saved in inches because inch coordinates stay valid
            ' across the zoom change made below, while pixel-based ones would not.
            Dim booIsRect As Boolean = IsRect()
            If booIsRect Then
                GetRectCoordinatesOnDocumentInches(dblLeft, dblTop, dblWidth, dblHeight, True)
            End If
            m_LockViewer = True

            ' m_ZoomMode 99999 marks the custom-area zoom, and the four m_CustomAreaZoom fields
            ' record the area for it.
            m_ZoomMode = 99999
            m_CustomAreaZoomLeft = Left
            m_CustomAreaZoomTop = Top
            m_CustomAreaZoomWidth = Width
            m_CustomAreaZoomHeight = Height

            ' The requested area temporarily becomes the selection rectangle. Its inch coordinates
            ' are read back so it can be placed again after RefreshControl has applied the new
            ' zoom, and then centred with CenterOnRect.
            SetRectCoordinatesOnDocument(Left, Top, Width, Height)
            Dim dblOutLeft As Single
            Dim dblOutTop As Single
            Dim dblOutWidth As Single
            Dim dblOutHeight As Single
            GetRectCoordinatesOnDocumentInches(dblOutLeft, dblOutTop, dblOutWidth, dblOutHeight, True)
            RefreshControl(0)
            SetRectCoordinatesOnDocumentInches(dblOutLeft, dblOutTop, dblOutWidth, dblOutHeight, True)
            CenterOnRect()

            ' Puts back the user's rectangle if there was one; otherwise the temporary one is
            ' removed.
            If booIsRect Then
                SetRectCoordinatesOnDocumentInches(dblLeft, dblTop, dblWidth, dblHeight, True)
            Else
                ClearRect()
            End If

            ' The lock is restored before the final refresh, so a caller that was not locked gets
            ' one redraw showing the centred area.
            m_LockViewer = booLockTrace

            RefreshControl(0)

        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If

        ' On success, m_Stat holds whatever the refresh and rectangle calls left in it.
        Return m_Stat

    End Function

    ' center the display on the current rect
    Public Sub CenterOnRect()
        Dim intLimit As Integer
        Dim intCurPosTop As Integer
        Dim intCurPosLeft As Integer

        ' Scrolls so the rectangle sits in the middle of the visible client area; nothing happens
        ' without a rectangle.
        If IsRect() Then

            intLimit = 0
            ' The horizontal margin is half the space left after removing the visible vertical
            ' scroll bar and the rectangle's width. For example, a client width of 800, a scroll
            ' bar of 17 and a rectangle of 200 give (800-17-200)/2 = 291.5.
            Dim dblDisplayHMargin As Double = CDbl(Me.ClientRectangle.Width - intLimit - CInt(IIf(m_VScroll.Visible, m_VScroll.Width, 0)) - m_Rectangle.Width) / 2
            intLimit = 0
            ' Same calculation vertically, subtracting the horizontal scroll bar's height when it
            ' is shown.
            Dim dblDisplayVMargin As Double = CDbl(Me.ClientRectangle.Height - intLimit - CInt(IIf(m_HScroll.Visible, m_HScroll.Height, 0)) - m_Rectangle.Height) / 2

            ' The rectangle's document top is scaled by the canvas zoom and divided by m_ResRatio,
            ' matching the vertical scaling used by CoordDocumentToViewer. The margin minus that
            ' offset is where the document origin must land on screen.
            intCurPosTop = CInt(dblDisplayVMargin - (m_RectTop * Me.GetCanvasZoom()) / m_ResRatio)
            intCurPosLeft = CInt(dblDisplayHMargin - m_RectLeft * Me.GetCanvasZoom())
            ' The scroll position is the negated display offset. With margin 291.5, m_RectLeft 500
            ' and zoom 1, the offset is CInt(-208.5) = -208, so the horizontal bar goes to 208.
            SetHVScrollBarPosition(-intCurPosLeft, -intCurPosTop)

        End If

    End Sub

    ' get the X coordinate of the mouse when the user clicked in the image
    Public Function GetMouseLeftInDocument() As Integer
        ' Returns the stored mouse position; it is not recomputed from the current zoom or scroll
        ' state.
        Return m_MouseX
    End Function

    ' get the Y coordinate of the mouse when the user clicked in the image
    Public Function GetMouseTopInDocument() As Integer
        Return m_MouseY
    End Function

#End Region

#Region "thumbnails"
    ''' <summary>
    ''' Creates a thumbnail of a specific page
    ''' </summary>
    ''' <param name="Width">Width of the thumbnail</param>
    ''' <param name="Height">Height of the thumbnail</param>
    ''' <param name="Page">Page to extract the thumbnail</param>
    ''' <param name="BackColor">Background Color</param>
    Public Function GetPageThumbnail(ByVal Width As Integer, ByVal Height As Integer, ByVal Page As Integer, ByVal BackColor As Color) As Integer
        ' The public entry point never burns annotations or passes an annotation manager. Only
        ' form-field rendering follows the viewer's m_PdfDisplayFormField setting.
        Return GetPageThumbnail_Internal(Width, Height, Page, BackColor, False, Nothing, m_PdfDisplayFormField)
    End Function

    ''' <summary>
    ''' Returns the image ID of a new thumbnail, or 0 on failure, with m_Stat giving the reason. The
    ''' caller owns the returned image and must dispose it.
    ''' </summary>
    Friend Function GetPageThumbnail_Internal(ByVal Width As Integer, ByVal Height As Integer, ByVal Page As Integer, ByVal BackColor As Color, ByVal burnXMPAnnots As Boolean, ByVal AnnotationManager As AnnotationManager, ByVal renderPDFFormFields As Boolean) As Integer

        Dim intRet As Integer = 0

        Dim intImageID As Integer, intBmpSelectionIndex As Integer
        Dim booClone As Boolean

        Dim intTempImageID As Integer

        Select Case m_DocumentType

            Case DocumentType.DocumentTypeBitmap, DocumentType.DocumentTypeMetaFile
                ' Page is 1-based and must lie within PageCount; any other value fails with
                ' InvalidParameter and returns 0.
                If Page > 0 AndAlso Page <= Me.PageCount Then
                    If TorsaLio.Globals.GdPictureBitmapManager.IsEditableMultiBitmap(m_NativeImage) Then
                        ' An editable multi-bitmap hands out page images by 0-based index, hence
                        ' Page - 1. When booClone reports that a copy was made, that copy is
                        ' disposed once the thumbnail exists.
                        m_Stat = TorsaLio.Globals.GdPictureBitmapManager.GetBitmapInMultiBitmapDA(Me.m_NativeImage, Page - 1, intImageID, booClone)
                        If m_Stat = TorreZoStatus.OK Then
                            m_Stat = TorsaLio.Globals.GdPictureBitmapManager.CreateThumbnailHQ(intImageID, intRet, Width, Height, BackColor, burnXMPAnnots, AnnotationManager)
                            If booClone Then TorsaLio.Globals.GdPictureBitmapManager.DisposeImage(intImageID)
                        End If
                    Else
                        ' Other multi-page images are switched to the page in place. The
                        ' previously selected page is reselected afterwards, so the viewer's own
                        ' image keeps showing the current page.
                        intBmpSelectionIndex = Me.CurrentPage
                        TorsaLio.Globals.GdPictureBitmapManager.SelectPageInMultiBitmap(m_NativeImage, Page)
                        m_Stat = TorsaLio.Globals.GdPictureBitmapManager.CreateThumbnailHQ(m_NativeImage, intRet, Width, Height, BackColor, burnXMPAnnots, AnnotationManager)
                        If intBmpSelectionIndex <> Page Then TorsaLio.Globals.GdPictureBitmapManager.SelectPageInMultiBitmap(m_NativeImage, intBmpSelectionIndex)
                    End If

                Else
                    m_Stat = TorreZoStatus.InvalidParameter
                End If

            Case DocumentType.DocumentTypePDF

                ' Same 1-based page range check as the bitmap branch.
                If Page > 0 And Page <= Me.PageCount Then

                    intBmpSelectionIndex = Me.CurrentPage
                    m_NativePdf.SelectPage(Page)
                    ' The smaller of the zoom needed to fit the height and the zoom needed to fit
                    ' the width keeps the whole page inside the Width by Height box. For example,
                    ' if fitting the height needs 0.5 and fitting the width needs 0.4, the page
                    ' renders at 0.4.
                    Dim dblVScalce As Double = m_NativePdf.GDPDFPLUGGetZoomForHeight(Height, RotateFlipType.RotateNoneFlipNone)
                    Dim dblHScalce As Double = m_NativePdf.GDPDFPLUGGetZoomForWidth(Width, RotateFlipType.RotateNoneFlipNone)
                    Dim dblZoom As Double = Math.Min(dblVScalce, dblHScalce)

                    ' Renders the page at 96 DPI into a temporary image, with no page rotation.
                    ' Annotations, when requested, are burned at this stage, which is why the
                    ' thumbnail step below passes False and Nothing.
                    m_Stat = m_NativePdf.GDPDFPLUGRenderPageToGdPictureImage(intTempImageID, CSng(dblZoom), 96, m_SilentMode, renderPDFFormFields, RotateFlipType.RotateNoneFlipNone, TorreZoPDFGlobals.PdfRasterDestinationDev.PRDScreen, 0, 0, Drawing.Imaging.PixelFormat.Format32bppPArgb, burnXMPAnnots, AnnotationManager, False)

                    ' The previous page is reselected before the status check, so the current page
                    ' is restored even when rendering failed.
                    If intBmpSelectionIndex <> Page Then
                        m_NativePdf.SelectPage(intBmpSelectionIndex)
                    End If

                    If m_Stat = TorreZoStatus.OK Then
                        ' The temporary render is always disposed after the thumbnail is made from
                        ' it; only the thumbnail's ID is returned.
                        m_Stat = TorsaLio.Globals.GdPictureBitmapManager.CreateThumbnailHQ(intTempImageID, intRet, Width, Height, BackColor, False, Nothing)
                        TorsaLio.Globals.GdPictureBitmapManager.DisposeImage(intTempImageID)
                    End If


                Else
                    m_Stat = TorreZoStatus.InvalidParameter
                End If

            ' Any document type other than bitmap, metafile or PDF produces no thumbnail.
            Case Else
                m_Stat = TorreZoStatus.InvalidParameter
        End Select

        Return intRet

    End Function

    ''' <summary>
    ''' Creates a thumbnail of a specific page as a bitmap
    ''' </summary>
    ''' <param name="Width">Width of the thumbnail</param>
    ''' <param name="Height">Height of the thumbnail</param>
    ''' <param name="Page">Page to extract the thumbnail</param>
    ''' <param name="BackColor">Background Color</param>
    Public Function GetPageThumbnailAsBitmap(ByVal Width As Integer, ByVal Height As Integer, ByVal Page As Integer, ByVal BackColor As Color) As System.Drawing.Bitmap

        Dim intResult As Integer = Me.GetPageThumbnail(Width, Height, Page, BackColor)
        Dim intID As Integer
        Dim bmpToReturn As System.Drawing.Bitmap = Nothing

        ' This If/Else simply copies the result into intID, where 0 means the thumbnail could not
        ' be made.
        If Not intResult = 0 Then
            intID = intResult
        Else
            intID = 0
        End If

        If intID <> 0 Then
            ' New Bitmap(Image) copies the pixels into a managed Bitmap. The manager's image can
            ' then be disposed right away, and the caller owns the returned Bitmap.
            bmpToReturn = New Bitmap(CType(TorsaLio.Globals.GdPictureBitmapManager.GetGdiplusBitmap(intID), Image))
            TorsaLio.Globals.GdPictureBitmapManager.DisposeImage(intID)
        End If

        ' Returns Nothing when no thumbnail was produced; check m_Stat for the cause.
        Return bmpToReturn

    End Function
#End Region

#Region "PDF functions"
    ''' <summary>
    ''' Searches the current page, matching parts of words as well as whole words.
    ''' </summary>
    Public Function PdfSearchText(ByVal Text As String, ByVal Occurrence As Integer, ByVal CaseSensitive As Boolean) As Boolean
        Return PdfSearchText(Text, Occurrence, CaseSensitive, False)
    End Function

    ''' <summary>
    ''' Occurrence 0 highlights every match on the current page; any other value selects only that
    ''' match as the selection rectangle. The result is False for non-PDF documents.
    ''' </summary>
    Public Function PdfSearchText(ByVal Text As String, ByVal Occurrence As Integer, ByVal CaseSensitive As Boolean, ByVal WholeWords As Boolean) As Boolean

        Dim dblOutLeft As Double
        Dim dblOutTop As Double
        Dim dblOutWidth As Double
        Dim dblOutHeight As Double

        If m_DocumentType = DocumentType.DocumentTypePDF Then

            Dim booOut As Boolean
            Dim booIsRect As Boolean
            Dim booWasRect As Boolean

            Dim intPreviousRectLeft As Integer
            Dim intPreviousRectTop As Integer
            Dim intPreviousRectWidth As Integer
            Dim intPreviousRectHeight As Integer

            Dim canMore As Boolean

            Dim foundAreaLeft As Single
            Dim foundAreaTop As Single
            Dim foundAreaWidth As Single
            Dim foundAreaHeight As Single

            ' In the highlight-all mode, the user's rectangle is saved first, because each match
            ' found below is placed into the selection rectangle.
            If Occurrence = 0 Then
                booWasRect = False
                booIsRect = Me.IsRect()
                If booIsRect Then
                    GetRectCoordinatesOnDocument(intPreviousRectLeft, intPreviousRectTop, intPreviousRectWidth, intPreviousRectHeight)
                End If

                Occurrence = 1
                ' Occurrences are counted from 1. The loop asks for 1, 2, 3 and so on until the
                ' search reports no further match.
                canMore = PdfSearchTextInternal(Me.CurrentPage, Text, Occurrence, CaseSensitive, WholeWords, False, foundAreaLeft, foundAreaTop, foundAreaWidth, foundAreaHeight)

                Do While canMore
                    ' booWasRect records that at least one match was found, which also becomes the
                    ' return value.
                    booWasRect = True
                    If Me.IsRect() Then

                        GetRectCoordinatesOnDocument(dblOutLeft, dblOutTop, dblOutWidth, dblOutHeight, False)

                        ' Each match becomes a named region such as "SearchRegion1". Trim is
                        ' needed because Str puts a leading space before positive numbers.
                        Me.AddRegion("SearchRegion" & Trim(Str(Occurrence)), CInt(dblOutLeft), CInt(dblOutTop), CInt(dblOutWidth), CInt(dblOutHeight), _
                                   ForegroundMixMode.ForegroundMixModeMASKPEN, ARGB(255, 255, 255, 0), _
                                   Color.Aquamarine, 0, Color.Black, True)
                    End If

                    Occurrence += 1
                    canMore = PdfSearchTextInternal(Me.CurrentPage, Text, Occurrence, CaseSensitive, WholeWords, False, foundAreaLeft, foundAreaTop, foundAreaWidth, foundAreaHeight)

                Loop

                ' Restores the user's rectangle, or removes the one left by the last match when
                ' the user had none.
                If booIsRect Then
                    SetRectCoordinatesOnDocument(intPreviousRectLeft, intPreviousRectTop, intPreviousRectWidth, intPreviousRectHeight)
                Else
                    If booWasRect Then
                        ClearRect()
                    End If
                End If
                booOut = booWasRect
            Else
                ' In single-occurrence mode, the match is left as the current selection rectangle.
                ' The literal zeros fill the ByRef area arguments, which are not used when
                ' CatchArea is False.
                booOut = PdfSearchTextInternal(Me.CurrentPage, Text, Occurrence, CaseSensitive, WholeWords, False, 0, 0, 0, 0)
            End If
            Return booOut
        Else
            Return False
        End If

    End Function

    Public Function PdfSearchText(ByVal Page As Integer, ByVal Text As String, ByVal Occurrence As Integer, ByVal CaseSensitive As Boolean, _
                                    ByRef Left As Single, ByRef Top As Single, ByRef Width As Single, ByRef Height As Single) _
                                    As Boolean
        Return PdfSearchText(Page, Text, Occurrence, CaseSensitive, False, Left, Top, Width, Height)
    End Function
    ''' <summary>
    ''' Returns the match area in inches through the ByRef arguments and leaves the selection
    ''' rectangle alone. Occurrence must be at least 1 and Page within 1..PageCount; otherwise the
    ''' result is False and the arguments are not written.
    ''' </summary>
    Public Function PdfSearchText(ByVal Page As Integer, ByVal Text As String, ByVal Occurrence As Integer, ByVal CaseSensitive As Boolean, ByVal WholeWords As Boolean, _
                                    ByRef Left As Single, ByRef Top As Single, ByRef Width As Single, ByRef Height As Single) _
                                    As Boolean

        If m_DocumentType = DocumentType.DocumentTypePDF Then
            If Occurrence > 0 Then
                If Page > 0 And Page <= Me.PageCount Then
                    Return PdfSearchTextInternal(Page, Text, Occurrence, CaseSensitive, WholeWords, True, Left, Top, Width, Height)
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Moves the view to the destination of a PDF action. Vertical positions are computed as
    ''' m_PageHeight minus toBottom, turning a bottom-up PDF coordinate into a top-down offset: a
    ''' page height of 792 and toBottom 700 scroll to 92. Zoom is changed only when followZoom is
    ''' True, while scrolling happens either way.
    ''' </summary>
    Friend Sub PdfFitScreenToDestination(ByVal TorreZoPDF As TorreZoPDF, ByVal ActionID As Integer, ByVal followZoom As Boolean)

        Dim p As TorsaLio.Internal.PDF.CTorreZoPDF = TorreZoPDF.GetNativePDF()

        Dim toLeft As Single = 0
        Dim toTop As Single = 0
        Dim toRight As Single = 0
        Dim toBottom As Single = 0
        Dim toZoom As Single = 0
        Dim destType As TorsaLio.Internal.PDF.DestinationType
        Dim actionPage As Integer = 0

        p.GetActionPageDestination(ActionID, destType, actionPage, toLeft, toTop, toRight, toBottom, toZoom, True)
        Select Case destType

            Case TorsaLio.Internal.PDF.DestinationType.Zero
                ' Scrolls only when a left or bottom value was supplied, so a destination with
                ' both values zero keeps the current scroll position.
                If toLeft <> 0 Or toBottom <> 0 Then SetHVScrollBarPosition(CInt(toLeft), CInt(CSng(m_PageHeight - toBottom)))

            Case TorsaLio.Internal.PDF.DestinationType.One
                If followZoom Then
                    SetZoomFitViewer()
                End If

            Case TorsaLio.Internal.PDF.DestinationType.Two
                If followZoom Then SetZoomWidthViewer()
                SetVScrollBarPosition(CInt(CSng(m_PageHeight - toBottom)))

            Case TorsaLio.Internal.PDF.DestinationType.Three
                If followZoom Then SetZoomHeightViewer()
                SetHScrollBarPosition(CInt(toLeft))

            Case TorsaLio.Internal.PDF.DestinationType.Four
                ' The area is the destination box, right minus left wide and bottom minus top
                ' high, zoomed to fit the control.
                If followZoom Then ZoomArea(CInt(toLeft), CInt(CSng(m_PageHeight - toBottom)), CInt(toRight - toLeft), CInt(toBottom - toTop))

            Case TorsaLio.Internal.PDF.DestinationType.Five
                If followZoom Then SetZoomWidthViewer()

            Case TorsaLio.Internal.PDF.DestinationType.Six
                If followZoom Then SetZoomWidthViewer()
                SetVScrollBarPosition(CInt(CSng(m_PageHeight - toBottom)))

            Case TorsaLio.Internal.PDF.DestinationType.Seven
                If followZoom Then SetZoomHeightViewer()

        End Select


    End Sub

    ''' <summary>
    ''' Shared search core. It trims Text, finds the requested occurrence on Page, and converts the
    ''' match from PDF points to inches by dividing by 72, so 144 points become 2 inches.
    ''' </summary>
    Private Function PdfSearchTextInternal(ByVal Page As Integer, ByVal Text As String, ByVal Occurrence As Integer, ByVal CaseSensitive As Boolean, ByVal WholeWords As Boolean, ByVal CatchArea As Boolean, _
                                    ByRef Left As Single, ByRef Top As Single, ByRef Width As Single, ByRef Height As Single) _
                                    As Boolean

        Dim booRet As Boolean = False
        Dim intFoundPos As Integer

        If Not (m_NativePdf Is Nothing) Then

            Dim dblLeft As Single = 0
            Dim dblTop As Single = 0
            Dim dblWidth As Single = 0
            Dim dblHeight As Single = 0

            ' The native object's current page is saved because searching has to select Page, and
            ' it is reselected before returning.
            Dim intSelectedPage As Integer = m_NativePdf.GetCurrentPage()
            Text = Strings.Trim(Text)

            ' If Page cannot be selected, the result is False and nothing else is touched.
            If m_NativePdf.SelectPage(Page) = TorreZoStatus.OK Then

                booRet = m_NativePdf.FindTextW(Text, CaseSensitive, WholeWords, dblLeft, dblTop, dblWidth, dblHeight, Occurrence, intFoundPos)
                If booRet Then
                    ' CatchArea chooses the output: the ByRef arguments when True, or the viewer's
                    ' selection rectangle, set in inches, when False.
                    If CatchArea Then
                        Left = dblLeft / 72
                        Top = dblTop / 72
                        Width = dblWidth / 72
                        Height = dblHeight / 72
                    Else
                        SetRectCoordinatesOnDocumentInches(dblLeft / 72, dblTop / 72, dblWidth / 72, dblHeight / 72, False)
                    End If
                End If

                If Not intSelectedPage = Page Then m_NativePdf.SelectPage(intSelectedPage)

            End If

        End If

        Return booRet

    End Function

    Public Function PdfGetPageText() As String
        Return Me.PdfGetPageText(Me.CurrentPage)
    End Function

    ''' <summary>
    ''' For 90 and 270 degree page rotations, width and height are swapped so the values describe
    ''' the page as displayed. The result is 0 without a PDF.
    ''' </summary>
    Public Function PdfGetPageWidth() As Double

        If Not (m_NativePdf Is Nothing) Then
            If (TorreZoPDFGlobals.GDPDFPLUGToPDFRotation(m_PageRotation) = 90 Or TorreZoPDFGlobals.GDPDFPLUGToPDFRotation(m_PageRotation) = 270) Then
                Return m_NativePdf.GetPageHeight
            Else
                Return m_NativePdf.GetPageWidth
            End If
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Mirror of PdfGetPageWidth: it returns the native width when the page is turned by 90 or 270
    ''' degrees.
    ''' </summary>
    Public Function PdfGetPageHeight() As Double

        If Not (m_NativePdf Is Nothing) Then
            If (TorreZoPDFGlobals.GDPDFPLUGToPDFRotation(m_PageRotation) = 90 Or TorreZoPDFGlobals.GDPDFPLUGToPDFRotation(m_PageRotation) = 270) Then
                Return m_NativePdf.GetPageWidth
            Else
                Return m_NativePdf.GetPageHeight
            End If
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Unlike the search members, this leaves the native PDF on Page afterwards and sets m_Stat. A
    ''' page that cannot be selected gives an empty string.
    ''' </summary>
    Public Function PdfGetPageText(ByVal Page As Integer) As String
        Dim strComment As String
        If Not m_NativePdf Is Nothing Then
            m_Stat = m_NativePdf.SelectPage(Page)
            If m_Stat = TorreZoStatus.OK Then
                strComment = m_NativePdf.GetPageText()
                Return strComment
            Else
                Return ""
            End If
        Else
            Return ""
        End If
    End Function

    Public Function PdfGetPageTextArea(ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As String
        Return Me.PdfGetPageTextArea(Me.CurrentPage, Left, Top, Width, Height)
    End Function

    ''' <summary>
    ''' The area is passed to the native object unconverted, in whatever units its GetPageTextArea
    ''' expects. Page stays selected afterwards, as in PdfGetPageText.
    ''' </summary>
    Public Function PdfGetPageTextArea(ByVal Page As Integer, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As String
        Dim strComment As String
        If Not m_NativePdf Is Nothing Then
            m_Stat = m_NativePdf.SelectPage(Page)
            If m_Stat = TorreZoStatus.OK Then
                strComment = m_NativePdf.GetPageTextArea(Left, Top, Width, Height)
                Return strComment
            Else
                Return ""
            End If
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' This and the metadata getters below pass straight through to the native PDF and return an
    ''' empty string when no PDF is loaded.
    ''' </summary>
    Public Function PdfGetVersion() As String
        Dim strComment As String
        If Not m_NativePdf Is Nothing Then
            strComment = m_NativePdf.GetVersion()
            Return strComment
        Else
            strComment = ""
            Return strComment
        End If
    End Function

    Public Function PdfGetMetadata() As String
        Dim strComment As String
        If Not m_NativePdf Is Nothing Then
            strComment = m_NativePdf.GetMetadata()
            Return strComment
        Else
            strComment = ""
            Return strComment
        End If
    End Function

    ''' <summary>
    ''' With no PDF loaded, the answer is PdfEncryptionUnknown rather than an error.
    ''' </summary>
    Public Function PdfGetEncryptionScheme() As PdfEncryption
        If Not m_NativePdf Is Nothing Then
            Return m_NativePdf.GetEncryptionScheme()
        Else
            Return PdfEncryption.PdfEncryptionUnknown
        End If
    End Function

    Public Function PdfGetAuthor() As String
        Dim strComment As String
        If Not m_NativePdf Is Nothing Then
            strComment = m_NativePdf.GetAuthor()
            Return strComment
        Else
            strComment = ""
            Return strComment
        End If
    End Function

    Public Function PdfGetTitle() As String
        Dim strComment As String
        If Not m_NativePdf Is Nothing Then
            strComment = m_NativePdf.GetTitle()
            Return strComment
        Else
            strComment = ""
            Return strComment
        End If
    End Function

    Public Function PdfGetSubject() As String
        Dim strComment As String
        If Not m_NativePdf Is Nothing Then
            strComment = m_NativePdf.GetSubject()
            Return strComment
        Else
            strComment = ""
            Return strComment
        End If
    End Function

    Public Function PdfGetKeywords() As String
        Dim strComment As String
        If Not m_NativePdf Is Nothing Then
            strComment = m_NativePdf.GetKeywords()
            Return strComment
        Else
            strComment = ""
            Return strComment
        End If
    End Function

    Public Function PdfGetCreator() As String
        Dim strComment As String
        If Not m_NativePdf Is Nothing Then
            strComment = m_NativePdf.GetCreator()
            Return strComment
        Else
            strComment = ""
            Return strComment
        End If
    End Function

    Public Function PdfGetProducer() As String
        Dim strComment As String
        If Not m_NativePdf Is Nothing Then
            strComment = m_NativePdf.GetProducer()
            Return strComment
        Else
            strComment = ""
            Return strComment
        End If
    End Function

    Public Function PdfGetCreationDate() As String
        Dim strComment As String
        If Not m_NativePdf Is Nothing Then
            strComment = m_NativePdf.GetCreationDate()
            Return strComment
        Else
            strComment = ""
            Return strComment
        End If
    End Function

    Public Function PdfGetModificationDate() As String
        Dim strComment As String
        If Not m_NativePdf Is Nothing Then
            strComment = m_NativePdf.GetModificationDate()
            Return strComment
        Else
            strComment = ""
            Return strComment
        End If
    End Function

#End Region

#Region "Misc. functions"

    ''' <summary>
    ''' Returns the document's display offset in the control, rounded by CInt; CoordViewerToDocument
    ''' subtracts these offsets.
    ''' </summary>
    Public Function GetDocumentTop() As Integer
        Return CInt(m_DisplayTop)
    End Function
    Public Function GetDocumentLeft() As Integer
        Return CInt(m_DisplayLeft)
    End Function

    Public Function GetVersion() As Double
        Return TORREZO_VERSION
    End Function

    ''' <summary>
    ''' Does nothing while the viewer is locked or before the back buffer exists. Otherwise it
    ''' paints the buffer with the control's BackColor, drops the rectangle and schedules a repaint.
    ''' </summary>
    Public Sub Clear()
        If Not (m_LockViewer) Then
            If Not (m_bgGraphics Is Nothing) Then
                m_bgGraphics.Clear(MyBase.BackColor)
                ClearRect()
                If Not (m_LockViewer) Then Me.Invalidate()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The public integer overload chains through the private overloads. The Double-to-Double one
    ''' does the maths, and the results are rounded to Single and then to Integer with CInt.
    ''' </summary>
    Public Sub CoordViewerToDocument(ByVal ViewerLeft As Integer, ByVal ViewerTop As Integer, ByRef ImageLeft As Integer, ByRef ImageTop As Integer)
        CoordViewerToDocument(CDbl(ViewerLeft), CDbl(ViewerTop), ImageLeft, ImageTop)
    End Sub

    Private Sub CoordViewerToDocument(ByVal ViewerLeft As Double, ByVal ViewerTop As Double, ByRef ImageLeft As Integer, ByRef ImageTop As Integer)
        Dim sngOutLeft As Single
        Dim sngOutTop As Single
        CoordViewerToDocument(ViewerLeft, ViewerTop, sngOutLeft, sngOutTop)
        ImageLeft = CInt(sngOutLeft)
        ImageTop = CInt(sngOutTop)
    End Sub
    Private Sub CoordViewerToDocument(ByVal ViewerLeft As Double, ByVal ViewerTop As Double, ByRef ImageLeft As Single, ByRef ImageTop As Single)
        Dim dblOutLeft As Double
        Dim dblOutTop As Double
        CoordViewerToDocument(ViewerLeft, ViewerTop, dblOutLeft, dblOutTop)
        ImageLeft = CSng(dblOutLeft)
        ImageTop = CSng(dblOutTop)
    End Sub

    ''' <summary>
    ''' Inverse of the unrotated CoordDocumentToViewer: subtract the display offset, divide by the
    ''' zoom, and for the vertical axis multiply by m_ResRatio. With zoom 2, m_DisplayTop 10,
    ''' ViewerTop 50 and ratio 1, the document top is 20. With zoom 0, the outputs are left as they
    ''' were.
    ''' </summary>
    Private Sub CoordViewerToDocument(ByVal ViewerLeft As Double, ByVal ViewerTop As Double, ByRef ImageLeft As Double, ByRef ImageTop As Double)

        If Not Me.GetCanvasZoom() = 0 Then
            ImageTop = (ViewerTop - Me.m_DisplayTop) / Me.GetCanvasZoom() * m_ResRatio
            ImageLeft = (ViewerLeft - Me.m_DisplayLeft) / Me.GetCanvasZoom()
        End If

    End Sub

    ''' <summary>
    ''' The public overload passes IgnoreRotation True, so its result does not depend on
    ''' m_PageRotation.
    ''' </summary>
    Public Sub CoordDocumentToViewer(ByVal ImageLeft As Integer, ByVal ImageTop As Integer, ByRef ViewerLeft As Integer, ByRef ViewerTop As Integer)

        Dim dblViewerTop As Double
        Dim dblViewerLeft As Double
        Dim dblImageTop As Double
        Dim dblImageLeft As Double

        dblImageLeft = CDbl(ImageLeft)
        dblImageTop = CDbl(ImageTop)

        CoordDocumentToViewer(dblImageLeft, dblImageTop, dblViewerLeft, dblViewerTop, True)


        ViewerTop = CInt(dblViewerTop)
        ViewerLeft = CInt(dblViewerLeft)

    End Sub

    Private Sub CoordDocumentToViewer(ByVal ImageLeft As Double, ByVal ImageTop As Double, ByRef ViewerLeft As Double, ByRef ViewerTop As Double, ByVal IgnoreRotation As Boolean)

        Dim dblTemp As Double

        ' With m_ResRatio 0, nothing is computed and the outputs keep their incoming values.
        If Not m_ResRatio = 0 Then

            ' For a rotated page, the point is first remapped in the source image's width and
            ' height, then offset from the display edge that matches that rotation.
            If Not (m_PageRotation = RotateFlipType.RotateNoneFlipNone) And Not IgnoreRotation Then
                Select Case m_PageRotation
                    Case RotateFlipType.Rotate90FlipNone
                        dblTemp = CDbl(m_ImageSrcWidth) - ImageTop
                        ImageTop = ImageLeft
                        ImageLeft = dblTemp
                        ViewerTop = ((ImageTop) * Me.GetCanvasZoom() / m_ResRatio) + m_DisplayTop
                        ViewerLeft = ((ImageLeft) * Me.GetCanvasZoom()) + m_DisplayRight
                    Case RotateFlipType.Rotate180FlipNone
                        ImageLeft = CDbl(m_ImageSrcWidth) - ImageLeft
                        ImageTop = CDbl(m_ImageSrcHeight) - ImageTop
                        ViewerTop = ((ImageTop) * Me.GetCanvasZoom() / m_ResRatio) + m_DisplayBottom
                        ViewerLeft = ((ImageLeft) * Me.GetCanvasZoom()) + m_DisplayRight
                    Case RotateFlipType.Rotate270FlipNone
                        dblTemp = CDbl(m_ImageSrcHeight) - ImageLeft
                        ImageLeft = ImageTop
                        ImageTop = dblTemp
                        ViewerTop = ((ImageTop) * Me.GetCanvasZoom() / m_ResRatio) + m_DisplayBottom
                        ViewerLeft = ((ImageLeft) * Me.GetCanvasZoom()) + m_DisplayLeft
                    Case Else
                        ViewerTop = ((ImageTop) * Me.GetCanvasZoom() / m_ResRatio) + m_DisplayTop
                        ViewerLeft = ((ImageLeft) * Me.GetCanvasZoom()) + m_DisplayLeft
                End Select
            Else
                ' Document to viewer: scale by the canvas zoom, divide the vertical axis by
                ' m_ResRatio, then add the display offset. With zoom 2, ratio 1, m_DisplayTop 10
                ' and ImageTop 20, ViewerTop is 50.
                ViewerTop = ((ImageTop) * Me.GetCanvasZoom() / m_ResRatio) + m_DisplayTop
                ViewerLeft = ((ImageLeft) * Me.GetCanvasZoom()) + m_DisplayLeft

            End If
        End If

    End Sub

    ''' <summary>
    ''' Indices 1 to 39 map to fixed context-menu items, and any other index is silently ignored.
    ''' SetItemMenuEnabled uses the same numbering, so both tables must change together.
    ''' </summary>
    Public Sub SetItemMenuCaption(ByVal MenuItemIdx As Integer, ByVal NewMenuCaption As String)
        Select Case MenuItemIdx
            Case 1 : mnframes.Text = NewMenuCaption
            Case 2 : mnfirstframe.Text = NewMenuCaption
            Case 3 : mnpreviousframe.Text = NewMenuCaption
            Case 4 : mnnextframe.Text = NewMenuCaption
            Case 5 : mnlastframe.Text = NewMenuCaption
            Case 6 : mnplaygif.Text = NewMenuCaption
            Case 7 : mnstopgif.Text = NewMenuCaption
            Case 8 : mnRotation.Text = NewMenuCaption
            Case 9 : mn90.Text = NewMenuCaption
            Case 10 : mn180.Text = NewMenuCaption
            Case 11 : mn270.Text = NewMenuCaption
            Case 12 : mnflipx.Text = NewMenuCaption
            Case 13 : mn90flipx.Text = NewMenuCaption
            Case 14 : mn180Flipx.Text = NewMenuCaption
            Case 15 : mn270FlipX.Text = NewMenuCaption
            Case 16 : mnscroll.Text = NewMenuCaption
            Case 17 : mnclipboard.Text = NewMenuCaption
            Case 18 : mnzoom.Text = NewMenuCaption
            Case 19 : mnZoomin.Text = NewMenuCaption
            Case 20 : mnzoomout.Text = NewMenuCaption
            Case 21 : mnzoom100.Text = NewMenuCaption
            Case 22 : mnzoomrect.Text = NewMenuCaption
            Case 23 : mnzoomfit.Text = NewMenuCaption
            Case 24 : mnzoomviewer.Text = NewMenuCaption
            Case 25 : mnZoomwidth.Text = NewMenuCaption
            Case 26 : mnZoomheight.Text = NewMenuCaption
            Case 27 : mnmousemode.Text = NewMenuCaption
            Case 28 : mnstandard.Text = NewMenuCaption
            Case 29 : mnhandcursor.Text = NewMenuCaption
            Case 30 : mnareaselection.Text = NewMenuCaption
            Case 31 : mnautozoom.Text = NewMenuCaption
            Case 32 : mnviewquality.Text = NewMenuCaption
            Case 33 : mnautomatic.Text = NewMenuCaption
            Case 34 : mnqualitylow.Text = NewMenuCaption
            Case 35 : mnqualitybilinear.Text = NewMenuCaption
            Case 36 : mnqualitybicubic.Text = NewMenuCaption
            Case 37 : mnqualitybilinearhq.Text = NewMenuCaption
            Case 38 : mnqualitybicubichq.Text = NewMenuCaption
            Case 39 : mnMagnifier.Text = NewMenuCaption
        End Select
    End Sub
    ''' <summary>
    ''' Uses the same index-to-menu-item table as SetItemMenuCaption; indices outside 1 to 39 do
    ''' nothing.
    ''' </summary>
    Public Sub SetItemMenuEnabled(ByVal MenuItemIdx As Integer, ByVal Enable As Boolean)
        Select Case MenuItemIdx
            Case 1 : mnframes.Enabled = Enable
            Case 2 : mnfirstframe.Enabled = Enable
            Case 3 : mnpreviousframe.Enabled = Enable
            Case 4 : mnnextframe.Enabled = Enable
            Case 5 : mnlastframe.Enabled = Enable
            Case 6 : mnplaygif.Enabled = Enable
            Case 7 : mnstopgif.Enabled = Enable
            Case 8 : mnRotation.Enabled = Enable
            Case 9 : mn90.Enabled = Enable
            Case 10 : mn180.Enabled = Enable
            Case 11 : mn270.Enabled = Enable
            Case 12 : mnflipx.Enabled = Enable
            Case 13 : mn90flipx.Enabled = Enable
            Case 14 : mn180Flipx.Enabled = Enable
            Case 15 : mn270FlipX.Enabled = Enable
            Case 16 : mnscroll.Enabled = Enable
            Case 17 : mnclipboard.Enabled = Enable
            Case 18 : mnzoom.Enabled = Enable
            Case 19 : mnZoomin.Enabled = Enable
            Case 20 : mnzoomout.Enabled = Enable
            Case 21 : mnzoom100.Enabled = Enable
            Case 22 : mnzoomrect.Enabled = Enable
            Case 23 : mnzoomfit.Enabled = Enable
            Case 24 : mnzoomviewer.Enabled = Enable
            Case 25 : mnZoomwidth.Enabled = Enable
            Case 26 : mnZoomheight.Enabled = Enable
            Case 27 : mnmousemode.Enabled = Enable
            Case 28 : mnstandard.Enabled = Enable
            Case 29 : mnhandcursor.Enabled = Enable
            Case 30 : mnareaselection.Enabled = Enable
            Case 31 : mnautozoom.Enabled = Enable
            Case 32 : mnviewquality.Enabled = Enable
            Case 33 : mnautomatic.Enabled = Enable
            Case 34 : mnqualitylow.Enabled = Enable
            Case 35 : mnqualitybilinear.Enabled = Enable
            Case 36 : mnqualitybicubic.Enabled = Enable
            Case 37 : mnqualitybilinearhq.Enabled = Enable
            Case 38 : mnqualitybicubichq.Enabled = Enable
            Case 39 : mnMagnifier.Enabled = Enable
        End Select
    End Sub

#End Region

End Class
