' Keeps the annotations of one page in an array whose index is the public annotation index carried
' by the annotation events, while a separate Zorder value on each annotation decides drawing and
' hit-test order. Mouse events from the attached GdViewer drive selection, moving, resizing,
' rotating, in-place text editing and interactive drawing. A set of gesture flags plus
' m_SelectedAnnotationIdx are shared between MouseDown, MouseMove, MouseUp and
' ReinitGdViewerMouseState. Conversion between viewer pixels and annotation units goes through
' GetTransformationMatrix, which reads the CanvasState last stored by SetCanvasState, so that call
' has to come before hit-testing and rendering for a given view. An interactive add creates an
' unloaded placeholder that the next left mouse-down places and the following mouse-up completes,
' and annotations are read from or written to an XMP XML packet stored in image tags or PDF page
' metadata.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

''' <summary>
''' Implements IDisposable because each instance creates a TextBox and a Cursor and its annotations
''' can hold bitmaps, all released in Dispose.
''' </summary>
Friend NotInheritable Class cAnnotationUnderLayer
    Implements IDisposable

#Region "Classmembers"
    ''' <summary>
    ''' Set at the top of MouseDown and cleared at the end of MouseUp, so MouseUp only ends a
    ''' gesture when this layer also saw the matching press.
    ''' </summary>
    Private m_MouseWasDown As Boolean
#Region "GdpictureAnnotations"
    '/////////////////COLLECTION
    Private m_AnnotCol() As Annotation
    ''' <summary>
    ''' Set by adds with FromUser and by DeleteAnnotation, cleared at the end of LoadFromXML;
    ''' clear() leaves it as it is.
    ''' </summary>
    Private m_HasEdited As Boolean 'Annotations modified since read or saving
    Private m_AnnotationCompliance As Annotations.AnnotScheme
    '/////////////////GLOBAL
    Private WithEvents m_GdViewer As GdViewer
    ''' <summary>
    ''' One TextBox reused for in-place text editing: DisplayTextEditBox adds it to the viewer's
    ''' controls, and SaveInteractiveTextBoxState or ClearIteractiveTextBox removes it again.
    ''' </summary>
    Private m_InteractiveTextBox As New TextBox
    ''' <summary>
    ''' True while the text box is on the viewer; the save and clear routines do nothing while it is
    ''' False.
    ''' </summary>
    Private m_UsingInteractiveTextBox As Boolean
    ''' <summary>
    ''' Annotation whose Text receives the box content when SaveInteractiveTextBoxState commits the
    ''' edit; DeleteAnnotation discards the box if this annotation is removed.
    ''' </summary>
    Private m_InteractiveTextBoxOwner As Annotation
    ''' <summary>
    ''' Last cursor requested through SetNewCursor, which compares against it to skip redundant
    ''' cursor changes.
    ''' </summary>
    Private m_CurrentCursor As AnnotCursor
    ''' <summary>
    ''' Index of the selected annotation, or -1. SelectAnnotation and UnselectAllAnnotations keep it
    ''' in step with the annotations' Selected flags, DeleteAnnotation shifts it when an earlier
    ''' annotation is removed, and the gesture branches of MouseMove find the annotation they act on
    ''' through it.
    ''' </summary>
    Private m_SelectedAnnotationIdx As Integer
    ''' <summary>
    ''' Gesture flags. MouseMove tests the point-adding flags first, then rotating, moving and
    ''' resizing, and serves the first one set before returning; ReinitGdViewerMouseState clears
    ''' them all and raises the matching completion events.
    ''' </summary>
    Private m_RotatingAnnot As Boolean
    Private m_MovingAnnot As Boolean
    ''' <summary>
    ''' Set only when a move drag actually changed the position, so a press and release without
    ''' travel does not raise AnnotationMoved.
    ''' </summary>
    Private m_AnnotMoved As Boolean
    Private m_ResizingAnnot As Boolean
    ''' <summary>
    ''' Freehand drawing: each mouse move appends a point while this is set.
    ''' </summary>
    Private m_AddingAnnotPoints As Boolean
    ''' <summary>
    ''' Click-by-click drawing of polygons and connected lines: each press adds a vertex, moves drag
    ''' the last vertex, and a double-click ends the shape.
    ''' </summary>
    Private m_AddingAnnotPointsClick As Boolean
    ''' <summary>
    ''' True while the pointer is over a shape or handle this layer reacts to; it keeps
    ''' ForwardMouseEvents returning True between gestures.
    ''' </summary>
    Private m_OverHitPoint As Boolean
    ''' <summary>
    ''' Handle being dragged or hovered: 0 to 7 are resize handles, 8 is the rotation handle, and -1
    ''' means none. Interactive creation of shapes sized by dragging starts at 4.
    ''' </summary>
    Private m_AnnotEditMode As Integer
    ''' <summary>
    ''' Rotation at the start of a rotate drag; MouseMove adds the horizontal pointer offset to this
    ''' fixed value instead of accumulating per move.
    ''' </summary>
    Private m_InitialRotation As Single
    ''' <summary>
    ''' Reference point in annotation coordinates: the previous pointer position while moving, or
    ''' the dragged handle's current position while resizing. Both are updated after each applied
    ''' change so the next delta is incremental.
    ''' </summary>
    Private m_InitialLeft, m_InitialTop As Single
    ''' <summary>
    ''' When False, MouseDown and MouseMove only handle link hover and link clicks, and nothing can
    ''' be selected or edited.
    ''' </summary>
    Private m_EditorMode As Boolean

    '/////////////////PAGE STATE
    Private disposed As Boolean
    ''' <summary>
    ''' Value snapshot of how the page is mapped onto the viewer: scale, resolution, pixel offset,
    ''' canvas size, vector flag and page rotation, all read by GetTransformationMatrix and the zoom
    ''' helpers.
    ''' </summary>
    Private Structure CanvasState
        Public CanvasScaleX As Single
        Public CanvasScaleY As Single
        Public CanvasResX As Single
        Public CanvasResY As Single
        Public CanvasOffsetX As Single
        Public CanvasOffsetY As Single
        Public CanvasWidth As Single
        Public CanvasHeight As Single
        Public VectorMode As Boolean
        Public CanvasRotation As RotateFlipType
    End Structure
    Private m_CanvasState As CanvasState
    ''' <summary>
    ''' Non-generic stack of saved canvas states; SaveCanvasState and RestoreCanvasState have to be
    ''' paired, since Pop on an empty Stack throws InvalidOperationException.
    ''' </summary>
    Private m_CanvasStateStack As New Stack


    Friend Sub SaveCanvasState()
        ' Pushing boxes a copy of the structure, so later SetCanvasState calls do not alter the
        ' saved entry.
        m_CanvasStateStack.Push(m_CanvasState)
    End Sub
    Friend Sub RestoreCanvasState()
        ' The boxed copy is unboxed back into the field, replacing every member set since the
        ' matching save.
        m_CanvasState = CType(m_CanvasStateStack.Pop(), CanvasState)
    End Sub

    '/////////////////VECTOR
    Private m_PhysicalResolution As Single
    ''' <summary>
    ''' Placeholder created by the Add...Interactive methods. It stays not Loaded, and MouseMove
    ''' ignores moves, until the next left mouse-down places it; ReinitGdViewerMouseState completes
    ''' it and CancelLastInteractiveAdd deletes it.
    ''' </summary>
    Private m_InteractiveAdd As Annotation
    '/////////////////RENDERING PARAM
    Private m_HQRendering As Boolean
    ''' <summary>
    ''' When True, ReinitGdViewerMouseState selects a completed interactive annotation before
    ''' raising AnnotationAddedByUser; Init and clear reset it to False.
    ''' </summary>
    Private m_SelectAnnotAfterInteractiveAdd As Boolean
    '/////////////////ANNOTATIONS PARSING MODE
    Friend Enum AnnotationParsingMode
        ParsingModeSinglePageUndefined = -1
        ParsingModeSinglePage = 0
        ParsingModeMultiplePage = 1
    End Enum
#End Region
    ''' <summary>
    ''' Last error status: SelectAnnotation records InvalidParameter and LoadFromXML records
    ''' GenericError; Init and clear reset it to OK.
    ''' </summary>
    Private m_stat As GdPictureStatus
    ''' <summary>
    ''' Rotation cursor built from embedded resource bytes; Dispose releases it.
    ''' </summary>
    Private m_CursorRotate As New Cursor(New IO.MemoryStream(My.Resources.rotate))
#End Region

