' Prints either a bitmap held by the bitmap manager or a PDF object through one PrintDocument,
' after the caller has applied paper, tray, color, copies, duplex, orientation and page-range
' settings to it. A caller picks the source with SetNativeImage or SetNativePDF together with
' PDFMode, then calls a PrintImage method or PrintImageDialog, and each of these ends in
' PrintStartJob. PrintStartJob copies the job parameters into fields, works out the page range and
' attaches PrintPageHandler for the length of one Print call. For each page the handler selects or
' renders the page, sizes it with CalcDestinationSize, places it and may rotate it with
' RecallDstPrint, and draws it and then any annotations. The job stops after the last page or at
' the first status other than OK, and that status stays readable through GetPrinterStat.
Imports System.Drawing.Printing

Friend NotInheritable Class cPrinter
    Implements IDisposable

#Region "various"
    Private m_Disposed As Boolean
#End Region
#Region "cPrinter"
    ''' <summary>
    ''' Every setting and every print job goes through this one document, and Dispose releases it.
    ''' </summary>
    Private m_prn As PrintDocument = New PrintDocument
    ''' <summary>
    ''' Taken from the document at construction, before anything changes it, so PrintStartJob can
    ''' put it back after a job that hid the progress display.
    ''' </summary>
    Private ReadOnly m_DefaultPrintController As PrintController = m_prn.PrintController
    ''' <summary>
    ''' m_From and m_To form a 1-based page range. New sets both to 1, and PrintStartJob clamps them
    ''' to the page count and keeps the clamped values for later jobs.
    ''' </summary>
    Private m_From As Integer
    Private m_To As Integer
    ''' <summary>
    ''' True only after SetFromToPage got a non-zero bound. While it is False, PrintStartJob prints
    ''' a single page.
    ''' </summary>
    Private m_SetFromTo As Boolean
    ''' <summary>
    ''' Status of the last job or page operation. PrintStartJob resets it to OK, and any later value
    ''' other than OK ends the job at the current page.
    ''' </summary>
    Private m_PrintStat As GdPictureStatus
    Private m_PdfplugUnlocked As Boolean
    ''' <summary>
    ''' m_PageToPrint is the number of pages in the job, and m_Currentpage counts the pages already
    ''' handled. PrintStartJob sets m_Currentpage to 0 before printing.
    ''' </summary>
    Private m_PageToPrint As Integer
    Private m_Currentpage As Integer
    ''' <summary>
    ''' Placement offsets in inches from the printable-area origin. The caller supplies them,
    ''' RecallDstPrint may overwrite them, and they carry over from page to page within a job.
    ''' </summary>
    Private m_X1 As Single
    Private m_Y1 As Single
    ''' <summary>
    ''' Requested print size in inches. When both are 0, each page's size is derived from the
    ''' source, and in PDF mode the page is drawn straight onto the printer graphics.
    ''' </summary>
    Private m_WidthPrintParam As Single
    Private m_HeightPrintParam As Single
    Private m_Fit As Boolean
    Private m_PDFMode As Boolean = False
    Private m_DocumentName As String = "GdPicture Print Process"
    ''' <summary>
    ''' PageNo is the 1-based source page number, and PageLeft is the number of pages that remain in
    ''' the job.
    ''' </summary>
    Public Event BeforePrintPage(ByRef PageNo As Integer, ByRef PageLeft As Integer)
    Public Event AfterPrintPage(ByRef PageNo As Integer, ByRef PageLeft As Integer)
    Private m_AutomaticRotation As Boolean
    Private m_ImageAlignment As PrintAlignment = PrintAlignment.PrintAlignmentDefault
    Private m_HidePrintProgress As Boolean = False
    ''' <summary>
    ''' -1 lets PdfRenderPage work out the rendering resolution from the paper size. A positive
    ''' value is used as that resolution directly.
    ''' </summary>
    Private m_ForceMaxPdfDpiRendering As Integer = -1
    Private m_RenderFormFields As Boolean = True
#End Region
    ''' <summary>
    ''' Recomputed at the start of each job from the caller's flag and the annotation license check.
    ''' </summary>
    Private m_RenderGdpictureAnnots As Boolean = True

    Friend Property ForceMaxPdfDpiRendering() As Integer
        Get
            ForceMaxPdfDpiRendering = m_ForceMaxPdfDpiRendering
        End Get
        Set(ByVal value As Integer)
            ' Only positive values or -1 are stored. For example, 0 or -5 is ignored and the
            ' previous value stays.
            If (value > 0 Or value = -1) = True Then m_ForceMaxPdfDpiRendering = value
        End Set
    End Property
    Friend Property PDFMode() As Boolean
        Get
            PDFMode = m_PDFMode
        End Get
        Set(ByVal sValue As Boolean)
            m_PDFMode = sValue
        End Set
    End Property
    Friend Property HidePrintProgress() As Boolean
        Get
            HidePrintProgress = m_HidePrintProgress
        End Get
        Set(ByVal sValue As Boolean)
            m_HidePrintProgress = sValue
        End Set
    End Property
    Friend Property RenderFormFields() As Boolean
        Get
            RenderFormFields = m_RenderFormFields
        End Get
        Set(ByVal sValue As Boolean)
            m_RenderFormFields = sValue
        End Set
    End Property
    Friend Property AutomaticRotation() As Boolean
        Get
            AutomaticRotation = m_AutomaticRotation
        End Get
        Set(ByVal sValue As Boolean)
            m_AutomaticRotation = sValue
        End Set
    End Property
    Friend Property ImageAlignment() As PrintAlignment
        Get
            ImageAlignment = m_ImageAlignment
        End Get
        Set(ByVal sValue As PrintAlignment)
            m_ImageAlignment = sValue
        End Set
    End Property
    Friend Property DocumentName() As String
        Get
            DocumentName = m_DocumentName
        End Get
        Set(ByVal sValue As String)
            m_DocumentName = sValue
        End Set
    End Property

    Friend Sub SetUserPaperSize(ByVal nPaperWidth As Single, ByVal nPaperHeight As Single)
        ' An exception, for example from a size too large for CInt, is swallowed and leaves the
        ' paper size unchanged.
        Try
            ' PaperSizeWidth and PaperSizeHeight is in 1/100 of an inch. So 8.5 x 11 inches = 850 x 1100
            Dim myPaperSize As New PaperSize("CustomPaperSize", CInt(nPaperWidth * 100), CInt(nPaperHeight * 100))
            m_prn.DefaultPageSettings.PaperSize = myPaperSize
        Catch
            ''
        End Try
    End Sub

    Friend Function GetPaperWidth() As Single
        Try
            ' The size is kept in hundredths of an inch, so 1100 becomes 11.0 inches. If reading
            ' it throws, 0 is returned.
            Return m_prn.DefaultPageSettings.PaperSize.Width / 100
        Catch
            Return 0
        End Try
    End Function

    Friend Function GetPaperHeight() As Single
        Try
            Return m_prn.DefaultPageSettings.PaperSize.Height / 100
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns the paper width with landscape and portrait orientation taken into account.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetPaperWidthWithOrientation() As Single
        ' When GetOrientation returns 1, the stored width is returned. For any other value the
        ' stored height is returned, so width and height trade places.
        If GetOrientation() = 1 Then Return GetPaperWidth() Else Return GetPaperHeight()
    End Function

    ''' <summary>
    ''' Returns the paper height with landscape and portrait orientation taken into account.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetPaperHeightWithOrientation() As Single
        If GetOrientation() = 1 Then Return GetPaperHeight() Else Return GetPaperWidth()
    End Function

    Friend Function GetDefaultPrinter() As String
        ' Returns the name currently set on the document's settings, which is not necessarily the
        ' one chosen by SelectPrinter if other settings were assigned later.
        Return m_prn.PrinterSettings.PrinterName
    End Function

    Friend Function SelectPrinter(ByVal PrinterName As String) As Boolean
        'set the PrinterName
        Dim myPRN As String

        SelectPrinter = False
        ' The match ignores case and surrounding spaces, but the name is stored exactly as it was
        ' passed. If no installed printer matches, the current printer stays and False is
        ' returned.
        myPRN = PrinterName.Trim().ToUpper()
        For i As Integer = 0 To PrinterSettings.InstalledPrinters.Count - 1
            If myPRN = PrinterSettings.InstalledPrinters.Item(i).Trim.ToUpper Then
                m_prn.PrinterSettings.PrinterName = PrinterName
                SelectPrinter = True
                Exit For
            End If
        Next
    End Function

    Friend Sub SetPrinterSettings(ByVal PS As PrinterSettings, ByVal PageCount As Integer)
        ' The settings object itself is assigned first. A PageCount of 0 then leaves the stored
        ' page range as it was.
        m_prn.PrinterSettings = PS
        If PageCount = 0 Then Return
        ' All pages maps to 1..PageCount. Otherwise a range is taken only when both bounds are
        ' non-zero, and each bound is capped at PageCount. For example, pages 3 to 10 with
        ' PageCount 5 becomes 3..5.
        If PS.PrintRange = PrintRange.AllPages Then
            SetFromToPage(1, PageCount)
        ElseIf Not (PS.FromPage = 0 Or PS.ToPage = 0) Then
            SetFromToPage(Math.Min(PS.FromPage, PageCount), Math.Min(PS.ToPage, PageCount))
        End If
    End Sub

    Friend Function GetPrinterSettings() As PrinterSettings
        Return m_prn.PrinterSettings
    End Function

    Friend Function GetColorMode() As PrinterColorMode
        Try
            ' If reading the setting throws, for example for a printer that cannot be reached,
            ' PrinterColorModeUnknown is returned.
            If m_prn.DefaultPageSettings.Color Then Return PrinterColorMode.PrinterColorModeColor Else Return PrinterColorMode.PrinterColorModeGray
        Catch
            Return PrinterColorMode.PrinterColorModeUnknown
        End Try
    End Function

    Friend Function SetColorMode(ByVal colorMode As PrinterColorMode) As GdPictureStatus
        Try
            ' Any value other than color, including Unknown, switches the page settings to gray.
            If colorMode = PrinterColorMode.PrinterColorModeColor Then
                m_prn.DefaultPageSettings.Color = True
            Else
                m_prn.DefaultPageSettings.Color = False
            End If
            Return GdPictureStatus.OK
        Catch ex As Exception
            ' The exception goes back as a status through ToGdPictureStatus and is not rethrown.
            Return ToGdPictureStatus(ex)
        End Try
    End Function

    Friend Function GetQuality() As PrintQuality
        'get the current PrintQuality
        Try
            ' If reading the resolution throws, PrintQualityCustom is returned.
            Return m_prn.DefaultPageSettings.PrinterResolution.Kind
        Catch
            Return PrintQuality.PrintQualityCustom
        End Try
    End Function

    Friend Sub SetQuality(ByVal nQuality As PrintQuality)
        Try
            'set DefaultPageSettings.PrinterResolution as a member of DefaultPageSettings.PrinterSettings.PrinterResolutions
            For i As Integer = 0 To m_prn.DefaultPageSettings.PrinterSettings.PrinterResolutions.Count - 1
                ' The loop does not stop at a match, so the last resolution in the printer's list
                ' with this Kind is kept. With no match the resolution stays unchanged.
                If m_prn.DefaultPageSettings.PrinterSettings.PrinterResolutions(i).Kind = nQuality Then
                    m_prn.DefaultPageSettings.PrinterResolution = m_prn.DefaultPageSettings.PrinterSettings.PrinterResolutions(i)
                End If
            Next
        Catch
            ''
        End Try
    End Sub

    Friend Sub SetPrinterResolution(ByVal Resolution As System.Drawing.Printing.PrinterResolution)
        m_prn.DefaultPageSettings.PrinterResolution = Resolution
    End Sub

    Friend Function GetpaperSize() As Integer
        'get the current paper size
        '   if it is Letter, Legal, A4,.....
        Try
            ' Returns the Kind of the current paper, or 0 if reading it throws.
            Return m_prn.DefaultPageSettings.PaperSize.Kind
        Catch
            Return 0
        End Try
    End Function

    Friend Sub SetPaperSize(ByVal nPaperSize As Integer)
        Try
            'set Paper Size
            'same method as SetQuality()
            For i As Integer = 0 To m_prn.DefaultPageSettings.PrinterSettings.PaperSizes.Count - 1
                ' This compares RawKind, so custom driver sizes can be chosen as well. The first
                ' match wins, and an unknown number leaves the paper unchanged.
                If m_prn.DefaultPageSettings.PrinterSettings.PaperSizes(i).RawKind = nPaperSize Then
                    m_prn.DefaultPageSettings.PaperSize = m_prn.DefaultPageSettings.PrinterSettings.PaperSizes(i)
                    Exit For
                End If
            Next
        Catch
            ''
        End Try
    End Sub

    Friend Sub SetPaperSize(ByVal PaperSize As PaperSize)
        Try
            'set Paper Size
            m_prn.DefaultPageSettings.PaperSize = PaperSize
        Catch
            ''
        End Try
    End Sub

    Friend Sub SetCopies(ByVal nCopies As Short)
        Try
            'set Copies number to the Printer
            m_prn.PrinterSettings.Copies = nCopies
        Catch
            ''
        End Try
    End Sub

    Friend Function GetCopies() As Short
        Try
            'get Copies number to the Printer
            Return (m_prn.PrinterSettings.Copies)
        Catch
            ' 0 means the copy count could not be read.
            Return 0
        End Try
    End Function

    Friend Function GetPrintersCount() As Integer
        Return PrinterSettings.InstalledPrinters.Count
    End Function

    Friend Function GetPrinterName(ByVal nPrinterID As Integer) As String
        GetPrinterName = ""
        Try
            ' nPrinterID is 1-based, so 1 is the first installed printer. An index out of range
            ' makes the method return an empty string.
            GetPrinterName = PrinterSettings.InstalledPrinters.Item(nPrinterID - 1)
        Catch
            ''
        End Try
    End Function

    Friend Sub SetDuplexMode(ByVal nDuplexMode As Duplex)
        Try
            ' A value the printer settings reject is swallowed, and the previous duplex mode
            ' stays.
            m_prn.PrinterSettings.Duplex = nDuplexMode
        Catch
            ''
        End Try
    End Sub

    Friend Function GetDuplexMode() As Duplex
        Try
            Return m_prn.PrinterSettings.Duplex
        Catch
            Return 0
        End Try
    End Function

    Friend Sub New()
        ' These defaults make a job that never calls SetFromToPage print page 1 only.
        m_From = 1
        m_To = 1
    End Sub

    Friend Sub SetOrientation(ByVal nOrientation As Short)
        Try
            ' Values other than the two orientation constants leave the orientation unchanged.
            If nOrientation = PrinterOrientation.PrinterOrientationPortrait Then m_prn.DefaultPageSettings.Landscape = False
            If nOrientation = PrinterOrientation.PrinterOrientationLandscape Then m_prn.DefaultPageSettings.Landscape = True
        Catch
            ''
        End Try
    End Sub

    Friend Function GetOrientation() As Short
        ' Portrait is the result unless the page settings report landscape. It is also the result
        ' when reading the setting throws.
        GetOrientation = PrinterOrientation.PrinterOrientationPortrait
        Try
            If m_prn.DefaultPageSettings.Landscape Then GetOrientation = PrinterOrientation.PrinterOrientationLandscape
        Catch
            ''
        End Try
    End Function

    Friend Sub SetFromToPage(ByVal m_FromParam As Integer, ByVal m_ToParam As Integer)
        'set the Print From/To Page
        If (m_FromParam = 0 And m_ToParam = 0) Then
            m_SetFromTo = False
        Else
            m_From = CInt(IIf(m_FromParam > 0, m_FromParam, 1))
            m_To = CInt(IIf(m_ToParam > 0, m_ToParam, 1))
            m_SetFromTo = True
        End If
    End Sub

    Friend Sub GetMargins(ByRef LeftMargin As Single, ByRef TopMargin As Single)
        ' Hard margins come in hundredths of an inch. They are returned in inches to match the
        ' paper sizes.
        LeftMargin = m_prn.DefaultPageSettings.HardMarginX / 100
        TopMargin = m_prn.DefaultPageSettings.HardMarginY / 100
    End Sub

    Friend Function SetPaperBin(ByVal RawKind As Integer) As Boolean
        SetPaperBin = False
        For Each PS As PaperSource In m_prn.PrinterSettings.PaperSources
            ' The first source whose RawKind matches is assigned, and True is returned. If none
            ' matches, the tray is left as it is and False is returned.
            If PS.RawKind = RawKind Then m_prn.DefaultPageSettings.PaperSource = PS : Return True
        Next
    End Function

    Friend Function SetPaperBin(ByVal PaperBin As PaperSource) As Boolean
        ' Matches by RawKind, so an equal source object taken from a different settings instance
        ' is accepted.
        Return SetPaperBin(PaperBin.RawKind)
    End Function

    Friend Function GetPaperBin() As Integer
        GetPaperBin = m_prn.DefaultPageSettings.PaperSource.Kind
    End Function

    Friend Function GetPrinterStat() As GdPictureStatus
        GetPrinterStat = m_PrintStat
    End Function

