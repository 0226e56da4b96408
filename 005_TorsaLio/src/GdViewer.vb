Imports System
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Text
Imports System.Drawing.Imaging
Imports System.Drawing.Printing


Imports System.Management


''' <summary>GdViewer provides an enhanced Windows Form control for the display of images and allows to navigate through PDF documents.</summary>
<System.Drawing.ToolboxBitmap(GetType(GdViewer), "toolbox.bmp")>
<Microsoft.VisualBasic.ComClass(GdViewer.ClassId, GdViewer.InterfaceId, GdViewer.EventsId)>
Partial Public Class GdViewer
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' These three GUIDs feed the ComClass attribute above and become the COM class, interface
    ''' and event-interface identities. Registered COM clients bind to them, so changing any of
    ''' them makes the control a different COM class. The three must also stay distinct from
    ''' each other.
    ''' </summary>
    Public Const ClassId As String = "9E512B80-09C9-46A6-8CB5-3BE89A8BDEC0"
    ''' <summary>
    ''' The ComClass attribute above takes these values as arguments, and attribute arguments must
    ''' be compile-time constants, so these must stay Const rather than becoming ReadOnly fields.
    ''' </summary>
    Public Const InterfaceId As String = "9292C731-AF51-4922-AFE1-11D3FE63A28E"
    Public Const EventsId As String = "82F4FC09-FD26-4AE3-962A-8E756CA00888"

#Region "Declarations"
    ''' <summary>
    ''' Private Const values are substituted at compile time wherever they are used, so changing
    ''' them needs only a rebuild of this assembly.
    ''' </summary>
    Private Const RECT_POS_PRECISION As Short = 4
    Private Const REGION_POS_PRECISION As Short = 4
    ''' <summary>
    ''' Both zoom bounds are Double literals. 0.001 has no exact binary form, so any comparison
    ''' against this minimum should allow for rounding.
    ''' </summary>
    Private Const DEFAULT_ZOOM_MAX As Double = 100
    Private Const DEFAULT_ZOOM_MIN As Double = 0.001

#Region "Properties members"
    Private m_EnabledProgressBar As Boolean
    Private m_ForceHQ As Boolean
    Private m_AnimateGIF As Boolean
    ''' <summary>
    ''' This is the one enum field here given an explicit starting value; m_MouseMode,
    ''' m_DocumentAlignment, m_DocumentPosition, m_DisplayQuality and m_MouseWheelMode start at
    ''' their enum's zero member.
    ''' </summary>
    Private m_ZoomMode As ViewerZoomMode = ViewerZoomMode.ZoomMode100
    Private m_ScrollBars As Boolean = True
    Private m_Zoom As Double = 1
    Private m_ZoomCenterAtMousePosition As Boolean
    ''' <summary>
    ''' m_ZoomMax, m_ZoomMaxUser and m_ZoomMin have no initializer and start at 0, not at
    ''' DEFAULT_ZOOM_MAX or DEFAULT_ZOOM_MIN. Code that reads them before they are assigned sees 0.
    ''' </summary>
    Private m_ZoomMax As Double
    Private m_ZoomMaxUser As Double
    Private m_ZoomMin As Double
    Private m_EnableMenu As Boolean = True
    ''' <summary>
    ''' Both scroll steps are Short, so they hold at most 32767. Assigning a larger Integer raises
    ''' an OverflowException under default checked conversion.
    ''' </summary>
    Private m_ScrollLargeChange As Short = 50
    Private m_ScrollSmallChange As Short = 1
    Private m_ZoomStep As Integer = 25
    Private m_MouseMode As ViewerMouseMode
    Private m_PageWidth As Integer
    Private m_PageHeight As Integer
    Private m_LockViewer As Boolean
    Private m_LockControlZoom As Boolean
    ''' <summary>
    ''' Both resolution fields start at 0 because they have no initializer.
    ''' </summary>
    Private m_VerticalResolution As Single
    Private m_HorizontalResolution As Single
    Private m_SilentMode As Boolean
    Private m_ForceTemporaryModeForPDF As Boolean
    Private m_ForceTemporaryModeForImage As Boolean
    Private m_IgnoreDocumentResolution As Boolean
    Private m_EnableMouseWheel As Boolean = True
    Private m_DocumentAlignment As ViewerDocumentAlignment
    Private m_DocumentPosition As ViewerDocumentPosition
    Private m_DisplayQuality As DisplayQuality
    Private m_DisplayQualityAuto As Boolean
    Private m_KeepDocumentPosition As Boolean
    Private m_MouseWheelMode As ViewerMouseWheelMode
    Private m_PdfDisplayFormField As Boolean = True
    Private m_ForceScrollBars As Boolean
    Private m_Gamma As Single = 1
    Private m_RectIsEditable As Boolean = True
    Private m_RegionsAreEditable As Boolean
    Private m_ContinuousViewMode As Boolean
    ''' <summary>
    ''' The left button is set explicitly here; without the initializer the field would take the
    ''' enum's zero member.
    ''' </summary>
    Private m_MouseButtonForMouseMode As MouseButton = MouseButton.MouseButtonLeft
    Private m_PDFShowDialogForPassword As Boolean
    ''' <summary>
    ''' Rectangle is a structure, so this field starts as an all-zero Rectangle, never Nothing.
    ''' </summary>
    Private m_RegRectUpdate As Rectangle
    Private m_PdfEnableLinks As Boolean = True
    Private m_MagnifierWidth As Integer = 200
    Private m_MagnifierHeight As Integer = 150
    Private m_MagnifierZoomX As Single = 2
    Private m_MagnifierZoomY As Single = 2
    Private m_AllowDropFile As Boolean
