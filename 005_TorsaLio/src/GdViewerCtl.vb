' Part of a document viewer control that exposes its display settings and manages rectangular
' regions on the displayed document, which may be a PDF, a metafile or a bitmap. Most setters
' store the new value only when it differs from the old one or passes a range check. They then
' redraw through RefreshControl, Invalidate or Redraw_Internal, usually only when an image is
' loaded (m_NativeImage <> 0) or the viewer is not locked. Regions live in m_arRegion, counted by
' m_RegionCount and identified by an ever-increasing m_RegionlastID. Their pixel coordinates are
' divided by the document resolution on entry, and they are found again by a linear scan on ID.
Option Strict Off
Option Explicit On
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.ComponentModel


Partial Public Class GdViewer
    Inherits System.Windows.Forms.UserControl

#Region "Control Declarations"
    ''' <summary>
    ''' Keeps the base control's AllowDrop in step with m_AllowDropFile, so enabling file dropping
    ''' also lets the control receive drag-and-drop events; the base property is touched only when
    ''' the value really changes.
    ''' </summary>
    Public Overloads Property AllowDropFile() As Boolean
        Get
            Return m_AllowDropFile
        End Get
        Set(ByVal Value As Boolean)
            If Value <> m_AllowDropFile Then
                Me.AllowDrop = Value
                m_AllowDropFile = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Changing the annotation rendering quality forces a full repaint unless LockViewer is set, in
    ''' which case the change shows on the next repaint caused elsewhere.
    ''' </summary>
    Public Property HQAnnotationRendering() As Boolean
        Get
            Return m_HQAnnotationRendering
        End Get
        Set(ByVal Value As Boolean)
            If Value <> m_HQAnnotationRendering Then
                m_HQAnnotationRendering = Value
                If Not m_LockViewer Then Invalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reports the live visibility of the internal horizontal scroll bar, which depends on the
    ''' ScrollBars and ForceScrollBars settings and on the current zoom.
    ''' </summary>
    Public ReadOnly Property HScrollVisible() As Boolean
        Get
            Return m_HScroll.Visible
        End Get
    End Property

    Public ReadOnly Property VScrollVisible() As Boolean
        Get
            Return m_VScroll.Visible
        End Get
    End Property

    ''' <summary>
    ''' Returns a device context for the graphics object exposed by the Graphics property, or
    ''' IntPtr.Zero when that object does not exist yet. Under GDI+ rules, the caller must hand the
    ''' handle back through ReleaseHdc before drawing with Graphics again.
    ''' </summary>
    Public Function GetHdc() As IntPtr
        If m_bgGraphics IsNot Nothing Then Return m_bgGraphics.GetHdc
        Return IntPtr.Zero
    End Function

    Public Function GetLastPath() As String
        Return m_LastPath
    End Function

    ''' <summary>
    ''' Must receive the handle obtained from GetHdc on the same graphics object, because GDI+ only
    ''' accepts the handle it issued.
    ''' </summary>
    Public Sub ReleaseHdc(ByVal Hdc As IntPtr)
        m_bgGraphics.ReleaseHdc(Hdc)
    End Sub

    ''' <summary>
    ''' Exposes the same graphics object that GetHdc and ReleaseHdc work on, so callers can draw
    ''' into it directly.
    ''' </summary>
    Public ReadOnly Property Graphics() As System.Drawing.Graphics
        Get
            Return m_bgGraphics
        End Get
    End Property

    '''''''''''''''''''
    ' Viewer Properties
    ''''''''''''''''''
    Public Property ZoomCenterAtMousePosition() As Boolean
        Get
            Return m_ZoomCenterAtMousePosition
        End Get
        Set(ByVal Value As Boolean)
            m_ZoomCenterAtMousePosition = Value
        End Set
    End Property

    Public Property EnabledProgressBar() As Boolean
        Get
            Return m_EnabledProgressBar
        End Get
        Set(ByVal Value As Boolean)
            m_EnabledProgressBar = Value
        End Set
    End Property


    Public Property PDFShowDialogForPassword() As Boolean
        Get
            Return m_PDFShowDialogForPassword
        End Get
        Set(ByVal Value As Boolean)
            m_PDFShowDialogForPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' Records whether a non-default cursor was set, so the control can tell a caller-chosen cursor
    ''' apart from the default pointer.
    ''' </summary>
    Public Overrides Property Cursor() As Cursor
        Get
            Return MyBase.Cursor
        End Get
        Set(ByVal Value As Cursor)
            MyBase.Cursor = Value
            m_HasCustomCursor = Value <> Cursors.Default
        End Set
    End Property

    ''' <summary>
    ''' Turning scroll bars off also clears ForceScrollBars, and ForceScrollBars in turn switches
    ''' ScrollBars on. Together they keep the rule that forcing scroll bars implies scroll bars are
    ''' enabled. Either change triggers a layout refresh.
    ''' </summary>
    Public Property ScrollBars() As Boolean
        Get
            Return m_ScrollBars
        End Get
        Set(ByVal Value As Boolean)
            If Value <> m_ScrollBars Then
                m_ScrollBars = Value
                If Not m_ScrollBars Then
                    m_ForceScrollBars = False
                End If
                RefreshControl(0)
            End If
        End Set
    End Property
    Public Property OptimizeDrawingSpeed() As Boolean
        Get
            Return m_OptimizeDrawingSpeed
        End Get
        Set(ByVal Value As Boolean)
            m_OptimizeDrawingSpeed = Value
        End Set
    End Property
    ''' <summary>
    ''' Turning forcing on also enables ScrollBars; turning it off leaves ScrollBars as it was.
    ''' </summary>
    Public Property ForceScrollBars() As Boolean
        Get
            Return m_ForceScrollBars
        End Get
        Set(ByVal Value As Boolean)
            If m_ForceScrollBars <> Value Then
                m_ForceScrollBars = Value
                If m_ForceScrollBars Then
                    m_ScrollBars = True
                End If
                RefreshControl(0)
            End If
        End Set
    End Property

    Public Property EnableMenu() As Boolean
        Get
            Return m_EnableMenu
        End Get
        Set(ByVal Value As Boolean)
            m_EnableMenu = Value
        End Set
    End Property

    ''' <summary>
    ''' Rejects non-positive values, the current value, and any change while m_LockControlZoom is
    ''' set; in all three cases the zoom mode is left untouched.
    ''' </summary>
    Public Property Zoom() As Double
        Get
            Return m_Zoom
        End Get
        Set(ByVal Value As Double)
            If Value <= 0 Then
                Exit Property
            End If
            If Value = m_Zoom Then
                Exit Property
            End If
            If m_LockControlZoom Then
                Exit Property
            End If
            ' Switching to custom mode stops a fit-based zoom mode from recomputing the zoom and
            ' overriding the value just set.
            m_ZoomMode = ViewerZoomMode.ZoomModeCustom
            UpdateZoom(Value)
            ' Without a loaded image only the stored zoom changes; the layout is refreshed once a
            ' document is shown.
            If m_NativeImage <> 0 Then
                RefreshControl(0)
            End If
        End Set
    End Property
    Public ReadOnly Property ZoomMax() As Double
        Get
            Return m_ZoomMax
        End Get
    End Property

    Public ReadOnly Property PageWidth() As Integer
        Get
            Return m_PageWidth
        End Get
    End Property
    Public ReadOnly Property PageHeight() As Integer
        Get
            Return m_PageHeight
        End Get
    End Property
    ''' <summary>
    ''' Only values 0 through 4 are accepted.
    ''' </summary>
    Public Property MouseMode() As ViewerMouseMode
        Get
            Return m_MouseMode
        End Get
        Set(ByVal Value As ViewerMouseMode)
            If Value = m_MouseMode Then
                Exit Property
            End If
            ' The magnifier is cleared before the range check below, so even an out-of-range value
            ' removes a magnifier currently shown.
            ClearMagnifier()
            If Not (Value >= 0 And Value <= 4) Then
                Exit Property
            End If
            ' Default, pan and magnifier modes do not use the selection rectangle, so any drawn
            ' rectangle is removed when entering them.
            If Value = ViewerMouseMode.MouseModeDefault Or Value = ViewerMouseMode.MouseModePan Or Value = ViewerMouseMode.MouseModeMagnifier Then
                ClearRect()
            End If
            m_MouseMode = Value
            ' The context menu and, when an image is loaded, the mouse pointer are updated to
            ' match the new mode.
            UpdateMenuOptions()
            If m_NativeImage <> 0 Then SetMousePointerNoAction(False)
        End Set
    End Property
    Public Property RectBorderColor() As Color
        Get
            Return m_Rectangle.BorderColor
        End Get
        Set(ByVal Value As Color)
            m_Rectangle.BorderColor = Value
        End Set
    End Property
    ''' <summary>
    ''' Takes a packed 32-bit ARGB value, such as one built with ARGBI, and stores it as a Color.
    ''' </summary>
    Public Sub SetRectBorderColor(ByVal Color As Integer)
        m_Rectangle.BorderColor = System.Drawing.Color.FromArgb(Color)
    End Sub
    ''' <summary>
    ''' Each magnifier setter ignores an unchanged value and otherwise redraws the magnifier at once
    ''' with the new size or zoom.
    ''' </summary>
    Public Property MagnifierWidth() As Integer
        Get
            Return m_MagnifierWidth
        End Get
        Set(ByVal Value As Integer)
            If Value = m_MagnifierWidth Then
                Exit Property
            End If
            m_MagnifierWidth = Value
            RefreshMagnifier()
        End Set
    End Property
    Public Property MagnifierHeight() As Integer
        Get
            Return m_MagnifierHeight
        End Get
        Set(ByVal Value As Integer)
            If Value = m_MagnifierHeight Then
                Exit Property
            End If
            m_MagnifierHeight = Value
            RefreshMagnifier()
        End Set
    End Property
    Public Property MagnifierZoomX() As Single
        Get
            Return m_MagnifierZoomX
        End Get
        Set(ByVal Value As Single)
            If Value = m_MagnifierZoomX Then
                Exit Property
            End If
            m_MagnifierZoomX = Value
            RefreshMagnifier()
        End Set
    End Property
    Public Property MagnifierZoomY() As Single
        Get
            Return m_MagnifierZoomY
        End Get
        Set(ByVal Value As Single)
            If Value = m_MagnifierZoomY Then
                Exit Property
            End If
            m_MagnifierZoomY = Value
            RefreshMagnifier()
        End Set
    End Property
    ''' <summary>
    ''' Zero and negative steps are ignored, so the stored step stays positive.
    ''' </summary>
    Public Property ZoomStep() As Integer
        Get
            Return m_ZoomStep
        End Get
        Set(ByVal Value As Integer)
            If Value <= 0 Then
                Exit Property
            End If
            m_ZoomStep = Value
        End Set
    End Property
    Public Property RectBorderSize() As Integer
        Get
            Return m_Rectangle.BorderWidth
        End Get
        Set(ByVal Value As Integer)
            m_Rectangle.BorderWidth = Value
        End Set
    End Property
    ''' <summary>
    ''' The step is pushed to both scroll bars, so horizontal and vertical scrolling always use the
    ''' same small change; zero, negative or unchanged values are ignored.
    ''' </summary>
    Public Property ScrollSmallChange() As Short
        Get
            Return m_ScrollSmallChange
        End Get
        Set(ByVal Value As Short)
            If Value <= 0 OrElse Value = m_ScrollSmallChange Then
                Exit Property
            End If
            m_ScrollSmallChange = Value
            m_HScroll.SmallChangeEx = m_ScrollSmallChange
            m_VScroll.SmallChangeEx = m_ScrollSmallChange
        End Set
    End Property
    ''' <summary>
    ''' Mirrors ScrollSmallChange for the large (page) change of both scroll bars, with the same
    ''' rejection of zero, negative or unchanged values.
    ''' </summary>
    Public Property ScrollLargeChange() As Short
        Get
            Return m_ScrollLargeChange
        End Get
        Set(ByVal Value As Short)
            If Value <= 0 OrElse Value = m_ScrollLargeChange Then
                Exit Property
            End If
            m_ScrollLargeChange = Value
            m_HScroll.LargeChangeEx = m_ScrollLargeChange
            m_VScroll.LargeChangeEx = m_ScrollLargeChange
        End Set
    End Property

    Public ReadOnly Property VerticalResolution() As Single
        Get
            Return m_VerticalResolution
        End Get

    End Property

    Public ReadOnly Property HorizontalResolution() As Single
        Get
            Return m_HorizontalResolution
        End Get
    End Property
    ''' <summary>
    ''' The count depends on the document type. A PDF asks its native PDF object, a metafile always
    ''' counts as a single page, and a bitmap asks the bitmap manager in Globals. When no document
    ''' is loaded, or the type is unknown, the result falls through to 0.
    ''' </summary>
    Public ReadOnly Property PageCount() As Integer
        Get
            Select Case m_DocumentType
                Case DocumentType.DocumentTypePDF
                    If m_NativePdf IsNot Nothing Then
                        Return m_NativePdf.GetPageCount()
                    End If
                Case DocumentType.DocumentTypeMetaFile
                    If m_NativeImage <> 0 Then Return 1
                Case DocumentType.DocumentTypeBitmap
                    If m_NativeImage <> 0 Then Return Globals.GdPictureBitmapManager.GetPageCountInMultiBitmap(m_NativeImage, 1)
            End Select
            Return 0
        End Get
    End Property
    ''' <summary>
    ''' Follows the same document-type dispatch as PageCount: a metafile reports page 1, and 0 is
    ''' returned when nothing is loaded.
    ''' </summary>
    Public ReadOnly Property CurrentPage() As Integer
        Get
            Select Case m_DocumentType
                Case DocumentType.DocumentTypePDF
                    If m_NativePdf IsNot Nothing Then
                        Return m_NativePdf.GetCurrentPage()
                    End If
                Case DocumentType.DocumentTypeMetaFile
                    If m_NativeImage <> 0 Then Return 1
                Case DocumentType.DocumentTypeBitmap
                    If m_NativeImage <> 0 Then Return Globals.GdPictureBitmapManager.GetCurrentPageInMultiBitmap(m_NativeImage, 1)
            End Select
            Return 0
        End Get
    End Property
        Public Property SilentMode() As Boolean
        Get
            Return m_SilentMode
        End Get
        Set(ByVal value As Boolean)
            m_SilentMode = value
        End Set
    End Property


        Public Property ForceTemporaryModeForPDF() As Boolean
        Get
            Return m_ForceTemporaryModeForPDF
        End Get
        Set(ByVal value As Boolean)
            m_ForceTemporaryModeForPDF = value
        End Set
    End Property


        Public Property ForceTemporaryModeForImage() As Boolean
        Get
            Return m_ForceTemporaryModeForImage
        End Get
        Set(ByVal value As Boolean)
            m_ForceTemporaryModeForImage = value
        End Set
    End Property


        Public Property IgnoreDocumentResolution() As Boolean
        Get
            Return m_IgnoreDocumentResolution
        End Get
        Set(ByVal Value As Boolean)
            m_IgnoreDocumentResolution = Value
        End Set
    End Property

        Public Property LockViewer() As Boolean
        Get
            Return m_LockViewer
        End Get
        Set(ByVal Value As Boolean)
            m_LockViewer = Value
        End Set
    End Property
  ''' <summary>
  ''' Only modes 1 through 6 are accepted. Unchanged values and any change while m_LockControlZoom
  ''' is set are ignored, and an accepted mode triggers a refresh so the zoom is recomputed.
  ''' </summary>
  Public Property ZoomMode() As ViewerZoomMode
        Get
            Return m_ZoomMode
        End Get
        Set(ByVal Value As ViewerZoomMode)
            If Value = m_ZoomMode Then
                Exit Property
            End If
            If m_LockControlZoom Then
                Exit Property
            End If
            If Not (Value > 0 And Value <= 6) Then
                Exit Property
            End If
            m_ZoomMode = Value
            RefreshControl(0)
        End Set
    End Property

    Public Property EnableMouseWheel() As Boolean
        Get
            Return m_EnableMouseWheel
        End Get
        Set(ByVal Value As Boolean)
            m_EnableMouseWheel = Value
        End Set
    End Property
    ''' <summary>
    ''' When a document is shown, both never-scroll flags are raised before the image properties are
    ''' reloaded and the view refreshed; DocumentPosition reloads without raising them.
    ''' </summary>
    Public Property DocumentAlignment() As ViewerDocumentAlignment
        Get
            Return m_DocumentAlignment
        End Get
        Set(ByVal Value As ViewerDocumentAlignment)
            If Value = m_DocumentAlignment Then
                Exit Property
            End If
            m_DocumentAlignment = Value
            If m_NativeImage <> 0 Then
                m_NeverScrollV = True
                m_NeverScrollH = True
                LoadImageProperties(0, False)
                RefreshControl(0)
            End If
        End Set
    End Property
    ''' <summary>
    ''' A new position is applied at once only when an image is loaded; otherwise it is used on the
    ''' next load.
    ''' </summary>
    Public Property DocumentPosition() As ViewerDocumentPosition
        Get
            Return m_DocumentPosition
        End Get
        Set(ByVal Value As ViewerDocumentPosition)
            If Value = m_DocumentPosition Then
                Exit Property
            End If
            m_DocumentPosition = Value
            If m_NativeImage <> 0 Then
                LoadImageProperties(0, False)
                RefreshControl(0)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Starts or stops GIF playback immediately, and only when the setting actually changes.
    ''' </summary>
    Public Property AnimateGIF() As Boolean
        Get
            Return m_AnimateGIF
        End Get
        Set(ByVal Value As Boolean)
            If Value <> m_AnimateGIF Then
                m_AnimateGIF = Value
                If m_AnimateGIF Then
                    GifPlay()
                Else
                    GifStop()
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Unlike most setters, this one refreshes even when the value is unchanged.
    ''' </summary>
    Public Property DisplayQuality() As DisplayQuality
        Get
            Return m_DisplayQuality
        End Get
        Set(ByVal Value As DisplayQuality)
            m_DisplayQuality = Value
            RefreshControl(0)
        End Set
    End Property

    ''' <summary>
    ''' Enables or disables the TmQual timer along with the flag, so automatic quality adjustment
    ''' runs only while this is True.
    ''' </summary>
    Public Property DisplayQualityAuto() As Boolean
        Get
            Return m_DisplayQualityAuto
        End Get
        Set(ByVal Value As Boolean)
            m_DisplayQualityAuto = Value
            TmQual.Enabled = Value
        End Set
    End Property


    Public Property PdfDisplayFormField() As Boolean
        Get
            Return m_PdfDisplayFormField
        End Get
        Set(ByVal Value As Boolean)
            m_PdfDisplayFormField = Value
        End Set
    End Property

    Public Property PdfEnableLinks() As Boolean
        Get
            Return m_PdfEnableLinks
        End Get
        Set(ByVal Value As Boolean)
            m_PdfEnableLinks = Value
        End Set
    End Property

    Public Property KeepDocumentPosition() As Boolean
        Get
            Return m_KeepDocumentPosition
        End Get
        Set(ByVal Value As Boolean)
            m_KeepDocumentPosition = Value
        End Set
    End Property


    Public Property MouseWheelMode() As ViewerMouseWheelMode
        Get
            Return m_MouseWheelMode
        End Get
        Set(ByVal Value As ViewerMouseWheelMode)
            m_MouseWheelMode = Value
        End Set
    End Property

    ''' <summary>
    ''' A new gamma value redraws the document at once through Redraw_Internal; an unchanged value
    ''' does nothing.
    ''' </summary>
    Public Property Gamma() As Single
        Get
            Return m_Gamma
        End Get
        Set(ByVal Value As Single)
            If m_Gamma <> Value Then
                m_Gamma = Value
                Redraw_Internal(False)
            End If
        End Set
    End Property

    Public Property RectIsEditable() As Boolean
        Get
            Return m_RectIsEditable
        End Get
        Set(ByVal Value As Boolean)
            m_RectIsEditable = Value
        End Set
    End Property

    Public Property RegionsAreEditable() As Boolean
        Get
            Return m_RegionsAreEditable
        End Get
        Set(ByVal Value As Boolean)
            m_RegionsAreEditable = Value
        End Set
    End Property

    Public Property ContinuousViewMode() As Boolean
        Get
            Return m_ContinuousViewMode
        End Get
        Set(ByVal Value As Boolean)
            m_ContinuousViewMode = Value
        End Set
    End Property

    Public Property MouseButtonForMouseMode() As MouseButton
        Get
            Return m_MouseButtonForMouseMode
        End Get
        Set(ByVal Value As MouseButton)
            m_MouseButtonForMouseMode = Value
        End Set
    End Property