#Region "Print"

    ''' <summary>
    ''' Identifier of the source image in the bitmap manager. It is used while m_PDFMode is False,
    ''' and m_NativePDF is used while it is True. One of the two must be set before a print call.
    ''' </summary>
    Private m_NativeImage As Integer
    Private m_NativePDF As GdPicturePDF

    Friend Sub SetNativeImage(ByVal ImageID As Integer)
        m_NativeImage = ImageID
    End Sub

    Friend Sub SetNativePDF(ByVal PDF As GdPicturePDF)
        m_NativePDF = PDF
    End Sub

    Friend Sub PrintImage(ByVal bFit As Boolean, ByVal RenderAnnot As Boolean)
        ' Returns at once when no printer is installed. The four zeros ask for the natural or
        ' fitted size at the default position.
        If Me.GetPrintersCount() <= 0 Then Return
        PrintStartJob(0, 0, 0, 0, bFit, RenderAnnot)
    End Sub

    Friend Function PrintImage2Printer(ByVal sPrinterName As String, ByVal bFit As Boolean, ByVal RenderAnnot As Boolean) As Boolean
        Dim myToReturn As Boolean
        ' Printing happens only when the name matched an installed printer, and the return value
        ' tells whether it did.
        myToReturn = SelectPrinter(sPrinterName)
        If myToReturn = True Then
            PrintImage(bFit, RenderAnnot)
        End If
        Return myToReturn
    End Function

    Friend Sub PrintImageBySize(ByVal nXDest As Single, ByVal nYDest As Single, ByVal nWidth As Single, ByVal nHeight As Single, ByVal RenderAnnot As Boolean)
        If Me.GetPrintersCount() <= 0 Then Return
        PrintStartJob(nXDest, nYDest, nWidth, nHeight, False, RenderAnnot)
    End Sub

    Friend Function PrintImageBySize2Printer(ByVal ptImage As Integer, ByVal sPrinterName As String, ByVal nXDest As Single, ByVal nYDest As Single, ByVal nWidth As Single, ByVal nHeight As Single, ByVal RenderAnnot As Boolean) As Boolean
        Dim myToReturn As Boolean

        myToReturn = SelectPrinter(sPrinterName)

        If myToReturn = True Then
            PrintImageBySize(nXDest, nYDest, nWidth, nHeight, RenderAnnot)
        End If
        Return myToReturn
    End Function

    Friend Function PrintImageDialog(ByVal owner As IWin32Window, ByVal bFit As Boolean, Optional ByVal nXDest As Single = 0, Optional ByVal nYDest As Single = 0, Optional ByVal nWidth As Single = 0, Optional ByVal nHeight As Single = 0, Optional ByVal RenderAnnot As Boolean = False) As Boolean
        ' The dialog gets the document's own settings object, so the page limits written below
        ' also change m_prn's settings.
        Using fPrintDialog As New PrintDialog
            Dim MaxPageSize As Integer = GetImagePageCount()
            fPrintDialog.PrinterSettings = m_prn.PrinterSettings
            fPrintDialog.ShowHelp = True
            fPrintDialog.ShowNetwork = True
            fPrintDialog.UseEXDialog = True
            fPrintDialog.AllowPrintToFile = True

            ' Page selection is offered only for multi-page sources, with the range preset to all
            ' pages. A MaximumPage of 0 blocks choosing pages for single-page sources.
            If MaxPageSize > 1 Then
                fPrintDialog.PrinterSettings.MaximumPage = MaxPageSize
                fPrintDialog.PrinterSettings.MinimumPage = 1
                fPrintDialog.PrinterSettings.FromPage = 1
                fPrintDialog.PrinterSettings.ToPage = MaxPageSize
                fPrintDialog.AllowSelection = False
                fPrintDialog.AllowSomePages = True
            Else
                fPrintDialog.PrinterSettings.MaximumPage = 0
            End If

            Try
                ' The method returns True only when the dialog closes with OK. Cancel returns the
                ' default False.
                If fPrintDialog.ShowDialog(owner) = DialogResult.OK Then
                    PrintImageDialog = True

                    ' The chosen settings are copied back and the range is stored before printing,
                    ' so PrintStartJob sees the pages the user picked.
                    m_prn.DefaultPageSettings = fPrintDialog.PrinterSettings.DefaultPageSettings
                    m_prn.PrinterSettings = fPrintDialog.PrinterSettings
                    SetFromToPage(m_prn.PrinterSettings.FromPage, m_prn.PrinterSettings.ToPage)

                    'main Print GO !!!
                    If nXDest = 0 And nYDest = 0 And nWidth = 0 And nHeight = 0 Then
                        PrintImage(bFit, RenderAnnot)
                    Else
                        PrintImageBySize(nXDest, nYDest, nWidth, nHeight, RenderAnnot)
                    End If
                End If
            Catch ex As Exception
                ' A failure here is recorded as a status and is not thrown to the caller.
                m_PrintStat = ToGdPictureStatus(ex)
            End Try
        End Using
    End Function

    Private Function GetImagePageCount() As Integer
        If m_PDFMode = False Then
            ' GIF and TIFF counts are written through the ByRef argument straight into the
            ' function's return value. Every other format counts as one page.
            Select Case Globals.GdPictureBitmapManager.GetDescriptorImageFormat(m_NativeImage)
                Case DocumentFormat.DocumentFormatGIF
                    Globals.GdPictureBitmapManager.GifGetFrameCount(m_NativeImage, GetImagePageCount)
                Case DocumentFormat.DocumentFormatTIFF
                    Globals.GdPictureBitmapManager.TiffGetPageCount(m_NativeImage, GetImagePageCount)
                Case Else
                    Return 1
            End Select
        Else
            Return m_NativePDF.GetPageCount
        End If
    End Function

    Private Sub GetPrintableDims(ByRef W As Single, ByRef H As Single)
        Dim LeftMargin, TopMargin As Single

        ' Printable size in inches is the paper size after orientation minus a hard margin on each
        ' side.
        GetMargins(LeftMargin, TopMargin)
        W = GetPaperWidthWithOrientation() - LeftMargin * 2
        H = GetPaperHeightWithOrientation() - TopMargin * 2
    End Sub

    Private Sub RecallDstPrint(ByVal ImageID As Integer, ByRef Rotate270 As Boolean, ByRef ptRecalledImage As Integer, ByVal nPageNo As Integer, ByRef nWidthPrint As Single, ByRef nHeightPrint As Single)
        Dim nTmp, LeftMargin, TopMargin, W, H As Single
        Dim aspectImg, aspectPage As Single 'indique le ratio image et de la page imprimable : >= 1 image plus large que haut

        ' aspectImg and aspectPage are height over width, and Int truncates them. For example, an
        ' 11 x 8.5 image gives 0 while an 8.5 x 11 page gives 1, so the two differ. A rotation
        ' happens only when that holds and the image also overruns the page.
        If m_AutomaticRotation Then
            aspectImg = nHeightPrint / nWidthPrint
            aspectPage = GetPaperHeightWithOrientation() / GetPaperWidthWithOrientation()
            'si les deux sens sont differents ET que l'impression se fait hors page alors rotation
            If (Int(aspectImg) <> Int(aspectPage)) And (nHeightPrint > GetPaperHeightWithOrientation() Or nWidthPrint > GetPaperWidthWithOrientation()) Then
                Rotate270 = True 'rotation à 90 degres necessaire
                'permutation largeur/hauteur pour test suivant
                nTmp = nWidthPrint
                ' Width and height trade places so that the alignment below uses the rotated size.
                nWidthPrint = nHeightPrint
                nHeightPrint = nTmp
                '
                If Globals.GdPictureBitmapManager.CloneImage(ptRecalledImage, ImageID) = GdPictureStatus.OK Then
                    'select page in cloned image before rotation
                    If nPageNo > 1 Then Globals.GdPictureBitmapManager.TiffSelectPage(ptRecalledImage, nPageNo - 1)
                    ImageID = ptRecalledImage
                End If
                'rotate image
                Globals.GdPictureBitmapManager.Rotate(ImageID, RotateFlipType.Rotate270FlipNone, False)
            End If
        End If

        ' Alignment works in the printable area, which is the paper after orientation minus both
        ' hard margins.
        GetMargins(LeftMargin, TopMargin)
        W = GetPaperWidthWithOrientation() - LeftMargin * 2
        H = GetPaperHeightWithOrientation() - TopMargin * 2

        ' Offsets are in inches from the printable-area origin, with W being the printable width.
        ' For example, with W = 8.0 and a 6-inch-wide image, right alignment gives 2.0 and center
        ' gives 1.0. Left alignments, and Default with fit or with an X given (not 0), leave m_X1
        ' as the caller or an earlier page set it.
        Select Case m_ImageAlignment
            Case PrintAlignment.PrintAlignmentMiddleRight, PrintAlignment.PrintAlignmentTopRight, PrintAlignment.PrintAlignmentBottomRight
                m_X1 = (W - nWidthPrint)
            Case PrintAlignment.PrintAlignmentMiddleCenter, PrintAlignment.PrintAlignmentTopCenter, PrintAlignment.PrintAlignmentBottomCenter
                m_X1 = (W - nWidthPrint) / 2
            Case PrintAlignment.PrintAlignmentDefault
                ' Only a zero X offset without fitting is moved to -LeftMargin. This puts the
                ' image at the paper edge instead of at the printable-area origin.
                If m_Fit = False And m_X1 = 0 Then
                    m_X1 = -LeftMargin
                End If
        End Select
        ' Top alignments, and Default with fit or with a Y given (not 0), leave m_Y1 unchanged.
        Select Case m_ImageAlignment
            Case PrintAlignment.PrintAlignmentMiddleLeft, PrintAlignment.PrintAlignmentMiddleRight, PrintAlignment.PrintAlignmentMiddleCenter
                m_Y1 = (H - nHeightPrint) / 2
            Case PrintAlignment.PrintAlignmentBottomLeft, PrintAlignment.PrintAlignmentBottomRight, PrintAlignment.PrintAlignmentBottomCenter
                m_Y1 = (H - nHeightPrint)
            Case PrintAlignment.PrintAlignmentDefault
                If m_Fit = False And m_Y1 = 0 Then
                    m_Y1 = -TopMargin
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Does the same placement as the bitmap version but rotates no image. Rotate270 is only
    ''' reported back, and the caller passes it on to the PDF renderer as the rotation.
    ''' </summary>
    Private Sub RecallDstPrint(ByVal PDF As GdPicturePDF, ByRef Rotate270 As Boolean, ByRef ptRecalledImage As Integer, ByVal nPageNo As Integer, ByRef nWidthPrint As Single, ByRef nHeightPrint As Single)
        Dim nTmp, LeftMargin, TopMargin, W, H As Single
        Dim AspectImg, AspectPage As Single 'Indicate the ratio between the image and the printable area : >= 1 wider image than high

        If m_AutomaticRotation Then
            ' Same truncated aspect-ratio test as the bitmap version, applied to the PDF page
            ' size.
            AspectImg = nHeightPrint / nWidthPrint
            AspectPage = GetPaperHeightWithOrientation() / GetPaperWidthWithOrientation()
            'if the aspect ratio are different AND the document is printed outside the page then rotate the document
            If (Int(AspectImg) <> Int(AspectPage)) And (nHeightPrint > GetPaperHeightWithOrientation() Or nWidthPrint > GetPaperWidthWithOrientation()) Then
                Rotate270 = True 'rotation 90 required
                'switch width and height for the following tests
                nTmp = nWidthPrint
                nWidthPrint = nHeightPrint
                nHeightPrint = nTmp
            End If
        End If

        GetMargins(LeftMargin, TopMargin)
        W = GetPaperWidthWithOrientation() - LeftMargin * 2
        H = GetPaperHeightWithOrientation() - TopMargin * 2

        Select Case m_ImageAlignment
            Case PrintAlignment.PrintAlignmentMiddleRight, PrintAlignment.PrintAlignmentTopRight, PrintAlignment.PrintAlignmentBottomRight
                m_X1 = W - nWidthPrint
            Case PrintAlignment.PrintAlignmentMiddleCenter, PrintAlignment.PrintAlignmentTopCenter, PrintAlignment.PrintAlignmentBottomCenter
                m_X1 = (W - nWidthPrint) / 2
            Case PrintAlignment.PrintAlignmentDefault
                ' With Default alignment and no fitting, a zero offset moves back by the hard
                ' margin so the page starts at the paper edge.
                If m_Fit = False And m_X1 = 0 Then m_X1 = -LeftMargin
        End Select
        Select Case m_ImageAlignment
            Case PrintAlignment.PrintAlignmentMiddleLeft, PrintAlignment.PrintAlignmentMiddleRight, PrintAlignment.PrintAlignmentMiddleCenter
                m_Y1 = (H - nHeightPrint) / 2
            Case PrintAlignment.PrintAlignmentBottomLeft, PrintAlignment.PrintAlignmentBottomRight, PrintAlignment.PrintAlignmentBottomCenter
                m_Y1 = (H - nHeightPrint)
            Case PrintAlignment.PrintAlignmentDefault
                If m_Fit = False And m_Y1 = 0 Then m_Y1 = -TopMargin
        End Select
    End Sub

    Private Sub CalcDestinationSize(ByVal ImageID As Integer, ByVal PageNo As Integer, ByRef nWidthPrint As Single, ByRef nHeightPrint As Single)
        Dim m_ResX, m_ResY As Single
        Dim RatioMaxChange, autorisedRatioMaxChange As Single
        Dim LeftMargin, TopMargin, W, H As Single
        Dim ImgWidth As Integer
        Dim ImgHeight As Integer

        ' A size given by the caller is used only when both dimensions are positive. Otherwise the
        ' size comes from pixels and resolution, with 72 dpi used when a resolution is not
        ' positive. For example, 2550 pixels at 300 dpi gives 8.5 inches.
        If Not (nWidthPrint > 0 And nHeightPrint > 0) Then
            Globals.GdPictureBitmapManager.GetWidth(ImageID, ImgWidth)
            Globals.GdPictureBitmapManager.GetHeight(ImageID, ImgHeight)
            Globals.GdPictureBitmapManager.GetHorizontalResolution(ImageID, m_ResX)
            Globals.GdPictureBitmapManager.GetVerticalResolution(ImageID, m_ResY)
            If m_ResX <= 0 Then m_ResX = 72
            If m_ResY <= 0 Then m_ResY = 72
            nWidthPrint = ImgWidth / m_ResX
            nHeightPrint = ImgHeight / m_ResY
        End If

        ' Fitting scales both dimensions by one factor, so the aspect ratio is kept. For example,
        ' an 8.5 x 11 image (0.773) on an 8 x 10.5 printable area (0.762) is scaled by width: the
        ' factor is 8 / 8.5, giving about 8 x 10.35.
        If m_Fit Then
            GetMargins(LeftMargin, TopMargin)
            W = GetPaperWidthWithOrientation() - LeftMargin * 2
            H = GetPaperHeightWithOrientation() - TopMargin * 2

            ' calculate sub-sampling value
            '   if m_RatioChange < 0 image is reduced by m_RatioChange times
            '   if m_RatioChange > 0 image is reduced by 1/m_RatioChange times = increased by m_RatioChange times
            autorisedRatioMaxChange = nWidthPrint / nHeightPrint
            RatioMaxChange = W / H

            ' An image that is narrower for its height than the printable area runs out of height
            ' first, so height decides the factor. Otherwise width decides it.
            If (autorisedRatioMaxChange < RatioMaxChange) Then
                'Selection size for height
                RatioMaxChange = H / nHeightPrint
            Else
                'Selection size for width
                RatioMaxChange = W / nWidthPrint
            End If
            nWidthPrint = nWidthPrint * RatioMaxChange
            nHeightPrint = nHeightPrint * RatioMaxChange
        End If
    End Sub

    Private Sub CalcDestinationSize(ByVal PDF As GdPicturePDF, ByRef nWidthPrint As Single, ByRef nHeightPrint As Single)
        Dim RatioMaxChange, autorisedRatioMaxChange As Single
        Dim LeftMargin, TopMargin, W, H As Single
        Dim Width, Height As Double

        ' The page size of the currently selected PDF page always replaces the incoming values.
        ' The values are then treated in the same inch units as the printable area.
        PDF.GDPDFPLUGPageSizes(Width, Height, RotateFlipType.RotateNoneFlipNone)
        nWidthPrint = CSng(Width)
        nHeightPrint = CSng(Height)

        If m_Fit Then
            GetMargins(LeftMargin, TopMargin)
            W = GetPaperWidthWithOrientation() - LeftMargin * 2
            H = GetPaperHeightWithOrientation() - TopMargin * 2

            ' calculate sub-sampling value
            '   if m_RatioChange < 0 image is reduced by m_RatioChange times
            '   if m_RatioChange > 0 image is reduced by 1/m_RatioChange times = increased by m_RatioChange times
            autorisedRatioMaxChange = nWidthPrint / nHeightPrint
            RatioMaxChange = W / H

            ' Uses the same fit choice as the bitmap version: the dimension that reaches the
            ' printable-area limit first decides the single scale factor.
            If autorisedRatioMaxChange < RatioMaxChange Then
                'Selection size for height
                RatioMaxChange = H / nHeightPrint
            Else
                'Selection size for width
                RatioMaxChange = W / nWidthPrint
            End If
            nWidthPrint = nWidthPrint * RatioMaxChange
            nHeightPrint = nHeightPrint * RatioMaxChange
        End If
    End Sub

    Private Function SelectPage(ByVal nPage As Integer, ByVal Res As Single) As Integer
        ' In PDF mode the page is rendered into a new image, which is the return value, and the
        ' PDF's current page is put back afterwards. The caller must dispose the returned image.
        If m_PDFMode Then
            Dim LastSelectedPage As Integer = m_NativePDF.GetCurrentPage()
            m_NativePDF.SelectPage(nPage)
            PdfRenderPage(SelectPage, Res)
            m_NativePDF.SelectPage(LastSelectedPage)
        Else
            ' In bitmap mode the source image itself is returned with the frame or page nPage - 1
            ' selected. A single-frame source leaves m_PrintStat unchanged.
            SelectPage = m_NativeImage
            Select Case Globals.GdPictureBitmapManager.GetDescriptorImageFormat(m_NativeImage)
                Case DocumentFormat.DocumentFormatGIF
                    If Globals.GdPictureBitmapManager.GifIsMultiBitmapGif(m_NativeImage) Then
                        m_PrintStat = Globals.GdPictureBitmapManager.GifSelectFrame(m_NativeImage, nPage - 1)
                    End If
                Case DocumentFormat.DocumentFormatTIFF
                    If Globals.GdPictureBitmapManager.TiffIsMultiBitmapTiff(m_NativeImage) Then
                        m_PrintStat = Globals.GdPictureBitmapManager.TiffSelectPage(m_NativeImage, nPage - 1)
                    End If
            End Select
        End If
    End Function

    Private Sub PdfRenderPage(ByRef ImageID As Integer, ByVal Res As Single)
        If CheckLicensePdfViewer() = True Then
            'Reduce the Dots Per Inch to reduce the memory to allocate for rendering
            If m_ForceMaxPdfDpiRendering = -1 Then
                Dim PageWDots As Integer = CInt(GetPaperWidthWithOrientation() * Res)
                Dim PageHDots As Integer = CInt(GetPaperHeightWithOrientation() * Res)
                Dim ZoomWidth As Double = m_NativePDF.GDPDFPLUGGetZoomForWidth(PageWDots, RotateFlipType.RotateNoneFlipNone)
                Dim ZoomHeight As Double = m_NativePDF.GDPDFPLUGGetZoomForHeight(PageHDots, RotateFlipType.RotateNoneFlipNone)
                Res = CSng(Math.Max(ZoomWidth, ZoomHeight) * 72)
            Else
                Res = m_ForceMaxPdfDpiRendering
            End If
            ' The result goes into m_PrintStat, which PrintPageHandler checks before it uses the
            ' image.
            m_PrintStat = m_NativePDF.GDPDFPLUGRenderPageToGdPictureImage(ImageID, 1, Res, True, m_RenderFormFields, RotateFlipType.RotateNoneFlipNone, GdPicturePDFGlobals.PdfRasterDestinationDev.PRDPrinter, 0, 0, Imaging.PixelFormat.Format32bppPArgb, False, Nothing, True)
        Else
            ' Without the viewer license nothing is rendered, and the status stops the job after
            ' this page.
            m_PrintStat = GdPictureStatus.InvalidLicense
        End If
    End Sub


    Private Sub PrintStartJob(ByVal nX1 As Single, ByVal nY1 As Single, ByVal nWidthPrintParam As Single, ByVal nHeightPrintParam As Single, ByVal bFit As Boolean, ByVal RenderAnnot As Boolean)
        Dim iPageCount As Integer
        Dim bMultiPages As Boolean = False
        Dim m_CurrentSelectedPage As Integer

        ' StandardPrintController is set only while HidePrintProgress is True; otherwise the
        ' document's starting controller is put back.
        If m_HidePrintProgress = True Then
            Dim myStandardPrintcontroller As New StandardPrintController
            m_prn.PrintController = myStandardPrintcontroller
        Else
            m_prn.PrintController = m_DefaultPrintController
        End If

        'reset print stat value
        m_PrintStat = GdPictureStatus.OK
        ' PrintPageHandler gets only event arguments, so every job parameter is copied into fields
        ' that the handler reads for each page.
        m_prn.DocumentName = m_DocumentName
        m_X1 = nX1
        m_Y1 = nY1
        m_WidthPrintParam = nWidthPrintParam
        m_HeightPrintParam = nHeightPrintParam
        m_Fit = bFit
        m_Currentpage = 0

        ' Annotations are drawn only when the caller asks for them and the annotation license
        ' check passes.
        m_RenderGdpictureAnnots = RenderAnnot AndAlso (CheckLicenseAnnot(False))

        iPageCount = GetImagePageCount()

        'configure print process for MultiPage/MultiFrame image OR 1pg pdf
        If iPageCount > 1 Then
            ' A range counts only when m_To is not below m_From. Bounds beyond the page count are
            ' clamped, so 3..12 on a 10-page TIFF becomes 3..10 and prints 8 pages. A single-page
            ' source always starts at page 1.
            If m_To >= m_From Then
                bMultiPages = True
                'ajust from/to
                If m_From > iPageCount Then m_From = iPageCount
                If m_To > iPageCount Then m_To = iPageCount
            End If
        Else
            m_From = 1
        End If

        'set pages to print number
        If (Not bMultiPages) Or (Not m_SetFromTo) Then
            m_PageToPrint = 1
        Else
            m_PageToPrint = m_To - m_From + 1
        End If

        If m_PDFMode Then
            ' The direct-drawing path selects pages on the PDF object itself, so the page selected
            ' before the job is saved here and put back in Finally.
            m_CurrentSelectedPage = m_NativePDF.GetCurrentPage()
        End If

        ' The handler is attached only for this call and removed in Finally, so repeated jobs do
        ' not stack handlers. Print runs synchronously and raises PrintPage once per page until
        ' HasMorePages is False.
        AddHandler m_prn.PrintPage, AddressOf PrintPageHandler
        Try
            'PrintStart !!!
            m_prn.Print()
        Catch ex As Exception
            ' Any exception from the print run is reduced to GenericError.
            m_PrintStat = GdPictureStatus.GenericError
        Finally
            RemoveHandler m_prn.PrintPage, AddressOf PrintPageHandler
            If m_PDFMode Then
                'restore current page
                m_NativePDF.SelectPage(m_CurrentSelectedPage)
            End If
        End Try
    End Sub

    Private Sub PrintPageHandler(sender As Object, args As PrintPageEventArgs)
        'PrintPageHAndler
        '   call event from specified print
        Dim m_PrintDoPDFDirectDraw As Boolean = (m_PDFMode And (m_WidthPrintParam + m_HeightPrintParam) = 0)
        Dim m_RatioX As Single = 1
        Dim m_RatioY As Single = 1
        Dim Rotate270 As Boolean = False
        Dim ptRecalledImage As Integer = 0
        Dim nWidthPrint As Single
        Dim nHeightPrint As Single
        Dim m_GdPictureImage As Integer = 0
        Dim rotateFactor As RotateFlipType = RotateFlipType.RotateNoneFlipNone
        ' The arguments are computed expressions, so changes a handler makes to them are not read
        ' back. On the first page of a 3..10 job this reports page 3 with 8 pages left.
        RaiseEvent BeforePrintPage(m_From + m_Currentpage, m_PageToPrint - m_Currentpage)
        args.PageSettings.Color = m_prn.DefaultPageSettings.Color
        ' The horizontal printer resolution is used for both axes in everything below.
        Dim ResX As Single = args.Graphics.DpiX
        m_Currentpage = m_Currentpage + 1
        Dim CurrentPage As Integer = m_From + m_Currentpage - 1
        If Not m_PrintDoPDFDirectDraw Then
            args.Graphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBilinear
            args.Graphics.SmoothingMode = Drawing2D.SmoothingMode.None
            args.Graphics.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
            args.Graphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
        End If
        'DO after each page
        If m_PrintDoPDFDirectDraw Then
            m_NativePDF.SelectPage(CurrentPage)
            CalcDestinationSize(m_NativePDF, nWidthPrint, nHeightPrint)

            ' The zoom is the factor that fits the page to the target width at 96 pixels per inch.
            ' The PDF is rendered at that zoom times the printer DPI. The offsets in inches are
            ' divided by the zoom and multiplied by 72 for the renderer.
            m_RatioX = CSng(m_NativePDF.GDPDFPLUGGetZoomForWidth(CInt(nWidthPrint * 96), RotateFlipType.RotateNoneFlipNone))
            m_RatioY = m_RatioX
            RecallDstPrint(m_NativePDF, Rotate270, 0, CurrentPage, nWidthPrint, nHeightPrint)
            If Rotate270 Then rotateFactor = RotateFlipType.Rotate270FlipNone 'rotate print : 180 - 270
            Dim RenderDevice As GdPicturePDFGlobals.PdfRasterDestinationDev
            ' With color turned off in the page settings, the PDF is rendered for a grayscale
            ' printer device.
            If Not m_prn.DefaultPageSettings.Color Then
                RenderDevice = GdPicturePDFGlobals.PdfRasterDestinationDev.PRDPrinterGrayScale
            Else
                RenderDevice = GdPicturePDFGlobals.PdfRasterDestinationDev.PRDPrinter
            End If
            m_PrintStat = m_NativePDF.GDPDFPLUGRenderPageToGraphics(args.Graphics, 1, m_RatioX * ResX, True, m_RenderFormFields, rotateFactor, RenderDevice, CInt(m_X1 / m_RatioX * 72), CInt(m_Y1 / m_RatioX * 72))
        Else
            ' In PDF mode this is a freshly rendered page image. Otherwise it is the source image
            ' with the page selected.
            m_GdPictureImage = SelectPage(CurrentPage, ResX)
            If m_PrintStat = GdPictureStatus.OK Then
                ' The requested size starts as the job's parameters, so CalcDestinationSize
                ' derives it only when none was given.
                nWidthPrint = m_WidthPrintParam
                nHeightPrint = m_HeightPrintParam
                CalcDestinationSize(m_GdPictureImage, CurrentPage, nWidthPrint, nHeightPrint)
                RecallDstPrint(m_GdPictureImage, Rotate270, ptRecalledImage, CurrentPage, nWidthPrint, nHeightPrint)
                If Rotate270 Then rotateFactor = RotateFlipType.Rotate270FlipNone 'rotate print : 180 - 270 

                If m_PrintStat = GdPictureStatus.OK Then
                    ' The rotated clone is drawn when one exists. The page unit is set to inches
                    ' so that the offsets and sizes in inches can be passed directly.
                    Dim GdiBmpToPrint As Bitmap = Globals.GdPictureBitmapManager.GetGdiplusBitmap(CInt(IIf(ptRecalledImage = 0, m_GdPictureImage, ptRecalledImage)))

                    ' setting to inch instead of default millimeter
                    args.Graphics.PageUnit = GraphicsUnit.Inch
                    ' printing image
                    Globals.GdPictureBitmapManager.DrawImageEx(args.Graphics, GdiBmpToPrint, m_X1, m_Y1, nWidthPrint, nHeightPrint)

                    ' The clone is freed after drawing, and resetting the identifier makes the
                    ' annotation step use the unrotated page image.
                    If ptRecalledImage <> 0 Then
                        Globals.GdPictureBitmapManager.DisposeImage(ptRecalledImage)
                    End If
                    ptRecalledImage = 0
                End If
            End If

            ' Only the image rendered from the PDF is freed. In bitmap mode the source image
            ' belongs to the caller.
            If m_PDFMode AndAlso Globals.GdPictureBitmapManager.IsValidGdPictureImage(m_GdPictureImage) Then
                Globals.GdPictureBitmapManager.DisposeImage(m_GdPictureImage)
            End If
        End If

        'Begin Annot Render
        If m_PrintStat = GdPictureStatus.OK And m_RenderGdpictureAnnots Then
            Using m_AnnotationManager As New AnnotationManager
                If m_PDFMode Then
                    m_AnnotationManager.InitFromGdPicturePDF(m_NativePDF)
                Else
                    Dim m_ImgWidth As Integer = 0
                    Dim m_ImgHorizontalResolution As Single = 0
                    Dim m_ImgHeight As Integer = 0
                    Dim m_ImgVerticalResolution As Single = 0

                    Globals.GdPictureBitmapManager.GetWidth(CInt(IIf((ptRecalledImage = 0), (m_GdPictureImage), (ptRecalledImage))), m_ImgWidth)
                    Globals.GdPictureBitmapManager.GetHeight(CInt(IIf((ptRecalledImage = 0), (m_GdPictureImage), (ptRecalledImage))), m_ImgHeight)
                    Globals.GdPictureBitmapManager.GetHorizontalResolution(CInt(IIf((ptRecalledImage = 0), (m_GdPictureImage), (ptRecalledImage))), m_ImgHorizontalResolution)
                    Globals.GdPictureBitmapManager.GetVerticalResolution(CInt(IIf((ptRecalledImage = 0), (m_GdPictureImage), (ptRecalledImage))), m_ImgVerticalResolution)
                    ' The scale is printed inches over natural inches. For example, 2550 pixels at
                    ' 300 dpi is 8.5 inches, and printing it 8 inches wide gives about 0.94.
                    m_RatioX = nWidthPrint / (m_ImgWidth / m_ImgHorizontalResolution)
                    m_RatioY = nHeightPrint / (m_ImgHeight / m_ImgVerticalResolution)
                    m_AnnotationManager.InitFromGdPictureImage(m_GdPictureImage)
                End If

                If m_AnnotationManager.AnnotationUnderLayer.Count > 0 Then
                    ' Canvas offsets and sizes are turned from inches into device pixels by
                    ' multiplying by ResX.
                    m_AnnotationManager.AnnotationUnderLayer.PhysicalResolution = ResX
                    m_AnnotationManager.AnnotationUnderLayer.HQRendering = True
                    m_AnnotationManager.AnnotationUnderLayer.SetCanvasState(m_RatioX, m_RatioY, ResX, ResX, m_X1 * ResX, m_Y1 * ResX, nWidthPrint * ResX, nHeightPrint * ResX, m_PrintDoPDFDirectDraw, rotateFactor)
                    m_AnnotationManager.AnnotationUnderLayer.Render(args.Graphics, True, False)
                End If
            End Using
        End If
        'End Annot Render

        args.HasMorePages = m_Currentpage < m_PageToPrint AndAlso m_PrintStat = GdPictureStatus.OK
        ' HasMorePages above ends the job after the last page or at the first status other than
        ' OK. This event reports the page just printed and the pages still to come.
        RaiseEvent AfterPrintPage(m_From + m_Currentpage - 1, m_PageToPrint - m_Currentpage)
    End Sub

#End Region

    ' IDisposable
    Private Sub Dispose(disposing As Boolean)
        ' Only the first call disposes the document. Later calls do nothing.
        If Not Me.m_Disposed Then
            m_prn.Dispose()
            m_Disposed = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Don't change this code. Call Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
