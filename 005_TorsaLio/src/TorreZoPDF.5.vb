Imports TorsaLio.Internal
Imports TorsaLio.Internal.Formatting
Imports TorsaLio.Internal.PDF
Imports TorsaLio.Internal.PDF.Security
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Partial Public NotInheritable Class GdPicturePDF
    Implements IDisposable
    ''' <summary>
    ''' Declared WithEvents so that handlers elsewhere in this partial class can receive events from
    ''' the printer object.
    ''' </summary>
    Private WithEvents m_Printer As New cPrinter
    ''' <summary>
    ''' Holds objects by reference. An object's public ID is its list position plus m_FirstObjectID.
    ''' </summary>
    Private m_ObjectCollector As List(Of Object)
    ''' <summary>
    ''' Random base for collector IDs, between 1 and 99999. Because it is at least 1, the -1
    ''' returned for Nothing can never be a valid ID.
    ''' </summary>
    Private m_FirstObjectID As Integer
    ''' <summary>
    ''' Set after the first Dispose, so that later calls release nothing twice.
    ''' </summary>
    Private m_Disposed As Boolean
    ''' <summary>
    ''' Retrieves the color of the annotation at specified zero-based index.
    ''' Return value is undefined if the annotation isn't a Square, Circle, Underline or Line annotation.
    ''' </summary>
    ''' <param name="AnnotationIdx">Zero-based index value of the annotation.</param>
    ''' <returns>A System.Drawing.Color Structure</returns>
    Public Function GetAnnotationColor(ByVal AnnotationIdx As Integer) As Color
        Dim c As Color
        ' Only the color getter checks the PDF license. On failure it returns Nothing, which for
        ' the Color structure is the default (empty) Color.
        If modUnlock.CheckLicensePDF(True, False) = False Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return Nothing
        Else
            If Me.HasNativePDF Then
                If Me.CheckEncryption Then
                    ' The status is set to OK before the native call, and that call's own result
                    ' is not inspected.
                    m_Stat = TorreZoStatus.OK
                    m_NativePDF.GetAnnotationColor(AnnotationIdx, c)
                Else
                    m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
                End If
            Else
                m_Stat = TorreZoStatus.GenericError
            End If
        End If
        Return c
    End Function
    ''' <summary>
    ''' Sets the annotation color (specified using a System.Drawing.Color Structure).
    ''' This function works with Square, Circle, Underline and Line annotations and has no effect with other annotation types.
    ''' </summary>
    ''' <param name="AnnotationIdx">Zero-based index value of the annotation.</param>
    ''' <param name="Color">A System.Drawing.Color Structure. The alpha value is ignored.</param>
    ''' <returns>A TorreZoStatus Enumeration Value</returns>
    Public Function SetAnnotationColor(ByVal AnnotationIdx As Integer, ByVal Color As Color) As TorreZoStatus
        If Me.HasNativePDF Then
            If Me.CheckEncryption Then
                ' IIf evaluates both branches and returns Object. That is harmless here because
                ' both branches are constant status values and the native setter runs only once.
                m_Stat = IIf(m_NativePDF.SetAnnotationColor(AnnotationIdx, Color), TorreZoStatus.OK, TorreZoStatus.GenericError)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Sets the annotation color (specified with a red/green/blue triplet, each component is in the range of 0 to 255).
    ''' This function works with Square, Circle, Underline and Line annotations and has no effect with other annotation types.
    ''' </summary>
    ''' <param name="AnnotationIdx">Zero-based index value of the annotation.</param>
    ''' <param name="Red">An unsigned int (0..255)</param>
    ''' <param name="Green">An unsigned int (0..255)</param>
    ''' <param name="Blue">An unsigned int (0..255)</param>
    ''' <returns>A TorreZoStatus Enumeration Value</returns>
    Public Function SetAnnotationColor(ByVal AnnotationIdx As Integer, ByVal Red As Byte, ByVal Green As Byte, ByVal Blue As Byte) As TorreZoStatus
        If Me.HasNativePDF Then
            If Me.CheckEncryption Then
                ' FromArgb with three components sets alpha to 255. This matches the other
                ' overload, which ignores alpha.
                m_Stat = IIf(m_NativePDF.SetAnnotationColor(AnnotationIdx, Drawing.Color.FromArgb(Red, Green, Blue)), TorreZoStatus.OK, TorreZoStatus.GenericError)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Sets the annotation color (specified with a cyan/magenta/yellow/black quadruplet, each component is in the range of 0 to 255).
    ''' This function works with Square, Circle, Underline and Line annotations and has no effect with other annotation types.
    ''' </summary>
    ''' <param name="AnnotationIdx">Zero-based index value of the annotation.</param>
    ''' <param name="Cyan">An unsigned int (0..255)</param>
    ''' <param name="Magenta">An unsigned int (0..255)</param>
    ''' <param name="Yellow">An unsigned int (0..255)</param>
    ''' <param name="Black">An unsigned int (0..255)</param>
    ''' <returns>A TorreZoStatus Enumeration Value</returns>
    Public Function SetAnnotationColor(ByVal AnnotationIdx As Integer, ByVal Cyan As Byte, ByVal Magenta As Byte, _
                                       ByVal Yellow As Byte, ByVal Black As Byte) As TorreZoStatus
        If Me.HasNativePDF Then
            If Me.CheckEncryption Then
                ' The CMYK components are passed through as raw bytes with no conversion to RGB.
                m_Stat = IIf(m_NativePDF.SetAnnotationColor(AnnotationIdx, Cyan, Magenta, Yellow, Black), TorreZoStatus.OK, TorreZoStatus.GenericError)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Retrieves the annotation title (not supported by some annotation types) at specified zero-based index.
    ''' </summary>
    ''' <param name="AnnotationIdx">Zero-based index value of the annotation.</param>
    ''' <returns>A String</returns>
    Public Function GetAnnotationTitle(ByVal AnnotationIdx As Integer) As String
        ' Starts empty, so an empty string comes back when there is no document or it cannot be
        ' read.
        Dim sAnnotationTitle As String = ""
        If Me.HasNativePDF Then
            If Me.CheckEncryption Then
                m_Stat = TorreZoStatus.OK
                m_NativePDF.GetAnnotationTitle(AnnotationIdx, sAnnotationTitle)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return sAnnotationTitle
    End Function
    ''' <summary>
    ''' Sets the title of the annotation at specified zero-based index (not supported by some annotation types).
    ''' </summary>
    ''' <param name="AnnotationIdx">Zero-based index value of the annotation.</param>
    ''' <param name="Title">A String to define a new title for the annotation.</param>
    ''' <returns>A TorreZoStatus Enumeration Value</returns>
    Public Function SetAnnotationTitle(ByVal AnnotationIdx As Integer, ByVal Title As String) As TorreZoStatus
        If Me.HasNativePDF Then
            If Me.CheckEncryption Then
                m_Stat = IIf(m_NativePDF.SetAnnotationTitle(AnnotationIdx, Title), TorreZoStatus.OK, TorreZoStatus.GenericError)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Retrieves the annotation subject (not supported by some annotation types) at specified zero-based index.
    ''' </summary>
    ''' <param name="AnnotationIdx">Zero-based index value of the annotation.</param>
    ''' <returns>A String</returns>
    Public Function GetAnnotationSubject(ByVal AnnotationIdx As Integer) As String
        Dim sAnnotationSubject As String = ""
        If Me.HasNativePDF Then
            If Me.CheckEncryption Then
                m_Stat = TorreZoStatus.OK
                m_NativePDF.GetAnnotationSubject(AnnotationIdx, sAnnotationSubject)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return sAnnotationSubject
    End Function
    ''' <summary>
    ''' Sets the subject of the annotation at specified zero-based index (not supported by some annotation types).
    ''' </summary>
    ''' <param name="AnnotationIdx">Zero-based index value of the annotation.</param>
    ''' <param name="Subject">A String to define a new subject for the annotation.</param>
    ''' <returns>A TorreZoStatus Enumeration Value</returns>
    Public Function SetAnnotationSubject(ByVal AnnotationIdx As Integer, ByVal Subject As String) As TorreZoStatus
        If Me.HasNativePDF Then
            If Me.CheckEncryption Then
                m_Stat = IIf(m_NativePDF.SetAnnotationSubject(AnnotationIdx, Subject), TorreZoStatus.OK, TorreZoStatus.GenericError)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Retrieves the current color mode of the printing device.
    ''' </summary>
    ''' <returns>A PrinterColorMode Enumeration Value</returns>
    Public Function PrintGetColorMode() As PrinterColorMode
        Return m_Printer.GetColorMode
    End Function
    ''' <summary>
    ''' Sets the current color mode of the printing device.
    ''' </summary>
    ''' <param name="ColorMode">A PrinterColorMode Enumeration Value.</param>
    Public Sub PrintSetColorMode(ByVal ColorMode As PrinterColorMode)
        m_Printer.SetColorMode(ColorMode)
    End Sub
    ''' <summary>
    ''' Retrieves the name of the printed image in the print sup-system queue.
    ''' </summary>
    ''' <returns>A String</returns>
    Public Function PrintGetDocumentName() As String
        Return m_Printer.DocumentName
    End Function
    ''' <summary>
    ''' Sets the name of the printed image in the print sup-system queue.
    ''' </summary>
    ''' <param name="DocumentName">A String</param>
    Public Sub PrintSetDocumentName(ByVal DocumentName As String)
        m_Printer.DocumentName = DocumentName
    End Sub
    ''' <summary>
    ''' Set this property to False to hide the progress dialog box displayed when an image is being printed.
    ''' </summary>
    ''' <param name="Show">A Boolean Value</param>
    Public Sub PrintSetShowPrintingProgress(ByVal Show As Boolean)
        ' The public flag means "show", while the printer stores "hide", so the value is inverted.
        m_Printer.HidePrintProgress = Not Show
    End Sub
    ''' <summary>
    ''' Change the current paper bin used by the printer.
    ''' </summary>
    ''' <param name="PaperBin">An Integer to specify the number of the new paper bin.</param>
    ''' <returns>A Boolean value</returns>
    ''' <remarks>Changing the paper bin doesn't work under MAC OS</remarks>
    Public Function PrintSetPaperBin(ByVal PaperBin As Integer) As Boolean
        Return m_Printer.SetPaperBin(PaperBin)
    End Function
    ''' <summary>
    ''' Change the current paper bin used by the printer.
    ''' </summary>
    ''' <param name="PaperBin">A PaperSource Value to specify the new paper bin.</param>
    ''' <returns>A Boolean value</returns>
    ''' <remarks>Changing the paper bin isn't supported under MAC OS</remarks>
    Public Function PrintSetPaperBin(ByVal PaperBin As Printing.PaperSource) As Boolean
        Return m_Printer.SetPaperBin(PaperBin)
    End Function
    ''' <summary>
    ''' Returns the current paper bin used by the printer.
    ''' </summary>
    ''' <returns>An Integer</returns>
    ''' <remarks>The function always returns -1 under MAC OS</remarks>
    Public Function PrintGetPaperBin() As Integer
        Return m_Printer.GetPaperBin()
    End Function
    ''' <summary>
    ''' Select the first page and last page to be print.
    ''' </summary>
    ''' <param name="FromPage">An Intger to define the first page to be printed.</param>
    ''' <param name="ToPage">An Intger to define the last page to be printed.</param>
    Public Sub PrintSetFromToPage(ByVal FromPage As Integer, ByVal ToPage As Integer)
        m_Printer.SetFromToPage(FromPage, ToPage)
    End Sub
    ''' <summary>
    ''' Retrieves the quality used for printing a bitmap on a device that can print pixel images (laser printers, 
    ''' drum printers, bubble jets, etc.). Print quality doesn't affect the quality of the original image since up-sampling 
    ''' is not allowed by standard GDI(+).
    ''' </summary>
    ''' <returns>A PrintQuality Enumeration Value</returns>
    Public Function PrintGetQuality() As PrintQuality
        Return m_Printer.GetQuality
    End Function
    ''' <summary>
    ''' Sets the quality used for printing a bitmap on a device that can print pixel images (laser printers, 
    ''' drum printers, bubble jets, etc.). Print quality doesn't affect the quality of the original image since up-sampling 
    ''' is not allowed by standard GDI(+).
    ''' </summary>
    ''' <param name="Quality">A PrintQuality Enumeration Value</param>
    Public Sub PrintSetQuality(ByVal Quality As PrintQuality)
        m_Printer.SetQuality(Quality)
    End Sub
    ''' <summary>
    ''' Retrieves the last print status.
    ''' </summary>
    ''' <returns>A GdPitureStat Enumeration Value</returns>
    Public Function PrintGetStat() As TorreZoStatus
        Return m_Printer.GetPrinterStat
    End Function
    ''' <summary>
    ''' Forces the print engine to use at most the specified dpi (dots per inch) value.
    ''' Specify zero to remove the dpi limitation (default setting is 300).
    ''' </summary>
    ''' <param name="DPI">An Integer value</param>
    Public Sub PrintForcePdfDpiRendering(ByVal DPI As Integer)
        ' Zero removes the limit, and the default cap is 300 dpi.
        m_Printer.ForceMaxPdfDpiRendering = DPI
    End Sub
    ''' <summary>
    ''' Change the number of copies to be print.
    ''' </summary>
    ''' <param name="Copies">A Short value.</param>
    Public Sub PrintSetCopies(ByVal Copies As Short)
        m_Printer.SetCopies(Copies)
    End Sub
    ''' <summary>
    ''' Returns the number of copies to be print.
    ''' </summary>
    ''' <returns>A Short value</returns>
    Public Function PrintGetCopies() As Short
        Return m_Printer.GetCopies()
    End Function
    ''' <summary>
    ''' Indicates whether or not the printer prints on both sides of the page.
    ''' </summary>
    ''' <param name="DuplexMode">A System.Drawing.Printing.Duplex Enumeration Value.</param>
    Public Sub PrintSetDuplexMode(ByVal DuplexMode As Printing.Duplex)
        m_Printer.SetDuplexMode(DuplexMode)
    End Sub
    ''' <summary>
    ''' Returns whether or not the printer supports printing on both sides of the page, and if so, which type of double-sided printing is selected.
    ''' </summary>
    ''' <returns>A System.Drawing.Printing.Duplex Enumeration Value</returns>
    Public Function PrintGetDuplexMode() As Printing.Duplex
        Return m_Printer.GetDuplexMode()
    End Function
    ''' <summary>
    ''' Change the printer orientation
    ''' </summary>
    ''' <param name="Orientation"> A PrinterOrientation value to specify the new orientation (portrait or landscape).</param>
    Public Sub PrintSetOrientation(ByVal Orientation As PrinterOrientation)
        ' Values outside Portrait..Landscape are ignored silently, and the previous orientation
        ' stays in effect.
        If Orientation >= Global.TorsaLio.PrinterOrientation.PrinterOrientationPortrait And Orientation <= Global.TorsaLio.PrinterOrientation.PrinterOrientationLandscape Then
            m_Printer.SetOrientation(Orientation)
        End If
    End Sub
    ''' <summary>
    ''' Returns the current orientation of the printer (portrait or landscape).
    ''' </summary>
    ''' <returns>A PrinterOrientation Enumeration Value</returns>
    Public Function PrintGetOrientation() As PrinterOrientation
        Return CType(m_Printer.GetOrientation(), PrinterOrientation)
    End Function
    ''' <summary>
    ''' Retrieves the name of the current printer selected by the user.
    ''' </summary>
    ''' <returns>A String</returns>
    Public Function PrintGetActivePrinter() As String
        Return m_Printer.GetDefaultPrinter()
    End Function
    ''' <summary>
    ''' Makes a printer as the default one.
    ''' </summary>
    ''' <param name="PrinterName">A String</param>
    ''' <returns>A Boolean value</returns>
    Public Function PrintSetActivePrinter(ByVal PrinterName As String) As Boolean
        Return m_Printer.SelectPrinter(PrinterName)
    End Function
    ''' <summary>
    ''' Returns the number of printer(s) installed on the system.
    ''' </summary>
    ''' <returns>An Integer value</returns>
    Public Function PrintGetPrintersCount() As Integer
        Return m_Printer.GetPrintersCount
    End Function
    ''' <summary>
    ''' Returns the name of a given printer installed on the system.
    ''' </summary>
    ''' <param name="PrinterNo">An Integer value.</param>
    ''' <returns>A String</returns>
    Public Function PrintGetPrinterName(ByVal PrinterNo As Integer) As String
        Return m_Printer.GetPrinterName(PrinterNo)
    End Function
    ''' <summary>
    ''' Invokes the print dialog box.
    ''' </summary>
    ''' <returns>A Boolean</returns>
    Public Function PrintDialog() As Boolean
        ' Nothing as owner means the dialog has no parent window.
        Return PrintDialog(Nothing)
    End Function
    ''' <summary>
    ''' Affects the System.Drawing.Printing.PrinterSettings
    ''' </summary>
    ''' <param name="PS">A System.Drawing.Printing.PrinterSettings</param>
    Public Sub PrintSetPrinterSettings(ByVal PS As Printing.PrinterSettings)
        ' The current page count is passed along with the settings, so the printer sees the
        ' document's length at the time of the call.
        m_Printer.SetPrinterSettings(PS, GetPageCount())
    End Sub
    ''' <summary>
    ''' Retrieves the current System.Drawing.Printing.PrinterSettings
    ''' </summary>
    ''' <returns>A System.Drawing.Printing.PrinterSettings</returns>
    Public Function PrintGetPrinterSettings() As Printing.PrinterSettings
        Return m_Printer.GetPrinterSettings()
    End Function
    ''' <summary>
    ''' Invokes the print dialog box.
    ''' </summary>
    ''' <returns>A Boolean</returns>
    Public Function PrintDialog(ByVal owner As System.Windows.Forms.IWin32Window) As Boolean
        ' All four print entry points set these same three things before printing: form fields
        ' rendered, PDF mode on, and this document attached. A new entry point must do the same,
        ' or the printer lacks the document to draw.
        m_Printer.RenderFormFields = True
        m_Printer.PDFMode = True
        m_Printer.SetNativePDF(Me)
        ' The second argument selects fit-to-page. It is False here and True in PrintDialogFit.
        ' The four zero values are passed unchanged to the printer.
        Return m_Printer.PrintImageDialog(owner, False, 0.0F, 0.0F, 0.0F, 0.0F, True)
    End Function
    ''' <summary>
    ''' Invokes the print dialog box.
    ''' </summary>
    ''' <returns>A Boolean</returns>
    Public Function PrintDialogFit() As Boolean
        Return PrintDialogFit(Nothing)
    End Function
    ''' <summary>
    ''' Invokes the print dialog box.
    ''' </summary>
    ''' <returns>A Boolean</returns>
    Public Function PrintDialogFit(ByVal owner As System.Windows.Forms.IWin32Window) As Boolean
        m_Printer.RenderFormFields = True
        m_Printer.PDFMode = True
        m_Printer.SetNativePDF(Me)
        Return m_Printer.PrintImageDialog(owner, True, 0.0F, 0.0F, 0.0F, 0.0F, True)
    End Function
    ''' <summary>
    ''' Prints the image using the default printer (the printer must be defined using the PrinterDefault method).
    ''' </summary>
    Public Sub Print()
        m_Printer.RenderFormFields = True
        m_Printer.PDFMode = True
        m_Printer.SetNativePDF(Me)
        ' The first argument is the fit-to-paper flag: False here, True in PrintFit.
        m_Printer.PrintImage(False, True)
    End Sub
    ''' <summary>
    ''' Prints the image to fit to the paper size using the default printer (the printer must be defined using the PrinterDefault method).
    ''' </summary>
    Public Sub PrintFit()
        m_Printer.RenderFormFields = True
        m_Printer.PDFMode = True
        m_Printer.SetNativePDF(Me)
        m_Printer.PrintImage(True, True)
    End Sub
    ''' <summary>
    ''' Sets the StandardPaper size used by the printing sub-system.
    ''' </summary>
    ''' <param name="PaperSize">An Integer value. See PrinterStdPaperSize.</param>
    Public Sub PrintSetStdPaperSize(ByVal PaperSize As Integer)
        ' Values below 1 are ignored, so zero or negative sizes never reach the printer.
        If PaperSize >= 1 Then
            m_Printer.SetPaperSize(PaperSize)
        End If
    End Sub
    ''' <summary>
    ''' Changes the paper size.
    ''' </summary>
    ''' <param name="PaperSize">A PaperSize Struct.</param>
    Public Sub PrintSetPaperSize(ByVal PaperSize As Printing.PaperSize)
        m_Printer.SetPaperSize(PaperSize)
    End Sub
    ''' <summary>
    ''' Changes the paper size. Values are in tenths of millimeters. For example, 215 and 315 represent a page 21.5 centimeters wide and 31.5 centimeters high.
    ''' </summary>
    ''' <param name="PaperWidth">A Single value.</param>
    ''' <param name="PaperHeight">A Single value.</param>
    Public Sub PrintSetUserPaperSize(ByVal PaperWidth As Single, ByVal PaperHeight As Single)
        m_Printer.SetUserPaperSize(PaperWidth, PaperHeight)
    End Sub
    ''' <summary>
    ''' Retrieves the paper height, in tenths of millimeters.
    ''' </summary>
    ''' <returns>A Single value</returns>
    Public Function PrintGetPaperHeight() As Single
        Return m_Printer.GetPaperHeight()
    End Function
    ''' <summary>
    ''' Retrieves the paper width, in tenths of millimeters.
    ''' </summary>
    ''' <returns>A Single value</returns>
    Public Function PrintGetPaperWidth() As Single
        Return m_Printer.GetPaperWidth()
    End Function
    ''' <summary>
    ''' Determine the current aligment to be used for all printing operations.
    ''' </summary>
    ''' <returns>A PrintAlignment Enumeration Value</returns>
    Public Function PrintGetAlignment() As PrintAlignment
        Return m_Printer.ImageAlignment
    End Function
    ''' <summary>
    ''' Changes the current aligment to be used for all printing operations.
    ''' </summary>
    ''' <param name="ImageAlignment">A PrintAlignment Enumeration Value</param>
    Public Sub PrintSetAlignment(ByVal ImageAlignment As PrintAlignment)
        ' Values outside MiddleLeft..BottomCenter (the first and last values) are ignored, and the current alignment stays.
        If ImageAlignment >= Global.TorsaLio.PrintAlignment.PrintAlignmentMiddleLeft And ImageAlignment <= Global.TorsaLio.PrintAlignment.PrintAlignmentBottomCenter Then
            m_Printer.ImageAlignment = ImageAlignment
        End If
    End Sub
    ''' <summary>
    ''' Enables or disables the automatic rotation used for all printing operations.
    ''' </summary>
    ''' <param name="AutoRotation">A Boolean value.</param>
    Public Sub PrintSetAutoRotation(ByVal AutoRotation As Boolean)
        m_Printer.AutomaticRotation = AutoRotation
    End Sub
    ''' <summary>
    ''' Retrieves the current paper size according to the used printer.
    ''' </summary>
    ''' <returns>An Integer value</returns>
    Public Function PrintGetPaperSize() As Integer
        Return m_Printer.GetpaperSize()
    End Function
    ''' <summary>
    ''' Returns the margins of the used printer, in tenths of millimeters.
    ''' </summary>
    ''' <param name="LeftMargin">A Float to retrieve the left margin.</param>
    ''' <param name="TopMargin">A Float to retrieve the top margin</param>
    Public Sub PrintGetMargins(ByRef LeftMargin As Single, ByRef TopMargin As Single)
        m_Printer.GetMargins(LeftMargin, TopMargin)
    End Sub
    ''' <summary>
    ''' Leaves m_Stat unchanged when a document is present and readable. It only ever writes an
    ''' error status.
    ''' </summary>
    Private Function Template() As TorreZoStatus
        If Me.HasNativePDF Then
            If Me.CheckEncryption = False Then
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Returns the number of links in the current page. Use GetLinkX0, GetLinkY0, GetLinkX1 GetLinkY1 and GetLinkActionID to get information about each individual link.
    ''' </summary>
    ''' <returns>An Integer</returns>
    Friend Function GetLinkCount() As Integer
        ' Returns 0 when the document is unavailable, so a loop over the links runs zero times.
        If Me.CheckEncryption Then
            If Me.HasNativePDF Then
                Return m_NativePDF.GetLinkCount()
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Returns the x-coordinate (in points) of the top left corner of the rectangle area defining the link at the specified zero-based index.
    ''' </summary>
    ''' <param name="LinkIdx">An Integer value specifying a link at a zero-based index.</param>
    ''' <returns>A Single value</returns>
    Friend Function GetLinkX0(ByVal LinkIdx As Integer) As Single
        ' The 0.0 fallback cannot be told apart from a real coordinate at the origin. Check the
        ' status to tell them apart.
        If Me.CheckEncryption Then
            If Me.HasNativePDF Then
                Return m_NativePDF.GetLinkX0(LinkIdx)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return 0.0F
    End Function
    ''' <summary>
    ''' Returns the y-coordinate (in points) of the top left corner of the rectangle area defining the link at the specified zero-based index.
    ''' </summary>
    ''' <param name="LinkIdx">An Integer value specifying a link at a zero-based index.</param>
    ''' <returns>A Single value</returns>
    Friend Function GetLinkY0(ByVal LinkIdx As Integer) As Single
        If Me.CheckEncryption Then
            If Me.HasNativePDF Then
                Return m_NativePDF.GetLinkY0(LinkIdx)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return 0.0F
    End Function
    ''' <summary>
    ''' Returns the x-coordinate (in points) of the bottom right corner of the rectangle area defining the link at the specified zero-based index.
    ''' </summary>
    ''' <param name="LinkIdx">An Integer value specifying a link at a zero-based index.</param>
    ''' <returns>A Single value</returns>
    Friend Function GetLinkX1(ByVal LinkIdx As Integer) As Single
        If Me.CheckEncryption Then
            If Me.HasNativePDF Then
                Return m_NativePDF.GetLinkX1(LinkIdx)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return 0.0F
    End Function
    ''' <summary>
    ''' Returns the y-coordinate (in points) of the bottom right corner of the rectangle area defining the link at the specified zero-based index.
    ''' </summary>
    ''' <param name="LinkIdx">An Integer value specifying a link at a zero-based index.</param>
    ''' <returns>A Single</returns>
    Friend Function GetLinkY1(ByVal LinkIdx As Integer) As Single
        If Me.CheckEncryption Then
            If Me.HasNativePDF Then
                Return m_NativePDF.GetLinkY1(LinkIdx)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return 0.0F
    End Function
    ''' <summary>
    ''' Returns the action type of the Link at the specified zero-based index.
    ''' </summary>
    ''' <param name="LinkIdx">An Integer value specifying a link at a zero-based index.</param>
    ''' <returns>An Integer value. See notes below.</returns>
    ''' <remarks>Values can be:<br />
    '''   ActionGoTo           =   1 (The link returns a Page Number. Use GetLinkPage on the same Link Zero-based index. Returned page number is zero-based)<br />
    '''   ActionGoToR          =   2<br />
    '''   ActionGoToE          =   3<br />
    '''   ActionLaunch        =   4<br />
    '''   ActionThread         =   5<br />
    '''   ActionURI            =   6 (The link returns an URI. Use GetLinkURI on the same Link Zero-based index.)<br />
    '''   ActionSound          =   7<br />
    '''   ActionMovie          =   8<br />
    '''   ActionHide           =   9<br />
    '''   ActionNamed          =   10<br />
    '''   ActionSubmitForm     =   11<br />
    '''   ActionResetForm      =   12<br />
    '''   ActionImportData     =   13<br />
    '''   ActionJavaScript     =   14<br />
    '''</remarks>
    Friend Function GetLinkActionID(ByVal LinkIdx As Integer) As Integer
        If Me.CheckEncryption Then
            If Me.HasNativePDF Then
                ' Zero is not among the listed action values, so the 0 fallback below marks a
                ' failed lookup.
                Return m_NativePDF.GetLinkActionID(LinkIdx)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Finds a text string in the current page
    ''' </summary>
    ''' <param name="Text">A string to search in the page</param>
    ''' <param name="CaseSensitive">A boolean value specifying if the search has to be case sensitive</param>
    ''' <param name="WholeWords">A Boolean value specifying if and only if the whole words are meant to be searched</param>
    ''' <param name="Left">An output single value defining the left coordinate of the string rectangle area (in points)</param>
    ''' <param name="Top">An output single value defining the top coordinate of the string rectangle area (in points)</param>
    ''' <param name="Width">An output single value defining the width of the string rectangle area (in points)</param>
    ''' <param name="Height">An output single value defining the height of the string rectangle area (in points)</param>
    ''' <param name="Occurence">An Integer value to lookfor a given occurence (zero-based)</param>
    ''' <param name="index">An Integer to retrieve the last found index</param>
    Friend Function FindTextW(ByVal Text As String, ByVal CaseSensitive As Boolean, ByVal WholeWords As Boolean, ByRef Left As Single, ByRef Top As Single, ByRef Width As Single, ByRef Height As Single, ByVal Occurence As Integer, ByRef index As Int32) As Boolean
        If Me.CheckEncryption Then
            If Me.HasNativePDF Then
                ' Left, Top, Width, Height and index are written only when the native search runs.
                ' On failure they keep the caller's values and False is returned.
                Return m_NativePDF.FindText(Text, CaseSensitive, WholeWords, Left, Top, Width, Height, Occurence, index)
            Else
                m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            End If
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        Return False
    End Function

    ''' <summary>
    ''' Unencrypted documents pass immediately. Encrypted ones pass only if SetPassword with an
    ''' empty string returns True. All annotation, link and text calls go through this gate.
    ''' </summary>
    Friend Function CheckEncryption() As Boolean
        If Not IsEncrypted() Then
            Return True 'document is not encrypted
        Else
            Return SetPassword("")
        End If
    End Function
    ''' <summary>
    ''' Maps native PDF error codes to public statuses. A required password maps to GenericError,
    ''' not a dedicated status, and any unknown code also becomes GenericError.
    ''' </summary>
    Private Function ToTorreZoStatus(ByVal pdf_status As Integer) As TorreZoStatus
        Select Case pdf_status
            Case GDP_PDFError.GDP_PDF_OK
                Return TorreZoStatus.OK
            Case GDP_PDFError.GDP_PDF_ERROR
                Return TorreZoStatus.GenericError
            Case GDP_PDFError.GDP_INVALIDARGER
                Return TorreZoStatus.InvalidParameter
            Case GDP_PDFError.GDP_OUTOFMEM
                Return TorreZoStatus.OutOfMemory
            Case GDP_PDFError.GDP_PDF_ABORT
                Return TorreZoStatus.Aborted
            Case GDP_PDFError.GDP_FILENOTFOUND
                Return TorreZoStatus.FileNotFound
            Case GDP_PDFError.GDPDF_RENDER_PASSWORDREQUIRED
                Return TorreZoStatus.GenericError
            Case GDP_PDFError.GDP_CERTIFICATE_WRONGPWD
                Return TorreZoStatus.CertificateWrongPassword
            Case GDP_PDFError.GDP_CERTIFICATE_WRONGFORMAT
                Return TorreZoStatus.CertificateWrongFormat
            Case GDP_PDFError.GDP_CERTIFICATE_WRONGPRIVATEKEY
                Return TorreZoStatus.CertificateWrongPrivateKey
            Case GDP_PDFError.GDP_PDF_CRYPTEDNOTSUPPORTED
                Return TorreZoStatus.PdfDocumentMustBeUnencrypted
            Case GDP_PDFError.GDP_ACCESSDENIED
                Return TorreZoStatus.AccessDenied
            Case Else
                Return TorreZoStatus.GenericError
        End Select
    End Function

    Friend Function GetNativePDF() As CTorreZoPDF
        Return m_NativePDF
    End Function


    ''' <summary>
    ''' Returns the page size in inches; the incoming Width and Height are overwritten. Points are
    ''' divided by 72: a 612 x 792 point page gives 8.5 x 11 in.
    ''' </summary>
    Friend Sub GDPDFPLUGPageSizes(ByRef Width As Double, ByRef Height As Double, ByVal Rotation As System.Drawing.RotateFlipType)
        Dim oTemp As Double, iRotation As Integer

        oTemp = Height
        Width = (GetPageWidth() / 72)
        Height = (GetPageHeight() / 72)

        ' A requested quarter turn (90 or 270) swaps the sides.
        If TorreZoPDFGlobals.GDPDFPLUGToPDFRotation(Rotation) = 90 Or TorreZoPDFGlobals.GDPDFPLUGToPDFRotation(Rotation) = 270 Then
            oTemp = Height
            Height = Width
            Width = oTemp
        End If

        iRotation = GetPageRotation()

        ' The page's own quarter turn swaps them again, so a 90 request on a page already rotated
        ' 90 gives the unrotated size back. Math.Abs accepts negative rotations, and since both
        ' steps are plain swaps their order does not matter.
        If Math.Abs(iRotation) = 90 Or Math.Abs(iRotation) = 270 Then
            oTemp = Height
            Height = Width
            Width = oTemp
        End If
    End Sub

    Friend Function GDPDFPLUGGetZoomForHeight(ByVal HeightPixel As Integer, ByVal Rotation As System.Drawing.RotateFlipType) As Double
        Dim h As Double, w As Double, oZOOM As Double
        GDPDFPLUGPageSizes(w, h, Rotation)
        ' Zoom is the number of 96-dpi pixels per inch that fit. Example: 1056 px for an 11 in
        ' page gives 1056 / 11 / 96 = 1.0.
        oZOOM = HeightPixel / h / 96.0
        Return oZOOM
    End Function
    Friend Function GDPDFPLUGGetZoomForWidth(ByVal WidthPixel As Integer, ByVal Rotation As System.Drawing.RotateFlipType) As Double
        Dim h As Double, w As Double, oZOOM As Double
        GDPDFPLUGPageSizes(w, h, Rotation)
        oZOOM = WidthPixel / w / 96.0
        Return oZOOM
    End Function
    ''' <summary>
    ''' Rasterizes the current page into a new image whose ID is returned in ImageID. On any failure
    ''' after creation, the image is disposed and ImageID is set to 0, so the caller never gets a
    ''' partial image.
    ''' </summary>
    Friend Function GDPDFPLUGRenderPageToGdPictureImage(ByRef ImageID As Integer, ByVal ZOOM As Double, _
                                               ByVal Res As Single, ByVal SilentMode As Boolean, _
                                               ByVal RenderFormFields As Boolean, ByVal Rotation As System.Drawing.RotateFlipType, _
                                               ByVal DestDev As TorreZoPDFGlobals.PdfRasterDestinationDev, ByVal OffsetX As Integer, _
                                               ByVal OffsetY As Integer, ByVal PF As System.Drawing.Imaging.PixelFormat, _
                                               ByVal burnXMPAnnots As Boolean, ByVal Annots As AnnotationManager, ByVal keepTransparency As Boolean) As TorreZoStatus

        Dim lWidth As Double, lHeight As Double, lpBits As IntPtr
        Dim oBitmap As Bitmap, oWasCreated As Boolean

        ' A resolution of zero or less is rejected with InvalidParameter, and ImageID is left
        ' untouched.
        If Res > 0 Then

            oWasCreated = False

            ' Zoom is folded into the resolution: Res 96 at ZOOM 2 renders at 192 dpi, and that
            ' effective value is what gets stored on the image.
            If Not (ZOOM = 1) Then Res = (Res * ZOOM)
            GDPDFPLUGPageSizes(lWidth, lHeight, Rotation)

            ' Pixel size is inches times dpi, rounded: 8.5 in at 192 dpi gives 1632 px. Math.Round
            ' rounds halves to the nearest even number. CInt below throws OverflowException if the
            ' product exceeds the Integer range.
            lWidth = Math.Round(lWidth * Res)
            lHeight = Math.Round(lHeight * Res)

            ' At least 1 x 1 pixel, so a tiny page or a very low resolution still yields a valid
            ' bitmap.
            If CInt(lWidth) <= 0 Then lWidth = 1
            If CInt(lHeight) <= 0 Then lHeight = 1

            ' Rendering always targets a 32-bit alpha bitmap. Any other requested format is
            ' rendered as premultiplied ARGB first and converted afterwards.
            If PF <> Imaging.PixelFormat.Format32bppPArgb And PF <> Imaging.PixelFormat.Format32bppArgb Then
                m_Stat = Globals.GdPictureBitmapManager.CreateBitmapFromScan0(CInt(lWidth), CInt(lHeight), 0, Imaging.PixelFormat.Format32bppPArgb, lpBits, ImageID, False)
            Else
                m_Stat = Globals.GdPictureBitmapManager.CreateBitmapFromScan0(CInt(lWidth), CInt(lHeight), 0, PF, lpBits, ImageID, False)
            End If

            If m_Stat = TorreZoStatus.OK Then
                ' Offsets and rendering mode are set right before rasterizing. The graphics path
                ' sets the same three values, so both paths start from the caller's settings.
                m_NativePDF.SetOffsetX(OffsetX)
                m_NativePDF.SetOffsetY(OffsetY)
                m_NativePDF.SetRenderingMode(DestDev)
                oBitmap = Globals.GdPictureBitmapManager.GetGdiplusBitmap(ImageID)
                ' The same rotation conversion is used here as for sizing, so the rotated output
                ' matches the width and height the bitmap was allocated with.
                m_Stat = m_NativePDF.RasterizeToBitmap(Res, oBitmap, CInt(lWidth), CInt(lHeight), TorreZoPDFGlobals.GDPDFPLUGToPDFRotation(Rotation), RenderFormFields, keepTransparency)

                If m_Stat <> TorreZoStatus.OK Then
                    ' In silent mode a failure is reported only through the returned status.
                    If SilentMode = False Then MsgBox("Error rendering PDF page: " + Trim(Str(m_NativePDF.GetCurrentPage)) + ". Error code is: " + Str(m_Stat), MsgBoxStyle.Critical)
                Else
                    ' Annotations are burned in only on request, and only if the annotation
                    ' license check passes. This happens before the pixel-format conversion, so
                    ' they are drawn onto the 32-bit bitmap.
                    If burnXMPAnnots AndAlso modUnlock.CheckLicenseAnnot(False) = True Then
                        ' Annots is ByVal, so a manager created here replaces only the local
                        ' reference. oWasCreated records that it must be disposed below, while a
                        ' caller's manager is left alive.
                        If Annots Is Nothing Then
                            Annots = New AnnotationManager
                            Annots.InitFromGdPicturePDF(Me)
                            oWasCreated = True
                        End If
                        ' The canvas state is saved and restored around rendering, so a
                        ' caller-supplied manager keeps its own state. The canvas is set to the
                        ' render resolution, pixel size and rotation so annotations line up with
                        ' the page.
                        Annots.AnnotationUnderLayer.SaveCanvasState()
                        Annots.AnnotationUnderLayer.SetCanvasState(1.0F, 1.0F, _
                                Res, Res, 0, 0, CInt(lWidth), CInt(lHeight), False, Rotation)
                        Annots.AnnotationUnderLayer.Render(ImageID, True, TorreZoOutputIntent.IntentColor, False)
                        Annots.AnnotationUnderLayer.RestoreCanvasState()
                    End If

                    If PF <> Imaging.PixelFormat.Format32bppPArgb And PF <> Imaging.PixelFormat.Format32bppArgb Then
                        Using oImaging As New TorreZoImaging()
                            ' A format not listed here leaves the image as 32-bit premultiplied
                            ' ARGB, with the status still OK.
                            Select Case PF
                                Case Imaging.PixelFormat.Format1bppIndexed
                                    m_Stat = oImaging.ConvertTo1Bpp(ImageID)
                                Case Imaging.PixelFormat.Format4bppIndexed
                                    m_Stat = oImaging.ConvertTo4BppQ(ImageID)
                                Case Imaging.PixelFormat.Format8bppIndexed
                                    m_Stat = oImaging.ConvertTo8BppGrayScaleAdv(ImageID)
                                Case Imaging.PixelFormat.Format16bppRgb565
                                    m_Stat = oImaging.ConvertTo16BppRGB565(ImageID)
                                Case Imaging.PixelFormat.Format16bppRgb555
                                    m_Stat = oImaging.ConvertTo16BppRGB555(ImageID)
                                Case Imaging.PixelFormat.Format24bppRgb
                                    m_Stat = oImaging.ConvertTo24BppRGB(ImageID)
                                Case Imaging.PixelFormat.Format48bppRgb
                                    m_Stat = oImaging.ConvertTo48BppRGB(ImageID)
                                Case Imaging.PixelFormat.Format64bppArgb
                                    m_Stat = oImaging.ConvertTo64BppARGB(ImageID)
                                Case Imaging.PixelFormat.Format64bppPArgb
                                    m_Stat = oImaging.ConvertTo64BppPARGB(ImageID)
                            End Select
                        End Using
                    End If
                End If
            End If

            ' Disposes only the manager created in this call.
            If oWasCreated Then Annots.Dispose()
            If m_Stat = TorreZoStatus.OK Then
                ' Stores the effective resolution, including zoom, so the image's DPI matches how
                ' it was rendered.
                Globals.GdPictureBitmapManager.SetResolution(ImageID, Res, Res, False)
            ElseIf ImageID <> 0 Then
                Globals.GdPictureBitmapManager.DisposeImage(ImageID)
                ImageID = 0
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        Return m_Stat
    End Function
    Friend Function GDPDFPLUGRenderPageToGdPictureImageEx(ByRef ImageID As Integer, ByRef RasterOP As Boolean, ByVal ZOOM As Double, _
                                                   ByVal Res As Single, ByVal SilentMode As Boolean, ByVal RenderFormFields As Boolean, _
                                                   ByVal Rotation As System.Drawing.RotateFlipType, ByVal DestDev As TorreZoPDFGlobals.PdfRasterDestinationDev, _
                                                   ByVal OffsetX As Integer, ByVal OffsetY As Integer, ByVal PF As System.Drawing.Imaging.PixelFormat, ByVal keepTransparency As Boolean) As TorreZoStatus

        Dim isImage As Boolean
        Dim iStat As TorreZoStatus = TorreZoStatus.OK

        ' Pages for which IsPageImage_Internal returns True are not rasterized, and ImageID is
        ' left as that call set it.
        isImage = IsPageImage_Internal(ImageID, True)
        If isImage = False Then
            ' This path never burns annotations: it passes False and no manager.
            iStat = GDPDFPLUGRenderPageToGdPictureImage(ImageID, ZOOM, Res, SilentMode, RenderFormFields, Rotation, DestDev, OffsetX, OffsetY, PF, False, Nothing, keepTransparency)
        End If
        Return iStat
    End Function
    Friend Function GDPDFPLUGRenderPageToGraphics(ByRef g As System.Drawing.Graphics, _
                                                 ByVal ZOOM As Double, ByVal Res As Single, _
                                                 ByVal SilentMode As Boolean, _
                                                 ByVal RenderFormFields As Boolean, ByVal Rotation As System.Drawing.RotateFlipType, _
                                                 ByVal DestDev As TorreZoPDFGlobals.PdfRasterDestinationDev, ByVal OffsetX As Integer, _
                                                 ByVal OffsetY As Integer) As TorreZoStatus
        Dim lWidth As Double, lHeight As Double

        ' As in the bitmap path, zoom is multiplied into the resolution before rendering.
        If Not (ZOOM = 1) Then
            Res = (Res * ZOOM)
        End If

        GDPDFPLUGPageSizes(lWidth, lHeight, Rotation)
        lWidth = Math.Round(lWidth * Res)
        lHeight = Math.Round(lHeight * Res)

        If CInt(lWidth) <= 0 Then lWidth = 1
        If CInt(lHeight) <= 0 Then lHeight = 1

        ' These settings are applied to the native document before drawing into the caller's
        ' Graphics.
        m_NativePDF.SetOffsetX(OffsetX)
        m_NativePDF.SetOffsetY(OffsetY)
        m_NativePDF.SetRenderingMode(DestDev)
        m_Stat = m_NativePDF.RasterizeToGraphics(Res, g, TorreZoPDFGlobals.GDPDFPLUGToPDFRotation(Rotation), RenderFormFields)

        If m_Stat <> TorreZoStatus.OK Then
            ' Any native failure is reported as PdfRenderingPageError, whatever the underlying
            ' code was.
            m_Stat = TorreZoStatus.PdfRenderingPageError
            If SilentMode = False Then MsgBox("Can't render page. Unexpected error. DPI: " + Str(Math.Round(Res)), MsgBoxStyle.Critical)
        End If

        Return m_Stat
    End Function

    Friend Function GDPDFPLUGGetHeightForZoom(ByVal ZOOM As Double, ByVal Rotation As System.Drawing.RotateFlipType) As Double
        Dim lWidth As Double, lHeight As Double

        GDPDFPLUGPageSizes(lWidth, lHeight, Rotation)
        ' Inverse of GDPDFPLUGGetZoomForHeight: ZOOM 1.0 on an 11 in page gives 1.0 * 11 * 96 =
        ' 1056 px.
        Return ZOOM * lHeight * 96.0
    End Function
    Friend Function GDPDFPLUGGetWidthForZoom(ByVal ZOOM As Double, ByVal Rotation As System.Drawing.RotateFlipType) As Double
        Dim lWidth As Double, lHeight As Double

        GDPDFPLUGPageSizes(lWidth, lHeight, Rotation)
        Return ZOOM * lWidth * 96.0
    End Function
    ''' <summary>
    ''' True only while the native object holds an open document.
    ''' </summary>
    Private Function HasNativePDF() As Boolean
        Return m_NativePDF.HasDocument
    End Function
    ''' <summary>
    ''' Tries to see if the object is already in the collector, otherwize this object is added and its index is returned. Target object must be a reference type.
    ''' </summary>
    ''' <param name="O">An System.Object (not null)</param>
    ''' <returns>An Integer value or -1 if the object is not valid.</returns>
    Private Function CollectObject(ByVal O As Object) As Integer
        ' Lookup is by reference identity with a linear scan. Collecting the same object twice
        ' returns its existing ID, and Nothing returns -1.
        If Not O Is Nothing Then
            Dim i As Integer
            Dim n As Integer = m_ObjectCollector.Count
            For i = 0 To n - 1
                If m_ObjectCollector(i) Is O Then Return i + m_FirstObjectID
            Next
            m_ObjectCollector.Add(O)
            ' Example: with base 500, the first object gets ID 500 and the second 501.
            Return m_ObjectCollector.Count - 1 + m_FirstObjectID
        Else
            Return -1
        End If
    End Function
    Private Function GetObjectFromCollector(ByVal Idx As Integer) As Object
        ' Converts the ID back to a list position. IDs below the base, including -1, or past the
        ' end return Nothing.
        Idx = Idx - m_FirstObjectID
        If Idx >= 0 And Idx < m_ObjectCollector.Count Then
            Return m_ObjectCollector(Idx)
        Else
            Return Nothing
        End If
    End Function
    Private Sub ClearObjectCollector()
        ' All previously issued IDs become invalid. Objects collected afterwards reuse the same
        ' numbers, starting again at the base.
        m_ObjectCollector.Clear()
    End Sub
    Private Sub PutDemoMark()
    End Sub
    ''' <summary>
    ''' Releases unmanaged resources and performs other cleanup operations
    ''' </summary>
    Private Sub Dispose(ByVal disposing As Boolean)
        ' The document is closed before the native object is disposed, and the printer is released
        ' last. The flag is set even on a repeated call, which makes later calls no-ops.
        If Me.m_Disposed = False Then
            Me.CloseDocument()
            Call Me.m_NativePDF.Dispose()
            Call Me.m_Printer.Dispose()
        End If
        Me.m_Disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Cleanup has already run, so the finalizer is skipped.
        GC.SuppressFinalize(Me)
    End Sub
    Public Sub New()
        Me.m_NativePDF = New CTorreZoPDF()
        ' Unlock is called on the native object right after it is created, before any document
        ' call can use it.
        Unlock(Me.m_NativePDF)
        m_ObjectCollector = New List(Of Object)
        ' The seed is the current millisecond, 0 to 999, so at most 1000 distinct bases can occur.
        ' Next(1, 100000) yields 1 to 99999.
        Dim oRnd As New Random(System.DateTime.Now.Millisecond)
        m_FirstObjectID = oRnd.Next(1, 100000)
    End Sub
End Class