#Region "Events"
#Region "GdPictureAnnotations"
    ''' <summary>
    ''' Raised once per PageAnnots entry with non-empty Contents in a multi-page packet. The stream
    ''' wraps the decoded bytes and is disposed as soon as the handler returns, so handlers have to
    ''' read it synchronously.
    ''' </summary>
    Friend Event PageAnnotsRead(ByVal PageNo As Integer, ByVal Data As IO.MemoryStream)
    ''' <summary>
    ''' Raised for both selection and deselection; handlers tell them apart through the annotation's
    ''' Selected flag.
    ''' </summary>
    Public Event AnnotationSelected(ByVal AnnotationIdx As Integer)
    ''' <summary>
    ''' Raised by ReinitGdViewerMouseState when an interactive placeholder is completed.
    ''' </summary>
    Public Event AnnotationAddedByUser(ByVal AnnotationIdx As Integer)
    ''' <summary>
    ''' Raised at the placing mouse-down, after the placeholder becomes the selected index but
    ''' before its bounds are set.
    ''' </summary>
    Public Event BeforeAnnotationAddedByUser(ByVal AnnotationIdx As Integer)
    Public Event AnnotationRotated(ByVal AnnotationIdx As Integer)
    Public Event AnnotationMoved(ByVal AnnotationIdx As Integer)
    ''' <summary>
    ''' Raised at mouse-down for each annotation under the pointer, in ascending Zorder, whether or
    ''' not editor mode is on.
    ''' </summary>
    Public Event AnnotationClicked(ByVal AnnotationIdx As Integer)
    Public Event AnnotationResized(ByVal AnnotationIdx As Integer)
    Public Event AnnotationStartEditingText(ByVal AnnotationIdx As Integer)
    Public Event AnnotationEndEditingText(ByVal AnnotationIdx As Integer)
    ''' <summary>
    ''' Not raised by silent deletions such as those made by DeleteAllAnnotation, which raises
    ''' AllAnnotationsDeleted once instead.
    ''' </summary>
    Public Event AnnotationDeleted(ByVal AnnotationIdx As Integer)
    ''' <summary>
    ''' Raised through RaisePropertyChanged with the selected index, which may be -1.
    ''' </summary>
    Public Event AnnotationModified(ByVal AnnotationIdx As Integer)
    Public Event AllAnnotationsDeleted()

#End Region
#End Region

#Region "NonEvented Properties"

#Region "GdPictureAnnotations"
    ''' <summary>
    ''' Callers can clear it after saving; inside this class it is cleared only after loading.
    ''' </summary>
    Friend Property HasEdited() As Boolean
        Get
            Return m_HasEdited
        End Get
        Set(ByVal value As Boolean)
            m_HasEdited = value
        End Set
    End Property
    ''' <summary>
    ''' Used as the divisor in GetCanvasZoomEx, GetCanvasZoomEx2 and GetCanvasResYEx while the
    ''' canvas is in vector mode.
    ''' </summary>
    Friend Property PhysicalResolution() As Single
        Get
            Return m_PhysicalResolution
        End Get
        Set(ByVal value As Single)
            m_PhysicalResolution = value
        End Set
    End Property
    Friend Property HQRendering() As Boolean
        Get
            Return m_HQRendering
        End Get
        Set(ByVal value As Boolean)
            m_HQRendering = value
        End Set
    End Property
    ''' <summary>
    ''' Clears the Selected flag of each selected annotation and raises AnnotationSelected for each
    ''' one it changed, then resets the selected index; annotations that were not selected raise
    ''' nothing.
    ''' </summary>
    Private Sub UnselectAllAnnotations()
        Dim annot As Annotation

        Dim I As Integer
        For I = 0 To Count() - 1
            annot = GetAnnotFromIdx(I)
            If Not annot Is Nothing Then
                If annot.Selected Then
                    annot.Selected_Internal = False
                    RaiseEvent AnnotationSelected(I)
                End If
            End If
        Next
        m_SelectedAnnotationIdx = -1
    End Sub
    ''' <summary>
    ''' Turning editor mode off ends any running gesture and clears the selection; turning it on
    ''' changes nothing else, and assigning the current value does nothing.
    ''' </summary>
    Friend Property EditorMode() As Boolean
        Get
            Return m_EditorMode
        End Get
        Set(ByVal value As Boolean)
            If m_EditorMode <> value Then
                m_EditorMode = value
                If Not m_EditorMode Then
                    ' Gesture completion comes first so the rotated, resized or moved events still
                    ' carry the selected index before UnselectAllAnnotations resets it to -1.
                    ReinitGdViewerMouseState()
                    UnselectAllAnnotations()
                End If
            End If
        End Set
    End Property
#End Region

#End Region

#Region "Methods"

#Region "GdPictureAnnotations"
    ''' <summary>
    ''' Grows the collection by one empty slot and returns its index; the slot stays Nothing until
    ''' the caller stores the annotation. Example: with three annotations, ReDim Preserve to upper
    ''' bound 3 gives four slots and 3 is returned. Each growth copies the array.
    ''' </summary>
    Private Function GetNewIdx() As Integer
        If m_AnnotCol Is Nothing Then
            ReDim m_AnnotCol(0)
            GetNewIdx = 0
        Else
            ReDim Preserve m_AnnotCol(m_AnnotCol.Length)
            GetNewIdx = m_AnnotCol.Length - 1
        End If
    End Function

    ''' <summary>
    ''' Counts slots, including one GetNewIdx has reserved but the caller has not yet filled.
    ''' </summary>
    Friend Function Count() As Integer
        If m_AnnotCol Is Nothing Then Return 0
        Return m_AnnotCol.Length
    End Function

    Friend Function GetSelectedAnnotationIdx() As Integer
        Return m_SelectedAnnotationIdx
    End Function
    ''' <summary>
    ''' Does nothing when the index is already the selected one. A valid index moves the Selected
    ''' flag from the old annotation to the new one; -1 unselects everything; any other value only
    ''' records InvalidParameter in m_stat.
    ''' </summary>
    Friend Function SelectAnnotation(ByVal AnnotationIdx As Integer) As GdPictureStatus

        If AnnotationIdx <> m_SelectedAnnotationIdx Then
            Dim annot As Annotation

            If AnnotationIdx >= 0 AndAlso AnnotationIdx < Count() Then
                Dim newIdx As Integer = AnnotationIdx
                Dim oldIdx As Integer = m_SelectedAnnotationIdx
                ' Both flags are updated before either event is raised, so handlers do not see a
                ' half-finished switch.
                If oldIdx <> -1 Then
                    annot = GetAnnotFromIdx(oldIdx)
                    annot.Selected_Internal = False
                End If
                annot = GetAnnotFromIdx(AnnotationIdx)
                annot.Selected_Internal = True
                If oldIdx <> -1 Then RaiseEvent AnnotationSelected(oldIdx)
                m_SelectedAnnotationIdx = newIdx
                If newIdx <> -1 Then RaiseEvent AnnotationSelected(newIdx)
            ElseIf AnnotationIdx = -1 Then
                UnselectAllAnnotations()
            Else
                m_stat = GdPictureStatus.InvalidParameter
            End If
        End If
    End Function
    ''' <summary>
    ''' Page rotation from the canvas state last stored by SetCanvasState.
    ''' </summary>
    Friend ReadOnly Property CanvasRotation() As RotateFlipType
        Get
            Return m_CanvasState.CanvasRotation
        End Get
    End Property
    Friend Property GdViewer() As GdViewer
        Get
            Return m_GdViewer
        End Get
        Set(ByVal value As GdViewer)
            m_GdViewer = value
        End Set
    End Property
    ''' <summary>
    ''' Reset used by the constructor; the canvas state keeps its default values until
    ''' SetCanvasState is called.
    ''' </summary>
    Private Sub Init(ByVal GdViewer As GdViewer, ByVal EditorMode As Boolean)
        m_GdViewer = GdViewer
        m_CurrentCursor = AnnotCursor.CursorDefault
        m_SelectedAnnotationIdx = -1
        m_RotatingAnnot = False
        m_AddingAnnotPoints = False
        m_AddingAnnotPointsClick = False
        m_MovingAnnot = False
        m_AnnotMoved = False
        m_ResizingAnnot = False
        m_AnnotEditMode = -1
        m_InteractiveAdd = Nothing
        m_UsingInteractiveTextBox = False
        m_HQRendering = True
        m_EditorMode = EditorMode
        m_PhysicalResolution = Annotations.SCREEN_RESOLUTION
        m_SelectAnnotAfterInteractiveAdd = False
        m_stat = GdPictureStatus.OK
    End Sub

#Region "Dispose"
    ' ABSTRACT IMPLEMENTATION OF THE 'IDISPOSABLE' INTERFACE
    Public Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If Not m_GdViewer Is Nothing Then
                ' The text box is taken off the viewer and the cursor handed back before the
                ' viewer reference is dropped, since both steps go through the viewer.
                ClearIteractiveTextBox()
                Me.SetNewCursor(AnnotCursor.CursorDefault)
                m_GdViewer = Nothing
            End If
            If Not m_AnnotCol Is Nothing Then
                Dim annot As Annotation
                For I As Integer = 0 To m_AnnotCol.Length - 1
                    annot = m_AnnotCol(I)
                    ' Only embedded-image annotations have their Image disposed here and in clear,
                    ' whereas DeleteAnnotation disposes any non-null Image.
                    If Not annot Is Nothing AndAlso annot.AnnotationType = Annotation.GdPictureAnnotationType.AnnotationTypeEmbeddedImage Then
                        If Not annot.Image Is Nothing Then
                            annot.Image.Dispose()
                        End If
                    End If
                Next
                m_AnnotCol = Nothing
            End If
            ' The text box and rotation cursor exist from construction, so they are released even
            ' when no viewer is attached.
            m_InteractiveTextBox.Dispose()
            m_CursorRotate.Dispose()
            disposed = True
        End If
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region



    ''' <summary>
    ''' EditorMode decides from the start whether the user can select and edit annotations.
    ''' </summary>
    Friend Sub New(ByVal GdViewer As GdViewer, ByVal EditorMode As Boolean)
        MyBase.New()
        Init(GdViewer, EditorMode)
    End Sub
    ''' <summary>
    ''' Drops every annotation, disposing embedded images, and resets gesture and selection state
    ''' without raising events. The viewer, rendering option, editor mode, physical resolution,
    ''' canvas state and HasEdited are kept.
    ''' </summary>
    Friend Sub clear()
        If Not m_AnnotCol Is Nothing Then
            For Each annot As Annotation In m_AnnotCol
                If Not annot Is Nothing AndAlso annot.AnnotationType = Annotation.GdPictureAnnotationType.AnnotationTypeEmbeddedImage AndAlso Not annot.Image Is Nothing Then annot.Image.Dispose()
            Next
        End If
        m_AnnotCol = Nothing
        m_SelectedAnnotationIdx = -1
        m_RotatingAnnot = False
        m_AddingAnnotPoints = False
        m_AddingAnnotPointsClick = False
        m_MovingAnnot = False
        m_AnnotMoved = False
        m_ResizingAnnot = False
        m_AnnotEditMode = -1
        m_InteractiveAdd = Nothing
        m_UsingInteractiveTextBox = False
        m_SelectAnnotAfterInteractiveAdd = False
        m_stat = GdPictureStatus.OK
    End Sub

    ''' <summary>
    ''' Replaces the collection with the annotations parsed from the stream. clear() runs first, so
    ''' a Nothing or unreadable stream leaves the page empty.
    ''' </summary>
    Friend Function LoadAnnotations(ByVal Xml As IO.Stream) As AnnotationParsingMode


        clear()
        LoadAnnotations = AnnotationParsingMode.ParsingModeSinglePageUndefined
        If Not Xml Is Nothing Then
            ' Seekable streams are rewound so the whole packet is parsed; non-seekable streams are
            ' read from their current position.
            If Xml.CanSeek AndAlso Xml.Position <> 0 Then Xml.Seek(0, IO.SeekOrigin.Begin)
            Using XmlTextReader As New Xml.XmlTextReader(Xml)
                ' With no resolver, external DTDs and entities referenced by the XML are not
                ' fetched.
                XmlTextReader.XmlResolver = Nothing
                LoadAnnotations = LoadFromXML(XmlTextReader)
            End Using
        End If


    End Function

    ''' <summary>
    ''' Out-of-range indexes, including -1, return Nothing instead of throwing, which lets callers
    ''' pass m_SelectedAnnotationIdx without checking it first.
    ''' </summary>
    Friend Function GetAnnotFromIdx(ByVal idx As Integer) As Annotation
        If idx >= 0 AndAlso idx < Count() Then
            Return m_AnnotCol(idx)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Applies either the high-quality or the fast preset to smoothing, interpolation, pixel offset
    ''' and text; compositing is SourceOver in both so semi-transparent annotations blend with what
    ''' lies beneath.
    ''' </summary>
    Friend Sub SetGraphConfig(ByVal g As Graphics)

        If m_HQRendering Then
            g.SmoothingMode = SmoothingMode.HighQuality
            g.InterpolationMode = InterpolationMode.HighQualityBilinear
            g.PixelOffsetMode = PixelOffsetMode.HighQuality
            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
        Else
            g.SmoothingMode = SmoothingMode.HighSpeed
            g.InterpolationMode = InterpolationMode.NearestNeighbor
            g.PixelOffsetMode = PixelOffsetMode.HighSpeed
            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.SingleBitPerPixel
        End If
        g.CompositingMode = CompositingMode.SourceOver
    End Sub
    ''' <summary>
    ''' Returns one more than the highest Zorder present, or 0 for an empty collection. Example:
    ''' Zorders 0, 5 and 2 give 6. Nothing slots are skipped, which matters because the Add methods
    ''' reserve their slot before asking for a Zorder.
    ''' </summary>
    Private Function GetNewZorder() As Integer
        Dim annot As Annotation
        For I As Integer = 1 To Count()
            annot = GetAnnotFromIdx(I - 1)
            If Not annot Is Nothing Then
                GetNewZorder = System.Math.Max(annot.Zorder + 1, GetNewZorder)
            End If
        Next
    End Function


#Region "Save"
    ''' <summary>
    ''' For a multi-page image the target page is selected first, then the packet with its NUL
    ''' terminator is stored as the XMP tag.
    ''' </summary>
    Friend Function WriteToGdPictureImage(ByVal ImageID As Integer, ByVal PageNo As Integer) As GdPictureStatus


        If Globals.GdPictureBitmapManager.IsMultiBitmap(ImageID) Then
            Globals.GdPictureBitmapManager.SelectPageInMultiBitmap(ImageID, PageNo)
        End If
        Return Globals.GdPictureBitmapManager.TagSetXMP(ImageID, Me.AsXML(True), True)

    End Function
    ''' <summary>
    ''' An empty collection writes empty metadata, which removes annotations left on the page by an
    ''' earlier save.
    ''' </summary>
    Friend Function WriteToPDF(ByVal Pdf As GdPicturePDF, ByVal PageNo As Integer) As GdPictureStatus
        Dim XMPmetadata As String
        If Count() = 0 Then
            Pdf.SelectPage(PageNo)
            Return Pdf.SetPageMetadata("")
        End If
        ' The packet is built without the NUL terminator and decoded back from UTF-8, since the
        ' metadata is passed as a string.
        XMPmetadata = System.Text.Encoding.UTF8.GetString(AsXML(False))
        Pdf.SelectPage(PageNo)
        ' Any status other than OK from SetPageMetadata is reported as GenericError.
        If Pdf.SetPageMetadata(XMPmetadata) = GdPictureStatus.OK Then
            Return GdPictureStatus.OK
        End If
        Return GdPictureStatus.GenericError
    End Function

#End Region

#Region "Add"
    ''' <summary>
    ''' Removes one annotation and closes the gap, so later annotations move down one index.
    ''' Example: with four annotations, deleting index 1 moves slots 2 and 3 to 1 and 2, shrinks the
    ''' array to three, and a selected index of 3 becomes 2. silentMode suppresses events and
    ''' repainting, but HasEdited is still set.
    ''' </summary>
    Friend Function DeleteAnnotation(ByVal AnnotationIdx As Integer, ByVal silentMode As Boolean) As GdPictureStatus
        Dim invalMode As Rectangle
        Dim annot As Annotation
        Dim I As Integer

        If AnnotationIdx >= 0 AndAlso AnnotationIdx < Count() Then
            ' A selected annotation is unselected first, so the selected index does not point at a
            ' removed slot.
            If m_SelectedAnnotationIdx = AnnotationIdx Then
                m_AnnotCol(AnnotationIdx).Selected_Internal = False
                m_SelectedAnnotationIdx = -1
                If Not silentMode Then RaiseEvent AnnotationSelected(AnnotationIdx)
            End If
            annot = GetAnnotFromIdx(AnnotationIdx)
            If Not annot Is Nothing Then
                ' An open text box editing this annotation is closed without copying its text
                ' back.
                If m_UsingInteractiveTextBox AndAlso m_InteractiveTextBoxOwner Is annot Then
                    ClearIteractiveTextBox()
                End If
                ' The pixel bounds are read before removal so the vacated area can be repainted.
                invalMode = annot.GetBBoxPix(True)
                If Not annot.Image Is Nothing Then
                    annot.Image.Dispose()
                End If
                m_AnnotCol(AnnotationIdx) = Nothing
                For I = AnnotationIdx To Count() - 2
                    m_AnnotCol(I) = m_AnnotCol(I + 1)
                Next
                ' Count() still reports the old length, so the new upper bound is one less than
                ' before; deleting the last remaining annotation leaves a zero-length array rather
                ' than Nothing.
                ReDim Preserve m_AnnotCol(Count() - 2)
                ' Keeps the selection on the same annotation after the shift.
                If m_SelectedAnnotationIdx > AnnotationIdx Then m_SelectedAnnotationIdx -= 1
                If Not silentMode Then
                    If Not m_GdViewer Is Nothing Then m_GdViewer.Invalidate(invalMode)
                End If
                m_HasEdited = True
                If Not silentMode Then RaiseEvent AnnotationDeleted(AnnotationIdx)
            End If
            Return GdPictureStatus.OK
        End If

        Return GdPictureStatus.InvalidParameter
    End Function
    ''' <summary>
    ''' Deletes index 0 repeatedly in silent mode. The loop bound is evaluated once, so it runs
    ''' Count()+1 times; the final call finds an empty collection and returns InvalidParameter
    ''' without effect. One AllAnnotationsDeleted event replaces per-annotation events, and nothing
    ''' is repainted here.
    ''' </summary>
    Friend Sub DeleteAllAnnotation()
        If Count() > 0 Then
            For I As Integer = 0 To Count()
                DeleteAnnotation(0, True)
            Next
            RaiseEvent AllAnnotationsDeleted()
        End If
    End Sub

#Region "Interactif Add"


    ''' <summary>
    ''' Steps shared by the Add...Annot methods: reserve a slot, construct with this layer as owner,
    ''' put the annotation above all existing ones, apply colours, store it. ForceRender marks it
    ''' Loaded and refreshes it; otherwise it stays unloaded and Render skips it until LoadFromXML
    ''' or a mouse-down sets Loaded. FromUser marks the page as edited.
    ''' </summary>
    Friend Function AddRectangleAnnot(ByVal ForceRender As Boolean, ByVal FromUser As Boolean, ByVal BorderColor As Color, ByVal BackColor As Color, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As AnnotationRectangle

        Dim idx As Integer = GetNewIdx()
        AddRectangleAnnot = New AnnotationRectangle(Me, Left, Top, Width, Height)
        ' The reserved slot is still Nothing here, so GetNewZorder ignores it.
        AddRectangleAnnot.Zorder = GetNewZorder()
        AddRectangleAnnot.StrokeColor = BorderColor
        AddRectangleAnnot.FillColor = BackColor
        m_AnnotCol(idx) = AddRectangleAnnot
        If ForceRender Then
            AddRectangleAnnot.Loaded = True
            AddRectangleAnnot.Refresh(False)
        End If
        If FromUser Then m_HasEdited = True
    End Function
    ''' <summary>
    ''' Takes only a fill colour; no stroke colour is applied.
    ''' </summary>
    Friend Function AddRectangleHighlighterAnnot(ByVal ForceRender As Boolean, ByVal FromUser As Boolean, ByVal BackColor As Color, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As AnnotationRectangleHighlighter

        Dim idx As Integer = GetNewIdx()
        AddRectangleHighlighterAnnot = New AnnotationRectangleHighlighter(Me, Left, Top, Width, Height)
        AddRectangleHighlighterAnnot.Zorder = GetNewZorder()
        AddRectangleHighlighterAnnot.FillColor = BackColor
        m_AnnotCol(idx) = AddRectangleHighlighterAnnot
        If ForceRender Then
            AddRectangleHighlighterAnnot.Loaded = True
            AddRectangleHighlighterAnnot.Refresh(False)
        End If
        If FromUser Then m_HasEdited = True
    End Function
    ''' <summary>
    ''' Takes only the border colour; fill and stroke switches keep their defaults unless the
    ''' interactive variant sets them.
    ''' </summary>
    Friend Function AddEllipseAnnot(ByVal ForceRender As Boolean, ByVal FromUser As Boolean, ByVal BorderColor As Color, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As AnnotationEllipse

        Dim idx As Integer = GetNewIdx()
        AddEllipseAnnot = New AnnotationEllipse(Me, Left, Top, Width, Height)
        AddEllipseAnnot.Zorder = GetNewZorder()
        AddEllipseAnnot.StrokeColor = BorderColor
        m_AnnotCol(idx) = AddEllipseAnnot
        If ForceRender Then
            AddEllipseAnnot.Loaded = True
            AddEllipseAnnot.Refresh(False)
        End If
        If FromUser Then m_HasEdited = True
    End Function
    ''' <summary>
    ''' Source and destination points define the line; the colour is applied after the annotation is
    ''' stored.
    ''' </summary>
    Friend Function AddLineAnnot(ByVal ForceRender As Boolean, ByVal FromUser As Boolean, ByVal BorderColor As Color, ByVal SrcLeft As Single, ByVal SrcTop As Single, ByVal DstLeft As Single, ByVal DstTop As Single) As AnnotationLine

        Dim idx As Integer = GetNewIdx()
        AddLineAnnot = New AnnotationLine(Me, SrcLeft, SrcTop, DstLeft, DstTop)
        AddLineAnnot.Zorder = GetNewZorder()
        m_AnnotCol(idx) = AddLineAnnot
        AddLineAnnot.StrokeColor = BorderColor
        If ForceRender Then
            AddLineAnnot.Loaded = True
            AddLineAnnot.Refresh(False)
        End If
        If FromUser Then m_HasEdited = True

    End Function

    ''' <summary>
    ''' Builds an AnnotationRuler with the given measurement unit and returns it through the
    ''' AnnotationLine-typed result.
    ''' </summary>
    Friend Function AddRulerAnnot(ByVal ForceRender As Boolean, ByVal FromUser As Boolean, ByVal BorderColor As Color, ByVal SrcLeft As Single, ByVal SrcTop As Single, ByVal DstLeft As Single, ByVal DstTop As Single, ByVal MeasurementUnit As Annotation.UnitMode) As AnnotationLine

        Dim idx As Integer = GetNewIdx()
        AddRulerAnnot = New AnnotationRuler(Me, SrcLeft, SrcTop, DstLeft, DstTop, MeasurementUnit)
        AddRulerAnnot.Zorder = GetNewZorder()
        m_AnnotCol(idx) = AddRulerAnnot
        AddRulerAnnot.StrokeColor = BorderColor
        If ForceRender Then
            AddRulerAnnot.Loaded = True
            AddRulerAnnot.Refresh(False)
        End If
        If FromUser Then m_HasEdited = True

    End Function

    Friend Function AddLineArrowAnnot(ByVal ForceRender As Boolean, ByVal FromUser As Boolean, ByVal BorderColor As Color, ByVal SrcLeft As Single, ByVal SrcTop As Single, ByVal DstLeft As Single, ByVal DstTop As Single) As AnnotationLineArrow

        Dim idx As Integer = GetNewIdx()
        AddLineArrowAnnot = New AnnotationLineArrow(Me, SrcLeft, SrcTop, DstLeft, DstTop)
        AddLineArrowAnnot.Zorder = GetNewZorder()
        m_AnnotCol(idx) = AddLineArrowAnnot
        AddLineArrowAnnot.StrokeColor = BorderColor
        If ForceRender Then
            AddLineArrowAnnot.Loaded = True
            AddLineArrowAnnot.Refresh(False)
        End If
        If FromUser Then m_HasEdited = True

    End Function

    ''' <summary>
    ''' FlattenPoints runs on the supplied points right after construction; the interactive and XML
    ''' paths pass Nothing and add points afterwards.
    ''' </summary>
    Friend Function AddFreeHandAnnot(ByVal ForceRender As Boolean, ByVal FromUser As Boolean, ByVal BorderColor As Color, ByVal Points() As PointF) As AnnotationFreeHand

        Dim idx As Integer = GetNewIdx()
        AddFreeHandAnnot = New AnnotationFreeHand(Me, Points)
        AddFreeHandAnnot.FlattenPoints()
        AddFreeHandAnnot.Zorder = GetNewZorder()
        m_AnnotCol(idx) = AddFreeHandAnnot
        AddFreeHandAnnot.StrokeColor = BorderColor
        If ForceRender Then
            AddFreeHandAnnot.Loaded = True
            AddFreeHandAnnot.Refresh(False)
        End If
        If FromUser Then m_HasEdited = True

    End Function
    ''' <summary>
    ''' Same steps as AddFreeHandAnnot for the highlighter type, which Render(ImageID) burns through
    ''' the GDI bitmap path.
    ''' </summary>
    Friend Function AddFreeHandHighlighterAnnot(ByVal ForceRender As Boolean, ByVal FromUser As Boolean, ByVal BorderColor As Color, ByVal Points() As PointF) As AnnotationFreeHandHighlighter

        Dim idx As Integer = GetNewIdx()
        AddFreeHandHighlighterAnnot = New AnnotationFreeHandHighlighter(Me, Points)
        AddFreeHandHighlighterAnnot.FlattenPoints()
        AddFreeHandHighlighterAnnot.Zorder = GetNewZorder()
        m_AnnotCol(idx) = AddFreeHandHighlighterAnnot
        AddFreeHandHighlighterAnnot.StrokeColor = BorderColor
        If ForceRender Then
            AddFreeHandHighlighterAnnot.Loaded = True
            AddFreeHandHighlighterAnnot.Refresh(False)
        End If
        If FromUser Then m_HasEdited = True

    End Function

    ''' <summary>
    ''' Polygon points are flattened on creation, like the freehand types.
    ''' </summary>
    Friend Function AddPolygonAnnot(ByVal ForceRender As Boolean, ByVal FromUser As Boolean, ByVal BorderColor As Color, ByVal BackColor As Color, ByVal Points() As PointF) As AnnotationPolygon

        Dim idx As Integer = GetNewIdx()
        AddPolygonAnnot = New AnnotationPolygon(Me, Points)
        AddPolygonAnnot.FlattenPoints()
        AddPolygonAnnot.Zorder = GetNewZorder()
        m_AnnotCol(idx) = AddPolygonAnnot
        AddPolygonAnnot.StrokeColor = BorderColor
        AddPolygonAnnot.FillColor = BackColor
        If ForceRender Then
            AddPolygonAnnot.Loaded = True
            AddPolygonAnnot.Refresh(False)
        End If
        If FromUser Then m_HasEdited = True

    End Function

    ''' <summary>
    ''' Unlike AddPolygonAnnot, this path does not call FlattenPoints on the supplied points.
    ''' </summary>
    Friend Function AddFreeHandPolygonAnnot(ByVal ForceRender As Boolean, ByVal FromUser As Boolean, ByVal BorderColor As Color, ByVal BackColor As Color, ByVal Points() As PointF) As AnnotationFreehandPolygon

        Dim idx As Integer = GetNewIdx()
        AddFreeHandPolygonAnnot = New AnnotationFreehandPolygon(Me, Points)
        AddFreeHandPolygonAnnot.Zorder = GetNewZorder()
        m_AnnotCol(idx) = AddFreeHandPolygonAnnot
        AddFreeHandPolygonAnnot.StrokeColor = BorderColor
        AddFreeHandPolygonAnnot.FillColor = BackColor
        If ForceRender Then
            AddFreeHandPolygonAnnot.Loaded = True
            AddFreeHandPolygonAnnot.Refresh(False)
        End If
        If FromUser Then m_HasEdited = True

    End Function
    ''' <summary>
    ''' Open polyline; its points are flattened on creation.
    ''' </summary>
    Friend Function AddConnectedLinesAnnot(ByVal ForceRender As Boolean, ByVal FromUser As Boolean, ByVal BorderColor As Color, ByVal Points() As PointF) As AnnotationConnectedLines

        Dim idx As Integer = GetNewIdx()
        AddConnectedLinesAnnot = New AnnotationConnectedLines(Me, Points)
        AddConnectedLinesAnnot.FlattenPoints()
        AddConnectedLinesAnnot.Zorder = GetNewZorder()
        m_AnnotCol(idx) = AddConnectedLinesAnnot
        AddConnectedLinesAnnot.StrokeColor = BorderColor
        If ForceRender Then
            AddConnectedLinesAnnot.Loaded = True
            AddConnectedLinesAnnot.Refresh(False)
        End If
        If FromUser Then m_HasEdited = True

    End Function
    ''' <summary>
    ''' BorderColor sets both the stroke and the text colour.
    ''' </summary>
    Friend Function AddRubberStampAnnot(ByVal ForceRender As Boolean, ByVal FromUser As Boolean, ByVal BorderColor As Color, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single, ByVal Text As String) As AnnotationRubberStamp

        Dim idx As Integer = GetNewIdx()
        AddRubberStampAnnot = New AnnotationRubberStamp(Me, Left, Top, Width, Height)
        AddRubberStampAnnot.Text = Text
        AddRubberStampAnnot.Zorder = GetNewZorder()
        AddRubberStampAnnot.StrokeColor = BorderColor
        AddRubberStampAnnot.ForeColor = BorderColor
        m_AnnotCol(idx) = AddRubberStampAnnot
        If ForceRender Then
            AddRubberStampAnnot.Loaded = True
            AddRubberStampAnnot.Refresh(False)
        End If
        If FromUser Then m_HasEdited = True

    End Function

    ''' <summary>
    ''' Takes text and link target only; no colours are applied, and TryGetLinkUri later decides
    ''' whether a click opens the link.
    ''' </summary>
    Friend Function AddLinkAnnot(ByVal ForceRender As Boolean, ByVal FromUser As Boolean, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single, ByVal Text As String, ByVal Link As String) As AnnotationLink

        Dim idx As Integer = GetNewIdx()
        AddLinkAnnot = New AnnotationLink(Me, Left, Top, Width, Height)
        AddLinkAnnot.Text = Text
        AddLinkAnnot.Zorder = GetNewZorder()
        AddLinkAnnot.Link = Link
        m_AnnotCol(idx) = AddLinkAnnot
        If ForceRender Then
            AddLinkAnnot.Loaded = True
            AddLinkAnnot.Refresh(False)
        End If
        If FromUser Then m_HasEdited = True

    End Function

    ''' <summary>
    ''' Text annotations take no colours here; the interactive variant sets them.
    ''' </summary>
    Friend Function AddTextAnnot(ByVal ForceRender As Boolean, ByVal FromUser As Boolean, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single, ByVal Text As String) As AnnotationText

        Dim idx As Integer = GetNewIdx()
        AddTextAnnot = New AnnotationText(Me, Left, Top, Width, Height)
        AddTextAnnot.Text = Text
        AddTextAnnot.Zorder = GetNewZorder()
        m_AnnotCol(idx) = AddTextAnnot
        If ForceRender Then
            AddTextAnnot.Loaded = True
            AddTextAnnot.Refresh(False)
        End If
        If FromUser Then m_HasEdited = True

    End Function
    ''' <summary>
    ''' Same steps as AddTextAnnot for the sticky-note type.
    ''' </summary>
    Friend Function AddStickyNoteAnnot(ByVal ForceRender As Boolean, ByVal FromUser As Boolean, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single, ByVal Text As String) As AnnotationStickyNote

        Dim idx As Integer = GetNewIdx()
        AddStickyNoteAnnot = New AnnotationStickyNote(Me, Left, Top, Width, Height)
        AddStickyNoteAnnot.Text = Text
        AddStickyNoteAnnot.Zorder = GetNewZorder()
        m_AnnotCol(idx) = AddStickyNoteAnnot
        If ForceRender Then
            AddStickyNoteAnnot.Loaded = True
            AddStickyNoteAnnot.Refresh(False)
        End If
        If FromUser Then m_HasEdited = True

    End Function

    ''' <summary>
    ''' The bitmap is assigned to the annotation's Image; DeleteAnnotation, clear and Dispose later
    ''' call Dispose on that Image.
    ''' </summary>
    Friend Function AddEmbeddedImageAnnot(ByVal ForceRender As Boolean, ByVal FromUser As Boolean, ByVal image As Bitmap, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As AnnotationEmbeddedImage

        Dim idx As Integer = GetNewIdx()
        AddEmbeddedImageAnnot = New AnnotationEmbeddedImage(Me, Left, Top, Width, Height)
        AddEmbeddedImageAnnot.Zorder = GetNewZorder()
        AddEmbeddedImageAnnot.Image = image
        m_AnnotCol(idx) = AddEmbeddedImageAnnot
        If ForceRender Then
            AddEmbeddedImageAnnot.Loaded = True
            AddEmbeddedImageAnnot.Refresh(False)
        End If
        If FromUser Then m_HasEdited = True
    End Function


#Region "Interactive Add Annot"
    ''' <summary>
    ''' Steps shared by the ...Interactive methods: drop any unfinished placeholder and the
    ''' selection, end running gestures, create a zero-size unloaded placeholder with transparent
    ''' colours, apply the style arguments, show the cross cursor and return the new index. The next
    ''' left mouse-down places the shape and the mouse-up completes it.
    ''' </summary>
    Friend Function AddLineAnnotInteractive(ByVal BorderColor As Color, ByVal BorderWidth As Single, ByVal StartCap As LineCap, ByVal EndCap As LineCap, ByVal Opacity As Single) As Integer
        BeforeAddInteractiveAnnot()
        ReinitGdViewerMouseState()
        ' FromUser is False, so creating the placeholder does not set HasEdited.
        m_InteractiveAdd = AddLineAnnot(False, False, Color.Transparent, 0, 0, 0, 0)
        m_InteractiveAdd.StrokeColor = BorderColor
        m_InteractiveAdd.BorderWidth = BorderWidth
        m_InteractiveAdd.StartCap = StartCap
        m_InteractiveAdd.EndCap = EndCap
        m_InteractiveAdd.Opacity = Opacity
        SetNewCursor(AnnotCursor.CursorCross)
        Return GetAnnotationIdx(m_InteractiveAdd)
    End Function
    ''' <summary>
    ''' The measurement unit is fixed at creation; width and opacity follow.
    ''' </summary>
    Friend Function AddRulerAnnotInteractive(ByVal BorderColor As Color, ByVal BorderWidth As Single, ByVal Opacity As Single, ByVal MeasurementUnit As Annotation.UnitMode) As Integer
        BeforeAddInteractiveAnnot()
        ReinitGdViewerMouseState()
        m_InteractiveAdd = AddRulerAnnot(False, False, Color.Transparent, 0, 0, 0, 0, MeasurementUnit)
        m_InteractiveAdd.StrokeColor = BorderColor
        m_InteractiveAdd.BorderWidth = BorderWidth
        m_InteractiveAdd.Opacity = Opacity
        SetNewCursor(AnnotCursor.CursorCross)
        Return GetAnnotationIdx(m_InteractiveAdd)
    End Function
    ''' <summary>
    ''' Arrow head size and fill are set along with the stroke.
    ''' </summary>
    Friend Function AddLineArrowAnnotInteractive(ByVal BorderColor As Color, ByVal BorderWidth As Single, ByVal ArrowWidth As Single, ByVal ArrowHeight As Single, ByVal ArrowFilled As Boolean, ByVal Opacity As Single) As Integer
        BeforeAddInteractiveAnnot()
        ReinitGdViewerMouseState()
        m_InteractiveAdd = AddLineArrowAnnot(False, False, Color.Transparent, 0, 0, 0, 0)
        m_InteractiveAdd.StrokeColor = BorderColor
        m_InteractiveAdd.BorderWidth = BorderWidth
        m_InteractiveAdd.ArrowFilled = ArrowFilled
        m_InteractiveAdd.ArrowWidth = ArrowWidth
        m_InteractiveAdd.ArrowHeight = ArrowHeight
        m_InteractiveAdd.Opacity = Opacity
        SetNewCursor(AnnotCursor.CursorCross)
        Return GetAnnotationIdx(m_InteractiveAdd)
    End Function
    Friend Function AddFreeHandAnnotInteractive(ByVal BorderColor As Color, ByVal BorderWidth As Single, ByVal StartCap As LineCap, ByVal EndCap As LineCap, ByVal Opacity As Single) As Integer
        BeforeAddInteractiveAnnot()
        ReinitGdViewerMouseState()
        ' No points yet: MouseDown adds the first, and MouseMove appends one per move while
        ' m_AddingAnnotPoints is set.
        m_InteractiveAdd = AddFreeHandAnnot(False, False, Color.Transparent, Nothing)
        m_InteractiveAdd.StrokeColor = BorderColor
        m_InteractiveAdd.BorderWidth = BorderWidth
        m_InteractiveAdd.StartCap = StartCap
        m_InteractiveAdd.EndCap = EndCap
        m_InteractiveAdd.Opacity = Opacity
        SetNewCursor(AnnotCursor.CursorCross)
        Return GetAnnotationIdx(m_InteractiveAdd)
    End Function
    Friend Function AddFreeHandHighlighterAnnotInteractive(ByVal BorderColor As Color, ByVal BorderWidth As Single) As Integer
        BeforeAddInteractiveAnnot()
        ReinitGdViewerMouseState()
        ' Highlighters take no opacity or line caps here.
        m_InteractiveAdd = AddFreeHandHighlighterAnnot(False, False, Color.Transparent, Nothing)
        m_InteractiveAdd.StrokeColor = BorderColor
        m_InteractiveAdd.BorderWidth = BorderWidth
        SetNewCursor(AnnotCursor.CursorCross)
        Return GetAnnotationIdx(m_InteractiveAdd)
    End Function

    Friend Function AddPolygonAnnotInteractive(ByVal BorderColor As Color, ByVal BorderWidth As Single, ByVal BackColor As Color, ByVal Opacity As Single) As Integer
        BeforeAddInteractiveAnnot()
        ReinitGdViewerMouseState()
        ' Vertices are added one per click while MouseMove drags the last one.
        m_InteractiveAdd = AddPolygonAnnot(False, False, Color.Transparent, Color.Transparent, Nothing)
        m_InteractiveAdd.FillColor = BackColor
        m_InteractiveAdd.StrokeColor = BorderColor
        m_InteractiveAdd.BorderWidth = BorderWidth
        m_InteractiveAdd.Opacity = Opacity
        SetNewCursor(AnnotCursor.CursorCross)
        Return GetAnnotationIdx(m_InteractiveAdd)
    End Function

    Friend Function AddFreeHandPolygonAnnotInteractive(ByVal BorderColor As Color, ByVal BorderWidth As Single, ByVal BackColor As Color, ByVal Opacity As Single) As Integer
        BeforeAddInteractiveAnnot()
        ReinitGdViewerMouseState()
        ' Drawn by a freehand drag like AddFreeHandAnnotInteractive, and FlattenPoints runs when
        ' the drag ends.
        m_InteractiveAdd = AddFreeHandPolygonAnnot(False, False, Color.Transparent, Color.Transparent, Nothing)
        m_InteractiveAdd.FillColor = BackColor
        m_InteractiveAdd.StrokeColor = BorderColor
        m_InteractiveAdd.BorderWidth = BorderWidth
        m_InteractiveAdd.Opacity = Opacity
        SetNewCursor(AnnotCursor.CursorCross)
        Return GetAnnotationIdx(m_InteractiveAdd)
    End Function

    Friend Function AddConnectedLinesAnnotInteractive(ByVal BorderColor As Color, ByVal BorderWidth As Single, ByVal Opacity As Single) As Integer
        BeforeAddInteractiveAnnot()
        ReinitGdViewerMouseState()
        ' Vertices are added one per click and the shape ends on double-click.
        m_InteractiveAdd = AddConnectedLinesAnnot(False, False, Color.Transparent, Nothing)
        m_InteractiveAdd.StrokeColor = BorderColor
        m_InteractiveAdd.BorderWidth = BorderWidth
        m_InteractiveAdd.Opacity = Opacity
        SetNewCursor(AnnotCursor.CursorCross)
        Return GetAnnotationIdx(m_InteractiveAdd)
    End Function

    Friend Function AddRectangleAnnotInteractive(ByVal Fill As Boolean, ByVal Stroke As Boolean, ByVal BackColor As Color, ByVal BorderColor As Color, ByVal BorderWidth As Single, ByVal Opacity As Single) As Integer
        BeforeAddInteractiveAnnot()
        ReinitGdViewerMouseState()
        ' Fill and Stroke switch the interior and outline on or off independently of their
        ' colours.
        m_InteractiveAdd = AddRectangleAnnot(False, False, Color.Transparent, Color.Transparent, 0, 0, 0, 0)
        m_InteractiveAdd.Fill = Fill
        m_InteractiveAdd.Stroke = Stroke
        m_InteractiveAdd.FillColor = BackColor
        m_InteractiveAdd.StrokeColor = BorderColor
        m_InteractiveAdd.BorderWidth = BorderWidth
        m_InteractiveAdd.Opacity = Opacity
        SetNewCursor(AnnotCursor.CursorCross)
        Return GetAnnotationIdx(m_InteractiveAdd)
    End Function

    Friend Function AddRectangleHighlighterAnnotInteractive(ByVal BackColor As Color) As Integer
        BeforeAddInteractiveAnnot()
        ReinitGdViewerMouseState()
        ' Only the fill colour is applied.
        m_InteractiveAdd = AddRectangleHighlighterAnnot(False, False, Color.Transparent, 0, 0, 0, 0)
        m_InteractiveAdd.FillColor = BackColor
        SetNewCursor(AnnotCursor.CursorCross)
        Return GetAnnotationIdx(m_InteractiveAdd)
    End Function

    Friend Function AddEllipseAnnotInteractive(ByVal Fill As Boolean, ByVal Stroke As Boolean, ByVal BackColor As Color, ByVal BorderColor As Color, ByVal BorderWidth As Single, ByVal Opacity As Single) As Integer
        BeforeAddInteractiveAnnot()
        ReinitGdViewerMouseState()
        ' Created with a transparent border; the arguments then set fill, stroke, colours, width
        ' and opacity.
        m_InteractiveAdd = AddEllipseAnnot(False, False, Color.Transparent, 0, 0, 0, 0)
        m_InteractiveAdd.Fill = Fill
        m_InteractiveAdd.Stroke = Stroke
        m_InteractiveAdd.FillColor = BackColor
        m_InteractiveAdd.StrokeColor = BorderColor
        m_InteractiveAdd.BorderWidth = BorderWidth
        m_InteractiveAdd.Opacity = Opacity
        SetNewCursor(AnnotCursor.CursorCross)
        Return GetAnnotationIdx(m_InteractiveAdd)
    End Function
    Friend Function AddEmbeddedImageAnnotInteractive(ByVal Image As Bitmap, ByVal Stroke As Boolean, ByVal BorderColor As Color, ByVal BorderWidth As Single, ByVal Opacity As Single) As Integer
        BeforeAddInteractiveAnnot()
        ReinitGdViewerMouseState()
        ' The bitmap becomes the annotation's image at once; its on-page size comes from the drag.
        m_InteractiveAdd = AddEmbeddedImageAnnot(False, False, Image, 0, 0, 0, 0)
        m_InteractiveAdd.Stroke = Stroke
        m_InteractiveAdd.StrokeColor = BorderColor
        m_InteractiveAdd.BorderWidth = BorderWidth
        m_InteractiveAdd.Opacity = Opacity
        SetNewCursor(AnnotCursor.CursorCross)
        Return GetAnnotationIdx(m_InteractiveAdd)
    End Function

    ''' <summary>
    ''' Text, font, colours and rotation are set after creation; the corner radius factor is 0.25,
    ''' against 0 for text and sticky notes.
    ''' </summary>
    Friend Function AddRubberStampAnnotInteractive(ByVal Text As String, ByVal ForeColor As Color, ByVal FontName As String, ByVal FontStyle As FontStyle, ByVal BorderColor As Color, ByVal BorderWidth As Single, ByVal Opacity As Single, ByVal Rotation As Single) As Integer
        BeforeAddInteractiveAnnot()
        ReinitGdViewerMouseState()
        m_InteractiveAdd = AddRubberStampAnnot(False, False, Color.Transparent, 0, 0, 0, 0, "")
        m_InteractiveAdd.Text = Text
        m_InteractiveAdd.StrokeColor = BorderColor
        m_InteractiveAdd.ForeColor = ForeColor
        m_InteractiveAdd.BorderWidth = BorderWidth
        m_InteractiveAdd.Opacity = Opacity
        m_InteractiveAdd.Rotation = Rotation
        m_InteractiveAdd.FontName = FontName
        m_InteractiveAdd.FontStyle = FontStyle
        m_InteractiveAdd.RadiusFactor = 0.25
        SetNewCursor(AnnotCursor.CursorCross)
        Return GetAnnotationIdx(m_InteractiveAdd)
    End Function

    ''' <summary>
    ''' Font size is taken for text and sticky notes only; rubber stamps and links get no size here.
    ''' </summary>
    Friend Function AddTextAnnotationInteractive(ByVal Text As String, ByVal ForeColor As Color, ByVal FontName As String, ByVal FontStyle As FontStyle, ByVal FontSize As Single, ByVal BorderColor As Color, ByVal BackColor As Color, ByVal Fill As Boolean, ByVal Opacity As Single, ByVal Rotation As Single) As Integer
        BeforeAddInteractiveAnnot()
        ReinitGdViewerMouseState()
        m_InteractiveAdd = AddTextAnnot(False, False, 0, 0, 0, 0, "")
        m_InteractiveAdd.Text = Text
        m_InteractiveAdd.Fill = Fill
        m_InteractiveAdd.FillColor = BackColor
        m_InteractiveAdd.StrokeColor = BorderColor
        m_InteractiveAdd.FontSize = FontSize
        m_InteractiveAdd.ForeColor = ForeColor
        m_InteractiveAdd.Opacity = Opacity
        m_InteractiveAdd.Rotation = Rotation
        m_InteractiveAdd.FontName = FontName
        m_InteractiveAdd.FontStyle = FontStyle
        m_InteractiveAdd.RadiusFactor = 0
        SetNewCursor(AnnotCursor.CursorCross)
        Return GetAnnotationIdx(m_InteractiveAdd)
    End Function

    ''' <summary>
    ''' HoverForeColor and HoverFontStyle apply while MouseMove marks the link as hovered outside
    ''' editor mode.
    ''' </summary>
    Friend Function AddLinkAnnotationInteractive(ByVal Text As String, ByVal Link As String, ByVal ForeColor As Color, ByVal HoverForeColor As Color, ByVal FontName As String, ByVal FontStyle As FontStyle, ByVal HoverFontStyle As FontStyle, ByVal Opacity As Single, ByVal Rotation As Single) As Integer
        BeforeAddInteractiveAnnot()
        ReinitGdViewerMouseState()
        m_InteractiveAdd = AddLinkAnnot(False, False, 0, 0, 0, 0, "", "")
        m_InteractiveAdd.Text = Text
        m_InteractiveAdd.ForeColor = ForeColor
        m_InteractiveAdd.HoverForeColor = HoverForeColor
        m_InteractiveAdd.Opacity = Opacity
        m_InteractiveAdd.Rotation = Rotation
        m_InteractiveAdd.FontName = FontName
        m_InteractiveAdd.FontStyle = FontStyle
        m_InteractiveAdd.HoverFontStyle = HoverFontStyle
        m_InteractiveAdd.Link = Link
        SetNewCursor(AnnotCursor.CursorCross)
        Return GetAnnotationIdx(m_InteractiveAdd)
    End Function

    ''' <summary>
    ''' Sticky notes take no border or fill colours.
    ''' </summary>
    Friend Function AddStickyNoteAnnotationInteractive(ByVal Text As String, ByVal ForeColor As Color, ByVal FontName As String, ByVal FontStyle As FontStyle, ByVal FontSize As Single, ByVal Opacity As Single, ByVal Rotation As Single) As Integer
        BeforeAddInteractiveAnnot()
        ReinitGdViewerMouseState()
        m_InteractiveAdd = AddStickyNoteAnnot(False, False, 0, 0, 0, 0, "")
        m_InteractiveAdd.Text = Text
        m_InteractiveAdd.FontSize = FontSize
        m_InteractiveAdd.ForeColor = ForeColor
        m_InteractiveAdd.Opacity = Opacity
        m_InteractiveAdd.Rotation = Rotation
        m_InteractiveAdd.FontName = FontName
        m_InteractiveAdd.FontStyle = FontStyle
        m_InteractiveAdd.RadiusFactor = 0
        SetNewCursor(AnnotCursor.CursorCross)
        Return GetAnnotationIdx(m_InteractiveAdd)
    End Function
#End Region
#End Region
#End Region
#End Region
#End Region

#Region "XML"
    ''' <summary>
    ''' Streams the XML once, with flags tracking whether the reader is inside x:xmpmeta, rdf:RDF,
    ''' rdf:Description and one of the two containers, plus the scheme version read from
    ''' xmp:CreatorTool. The first element met inside a container, once the version is known, starts
    ''' an inner loop that consumes the rest of the document. Any exception ends parsing with
    ''' GenericError in m_stat and keeps what was parsed so far.
    ''' </summary>
    Private Function LoadFromXML(ByVal XmlTextReader As Xml.XmlTextReader) As AnnotationParsingMode
        Dim isXmpMeta, isRdf, isDescription As Boolean
        Dim isAnnotation As Boolean
        Dim isPageAnnots As Boolean
        Dim isAnnotations As Boolean
        Dim isAnnotationPageArray As Boolean
        Dim pageNo As Integer
        Dim version As Annotations.AnnotScheme
        Dim annot As Annotation
        Dim ret As AnnotationParsingMode = AnnotationParsingMode.ParsingModeSinglePageUndefined

        isXmpMeta = False
        isRdf = False
        isDescription = False
        isAnnotations = False
        isAnnotationPageArray = False
        isAnnotation = False
        isPageAnnots = False
        pageNo = 0
        ' The version stays undefined until xmp:CreatorTool is read. AsXML writes that element in
        ' the first rdf:Description, before the Annotations element, so packets it produces set
        ' the version in time.
        version = Annotations.AnnotScheme.AnnotSchemeUndefined
        Try
            While XmlTextReader.Read()
                Dim Name As String
                Dim Value As String
                Select Case XmlTextReader.NodeType
                    Case Xml.XmlNodeType.Element
                        ' Names are compared with their prefixes exactly as written, so a packet
                        ' using other prefixes is not recognised.
                        If XmlTextReader.Name.ToString() = "x:xmpmeta" Then
                            isXmpMeta = True
                        ElseIf XmlTextReader.Name.ToString() = "rdf:RDF" Then
                            isRdf = True
                        ElseIf XmlTextReader.Name.ToString() = "rdf:Description" Then
                            isDescription = True
                        ElseIf XmlTextReader.Name.ToString() = "Annotations" Then
                            isAnnotations = True
                            ' The mode is recorded even if the container holds no annotations.
                            ret = AnnotationParsingMode.ParsingModeSinglePage
                        ElseIf XmlTextReader.Name.ToString() = "AnnotationPageArray" Then
                            isAnnotationPageArray = True
                            ret = AnnotationParsingMode.ParsingModeMultiplePage
                        ElseIf isXmpMeta AndAlso isRdf AndAlso isDescription AndAlso isAnnotationPageArray AndAlso version >= Annotations.AnnotScheme.AnnotScheme1_03 Then

                            'V1.03
                            Do
                                ' The name is captured before Read, because after Read the reader
                                ' sits on the text node, whose Name is empty.
                                Name = XmlTextReader.Name.ToString()
                                Select Case XmlTextReader.NodeType
                                    Case Xml.XmlNodeType.Element
                                        ' For a simple element this Read moves onto its text,
                                        ' whose Value is the element content.
                                        If XmlTextReader.Read() Then
                                            If Name = "PageAnnots" Then
                                                isPageAnnots = True
                                            ElseIf isPageAnnots Then
                                                Value = XmlTextReader.Value
                                                Select Case Name
                                                    Case "PageNo"
                                                        ' Parsed with the current culture; a malformed
                                                        ' number throws and ends parsing through the outer
                                                        ' Catch.
                                                        pageNo = Integer.Parse(Value)
                                                    Case "Contents"
                                                        ' Empty contents raise no event; the decoded bytes
                                                        ' are wrapped in a stream that is disposed after the
                                                        ' event.
                                                        If Not XmlTextReader.Value = "" Then
                                                            Dim bdata() As Byte = Convert.FromBase64String(XmlTextReader.Value)
                                                            If Not bdata Is Nothing Then
                                                                Using memStream As New IO.MemoryStream(bdata)
                                                                    RaiseEvent PageAnnotsRead(pageNo, memStream)
                                                                End Using
                                                            End If
                                                        End If
                                                End Select
                                            End If
                                        End If
                                    Case Xml.XmlNodeType.EndElement
                                        ' Resets the page number so an entry without PageNo
                                        ' reports 0.
                                        If Name = "PageAnnots" Then
                                            isPageAnnots = False
                                            pageNo = 0
                                        End If
                                End Select
                            Loop While XmlTextReader.Read()
                        ElseIf isXmpMeta AndAlso isRdf AndAlso isDescription AndAlso isAnnotations AndAlso version <> Annotations.AnnotScheme.AnnotSchemeUndefined Then
                            Do
                                Name = XmlTextReader.Name.ToString()
                                Select Case XmlTextReader.NodeType
                                    Case Xml.XmlNodeType.Element
                                        If XmlTextReader.Read() Then
                                            ' Marks the start of one annotation; its properties
                                            ' follow as child elements.
                                            If Name = "Annotation" Then
                                                isAnnotation = True
                                            ElseIf isAnnotation Then
                                                Value = XmlTextReader.Value
                                                Select Case Name
                                                    'First name/value pair is the type
                                                    Case "Type"
                                                        ' A Type is honoured only while no annotation is
                                                        ' pending. Each case builds the annotation with
                                                        ' default values through the matching Add method,
                                                        ' unloaded and without setting HasEdited. An unknown
                                                        ' type leaves annot at Nothing, and the next
                                                        ' property assignment then throws a
                                                        ' NullReferenceException caught by the outer Catch.
                                                        If annot Is Nothing Then
                                                            Select Case Value
                                                                Case "AnnotationTypeRubberStamp"
                                                                    annot = AddRubberStampAnnot(False, False, Color.Black, 0, 0, 0, 0, "")
                                                                Case "AnnotationTypeText"
                                                                    annot = AddTextAnnot(False, False, 0, 0, 0, 0, "")
                                                                Case "AnnotationTypeLink"
                                                                    annot = AddLinkAnnot(False, False, 0, 0, 0, 0, "", "")
                                                                Case "AnnotationTypeStickyNote"
                                                                    annot = AddStickyNoteAnnot(False, False, 0, 0, 0, 0, "")
                                                                Case "AnnotationTypeRectangle"
                                                                    annot = AddRectangleAnnot(False, False, Color.Black, Color.Black, 0, 0, 0, 0)
                                                                Case "AnnotationTypeRectangleHighlighter"
                                                                    annot = AddRectangleHighlighterAnnot(False, False, Color.Black, 0, 0, 0, 0)
                                                                Case "AnnotationTypeLine"
                                                                    annot = AddLineAnnot(False, False, Color.Black, 0, 0, 0, 0)
                                                                Case "AnnotationTypeRuler"
                                                                    annot = AddRulerAnnot(False, False, Color.Black, 0, 0, 0, 0, Annotation.UnitMode.Pixel)
                                                                Case "AnnotationTypeLineArrow"
                                                                    annot = AddLineArrowAnnot(False, False, Color.Black, 0, 0, 0, 0)
                                                                Case "AnnotationTypeEllipse"
                                                                    annot = AddEllipseAnnot(False, False, Color.Black, 0, 0, 0, 0)
                                                                Case "AnnotationTypeEmbeddedImage"
                                                                    annot = AddEmbeddedImageAnnot(False, False, Nothing, 0, 0, 0, 0)
                                                                Case "AnnotationTypeFreeHand"
                                                                    annot = AddFreeHandAnnot(False, False, Color.Black, Nothing)
                                                                    ' The point list is marked as flattened; the Point
                                                                    ' elements that follow are appended with AddPoint.
                                                                    annot.PointsFlattened = True
                                                                Case "AnnotationTypeFreeHandHighlighter"
                                                                    annot = AddFreeHandHighlighterAnnot(False, False, Color.Black, Nothing)
                                                                    annot.PointsFlattened = True
                                                                Case "AnnotationTypePolygon"
                                                                    annot = AddPolygonAnnot(False, False, Color.Black, Color.Black, Nothing)
                                                                    annot.PointsFlattened = True
                                                                Case "AnnotationTypeFreeHandPolygon"
                                                                    annot = AddFreeHandPolygonAnnot(False, False, Color.Black, Color.Black, Nothing)
                                                                    annot.PointsFlattened = True
                                                                Case "AnnotationTypeConnectedLines"
                                                                    annot = AddConnectedLinesAnnot(False, False, Color.Black, Nothing)
                                                                    annot.PointsFlattened = True
                                                            End Select
                                                        End If
                                                    Case Else
                                                        Select Case Name
                                                            Case "Left"
                                                                ' Commas become dots and the text is parsed with
                                                                ' invariant rules, so "12,5" and "12.5" both give
                                                                ' 12.5 whatever the current culture.
                                                                annot.Left = Single.Parse(Value.Replace(",", "."), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture.NumberFormat)
                                                            Case "Top"
                                                                annot.Top = Single.Parse(Value.Replace(",", "."), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture.NumberFormat)
                                                            Case "Width"
                                                                annot.Width = Single.Parse(Value.Replace(",", "."), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture.NumberFormat)
                                                            Case "Height"
                                                                annot.Height = Single.Parse(Value.Replace(",", "."), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture.NumberFormat)
                                                            Case "Rotation"
                                                                annot.Rotation = Single.Parse(Value.Replace(",", "."), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture.NumberFormat)
                                                            Case "Opacity"
                                                                annot.Opacity = Single.Parse(Value.Replace(",", "."), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture.NumberFormat)
                                                            Case "StrokeColor"
                                                                ' Colours are stored as signed 32-bit ARGB integers;
                                                                ' for example -16777216 is opaque black.
                                                                annot.StrokeColor = Color.FromArgb(CInt(Value))
                                                            Case "FillColor"
                                                                annot.FillColor = Color.FromArgb(CInt(Value))
                                                            Case "BorderWidth"
                                                                annot.BorderWidth = Single.Parse(Value.Replace(",", "."), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture.NumberFormat)
                                                            Case "RadiusFactor"
                                                                annot.RadiusFactor = Single.Parse(Value.Replace(",", "."), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture.NumberFormat)
                                                            Case "Author"
                                                                annot.Author = Value
                                                            Case "Subject"
                                                                annot.Subject = Value
                                                            Case "CreationTime"
                                                                ' TryParse uses the current culture; on failure it
                                                                ' writes Date.MinValue into the target.
                                                                Date.TryParse(Value, annot.CreationTime)
                                                            Case "ModificationTime"
                                                                Date.TryParse(Value, annot.ModificationTime)
                                                            Case "CanMove"
                                                                ' Boolean.Parse accepts "True" or "False" in any
                                                                ' letter case; anything else throws and ends
                                                                ' parsing.
                                                                annot.CanMove = Boolean.Parse(Value)
                                                            Case "CanResize"
                                                                annot.CanResize = Boolean.Parse(Value)
                                                            Case "CanRotate"
                                                                annot.CanRotate = Boolean.Parse(Value)
                                                            Case "CanSelect"
                                                                annot.CanSelect = Boolean.Parse(Value)
                                                            Case "Printable"
                                                                annot.Printable = Boolean.Parse(Value)
                                                            Case "PreventBurning"
                                                                annot.PreventBurning = Boolean.Parse(Value)
                                                            Case "Visible"
                                                                annot.Visible = Boolean.Parse(Value)
                                                            Case "Fill"
                                                                annot.Fill = Boolean.Parse(Value)
                                                            Case "Stroke"
                                                                annot.Stroke = Boolean.Parse(Value)
                                                            Case "DashStyle"
                                                                ' [Enum].Parse takes member names, case-sensitively,
                                                                ' such as "Dash" for DashStyle; the returned Object
                                                                ' is converted on assignment.
                                                                annot.DashStyle = [Enum].Parse(GetType(Drawing2D.DashStyle), Value)
                                                            Case "DashCap"
                                                                annot.DashCap = [Enum].Parse(GetType(Drawing2D.DashCap), Value)
                                                            Case "StartCap"
                                                                annot.StartCap = [Enum].Parse(GetType(Drawing2D.LineCap), Value)
                                                            Case "EndCap"
                                                                annot.EndCap = [Enum].Parse(GetType(Drawing2D.LineCap), Value)
                                                            Case "LineJoin"
                                                                annot.LineJoin = [Enum].Parse(GetType(Drawing2D.LineJoin), Value)
                                                            Case "Zorder"
                                                                ' Loaded Zorders replace the ones assigned at
                                                                ' creation, so saved stacking order survives a round
                                                                ' trip.
                                                                annot.Zorder = CInt(Value)
                                                            Case "Tag"
                                                                annot.Tag = Value
                                                            Case "CanvasRotation"
                                                                annot.CanvasRotation = CInt(Value)
                                                            Case "Image"
                                                                ' The Base64 text is decoded and loaded through
                                                                ' Image.FromStream into a Bitmap assigned to the
                                                                ' annotation.
                                                                Dim bdata() As Byte = Convert.FromBase64String(Value)
                                                                Using memStream As New IO.MemoryStream(bdata)
                                                                    Using bmp As Bitmap = CType(Image.FromStream(memStream), Bitmap)
                                                                        annot.Image = bmp
                                                                    End Using
                                                                End Using
                                                            Case "Orientation"
                                                                annot.Orientation = CInt(Value)
                                                            Case "FlipX"
                                                                annot.FlipX = Boolean.Parse(Value)
                                                            Case "FlipY"
                                                                annot.FlipY = Boolean.Parse(Value)
                                                            Case "Text"
                                                                annot.Text = Value
                                                            Case "FontName"
                                                                annot.FontName = Value
                                                            Case "ForeColor"
                                                                annot.ForeColor = Color.FromArgb(CInt(Value))
                                                            Case "HoverForeColor"
                                                                annot.HoverForeColor = Color.FromArgb(CInt(Value))
                                                            Case "FontStyle"
                                                                annot.FontStyle = [Enum].Parse(GetType(System.Drawing.FontStyle), Value)
                                                            Case "HoverFontStyle"
                                                                annot.HoverFontStyle = [Enum].Parse(GetType(System.Drawing.FontStyle), Value)
                                                            Case "FontSize"
                                                                annot.FontSize = Single.Parse(Value.Replace(",", "."), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture.NumberFormat)
                                                            Case "Point"
                                                                Dim ptRes As String
                                                                Dim sX, sY As String
                                                                Dim pt As PointF
                                                                ptRes = Value
                                                                ' Parses a point written in PointF.ToString form.
                                                                ' Example "{X=1.5, Y=2}": IndexOf("X=") is 1, so Mid
                                                                ' from 4 gives "1.5, Y=2}", cut at ", " to "1.5";
                                                                ' IndexOf("Y=") is 8, Mid from 11 gives "2}", cut at
                                                                ' "}" to "2". A decimal comma as in "{X=1,5, Y=2}"
                                                                ' still yields 1.5, because the cut looks for comma
                                                                ' plus space.
                                                                sX = Mid(ptRes, ptRes.IndexOf("X=") + 3)
                                                                sX = Mid(sX, 1, sX.IndexOf(", ")).Replace(",", ".")
                                                                sY = Mid(ptRes, ptRes.IndexOf("Y=") + 3)
                                                                sY = Mid(sY, 1, sY.IndexOf("}")).Replace(",", ".")
                                                                pt = New PointF()
                                                                pt.X = Single.Parse(sX, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture.NumberFormat)
                                                                pt.Y = Single.Parse(sY, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture.NumberFormat)
                                                                ' Points are appended in document order.
                                                                annot.AddPoint(pt)
                                                            Case "ArrowWidth"
                                                                annot.ArrowWidth = Single.Parse(Value.Replace(",", "."), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture.NumberFormat)
                                                            Case "ArrowHeight"
                                                                annot.ArrowHeight = Single.Parse(Value.Replace(",", "."), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture.NumberFormat)
                                                            Case "ArrowFilled"
                                                                annot.ArrowFilled = Boolean.Parse(Value)
                                                            Case "Link"
                                                                annot.Link = Value
                                                            Case "MeasurementUnit"
                                                                annot.MeasurementUnit = [Enum].Parse(GetType(Annotation.UnitMode), Value)
                                                        End Select
                                                End Select
                                            End If
                                        End If
                                    ' Closing an Annotation marks it Loaded, recomputes its
                                    ' bounding box and path from the loaded values, and clears
                                    ' annot so the next Type creates a new one.
                                    Case Xml.XmlNodeType.EndElement
                                        If Name = "Annotation" Then
                                            isAnnotation = False
                                            If Not annot Is Nothing Then
                                                annot.Loaded = True
                                                annot.UpdateBBox()
                                                annot.UpdateBoundingPath()
                                                annot = Nothing
                                            End If
                                        End If
                                End Select
                            Loop While XmlTextReader.Read()
                        ElseIf XmlTextReader.Name.ToString() = "xmp:CreatorTool" Then
                            ' The version is taken only from a CreatorTool inside the three XMP
                            ' containers; unrecognised text leaves the version as it was.
                            If isXmpMeta AndAlso isRdf AndAlso isDescription AndAlso XmlTextReader.Read() Then
                                Value = XmlTextReader.Value
                                Select Case Value
                                    Case "GdPicture Annotations Plug-in 1.0"
                                        version = Annotations.AnnotScheme.AnnotScheme1_0
                                    Case "GdPicture Annotations Plug-in 1.01"
                                        version = Annotations.AnnotScheme.AnnotScheme1_01
                                    Case "GdPicture Annotations Plug-in 1.02"
                                        version = Annotations.AnnotScheme.AnnotScheme1_02
                                    Case "GdPicture Annotations Plug-in 1.03"
                                        version = Annotations.AnnotScheme.AnnotScheme1_03
                                End Select
                            End If
                        End If
                    Case Xml.XmlNodeType.EndElement
                        ' Leaving a container clears its flag, so a second rdf:Description, as in
                        ' AsXML's output, sets isDescription again when it opens.
                        If XmlTextReader.Name.ToString() = "x:xmpmeta" Then
                            isXmpMeta = False
                        End If
                        If XmlTextReader.Name.ToString() = "rdf:RDF" Then
                            isRdf = False
                        End If
                        If XmlTextReader.Name.ToString() = "rdf:Description" Then
                            isDescription = False
                        End If
                        If XmlTextReader.Name.ToString() = "Annotations" Then
                            isAnnotations = False
                        End If
                        If XmlTextReader.Name.ToString() = "AnnotationPageArray" Then
                            isAnnotationPageArray = False
                        End If

                End Select
            End While
        Catch ex As Exception
            ' An annotation whose closing tag was not reached stays in the collection unloaded, so
            ' Render skips it.
            m_stat = GdPictureStatus.GenericError
        End Try
        ' Runs after success or failure, so a fresh load counts as unedited.
        m_HasEdited = False

        Return ret

    End Function
#Region "As XML"
    ''' <summary>
    ''' Builds the whole XMP packet as text and returns it as UTF-8 bytes. A pending text edit is
    ''' committed first so its text is included. AddTermination appends a NUL character after the
    ''' closing packet instruction.
    ''' </summary>
    Friend Function AsXML(ByVal AddTermination As Boolean) As Byte()

        ' Committing also removes the text box from the viewer and raises
        ' AnnotationEndEditingText.
        SaveInteractiveTextBoxState()
        Dim xmlStr As String
        Dim annotStr As String
        Dim Now As Date
        Dim strNow As String
        ' The begin attribute carries the U+FEFF byte-order-mark character; [VERSION], the date
        ' and [ANNOTATIONS] are placeholders filled below.
        xmlStr = "<?xpacket begin='" & ChrW(&HFEFF) & "' id='W5M0MpCehiHzreSzNTczkc9d'?>" & vbNewLine & _
        "<x:xmpmeta xmlns:x=""adobe:ns:meta/"">" & vbNewLine & _
        "   <rdf:RDF xmlns:rdf=""http://www.w3.org/1999/02/22-rdf-syntax-ns#"">" & vbNewLine & _
        "      <rdf:Description rdf:about="""" xmlns:xmp=""http://ns.adobe.com/xap/1.0/"">" & vbNewLine & _
        "         <xmp:CreatorTool>GdPicture Annotations Plug-in [VERSION]</xmp:CreatorTool>" & vbNewLine & _
        "         <xmp:CreateDate><![CDATA[AAAA-MM-DDTHH:MM:SS]]></xmp:CreateDate>" & vbNewLine & _
        "      </rdf:Description>" & vbNewLine & _
        "      <rdf:Description rdf:about=""GdPicture Annotations"" xmlns:xmp=""http://ns.adobe.com/xap/4.0/"">" & vbNewLine & _
        "         <Annotations>" & vbNewLine & _
        "            [ANNOTATIONS]" & _
        "         </Annotations>" & vbNewLine & _
        "      </rdf:Description>" & vbNewLine & _
        "   </rdf:RDF>" & vbNewLine & _
        "</x:xmpmeta>" & vbNewLine & _
        "<?xpacket end='r'?>"
        If AddTermination Then
            ' Added before the replacements, so it ends up as a single 0 byte at the end of the
            ' UTF-8 output.
            xmlStr &= vbNullChar
        End If

        annotStr = ""
        Now = DateAndTime.Now
        ' Local time without an offset.
        strNow = Format(Now, "yyyy-MM-ddTHH:mm:ss")
        ' Written as 1.03, the scheme LoadFromXML checks before taking the multi-page branch.
        xmlStr = Replace(xmlStr, "[VERSION]", "1.03")
        ' The search text includes the inner bracket of the CDATA opening and the first bracket of
        ' its closing; the replacement puts both back, so the output is a CDATA section holding
        ' just the timestamp.
        xmlStr = Replace(xmlStr, "[AAAA-MM-DDTHH:MM:SS]", "[" & strNow & "]")
        ' Each annotation's ToXML text is concatenated in index order.
        For I As Integer = 1 To Count()
            Dim annot As Annotation = GetAnnotFromIdx(I - 1)
            If Not annot Is Nothing Then annotStr &= annot.ToXML()
        Next
        ' The placeholder is matched with its twelve leading spaces, so the annotation XML
        ' replaces the indentation too; with no annotations the Annotations element holds only a
        ' line break and spaces.
        xmlStr = Replace(xmlStr, "            [ANNOTATIONS]", annotStr)
        AsXML = System.Text.Encoding.UTF8.GetBytes(xmlStr)
    End Function

#End Region
#End Region

#Region "Nonevented Methods"
    ''' <summary>
    ''' Builds the matrix from annotation units to viewer pixels: each axis is scaled by resolution
    ''' times zoom and shifted by the canvas offset, then rotated about the origin by the page
    ''' rotation plus AddRotation and translated back onto the canvas. Example: CanvasResX 96 and
    ''' CanvasScaleX 0.5 map one unit to 48 pixels. Invert gives the pixel-to-annotation matrix. The
    ''' caller owns and disposes the returned Matrix.
    ''' </summary>
    Friend Function GetTransformationMatrix(ByVal Invert As Boolean, ByVal AddRotation As Integer) As Drawing2D.Matrix

        Dim matrixRotation As Integer

        GetTransformationMatrix = New Drawing2D.Matrix(m_CanvasState.CanvasResX * m_CanvasState.CanvasScaleX, 0, 0, m_CanvasState.CanvasResY * m_CanvasState.CanvasScaleY, m_CanvasState.CanvasOffsetX, m_CanvasState.CanvasOffsetY)
        matrixRotation = 0
        Select Case m_CanvasState.CanvasRotation
            ' Rotate90FlipX counts as 90; values not listed leave the rotation at 0.
            Case RotateFlipType.Rotate90FlipNone, RotateFlipType.Rotate90FlipX
                matrixRotation = 90
            Case RotateFlipType.Rotate180FlipNone
                matrixRotation = 180
            Case RotateFlipType.Rotate270FlipNone
                matrixRotation = 270
        End Select
        matrixRotation += AddRotation
        ' A single wrap keeps sums below 720 in range. Example: page 270 plus annotation 180 is
        ' 450, wrapped to 90. Sums that are not 90, 180 or 270 after wrapping leave the matrix
        ' unrotated.
        If matrixRotation >= 360 Then matrixRotation -= 360
        Select Case matrixRotation
            Case 90
                ' After the turn about the origin, the appended translation by the canvas size
                ' moves the rotated page back onto the canvas.
                GetTransformationMatrix = Annotations.RotateMatrixAt(True, GetTransformationMatrix, 90, 0, 0)
                GetTransformationMatrix.Translate(m_CanvasState.CanvasWidth, 0, MatrixOrder.Append)
            Case 180
                GetTransformationMatrix = Annotations.RotateMatrixAt(True, GetTransformationMatrix, 180, 0, 0)
                GetTransformationMatrix.Translate(m_CanvasState.CanvasWidth, m_CanvasState.CanvasHeight, MatrixOrder.Append)
            Case 270
                GetTransformationMatrix = Annotations.RotateMatrixAt(True, GetTransformationMatrix, 270, 0, 0)
                GetTransformationMatrix.Translate(0, m_CanvasState.CanvasHeight, MatrixOrder.Append)
        End Select
        ' Inverting after rotation gives the reverse of the full mapping, which the mouse handlers
        ' use to turn pointer pixels into annotation coordinates.
        If Invert Then
            GetTransformationMatrix = Annotations.InvertMatrix(GetTransformationMatrix)
        End If
    End Function
    ''' <summary>
    ''' In vector mode the zoom is canvas resolution over physical resolution, for example 192 / 96
    ''' = 2; otherwise the horizontal scale is returned directly.
    ''' </summary>
    Friend Function GetCanvasZoomEx() As Single
        If m_CanvasState.VectorMode Then
            Return m_CanvasState.CanvasResX / m_PhysicalResolution
        Else
            Return m_CanvasState.CanvasScaleX
        End If

    End Function
    ''' <summary>
    ''' Raster zoom here also folds in the vertical resolution against SCREEN_RESOLUTION, so ScaleX
    ''' 1.5 with CanvasResY equal to SCREEN_RESOLUTION gives 1.5; DisplayTextEditBox uses it to size
    ''' the editing font.
    ''' </summary>
    Friend Function GetCanvasZoomEx2() As Single
        If m_CanvasState.VectorMode Then
            Return m_CanvasState.CanvasResX / m_PhysicalResolution
        Else
            Return m_CanvasState.CanvasScaleX * m_CanvasState.CanvasResY / Annotations.SCREEN_RESOLUTION
        End If
    End Function

    Friend Function GetCanvasScaleX() As Single
        Return m_CanvasState.CanvasScaleX
    End Function
    Friend Function GetCanvasScaleY() As Single
        Return m_CanvasState.CanvasScaleY
    End Function
    Friend Function GetCanvasResX() As Single
        Return m_CanvasState.CanvasResX
    End Function
    ''' <summary>
    ''' Maps the origin and (Dist, Dist) through the full matrix and returns the difference in Y, so
    ''' the offset cancels. Example without rotation, CanvasResY 96 and CanvasScaleY 0.5: Dist 10
    ''' gives 480.
    ''' </summary>
    Friend Function ScaleDist(ByVal Dist As Single) As Single

        Dim p() As PointF = Nothing
        Using M As Drawing2D.Matrix = Me.GetTransformationMatrix(False, 0)
            p = New PointF() {New PointF(0, 0), New PointF(Dist, Dist)}
            M.TransformPoints(p)
        End Using

        Return p(1).Y - p(0).Y
    End Function
    Friend Function GetCanvasResY() As Single
        Return m_CanvasState.CanvasResY
    End Function
    ''' <summary>
    ''' In vector mode the result is CanvasResY / (CanvasResX / PhysicalResolution) *
    ''' PhysicalResolution / 72; with equal X and Y resolutions the canvas resolution cancels, so a
    ''' physical resolution of 96 gives 96 * 96 / 72 = 128. Raster mode returns the resolution
    ''' unchanged.
    ''' </summary>
    Friend Function GetCanvasResYEx() As Single
        If m_CanvasState.VectorMode Then
            Return m_CanvasState.CanvasResY / GetCanvasZoomEx() * (m_PhysicalResolution / 72)
        End If
        Return m_CanvasState.CanvasResY
    End Function
    ''' <summary>
    ''' Pixels per unit: raster mode multiplies resolution by zoom, while vector mode returns the
    ''' resolution unscaled.
    ''' </summary>
    Friend Function GetCanvasResYEx2() As Single
        If m_CanvasState.VectorMode Then
            Return m_CanvasState.CanvasResY
        End If
        Return m_CanvasState.CanvasResY * m_CanvasState.CanvasScaleY
    End Function
    Friend Function GetCanvasResXEx2() As Single
        If m_CanvasState.VectorMode Then
            Return m_CanvasState.CanvasResX
        End If
        Return m_CanvasState.CanvasResX * m_CanvasState.CanvasScaleX
    End Function
    ''' <summary>
    ''' Stores every canvas value in one step; the matrix and zoom helpers use whatever was stored
    ''' last, so this needs to follow any change of zoom, scroll position, page size or rotation.
    ''' </summary>
    Friend Sub SetCanvasState(ByVal CanvasScaleX As Single, ByVal CanvasScaleY As Single, ByVal CanvasResX As Single, ByVal CanvasResY As Single, ByVal CanvasOffsetX As Single, ByVal CanvasOffsetY As Single, ByVal CanvasWidth As Single, ByVal CanvasHeight As Single, ByVal VectorMode As Boolean, ByVal CanvasRotation As RotateFlipType)
        m_CanvasState.CanvasHeight = CanvasHeight
        m_CanvasState.CanvasOffsetX = CanvasOffsetX
        m_CanvasState.CanvasOffsetY = CanvasOffsetY
        m_CanvasState.CanvasResX = CanvasResX
        m_CanvasState.CanvasResY = CanvasResY
        m_CanvasState.CanvasRotation = CanvasRotation
        m_CanvasState.CanvasWidth = CanvasWidth
        m_CanvasState.CanvasScaleX = CanvasScaleX
        m_CanvasState.CanvasScaleY = CanvasScaleY
        m_CanvasState.VectorMode = VectorMode
    End Sub

    ''' <summary>
    ''' Copies the annotations into a new array sorted by ascending Zorder, so drawing in array
    ''' order puts the highest Zorder on top. Array.Sort is not stable, so equal Zorders may come
    ''' out in any order. Returns Nothing for a Nothing collection; callers check Count() first.
    ''' </summary>
    Private Function GetSortedAnnotByZorder() As Annotation()
        Dim list() As Annotation

        If Not m_AnnotCol Is Nothing Then
            ReDim list(m_AnnotCol.Length - 1)
            For I As Integer = 0 To Count() - 1
                list(I) = GetAnnotFromIdx(I)
            Next
            Dim comp As AnnotZorderComparer = New AnnotZorderComparer()
            Array.Sort(list, comp)
            Return list
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Linear search by reference identity; returns -1 when the annotation is not in the
    ''' collection.
    ''' </summary>
    Friend Function GetAnnotationIdx(ByVal Annot As Annotation) As Integer

        GetAnnotationIdx = -1
        For I As Integer = 0 To Count() - 1
            If GetAnnotFromIdx(I) Is Annot Then
                GetAnnotationIdx = I
                Exit Function
            End If
        Next
    End Function
    ''' <summary>
    ''' Draws loaded annotations from lowest to highest Zorder; ForPrint additionally skips
    ''' annotations that are not Printable.
    ''' </summary>
    Friend Sub Render(ByVal g As Graphics, ByVal ForPrint As Boolean, ByVal interactiveMode As Boolean)
        If Count() > 0 Then
            Dim annotList() As Annotation = GetSortedAnnotByZorder()
            For I As Integer = 0 To Count() - 1
                If annotList(I).Loaded Then
                    If ForPrint Then
                        If annotList(I).Printable Then
                            annotList(I).Render(g, interactiveMode)
                        End If
                    Else
                        annotList(I).Render(g, interactiveMode)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Draws straight into the bitmap behind ImageID. With ForBurning, annotations marked
    ''' PreventBurning are left out. Highlighters go through a GDI bitmap copy that is written back,
    ''' the others through one Graphics on the bitmap. A non-colour Intent then converts the whole
    ''' image to 1 bpp or 8 bpp grey.
    ''' </summary>
    Friend Sub Render(ByVal ImageID As Integer, ByVal ForBurning As Boolean, ByVal Intent As GdPictureOutputIntent, ByVal interactiveMode As Boolean)
        If Count() > 0 Then
            Dim bmp As Bitmap = Globals.GdPictureBitmapManager.GetGdiplusBitmap(ImageID)
            Dim g As Graphics = Graphics.FromImage(bmp)
            Dim annotList() As Annotation = GetSortedAnnotByZorder()
            Dim idx As Integer
            For idx = 0 To Count() - 1
                If annotList(idx).Loaded AndAlso (Not ForBurning OrElse Not annotList(idx).PreventBurning) Then
                    With annotList(idx)
                        Select Case .AnnotationType
                            Case Annotation.GdPictureAnnotationType.AnnotationTypeFreeHandHighlighter, Annotation.GdPictureAnnotationType.AnnotationTypeRectangleHighlighter
                                ' The Graphics is released before the bitmap is copied, so drawing
                                ' from lower annotations is in the copy.
                                g.Dispose()
                                ' Transparent pixels get Color.Transparent as background in the
                                ' GDI copy.
                                Dim hBitmap As IntPtr = bmp.GetHbitmap(Color.Transparent)
                                ' A zero handle skips drawing this annotation, though a new
                                ' Graphics is still created below.
                                If hBitmap <> Nothing Then
                                    'PreFilling and rendering
                                    Dim hdc As IntPtr = modGdi32.CreateCompatibleDC(Nothing)
                                    modGdi32.SelectObject(hdc, hBitmap)
                                    g = Graphics.FromHdc(hdc)
                                    .Render(g, interactiveMode)
                                    g.Dispose()
                                    ' The DC is deleted after the Graphics using it has been
                                    ' released.
                                    modGdi32.DeleteDC(hdc)
                                    Using imaging As New GdPictureImaging()
                                        ' Copies the drawn pixels back into the image buffer using
                                        ' its width, height, bit depth and stride, then frees the
                                        ' GDI bitmap.
                                        FiltersLibImports.modFiltersDll.GDPICTUREFILTERS_HBitmapBitsToImg(hBitmap, imaging.GetBits(ImageID), imaging.GetWidth(ImageID), imaging.GetHeight(ImageID), imaging.GetBitDepth(ImageID), imaging.GetStride(ImageID))
                                        imaging.ReleaseHBitmap(hBitmap)
                                    End Using
                                End If
                                ' A fresh Graphics lets the remaining annotations keep drawing
                                ' into the updated bitmap.
                                g = Graphics.FromImage(bmp)
                            Case Else
                                .Render(g, interactiveMode)
                        End Select
                    End With
                End If
            Next idx
            g.Dispose()
            ' The conversion follows all drawing, so burned annotations are converted along with
            ' the page.
            If Intent <> GdPictureOutputIntent.IntentColor Then
                Using imaging As New GdPictureImaging()
                    Select Case Intent
                        Case GdPictureOutputIntent.IntentBlackWhite
                            imaging.ConvertTo1BppAT(ImageID)
                        Case GdPictureOutputIntent.IntentGrayscale
                            imaging.ConvertTo8BppGrayScaleAdv(ImageID)
                    End Select
                End Using
            End If
        End If
    End Sub
    ''' <summary>
    ''' CursorSizeWE is set to 6 explicitly, leaving 5 unused; the values are only compared with
    ''' each other.
    ''' </summary>
    Private Enum AnnotCursor
        CursorDefault
        CursorRotate
        CursorSizeAll
        CursorSizeNWSE
        CursorSizeNESW
        CursorSizeWE = 6
        CursorSizeNS
        CursorCross
        CursorOverLink
    End Enum
    ''' <summary>
    ''' Does nothing without a viewer. When the requested cursor differs from the current one, it
    ''' assigns the matching system or rotation cursor, skipping the assignment if the viewer
    ''' already shows it. Switching to default calls SetMousePointerNoAction(True), then clears
    ''' HasCustomCursor and calls SetMousePointerNoAction(False). The requested value is recorded
    ''' either way.
    ''' </summary>
    Private Sub SetNewCursor(ByVal NewCursor As AnnotCursor)
        If Not m_GdViewer Is Nothing Then
            If m_CurrentCursor <> NewCursor Then
                Select Case NewCursor
                    Case AnnotCursor.CursorRotate
                        If Not m_GdViewer.Cursor Is m_CursorRotate Then
                            m_GdViewer.Cursor = m_CursorRotate
                        End If
                    Case AnnotCursor.CursorSizeAll
                        If Not m_GdViewer.Cursor Is Cursors.SizeAll Then
                            m_GdViewer.Cursor = Cursors.SizeAll
                        End If
                    Case AnnotCursor.CursorDefault
                        m_GdViewer.SetMousePointerNoAction(True)
                    Case AnnotCursor.CursorSizeNESW
                        If Not m_GdViewer.Cursor Is Cursors.SizeNESW Then
                            m_GdViewer.Cursor = Cursors.SizeNESW
                        End If
                    Case AnnotCursor.CursorSizeNS
                        If Not m_GdViewer.Cursor Is Cursors.SizeNS Then
                            m_GdViewer.Cursor = Cursors.SizeNS
                        End If
                    Case AnnotCursor.CursorSizeNWSE
                        If Not m_GdViewer.Cursor Is Cursors.SizeNWSE Then
                            m_GdViewer.Cursor = Cursors.SizeNWSE
                        End If
                    Case AnnotCursor.CursorSizeWE
                        If Not m_GdViewer.Cursor Is Cursors.SizeWE Then
                            m_GdViewer.Cursor = Cursors.SizeWE
                        End If
                    Case AnnotCursor.CursorCross
                        If Not m_GdViewer.Cursor Is Cursors.Cross Then
                            m_GdViewer.Cursor = Cursors.Cross
                        End If
                    Case AnnotCursor.CursorOverLink
                        If Not m_GdViewer.Cursor Is Cursors.Hand Then
                            m_GdViewer.Cursor = Cursors.Hand
                        End If
                End Select
            End If
            If NewCursor = AnnotCursor.CursorDefault AndAlso m_CurrentCursor <> NewCursor Then
                m_GdViewer.HasCustomCursor = False
                m_GdViewer.SetMousePointerNoAction(False)
            End If
            m_CurrentCursor = NewCursor
        End If
    End Sub
    ''' <summary>
    ''' Maps a handle direction in degrees to one of four resize cursors, using 45-degree sectors
    ''' centred on multiples of 45; opposite directions share a cursor. Example: 100 falls in (67.5,
    ''' 112.5] and gives the horizontal cursor. Negative angles match no sector and give the default
    ''' cursor.
    ''' </summary>
    Private Function GetCursorByAngle(ByVal angle As Single) As AnnotCursor
        GetCursorByAngle = AnnotCursor.CursorDefault
        ' AndAlso binds tighter than Or, so this reads as above 337.5, or from 0 to 22.5
        ' inclusive; a value above 337.5, even beyond 360, gives the vertical cursor.
        If angle > 337.5 Or angle >= 0 AndAlso angle <= 22.5 Then
            GetCursorByAngle = AnnotCursor.CursorSizeNS

        ElseIf angle > 22.5 AndAlso angle <= 67.5 Then
            GetCursorByAngle = AnnotCursor.CursorSizeNESW

        ElseIf angle > 67.5 AndAlso angle <= 112.5 Then
            GetCursorByAngle = AnnotCursor.CursorSizeWE

        ElseIf angle > 112.5 AndAlso angle <= 157.5 Then
            GetCursorByAngle = AnnotCursor.CursorSizeNWSE

        ElseIf angle > 157.5 AndAlso angle <= 202.5 Then
            GetCursorByAngle = AnnotCursor.CursorSizeNS


        ElseIf angle > 202.5 AndAlso angle <= 247.5 Then
            GetCursorByAngle = AnnotCursor.CursorSizeNESW

        ElseIf angle > 247.5 AndAlso angle <= 292.5 Then
            GetCursorByAngle = AnnotCursor.CursorSizeWE

        ElseIf angle > 292.5 AndAlso angle <= 337.5 Then
            GetCursorByAngle = AnnotCursor.CursorSizeNWSE

        End If
    End Function
    ''' <summary>
    ''' Closing the document drops the text box without copying its text back.
    ''' </summary>
    Private Sub GdViewer_DocumentClosed() Handles m_GdViewer.DocumentClosed
        ClearIteractiveTextBox()
    End Sub
    ''' <summary>
    ''' While a placeholder is not yet placed, moves are ignored. Otherwise the first active gesture
    ''' is served and the handler returns; with no gesture, the pointer is hit-tested to pick a
    ''' cursor and set m_OverHitPoint, or, outside editor mode, to update link hover.
    ''' </summary>
    Private Sub GdViewer_MouseMove(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles m_GdViewer.MouseMove
        If Not m_InteractiveAdd Is Nothing AndAlso Not m_InteractiveAdd.Loaded Then Exit Sub
#Region "GdpictureAnnotations"

        ' Rubber band for click-by-click shapes: the last vertex, added twice at the press,
        ' follows the pointer.
        If m_AddingAnnotPointsClick Then
            Dim annot As Annotation
            Dim pt As PointF
            annot = GetAnnotFromIdx(m_SelectedAnnotationIdx)
            If Not annot Is Nothing Then

                ' The inverse canvas matrix is adjusted by RotateMatrixAt with the annotation's
                ' rotation around its Left and Top, bringing the pointer into the frame the
                ' annotation's points use.
                Using M As Matrix = GetTransformationMatrix(True, annot.CanvasRotation)
                    Annotations.RotateMatrixAt(False, M, annot.Rotation, annot.Left, annot.Top)
                    pt = Annotations.TranslatePoint(M, New PointF(eventArgs.X, eventArgs.Y))
                    annot.UpdateLastPoint(pt)
                End Using
            Else
                ' The selected annotation is gone, so the gesture is dropped.
                m_AddingAnnotPointsClick = False
            End If
            Exit Sub
        End If

        ' Freehand drag: each move appends the mapped pointer position.
        If m_AddingAnnotPoints Then
            Dim annot As Annotation
            annot = GetAnnotFromIdx(m_SelectedAnnotationIdx)
            If Not annot Is Nothing Then
                Dim M As Matrix = GetTransformationMatrix(True, annot.CanvasRotation)
                Try
                    Annotations.RotateMatrixAt(False, M, annot.Rotation, annot.Left, annot.Top)
                    Dim pt As PointF = Annotations.TranslatePoint(M, New PointF(eventArgs.X, eventArgs.Y))
                    annot.AddPoint(pt)
                Finally
                    If Not M Is Nothing Then M.Dispose()
                End Try
            Else
                m_AddingAnnotPoints = False
            End If
            Exit Sub
        End If


        ' Rotation follows horizontal pointer travel relative to the rotation handle's on-screen
        ' position, one degree per pixel: with the handle at x = 200 and the pointer at 230, the
        ' rotation becomes the starting value plus 30.
        If m_RotatingAnnot Then
            Dim annot As Annotation
            Dim angle As Integer
            Dim pt As PointF
            annot = GetAnnotFromIdx(m_SelectedAnnotationIdx)
            If Not annot Is Nothing Then
                Dim M As Matrix = GetTransformationMatrix(False, annot.CanvasRotation)
                Try
                    pt = Annotations.TranslatePoint(M, annot.m_EditPoints(8))
                    angle = eventArgs.X - CInt(pt.X)
                    annot.Rotation = m_InitialRotation + angle
                Finally
                    If Not M Is Nothing Then M.Dispose()
                End Try
            Else
                m_RotatingAnnot = False
            End If
            Exit Sub
        End If

        ' Move drag in annotation coordinates, without the annotation's own rotation. Example:
        ' reference (2.0, 3.0) and pointer now at (2.5, 3.0) call Move(0.5, 0) and make (2.5, 3.0)
        ' the new reference.
        If m_MovingAnnot Then
            Dim annot As Annotation
            Dim pt As PointF
            Dim DX, DY As Single
            annot = GetAnnotFromIdx(m_SelectedAnnotationIdx)
            If Not annot Is Nothing Then
                Dim M As Matrix = GetTransformationMatrix(True, annot.CanvasRotation)
                Try
                    pt = Annotations.TranslatePoint(M, New PointF(eventArgs.X, eventArgs.Y))
                    DX = pt.X - m_InitialLeft
                    DY = pt.Y - m_InitialTop
                    ' Zero deltas skip the move, so a press without travel is not counted as
                    ' moved.
                    If (DX <> 0 Or DY <> 0) Then
                        m_InitialLeft = pt.X
                        m_InitialTop = pt.Y
                        m_AnnotMoved = True
                        annot.Move(DX, DY)
                    End If
                Finally
                    If Not M Is Nothing Then M.Dispose()
                End Try
            Else
                m_AnnotMoved = False
                m_MovingAnnot = False
            End If
            Exit Sub
        End If

        ' Resize drag. The pointer is mapped into the annotation's unrotated frame and projected
        ' onto the line from the handle's reference position towards the handle facing it; the
        ' signed length of that projection grows or shrinks the bounds. Dragging past the facing
        ' handle flips the annotation and moves the drag to another handle.
        If m_ResizingAnnot Then
            Dim annot As Annotation
            Dim cursorChanged As Boolean
            Dim flipX, flipY As Boolean
            annot = GetAnnotFromIdx(m_SelectedAnnotationIdx)
            If Not annot Is Nothing Then
                cursorChanged = False
                flipY = False
                flipX = False
                Dim M As Matrix = GetTransformationMatrix(True, annot.CanvasRotation)
                Try
                    Annotations.RotateMatrixAt(False, M, annot.Rotation, annot.Left, annot.Top)
                    Dim pt As PointF = Annotations.TranslatePoint(M, New PointF(eventArgs.X, eventArgs.Y))
                    Dim DY, DX As Double

                    Dim A As Single
                    Dim B As Single
                    Dim PA, PB As Single
                    Dim pt0 As PointF, pt1 As PointF, pt2 As PointF, pt3 As PointF
                    Dim ptMirror As PointF
                    Dim valid As Boolean
                    Dim IsVerticalEdge As Boolean

                    ' True for handles 0, 2, 4 and 6, which the Select below treats as two-axis
                    ' handles; handles 1, 3, 5 and 7 change one dimension.
                    IsVerticalEdge = (m_AnnotEditMode = 0 Or m_AnnotEditMode = 2 Or m_AnnotEditMode = 4 Or m_AnnotEditMode = 6)
                    DY = 0 : DX = 0
                    If Not IsVerticalEdge Then
                        'Translate according to the vertical edge
                        pt1 = annot.GetEditPointMirror(m_AnnotEditMode)
                        ' Single-axis case: the line runs from the reference point to the mirror
                        ' handle. Where GetLineEquation reports valid, the code treats it as the
                        ' vertical line x = B and projects to (B, pt.Y); where the perpendicular
                        ' reports valid, it projects to (pt.X, pt1.Y); otherwise it intersects the
                        ' line with the perpendicular through the pointer.
                        Annotations.GetLineEquation(New PointF(m_InitialLeft, m_InitialTop), pt1, A, B, valid)
                        If Not valid Then
                            Annotations.GetPerpendicularLineEquation(pt, A, B, PA, PB, valid)
                            If Not valid Then
                                pt2 = Annotations.GetIntersection(A, B, PA, PB)
                            Else
                                pt2.X = pt.X
                                pt2.Y = pt1.Y
                            End If
                        Else
                            pt2.X = B
                            pt2.Y = pt.Y
                        End If
                        ' DY is the distance travelled along the line; DY1, DY2 and DY3 below
                        ' compare the projection, the reference and the mirror handle to give it a
                        ' sign.
                        DY = Math.Sqrt(Math.Pow(pt2.Y - m_InitialTop, 2) + Math.Pow(pt2.X - m_InitialLeft, 2))
                        Dim DY1, DY2, DY3 As Double

                        DY1 = Math.Sqrt(Math.Pow(pt2.Y - pt1.Y, 2) + Math.Pow(pt2.X - pt1.X, 2))
                        DY2 = Math.Sqrt(Math.Pow(pt2.Y - m_InitialTop, 2) + Math.Pow(pt2.X - m_InitialLeft, 2))
                        DY3 = Math.Sqrt(Math.Pow(m_InitialTop - pt1.Y, 2) + Math.Pow(m_InitialLeft - pt1.X, 2))


                        ' pt3 is the projection reflected through the mirror handle. Example with
                        ' the reference at 0 and the mirror at 10: projection 8 gives pt3 = 12,
                        ' DZ1 = 12 > DY2 = 8, and DY1 = 2 < DY3 = 10 makes DY = -8, a shrink.
                        ' Projection 15 gives pt3 = 5, DZ1 = 5 <= 15, so DY = -10 and the shape
                        ' flips. Projection -3 gives DY = +3, a growth.
                        pt3.X = pt1.X - (pt2.X - pt1.X)
                        pt3.Y = pt1.Y - (pt2.Y - pt1.Y)

                        Dim DZ1 As Double
                        DZ1 = Math.Sqrt(Math.Pow(m_InitialTop - pt3.Y, 2) + Math.Pow(m_InitialLeft - pt3.X, 2))
                        If DZ1 <= DY2 Then
                            DY = -DY3
                            cursorChanged = True
                        Else
                            If DY1 < DY3 Then
                                DY = -DY
                            End If
                        End If
                    Else
                        ' Corner case: the two adjacent handles give one line each, and the same
                        ' projection and sign test runs on both, producing DY along the first and
                        ' DX along the second.
                        annot.GetEditPointAdjacent(m_AnnotEditMode, pt0, pt1)
                        Annotations.GetLineEquation(New PointF(m_InitialLeft, m_InitialTop), pt0, A, B, valid)
                        If Not valid Then
                            Annotations.GetPerpendicularLineEquation(pt, A, B, PA, PB, valid)
                            If Not valid Then
                                pt2 = Annotations.GetIntersection(A, B, PA, PB)
                            Else
                                pt2.X = pt.X
                                pt2.Y = pt0.Y
                            End If
                        Else
                            pt2.X = B
                            pt2.Y = pt.Y
                        End If
                        Annotations.GetLineEquation(New PointF(m_InitialLeft, m_InitialTop), pt1, A, B, valid)
                        If Not valid Then
                            Annotations.GetPerpendicularLineEquation(pt, A, B, PA, PB, valid)
                            If Not valid Then
                                pt3 = Annotations.GetIntersection(A, B, PA, PB)
                            Else
                                pt3.X = pt.X
                                pt3.Y = pt1.Y
                            End If
                        Else
                            pt3.X = B
                            pt3.Y = pt.Y
                        End If
                        DY = Math.Sqrt(Math.Pow(pt2.Y - m_InitialTop, 2) + Math.Pow(pt2.X - m_InitialLeft, 2))
                        Dim DY1, DY2, DY3 As Double

                        DY1 = Math.Sqrt(Math.Pow(pt2.Y - pt0.Y, 2) + Math.Pow(pt2.X - pt0.X, 2))
                        DY3 = Math.Sqrt(Math.Pow(m_InitialTop - pt0.Y, 2) + Math.Pow(m_InitialLeft - pt0.X, 2))
                        DY2 = Math.Sqrt(Math.Pow(pt2.Y - m_InitialTop, 2) + Math.Pow(pt2.X - m_InitialLeft, 2))

                        ptMirror.X = pt0.X - (pt2.X - pt0.X)
                        ptMirror.Y = pt0.Y - (pt2.Y - pt0.Y)
                        Dim DZ1 As Double
                        DZ1 = Math.Sqrt(Math.Pow(m_InitialTop - ptMirror.Y, 2) + Math.Pow(m_InitialLeft - ptMirror.X, 2))
                        ' Passing the first adjacent handle sets flipY; the same test below sets
                        ' flipX for the second.
                        If DZ1 <= DY2 Then
                            DY = -DY3
                            flipY = True
                        Else
                            If DY1 < DY3 Then
                                DY = -DY
                            End If
                        End If

                        DX = Math.Sqrt(Math.Pow(pt3.Y - m_InitialTop, 2) + Math.Pow(pt3.X - m_InitialLeft, 2))

                        DY1 = Math.Sqrt(Math.Pow(pt3.Y - pt1.Y, 2) + Math.Pow(pt3.X - pt1.X, 2))
                        DY3 = Math.Sqrt(Math.Pow(m_InitialTop - pt1.Y, 2) + Math.Pow(m_InitialLeft - pt1.X, 2))
                        DY2 = Math.Sqrt(Math.Pow(pt3.Y - m_InitialTop, 2) + Math.Pow(pt3.X - m_InitialLeft, 2))


                        ptMirror.X = pt1.X - (pt3.X - pt1.X)
                        ptMirror.Y = pt1.Y - (pt3.Y - pt1.Y)

                        DZ1 = Math.Sqrt(Math.Pow(m_InitialTop - ptMirror.Y, 2) + Math.Pow(m_InitialLeft - ptMirror.X, 2))
                        If DZ1 <= DY2 Then
                            DX = -DY3
                            flipX = True
                        Else
                            If DY1 < DY3 Then
                                DX = -DX
                            End If
                        End If
                    End If

                    Dim LEFT, TOP, WIDTH, HEIGHT As Single

                    HEIGHT = 0
                    TOP = 0
                    WIDTH = 0
                    LEFT = 0

                    ' Turns the signed distances into the four arguments of EnlargeBounds, in its
                    ' HEIGHT, LEFT, WIDTH, TOP order, with the sign each handle needs.
                    Select Case m_AnnotEditMode
                        Case 0
                            LEFT = CSng(-DY)
                            HEIGHT = CSng(-DX)
                        Case 1
                            LEFT = CSng(-DY)
                        Case 2
                            LEFT = CSng(-DY)
                            WIDTH = CSng(DX)
                        Case 3
                            WIDTH = CSng(DY)
                        Case 4
                            TOP = CSng(DY)
                            WIDTH = CSng(DX)
                        Case 5
                            TOP = CSng(DY)
                        Case 6
                            TOP = CSng(DY)
                            HEIGHT = CSng(-DX)
                        Case 7
                            HEIGHT = CSng(-DY)
                    End Select

                    ' After a crossing, the annotation's flip state is toggled and the edit mode
                    ' moves to the mirror or adjacent handle, so further dragging continues from
                    ' the new handle.
                    If cursorChanged Then
                        Select Case m_AnnotEditMode
                            Case 3, 7
                                annot.FlipX = Not annot.FlipX
                            Case 1, 5
                                annot.FlipY = Not annot.FlipY
                        End Select
                        m_AnnotEditMode = annot.GetEditPointMirrorEx(m_AnnotEditMode)
                    ElseIf flipY AndAlso flipX Then
                        annot.FlipX = Not annot.FlipX
                        annot.FlipY = Not annot.FlipY
                        m_AnnotEditMode = annot.GetEditPointMirrorEx(m_AnnotEditMode)
                    ElseIf flipY Then
                        Dim newedit, newadjedit As Integer
                        annot.GetEditPointAdjacentEx(m_AnnotEditMode, newedit, newadjedit)
                        annot.FlipY = Not annot.FlipY
                        m_AnnotEditMode = newedit
                    ElseIf flipX Then
                        Dim newedit, newadjedit As Integer
                        annot.GetEditPointAdjacentEx(m_AnnotEditMode, newedit, newadjedit)
                        annot.FlipX = Not annot.FlipX
                        m_AnnotEditMode = newadjedit
                    End If

                    ' After enlarging, the reference becomes the dragged handle's new position, so
                    ' the next move measures only its own travel.
                    annot.EnlargeBounds(HEIGHT, LEFT, WIDTH, TOP)
                    m_InitialLeft = annot.m_EditPoints(m_AnnotEditMode).X
                    m_InitialTop = annot.m_EditPoints(m_AnnotEditMode).Y
                Finally
                    If Not M Is Nothing Then M.Dispose()
                End Try
            Else
                m_ResizingAnnot = False
            End If

            Exit Sub
        End If

        ' Hover: no gesture is running, so the edit mode is reset and the cursor falls back to
        ' default unless a hit below sets one.
        Dim cursorDefaulted As Boolean
        m_AnnotEditMode = -1
        cursorDefaulted = True

        If m_EditorMode Then
            ' With nothing selected, the first annotation in index order that is selectable,
            ' movable and under the pointer shows the move cursor, and the handler returns before
            ' the default-cursor step.
            If m_SelectedAnnotationIdx = -1 Then
                For I As Integer = 1 To Count()
                    Dim annot As Annotation = GetAnnotFromIdx(I - 1)
                    If Not annot Is Nothing AndAlso annot.CanSelect AndAlso annot.CanMove AndAlso annot.IsVisible(eventArgs.X, eventArgs.Y) Then
                        m_OverHitPoint = True
                        SetNewCursor(AnnotCursor.CursorSizeAll)
                        Exit Sub
                    End If
                Next
            End If
            ' With a selection, only the selected annotation is examined: the rotation handle
            ' shows the rotate cursor, or move if it cannot rotate; other handles show a resize
            ' cursor from the handle's angle and record the edit mode; the body shows the move
            ' cursor if movable.
            If Count() > 0 Then
                For I As Integer = 1 To Count()
                    Dim annot As Annotation = GetAnnotFromIdx(I - 1)
                    If Not annot Is Nothing AndAlso annot.Selected Then
                        Dim editFlag As Integer = annot.IsOverEditPoints(eventArgs.X, eventArgs.Y)
                        If editFlag <> -1 Then
                            If editFlag = 8 Then
                                If annot.CanRotate Then
                                    cursorDefaulted = False
                                    m_OverHitPoint = True
                                    SetNewCursor(AnnotCursor.CursorRotate)
                                Else
                                    If annot.CanMove Then
                                        cursorDefaulted = False
                                        m_OverHitPoint = True
                                        SetNewCursor(AnnotCursor.CursorSizeAll)
                                    End If
                                End If
                            Else
                                If annot.CanResize Then
                                    cursorDefaulted = False
                                    ' MouseDown keeps the selection while this is not -1, even if
                                    ' its own hit test misses the shape and its handles.
                                    m_AnnotEditMode = editFlag
                                    m_OverHitPoint = True
                                    SetNewCursor(GetCursorByAngle(annot.GetEditPointAngle(editFlag)))
                                Else
                                    If annot.CanMove Then
                                        cursorDefaulted = False
                                        m_OverHitPoint = True
                                        SetNewCursor(AnnotCursor.CursorSizeAll)
                                    End If
                                End If
                            End If
                        Else
                            If annot.IsVisible(eventArgs.X, eventArgs.Y) AndAlso annot.CanMove Then
                                cursorDefaulted = False
                                m_OverHitPoint = True
                                SetNewCursor(AnnotCursor.CursorSizeAll)
                            End If
                        End If
                        ' Only the first selected annotation in index order is examined.
                        Exit For
                    End If
                Next
            End If
        Else
            ' Outside editor mode only links react: the first link under the pointer in ascending
            ' Zorder gets the hover style and hand cursor, and other hovered links lose hover.
            Dim annot As Annotation
            Dim annotList() As Annotation = GetSortedAnnotByZorder()
            Dim hasOne As Boolean = False
            For J As Integer = 1 To Count()
                annot = annotList(J - 1)
                If annot.AnnotationType = Annotation.GdPictureAnnotationType.AnnotationTypeLink Then
                    If Not hasOne AndAlso annot.IsVisible(eventArgs.X, eventArgs.Y) Then
                        annot.RenderHover = True
                        SetNewCursor(AnnotCursor.CursorOverLink)
                        cursorDefaulted = False
                        hasOne = True
                    ElseIf annot.RenderHover Then
                        annot.RenderHover = False
                    End If
                End If
            Next
        End If

        ' Nothing was hit, so the hit flag clears and the viewer's own cursor returns.
        If cursorDefaulted Then
            m_OverHitPoint = False
            SetNewCursor(AnnotCursor.CursorDefault)
        End If
#End Region
    End Sub
#Region "GdpictureAnnotations"
    ''' <summary>
    ''' Clears the selection and removes an unfinished placeholder before a new interactive add
    ''' begins.
    ''' </summary>
    Private Sub BeforeAddInteractiveAnnot()
        UnselectAllAnnotations()
        CancelLastInteractiveAdd()
    End Sub
    ''' <summary>
    ''' Raises AnnotationModified for the selected index, which may be -1.
    ''' </summary>
    Friend Sub RaisePropertyChanged()
        RaiseEvent AnnotationModified(m_SelectedAnnotationIdx)
    End Sub
    ''' <summary>
    ''' The placeholder is deleted non-silently, so AnnotationDeleted is raised and its area
    ''' repainted.
    ''' </summary>
    Friend Sub CancelLastInteractiveAdd()
        If Not m_InteractiveAdd Is Nothing Then
            DeleteAnnotation(GetAnnotationIdx(m_InteractiveAdd), False)
            m_InteractiveAdd = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Ends each running gesture: rotate, resize and a real move raise their completion events
    ''' after the flag is cleared; point-adding gestures flatten the collected points; a pending
    ''' placeholder is optionally selected, then handed over with AnnotationAddedByUser.
    ''' </summary>
    Private Sub ReinitGdViewerMouseState()
        If m_RotatingAnnot Then
            m_RotatingAnnot = False
            RaiseEvent AnnotationRotated(m_SelectedAnnotationIdx)
        End If
        If m_ResizingAnnot Then
            m_ResizingAnnot = False
            RaiseEvent AnnotationResized(m_SelectedAnnotationIdx)
        End If
        If m_MovingAnnot Then
            m_MovingAnnot = False
            If m_AnnotMoved Then
                m_AnnotMoved = False
                RaiseEvent AnnotationMoved(m_SelectedAnnotationIdx)
            End If
        End If
        If m_AddingAnnotPoints Then
            m_AddingAnnotPoints = False
            Dim annot As Annotation = GetAnnotFromIdx(m_SelectedAnnotationIdx)
            If Not annot Is Nothing Then annot.FlattenPoints()
        End If
        If m_AddingAnnotPointsClick Then
            m_AddingAnnotPointsClick = False
            Dim annot As Annotation = GetAnnotFromIdx(m_SelectedAnnotationIdx)
            If Not annot Is Nothing Then annot.FlattenPoints()
        End If

        If Not m_InteractiveAdd Is Nothing Then
            ' The index is read before the reference is cleared so the event can report it.
            Dim idx As Integer = GetAnnotationIdx(m_InteractiveAdd)
            If m_InteractiveAdd.Loaded AndAlso m_SelectAnnotAfterInteractiveAdd Then
                m_InteractiveAdd.Selected_Internal = True
                m_InteractiveAdd.Refresh(False)
                RaiseEvent AnnotationSelected(idx)
            End If
            m_InteractiveAdd = Nothing
            RaiseEvent AnnotationAddedByUser(idx)
        End If
        m_AnnotEditMode = -1
    End Sub

    ''' <summary>
    ''' Only text and sticky-note annotations are editable; others return InvalidParameter. The box
    ''' covers the annotation's pixel bounds and copies its text, colour and font, with the size
    ''' converted from points to inches and scaled by the zoom: 12 pt at zoom 2 gives 12 / 72 * 2,
    ''' about 0.33 inch. The start event reports the selected index, not the argument.
    ''' </summary>
    Friend Function DisplayTextEditBox(ByVal AnnotationIdx As Integer) As GdPictureStatus
        Dim annot As Annotation

        annot = GetAnnotFromIdx(AnnotationIdx)
        If annot.AnnotationType = Annotation.GdPictureAnnotationType.AnnotationTypeStickyNote Or annot.AnnotationType = Annotation.GdPictureAnnotationType.AnnotationTypeText Then
            m_InteractiveTextBoxOwner = annot
            Dim txt As String
            txt = m_InteractiveTextBoxOwner.Text

            Dim bbox As Rectangle
            bbox = m_InteractiveTextBoxOwner.GetBBoxPix(False)
            m_InteractiveTextBox.SetBounds(bbox.Left, bbox.Top, bbox.Width, bbox.Height)
            m_InteractiveTextBox.Text = txt
            m_InteractiveTextBox.Multiline = True
            m_InteractiveTextBox.ForeColor = m_InteractiveTextBoxOwner.ForeColor
            m_InteractiveTextBox.Font = New Font(m_InteractiveTextBoxOwner.FontName, CSng(m_InteractiveTextBoxOwner.FontSize / 72 * GetCanvasZoomEx2()), m_InteractiveTextBoxOwner.FontStyle, GraphicsUnit.Inch)
            m_GdViewer.Controls.Add(m_InteractiveTextBox)
            m_InteractiveTextBox.Focus()
            m_UsingInteractiveTextBox = True
            RaiseEvent AnnotationStartEditingText(m_SelectedAnnotationIdx)
            Return GdPictureStatus.OK
        Else
            Return GdPictureStatus.InvalidParameter
        End If

    End Function

    ''' <summary>
    ''' A double-click ends click-by-click drawing; otherwise it opens the text editor on the
    ''' selected annotation.
    ''' </summary>
    Private Sub GdViewer_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_GdViewer.DoubleClick
        If m_AddingAnnotPointsClick Then
            ReinitGdViewerMouseState()
            Exit Sub
        End If

        If m_SelectedAnnotationIdx <> -1 Then
            DisplayTextEditBox(m_SelectedAnnotationIdx)
        End If
    End Sub

    ''' <summary>
    ''' Click-by-click vertices and placeholder placement return early; otherwise click events are
    ''' raised, then editor-mode selection and gesture start or link activation follow, and an open
    ''' text edit is committed at the end.
    ''' </summary>
    Private Sub GdViewer_MouseDown(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles m_GdViewer.MouseDown

        m_MouseWasDown = True

        If eventArgs.Button = System.Windows.Forms.MouseButtons.Left Then
            If m_AddingAnnotPointsClick Then
                Dim annot As Annotation = GetAnnotFromIdx(m_SelectedAnnotationIdx)
                If Not annot Is Nothing Then
                    Using M As Matrix = GetTransformationMatrix(True, annot.CanvasRotation)
                        Annotations.RotateMatrixAt(False, M, annot.Rotation, annot.Left, annot.Top)
                        Dim pt As PointF = Annotations.TranslatePoint(M, New PointF(eventArgs.X, eventArgs.Y))
                        annot.AddPoint(pt)
                        ' The point is added twice: the first fixes the clicked vertex, the second
                        ' becomes the moving end MouseMove drags.
                        annot.AddPoint(pt)
                    End Using
                Else
                    m_AddingAnnotPointsClick = False
                End If
                Exit Sub
            End If

            ' Placing the placeholder: it starts at the pointer with zero size; the type decides
            ' whether the drag adds clicked vertices, freehand points, or resizes from handle 4,
            ' so the shape stretches from the press to the pointer.
            If Not m_InteractiveAdd Is Nothing AndAlso Not m_InteractiveAdd.Loaded Then
                Dim M As Matrix = GetTransformationMatrix(True, m_InteractiveAdd.CanvasRotation)
                Try
                    Dim pt As PointF = Annotations.TranslatePoint(M, New PointF(eventArgs.X, eventArgs.Y))
                    ' The placeholder becomes the selected index without its Selected flag or an
                    ' AnnotationSelected event, so the gesture branches in MouseMove can find it.
                    m_SelectedAnnotationIdx = GetAnnotationIdx(m_InteractiveAdd)
                    RaiseEvent BeforeAnnotationAddedByUser(m_SelectedAnnotationIdx)
                    m_InteractiveAdd.SetBounds(pt.X, pt.Y, 0, 0)

                    Select Case m_InteractiveAdd.AnnotationType
                        Case Annotation.GdPictureAnnotationType.AnnotationTypeConnectedLines, Annotation.GdPictureAnnotationType.AnnotationTypePolygon
                            m_AddingAnnotPointsClick = True
                            m_InteractiveAdd.AddPoint(pt)
                            m_InteractiveAdd.AddPoint(pt)

                        Case Annotation.GdPictureAnnotationType.AnnotationTypeFreeHand, Annotation.GdPictureAnnotationType.AnnotationTypeFreeHandPolygon, Annotation.GdPictureAnnotationType.AnnotationTypeFreeHandHighlighter
                            m_AddingAnnotPoints = True
                            m_InteractiveAdd.AddPoint(pt)

                        Case Else ' //Rectangle, line, etc
                            m_AnnotEditMode = 4
                            m_ResizingAnnot = True
                            m_InitialLeft = m_InteractiveAdd.m_EditPoints(m_AnnotEditMode).X
                            m_InitialTop = m_InteractiveAdd.m_EditPoints(m_AnnotEditMode).Y
                    End Select
                    ' Setting Loaded here is what lets MouseMove stop ignoring moves and Render
                    ' start drawing the shape.
                    m_InteractiveAdd.Loaded = True
                    m_InteractiveAdd.Refresh(False)
                Finally
                    If Not M Is Nothing Then M.Dispose()
                End Try
                Exit Sub
            End If
        End If


        If Count() > 0 Then
            Dim annot As Annotation
            Dim annotList() As Annotation = GetSortedAnnotByZorder()
            Dim J As Integer
            ' AnnotationClicked is raised for each annotation under the pointer, lowest Zorder
            ' first.
            For J = 1 To Count()
                annot = annotList(J - 1)
                If annot.IsVisible(eventArgs.X, eventArgs.Y) Then
                    RaiseEvent AnnotationClicked(GetAnnotationIdx(annot))
                End If
            Next
            If m_EditorMode Then

                'Check if No more on active annotation
                If m_SelectedAnnotationIdx >= 0 AndAlso m_SelectedAnnotationIdx < Count() Then
                    ' The selection survives when the press hits it or its handles, or when hover
                    ' left an edit mode set; otherwise the index is cleared and the loop below
                    ' unselects the annotation.
                    annot = GetAnnotFromIdx(m_SelectedAnnotationIdx)
                    If Not annot Is Nothing Then
                        If annot.IsVisible(eventArgs.X, eventArgs.Y) Or annot.IsOverEditPoints(eventArgs.X, eventArgs.Y) >= 0 Then
                            If Not annot.Selected Then
                                m_SelectedAnnotationIdx = -1
                            End If
                        ElseIf m_AnnotEditMode = -1 Then
                            m_SelectedAnnotationIdx = -1
                        End If
                    Else
                        m_SelectedAnnotationIdx = -1
                    End If
                Else
                    m_SelectedAnnotationIdx = -1
                End If

                ' Hit-tests from highest Zorder down: the first selectable annotation under the
                ' pointer is selected, and selected annotations met on the way are unselected,
                ' except visible ones that cannot be selected. Visible unselectable annotations do
                ' not block those beneath. One deselection event is raised, for the last
                ' annotation unselected, then one selection event.
                If m_SelectedAnnotationIdx = -1 Then
                    Dim hasOne As Integer = -1
                    Dim hasOneUnSelected As Integer = -1
                    For I As Integer = Count() - 1 To 0 Step -1
                        Dim annotTest As Annotation = annotList(I)
                        If m_SelectedAnnotationIdx = -1 AndAlso annotTest.IsVisible(eventArgs.X, eventArgs.Y) Then
                            If annotTest.CanSelect Then
                                annotTest.Selected_Internal = True
                                m_SelectedAnnotationIdx = GetAnnotationIdx(annotTest)
                                hasOne = m_SelectedAnnotationIdx
                            End If
                        Else
                            If annotTest.Selected Then
                                annotTest.Selected_Internal = False
                                hasOneUnSelected = GetAnnotationIdx(annotTest)
                            End If
                        End If
                    Next
                    If hasOneUnSelected <> -1 Then RaiseEvent AnnotationSelected(hasOneUnSelected)
                    If hasOne <> -1 Then RaiseEvent AnnotationSelected(hasOne)
                End If

                ' A left press on the selected annotation starts a gesture: the rotation handle
                ' starts rotating, or a move if rotation is not allowed; another handle starts
                ' resizing if allowed; the body starts a move through CheckForMove.
                If eventArgs.Button = System.Windows.Forms.MouseButtons.Left Then
                    If m_SelectedAnnotationIdx <> -1 Then
                        Dim editFlag As Integer
                        annot = GetAnnotFromIdx(m_SelectedAnnotationIdx)
                        If Not annot Is Nothing Then
                            editFlag = annot.IsOverEditPoints(eventArgs.X, eventArgs.Y)
                            If editFlag <> -1 Then
                                If editFlag = 8 Then
                                    If annot.CanRotate Then
                                        m_InitialRotation = annot.Rotation
                                        m_RotatingAnnot = True
                                        SetNewCursor(AnnotCursor.CursorRotate)
                                    Else
                                        CheckForMove(annot, eventArgs.X, eventArgs.Y)
                                    End If
                                Else
                                    ' Resizing starts from the handle's current position, which
                                    ' MouseMove then updates after each change.
                                    If annot.CanResize Then
                                        m_ResizingAnnot = True
                                        m_AnnotEditMode = editFlag
                                        m_InitialLeft = annot.m_EditPoints(m_AnnotEditMode).X
                                        m_InitialTop = annot.m_EditPoints(m_AnnotEditMode).Y
                                        SetNewCursor(GetCursorByAngle(annot.GetEditPointAngle(editFlag)))
                                    End If
                                End If
                            Else
                                CheckForMove(annot, eventArgs.X, eventArgs.Y)
                            End If
                        Else
                            m_SelectedAnnotationIdx = -1
                        End If
                    End If
                End If
            Else
                ' Outside editor mode, a left press on a link opens it if TryGetLinkUri accepts
                ' it; only the first link under the pointer in ascending Zorder is considered.
                If eventArgs.Button = System.Windows.Forms.MouseButtons.Left Then
                    For J = 1 To Count()
                        annot = annotList(J - 1)
                        If annot.AnnotationType = Annotation.GdPictureAnnotationType.AnnotationTypeLink Then
                            If annot.IsVisible(eventArgs.X, eventArgs.Y) Then
                                Dim linkUri As Uri = Nothing
                                ' Only absolute http, https and mailto links reach Process.Start.
                                If TryGetLinkUri(annot.Link, linkUri) Then
                                    Process.Start(linkUri.AbsoluteUri)
                                End If
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If
        End If
        ' A press reaching this point commits an open text edit, so clicking elsewhere ends
        ' editing.
        SaveInteractiveTextBoxState()

    End Sub

    ''' <summary>
    ''' Ends the gesture on left-button release, or on any release when no placeholder is waiting.
    ''' Click-by-click drawing ignores releases and is ended by double-click instead.
    ''' </summary>
    Private Sub GdViewer_MouseUp(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles m_GdViewer.MouseUp
        If m_MouseWasDown Then
            If m_AddingAnnotPointsClick Then Return
            If eventArgs.Button = System.Windows.Forms.MouseButtons.Left OrElse m_InteractiveAdd Is Nothing Then
                ReinitGdViewerMouseState()
            End If
        End If
        m_MouseWasDown = False
    End Sub
    Friend Function UsingInteractiveTextBox() As Boolean
        Return m_UsingInteractiveTextBox
    End Function

    ''' <summary>
    ''' Copies the box text into its owner, removes the box from the viewer and raises
    ''' AnnotationEndEditingText with the owner's index.
    ''' </summary>
    Friend Sub SaveInteractiveTextBoxState()
        If m_UsingInteractiveTextBox Then
            If Not m_InteractiveTextBoxOwner Is Nothing Then
                m_InteractiveTextBoxOwner.Text = m_InteractiveTextBox.Text
            End If
            m_GdViewer.Controls.Remove(m_InteractiveTextBox)
            m_UsingInteractiveTextBox = False
            ' The index is looked up before the owner reference is cleared.
            Dim ThisAnnot As Integer = GetAnnotationIdx(m_InteractiveTextBoxOwner)
            m_InteractiveTextBoxOwner = Nothing
            RaiseEvent AnnotationEndEditingText(ThisAnnot)
        End If
    End Sub
    ''' <summary>
    ''' Discards the edit: the box is removed without copying its text, and a missing viewer is
    ''' tolerated.
    ''' </summary>
    Friend Sub ClearIteractiveTextBox()
        If m_UsingInteractiveTextBox Then
            If Not m_GdViewer Is Nothing Then
                m_GdViewer.Controls.Remove(m_InteractiveTextBox)
            End If

            m_UsingInteractiveTextBox = False
            m_InteractiveTextBoxOwner = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Accepts only absolute URIs after trimming, and only with the http, https or mailto scheme; a
    ''' relative path or a file URI returns False.
    ''' </summary>
    Private Shared Function TryGetLinkUri(ByVal Link As String, ByRef LinkUri As Uri) As Boolean
        LinkUri = Nothing
        If String.IsNullOrEmpty(Link) Then Return False
        If Not Uri.TryCreate(Link.Trim(), UriKind.Absolute, LinkUri) Then Return False
        Return LinkUri.Scheme = Uri.UriSchemeHttp OrElse LinkUri.Scheme = Uri.UriSchemeHttps OrElse LinkUri.Scheme = Uri.UriSchemeMailto
    End Function
    ''' <summary>
    ''' Starts a move only when the point is on the shape and the annotation is movable; the
    ''' reference is stored in annotation coordinates without the annotation's own rotation,
    ''' matching the move branch of MouseMove.
    ''' </summary>
    Private Sub CheckForMove(ByVal Annot As Annotation, ByVal X As Integer, ByVal Y As Integer)
        If Annot.IsVisible(X, Y) AndAlso Annot.CanMove Then
            m_MovingAnnot = True
            SetNewCursor(AnnotCursor.CursorSizeAll)
            Using M As Matrix = GetTransformationMatrix(True, Annot.CanvasRotation)
                Dim pt As PointF = Annotations.TranslatePoint(M, New PointF(X, Y))
                m_InitialLeft = pt.X
                m_InitialTop = pt.Y
            End Using
        End If
    End Sub

#End Region
    ''' <summary>
    ''' True while any gesture is running, a placeholder is pending, or the pointer is over
    ''' something this layer reacts to.
    ''' </summary>
    Friend Function ForwardMouseEvents() As Boolean
#Region "GdPictureAnnotations"
        Return m_AddingAnnotPoints Or m_AddingAnnotPointsClick Or m_RotatingAnnot Or m_MovingAnnot Or m_ResizingAnnot Or Not m_InteractiveAdd Is Nothing Or m_OverHitPoint
#End Region
    End Function
#End Region
#Region "Eventhandlers"
    ''' <summary>
    ''' Page changes drop an open text box without saving it.
    ''' </summary>
    Private Sub GdViewer_PageChanged() Handles m_GdViewer.PageChanged
        ClearIteractiveTextBox()
    End Sub
    ''' <summary>
    ''' Displaying a page also drops an open text box without saving it.
    ''' </summary>
    Private Sub GdViewer_PageDisplayed() Handles m_GdViewer.PageDisplayed
        ClearIteractiveTextBox()
    End Sub

#End Region
#Region "Internal classes"
    ''' <summary>
    ''' Orders annotations by ascending Zorder for Array.Sort, returning -1, 0 or 1.
    ''' </summary>
    Public Class AnnotZorderComparer
        Implements System.Collections.IComparer
        Friend Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim valX As Integer = DirectCast(x, Annotation).Zorder
            Dim valY As Integer = DirectCast(y, Annotation).Zorder
            If valX = valY Then
                Return 0
            ElseIf valX > valY Then
                Return 1
            End If
            Return -1
        End Function
    End Class

#End Region
End Class
