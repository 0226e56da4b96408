' Gives the imaging class its pixel-format conversions, its Tesseract OCR access (per-character
' results and page orientation), raw pixel and scan-line access, a printer settings and printing
' facade, and rotations that keep the image's width and height. Most calls hand the work to
' modMain, m_Filters, m_Printer or m_TesseractOCR and put the outcome in m_Stat, so the last
' status can be read after a call that returns something else. The OCR calls share state:
' OCRTesseractDoOCR fills m_TesseractChar and m_TesseractCharCount, the getters read them, and
' OCRTesseractClear empties them. Size filters and the pass count must be set before an OCR run to
' affect it.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Windows.Forms

Partial Public Class GdPictureImaging


    ''' <summary>
    ''' Holds the characters of the last OCR run, zero-based. The public getters take 1-based
    ''' numbers and read index CharNo - 1.
    ''' </summary>
    ''' <summary>
    ''' Set through the ByRef argument of TesseractOCR and reset by OCRTesseractClear. It bounds
    ''' every per-character getter.
    ''' </summary>

    Public Function ConvertTo32BppRGB(ImageID As Integer) As GdPictureStatus
        ' All five conversions call ConvertPixelFormat with the same trailing arguments and differ
        ' only in the target format. The status goes to m_Stat as well as being returned.
        m_Stat = modMain.ConvertPixelFormat(ImageID, PixelFormat.Format32bppRgb, False, 0, True)
        Return m_Stat
    End Function

    Public Function ConvertTo32BppPARGB(ImageID As Integer) As GdPictureStatus
        ' The P formats store colour channels already multiplied by alpha. Converting to them
        ' changes the stored values of semi-transparent pixels.
        m_Stat = modMain.ConvertPixelFormat(ImageID, PixelFormat.Format32bppPArgb, False, 0, True)
        Return m_Stat
    End Function

    Public Function ConvertTo48BppRGB(ImageID As Integer) As GdPictureStatus
        ' 48bpp RGB holds 16 bits per channel and has no alpha channel.
        m_Stat = modMain.ConvertPixelFormat(ImageID, PixelFormat.Format48bppRgb, False, 0, True)
        Return m_Stat
    End Function

    Public Function ConvertTo64BppARGB(ImageID As Integer) As GdPictureStatus
        ' 64bpp ARGB holds 16 bits for each of the four channels.
        m_Stat = modMain.ConvertPixelFormat(ImageID, PixelFormat.Format64bppArgb, False, 0, True)
        Return m_Stat
    End Function

    Public Function ConvertTo64BppPARGB(ImageID As Integer) As GdPictureStatus
        m_Stat = modMain.ConvertPixelFormat(ImageID, PixelFormat.Format64bppPArgb, False, 0, True)
        Return m_Stat
    End Function


    Public Function OCRTesseractGetCharConfidence(CharNo As Integer) As Single
        ' Scales the raw confidence from 0..255 to 0..100. For example, a raw 204 gives 204 / 255
        ' * 100 = 80. A CharNo outside 1..count returns 100, not 0, so a bad index never lowers a
        ' caller's average.
        If CharNo > 0 And CharNo <= m_TesseractCharCount Then OCRTesseractGetCharConfidence = CSng(m_TesseractChar(CharNo - 1).confidence / 255 * 100) Else Return 100
    End Function
    Public Function OCRTesseractGetCharSpaces(CharNo As Integer) As Integer
        ' Like the other per-character getters below, this returns 0 for a CharNo outside
        ' 1..count. A 0 result cannot be told apart from a real zero value without checking the
        ' count first.
        If CharNo > 0 And CharNo <= m_TesseractCharCount Then OCRTesseractGetCharSpaces = m_TesseractChar(CharNo - 1).blanks Else Return 0
    End Function
    Public Function OCRTesseractGetCharLine(CharNo As Integer) As Integer
        If CharNo > 0 And CharNo <= m_TesseractCharCount Then OCRTesseractGetCharLine = m_TesseractChar(CharNo - 1).Line Else Return 0
    End Function
    Public Function OCRTesseractGetCharCode(CharNo As Integer) As Integer
        If CharNo > 0 And CharNo <= m_TesseractCharCount Then OCRTesseractGetCharCode = m_TesseractChar(CharNo - 1).char_code Else Return 0
    End Function
    Public Function OCRTesseractGetCharLeft(CharNo As Integer) As Integer
        If CharNo > 0 And CharNo <= m_TesseractCharCount Then OCRTesseractGetCharLeft = m_TesseractChar(CharNo - 1).Left Else Return 0
    End Function
    Public Function OCRTesseractGetCharRight(CharNo As Integer) As Integer
        If CharNo > 0 And CharNo <= m_TesseractCharCount Then OCRTesseractGetCharRight = m_TesseractChar(CharNo - 1).Right Else Return 0
    End Function
    Public Function OCRTesseractGetCharBottom(CharNo As Integer) As Integer
        If CharNo > 0 And CharNo <= m_TesseractCharCount Then OCRTesseractGetCharBottom = m_TesseractChar(CharNo - 1).Bottom Else Return 0
    End Function
    Public Function OCRTesseractGetCharTop(CharNo As Integer) As Integer
        If CharNo > 0 And CharNo <= m_TesseractCharCount Then OCRTesseractGetCharTop = m_TesseractChar(CharNo - 1).Top Else Return 0
    End Function
    Public Function OCRTesseractGetCharCount() As Integer
        ' Keeps the count from the last OCRTesseractDoOCR until OCRTesseractClear sets it to 0 or
        ' another run replaces it.
        OCRTesseractGetCharCount = m_TesseractCharCount
    End Function

    Public Function OCRTesseractDoOCR(ImageID As Integer, Dictionary As TesseractDictionary, DictionaryPath As String, CharWhiteList As String) As String
        Dim Text As String
        ' Starts as an empty string, which is returned on a zero ID, on a failed engine status,
        ' and when no characters are found.
        Text = ""
        If ImageID <> 0 Then
            ' Runs before m_TesseractOCR is used, including after OCRTesseractReinit or an engine
            ' disposal.
            CheckTesseractObject()
            Dim res As IntPtr
            ' Fills m_RectFilter for this image. Its four bounds become the area passed to the
            ' engine on the next line.
            SetRectFilter(ImageID)
            ' The engine fills res and m_TesseractCharCount through their arguments.
            ' m_TesseractOCRPassCount comes from OCRTesseractSetPassCount and is 0 or whatever was
            ' set last.
            m_Stat = m_TesseractOCR.TesseractOCR(ImageID, m_RectFilter.LeftRect, m_RectFilter.Top, m_RectFilter.RightRect, m_RectFilter.Bottom, Dictionary, DictionaryPath, CharWhiteList, res, m_TesseractCharCount, m_TesseractOCRPassCount)
            If m_Stat = GdPictureStatus.OK Then
                If m_TesseractCharCount > 0 Then
                    ' Copies the characters found at res into m_TesseractChar, passing the size
                    ' limits set by the min/max setters. This happens only when the count is
                    ' positive.
                    m_TesseractOCR.DerefTesseractChars(res, m_TesseractCharCount, m_TesseractChar, m_TesseractCharFilters)
                    ' Builds the returned text from the character array just filled, using the
                    ' same count.
                    Text = m_TesseractOCR.GetFormatedText(m_TesseractChar, m_TesseractCharCount)
                End If
            End If
        Else
            ' Only a zero ID sets GenericError here. The character array and count are left as
            ' they were.
            m_Stat = GdPictureStatus.GenericError
        End If
        Return Text
    End Function

    Public Function OCRTesseractGetOrientation(ImageID As Integer, Dictionary As TesseractDictionary, DictionaryPath As String) As RotateFlipType
        ' Uses an accuracy level of 3, which makes the strip used for the test 30 percent of the
        ' image height.
        Return OCRTesseractGetOrientation(ImageID, Dictionary, DictionaryPath, 3.0F)
    End Function

    Public Function OCRTesseractGetOrientation(ImageID As Integer, Dictionary As TesseractDictionary, DictionaryPath As String, AccuracyLevel As Single) As RotateFlipType
        Dim Angle As RotateFlipType
        Dim Confidence As Double
        Dim ConfidenceFinal As Double
        Dim ConfidenceFirst As Double
        Dim LineConfidence As Double
        Dim CharCount As Integer
        Dim i As Integer
        Dim LoAreaDivider As Single
        Dim CharWhiteList As String
        Dim clonedID As Integer
        Angle = RotateFlipType.RotateNoneFlipNone
        ' Limits recognition to ASCII digits and letters, so punctuation cannot add characters to
        ' the averages.
        CharWhiteList = "0123456789abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ"
        ' Clamps the level into 0.01..10. The divider is level / 10, a fraction of the height
        ' between 0.001 and 1.
        If AccuracyLevel <= 0 Then AccuracyLevel = 0.01F
        If AccuracyLevel > 10 Then AccuracyLevel = 10
        LoAreaDivider = AccuracyLevel / 10
        ' Clones a full-width band centred vertically. For height 1000 and level 3 the band is 300
        ' rows tall and starts at (1000 - 300) / 2 = 350. Only the clone is rotated, so the
        ' caller's image is left unchanged.
        clonedID = CreateClonedGdPictureImageArea(ImageID, 0, CInt((GetHeight(ImageID) - (GetHeight(ImageID) * LoAreaDivider)) / 2), GetWidth(ImageID), CInt(GetHeight(ImageID) * LoAreaDivider))
        ' If the clone fails, Angle stays RotateNoneFlipNone and the final ratio test is skipped.
        If clonedID <> 0 Then
            CheckTesseractObject()
            OCRTesseractDoOCR(clonedID, Dictionary, DictionaryPath, CharWhiteList)
            CharCount = OCRTesseractGetCharCount()
            ' The first pass uses the band unrotated. Its mean confidence becomes both the
            ' baseline (ConfidenceFirst) and the current best. With no characters both stay 0, and
            ' later passes then win only with a mean below 0.
            If CharCount > 0 Then
                LineConfidence = 0
                i = 1
                Do While i <= CharCount
                    LineConfidence += OCRTesseractGetCharConfidence(i)
                    i = i + 1
                Loop
                ConfidenceFinal = LineConfidence / CharCount
                Confidence = ConfidenceFinal
                ConfidenceFirst = ConfidenceFinal
            End If
            ' Clears the results and disposes the engine between passes so each rotation is read
            ' by a fresh engine. The next OCRTesseractDoOCR calls CheckTesseractObject before use.
            OCRTesseractClear()
            m_TesseractOCR.TesseractOCRDisposeEngine()
            ' Rotations add up on the same clone, so passes two, three and four see it turned by
            ' 90, 180 and 270.
            Rotate(clonedID, RotateFlipType.Rotate90FlipNone)
            OCRTesseractDoOCR(clonedID, Dictionary, DictionaryPath, CharWhiteList)
            CharCount = OCRTesseractGetCharCount()
            If CharCount > 0 Then
                LineConfidence = 0
                i = 1
                Do While i <= CharCount
                    LineConfidence += OCRTesseractGetCharConfidence(i)
                    i = i + 1
                Loop
                ConfidenceFinal = LineConfidence / CharCount
                ' A pass replaces the current best only when its mean is lower. The reported angle
                ' is the one that adds to 360 with the clone's turn: 90 maps to Rotate270, 180 to
                ' Rotate180, 270 to Rotate90.
                If ConfidenceFinal < Confidence Then
                    Confidence = ConfidenceFinal
                    Angle = RotateFlipType.Rotate270FlipNone
                End If
            End If
            OCRTesseractClear()
            m_TesseractOCR.TesseractOCRDisposeEngine()
            Rotate(clonedID, RotateFlipType.Rotate90FlipNone)
            OCRTesseractDoOCR(clonedID, Dictionary, DictionaryPath, CharWhiteList)
            CharCount = OCRTesseractGetCharCount()
            If CharCount > 0 Then
                LineConfidence = 0
                i = 1
                Do While i <= CharCount
                    LineConfidence += OCRTesseractGetCharConfidence(i)
                    i = i + 1
                Loop
                ConfidenceFinal = LineConfidence / CharCount
                If ConfidenceFinal < Confidence Then
                    Confidence = ConfidenceFinal
                    Angle = RotateFlipType.Rotate180FlipNone
                End If
            End If
        OCRTesseractClear()
        m_TesseractOCR.TesseractOCRDisposeEngine()
        ' Fourth pass, with the clone now turned 270 in total.
        Rotate(clonedID, RotateFlipType.Rotate90FlipNone)
        OCRTesseractDoOCR(clonedID, Dictionary, DictionaryPath, CharWhiteList)
        CharCount = OCRTesseractGetCharCount()
        If CharCount > 0 Then
            LineConfidence = 0
            i = 1
            Do While i <= CharCount
                LineConfidence += OCRTesseractGetCharConfidence(i)
                i = i + 1
            Loop
            ConfidenceFinal = LineConfidence / CharCount
            If ConfidenceFinal < Confidence Then
                Confidence = ConfidenceFinal
                Angle = RotateFlipType.Rotate90FlipNone
            End If
        End If
        OCRTesseractClear()
        m_TesseractOCR.TesseractOCRDisposeEngine()
        ' Frees the clone after the last pass. This is reached only when cloning succeeded.
        ReleaseGdPictureImage(clonedID)
        End If
        ' A chosen rotation is kept only if the baseline mean divided by the chosen mean reaches
        ' 1.2 at level 4 or above, or 1.4 below that. For example, baseline 60 and best 45 give
        ' 1.33, which is kept at level 5 but reset to no rotation at level 3.
        If Angle <> RotateFlipType.RotateNoneFlipNone Then
            If AccuracyLevel >= 4.0F Then
                If ConfidenceFirst / Confidence < 1.2 Then Angle = RotateFlipType.RotateNoneFlipNone
            Else
                If ConfidenceFirst / Confidence < 1.4 Then Angle = RotateFlipType.RotateNoneFlipNone
            End If
        End If
        OCRTesseractGetOrientation = Angle
    End Function
    Public Sub OCRTesseractClear()
        ' The array is erased only when the count is positive. Every getter checks the count
        ' before indexing, so an erased array is never read.
        If m_TesseractCharCount > 0 Then
            Erase m_TesseractChar
            m_TesseractCharCount = 0
        End If
    End Sub
    Public Sub OCRTesseractSetPassCount(PassCount As Integer)
        ' Takes effect on the next OCRTesseractDoOCR, which passes this value to the engine.
        m_TesseractOCRPassCount = PassCount
    End Sub

    Public Sub OCRTesseractSetMinCharHeight(MinCharHeight As Integer)
        ' These limits are passed to DerefTesseractChars on the next OCR run. Characters already
        ' read are not filtered again.
        m_TesseractCharFilters.MinHeight = MinCharHeight
    End Sub
    Public Sub OCRTesseractSetMinCharWidth(MinCharWidth As Integer)
        m_TesseractCharFilters.MinWidth = MinCharWidth
    End Sub
    Public Sub OCRTesseractSetMaxCharHeight(MaxCharHeight As Integer)
        m_TesseractCharFilters.MaxHeight = MaxCharHeight
    End Sub
    Public Sub OCRTesseractSetMaxCharWidth(MaxCharWidth As Integer)
        m_TesseractCharFilters.MaxWidth = MaxCharWidth
    End Sub
    Public Function OCRTesseractReinit() As GdPictureStatus
        ' Ensures the OCR object exists, then returns the status of disposing its engine. The next
        ' OCR call therefore starts a new engine.
        CheckTesseractObject()
        OCRTesseractReinit = m_TesseractOCR.TesseractOCRDisposeEngine
    End Function
    Public Function GetPixelArrayByte8bpp(ImageID As Integer, ByRef arPixels() As Byte, SrcLeft As Integer, SrcTop As Integer, Width As Integer, Height As Integer) As GdPictureStatus
        ' In this RECT, RightRect and Bottom carry the width and height, not edge coordinates.
        Dim Rectangle As modTypes.RECT
        Rectangle.Top = SrcTop
        Rectangle.Bottom = Height
        Rectangle.LeftRect = SrcLeft
        Rectangle.RightRect = Width
        If ImageID <> 0 Then
            ' Only 8-bit images are accepted. Any other depth returns UnsupportedPixelFormat
            ' without touching the array.
            If GetBitDepth(ImageID) <> 8 Then
                m_Stat = GdPictureStatus.UnsupportedPixelFormat
            Else
                ' True reads pixels into arPixels. SetPixelArrayByte8bpp makes the same call with
                ' False, which is the only difference between the two.
                m_Stat = m_Filters.PixelArrayB(ImageID, arPixels, Rectangle, True, PixelFormat.Format8bppIndexed)
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        Return m_Stat
    End Function

    Public Function SetPixelArrayByte8bpp(ImageID As Integer, ByRef arPixels() As Byte, SrcLeft As Integer, SrcTop As Integer, Width As Integer, Height As Integer) As GdPictureStatus
        Dim Rectangle As modTypes.RECT
        Rectangle.Top = SrcTop
        Rectangle.Bottom = Height
        Rectangle.LeftRect = SrcLeft
        Rectangle.RightRect = Width
        If ImageID <> 0 Then
            If GetBitDepth(ImageID) <> 8 Then
                m_Stat = GdPictureStatus.UnsupportedPixelFormat
            Else
                ' False writes arPixels into the image area given by the rectangle.
                m_Stat = m_Filters.PixelArrayB(ImageID, arPixels, Rectangle, False, PixelFormat.Format8bppIndexed)
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        Return m_Stat
    End Function

    Public Function GetPixelArrayInteger(ImageID As Integer, ByRef arPixels() As Integer, SrcLeft As Integer, SrcTop As Integer, Width As Integer, Height As Integer) As GdPictureStatus
        Dim Rectangle As modTypes.RECT
        Rectangle.Top = SrcTop
        Rectangle.Bottom = Height
        Rectangle.LeftRect = SrcLeft
        Rectangle.RightRect = Width
        If ImageID <> 0 Then
            ' Transfers one Integer per pixel through PixelArrayARGB32 with no bit-depth check.
            ' The Set counterpart passes False instead of True.
            m_Stat = m_Filters.PixelArrayARGB32(ImageID, arPixels, Rectangle, True)
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        Return m_Stat
    End Function

    Public Function SetPixelArrayInteger(ImageID As Integer, ByRef arPixels() As Integer, DstLeft As Integer, DstTop As Integer, Width As Integer, Height As Integer) As GdPictureStatus
        Dim Rectangle As modTypes.RECT
        Rectangle.Top = DstTop
        Rectangle.Bottom = Height
        Rectangle.LeftRect = DstLeft
        Rectangle.RightRect = Width
        If ImageID <> 0 Then
            m_Stat = m_Filters.PixelArrayARGB32(ImageID, arPixels, Rectangle, False)
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        Return m_Stat
    End Function

    Public Function GetPixelArrayByte(ImageID As Integer, ByRef arPixels() As Byte, SrcLeft As Integer, SrcTop As Integer, Width As Integer, Height As Integer) As GdPictureStatus
        Dim Rectangle As modTypes.RECT
        Rectangle.Top = SrcTop
        Rectangle.Bottom = Height
        Rectangle.LeftRect = SrcLeft
        Rectangle.RightRect = Width
        If ImageID <> 0 Then
            ' Byte version of the 32-bit transfer. Only the element type of arPixels differs from
            ' the Integer pair above.
            m_Stat = m_Filters.PixelArrayARGB32B(ImageID, arPixels, Rectangle, True)
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        Return m_Stat
    End Function

    Public Function SetPixelArrayByte(ImageID As Integer, ByRef arPixels() As Byte, DstLeft As Integer, DstTop As Integer, Width As Integer, Height As Integer) As GdPictureStatus
        Dim Rectangle As modTypes.RECT
        Rectangle.Top = DstTop
        Rectangle.Bottom = Height
        Rectangle.LeftRect = DstLeft
        Rectangle.RightRect = Width
        If ImageID <> 0 Then
            m_Stat = m_Filters.PixelArrayARGB32B(ImageID, arPixels, Rectangle, False)
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        Return m_Stat
    End Function

    Public Function PixelGetColor(ImageID As Integer, SrcLeft As Integer, SrcTop As Integer) As System.Drawing.Color
        Dim color As System.Drawing.Color
        If ImageID <> 0 Then
            ' A zero ID returns a default Color, so callers must check m_Stat rather than the
            ' colour.
            m_Stat = modMain.GetPixelColor(ImageID, SrcLeft, SrcTop, color)
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        Return color
    End Function

    Public Function PixelSetColor(ImageID As Integer, DstLeft As Integer, DstTop As Integer, PixelColor As System.Drawing.Color) As GdPictureStatus
        If ImageID <> 0 Then
            m_Stat = modMain.SetPixelColor(ImageID, DstLeft, DstTop, PixelColor)
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        Return m_Stat
    End Function

    Public Function GetStride(ImageID As Integer) As Integer
        Dim Stride As Integer
        ' No ID check is made here. The status of the lookup goes to m_Stat.
        m_Stat = modMain.GetImageStride(ImageID, Stride)
        GetStride = Stride
    End Function

    Public Function GetBits(ImageID As Integer) As IntPtr
        Dim scan0 As IntPtr
        ' Returns the pointer to the pixel data that modMain reports as scan0. Use it with
        ' GetStride to step between rows.
        m_Stat = modMain.GetScan0(ImageID, scan0)
        GetBits = scan0
    End Function

    Public Function PrintGetColorMode() As PrinterColorMode
        PrintGetColorMode = m_Printer.GetColorMode
    End Function

    Public Sub PrintSetColorMode(ColorMode As PrinterColorMode)
        m_Printer.SetColorMode(ColorMode)
    End Sub

    Public Function PrintGetDocumentName() As String
        PrintGetDocumentName = m_Printer.DocumentName
    End Function

    Public Sub PrintSetDocumentName(DocumentName As String)
        m_Printer.DocumentName = DocumentName
    End Sub

    Public Sub PrintSetShowPrintingProgress(Show As Boolean)
        ' m_Printer stores the inverse flag, so True here means progress is shown.
        m_Printer.HidePrintProgress = Not Show
    End Sub

    Public Function PrintSetPaperBin(PaperBin As Integer) As Boolean
        ' This overload takes a raw bin number. The overload below takes a PaperSource, and both
        ' report success as a Boolean.
        PrintSetPaperBin = m_Printer.SetPaperBin(PaperBin)
    End Function

    Public Function PrintSetPaperBin(PaperBin As Printing.PaperSource) As Boolean
        Return m_Printer.SetPaperBin(PaperBin)
    End Function


    Public Function PrintGetPaperBin() As Integer
        PrintGetPaperBin = m_Printer.GetPaperBin()
    End Function

    Public Sub PrintSetFromToPage(FromPage As Integer, ToPage As Integer)
        m_Printer.SetFromToPage(FromPage, ToPage)
    End Sub

    Public Function PrintGetQuality() As PrintQuality
        PrintGetQuality = m_Printer.GetQuality
    End Function

    Public Sub PrintSetQuality(Quality As PrintQuality)
        m_Printer.SetQuality(Quality)
    End Sub

    Public Function PrintGetStat() As GdPictureStatus
        PrintGetStat = m_Printer.GetPrinterStat()
    End Function

    Public Sub PrintSetCopies(Copies As Short)
        m_Printer.SetCopies(Copies)
    End Sub

    Public Function PrintGetCopies() As Short
        PrintGetCopies = m_Printer.GetCopies
    End Function

    Public Sub PrintSetDuplexMode(DuplexMode As Printing.Duplex)
        m_Printer.SetDuplexMode(DuplexMode)
    End Sub

    Public Function PrintGetDuplexMode() As Printing.Duplex
        PrintGetDuplexMode = m_Printer.GetDuplexMode
    End Function

    Public Sub PrintSetOrientation(Orientation As PrinterOrientation)
        ' Only orientation values 1 and 2 are forwarded. Any other value is ignored without a
        ' status.
        If Orientation >= 1 And Orientation <= 2 Then m_Printer.SetOrientation(CShort(Orientation))
    End Sub

    Public Function PrintGetOrientation() As PrinterOrientation
        PrintGetOrientation = m_Printer.GetOrientation
    End Function

    Public Function PrintGetActivePrinter() As String
        ' Reports the printer that m_Printer returns from GetDefaultPrinter.
        PrintGetActivePrinter = m_Printer.GetDefaultPrinter()
    End Function

    Public Function PrintSetActivePrinter(PrinterName As String) As Boolean
        PrintSetActivePrinter = m_Printer.SelectPrinter(PrinterName)
    End Function

    Public Sub PrintSetPrinterSettings(PS As Printing.PrinterSettings)
        m_Printer.SetPrinterSettings(PS)
    End Sub

    Public Function PrintGetPrinterSettings() As Printing.PrinterSettings
        PrintGetPrinterSettings = m_Printer.GetPrinterSettings()
    End Function

    Public Function PrintGetPrintersCount() As Integer
        PrintGetPrintersCount = m_Printer.GetPrintersCount()
    End Function

    Public Function PrintGetPrinterName(PrinterNo As Integer) As String
        PrintGetPrinterName = m_Printer.GetPrinterName(PrinterNo)
    End Function

    Public Function PrintDialog(ImageID As Integer) As Boolean
        ' Dialog overloads without an owner pass Nothing.
        Return PrintDialog(ImageID, Nothing)
    End Function

    Public Function PrintDialog(ImageID As Integer, owner As IWin32Window) As Boolean
        ' The plain dialog prints without fitting, and its four zero values mean no explicit
        ' placement rectangle is given.
        PrintDialog = m_Printer.PrintImageDialog(ImageID, owner, False, 0, 0, 0, 0)
    End Function

    Public Function PrintDialogFit(ImageID As Integer) As Boolean
        Return PrintDialogFit(ImageID, Nothing)
    End Function

    Public Function PrintDialogFit(ImageID As Integer, owner As IWin32Window) As Boolean
        ' Same dialog as PrintDialog with the fit flag set.
        PrintDialogFit = m_Printer.PrintImageDialog(ImageID, owner, True, 0, 0, 0, 0)
    End Function

    Public Function PrintDialogBySize(ImageID As Integer, DstLeft As Single, DstTop As Single, Width As Single, Height As Single) As Boolean
        Return PrintDialogBySize(ImageID, Nothing, DstLeft, DstTop, Width, Height)
    End Function

    Public Function PrintDialogBySize(ImageID As Integer, owner As IWin32Window, DstLeft As Single, DstTop As Single, Width As Single, Height As Single) As Boolean
        ' The caller's rectangle is passed with fitting turned off.
        PrintDialogBySize = m_Printer.PrintImageDialog(ImageID, owner, False, DstLeft, DstTop, Width, Height)
    End Function

    Public Sub Print(ImageID As Integer)
        ' A zero ID prints nothing and sets no status.
        If ImageID <> 0 Then m_Printer.PrintImage(ImageID, False)
    End Sub

    Public Sub PrintFit(ImageID As Integer)
        If ImageID <> 0 Then m_Printer.PrintImage(ImageID, True)
    End Sub

    Public Sub PrintBySize(ImageID As Integer, DstLeft As Single, DstTop As Single, Width As Single, Height As Single)
        If ImageID <> 0 Then m_Printer.PrintImageBySize(ImageID, DstLeft, DstTop, Width, Height)
    End Sub

    Public Sub PrintSetStdPaperSize(PaperSize As Integer)
        ' Sizes below 1 are ignored. Larger numbers go to m_Printer unchanged.
        If PaperSize >= 1 Then m_Printer.SetPaperSize(PaperSize)
    End Sub

    Public Sub PrintSetPaperSize(PaperSize As Printing.PaperSize)
        m_Printer.SetPaperSize(PaperSize)
    End Sub

    Public Sub PrintSetUserPaperSize(PaperWidth As Single, PaperHeight As Single)
        m_Printer.SetUserPaperSize(PaperWidth, PaperHeight)
    End Sub

    Public Function PrintGetPaperHeight() As Single
        PrintGetPaperHeight = m_Printer.GetPaperHeight()
    End Function

    Public Function PrintGetPaperWidth() As Single
        PrintGetPaperWidth = m_Printer.GetPaperWidth()
    End Function

    Public Function PrintGetAlignment() As PrintAlignment
        PrintGetAlignment = m_Printer.ImageAlignment
    End Function

    Public Sub PrintSetAlignment(Alignment As PrintAlignment)
        m_Printer.ImageAlignment = Alignment
    End Sub


    Public Sub PrintSetAutoRotation(AutoRotation As Boolean)
        m_Printer.AutomaticRotation = AutoRotation
    End Sub

    Public Function PrintGetPaperSize() As Integer
        PrintGetPaperSize = m_Printer.GetpaperSize()
    End Function

    Public Sub PrintGetMargins(ByRef LeftMargin As Single, ByRef TopMargin As Single)
        ' Both margins come back through the ByRef arguments.
        m_Printer.GetMargins(LeftMargin, TopMargin)
    End Sub

    Public Function Rotate(ImageID As Integer, Rotation As RotateFlipType) As GdPictureStatus
        ' Covers only the fixed RotateFlipType cases. The angle-based methods below handle any
        ' angle.
        m_Stat = modMain.Rotate(ImageID, Rotation, False)
        Return m_Stat
    End Function

    Public Function RotateAnglePreserveDimensions(ImageID As Integer, Angle As Single) As GdPictureStatus
        Dim Palette As modTypes.ColorPalette
        Dim newImage As Integer
        Dim newGraphics As IntPtr
        If ImageID <> 0 Then
            ' Must run first, because the width, height and pixel format of the new bitmap come
            ' from the m_CurrentImage fields it fills.
            GetImageProperties(ImageID)
            ' Creates an empty bitmap with the same size and format, so the result keeps the
            ' source dimensions and parts of the rotated picture that fall outside are cut off.
            m_Stat = modMain.CreateBitmapFromScan0(m_CurrentImageWidth, m_CurrentImageHeight, 0, m_CurrentImagePixelFormat, IntPtr.Zero, newImage, False, False)
            If m_Stat = GdPictureStatus.OK Then
                If modMain.GetImagePalette(ImageID, Palette) = GdPictureStatus.OK Then
                    ' Copies a non-empty palette so an indexed image keeps its colours in the new
                    ' bitmap.
                    If Palette.Count > 0 Then modMain.SetImagePalette(newImage, Palette)
                End If
                m_Stat = modMain.GetImageGraphicsContext(newImage, newGraphics, m_CurrentImagePixelFormat, False)
                If m_Stat = GdPictureStatus.OK Then
                    ' Any angle other than exactly 90, 180 or 270, including -90 or 450, gets the
                    ' explicit interpolation and smoothing settings. The three right angles use
                    ' the drawing defaults.
                    If Angle <> 90 And Angle <> 180 And Angle <> 270 Then
                        modMain.SetInterpolationMode(newGraphics, 7)
                        modMain.SetSmoothingMode(newGraphics, 4)
                    Else
                        modMain.SetDrawingDefault(newGraphics)
                    End If
                    ' No background is cleared here, unlike the BackColor variant, so areas the
                    ' rotated picture does not cover keep the new bitmap's initial content.
                    m_Stat = modMain.RotateWorldTransform(newGraphics, Angle, 0)
                    If m_Stat = GdPictureStatus.OK Then
                        ' The translation by half the size and the draw offset of minus half the
                        ' size cancel. Both use integer division truncating toward zero, so width
                        ' 641 gives 320 and -320, and at angle 0 the picture lands at its original
                        ' place.
                        modMain.TranslateWorldTransform(newGraphics, m_CurrentImageWidth \ 2, m_CurrentImageHeight \ 2, 0)
                        m_Stat = modMain.DrawImageRectI(newGraphics, ImageID, -m_CurrentImageWidth \ 2, -m_CurrentImageHeight \ 2, m_CurrentImageWidth, m_CurrentImageHeight)
                        If m_Stat = GdPictureStatus.OK Then
                            SetImageProperties(newImage, False)
                            ' Hands the finished bitmap to modMain.UpdateGdPictureImage together
                            ' with the original ID.
                            ImageID = modMain.UpdateGdPictureImage(ImageID, newImage)
                        Else
                            ' If drawing fails, the new bitmap is disposed so it is not left
                            ' allocated.
                            modMain.DisposeImage(newImage)
                        End If
                    End If
                    ' The graphics context is deleted whether or not the transform or drawing
                    ' succeeded.
                    modMain.DeleteGraphics(newGraphics)
                End If
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        Return m_Stat
    End Function

    Public Function RotateAnglePreserveDimensionsBackColor(ImageID As Integer, Angle As Single, BackColor As System.Drawing.Color) As GdPictureStatus
        Dim Palette As modTypes.ColorPalette
        Dim newImage As Integer
        Dim newGraphics As IntPtr
        If ImageID <> 0 Then
            GetImageProperties(ImageID)
            m_Stat = modMain.CreateBitmapFromScan0(m_CurrentImageWidth, m_CurrentImageHeight, 0, m_CurrentImagePixelFormat, IntPtr.Zero, newImage, False, False)
            If m_Stat = GdPictureStatus.OK Then
                If modMain.GetImagePalette(ImageID, Palette) = GdPictureStatus.OK Then
                    If Palette.Count > 0 Then modMain.SetImagePalette(newImage, Palette)
                End If
                m_Stat = modMain.GetImageGraphicsContext(newImage, newGraphics, m_CurrentImagePixelFormat, False)
                If m_Stat = GdPictureStatus.OK Then
                    If Angle <> 90 And Angle <> 180 And Angle <> 270 Then
                        modMain.SetInterpolationMode(newGraphics, 7)
                        modMain.SetSmoothingMode(newGraphics, 4)
                    Else
                        modMain.SetDrawingDefault(newGraphics)
                    End If
                    ' Fills the whole new bitmap with BackColor before drawing, so corners the
                    ' rotated picture does not reach show that colour. ToArgb packs the colour
                    ' into the 32-bit integer GraphicsClear takes.
                    m_Stat = modMain.GraphicsClear(newGraphics, BackColor.ToArgb())
                    If m_Stat = GdPictureStatus.OK Then
                        ' A failed clear skips the rotation and drawing but still deletes the
                        ' graphics context below.
                        m_Stat = modMain.RotateWorldTransform(newGraphics, Angle, 0)
                        If m_Stat = GdPictureStatus.OK Then
                            modMain.TranslateWorldTransform(newGraphics, m_CurrentImageWidth \ 2, m_CurrentImageHeight \ 2, 0)
                            m_Stat = modMain.DrawImageRectI(newGraphics, ImageID, -m_CurrentImageWidth \ 2, -m_CurrentImageHeight \ 2, m_CurrentImageWidth, m_CurrentImageHeight)
                            If m_Stat = GdPictureStatus.OK Then
                                SetImageProperties(newImage, False)
                                ' Same handover as in RotateAnglePreserveDimensions. On failure
                                ' the new bitmap is disposed instead.
                                ImageID = modMain.UpdateGdPictureImage(ImageID, newImage)
                            Else
                                modMain.DisposeImage(newImage)
                            End If
                        End If
                    End If
                    modMain.DeleteGraphics(newGraphics)
                End If
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        Return m_Stat
    End Function

    Public Function RotateAnglePreserveDimensionsCenter(ImageID As Integer, Angle As Single) As GdPictureStatus
        Dim Palette As modTypes.ColorPalette
        Dim newImage As Integer
        Dim newGraphics As IntPtr
        Dim Coord As PointF
        If ImageID <> 0 Then
            GetImageProperties(ImageID)
            ' Coord starts as the image size and is mapped through the graphics transform after
            ' rotation to choose where the picture is drawn.
            Coord.X = m_CurrentImageWidth
            Coord.Y = m_CurrentImageHeight
            m_Stat = modMain.CreateBitmapFromScan0(m_CurrentImageWidth, m_CurrentImageHeight, 0, m_CurrentImagePixelFormat, IntPtr.Zero, newImage, False, False)
            If m_Stat = GdPictureStatus.OK Then
                If modMain.GetImagePalette(ImageID, Palette) = GdPictureStatus.OK Then
                    If Palette.Count > 0 Then modMain.SetImagePalette(newImage, Palette)
                End If
                m_Stat = modMain.GetImageGraphicsContext(newImage, newGraphics, m_CurrentImagePixelFormat, False)
                If m_Stat = GdPictureStatus.OK Then
                    If Angle <> 90 And Angle <> 180 And Angle <> 270 Then
                        modMain.SetInterpolationMode(newGraphics, 7)
                        modMain.SetSmoothingMode(newGraphics, 4)
                    Else
                        modMain.SetDrawingDefault(newGraphics)
                    End If
                    m_Stat = modMain.RotateWorldTransform(newGraphics, Angle, 0)
                    If m_Stat = GdPictureStatus.OK Then
                        ' Converts Coord between coordinate spaces of the rotated graphics, in
                        ' place.
                        modMain.TransformPoints(newGraphics, 0, 2, Coord, 1)
                        ' Draws at half the mapped point minus half the image size. For a 400x200
                        ' image whose point maps to (500, 300), the picture is drawn at (250 -
                        ' 200, 150 - 100) = (50, 50).
                        m_Stat = modMain.DrawImageRectI(newGraphics, ImageID, CInt(Coord.X / 2 - m_CurrentImageWidth / 2), CInt(Coord.Y / 2 - m_CurrentImageHeight / 2), m_CurrentImageWidth, m_CurrentImageHeight)
                        If m_Stat = GdPictureStatus.OK Then
                            SetImageProperties(newImage, False)
                            ImageID = modMain.UpdateGdPictureImage(ImageID, newImage)
                        Else
                            modMain.DisposeImage(newImage)
                        End If
                    End If
                    modMain.DeleteGraphics(newGraphics)
                End If
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        Return m_Stat
    End Function

    Public Function RotateAnglePreserveDimensionsCenterBackColor(ImageID As Integer, Angle As Single, BackColor As System.Drawing.Color) As GdPictureStatus
        Dim Palette As modTypes.ColorPalette
        Dim newImage As Integer
        Dim newGraphics As IntPtr
        Dim Coord As PointF
        If ImageID <> 0 Then
            GetImageProperties(ImageID)
            Coord.X = m_CurrentImageWidth
            Coord.Y = m_CurrentImageHeight
            m_Stat = modMain.CreateBitmapFromScan0(m_CurrentImageWidth, m_CurrentImageHeight, 0, m_CurrentImagePixelFormat, IntPtr.Zero, newImage, False, False)
            If m_Stat = GdPictureStatus.OK Then
                If modMain.GetImagePalette(ImageID, Palette) = GdPictureStatus.OK Then
                    If Palette.Count > 0 Then modMain.SetImagePalette(newImage, Palette)
                End If
                m_Stat = modMain.GetImageGraphicsContext(newImage, newGraphics, m_CurrentImagePixelFormat, False)
                If m_Stat = GdPictureStatus.OK Then
                    If Angle <> 90 And Angle <> 180 And Angle <> 270 Then
                        modMain.SetInterpolationMode(newGraphics, 7)
                        modMain.SetSmoothingMode(newGraphics, 4)
                    Else
                        modMain.SetDrawingDefault(newGraphics)
                    End If
                    ' Clears to BackColor first, as in the other BackColor variant, then rotates
                    ' and draws using the centred placement from
                    ' RotateAnglePreserveDimensionsCenter.
                    m_Stat = modMain.GraphicsClear(newGraphics, BackColor.ToArgb())
                    If m_Stat = GdPictureStatus.OK Then
                        m_Stat = modMain.RotateWorldTransform(newGraphics, Angle, 0)
                        If m_Stat = GdPictureStatus.OK Then
                            modMain.TransformPoints(newGraphics, 0, 2, Coord, 1)
                            ' Same placement formula as the centred variant, with Coord mapped
                            ' after the rotation.
                            m_Stat = modMain.DrawImageRectI(newGraphics, ImageID, CInt(Coord.X / 2 - m_CurrentImageWidth / 2), CInt(Coord.Y / 2 - m_CurrentImageHeight / 2), m_CurrentImageWidth, m_CurrentImageHeight)
                            If m_Stat = GdPictureStatus.OK Then
                                SetImageProperties(newImage, False)
                                ImageID = modMain.UpdateGdPictureImage(ImageID, newImage)
                            Else
                                modMain.DisposeImage(newImage)
                            End If
                        End If
                    End If
                    modMain.DeleteGraphics(newGraphics)
                End If
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        Return m_Stat
    End Function

End Class
