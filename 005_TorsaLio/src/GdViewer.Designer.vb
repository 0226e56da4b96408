<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class GdViewer
    Inherits System.Windows.Forms.UserControl

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer


    Friend WithEvents TmQual As System.Windows.Forms.Timer
    Friend WithEvents shCorner As System.Windows.Forms.PictureBox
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
    Friend WithEvents mnMagnifier As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnviewquality As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnautomatic As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnqualitylow As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnqualitybilinear As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnqualitybicubic As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnqualitybilinearhq As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnqualitybicubichq As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mntrail As System.Windows.Forms.ToolStripSeparator
End Class
