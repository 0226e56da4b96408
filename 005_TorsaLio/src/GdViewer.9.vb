' Adds clipboard export, EXIF and IPTC tag queries and printing controls to the viewer control. It
' also defines private helper types for scrolling, progress display, shapes and event signatures.
' Image work goes through GdPictureBitmapManager using the Integer image ID held in m_NativeImage.
' Most results are stored in the shared m_Stat field that GetStat returns, so a status belongs to
' the latest call that wrote it. Print settings are forwarded to m_Printer, which keeps them until
' one of the four print paths hands it the current PDF or image and starts printing. The custom
' scroll bars keep their own page step apart from LargeChange and report the moves they make
' themselves through ScrollEx.
Imports System.Drawing.Printing

Partial Public Class GdViewer

    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Maps a 1-based index to one context-menu entry and disposes that entry; index 1 is mnframes
    ''' and 39 is mnMagnifier, and any value outside 1 to 39 matches no case and does nothing. The
    ''' numbering comes from the order of the Case list, so inserting an entry in the middle would
    ''' shift every later index that callers rely on.
    ''' </summary>
    Public Sub RemoveItemMenu(ByVal MenuItemIdx As Integer)
        Select Case MenuItemIdx
            Case 1 : Me.mnframes.Dispose()
            Case 2 : Me.mnfirstframe.Dispose()
            Case 3 : Me.mnpreviousframe.Dispose()
            Case 4 : Me.mnnextframe.Dispose()
            Case 5 : Me.mnlastframe.Dispose()
            Case 6 : Me.mnplaygif.Dispose()
            Case 7 : Me.mnstopgif.Dispose()
            Case 8 : Me.mnRotation.Dispose()
            Case 9 : Me.mn90.Dispose()
            Case 10 : Me.mn180.Dispose()
            Case 11 : Me.mn270.Dispose()
            Case 12 : Me.mnflipx.Dispose()
            Case 13 : Me.mn90flipx.Dispose()
            Case 14 : Me.mn180Flipx.Dispose()
            Case 15 : Me.mn270FlipX.Dispose()
            Case 16 : Me.mnscroll.Dispose()
            Case 17 : Me.mnclipboard.Dispose()
            Case 18 : Me.mnzoom.Dispose()
            Case 19 : Me.mnZoomin.Dispose()
            Case 20 : Me.mnzoomout.Dispose()
            Case 21 : Me.mnzoom100.Dispose()
            Case 22 : Me.mnzoomrect.Dispose()
            Case 23 : Me.mnzoomfit.Dispose()
            Case 24 : Me.mnzoomviewer.Dispose()
            Case 25 : Me.mnZoomwidth.Dispose()
            Case 26 : Me.mnZoomheight.Dispose()
            Case 27 : Me.mnmousemode.Dispose()
            Case 28 : Me.mnstandard.Dispose()
            Case 29 : Me.mnhandcursor.Dispose()
            Case 30 : Me.mnareaselection.Dispose()
            Case 31 : Me.mnautozoom.Dispose()
            Case 32 : Me.mnviewquality.Dispose()
            Case 33 : Me.mnautomatic.Dispose()
            Case 34 : Me.mnqualitylow.Dispose()
            Case 35 : Me.mnqualitybilinear.Dispose()
            Case 36 : Me.mnqualitybicubic.Dispose()
            Case 37 : Me.mnqualitybilinearhq.Dispose()
            Case 38 : Me.mnqualitybicubichq.Dispose()
            Case 39 : Me.mnMagnifier.Dispose()
        End Select
    End Sub

    'Copy the Current bitmap to the Clipboard
    Public Function CopyToClipboard() As GdPictureStatus
        ' The license check runs before any work; on failure the status becomes Aborted and is
        ' returned without touching the clipboard.
        If CheckLicenseImageViewer() = False Then
            m_Stat = GdPictureStatus.Aborted
            CopyToClipboard = m_Stat
            Exit Function
        End If
        ' Metafile documents are not copied; every other document type goes through the current
        ' native image.
        If m_DocumentType <> DocumentType.DocumentTypeMetaFile Then
            ' m_NativeImage is an Integer image ID (GetNativeImage returns it as Integer), so
            ' comparing with Nothing tests for 0, meaning no image is loaded.
            If m_NativeImage <> Nothing Then
                m_Stat = GdPictureBitmapManager.CopyToClipboard(m_NativeImage)
            End If
        Else
            m_Stat = GdPictureStatus.NotImplemented
        End If
        CopyToClipboard = m_Stat
    End Function

    'Copy part of the Current bitmap to the Clipboard
    Public Function CopyRegionToClipboard(ByVal SrcLeft As Integer, ByVal SrcTop As Integer, ByVal Width As Integer, ByVal Height As Integer) As GdPictureStatus
        ' Builds a temporary image from the region, copies it, then disposes it, so the caller is
        ' left owning nothing.
        Dim nImageID As Integer
        nImageID = Me.CopyRegionToGdPictureImage(SrcLeft, SrcTop, Width, Height)
        ' CopyRegionToGdPictureImage reports its outcome through m_Stat rather than its return
        ' value, so the shared status decides whether nImageID is usable; disposal happens only on
        ' this OK path.
        If m_Stat = GdPictureStatus.OK Then
            m_Stat = GdPictureBitmapManager.CopyToClipboard(nImageID)
            GdPictureBitmapManager.DisposeImage(nImageID)
        End If
        CopyRegionToClipboard = m_Stat
    End Function

    'Copy part of the Current bitmap to a GdPicture Image Object
    Public Function CopyRegionToGdPictureImage(ByVal SrcLeft As Integer, ByVal SrcTop As Integer, ByVal Width As Integer, ByVal Height As Integer) As Integer
        ' Starts at 0 so that when the source is a metafile, no image is loaded or a step fails,
        ' the function hands back 0 instead of an image ID.
        Dim nNewImageID As Integer
        nNewImageID = Nothing
        If CheckLicenseImageViewer() = False Then
            m_Stat = GdPictureStatus.Aborted
            CopyRegionToGdPictureImage = m_Stat
            Exit Function
        End If
        Dim PixelFormat As System.Drawing.Imaging.PixelFormat
        If m_DocumentType <> DocumentType.DocumentTypeMetaFile Then
            If m_NativeImage <> Nothing Then
                ' The source pixel format is read first and passed to the clone, so the copied
                ' area keeps the same format as the displayed image; if reading it fails the clone
                ' is skipped.
                m_Stat = GdPictureBitmapManager.GetGdPictureImagePixelFormat(m_NativeImage, PixelFormat)
                ' On success nNewImageID is a new image owned by the caller, who frees it with
                ' ReleaseGdPictureImage; the outcome is read through GetStat.
                If m_Stat = GdPictureStatus.OK Then m_Stat = GdPictureBitmapManager.CloneBitmapAreaI(SrcLeft, SrcTop, Width, Height, PixelFormat, m_NativeImage, nNewImageID)
            Else
                m_Stat = GdPictureStatus.GenericError
            End If
        Else
            m_Stat = GdPictureStatus.NotImplemented
        End If
        CopyRegionToGdPictureImage = nNewImageID
    End Function

    'ReleaseGdPictureImage releases the resource of an GdPicture Image.
    Public Function ReleaseGdPictureImage(ByVal ImageID As Integer) As GdPictureStatus
        ' Clears the shared status so the result reflects only this call.
        resetStatus()
        ' Only IDs the bitmap manager recognises are disposed; an unknown or already released ID
        ' yields InvalidParameter.
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = GdPictureBitmapManager.DisposeImage(ImageID)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        ReleaseGdPictureImage = m_Stat
    End Function

    'Get the Latest Operation Message
    Public Function GetStat() As GdPictureStatus
        ' Returns the status left by the most recent call that wrote m_Stat; the clipboard, tag
        ' and several print setters share this one field, so read it right after the call of
        ' interest.
        GetStat = m_Stat
    End Function

    ' Get the Number of Tag Properties available 
    Public Function TagCount() As Integer
        ' With no image the function returns 0 (Nothing for an Integer) and leaves m_Stat as it
        ' was; otherwise the bitmap manager fills in the count and its status is stored.
        If m_NativeImage = Nothing Then TagCount = Nothing : Exit Function
        TagCount = 0
        m_Stat = GdPictureBitmapManager.TagsCount(m_NativeImage, TagCount)
    End Function

    ' Get the Current image IPTC Tag Count 
    Public Function IPTCCount() As Integer
        ' Same pattern as TagCount but for IPTC entries: 0 without an image, otherwise the
        ' manager's count and status.
        If m_NativeImage = Nothing Then IPTCCount = Nothing : Exit Function
        IPTCCount = 0
        m_Stat = GdPictureBitmapManager.IPTCCount(m_NativeImage, IPTCCount)
    End Function

    'Get a Tag ID by its number Index (NoTag)
    Public Function TagGetID(ByVal TagNo As Integer) As Tags
        Dim PropertyItem As cGDIPPropertyItem
        If m_NativeImage = Nothing Then TagGetID = Nothing : Exit Function
        Dim k As Integer, ID As Integer
        If m_NativeImage <> Nothing Then
            ' TagCount also rewrites m_Stat, so after this call GetStat reports the count lookup,
            ' not the property read.
            k = TagCount()
            ' Tag numbers are 1-based and must lie within 1 to k; for example with k = 5, TagNo 5
            ' reads the last property, while TagNo 0 or 6 yields ID 0 cast to Tags.
            If k >= TagNo And TagNo > 0 Then
                PropertyItem = GdPictureBitmapManager.PropertyItem(m_NativeImage, TagNo, k)
                ID = PropertyItem.ID
            Else
                ID = 0
            End If
        Else
            ID = 0
        End If
        TagGetID = CType(ID, Tags)
    End Function

    'Get an IPTC Tag Property by its number Index (NoTag)
    Public Function IPTCGetID(ByVal TagNo As Integer) As IPTCTags
        ' No range check is done here; TagNo goes straight to the bitmap manager, and its status
        ' lands in m_Stat.
        If m_NativeImage = Nothing Then IPTCGetID = Nothing : Exit Function
        Dim IPTCID As IPTCTags
        IPTCID = Nothing
        m_Stat = GdPictureBitmapManager.IPTCGetID(m_NativeImage, TagNo, IPTCID)
        IPTCGetID = IPTCID
    End Function

    ' Get the Tag name as String by its number Index (NoTag)
    Public Function TagGetName(ByVal TagNo As Integer) As String
        If m_NativeImage = Nothing Then TagGetName = "" : Exit Function
        Dim k As Integer
        Dim sString As String
        sString = ""
        If m_NativeImage <> Nothing Then
            k = TagCount()
            ' Uses the same 1 to k range as TagGetID; out-of-range numbers leave the empty string
            ' in place.
            If k >= TagNo And TagNo > 0 Then
                Dim PropertyItem As cGDIPPropertyItem = GdPictureBitmapManager.PropertyItem(m_NativeImage, TagNo, k)
                sString = PropertyItem.GetName
            End If
        End If
        TagGetName = sString
    End Function

    ' Get the Tag Value as String by its number Index (NoTag)
    Public Function TagGetValueString(ByVal TagNo As Integer) As String
        ' Unlike the IPTC counterpart, this path does not write m_Stat, so GetStat still shows the
        ' previous operation.
        If m_NativeImage = Nothing Then TagGetValueString = "" : Exit Function
        Dim sString As String
        sString = GdPictureBitmapManager.TagGetValueString(m_NativeImage, TagNo)
        TagGetValueString = sString
    End Function

    ' Get an IPTC Tag Value as String by its number Index (NoTag)
    Public Function IPTCGetValueString(ByVal TagNo As Integer) As String
        If m_NativeImage = Nothing Then IPTCGetValueString = "" : Exit Function
        Dim sStrings As String = ""
        ' The value comes back through the ByRef string, and the manager's status is kept in
        ' m_Stat.
        m_Stat = GdPictureBitmapManager.IPTCGetValueString(Me.m_NativeImage, TagNo, sStrings)
        IPTCGetValueString = sStrings
    End Function

    ' Get the Printer color mode
    Public Function PrintGetColorMode() As PrinterColorMode
        ' The Print members forward to m_Printer, which holds the print settings between calls; of
        ' this get and set pair, only the setter records a status.
        PrintGetColorMode = m_Printer.GetColorMode()
    End Function

    ' Set the printer color mode
    Public Sub PrintSetColorMode(ByVal ColorMode As PrinterColorMode)
        m_Stat = m_Printer.SetColorMode(ColorMode)
    End Sub

    ' Get the Document Name
    Public Function PrintGetDocumentName() As String
        PrintGetDocumentName = m_Printer.DocumentName
    End Function

    ' Set the Document Name
    Public Sub PrintSetDocumentName(ByVal DocumentName As String)
        m_Printer.DocumentName = DocumentName
    End Sub

    Public Sub PrintSetShowPrintingProgress(ByVal Show As Boolean)
        ' The printer object stores the inverse flag, so passing True clears HidePrintProgress.
        m_Printer.HidePrintProgress = Not Show
    End Sub

    ' Set the Printer PaperBin ( Manual Paperfeed, TractorFeed )
    Public Function PrintSetPaperBin(ByVal PaperBin As Integer) As Boolean
        ' Two overloads accept either a raw bin number or a PaperSource; both return whatever
        ' m_Printer.SetPaperBin reports.
        PrintSetPaperBin = m_Printer.SetPaperBin(PaperBin)
    End Function

    Public Function PrintSetPaperBin(ByVal PaperBin As PaperSource) As Boolean
        PrintSetPaperBin = m_Printer.SetPaperBin(PaperBin)
    End Function

    ' Get the Printer PaperBin 
    Public Function PrintGetPaperBin() As Integer
        PrintGetPaperBin = m_Printer.GetPaperBin()
    End Function

    ' Set the Print From and To Page 
    ' parameters: Start Page No, Last Page No
    Public Sub PrintSetFromToPage(ByVal FromPage As Integer, ByVal ToPage As Integer)
        ' The page range is stored on m_Printer and applies to the next print call.
        m_Printer.SetFromToPage(FromPage, ToPage)
    End Sub

    ' Get the Print Quality
    Public Function PrintGetQuality() As PrintQuality
        PrintGetQuality = m_Printer.GetQuality
    End Function

    ' Set the Print Quality
    Public Sub PrintSetQuality(ByVal Quality As PrintQuality)
        m_Printer.SetQuality(Quality)
    End Sub

    ' Get the latest Operation Status
    Public Function PrintGetStat() As GdPictureStatus
        ' Reads the printer object's own status, which is separate from the viewer's m_Stat
        ' returned by GetStat.
        PrintGetStat = m_Printer.GetPrinterStat
    End Function

    Public Sub PrintForcePdfDpiRendering(ByVal DPI As Integer)
        ' The value goes into ForceMaxPdfDpiRendering on the printer object, which is then in
        ' place for the next print call.
        m_Printer.ForceMaxPdfDpiRendering = DPI
    End Sub

    ''' <summary>
    ''' The count is a Short, the same type as PrinterSettings.Copies.
    ''' </summary>
    Public Sub PrintSetCopies(ByVal Copies As Short)
        m_Printer.SetCopies(Copies)
    End Sub

    Public Function PrintGetCopies() As Short
        PrintGetCopies = m_Printer.GetCopies()
    End Function

    Public Sub PrintSetDuplexMode(ByVal DuplexMode As System.Drawing.Printing.Duplex)
        m_Printer.SetDuplexMode(DuplexMode)
    End Sub

    Public Function PrintGetDuplexMode() As System.Drawing.Printing.Duplex
        PrintGetDuplexMode = m_Printer.GetDuplexMode()
    End Function

    Public Sub PrintSetOrientation(ByVal Orientation As PrinterOrientation)
        ' Only 1 and 2 are forwarded; any other value is ignored, and nothing reports the
        ' rejection.
        If Orientation >= 1 And Orientation <= 2 Then m_Printer.SetOrientation(Orientation)
    End Sub

    Public Function PrintGetOrientation() As PrinterOrientation
        PrintGetOrientation = CType(m_Printer.GetOrientation, PrinterOrientation)
    End Function

    ' Get the Printer Device Name
    Public Function PrintGetActivePrinter() As String
        ' Reports the name returned by m_Printer.GetDefaultPrinter.
        PrintGetActivePrinter = m_Printer.GetDefaultPrinter()
    End Function

    Public Function PrintSetActivePrinter(ByVal PrinterName As String) As Boolean
        ' Returns whether m_Printer.SelectPrinter accepted the name.
        PrintSetActivePrinter = m_Printer.SelectPrinter(PrinterName)
    End Function

    ' Get the Number of Printer Devices Installed
    Public Function PrintGetPrintersCount() As Integer
        PrintGetPrintersCount = m_Printer.GetPrintersCount()
    End Function

    ' Get the Name of a Printer Device by its number index
    Public Function PrintGetPrinterName(ByVal PrinterNo As Integer) As String
        ' Pairs with PrintGetPrintersCount; the accepted index range is whatever
        ' m_Printer.GetPrinterName allows.
        PrintGetPrinterName = m_Printer.GetPrinterName(PrinterNo)
    End Function

    ' Open the Windows Printer Dialog
    Public Function PrintDialog() As Boolean
        ' Uses this control as the dialog owner.
        PrintDialog = PrintDialog(Me)
    End Function

    Public Sub PrintSetPrinterSettings(ByVal PS As PrinterSettings)
        ' PageCount is read at call time, so settings applied before a document is loaded travel
        ' with the count as it was then.
        m_Printer.SetPrinterSettings(PS, Me.PageCount)
    End Sub

    Public Function PrintGetPrinterSettings() As PrinterSettings
        PrintGetPrinterSettings = m_Printer.GetPrinterSettings()
    End Function

    ' Open the Windows Printer Dialog
    Public Function PrintDialog(ByVal owner As IWin32Window) As Boolean
        ' SaveAnnotationsToPage runs before the document is handed to m_Printer, so whatever it
        ' writes to the page is in place when printing starts. The next steps set the form-field
        ' flag, choose PDF or image mode from the document type and pass the matching native
        ' document; PrintDialogFit, Print and PrintFit repeat these steps in the same order.
        SaveAnnotationsToPage()
        m_Printer.RenderFormFields = Me.m_PdfDisplayFormField
        ' PDF mode is derived again on every print call, so a document switch between prints is
        ' picked up without extra setup.
        m_Printer.PDFMode = (m_DocumentType = DocumentType.DocumentTypePDF)
        If (m_Printer.PDFMode) Then
            m_Printer.SetNativePDF(GetNativePDF())
        Else
            m_Printer.SetNativeImage(m_NativeImage)
        End If
        ' The second argument is False here and True in PrintDialogFit, which is the only
        ' difference between the two dialog paths; m_RenderGdPictureAnnots is passed as the last
        ' argument.
        PrintDialog = m_Printer.PrintImageDialog(owner, False, , , , , Me.m_RenderGdPictureAnnots)
    End Function

    Public Function PrintDialogFit() As Boolean
        ' Uses this control as the dialog owner.
        PrintDialogFit = PrintDialogFit(Me)
    End Function

    Public Function PrintDialogFit(ByVal owner As IWin32Window) As Boolean
        SaveAnnotationsToPage()
        m_Printer.RenderFormFields = Me.m_PdfDisplayFormField
        m_Printer.PDFMode = (m_DocumentType = DocumentType.DocumentTypePDF)
        If (m_Printer.PDFMode) Then
            m_Printer.SetNativePDF(GetNativePDF())
        Else
            m_Printer.SetNativeImage(m_NativeImage)
        End If
        ' Same preparation as PrintDialog, but True is passed as the second argument.
        PrintDialogFit = m_Printer.PrintImageDialog(owner, True, , , , , Me.m_RenderGdPictureAnnots)
    End Function

    ' Print the Image with the Default Printer
    Public Sub Print()
        SaveAnnotationsToPage()
        m_Printer.RenderFormFields = Me.m_PdfDisplayFormField
        m_Printer.PDFMode = (m_DocumentType = DocumentType.DocumentTypePDF)
        If (m_Printer.PDFMode) Then
            m_Printer.SetNativePDF(GetNativePDF())
        Else
            m_Printer.SetNativeImage(m_NativeImage)
        End If
        ' Prints without a dialog; False here versus True in PrintFit is the only difference
        ' between the two direct print paths.
        m_Printer.PrintImage(False, Me.m_RenderGdPictureAnnots)
    End Sub

    Public Sub PrintInterop()
        ' Forwards to Print with no extra setup.
        Print()
    End Sub

    Public Sub PrintFit()
        SaveAnnotationsToPage()
        m_Printer.RenderFormFields = Me.m_PdfDisplayFormField
        m_Printer.PDFMode = (m_DocumentType = DocumentType.DocumentTypePDF)
        If (m_Printer.PDFMode) Then
            m_Printer.SetNativePDF(GetNativePDF())
        Else
            m_Printer.SetNativeImage(m_NativeImage)
        End If
        m_Printer.PrintImage(True, Me.m_RenderGdPictureAnnots)
    End Sub

    Public Sub PrintSetStdPaperSize(ByVal PaperSize As Integer)
        ' Paper size codes below 1 are ignored without any status.
        If PaperSize >= 1 Then m_Printer.SetPaperSize(PaperSize)
    End Sub

    Public Sub PrintSetPaperSize(ByVal PaperSize As Printing.PaperSize)
        m_Printer.SetPaperSize(PaperSize)
    End Sub

    Public Sub PrintSetUserPaperSize(ByVal PaperWidth As Single, ByVal PaperHeight As Single)
        m_Printer.SetUserPaperSize(PaperWidth, PaperHeight)
    End Sub

    Public Function PrintGetPaperHeight() As Single
        ' Converted to Single for callers, as is the paper width below.
        PrintGetPaperHeight = CSng(m_Printer.GetPaperHeight)
    End Function

    Public Function PrintGetPaperWidth() As Single
        PrintGetPaperWidth = CSng(m_Printer.GetPaperWidth())
    End Function

    Public Function PrintGetAlignment() As PrintAlignment
        PrintGetAlignment = m_Printer.ImageAlignment
    End Function

    Public Sub PrintSetAlignment(ByVal ImageAlignment As PrintAlignment)
        ' Only values 0 to 9 reach m_Printer; anything else leaves the previous alignment in
        ' place.
        If ImageAlignment >= 0 And ImageAlignment <= 9 Then m_Printer.ImageAlignment = ImageAlignment
    End Sub

    Public Sub PrintSetAutoRotation(ByVal AutoRotation As Boolean)
        m_Printer.AutomaticRotation = AutoRotation
    End Sub

    Public Function PrintGetPaperSize() As Integer
        PrintGetPaperSize = m_Printer.GetpaperSize
    End Function

    Public Sub PrintGetMargins(ByRef LeftMargin As Single, ByRef TopMargin As Single)
        ' Both margins come back through the ByRef arguments.
        m_Printer.GetMargins(LeftMargin, TopMargin)
    End Sub

    'Note: The purpose of this function is only for testing purposes. Please do not use it in your project

    Public Function SupportFunc(
              ByVal SupportID As Integer,
                   ByVal ImageID As Integer,
                         ByRef ParamDouble1 As Double,
                               ByRef ParamDouble2 As Double,
                                     ByRef ParamDouble3 As Double,
                                           ByRef ParamInteger1 As Integer,
                                                 ByRef ParamInteger2 As Integer,
                                                       ByRef ParamInteger3 As Integer,
                                                             ByRef sParamString1 As String,
                                                                   ByRef sParamString2 As String,
                                                                         ByRef sParamString3 As String) As GdPictureStatus

        ' The Select has no cases, so every ByRef argument is left as passed and the function
        ' returns whatever m_Stat already holds.
        Select Case SupportID
        End Select
        SupportFunc = m_Stat
    End Function

    Private Sub GdViewer_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
    End Sub
    Private Sub GdViewer_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
    End Sub
    Private Sub GdViewer_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
    End Sub

    Friend Function GetNativePDF() As GdPicturePDF
        ' Friend accessor used by the print paths to hand the loaded PDF to m_Printer.
        GetNativePDF = m_NativePdf
    End Function

    Friend Function GetNativeImage() As Integer
        GetNativeImage = m_NativeImage
    End Function

    Private Sub resetStatus()
        ' Used by ReleaseGdPictureImage so its result does not carry a status left over from an
        ' earlier call.
        m_Stat = GdPictureStatus.OK
    End Sub

    Private Sub GdViewer_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave
        ' Clears the magnifier once the pointer leaves the control.
        ClearMagnifier()
    End Sub

    Private Sub GdViewer_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
        ' Both drag handlers check m_AllowDropFile; when it is False, DragEnter leaves the effect
        ' at None, so Windows Forms does not raise DragDrop at all.
        If Me.m_AllowDropFile Then
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                Dim strDataString As String() = CType(e.Data.GetData(DataFormats.FileDrop), String())
                ' Only the first dropped path is raised; when several files are dropped, the rest
                ' are ignored.
                RaiseEvent DropFile(strDataString(0))
            End If
        End If
    End Sub

    Private Sub GdViewer_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
        If Me.m_AllowDropFile Then
            ' Any data other than a file list keeps the default effect, so the drop is refused.
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then e.Effect = DragDropEffects.All
        End If
    End Sub

    ''' <summary>
    ''' Progress bar that paints a centred text label over itself after each paint.
    ''' </summary>
    Private NotInheritable Class ProgressBarEx
        Inherits ProgressBar

        Public Sub New()
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            ' The base paint runs first, so the label is drawn on top of the bar instead of being
            ' painted over.
            MyBase.WndProc(m)
            If Not Me.IsDisposed Then
                Select Case m.Msg
                    Case &HF 'WM_PAINT
                        Dim strPercentage As String = CInt(DEFAULT_ZOOM_MAX / Maximum * Value).ToString.Trim & "%"
                        Using g As Graphics = CreateGraphics()
                            ' The label is centred by measuring the string in the default font and
                            ' subtracting half its width and height from the control's midpoint.
                            g.DrawString(strPercentage, SystemFonts.DefaultFont, Brushes.Black, New PointF(CSng(Me.Width / 2 - g.MeasureString(strPercentage, SystemFonts.DefaultFont).Width / 2), CSng(Me.Height / 2 - g.MeasureString(strPercentage, SystemFonts.DefaultFont).Height / 2)))
                        End Using
                End Select
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Vertical scroll bar whose page step, LargeChangeEx, is kept apart from LargeChange, which
    ''' Recalc sets to the visible extent so that the thumb size is right. The moves made in WndProc
    ''' are reported through ScrollEx.
    ''' </summary>
    Private NotInheritable Class VScrollBarEx
        Inherits VScrollBar

        Public Event ScrollEx(ByVal newValue As Integer)

        ''' <summary>
        ''' All four fields start at 1, so the bar has a nonzero step and extent before the owner
        ''' sets them.
        ''' </summary>
        Protected m_SmallChangeEx As Integer = 1
        Protected m_LargeChangeEx As Integer = 1
        Protected m_ViewableEx As Integer = 1
        Protected m_MaximumEx As Integer = 1

        Public Property SmallChangeEx As Integer
            Get
                Return m_SmallChangeEx
            End Get
            Set(value As Integer)
                m_SmallChangeEx = value
                ' The line step is mirrored into the base SmallChange, so the base arrow scrolling
                ' uses the same amount.
                Me.SmallChange = m_SmallChangeEx
            End Set
        End Property

        Public Property LargeChangeEx As Integer
            Get
                Return m_LargeChangeEx
            End Get
            Set(value As Integer)
                ' Kept only in the field; LargeChange stays as the visible extent, and the page
                ' handling in OnScroll and WndProc reads this value instead.
                m_LargeChangeEx = value
            End Set
        End Property

        Public Property ViewableEx As Integer
            Get
                Return m_ViewableEx
            End Get
            Set(value As Integer)
                m_ViewableEx = value
                ' Changing the visible extent recomputes Maximum and LargeChange.
                Recalc()
            End Set
        End Property

        Public Property MaximumEx As Integer
            Get
                Return m_MaximumEx
            End Get
            Set(value As Integer)
                ' A zero or negative maximum disables the bar, which happens when there is no
                ' extra content to scroll to.
                Me.Enabled = (value > 0)
                m_MaximumEx = value
                Me.LargeChange = Me.Height
                Recalc()
            End Set
        End Property

        Protected Sub Recalc()
            ' Maximum is the content maximum plus the visible extent, and LargeChange holds the
            ' visible extent so the thumb reflects it. For example, MaximumEx 900 and
            ' ViewableEx 300 give Maximum 1200.
            Me.Maximum = MaximumEx + m_ViewableEx
            Me.LargeChange = Me.ViewableEx
        End Sub

        ''' <summary>
        ''' Mono pages the bar itself by LargeChange (the visible extent) and never hands the page
        ''' codes to WndProc, so a track click takes the LargeChangeEx step, clamped as there.
        ''' </summary>
        Protected Overrides Sub OnScroll(se As ScrollEventArgs)
            If se.Type = ScrollEventType.LargeIncrement Then se.NewValue = Math.Min(Me.Value + LargeChangeEx, Me.Maximum - Me.LargeChange)
            If se.Type = ScrollEventType.LargeDecrement Then se.NewValue = Math.Max(Me.Value - LargeChangeEx, 0)
            MyBase.OnScroll(se)
        End Sub

        Public Property ValueEx As Integer
            Get
                Return Me.Value
            End Get
            Set(value As Integer)
                ' Clamps to the bar's range before assigning, because the base Value setter throws
                ' for values outside Minimum to Maximum; for example, -5 becomes 0 and 1500 with
                ' Maximum 1200 becomes 1200.
                Me.Value = Math.Min(Math.Max(value, Me.Minimum), Me.Maximum)
            End Set
        End Property

        ''' <summary>
        ''' The base handler is not called, so the bar raises no MouseWheel event of its own.
        ''' </summary>
        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            If Not Me.IsDisposed Then
                Select Case m.Msg
                    ' One message code is handled here; every other message, and every message
                    ' after disposal, goes to the base.
                    Case &H2115
                        ' Codes 0 to 3 step back by SmallChangeEx, forward by SmallChange, back by
                        ' LargeChangeEx and forward by LargeChangeEx. Each sets Value and raises
                        ' ScrollEx with the new position, and any other code goes to the base.
                        Select Case m.WParam.ToInt64
                            Case 0
                                Dim minP As Integer
                                ' Back steps stop at 0; with Value 3 and a step of 5, the new
                                ' value is 0 rather than -2.
                                If Me.Value - SmallChangeEx > 0 Then
                                    minP = Me.Value - SmallChangeEx
                                Else
                                    minP = 0
                                End If
                                Me.Value = minP
                                RaiseEvent ScrollEx(minP)
                            Case 1
                                Dim minP As Integer
                                If Me.Value + Me.SmallChange < Me.Maximum Then
                                    minP = Me.Value + Me.SmallChange
                                Else
                                    minP = Me.Maximum
                                End If
                                Me.Value = minP
                                RaiseEvent ScrollEx(minP)
                            Case 2
                                Dim minP As Integer
                                If Me.Value - LargeChangeEx > 0 Then
                                    minP = Me.Value - LargeChangeEx
                                Else
                                    minP = 0
                                End If
                                Me.Value = minP
                                RaiseEvent ScrollEx(minP)
                            Case 3
                                Dim minP As Integer
                                ' The forward page step keeps Value plus LargeChange within
                                ' Maximum; with Maximum 1200, LargeChange 300, LargeChangeEx 100
                                ' and Value 850, the sum 1250 is not below 1200, so Value becomes
                                ' 900.
                                If Me.Value + Me.LargeChange + LargeChangeEx < Me.Maximum Then
                                    minP = Me.Value + LargeChangeEx
                                Else
                                    minP = Me.Maximum - Me.LargeChange
                                End If
                                Me.Value = minP
                                RaiseEvent ScrollEx(minP)
                            Case Else
                                MyBase.WndProc(m)
                        End Select
                    Case Else
                        MyBase.WndProc(m)
                End Select
            Else
                MyBase.WndProc(m)
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Horizontal twin of VScrollBarEx with the same fields, properties and clamping rules; only
    ''' the message code handled in WndProc differs.
    ''' </summary>
    Private NotInheritable Class HScrollBarEx
        Inherits HScrollBar

        Public Event ScrollEx(ByVal newValue As Integer)

        Protected m_SmallChangeEx As Integer = 1
        Protected m_LargeChangeEx As Integer = 1
        Protected m_ViewableEx As Integer = 1
        Protected m_MaximumEx As Integer = 1

        Public Property SmallChangeEx As Integer
            Get
                Return m_SmallChangeEx
            End Get
            Set(value As Integer)
                m_SmallChangeEx = value
                Me.SmallChange = m_SmallChangeEx
            End Set
        End Property

        Public Property LargeChangeEx As Integer
            Get
                Return m_LargeChangeEx
            End Get
            Set(value As Integer)
                m_LargeChangeEx = value
            End Set
        End Property

        Public Property ViewableEx As Integer
            Get
                Return m_ViewableEx
            End Get
            Set(value As Integer)
                m_ViewableEx = value
                Recalc()
            End Set
        End Property

        Public Property MaximumEx As Integer
            Get
                Return m_MaximumEx
            End Get
            Set(value As Integer)
                ' As on the vertical bar, a maximum of 0 or less disables the bar.
                Me.Enabled = (value > 0)
                m_MaximumEx = value
                Me.LargeChange = Me.Height
                Recalc()
            End Set
        End Property

        Protected Sub Recalc()
            ' With MaximumEx 0 and ViewableEx 500, Maximum and LargeChange are both 500, so the
            ' thumb fills the track.
            Me.Maximum = MaximumEx + m_ViewableEx
            Me.LargeChange = Me.ViewableEx
        End Sub

        Protected Overrides Sub OnScroll(se As ScrollEventArgs)
            ' Track clicks use the LargeChangeEx step, capped so the view stays in range: Value
            ' 850, LargeChangeEx 100, Maximum 1200 and LargeChange 300 give Math.Min(950, 900) =
            ' 900, and a decrement from 40 gives Math.Max(-60, 0) = 0.
            If se.Type = ScrollEventType.LargeIncrement Then se.NewValue = Math.Min(Me.Value + LargeChangeEx, Me.Maximum - Me.LargeChange)
            If se.Type = ScrollEventType.LargeDecrement Then se.NewValue = Math.Max(Me.Value - LargeChangeEx, 0)
            MyBase.OnScroll(se)
        End Sub

        Public Property ValueEx As Integer
            Get
                Return Me.Value
            End Get
            Set(value As Integer)
                Me.Value = Math.Min(Math.Max(value, Me.Minimum), Me.Maximum)
            End Set
        End Property

        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            If Not Me.IsDisposed Then
                Select Case m.Msg
                    ' Mirrors the vertical handler; the same four codes apply with identical
                    ' clamping.
                    Case &H2114
                        Select Case m.WParam.ToInt64
                            Case 0
                                Dim minP As Integer
                                If Me.Value - SmallChangeEx > 0 Then
                                    minP = Me.Value - SmallChangeEx
                                Else
                                    minP = 0
                                End If
                                Me.Value = minP
                                RaiseEvent ScrollEx(minP)
                            Case 1
                                Dim minP As Integer
                                If Me.Value + Me.SmallChange < Me.Maximum Then
                                    minP = Me.Value + Me.SmallChange
                                Else
                                    minP = Me.Maximum
                                End If
                                Me.Value = minP
                                RaiseEvent ScrollEx(minP)
                            Case 2
                                Dim minP As Integer
                                If Me.Value - LargeChangeEx > 0 Then
                                    minP = Me.Value - LargeChangeEx
                                Else
                                    minP = 0
                                End If
                                Me.Value = minP
                                RaiseEvent ScrollEx(minP)
                            Case 3
                                Dim minP As Integer
                                If Me.Value + Me.LargeChange + LargeChangeEx < Me.Maximum Then
                                    minP = Me.Value + LargeChangeEx
                                Else
                                    minP = Me.Maximum - Me.LargeChange
                                End If
                                Me.Value = minP
                                RaiseEvent ScrollEx(minP)
                            Case Else
                                MyBase.WndProc(m)
                        End Select
                    Case Else
                        MyBase.WndProc(m)
                End Select
            Else
                MyBase.WndProc(m)
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Holds a rectangle's position and size as Double values together with a border color and
    ''' width, which default to black and 1.
    ''' </summary>
    Private NotInheritable Class GdViewerRectangle

        Private m_BorderColor As System.Drawing.Color = System.Drawing.Color.Black
        Private m_BorderWidth As Integer = 1
        Private m_Left As Double
        Private m_Top As Double
        Private m_Width As Double
        Private m_Height As Double

        Public Property BorderColor As System.Drawing.Color
            Get
                BorderColor = m_BorderColor
            End Get
            Set(value As System.Drawing.Color)
                m_BorderColor = value
            End Set
        End Property

        Public Property BorderWidth As Integer
            Get
                BorderWidth = m_BorderWidth
            End Get
            Set(value As Integer)
                m_BorderWidth = value
            End Set
        End Property

        Public Property Left As Double
            Get
                Left = m_Left
            End Get
            Set(value As Double)
                m_Left = value
            End Set
        End Property

        Public Property Top As Double
            Get
                Top = m_Top
            End Get
            Set(value As Double)
                m_Top = value
            End Set
        End Property

        Public Property Width As Double
            Get
                Width = m_Width
            End Get
            Set(value As Double)
                m_Width = value
            End Set
        End Property

        Public Property Height As Double
            Get
                Height = m_Height
            End Get
            Set(value As Double)
                m_Height = value
            End Set
        End Property

        ''' <summary>
        ''' Sets all four bounds in one call; negative widths or heights are not checked.
        ''' </summary>
        Public Sub SetBounds(ByVal nLeft As Double, ByVal nTop As Double, ByVal nWidth As Double, ByVal nHeight As Double)
            m_Left = nLeft
            m_Top = nTop
            m_Width = nWidth
            m_Height = nHeight
        End Sub

    End Class

    ''' <summary>
    ''' Describes one region on a page: Single bounds, a Name and ID, fill colors for the normal and
    ''' selected states, a border, a mix mode and flags for selection and editing.
    ''' </summary>
    Private Structure HRegion
        Public BgColor As System.Drawing.Color
        Public BgColorSelected As System.Drawing.Color
        Public Page As Integer
        Public Left As Single
        Public Top As Single
        Public Width As Single
        Public Height As Single
        Public Name As String
        Public ID As Integer
        Public MixMode As ForegroundMixMode
        Public Selected As Boolean
        Public BorderWidth As Integer
        Public BorderColor As System.Drawing.Color
        Public Editable As Boolean
    End Structure

    ''' <summary>
    ''' Pairs an action ID with the Double rectangle of a PDF link.
    ''' </summary>
    Private Structure PDFLink
        Public ActionID As Integer
        Public X As Double
        Public Y As Double
        Public Width As Double
        Public Height As Double
    End Structure

    ''' <summary>
    ''' Delegate types for the control's events; most take no arguments, or an annotation index,
    ''' page number or region ID.
    ''' </summary>
    Public Delegate Sub AfterDocumentChangeEventHandler()
    Public Delegate Sub AfterPrintPageEventHandler(ByVal Page As Integer, ByVal PageLeft As Integer)
    Public Delegate Sub AfterZoomChangeEventHandler()
    Public Delegate Sub AllAnnotationsDeletedEventHandler()
    Public Delegate Sub AnnotationAddedByUserEventHandler(ByVal AnnotationIdx As Integer)
    Public Delegate Sub AnnotationClickedEventHandler(ByVal AnnotationIdx As Integer)
    Public Delegate Sub AnnotationEndEditingTextEventHandler(ByVal AnnotationIdx As Integer)
    Public Delegate Sub AnnotationMovedEventHandler(ByVal AnnotationIdx As Integer)
    Public Delegate Sub AnnotationResizedEventHandler(ByVal AnnotationIdx As Integer)
    Public Delegate Sub AnnotationRotatedEventHandler(ByVal AnnotationIdx As Integer)
    Public Delegate Sub AnnotationSelectedEventHandler(ByVal AnnotationIdx As Integer)
    Public Delegate Sub AnnotationStartEditingTextEventHandler(ByVal AnnotationIdx As Integer)
    Public Delegate Sub BeforeAnnotationAddedByUserEventHandler(ByVal AnnotationIdx As Integer)
    Public Delegate Sub BeforeDocumentChangeEventHandler()
    Public Delegate Sub BeforePrintPageEventHandler(ByVal Page As Integer, ByVal PageLeft As Integer)
    Public Delegate Sub BeforeRotationEventHandler(ByVal Rotation As RotateFlipType)
    Public Delegate Sub BeforeZoomChangeEventHandler()
    Public Delegate Sub ClickMenuEventHandler(ByVal MenuItem As Integer)
    Public Delegate Sub DataReceivedEventHandler(ByVal PercentProgress As Single, ByVal SizeLeft As Integer, ByVal TotalLength As Integer)
    Public Delegate Sub DocumentClosedEventHandler()
    Public Delegate Sub DropFileEventHandler(ByVal File As String)
    Public Delegate Sub PageChangedEventHandler()
    Public Delegate Sub PageDisplayedEventHandler()
    ''' <summary>
    ''' The password is passed ByRef so a handler can supply it back to the control.
    ''' </summary>
    Public Delegate Sub PdfPasswordRequestEventHandler(ByRef PassWord As String)
    Public Delegate Sub RectEditedByUserEventHandler()
    Public Delegate Sub RegionEditedByUserEventHandler(ByVal RegionID As Integer)
    Public Delegate Sub RegionSelectedByUserEventHandler(ByVal RegionID As Integer)
    Public Delegate Sub RotationEventHandler(ByVal Rotation As RotateFlipType)
    Public Delegate Sub SavingProgressEventHandler(ByVal PageNo As Integer, ByVal PageCount As Integer)
    Public Delegate Sub ScrollViewerEventHandler()
    ''' <summary>
    ''' The two private delegates carry transfer results and progress; the private ended delegate
    ''' also carries the received bytes, which the public TransferEndedEventHandler does not expose.
    ''' </summary>
    Private Delegate Sub TransferEndedDelegate(ByVal status As GdPictureStatus, ByVal Data As Byte(), ByVal Download As Boolean)
    Public Delegate Sub TransferEndedEventHandler(ByVal status As GdPictureStatus, ByVal Download As Boolean)
    Private Delegate Sub TransferProgressDelegate(ByVal nPercentProgress As Integer, ByVal LeftToTransfer As Integer, ByVal TotalLength As Integer)

End Class
