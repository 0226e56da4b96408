Imports System.Runtime.InteropServices

Partial Public Class GdViewer
    Inherits System.Windows.Forms.UserControl

#Region "Update the designer"

    ''' <summary>
    ''' Required method for Designer support - do not modify
    ''' the contents of this method with the code editor.
    ''' </summary>
    <DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.mntrail = New System.Windows.Forms.ToolStripSeparator()
        Me.TmQual = New System.Windows.Forms.Timer(Me.components)
        Me.TmGifFire = New System.Windows.Forms.Timer(Me.components)
        Me.shCorner = New System.Windows.Forms.PictureBox()
        Me.GdViewerContextMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnframes = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnfirstframe = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnpreviousframe = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnnextframe = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnlastframe = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnplaygif = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnstopgif = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnRotation = New System.Windows.Forms.ToolStripMenuItem()
        Me.mn90 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mn180 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mn270 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnflipx = New System.Windows.Forms.ToolStripMenuItem()
        Me.mn90flipx = New System.Windows.Forms.ToolStripMenuItem()
        Me.mn180Flipx = New System.Windows.Forms.ToolStripMenuItem()
        Me.mn270FlipX = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnscroll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnclipboard = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnzoom = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnZoomin = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnzoomout = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnzoom100 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnzoomrect = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnzoomfit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnzoomviewer = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnZoomwidth = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnZoomheight = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnmousemode = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnstandard = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnhandcursor = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnareaselection = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnautozoom = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnMagnifier = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnviewquality = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnautomatic = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnqualitylow = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnqualitybilinear = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnqualitybicubic = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnqualitybilinearhq = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnqualitybicubichq = New System.Windows.Forms.ToolStripMenuItem()
        CType(Me.shCorner, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GdViewerContextMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'mntrail
        '
        Me.mntrail.Name = "mntrail"
        Me.mntrail.Size = New System.Drawing.Size(172, 6)
        '
        'TmQual
        '
        Me.TmQual.Interval = 1000
        '
        'TmGifFire
        '
        '
        'shCorner
        '
        Me.shCorner.BackColor = System.Drawing.Color.White
        Me.shCorner.Cursor = System.Windows.Forms.Cursors.Default
        Me.shCorner.ForeColor = System.Drawing.SystemColors.ControlText
        Me.shCorner.Location = New System.Drawing.Point(130, 130)
        Me.shCorner.Name = "shCorner"
        Me.shCorner.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.shCorner.Size = New System.Drawing.Size(17, 17)
        Me.shCorner.TabIndex = 3
        Me.shCorner.TabStop = False
        '
        'GdViewerContextMenu
        '
        Me.GdViewerContextMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnframes, Me.mnplaygif, Me.mnstopgif, Me.mnRotation, Me.mnscroll, Me.mnclipboard, Me.mnzoom, Me.mnmousemode, Me.mnviewquality})
        Me.GdViewerContextMenu.Name = "GdViewerContextMenu"
        Me.GdViewerContextMenu.Size = New System.Drawing.Size(178, 202)
        '
        'mnframes
        '
        Me.mnframes.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnfirstframe, Me.mnpreviousframe, Me.mnnextframe, Me.mnlastframe})
        Me.mnframes.Name = "mnframes"
        Me.mnframes.Size = New System.Drawing.Size(177, 22)
        Me.mnframes.Text = "Pages / Frames"
        '
        'mnfirstframe
        '
        Me.mnfirstframe.Name = "mnfirstframe"
        Me.mnfirstframe.Size = New System.Drawing.Size(148, 22)
        Me.mnfirstframe.Text = "Goto First"
        '
        'mnpreviousframe
        '
        Me.mnpreviousframe.Name = "mnpreviousframe"
        Me.mnpreviousframe.Size = New System.Drawing.Size(148, 22)
        Me.mnpreviousframe.Text = "Goto Previous"
        '
        'mnnextframe
        '
        Me.mnnextframe.Name = "mnnextframe"
        Me.mnnextframe.Size = New System.Drawing.Size(148, 22)
        Me.mnnextframe.Text = "Goto Next"
        '
        'mnlastframe
        '
        Me.mnlastframe.Name = "mnlastframe"
        Me.mnlastframe.Size = New System.Drawing.Size(148, 22)
        Me.mnlastframe.Text = "Goto Last"
        '
        'mnplaygif
        '
        Me.mnplaygif.Name = "mnplaygif"
        Me.mnplaygif.Size = New System.Drawing.Size(177, 22)
        Me.mnplaygif.Text = "Play Gif"
        '
        'mnstopgif
        '
        Me.mnstopgif.Name = "mnstopgif"
        Me.mnstopgif.Size = New System.Drawing.Size(177, 22)
        Me.mnstopgif.Text = "Stop GIF Animation"
        '
        'mnRotation
        '
        Me.mnRotation.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mn90, Me.mn180, Me.mn270, Me.mnflipx, Me.mn90flipx, Me.mn180Flipx, Me.mn270FlipX})
        Me.mnRotation.Name = "mnRotation"
        Me.mnRotation.Size = New System.Drawing.Size(177, 22)
        Me.mnRotation.Text = "Rotations - Flips"
        '
        'mn90
        '
        Me.mn90.Name = "mn90"
        Me.mn90.Size = New System.Drawing.Size(156, 22)
        Me.mn90.Text = "Rotate 90°"
        '
        'mn180
        '
        Me.mn180.Name = "mn180"
        Me.mn180.Size = New System.Drawing.Size(156, 22)
        Me.mn180.Text = "Rotate 180°"
        '
        'mn270
        '
        Me.mn270.Name = "mn270"
        Me.mn270.Size = New System.Drawing.Size(156, 22)
        Me.mn270.Text = "Rotate 270°"
        '
        'mnflipx
        '
        Me.mnflipx.Name = "mnflipx"
        Me.mnflipx.Size = New System.Drawing.Size(156, 22)
        Me.mnflipx.Text = "Flip X"
        '
        'mn90flipx
        '
        Me.mn90flipx.Name = "mn90flipx"
        Me.mn90flipx.Size = New System.Drawing.Size(156, 22)
        Me.mn90flipx.Text = "RotateFlip 90°"
        '
        'mn180Flipx
        '
        Me.mn180Flipx.Name = "mn180Flipx"
        Me.mn180Flipx.Size = New System.Drawing.Size(156, 22)
        Me.mn180Flipx.Text = "RotateFlip 180°"
        '
        'mn270FlipX
        '
        Me.mn270FlipX.Name = "mn270FlipX"
        Me.mn270FlipX.Size = New System.Drawing.Size(156, 22)
        Me.mn270FlipX.Text = "RotateFlip 270° "
        '
        'mnscroll
        '
        Me.mnscroll.Name = "mnscroll"
        Me.mnscroll.Size = New System.Drawing.Size(177, 22)
        Me.mnscroll.Text = "ScrollBars"
        '
        'mnclipboard
        '
        Me.mnclipboard.Name = "mnclipboard"
        Me.mnclipboard.Size = New System.Drawing.Size(177, 22)
        Me.mnclipboard.Text = "Copy to Clipboard"
        '
        'mnzoom
        '
        Me.mnzoom.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnZoomin, Me.mnzoomout, Me.mnzoom100, Me.mnzoomrect, Me.mnzoomfit, Me.mnzoomviewer, Me.mnZoomwidth, Me.mnZoomheight})
        Me.mnzoom.Name = "mnzoom"
        Me.mnzoom.Size = New System.Drawing.Size(177, 22)
        Me.mnzoom.Text = "Zoom"
        '
        'mnZoomin
        '
        Me.mnZoomin.Name = "mnZoomin"
        Me.mnZoomin.Size = New System.Drawing.Size(305, 22)
        Me.mnZoomin.Text = "Zoom in"
        '
        'mnzoomout
        '
        Me.mnzoomout.Name = "mnzoomout"
        Me.mnzoomout.Size = New System.Drawing.Size(305, 22)
        Me.mnzoomout.Text = "Zoom out"
        '
        'mnzoom100
        '
        Me.mnzoom100.Name = "mnzoom100"
        Me.mnzoom100.Size = New System.Drawing.Size(305, 22)
        Me.mnzoom100.Text = "Zoom 100%"
        '
        'mnzoomrect
        '
        Me.mnzoomrect.Name = "mnzoomrect"
        Me.mnzoomrect.Size = New System.Drawing.Size(305, 22)
        Me.mnzoomrect.Text = "Zoom to selected area"
        '
        'mnzoomfit
        '
        Me.mnzoomfit.Name = "mnzoomfit"
        Me.mnzoomfit.Size = New System.Drawing.Size(305, 22)
        Me.mnzoomfit.Text = "Fit image to viewer (keep aspect ratio)"
        '
        'mnzoomviewer
        '
        Me.mnzoomviewer.Name = "mnzoomviewer"
        Me.mnzoomviewer.Size = New System.Drawing.Size(305, 22)
        Me.mnzoomviewer.Text = "Fit image to viewer (don't keep aspect ratio)"
        '
        'mnZoomwidth
        '
        Me.mnZoomwidth.Name = "mnZoomwidth"
        Me.mnZoomwidth.Size = New System.Drawing.Size(305, 22)
        Me.mnZoomwidth.Text = "Fit image to viewer width"
        '
        'mnZoomheight
        '
        Me.mnZoomheight.Name = "mnZoomheight"
        Me.mnZoomheight.Size = New System.Drawing.Size(305, 22)
        Me.mnZoomheight.Text = "Fit image to viewer height"
        '
        'mnmousemode
        '
        Me.mnmousemode.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnstandard, Me.mnhandcursor, Me.mnareaselection, Me.mnautozoom, Me.mnMagnifier})
        Me.mnmousemode.Name = "mnmousemode"
        Me.mnmousemode.Size = New System.Drawing.Size(177, 22)
        Me.mnmousemode.Text = "Mouse Mode"
        '
        'mnstandard
        '
        Me.mnstandard.Name = "mnstandard"
        Me.mnstandard.Size = New System.Drawing.Size(177, 22)
        Me.mnstandard.Text = "Nothing"
        '
        'mnhandcursor
        '
        Me.mnhandcursor.Name = "mnhandcursor"
        Me.mnhandcursor.Size = New System.Drawing.Size(177, 22)
        Me.mnhandcursor.Text = "Hand Pan Tool"
        '
        'mnareaselection
        '
        Me.mnareaselection.Name = "mnareaselection"
        Me.mnareaselection.Size = New System.Drawing.Size(177, 22)
        Me.mnareaselection.Text = "Area Selection Tool"
        '
        'mnautozoom
        '
        Me.mnautozoom.Name = "mnautozoom"
        Me.mnautozoom.Size = New System.Drawing.Size(177, 22)
        Me.mnautozoom.Text = "Area Zooming Tool"
        '
        'mnMagnifier
        '
        Me.mnMagnifier.Name = "mnMagnifier"
        Me.mnMagnifier.Size = New System.Drawing.Size(177, 22)
        Me.mnMagnifier.Text = "Magnifier Tool"
        '
        'mnviewquality
        '
        Me.mnviewquality.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnautomatic, Me.mntrail, Me.mnqualitylow, Me.mnqualitybilinear, Me.mnqualitybicubic, Me.mnqualitybilinearhq, Me.mnqualitybicubichq})
        Me.mnviewquality.Name = "mnviewquality"
        Me.mnviewquality.Size = New System.Drawing.Size(177, 22)
        Me.mnviewquality.Text = "Viewer Quality"
        '
        'mnautomatic
        '
        Me.mnautomatic.Name = "mnautomatic"
        Me.mnautomatic.Size = New System.Drawing.Size(175, 22)
        Me.mnautomatic.Text = "Automatic"
        '
        'mnqualitylow
        '
        Me.mnqualitylow.Name = "mnqualitylow"
        Me.mnqualitylow.Size = New System.Drawing.Size(175, 22)
        Me.mnqualitylow.Text = "Quality Low"
        '
        'mnqualitybilinear
        '
        Me.mnqualitybilinear.Name = "mnqualitybilinear"
        Me.mnqualitybilinear.Size = New System.Drawing.Size(175, 22)
        Me.mnqualitybilinear.Text = "Quality Bilinear"
        '
        'mnqualitybicubic
        '
        Me.mnqualitybicubic.Name = "mnqualitybicubic"
        Me.mnqualitybicubic.Size = New System.Drawing.Size(175, 22)
        Me.mnqualitybicubic.Text = "Quality Bicubic"
        '
        'mnqualitybilinearhq
        '
        Me.mnqualitybilinearhq.Name = "mnqualitybilinearhq"
        Me.mnqualitybilinearhq.Size = New System.Drawing.Size(175, 22)
        Me.mnqualitybilinearhq.Text = "Quality Bilinear HQ"
        '
        'mnqualitybicubichq
        '
        Me.mnqualitybicubichq.Name = "mnqualitybicubichq"
        Me.mnqualitybicubichq.Size = New System.Drawing.Size(175, 22)
        Me.mnqualitybicubichq.Text = "Quality Bicubic HQ"
        '
        'GdViewer
        '
        Me.BackColor = System.Drawing.Color.Black
        Me.Controls.Add(Me.shCorner)
        Me.DoubleBuffered = True
        Me.ForeColor = System.Drawing.Color.Black
        Me.Name = "GdViewer"
        CType(Me.shCorner, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GdViewerContextMenu.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
#End Region

End Class