#End Region

    Private m_disposed As Boolean
    ''' <summary>
    ''' Each control instance builds its own two cursors from embedded resource bytes while the
    ''' instance is constructed, before any constructor body runs. A missing or corrupt resource
    ''' therefore makes constructing the control fail.
    ''' </summary>
    Private m_PanCursor As New Cursor(New IO.MemoryStream(My.Resources.hand15_19))
    Private m_PanCursor2 As New Cursor(New IO.MemoryStream(My.Resources.Grabbed15_19))
    Private m_OnZoomChange As Boolean
    ''' <summary>
    ''' The progress bar instance is created with the control, so this field is never Nothing unless
    ''' it is reassigned.
    ''' </summary>
    Private m_ProgressBar As New ProgressBarEx
    Private m_MouseWasDown As Boolean
    Private m_LockRect As Boolean
    Private m_KeepDocumentPositionH As Boolean
    Private m_HasCustomCursor As Boolean
    Private m_PageRotation As RotateFlipType
    Private m_ZoomOnArea As Boolean
    Private m_RedrawPdfpage As Boolean
    Private m_PdfZoom As Double
    Private m_ImageForPaintID As Integer
    ''' <summary>
    ''' Bitmap holds unmanaged GDI+ resources, so replacing this field without disposing the old
    ''' value leaves that release to the finalizer.
    ''' </summary>
    Private m_ImageForPaintBITMAP As Bitmap
    Private m_ExternalImage As Boolean
    Private m_ExternalPDF As Boolean
    Private m_LastPdfZoom As Double
    Private m_GifNextFrame As Integer
    ''' <summary>
    ''' These three GdViewerRectangle objects are created eagerly with each instance and are not
    ''' shared between instances.
    ''' </summary>
    Private m_Rectangle As New GdViewerRectangle
    Private m_Magnifier As New GdViewerRectangle
    Private m_RectangleLink As New GdViewerRectangle
    ''' <summary>
    ''' The background bitmap and its Graphics are separate disposable objects. A Graphics drawing
    ''' on a bitmap must be disposed before or with that bitmap.
    ''' </summary>
    Private m_bgBitmap As Bitmap
    Private m_bgGraphics As Graphics
    Private m_PdfImageCount As Integer
    'Rectangle
    Private m_RectTop As Double
    Private m_RectLeft As Double
    Private m_RectHeight As Double
    Private m_RectWidth As Double
    Private m_KeepRect As Boolean
    Private m_OutsideRectX As Boolean
    Private m_OutsideRectY As Boolean
    Private m_PaningImage As Boolean
    Private m_EditingRect As Boolean
    ''' <summary>
    ''' -1 lies outside any zero-based array, so the field starts out referring to no region.
    ''' </summary>
    Private m_EditingRegion As Integer = -1 'Now editing region = m_ArrayRegion (n = m_EditingRegion)
    Private m_DrawingRect As Boolean
    Private m_RectEditMode As Integer 'Rect top-left or bottom-right NW=0 SW=1 NE=2 SE=3
    Private m_RegionEditMode As Integer 'Region top-left or bottom-right NW=0 SW=1 NE=2 SE=3
    ''' <summary>
    ''' Both arrays start as Nothing, so they must be allocated, for example with ReDim, before any
    ''' element is read or written.
    ''' </summary>
    Private m_arFramesDelay() As Integer 'Array of gif frames delay
    Private m_PagesRotation() As RotateFlipType
    ''' <summary>
    ''' m_NativePdf and m_LastNativePdf are object references and start as Nothing. The native image
    ''' fields further down are Integer values and start at 0.
    ''' </summary>
    Private m_NativePdf As TorreZoPDF
    Private m_GifIsPlaying As Boolean
    Private m_IsAnimatedGif As Boolean
    Private m_AskQualityHQ As Boolean
    Private m_DisplayTop As Double
    Private m_DisplayLeft As Double
    Private m_DisplayRight As Double
    Private m_DisplayBottom As Double
    Private m_DisplayWidth As Double
    Private m_DisplayHeight As Double
    Private m_ImageSrcLeft As Double
    Private m_ImageSrcTop As Double
    Private m_ImageSrcWidth As Double
    Private m_ImageSrcHeight As Double
    Private m_CustomAreaZoomLeft As Integer
    Private m_CustomAreaZoomTop As Integer
    Private m_CustomAreaZoomWidth As Integer
    Private m_CustomAreaZoomHeight As Integer
    Private m_Stat As TorreZoStatus
    Private m_PtXClick As Integer
    Private m_PtYClick As Integer
    Private m_RectDX As Integer
    Private m_RectDY As Integer
    Private m_MouseX As Integer
    Private m_MouseY As Integer
    Private m_NeverScrollH As Boolean
    Private m_NeverScrollV As Boolean
    Private m_DocumentType As DocumentType
    Private m_LockScrollEvents As Boolean
    Private m_LastZoom As Double
    Private m_LockAutoBrowsing As Boolean
    Private m_NativeImage As Integer
    Private m_LastNativePdf As TorreZoPDF
    Private m_LastNativeImage As Integer
    Private m_ClonedNativeImage As Integer
    Private m_TmpImageFilePath As String
    Private m_TmpPDfFilePath As String
    Private m_IsTmpImageFilePath As Boolean
    Private m_IsTmpPDfFilePath As Boolean
    ''' <summary>
    ''' Starting at 1 means that anything multiplied by this ratio stays unchanged until the ratio
    ''' is changed.
    ''' </summary>
    Private m_ResRatio As Double = 1
    Private m_PreviousPage As Integer
    ''' <summary>
    ''' The region array is Nothing until allocated. m_RegionCount is stored apart from it, so the
    ''' count and the array length can differ.
    ''' </summary>
    Private m_arRegion() As HRegion
    Private m_RegionCount As Integer
    Private m_RegionlastID As Integer
    Private m_BypassKeepImagePosition As Boolean
    Private m_DocumentNeverLoaded As Boolean
    Private m_OptimizeDrawingSpeed As Boolean
    Private m_PDFLinksCount As Integer
    Private m_arPDFLinks() As PDFLink
    Private m_MouseOverPdfLinkIdx As Integer
    ''' <summary>
    ''' Both stream fields start as Nothing; the control does not open a stream when it is created.
    ''' </summary>
    Private m_Stream As IO.Stream
    Private m_SeekableStreamAdapter As SeekableStreamAdapter
    Private m_HQAnnotationRendering As Boolean
    Private m_AnnotationEditorMode As Boolean
    Private m_CursorHidden As Boolean
    Private m_Uploading As Boolean
    Private m_LastPath As String

#End Region

#Region "Events"
    ''' <summary>
    ''' Delegate fields stay Nothing until assigned, and calling Invoke on Nothing throws
    ''' NullReferenceException, so each call site has to test for Nothing first.
    ''' </summary>
    Private m_TransferProgressDelegate As TransferProgressDelegate

    Private m_TransferEndedDelegate As TransferEndedDelegate

    ''' <summary>
    ''' Shadows hides any inherited member of the same name. Code that sees this control only as
    ''' a base-class reference does not see this event.
    ''' </summary>
    Public Shadows Event DropFile As DropFileEventHandler
    ''' <summary>
    ''' RaiseEvent does nothing when no handler is attached, so none of these events needs a
    ''' subscriber check before it is raised.
    ''' </summary>
    Public Event SavingProgress As SavingProgressEventHandler
    Public Event AnnotationStartEditingText As AnnotationStartEditingTextEventHandler
    Public Event AnnotationEndEditingText As AnnotationEndEditingTextEventHandler
    Public Event AnnotationSelected As AnnotationSelectedEventHandler
    Public Event AnnotationClicked As AnnotationClickedEventHandler
    Public Event BeforeAnnotationAddedByUser As BeforeAnnotationAddedByUserEventHandler
    Public Event AnnotationAddedByUser As AnnotationAddedByUserEventHandler
    Public Event AnnotationRotated As AnnotationRotatedEventHandler
    Public Event AnnotationMoved As AnnotationMovedEventHandler
    Public Event AnnotationResized As AnnotationResizedEventHandler
    Public Event PdfPasswordRequest As PdfPasswordRequestEventHandler
    Public Event BeforePrintPage As BeforePrintPageEventHandler
    Public Event AfterPrintPage As AfterPrintPageEventHandler

    Public Event DataReceived As DataReceivedEventHandler
    Public Event TransferEnded As TransferEndedEventHandler

    ''' <summary>
    ''' The Before and After names form pairs for zoom, rotation and document change. The order in
    ''' which they are raised depends on the code that raises them.
    ''' </summary>
    Public Event AfterZoomChange As AfterZoomChangeEventHandler
    Public Event BeforeZoomChange As BeforeZoomChangeEventHandler
    Public Event ScrollViewer As ScrollViewerEventHandler

    Public Event RectEditedByUser As RectEditedByUserEventHandler
    Public Event RegionEditedByUser As RegionEditedByUserEventHandler
    Public Event RegionSelectedByUser As RegionSelectedByUserEventHandler

    Public Event Rotation As RotationEventHandler
    Public Event BeforeRotation As BeforeRotationEventHandler

    Public Event PageChanged As PageChangedEventHandler
    Public Event BeforeDocumentChange As BeforeDocumentChangeEventHandler
    Public Event AfterDocumentChange As AfterDocumentChangeEventHandler

    Public Event DocumentClosed As DocumentClosedEventHandler

    Public Event PageDisplayed As PageDisplayedEventHandler

    ''' <summary>
    ''' Like the other events, ClickMenu has no Shadows modifier, so it adds a new member and hides
    ''' nothing inherited.
    ''' </summary>
    Public Event ClickMenu As ClickMenuEventHandler

    ''' <summary>
    ''' As with DropFile, Shadows hides any inherited member of this name from code that uses
    ''' this class.
    ''' </summary>
    Public Shadows Event AllAnnotationsDeleted As AllAnnotationsDeletedEventHandler
#End Region

End Class 'GdViewer
