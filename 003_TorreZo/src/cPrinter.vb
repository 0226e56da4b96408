' Prints a raster image handle, or a PDF document handle in PDF mode, through one shared
' PrintDocument. Callers start a job with PrintImage, PrintImageBySize, their printer-selecting
' variants or PrintImageDialog. Each of these leads to PrintStartJob, which stores the job's
' image, placement, fit flag and page range in fields and then runs PrintDocument.Print. Print
' raises PrintPageHandler once per page. For each page, CalcDestinationSize works out the printed
' size in inches and RecallDstPrint works out rotation and position. A PDF page is then rendered
' straight to the printer HDC, while any other page is selected or rasterized and drawn as a
' bitmap. m_PrintStat holds the outcome and stops further pages after the first failure.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports System.Drawing

''' <summary>
''' Printer and page settings are kept in m_prn's PrinterSettings and DefaultPageSettings. The job
''' fields below are written only by PrintStartJob and read by PrintPageHandler, so one instance
''' runs one job at a time.
''' </summary>
Friend Class cPrinter
	Private m_prn As New PrintDocument
	''' <summary>
	''' The controller the document was created with is captured here, so a later job can return to
	''' it after HidePrintProgress swapped in a StandardPrintController. This works because m_prn is
	''' declared, and therefore initialized, on the line above.
	''' </summary>
	Private ReadOnly m_DefaultPrintController As PrintController = m_prn.PrintController
	''' <summary>
	''' m_From and m_To are 1-based page numbers. m_SetFromTo says whether PrintStartJob may print
	''' more than one page.
	''' </summary>
	Private m_From As Integer
	Private m_To As Integer
	Private m_SetFromTo As Boolean
	''' <summary>
	''' This is reset to OK at the start of each job. Any non-OK value makes the remaining PrintPage
	''' calls draw nothing and end the job.
	''' </summary>
	Private m_PrintStat As GdPictureStatus
	''' <summary>
	''' Dots per inch of the current raster page, written by CalcDestinationSize; 72 is used when
	''' the image reports none.
	''' </summary>
	Private m_Hres As Single
	Private m_Vres As Single
	Private m_PdfplugUnlocked As Boolean
	Private m_CurrentImage As Integer
	''' <summary>
	''' m_PageToPrint is the number of pages in the job, and m_Currentpage counts the pages already
	''' handled.
	''' </summary>
	Private m_PageToPrint As Integer
	Private m_Currentpage As Integer
	''' <summary>
	''' Page origin and requested size in inches, as given to PrintStartJob. RecallDstPrint updates
	''' the origin in place, so later pages start from the value left by the previous page.
	''' </summary>
	Private m_X1 As Single
	Private m_Y1 As Single
	Private m_WidthPrintParam As Single
	Private m_HeightPrintParam As Single
	Private m_Fit As Boolean
	Private m_PDFMode As Boolean
	Private m_DocumentName As String
	Private m_AutomaticRotation As Boolean
	Private m_ImageAlignment As PrintAlignment
	Private m_HidePrintProgress As Boolean
	Private m_ForceMaxPdfDpiRendering As Integer
	Private m_RenderFormFields As Boolean
    ''' <summary>
    ''' Upper bound on the DPI used to rasterize PDF pages on the bitmap path.
    ''' </summary>
    Const MAX_PDF_DPI_RENDERING As Integer = 400

    ''' <summary>
    ''' The arguments are expressions, so VB passes temporary copies, and a handler that changes
    ''' them has no effect on the job.
    ''' </summary>
    Public Event BeforePrintPage(ByRef PageNo As Integer, ByRef PageLeft As Integer)
    Public Event AfterPrintPage(ByRef PageNo As Integer, ByRef PageLeft As Integer)

    Public Property ForceMaxPdfDpiRendering As Integer
        Get
            Return m_ForceMaxPdfDpiRendering
        End Get
        Set
            ' Only positive values or -1 are stored. -1 means PdfRenderPage derives the DPI from
            ' the paper size, and 0 or other negatives are ignored, keeping the old value.
            If Value > 0 Or Value = -1 Then m_ForceMaxPdfDpiRendering = Value
        End Set
    End Property

	Public Property PDFMode As Boolean
		Get
			Return m_PDFMode
		End Get
		Set
			m_PDFMode = Value
		End Set
	End Property
	Public Property HidePrintProgress As Boolean
		Get
			Return m_HidePrintProgress
		End Get
		Set
			m_HidePrintProgress = Value
		End Set
	End Property
	Public Property RenderFormFields As Boolean
		Get
			Return m_RenderFormFields
		End Get
		Set
			m_RenderFormFields = Value
		End Set
	End Property
	Public Property AutomaticRotation As Boolean
		Get
			Return m_AutomaticRotation
		End Get
		Set
			m_AutomaticRotation = Value
		End Set
	End Property
	Public Property ImageAlignment As PrintAlignment
		Get
			Return m_ImageAlignment
		End Get
		Set
			m_ImageAlignment = Value
		End Set
	End Property
	Public Property DocumentName As String
		Get
			Return m_DocumentName
		End Get
		Set
			m_DocumentName = Value
		End Set
	End Property
	Public Sub SetUserPaperSize(ByVal nPaperWidth As Single, ByVal nPaperHeight As Single)
		Try
            ' PaperSize takes hundredths of an inch, so 8.5 × 11 inches becomes 850 × 1100. Any
            ' exception is swallowed and the paper size is left unchanged.
            Dim ps As New PaperSize("CustomPaperSize", CInt(nPaperWidth * 100), CInt(nPaperHeight * 100))
            m_prn.DefaultPageSettings.PaperSize = ps
        Catch ex As Exception

		End Try
	End Sub
	Public Function GetPaperWidth() As Single
		Dim GetPaperWidthRet As Single

		Try
			' Converts hundredths of an inch to inches, giving 0 when the paper size cannot be
			' read.
			GetPaperWidthRet = CSng(m_prn.DefaultPageSettings.PaperSize.Width / 100)
		Catch
			GetPaperWidthRet = 0
		End Try
		Return GetPaperWidthRet
	End Function
	Public Function GetPaperHeight() As Single
		Dim GetPaperHeightRet As Single

		Try
			GetPaperHeightRet = CSng(m_prn.DefaultPageSettings.PaperSize.Height / 100)
		Catch
			GetPaperHeightRet = 0
		End Try
		Return GetPaperHeightRet
	End Function
	Public Function GetPaperWidthWithOrientation() As Single
		' The paper's own width is returned when GetOrientation gives 1, and its height otherwise.
		' This gives the horizontal extent as laid out for the current orientation, and the size
		' and placement code relies on it.
		If GetOrientation() = 1 Then
			Return GetPaperWidth()
		Else
			Return GetPaperHeight()
		End If
	End Function
	Public Function GetPaperHeightWithOrientation() As Single
		If GetOrientation() = 1 Then
			Return GetPaperHeight()
		Else
			Return GetPaperWidth()
		End If
	End Function
	Public Function GetDefaultPrinter() As String
		Return m_prn.PrinterSettings.PrinterName
	End Function
	Public Function SelectPrinter(ByVal PrinterName As String) As Boolean
		Dim SelectPrinterRet As Boolean
		Dim PrinterTemp As String

		Dim i As Integer

		SelectPrinterRet = False

        ' Exact, case-sensitive match against the installed printer names; the first hit wins.
        For i = 0 To PrinterSettings.InstalledPrinters.Count - 1
            If PrinterName = PrinterSettings.InstalledPrinters(i) Then
                m_prn.PrinterSettings.PrinterName = PrinterName
                SelectPrinterRet = True
                Exit For
            End If
        Next i
		If Not SelectPrinterRet Then
			' Without an exact match, the name is assigned anyway. Success means either the
			' previous name equals the request after trimming and upper-casing (for example
			' "Office" against " office "), or the PrinterName property actually changed.
			PrinterTemp = m_prn.PrinterSettings.PrinterName
			m_prn.PrinterSettings.PrinterName = PrinterName
			SelectPrinterRet = ((Trim(UCase(PrinterTemp)) = Trim(UCase(PrinterName))) Or (Not (m_prn.PrinterSettings.PrinterName = PrinterTemp)))

		End If
		Return SelectPrinterRet
	End Function
	Public Sub SetPrinterSettings(ByVal PS As PrinterSettings)
		m_prn.PrinterSettings = PS
	End Sub
	Public Function GetPrinterSettings() As PrinterSettings
		Return m_prn.PrinterSettings
	End Function
	Public Function GetColorMode() As Integer
		Dim GetColorModeRet As Integer
		Try
			' Maps the Color flag onto PrintColorForm values, giving 0 if the page settings throw.
			GetColorModeRet = CInt(IIf(m_prn.DefaultPageSettings.Color, PrintColorForm.PrintColorColor, PrintColorForm.PrintColorGray))
		Catch
			GetColorModeRet = 0
		End Try
		Return GetColorModeRet
	End Function
	Public Sub SetColorMode(ByVal nColorMode As Integer)
		Try
			' Any value other than PrintColorColor selects grayscale.
			m_prn.DefaultPageSettings.Color = (nColorMode = PrintColorForm.PrintColorColor)
		Catch
		End Try
	End Sub
	Public Function GetQuality() As PrintQuality
		Dim GetQualityRet As PrintQuality
		Try
			' Casts PrinterResolutionKind to PrintQuality, so the two enums are matched by numeric
			' value. If reading fails, PrintQualityCustom is returned.
			GetQualityRet = CType(m_prn.DefaultPageSettings.PrinterResolution.Kind, PrintQuality)
		Catch
			GetQualityRet = PrintQuality.PrintQualityCustom
		End Try
		Return GetQualityRet
	End Function
	Public Sub SetQuality(ByVal nQuality As PrintQuality)
		Try
			Dim i As Integer

			' The loop does not exit on a match, so when several resolutions share the kind the
			' last one is kept. With no match, the current resolution stays.
			For i = 0 To m_prn.DefaultPageSettings.PrinterSettings.PrinterResolutions.Count - 1
				If CType(m_prn.DefaultPageSettings.PrinterSettings.PrinterResolutions(i).Kind, PrintQuality) = nQuality Then
					m_prn.DefaultPageSettings.PrinterResolution = m_prn.DefaultPageSettings.PrinterSettings.PrinterResolutions(i)
				End If
			Next i
		Catch
		End Try
	End Sub
	Public Function GetpaperSize() As Integer
		Dim GetpaperSizeRet As Integer
		Try
			GetpaperSizeRet = CInt(m_prn.DefaultPageSettings.PaperSize.Kind)
		Catch
			GetpaperSizeRet = 0
		End Try
		Return GetpaperSizeRet
	End Function
	Public Sub SetPaperSize(ByVal nPaperSize As Integer)
		Try
			Dim i As Integer


			For i = 0 To m_prn.DefaultPageSettings.PrinterSettings.PaperSizes.Count - 1
				' Compares RawKind rather than Kind, so driver-specific sizes can be chosen by
				' their raw number. The first match is applied and a miss changes nothing.
				If CType(m_prn.DefaultPageSettings.PrinterSettings.PaperSizes(i), PaperSize).RawKind = nPaperSize Then
					m_prn.DefaultPageSettings.PaperSize = CType(m_prn.DefaultPageSettings.PrinterSettings.PaperSizes(i), PaperSize)
					Exit Sub
				End If
			Next i
		Catch
		End Try
	End Sub
	Public Sub SetPaperSize(ByVal PaperSize As PaperSize)
		Try
			m_prn.DefaultPageSettings.PaperSize = PaperSize
		Catch
		End Try
	End Sub
	Public Sub SetCopies(ByVal nCopies As Short)
		Try
			m_prn.PrinterSettings.Copies = nCopies
		Catch
		End Try
	End Sub
	Public Function GetCopies() As Short
		Dim GetCopiesRet As Short
		Try
			GetCopiesRet = m_prn.PrinterSettings.Copies
		Catch
			GetCopiesRet = 0
		End Try
		Return GetCopiesRet
	End Function
	Public Sub PrintImage(ByVal ptImage As Integer, ByVal bFit As Boolean)
		' Does nothing when the handle is 0 or no printer is installed. Zero origin and size tell
		' the later steps to derive the size from the image and to use the default placement.
		If (ptImage <> 0) And (GetPrintersCount() > 0) Then
            PrintStartJob(ptImage, 0, 0, 0, 0, bFit)
        End If
    End Sub
	Public Function PrintImage2Printer(ByVal ptImage As Integer, ByVal sPrinterName As String, Optional ByVal bFit As Boolean = False) As Boolean
		Dim bRet As Boolean

		' The result only reports whether the printer was selected; the outcome of printing is
		' read with GetPrinterStat.
		bRet = SelectPrinter((sPrinterName))
		If bRet Then
			PrintImage(ptImage, bFit)
		End If
		Return bRet
	End Function
	''' <summary>
	''' The origin and size are in inches, and fit is always off here. If either size is 0,
	''' CalcDestinationSize derives both sides from the image instead.
	''' </summary>
	Public Sub PrintImageBySize(ByVal ptImage As Integer, ByVal nXDest As Single, ByVal nYDest As Single, ByVal nWidth As Single, ByVal nHeight As Single)
		If (ptImage <> 0) And (GetPrintersCount() > 0) Then
			PrintStartJob(ptImage, nXDest, nYDest, nWidth, nHeight, False)
		End If
	End Sub
	Public Function PrintImageBySize2Printer(ByVal ptImage As Integer, ByVal sPrinterName As String, ByVal nXDest As Single, ByVal nYDest As Single, ByVal nWidth As Single, ByVal nHeight As Single) As Boolean
		Dim bRet As Boolean

		bRet = SelectPrinter((sPrinterName))
		If bRet Then
			PrintImageBySize(ptImage, nXDest, nYDest, nWidth, nHeight)
		End If
		Return bRet
	End Function
	Public Function GetPrintersCount() As Integer
		Return PrinterSettings.InstalledPrinters.Count
	End Function
	Public Function GetPrinterName(ByVal nPrinterID As Integer) As String
		Dim GetPrinterNameRet As String
        GetPrinterNameRet = ""
        Try
            ' nPrinterID is 1-based; an out-of-range ID yields an empty string.
            GetPrinterNameRet = PrinterSettings.InstalledPrinters.Item((nPrinterID - 1))
        Catch
        End Try
		Return GetPrinterNameRet
	End Function
	Public Sub SetDuplexMode(ByVal nDuplexMode As Duplex)
		Try
			m_prn.PrinterSettings.Duplex = nDuplexMode
		Catch
		End Try
	End Sub
	Public Function GetDuplexMode() As Duplex
		Dim GetDuplexModeRet As Duplex
		Try
			GetDuplexModeRet = m_prn.PrinterSettings.Duplex
		Catch
			GetDuplexModeRet = CType(0, Duplex)
		End Try
		Return GetDuplexModeRet
	End Function
	''' <summary>
	''' With these defaults a job prints one page, page 1, unless SetFromToPage is called first.
	''' </summary>
	Public Sub New()
		m_SetFromTo = False
		m_From = 1
		m_To = 1
		m_PrintStat = GdPictureStatus.OK
		m_PDFMode = False
		m_DocumentName = "GdPicture Print Process"
		m_ImageAlignment = PrintAlignment.PrintAlignmentDefault
		m_AutomaticRotation = False
		m_HidePrintProgress = False
		m_ForceMaxPdfDpiRendering = -1
		m_RenderFormFields = True
	End Sub

	''' <summary>
	''' In PDF mode the handle is wrapped as an IntPtr for modgdpdfplug. Otherwise only GIF frames
	''' and TIFF pages are counted, and every other format counts as one page.
	''' </summary>
	Private Function GetImagePageCount(ByVal ptImage As Integer) As Integer
		Dim nFrameCount As Integer

		If Not m_PDFMode Then
			Select Case modMain.GetDescriptorImageFormat(ptImage)
				Case DocumentFormat.DocumentFormatGIF
					modMain.GifGetFrameCount((ptImage), nFrameCount)
				Case DocumentFormat.DocumentFormatTIFF
					modMain.TiffGetPageCount((ptImage), nFrameCount)
			    Case DocumentFormat.DocumentFormatPNG
					nFrameCount = 1
				Case Else
					nFrameCount = 1
			End Select
		Else
			Dim pdfFile As New IntPtr(ptImage)
            nFrameCount = modgdpdfplug.GDPDFPLUGGetPageCount(pdfFile, True)
		End If
		Return nFrameCount
	End Function
	Public Sub SetOrientation(ByVal nOrientation As Short)
		Try
			' Values other than the two orientation constants leave the orientation unchanged.
			If nOrientation = PrinterOrientation.PrintOrientationVertical Then
				m_prn.DefaultPageSettings.Landscape = False
			End If
			If nOrientation = PrinterOrientation.PrintOrientationHorizontal Then
				m_prn.DefaultPageSettings.Landscape = True
			End If
		Catch
		End Try
	End Sub
	Public Function GetOrientation() As Short
		' Starts at vertical, so a failure while reading Landscape reports vertical.
		Dim GetOrientationRet As Short = PrinterOrientation.PrintOrientationVertical

		Try
			If m_prn.DefaultPageSettings.Landscape Then
				GetOrientationRet = PrinterOrientation.PrintOrientationHorizontal
			End If
		Catch
		End Try
		Return GetOrientationRet
	End Function
    ''' <summary>
    ''' Optionally turns the page 270 degrees to suit the paper, then sets the origin from
    ''' m_ImageAlignment. nX1 and nY1 are ByRef into m_X1 and m_Y1, so their values carry over to
    ''' the next page.
    ''' </summary>
    Private Sub RecallDstPrint(ByVal ptImageParam As Integer, VectorMode As Boolean, ByRef MustRotate As Boolean, ByRef ptRecalledImage As Integer, ByVal nPageNo As Integer, ByRef nWidthPrint As Single, ByRef nHeightPrint As Single, ByRef nX1 As Single, ByRef nY1 As Single, ByVal bFit As Boolean)
        Dim nTmp As Single
        Dim nMargin As Single
        Dim nTopMargin As Single
        Dim nRatioImage As Single
        Dim nRatioPaper As Single

        ' Rotation needs two things: the integer parts of the height/width ratios must differ, and
        ' the image must exceed the paper on some side. Example: an 11 × 8.5 inch image has a
        ' ratio of 0.77, so Int gives 0. A portrait 8.5 × 11 paper has a ratio of 1.29, so Int
        ' gives 1. Since 11 > 8.5, the sides are swapped to 8.5 × 11 and the image is rotated.
        If m_AutomaticRotation Then
            nRatioImage = nHeightPrint / nWidthPrint
            nRatioPaper = GetPaperHeightWithOrientation() / GetPaperWidthWithOrientation()
            If ((Int(nRatioImage) <> Int(nRatioPaper)) And (nHeightPrint > GetPaperHeightWithOrientation() Or nWidthPrint > GetPaperWidthWithOrientation())) Then
                nTmp = nWidthPrint
                nWidthPrint = nHeightPrint
                nHeightPrint = nTmp
                If Not m_PDFMode Then
                    ' Outside PDF mode, the rotation is applied to ptRecalledImage, after
                    ' selecting the same page on it. PrintPageHandler draws and then disposes that
                    ' handle instead of the page image.
                    If modMain.CloneImage(ptRecalledImage, ptImageParam) = GdPictureStatus.OK Then

                        If nPageNo > 1 Then modMain.TiffSelectPage(ptRecalledImage, nPageNo - 1)
                        ptImageParam = ptRecalledImage
                    End If
                End If
                ' On the vector path nothing is rotated here. MustRotate makes PrintPageHandler
                ' pass Rotate270FlipNone to the PDF renderer instead.
                If Not VectorMode Then
                    modMain.Rotate(ptImageParam, RotateFlipType.Rotate270FlipNone, False)
                Else
                    MustRotate = True
                End If
            End If
        End If
        Dim nPrintPaperWidth As Single
        Dim nPrintPaperHeight As Single
        ' Hard margins in inches. With fit on, they are taken from both sides, matching the area
        ' CalcDestinationSize scaled into.
        GetMargins(nMargin, nTopMargin)
        If bFit Then
            nPrintPaperWidth = GetPaperWidthWithOrientation() - nMargin * 2
            nPrintPaperHeight = GetPaperHeightWithOrientation() - nTopMargin * 2
        Else
            nPrintPaperWidth = GetPaperWidthWithOrientation()
            nPrintPaperHeight = GetPaperHeightWithOrientation()
        End If
        Select Case m_ImageAlignment
            Case PrintAlignment.PrintAlignmentTopRight, PrintAlignment.PrintAlignmentMiddleRight, PrintAlignment.PrintAlignmentBottomRight
                ' Example: paper 8.5 inches wide, margin 0.25 and fit on gives a printable width
                ' of 8.0. A 6-inch-wide image right-aligned gets X1 = 2.0, and centred it gets X1
                ' = 1.0.
                nX1 = nPrintPaperWidth - nWidthPrint
            Case PrintAlignment.PrintAlignmentTopCenter, PrintAlignment.PrintAlignmentMiddleCenter, PrintAlignment.PrintAlignmentBottomCenter
                nX1 = (nPrintPaperWidth - nWidthPrint) / 2
            Case PrintAlignment.PrintAlignmentDefault
                ' The graphics origin sits at the printable area, so the negative hard margin puts
                ' the page at the paper corner when the caller gave no X (0). Left alignments are
                ' not listed, so they keep the incoming nX1.
                If nX1 = 0 Then nX1 = -nMargin
        End Select
        Select Case m_ImageAlignment
            Case PrintAlignment.PrintAlignmentMiddleLeft, PrintAlignment.PrintAlignmentMiddleRight, PrintAlignment.PrintAlignmentMiddleCenter
                ' Same rule vertically, using the printable height; top alignments keep nY1 as
                ' passed in.
                nY1 = (nPrintPaperHeight - nHeightPrint) / 2
            Case PrintAlignment.PrintAlignmentBottomLeft, PrintAlignment.PrintAlignmentBottomRight, PrintAlignment.PrintAlignmentBottomCenter
                nY1 = nPrintPaperHeight - nHeightPrint
            Case PrintAlignment.PrintAlignmentDefault
                ' Likewise for a Y of 0. Top alignments are not listed, so they keep the incoming
                ' nY1.
                If nY1 = 0 Then nY1 = -nTopMargin
        End Select
    End Sub
    ''' <summary>
    ''' Gives the printed size of one page in inches in nWidthPrint and nHeightPrint. When bFit is
    ''' set, the size is scaled to fill the printable area.
    ''' </summary>
    Private Sub CalcDestinationSize(ByVal ptImage As Integer, ByVal PageNo As Integer, VectorMode As Boolean, ByRef nWidthPrint As Single, ByRef nHeightPrint As Single, ByVal bFit As Boolean)
        If Not VectorMode Then
            ' A caller size is kept only if both sides are positive. Otherwise size = pixels /
            ' DPI, for example 2550 px at 300 DPI gives 8.5 inches. A missing DPI (0 or less)
            ' falls back to 72. The DPI fields are updated as a side effect.
            If Not (nWidthPrint > 0 And nHeightPrint > 0) Then
                Dim nImageHeight As Integer
                Dim nImageWidth As Integer

                modMain.GetWidth((ptImage), nImageWidth)
                modMain.GetHeight((ptImage), nImageHeight)

                modMain.GetHorizontalResolution(ptImage, m_Hres)
                modMain.GetVerticalResolution(ptImage, m_Vres)

                If m_Hres <= 0 Then m_Hres = 72.0
                If m_Vres <= 0 Then m_Vres = 72.0

                nWidthPrint = CSng(nImageWidth / m_Hres)
                nHeightPrint = CSng(nImageHeight / m_Vres)
            End If
        Else
            Dim pdfFile As New IntPtr(ptImage)
            Dim nOutWidth As Double
            Dim nOutHeight As Double
            ' On the vector path the page size always comes from modgdpdfplug for this page,
            ' replacing any value passed in.
            modgdpdfplug.GDPDFPLUGPageSizes(pdfFile, nOutWidth, nOutHeight, RotateFlipType.RotateNoneFlipNone, PageNo)
            nWidthPrint = CSng(nOutWidth)
            nHeightPrint = CSng(nOutHeight)
        End If

        Dim nZoom As Single
        If bFit Then
            Dim nPaperWidth As Single = GetPaperWidthWithOrientation()
            Dim nPaperHeight As Single = GetPaperHeightWithOrientation()

            Dim nTopMargin As Single
            Dim nMargin As Single
            GetMargins(nMargin, nTopMargin)
            Dim nPrintPaperWidth As Single = nPaperWidth - nMargin * 2
            Dim nPrintPaperHeight As Single = nPaperHeight - nTopMargin * 2

            ' Keeps the aspect ratio and may enlarge as well as shrink. Example: a 4 × 6 image
            ' (ratio 0.667) on an 8 × 10.5 printable area (ratio 0.762) is limited by height. The
            ' zoom is 10.5 / 6 = 1.75, giving 7 × 10.5.
            Dim RatioImage As Single = nWidthPrint / nHeightPrint
            Dim RatioPaper As Single = nPrintPaperWidth / nPrintPaperHeight
            If RatioImage < RatioPaper Then
                nZoom = nPrintPaperHeight / nHeightPrint
            Else
                nZoom = nPrintPaperWidth / nWidthPrint
            End If

            nWidthPrint = nWidthPrint * nZoom
            nHeightPrint = nHeightPrint * nZoom
        End If

    End Sub
	''' <summary>
	''' Returns the handle to draw for page nPage. In PDF mode this is a newly rendered image, which
	''' PrintPageHandler disposes after drawing. Otherwise it is the same handle, moved to page
	''' nPage - 1, since the GIF and TIFF calls count from 0. The selection status is stored in
	''' m_PrintStat.
	''' </summary>
	Private Function SelectPage(ByRef ptImage As Integer, ByVal nPage As Integer, ByVal Res As Double) As Integer
		Dim SelectPageRet As Integer
		Dim ptImageOurput As Integer

		If m_PDFMode Then
			PdfRenderPage(New IntPtr(ptImage), ptImageOurput, nPage, Res)
			SelectPageRet = ptImageOurput
		Else
			SelectPageRet = ptImage
			Select Case modMain.GetDescriptorImageFormat(ptImage)
				Case DocumentFormat.DocumentFormatGIF
					If modMain.GifIsMultiBitmapGif((ptImage)) Then
						m_PrintStat = modMain.GifSelectFrame(ptImage, nPage - 1)
					End If
				Case DocumentFormat.DocumentFormatTIFF
					If modMain.TiffIsMultiBitmapTiff((ptImage)) Then
						m_PrintStat = modMain.TiffSelectPage(ptImage, nPage - 1)
					End If
			End Select
		End If

		Return SelectPageRet
	End Function
	Private Sub PdfRenderPage(ByVal ptPdfFile As IntPtr, ByRef ImageID As Integer, ByVal nFrame As Integer, ByVal Res As Double)
		' If the license check fails, ImageID is left unset and the status stops the job.
		If modUnlock.CheckLicensePdfViewer() Then
			If m_ForceMaxPdfDpiRendering = -1 Then
				' Example: at Res 300 an 8.5 × 11 page targets 2550 × 3300 px. The larger of the
				' two zooms times 72 becomes the render DPI, so the page covers the paper in both
				' directions.
				Dim m_Pwidth As Integer = CInt(GetPaperWidthWithOrientation() * Res)
                Dim m_PHeight As Integer = CInt(GetPaperHeightWithOrientation() * Res)
				Dim zoomh, zoomw As Double
				zoomw = modgdpdfplug.GDPDFPLUGGetZoomForWidth(ptPdfFile, m_Pwidth, RotateFlipType.RotateNoneFlipNone, nFrame)
				zoomh = modgdpdfplug.GDPDFPLUGGetZoomForHeight(ptPdfFile, m_PHeight, RotateFlipType.RotateNoneFlipNone, nFrame)
				Res = Math.Max(zoomw, zoomh) * 72
			Else
				' A forced value replaces Res directly and is not bounded by
				' MAX_PDF_DPI_RENDERING.
				Res = m_ForceMaxPdfDpiRendering
			End If
            m_PrintStat = modgdpdfplug.GDPDFPLUGRenderPageToGdPictureImage(ImageID, ptPdfFile, nFrame, 1, Res, True, m_RenderFormFields, RotateFlipType.RotateNoneFlipNone, modgdpdfplug.PdfRasterDestinationDev.PRDPrinter, 0, 0)
        Else
			m_PrintStat = GdPictureStatus.PdfRasterizerPluginNotLoaded
		End If
    End Sub
	Public Sub SetFromToPage(ByVal m_FromParam As Integer, ByVal m_ToParam As Integer)
		' (0, 0) clears the range. Any other non-positive bound becomes 1, so (0, 5) gives 1..5.
		' (3, 0) gives 3..1, which PrintStartJob treats as a single page, page 3.
		If m_FromParam = 0 And m_ToParam = 0 Then
			m_SetFromTo = False
		Else
			m_From = CInt(IIf(m_FromParam > 0, m_FromParam, 1))
			m_To = CInt(IIf(m_ToParam > 0, m_ToParam, 1))
			m_SetFromTo = True
		End If
	End Sub
	Public Sub GetMargins(ByRef nLeftMargin As Single, ByRef m_TopMargin As Single)
        ' Hard margins come in hundredths of an inch and are returned in inches.
        nLeftMargin = CSng(m_prn.DefaultPageSettings.HardMarginX / 100)
        m_TopMargin = CSng(m_prn.DefaultPageSettings.HardMarginY / 100)
    End Sub
	Public Function SetPaperBin(ByVal nPaperBin As Integer) As Boolean
		Dim SetPaperBinRet As Boolean

		Try
			Dim i As Integer

			For i = 0 To m_prn.DefaultPageSettings.PrinterSettings.PaperSources.Count - 1
				' Applies the first source whose Kind matches. The result then checks the current
				' source, so it is true whenever the document already uses that kind, even without
				' a match.
				If CInt(m_prn.DefaultPageSettings.PrinterSettings.PaperSources(i).Kind) = nPaperBin Then
					m_prn.DefaultPageSettings.PaperSource = m_prn.DefaultPageSettings.PrinterSettings.PaperSources(i)
					Exit For
				End If
			Next i
			SetPaperBinRet = (m_prn.DefaultPageSettings.PaperSource.Kind = CType(nPaperBin, PaperSourceKind))
		Catch
			SetPaperBinRet = False
		End Try
		Return SetPaperBinRet
	End Function
	Public Function SetPaperBin(ByVal PaperBin As PaperSource) As Boolean
		Dim SetPaperBinRet As Boolean = True
		Try
			m_prn.DefaultPageSettings.PaperSource = PaperBin
		Catch
			SetPaperBinRet = False
		End Try
		Return SetPaperBinRet
	End Function
	Public Function GetPaperBin() As Integer
		Return m_prn.DefaultPageSettings.PaperSource.Kind
	End Function
	Public Function GetPrinterStat() As GdPictureStatus
		Return m_PrintStat
	End Function
    ''' <summary>
    ''' Fields must be set before Print, because Print raises PrintPageHandler for every page before
    ''' returning. The handler is attached only for this call and removed in Finally, so repeated
    ''' jobs do not stack handlers.
    ''' </summary>
    Private Sub PrintStartJob(ByVal ptImageParam As Integer, ByVal nX1 As Single, ByVal nY1 As Single, ByVal nWidthPrintParam As Single, ByVal nHeightPrintParam As Single, ByVal bFit As Boolean)
        Dim bFromTo As Boolean = False
        ' StandardPrintController prints without a progress window; otherwise the document's
        ' original controller is used.
        If m_HidePrintProgress Then
            Dim m_StdPrintController As New StandardPrintController
            m_prn.PrintController = CType(m_StdPrintController, System.Drawing.Printing.PrintController)
        Else
            m_prn.PrintController = m_DefaultPrintController
        End If
        m_PrintStat = GdPictureStatus.OK

        m_prn.DocumentName = m_DocumentName
        m_CurrentImage = ptImageParam
        m_X1 = nX1
        m_Y1 = nY1
        m_WidthPrintParam = nWidthPrintParam
        m_HeightPrintParam = nHeightPrintParam
        m_Fit = bFit

        m_Currentpage = 0
        Dim nFrameCount As Integer = GetImagePageCount(m_CurrentImage)

        ' Only multi-page images with From ≤ To get a range, clamped to the page count. Example: a
        ' 10-page TIFF with range 3..20 is clamped to 3..10, so 8 pages print. The clamped values
        ' stay in the fields for later jobs.
        If nFrameCount > 1 Then
            If m_To >= m_From Then
                bFromTo = True
                If m_From > nFrameCount Then m_From = nFrameCount
                If m_To > nFrameCount Then m_To = nFrameCount
            End If
        Else
            ' A single-page image always prints page 1, whatever range was set.
            m_From = 1
        End If
        ' Without an explicit valid range exactly one page prints, page m_From.
        If Not bFromTo Or Not m_SetFromTo Then
            m_PageToPrint = 1
        Else
            m_PageToPrint = (m_To - m_From) + 1
        End If
        AddHandler m_prn.PrintPage, AddressOf PrintPageHandler
        Try
            m_prn.Print()
        Finally
            RemoveHandler m_prn.PrintPage, AddressOf PrintPageHandler
        End Try
    End Sub
    ''' <summary>
    ''' Prints one page per call and reports through HasMorePages whether another call follows.
    ''' </summary>
    Private Sub PrintPageHandler(ByVal sender As Object, ByVal args As PrintPageEventArgs)
        Dim m_HHdc As IntPtr
        Dim nHeightPrint As Single
        Dim nWidthPrint As Single
        Dim nPageToPrint As Integer
        Dim nImageToPrint As Integer
        Dim ptRecalledImage As Integer
        Dim pdfFile As IntPtr
        ' The vector path is used only in PDF mode with no caller size, since the summed size is 0
        ' only when the caller passed none. Any explicit size sends PDF pages through
        ' rasterization instead.
        Dim bVectorMode As Boolean = m_PDFMode And (m_WidthPrintParam + m_HeightPrintParam = 0)
        Dim bPrinterVectorMode As Boolean = False
        Dim nPdfZoomFactor As Double
        ' This is raised before m_Currentpage advances, so PageLeft is one more than the value
        ' passed to AfterPrintPage.
        RaiseEvent BeforePrintPage(m_From + m_Currentpage, m_PageToPrint - m_Currentpage)
        Dim PrintDpi As Single = args.Graphics.DpiX
        ' Example: a 600 DPI printer rasterizes PDF pages at 400 DPI, and a 300 DPI printer at
        ' 300.
        Dim PdfDpi As Double = Math.Min(PrintDpi, MAX_PDF_DPI_RENDERING)
        m_Currentpage += 1
        ' Example: m_From = 3 makes the first call print page 3 and the second call page 4.
        nPageToPrint = m_From + (m_Currentpage - 1)
        nImageToPrint = m_CurrentImage
        ' After a failed page nothing more is drawn and the job ends.
        If m_PrintStat = GdPictureStatus.OK Then
            If Not bVectorMode Then
                With args.Graphics
                    .InterpolationMode = InterpolationMode.HighQualityBicubic
                    .SmoothingMode = SmoothingMode.None
                    .CompositingQuality = CompositingQuality.GammaCorrected
                    .PixelOffsetMode = PixelOffsetMode.Half
                End With
            End If
            ' Only PDF pages are rendered through the HDC. While it is held, the Graphics must not
            ' be drawn on (under libgdiplus the HDC is the Graphics itself, busy until released).
            If bVectorMode Then
                m_HHdc = args.Graphics.GetHdc()
                bPrinterVectorMode = False
                Dim mrf As RotateFlipType = RotateFlipType.RotateNoneFlipNone
                CalcDestinationSize(nImageToPrint, nPageToPrint, True, nWidthPrint, nHeightPrint, m_Fit)
                Dim pdfCurr As New IntPtr(nImageToPrint)
                ' The zoom is computed for a width of nWidthPrint × 96 pixels before
                ' RecallDstPrint may swap the sides. The render DPI passed below is this zoom
                ' times the printer DPI, and the origin is converted with the same zoom.
                nPdfZoomFactor = modgdpdfplug.GDPDFPLUGGetZoomForWidth(pdfCurr, CInt(nWidthPrint * 96), RotateFlipType.RotateNoneFlipNone, nPageToPrint)
                ' The literal 0 is accepted as ptRecalledImage because, in PDF mode,
                ' RecallDstPrint does not write to it.
                RecallDstPrint(nImageToPrint, True, bPrinterVectorMode, 0, nPageToPrint, nWidthPrint, nHeightPrint, m_X1, m_Y1, m_Fit)
                If bPrinterVectorMode Then mrf = RotateFlipType.Rotate270FlipNone
                pdfFile = New IntPtr(nImageToPrint)
                m_PrintStat = modgdpdfplug.GDPDFPLUGRenderPageToDC(m_HHdc, pdfFile, nPageToPrint, 1.0, nPdfZoomFactor * PrintDpi, True, m_RenderFormFields, mrf, modgdpdfplug.PdfRasterDestinationDev.PRDPrinter, CInt(m_X1 / nPdfZoomFactor * 72), CInt(m_Y1 / nPdfZoomFactor * 72))
            Else
                nImageToPrint = SelectPage(m_CurrentImage, nPageToPrint, PdfDpi)
                If m_PrintStat = GdPictureStatus.OK Then
                    ' The caller's size is reloaded each page, so CalcDestinationSize keeps it
                    ' when both sides are positive.
                    nWidthPrint = m_WidthPrintParam
                    nHeightPrint = m_HeightPrintParam
                    CalcDestinationSize(nImageToPrint, nPageToPrint, False, nWidthPrint, nHeightPrint, m_Fit)
                    RecallDstPrint(nImageToPrint, False, False, ptRecalledImage, nPageToPrint, nWidthPrint, nHeightPrint, m_X1, m_Y1, m_Fit)
                    If m_PrintStat = GdPictureStatus.OK Then
                        ' Raster pages are drawn on the page's Graphics, placed and sized in inches.
                        args.Graphics.PageUnit = GraphicsUnit.Inch
                        ' Draws the rotated copy if one was made, otherwise the selected page. The
                        ' copy is disposed at once, so only the page image remains.
                        args.Graphics.DrawImage(modMain.GetGdiplusBitmap(CInt(IIf(ptRecalledImage <> 0, ptRecalledImage, nImageToPrint))), m_X1, m_Y1, nWidthPrint, nHeightPrint)
                        If ptRecalledImage <> 0 Then modMain.DisposeImage(ptRecalledImage)
                        ptRecalledImage = 0
                    End If
                End If
                ' In PDF mode the page image was rendered just for this page, so it is disposed
                ' even when drawing was skipped.
                If m_PDFMode Then modMain.DisposeImage(nImageToPrint)
            End If
            ' The HDC is released before this call returns, after all vector rendering.
            If bVectorMode Then args.Graphics.ReleaseHdc(m_HHdc)
            ' Continues while pages remain and the last page succeeded.
            args.HasMorePages = m_Currentpage < m_PageToPrint AndAlso m_PrintStat = GdPictureStatus.OK

        Else
            args.HasMorePages = False
        End If
        ' Reports the page just handled, one lower than the number given to BeforePrintPage for
        ' the same call.
        RaiseEvent AfterPrintPage(m_From + m_Currentpage - 1, m_PageToPrint - m_Currentpage)
    End Sub
	''' <summary>
	''' Returns true only when the user confirms the dialog; the print outcome is read with
	''' GetPrinterStat.
	''' </summary>
	Public Function PrintImageDialog(ByVal ptImage As Integer, ByVal owner As IWin32Window, Optional ByVal bFit As Boolean = False, Optional ByVal nXDest As Single = Nothing, Optional ByVal nYDest As Single = Nothing, Optional ByVal nWidth As Single = Nothing, Optional ByVal nHeight As Single = Nothing) As Boolean
		Dim PrintImageDialogRet As Boolean
		Dim nFrameCount As Integer
		Dim pd As New System.Windows.Forms.PrintDialog

		nFrameCount = GetImagePageCount(ptImage)

		' The dialog works on the document's own PrinterSettings object, because PrinterSettings
		' is a class, so its edits already apply to m_prn. The setters below then bring the page
		' settings in line with the dialog.
		pd.PrinterSettings = m_prn.PrinterSettings
		' Multi-page images start with every page selected. Example: choosing "All" on a 5-page
		' TIFF keeps 1..5, so five pages print.
		If nFrameCount > 1 Then
			pd.PrinterSettings.MaximumPage = nFrameCount
			pd.PrinterSettings.MinimumPage = 1
			pd.PrinterSettings.FromPage = 1
			pd.PrinterSettings.ToPage = nFrameCount
			pd.AllowSelection = False
			pd.AllowSomePages = True
		Else
			pd.PrinterSettings.MaximumPage = 0
		End If

		pd.AllowPrintToFile = True
        pd.UseEXDialog = True

		If pd.ShowDialog(owner) = DialogResult.OK Then
			PrintImageDialogRet = True
			SelectPrinter(pd.PrinterSettings.PrinterName)
			SetCopies(pd.PrinterSettings.Copies)
			SetFromToPage(pd.PrinterSettings.FromPage, pd.PrinterSettings.ToPage)
			SetOrientation(CShort(IIf(pd.PrinterSettings.DefaultPageSettings.Landscape, PrinterOrientation.PrintOrientationHorizontal, PrinterOrientation.PrintOrientationVertical)))
			SetDuplexMode(pd.PrinterSettings.Duplex)
			SetPaperSize(pd.PrinterSettings.DefaultPageSettings.PaperSize)
			SetColorMode(CInt(IIf((pd.PrinterSettings.DefaultPageSettings.Color), PrintColorForm.PrintColorColor, PrintColorForm.PrintColorGray)))
			SetQuality(CType(pd.PrinterSettings.DefaultPageSettings.PrinterResolution.Kind, PrintQuality))
			SetPaperBin(pd.PrinterSettings.DefaultPageSettings.PaperSource)

			' Omitted Single arguments are 0. All zeros prints with bFit; any nonzero value prints
			' at the given origin and size, where bFit is not used.
			If nXDest = 0 And nYDest = 0 And nWidth = 0 And nHeight = 0 Then
				PrintImage(ptImage, bFit)
			Else
				PrintImageBySize(ptImage, nXDest, nYDest, nWidth, nHeight)
			End If
		End If
		Return PrintImageDialogRet
	End Function
End Class
