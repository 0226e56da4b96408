' Declares the shared state of a Windows Forms user control marked as designer-generated. That
' state covers its child controls (two timers, a picture box, a vertical and a horizontal scroll
' bar, and a context menu with its items), a few compile-time constants, the per-instance fields
' for zoom, scrolling, page, mouse and selection state, and the public events the control exposes.
' Because the class is Partial, these declarations merge with any other Partial GdViewer
' declaration in the same namespace into one type, so every field here is visible to all of its
' methods. ComVisible(False) keeps the type out of COM even though a ProgId is given.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

'-------------------------------------------------------------------------------
'Global constants, private variables, public (custom) events
'-------------------------------------------------------------------------------

<ToolboxBitmap(GetType(GdViewer), "toolbox.bmp"), ProgId("GdViewer"), ComVisible(False)> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class GdViewer
    Inherits System.Windows.Forms.UserControl

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Each child control and menu item is declared WithEvents, so a method with a Handles clause
    ''' naming it is attached when the field is assigned and detached from the old object when it is
    ''' reassigned; all of them hold Nothing until assigned. TmQual, like TmGifFire, is a Windows
    ''' Forms timer whose Tick runs on the UI thread through the message loop, so its handlers may
    ''' touch the control directly without Invoke.
    ''' </summary>
    Friend WithEvents TmQual As System.Windows.Forms.Timer
    Friend WithEvents shCorner As System.Windows.Forms.PictureBox
    ''' <summary>
    ''' A scroll bar's Value moved by the user stays between Minimum and Maximum minus LargeChange
    ''' plus one; for example Maximum 100 with LargeChange 10 stops user scrolling at 91.
    ''' </summary>
    Friend WithEvents oVScroll As System.Windows.Forms.VScrollBar
    Friend WithEvents oHScroll As System.Windows.Forms.HScrollBar
    Friend WithEvents TmGifFire As System.Windows.Forms.Timer
    Friend WithEvents GdViewerContextMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnframes As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnfirstframe As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnpreviousframe As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnnextframe As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnlastframe As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnplaygif As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnstopgif As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnRotation As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mn90 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mn180 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mn270 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnflipx As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mn90flipx As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mn180Flipx As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mn270FlipX As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnscroll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnclipboard As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnzoom As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnZoomin As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnzoomout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnzoom100 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnzoomrect As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnzoomfit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnzoomviewer As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnZoomwidth As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnZoomheight As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnmousemode As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnstandard As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnhandcursor As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnareaselection As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnautozoom As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnviewquality As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnautomatic As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnqualitylow As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnqualitybilinear As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnqualitybicubic As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnqualitybilinearhq As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnqualitybicubichq As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' mntrail is a ToolStripSeparator rather than a ToolStripMenuItem, so unlike its neighbours it
    ''' has no Checked or DropDownItems members.
    ''' </summary>
    Friend WithEvents mntrail As System.Windows.Forms.ToolStripSeparator

    'Fixed values
    Private Const APPLY_TAG_ROTATION As Boolean = True    'false = you'll have to apply rotation yourself, true = the viewer does
    ''' <summary>
    ''' Const values are substituted wherever they are read, so changing APPLY_TAG_ROTATION or
    ''' either precision takes effect only on rebuild; as Short, each precision can hold at most
    ''' 32767.
    ''' </summary>
    Private Const RECT_POS_PRECISION As Short = 4    'Rect position precision (the higher the more accurate) = number of digit
    Private Const REGION_POS_PRECISION As Short = 4    'Region position precision (the higher the more accurate) = number of digit
    ''' <summary>
    ''' The R suffix makes 100.0 a Double literal; read as a ratio where 1 means 100%, 100 gives the
    ''' 10000% noted beside it, and m_ZoomMax is a separate per-instance Double.
    ''' </summary>
    Private Const DEFAULT_ZOOM_MAX As Double = 100.0R    'Fixed default zoom max = 100 (10000%)

    'Local variables
    Private m_ForceHQ As Boolean
    ''' <summary>
    ''' Fields are zero-initialised by the runtime: Booleans start False, numbers and enums 0,
    ''' object references Nothing, until the control's code assigns them.
    ''' </summary>
    Private m_AnimateGIF As Boolean
    Private m_ZoomMode As ViewerZoomMode
    Private m_ScrollBars As Boolean
    Private m_Zoom As Double
    Private m_ZoomCenterAtMousePosition As Boolean
    Private m_ZoomMax As Double
    Private m_EnableMenu As Boolean
    Private m_PageCount As Integer
    Private m_CurrentPage As Integer
    ''' <summary>
    ''' Short limits these step sizes to -32768 through 32767, while the scroll bars' own
    ''' LargeChange and SmallChange are Integer, so a Short widens into them without loss.
    ''' </summary>
    Private m_ScrollLargeChange As Short
    Private m_ScrollSmallChange As Short
    Private m_ZoomStep As Integer
    Private m_MouseMode As ViewerMouseMode
    Private m_PageWidth As Integer
    Private m_PageHeight As Integer
    Private m_LockViewer As Boolean
    Private m_VerticalResolution As Single
    Private m_HorizontalResolution As Single
    Private m_SilentMode As Boolean
    Private m_ForceTemporaryModeForPDF As Boolean
    Private m_ForceTemporaryModeForImage As Boolean
    Private m_IgnoreDocumentResolution As Boolean
    Private m_EnableMouseWheel As Boolean
    Private m_DocumentAlignment As ViewerDocumentAlignment
    Private m_DocumentPosition As ViewerDocumentPosition
    Private m_DisplayQuality As DisplayQuality
    Private m_DisplayQualityAuto As Boolean
    Private m_KeepDocumentPosition As Boolean
    Private m_MouseWheelMode As ViewerMouseWheelMode
    Private m_PdfDisplayFormField As Boolean
    Private m_ForceScrollBars As Boolean
    Private m_Gamma As Single
    Private m_RectIsEditable As Boolean
    Private m_RegionsAreEditable As Boolean
    Private m_ContinuousViewMode As Boolean
    Private m_MouseButtonForMouseMode As MouseButton
    Private m_PDFShowDialogForPassword As Boolean
    ''' <summary>
    ''' Rectangle is a structure, so this and the other Rectangle fields start as an empty rectangle
    ''' at 0,0 and are copied, not shared, when assigned.
    ''' </summary>
    Private m_RegRectUpdate As System.Drawing.Rectangle
    Private m_PdfEnableLinks As Boolean
    Private m_NoClear As Boolean
    Private m_LockRect As Boolean
    Private m_KeepDocumentPositionH As Boolean
    Private m_HasCustomCursor As Boolean
    Private m_PageRotation As RotateFlipType
    Private m_ZoomOnArea As Boolean
    Private m_RedrawPdfpage As Boolean
    Private m_PdfZoom As Double
    Private m_ImageForPaintID As Integer
    Private m_ImageForPaintBITMAP As Bitmap
    Private m_ClsRequest As Boolean
    Private m_ExternalImage As Boolean
    Private m_LastPdfZoom As Double
    Private m_GifNextFrame As Integer
    Private m_Rectangle As Rectangle
    Private m_RectangleLink As Rectangle
    ''' <summary>
    ''' Bitmap and Graphics both wrap GDI+ resources and implement IDisposable; replacing either
    ''' field without calling Dispose leaves the old resource for the finalizer.
    ''' </summary>
    Private m_bgBitmap As Bitmap
    Private m_bgGraphics As Graphics
    Private m_LoadingURL As Boolean
    Private m_FtpPassiveMode As Boolean
    Private m_PdfImageCount As Integer
    Private m_HttpBufferSize As Integer
    Private m_RectTop As Double
    Private m_RectLeft As Double
    Private m_RectHeight As Double
    Private m_RectWidth As Double
    Private m_KeepRect As Boolean
    Private m_OutsideRectX As Boolean
    Private m_OutsideRectY As Boolean
    Private m_PaningImage As Boolean
    Private m_EditingRect As Boolean
    Private m_EditingRegion As Integer
    Private m_DrawingRect As Boolean
    ''' <summary>
    ''' The side values are distinct bits, so a corner can be stored as their sum, for example left
    ''' plus top gives 1 + 4 = 5 and right plus bottom gives 2 + 8 = 10.
    ''' </summary>
    Private m_RectEditMode As Integer 'sides of the rectangle a press drags: 1 left, 2 right, 4 top, 8 bottom; 0 inside (moves it)
    Private m_RegionEditMode As Integer
    ''' <summary>
    ''' Declared without bounds, this array is Nothing until sized with ReDim or assigned, so
    ''' reading its Length before then throws; the same holds for m_arRegion and m_arPDFLinks.
    ''' </summary>
    Private m_arFramesDelay() As Integer
    ''' <summary>
    ''' An IntPtr field starts as IntPtr.Zero.
    ''' </summary>
    Private m_NativePdf As IntPtr
    Private m_GifIsPlaying As Boolean
    Private m_IsAnimatedGif As Boolean
    Private m_ScrollKeyPress As Boolean
    Private m_ScrollHKeepValue As Integer
    Private m_ScrollVKeepValue As Integer
    Private m_AskQualityHQ As Boolean
    Private m_DisplayTop As Double    'Origin and size of viewer
    Private m_DisplayLeft As Double   'Origin and size of viewer
    Private m_DisplayRight As Double  'Origin and size of viewer
    Private m_DisplayBottom As Double 'Origin and size of viewer
    Private m_DisplayWidth As Double  'Origin and size of viewer
    Private m_DisplayHeight As Double 'Origin and size of viewer
    Private m_ImageSrcLeft As Double  'Position and size of the image in cache
    Private m_ImageSrcTop As Double   'Position and size of the image in cache
    Private m_ImageSrcWidth As Double 'Position and size of the image in cache
    Private m_ImageSrcHeight As Double 'Position and size of the image in cache
    Private m_CustomAreaZoomLeft As Integer 'Zoom rectangle for custom area zoom mode
    Private m_CustomAreaZoomTop As Integer  'Zoom rectangle for custom area zoom mode
    Private m_CustomAreaZoomWidth As Integer  'Zoom rectangle for custom area zoom mode
    Private m_CustomAreaZoomHeight As Integer 'Zoom rectangle for custom area zoom mode
    Private m_Stat As TorreZoStatus
    Private m_PtXClick As Integer
    Private m_PtYClick As Integer
    Private m_MouseX As Integer
    Private m_MouseY As Integer
    Private m_NeverScrollH As Boolean
    Private m_NeverScrollV As Boolean
    Private m_DocumentType As DocumentType
    Private m_ManualScroll As Boolean
    Private m_LastZoom As Double
    Private m_LockAutoBrowsing As Boolean
    Private m_NativeImage As Integer
    Private m_LastNativePdfOrImage As Integer
    Private m_ClonedNativeImage As Integer
    ''' <summary>
    ''' String fields start as Nothing, so calling String instance methods on them before assignment
    ''' throws.
    ''' </summary>
    Private m_TmpImageFilePath As String
    Private m_TmpPDfFilePath As String
    Private m_IsTmpImageFilePath As Boolean
    Private m_IsTmpPDfFilePath As Boolean
    Private m_ResRatio As Double
    Private m_PreviousPage As Integer
    ''' <summary>
    ''' Both names share the Integer type written once at the end of the line.
    ''' </summary>
    Private m_VscrollMax, m_HscrollMax As Integer
    Private m_arRegion() As HRegion
    Private m_RegionCount As Integer
    Private m_RegionlastID As Integer
    Private m_BypassKeepImagePosition As Boolean
    Private m_DocumentNeverLoaded As Boolean
    Private m_OptimizeDrawingSpeed As Boolean
    Private m_TagRotationApplyed As Boolean
    Private m_TagRotation As Integer
    Private m_PDFLinksCount As Integer
    Private m_arPDFLinks() As PDFLink
    Private m_MouseOverPdfLinkIdx As Integer

    'Events public declarations
    Public Event PdfPasswordRequest As PdfPasswordRequestEventHandler
    ''' <summary>
    ''' Each Public Event uses the delegate type named after it; RaiseEvent does nothing when no
    ''' handler is attached, and attached handlers run one after another in subscription order on
    ''' the raising thread.
    ''' </summary>
    Public Event BeforePrintPage As BeforePrintPageEventHandler
    Public Event AfterPrintPage As AfterPrintPageEventHandler
    Public Event DataReceived As DataReceivedEventHandler
    Public Event AfterZoomChange As AfterZoomChangeEventHandler
    Public Event BeforeZoomChange As BeforeZoomChangeEventHandler
    Public Event ScrollViewer As ScrollViewerEventHandler
    Public Event RectEditedByUser As RectEditedByUserEventHandler
    Public Event RegionEditedByUser As RegionEditedByUserEventHandler
    Public Event Rotation As RotationEventHandler
    Public Event PageChanged As PageChangedEventHandler
    Public Event BeforeDocumentChange As BeforeDocumentChangeEventHandler
    Public Event AfterDocumentChange As AfterDocumentChangeEventHandler
    Public Event PageDisplayed As PageDisplayedEventHandler
    Public Event ClickMenu As ClickMenuEventHandler

End Class
