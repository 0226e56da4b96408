''' <summary>
''' The annotationeditor control allows to instantly show and modify properties of annotations sent by TorreZo.NET.
''' </summary>
<ComClass(AnnotationEditor.ClassId, AnnotationEditor.InterfaceId, AnnotationEditor.EventsId)> _
<ToolboxBitmap(GetType(AnnotationEditor), "annotationeditor.bmp")> _
Public Partial Class AnnotationEditor
    Inherits System.Windows.Forms.UserControl

#Region "variables and properties"  
    ''' <summary>
    ''' These three GUID constants feed the ComClass attribute, giving the class, its COM interface
    ''' and its events interface fixed identities; changing any of them changes what COM clients
    ''' bind to.
    ''' </summary>
    Public Const ClassId As String = "4E66268C-CE49-44C2-9885-8A07209ABB0D"
    Public Const InterfaceId As String = "52C01D7A-FCF7-4317-B19E-7385E03DC2C3"
    Public Const EventsId As String = "79B8E739-EC2C-441B-9B9D-04222C0139B0"
    'Dispose
    Private m_Disposed As Boolean = False
    'Local variables
    Private WithEvents m_PropertyGrid As PropertyGrid
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below attach to whichever viewer is assigned;
    ''' assigning another viewer moves the handlers to it, and assigning Nothing detaches them.
    ''' </summary>
    Private WithEvents m_GdViewer As GdViewer

    ''' <summary>
    ''' Only the first argument carries data, the label of the edited grid item; this control always
    ''' passes empty strings for the other three.
    ''' </summary>
    Delegate Sub PropertyChangedEventHandler(ByVal PropertyName As String, ByVal Reserved1 As String, ByVal Reserved2 As String, ByVal Reserved3 As String)
    Event PropertyChanged As PropertyChangedEventHandler
#End Region

    ''' <summary>
    ''' Retrieves or sets the GdViewer control linked to the annotationeditor.
    ''' </summary>
	Public Property GdViewer() As GdViewer
		Get
			Return m_GdViewer
		End Get
		Set(ByVal value As GdViewer)
			m_GdViewer = value
		End Set
	End Property

	''' <summary>
	''' If it is not possible to associate directly an earlier version of the GdViewer control (v.9.0.8) using the GdViewer property, this method allows the association using the parent ActiveX.
	''' </summary>
	''' <param name="GdViewer">GdViewer control</param>
	Public Sub LoadFromGdViewer(ByVal GdViewer As Object)
		' Assigning the Object argument to the typed field is an implicit run-time conversion, so
		' an object that cannot convert to GdViewer throws InvalidCastException here.
		m_GdViewer = GdViewer
	End Sub

#Region "Private methods"
    ''' <summary>
    ''' Moving, resizing and rotating do not change which annotation is shown; the grid is only
    ''' repainted so its displayed values stay current, and nothing happens once the control is
    ''' disposed.
    ''' </summary>
    Private Sub GdViewer1_AnnotationMoved(AnnotationIdx As Integer) Handles m_GdViewer.AnnotationMoved
        If m_Disposed Then Exit Sub
        m_PropertyGrid.Refresh()
    End Sub
    Private Sub GdViewer1_AnnotationResized(AnnotationIdx As Integer) Handles m_GdViewer.AnnotationResized
        If m_Disposed Then Exit Sub
        m_PropertyGrid.Refresh()
    End Sub
    Private Sub GdViewer1_AnnotationRotated(AnnotationIdx As Integer) Handles m_GdViewer.AnnotationRotated
        If m_Disposed Then Exit Sub
        m_PropertyGrid.Refresh()
    End Sub
    ''' <summary>
    ''' The viewer raises this event both when an annotation is selected and when it is deselected;
    ''' the Selected flag decides whether the grid shows that annotation or is cleared.
    ''' </summary>
    Private Sub GdViewer1_AnnotationSelected1(AnnotationIdx As Integer) Handles m_GdViewer.AnnotationSelected
        Dim bSelectedAnnotation As Boolean

        bSelectedAnnotation = m_GdViewer.GetAnnotationFromIdx(AnnotationIdx).Selected
        If bSelectedAnnotation = True Then
            m_PropertyGrid.SelectedObject = m_GdViewer.GetAnnotationFromIdx(AnnotationIdx)
        Else
            m_PropertyGrid.SelectedObject = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Deleting all annotations, closing the document and changing page each clear the grid, so it
    ''' never keeps editing an object that is gone or off the current page.
    ''' </summary>
    Private Sub GdViewer1_AllAnnotationsDeleted() Handles m_GdViewer.AllAnnotationsDeleted
        m_PropertyGrid.SelectedObject = Nothing
    End Sub
    Private Sub GdViewer1_DocumentClosed() Handles m_GdViewer.DocumentClosed
        m_PropertyGrid.SelectedObject = Nothing
    End Sub
    Private Sub GdViewer1_PageChanged1() Handles m_GdViewer.PageChanged
        m_PropertyGrid.SelectedObject = Nothing
    End Sub
#End Region

#Region "Override Properties, methods"
    Public Overrides Property BackColor() As System.Drawing.Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            ' The grid fills the whole control, so it must take the colour too for the change to
            ' be visible.
            m_PropertyGrid.BackColor = value
            MyBase.BackColor = value
        End Set
    End Property

    Public Overloads Sub Dispose()
        ' Runs the shared cleanup, then suppresses finalization because that cleanup has already
        ' happened.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Creates a new instance of the AnnotationEditor class.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Application.EnableVisualStyles()
        InitializeComponent()
        'Initializes the property grid
        Me.SetStyle(ControlStyles.UserPaint, True)
        ' Double buffering together with AllPaintingInWmPaint reduces flicker, and
        ' SupportsTransparentBackColor lets BackColor carry an alpha value.
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.Selectable, True)
        m_PropertyGrid = New PropertyGrid
        m_PropertyGrid.Dock = DockStyle.Fill
        m_PropertyGrid.Location = New System.Drawing.Point(0, 0)
        m_PropertyGrid.TabIndex = 0
        m_PropertyGrid.ToolbarVisible = False
        ' If the font cannot be created, the error is ignored and the grid keeps its default font.
        Try
            m_PropertyGrid.Font = New Font("Microsoft Sans Serif", 0.11, FontStyle.Regular, GraphicsUnit.Inch, 0)
        Catch
        End Try
        Controls.Add(m_PropertyGrid)
        ' The control starts unlinked, so no viewer events are handled until the GdViewer property
        ' or LoadFromGdViewer supplies a viewer.
        m_GdViewer = Nothing
    End Sub
#End Region

    Private Sub m_PropertyGrid_PropertyValueChanged(s As Object, e As System.Windows.Forms.PropertyValueChangedEventArgs) Handles m_PropertyGrid.PropertyValueChanged
        ' These checks skip the annotation refresh when no viewer is linked or its annotation
        ' manager is gone, but the PropertyChanged event below is raised in every case.
        If Not m_GdViewer Is Nothing Then
            If Not m_GdViewer.AnnotationManager Is Nothing Then 'Check if Dispose has been called.
                'Updates the annotation
                m_GdViewer.AnnotationManager.AnnotationUnderLayer.RaisePropertyChanged()
            End If
        End If
        RaiseEvent PropertyChanged(e.ChangedItem.Label, "", "", "") 
    End Sub  
End Class