#End Region

    '************************************************************************  
    '* Procedure : SetBackgroundColor
    '* Purpose   : Set the background color of the viewer.
    '*
    '* Parameters:
    '*     Color : A 32 bits Integer which represents the ARGB Color. Can be
    '*             created with ARGBI()
    '************************************************************************
    Public Sub SetBackgroundColor(ByVal Color As Integer)
        ' Sets the base control's background color, so the area around the document uses it.
        MyBase.BackColor = System.Drawing.Color.FromArgb(Color)
    End Sub

    '************************************************************************  
    '* Function : ARGBI
    '* Purpose  : Return a 32 bits integer from Alpha, Red, Green and blue.
    '*
    '* Parameters:
    '*     Alpha : A byte (0x00 - 0xFF)
    '*     R : A byte (0x00 - 0xFF)
    '*     G : A byte (0x00 - 0xFF)
    '*     B : A byte (0x00 - 0xFF)
    '************************************************************************
    Public Function ARGBI(ByVal Alpha As Byte, ByVal Red As Byte, ByVal Green As Byte, ByVal Blue As Byte) As Integer
        ' Packs the four bytes into a signed 32-bit ARGB integer; for example ARGBI(255, 255, 0,
        ' 0) gives &HFFFF0000, which is -65536 as an Integer.
        Return System.Drawing.Color.FromArgb(Alpha, Red, Green, Blue).ToArgb
    End Function
    '************************************************************************  
    '* Function : ARGB
    '* Purpose  : Return a Drawing.Color From Alpha, Red, Green and Blue
    '*
    '* Parameters:
    '*     Alpha : a byte (0x00 - 0xFF)
    '*     R : a byte (0x00 - 0xFF)
    '*     G : a byte (0x00 - 0xFF)
    '*     B : a byte (0x00 - 0xFF)
    '************************************************************************
    Public Function ARGB(ByVal Alpha As Byte, ByVal Red As Byte, ByVal Green As Byte, ByVal Blue As Byte) As Drawing.Color
        Return System.Drawing.Color.FromArgb(Alpha, Red, Green, Blue)
    End Function
    '************************************************************************  
    '* Function : ARGB
    '* Purpose  : Return a Drawing.Color From Red, Green and Blue
    '*
    '* Parameters:
    '*     R : a byte (0x00 - 0xFF)
    '*     G : a byte (0x00 - 0xFF)
    '*     B : a byte (0x00 - 0xFF)
    '************************************************************************
    Public Function ARGB(ByVal Red As Byte, ByVal Green As Byte, ByVal Blue As Byte) As Drawing.Color
        ' Uses an alpha of 255, so the color is fully opaque.
        Return ARGB(255, Red, Green, Blue)
    End Function

    '************************************************************************  
    '* Function  : ARGB
    '* Purpose   : Return a Drawing.Color from an integer
    '*
    '* Parameters:
    '*     iargb : an interger value
    '************************************************************************
    Public Function ARGB(ByVal iargb As Integer) As Drawing.Color
        ' Unpacks a 32-bit ARGB integer, such as one built with ARGBI, into a Color.
        Return System.Drawing.Color.FromArgb(iargb)
    End Function

    '************************************************************************  
    '* Function  : AddRegion
    '* Purpose   : Add a region on the current page of the document. This  
    '*     Function also returns a unique identifier of the Region (the RegionID). 
    '*
    '* Parameters:
    '*     Name : a name for the region (it's not necessary to provide a name  
    '*         for a region). 
    '*     Left : the left position of the Region in pixels. 
    '*     Top : the top position of the Region in pixels. 
    '*     Width, Height : the size of the Region in pixels. 
    '*     MixMode : the foreground mix mode of the Region. 
    '*     RegionColor : the RBGA color of the Region. 
    '************************************************************************
    Public Function AddRegion(ByVal Name As String, ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal MixMode As ForegroundMixMode, ByVal RegionColor As Integer) As Integer
        ' The packed color is used for both the normal and the selected state, with a zero-width
        ' black border, and the region is drawn at once.
        Return AddRegion(Name, Left, Top, Width, Height, MixMode, System.Drawing.Color.FromArgb(RegionColor), System.Drawing.Color.FromArgb(RegionColor), 0, System.Drawing.Color.Black, True)
    End Function
    Public Function AddRegion(ByVal Name As String, ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal MixMode As ForegroundMixMode, ByVal RegionColor As System.Drawing.Color) As Integer
        ' Same defaults as the Integer overload: one color for both states, no border, drawn
        ' immediately.
        Return AddRegion(Name, Left, Top, Width, Height, MixMode, RegionColor, RegionColor, 0, System.Drawing.Color.Black, True)
    End Function
    ''' <summary>
    ''' Appends a region tied to the current page and returns its new ID. The ID comes from
    ''' m_RegionlastID, which only ever grows, so IDs are not reused after a removal.
    ''' </summary>
    Private Function AddRegion(ByVal Name As String, ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal MixMode As ForegroundMixMode, ByVal RegionColor As System.Drawing.Color, ByVal RegionColorSelected As System.Drawing.Color, ByVal BorderWidth As Integer, ByVal BorderColor As Color, ByVal Draw As Boolean) As Integer
        ' With no document loaded, no region is created and 0 is returned.
        If m_DocumentType = DocumentType.DocumentTypeUnknown Then
            Return 0
        End If
        ' The region belongs to the page current at creation time, as reported by CurrentPage.
        Dim Page As Integer = Me.CurrentPage()
        m_RegionCount += 1
        m_RegionlastID += 1
        ' Grows the array by one element, keeping the existing regions, so the new region always
        ' occupies the last slot.
        ReDim Preserve m_arRegion(m_RegionCount - 1)
        With m_arRegion(m_RegionCount - 1)
            ' Pixel coordinates are divided by the document resolution before being stored; with a
            ' horizontal resolution of 300, Left = 600 is stored as 2.
            .Left = Left / m_HorizontalResolution
            .Top = Top / m_VerticalResolution
            .Width = Width / m_HorizontalResolution
            .Height = Height / m_VerticalResolution
            .BgColor = RegionColor
            .Name = Name
            .Page = Page
            .ID = m_RegionlastID
            .MixMode = MixMode
            .BorderWidth = BorderWidth
            .BorderColor = BorderColor
            .BgColorSelected = RegionColorSelected
            .Editable = True
        End With
        ' Only the screen area covered by the new region is invalidated, using viewer coordinates
        ' computed into m_RegRectUpdate. No invalidation happens while LockViewer is set.
        If Draw Then
            RegionCoordsToViewerCoords(m_arRegion(m_RegionCount - 1), m_RegRectUpdate.X, m_RegRectUpdate.Y, m_RegRectUpdate.Width, m_RegRectUpdate.Height, False)
            If Not m_LockViewer Then Me.Invalidate(m_RegRectUpdate)
        End If
        Return m_RegionlastID
    End Function

    '************************************************************************  
    '* Function : AddRegionInches 
    '* Purpose  : Add a region on the current page of the document in Inches.
    '*            This function also returns a unique identifier of the
    '*            Region (the RegionID).
    '*
    '* Parameters:
    '*     Name  : A name for the region (it's not necessary to provide a name
    '*             for a region).
    '*     Left  : The left position of the Region in inches.
    '*     Top   : The top position of the Region in inches.
    '*     Width, Height : The size of the Region in inches.
    '*
    '* Returns:
    '*     The unique region identifier of the Region that has been added.
    '*
    '* Notes : Compared to AddRegion, AddRegionInches will internally convert 
    '*         the coordinates from inches to pixels.
    '************************************************************************
    Public Function AddRegionInches(ByVal Name As String, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single, ByVal MixMode As ForegroundMixMode, ByVal RegionColor As Integer) As Integer
        ' Converts inches to pixels by multiplying by the resolution and rounding with CInt, then
        ' AddRegion divides by the same resolution again. For example, 0.333 inch at 300 dpi gives
        ' 99.9, which rounds to 100 pixels.
        Return Me.AddRegion(Name, CInt(Left * Me.HorizontalResolution), CInt(Top * Me.VerticalResolution), CInt(Width * Me.HorizontalResolution), CInt(Height * Me.VerticalResolution), MixMode, RegionColor)
    End Function
    Public Function AddRegionInches(ByVal Name As String, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single, ByVal MixMode As ForegroundMixMode, ByVal RegionColor As System.Drawing.Color) As Integer
        ' Same inch-to-pixel conversion as the Integer overload, but passes a Color straight
        ' through.
        Return Me.AddRegion(Name, CInt(Left * Me.HorizontalResolution), CInt(Top * Me.VerticalResolution), CInt(Width * Me.HorizontalResolution), CInt(Height * Me.VerticalResolution), MixMode, RegionColor)
    End Function

    '************************************************************************  
    '* Function : RemoveRegionByID
    '* Purpose  : Remove and erase from the surface, the Region specified
    '*            by its ID
    '*
    '* Parameters:
    '*     RegionID : The ID of the Region to remove
    '*
    '* Returns:
    '*     True on success, False if Region was not removed (typically if 
    '*     RegionID do not match any region)
    '************************************************************************
    Public Function RemoveRegionByID(ByVal RegionID As Integer) As Boolean
        Dim c As Integer
        Dim r As Rectangle

        ' Stays False when no region has the given ID, including when the region list is empty.
        RemoveRegionByID = False
        For c = 0 To m_RegionCount - 1
            If m_arRegion(c).ID = RegionID Then
                ' The region's screen rectangle is taken before the region is removed, so the area
                ' it covered can be repainted afterwards.
                RegionCoordsToViewerCoords(m_arRegion(c), r.X, r.Y, r.Width, r.Height, False)
                m_RegionCount -= 1
                If m_RegionCount > 0 Then
                    ' Removal moves the last region into the freed slot instead of shifting the
                    ' rest. Positions used by GetRegionID can therefore change after any removal.
                    If c <> m_RegionCount Then
                        m_arRegion(c) = m_arRegion(m_RegionCount)
                    End If
                    ReDim Preserve m_arRegion(m_RegionCount + 1)
                Else
                    ' Removing the last remaining region releases the array entirely.
                    m_arRegion = Nothing
                End If
                RemoveRegionByID = True
                ' Only the erased region's area is repainted, and nothing is repainted while
                ' LockViewer is set.
                If Not m_LockViewer Then Invalidate(r)
                Exit For
            End If
        Next c
    End Function

    '************************************************************************  
    '* Function : GetRegionID
    '* Purpose  : Return the RegionID of the Region located at the RegionNo
    '*            position.
    '*
    '* Parameters: 
    '*     RegionNo : The position of the Region. Between 1 and RegionCount.
    '*
    '* Returns:
    '*     The Region identifier, 0 if not found
    '************************************************************************
    Public Function GetRegionID(ByVal RegionNo As Integer) As Integer
        GetRegionID = 0
        ' RegionNo is 1-based; 0 or a value above the region count returns 0.
        If RegionNo > 0 And RegionNo <= m_RegionCount Then
            GetRegionID = m_arRegion(RegionNo - 1).ID
        End If
    End Function

    '************************************************************************  
    '* Function : GetRegionName
    '* Purpose  : Return the name of a Region specified by its ID
    '*
    '* Parameters:
    '*     RegionID: The ID of the Region
    '*
    '* Returns:
    '*     The name of the regions, empty string if not found.
    '************************************************************************
    Public Function GetRegionName(ByVal RegionID As Integer) As String
        Dim c As Integer
        ' The scan stops at the first region with a matching ID, and the empty string is returned
        ' when no ID matches.
        GetRegionName = ""
        For c = 0 To m_RegionCount - 1
            If m_arRegion(c).ID = RegionID Then
                GetRegionName = m_arRegion(c).Name
                Exit Function
            End If
        Next c
    End Function

    '************************************************************************  
    '* Function : GetRegionColor
    '* Purpose  : Return the color of a Region 
    '*
    '* Parameters:
    '*     RegionID : The ID of the Region which color must be returned
    '*     
    '* Returns:
    '*     The color for the Region, an empty color if not found
    '************************************************************************
    Public Function GetRegionColor(ByVal RegionID As Integer) As Drawing.Color
        Dim c As Integer
        ' Returning Nothing for a Color gives Color.Empty, so callers can test IsEmpty to detect
        ' an unknown ID.
        GetRegionColor = Nothing
        For c = 0 To m_RegionCount - 1
            If m_arRegion(c).ID = RegionID Then
                GetRegionColor = m_arRegion(c).BgColor
                Exit Function
            End If
        Next c
    End Function

    '************************************************************************  
    '* Function : GetRegionColorSelection
    '* Purpose  : Return the color associated to the selection
    '*            state of a Region.
    '*
    '* Parameters:
    '*     RegionID : The ID of the Region to return the selection color
    '*
    '* Returns:
    '*     The selection color for the Region, otherwise an empty color
    '************************************************************************
    Public Function GetRegionColorSelection(ByVal RegionID As Integer) As Drawing.Color
        Dim c As Integer
        ' Same linear lookup by ID as GetRegionColor, returning the color used when the region is
        ' selected, or Color.Empty when no ID matches.
        GetRegionColorSelection = Nothing
        For c = 0 To m_RegionCount - 1
            If m_arRegion(c).ID = RegionID Then
                GetRegionColorSelection = m_arRegion(c).BgColorSelected
                Exit Function
            End If
        Next c
    End Function

    '************************************************************************  
    '* Function : GetRegionBorderColor
    '* Purpose  : Return the color of the Region's border.
    '*
    '* Parameters:
    '*     RegionID : The ID of the Region that contains the requested border
    '*
    '* Returns:
    '*     The color of the Region's border, an empty color if not found.
    '************************************************************************
    Public Function GetRegionBorderColor(ByVal RegionID As Integer) As Drawing.Color
        Dim c As Integer
        ' Returns the border color stored by AddRegion, which is black for regions added through
        ' the public overloads, or Color.Empty when no ID matches.
        GetRegionBorderColor = Nothing
        For c = 0 To m_RegionCount - 1
            If m_arRegion(c).ID = RegionID Then
                GetRegionBorderColor = m_arRegion(c).BorderColor
                Exit Function
            End If
        Next c
    End Function
End Class
