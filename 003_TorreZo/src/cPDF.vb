Option Strict Off
Option Explicit On

Imports System.IO
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

''' <summary>
''' The PDF writer of the imaging class: a document is opened with NewPdfFile, images are added
''' (PdfAddImage gives their 1-based numbers), pages are begun and drawn on, and ClosePDFFile
''' writes the file or stream. Coordinates are PDF points from the lower-left corner of the page.
''' The work is done by PDFsharp (XGraphics); fonts are found by PdfFontResolver.
''' </summary>
Public Class cPDF

    ''' <summary>
    ''' Chooses whether ClosePDFFile writes to the path given to NewPdfFile or into the caller's
    ''' stream.
    ''' </summary>
    Public Enum PdfOutputMode
        PdfOutputModeFile = 0
        PdfOutputModeStream = 1
    End Enum

    Public Enum PdfAddImageFrom
        PdfAddImageFromFile = 1
        PdfAddImageFromGdPictureImage = 2
    End Enum

    Public Enum pdfPaperSize
        pdfUser = 0
        pdfA4 = 1
        pdfA3 = 2
        pdfA5 = 3
        pdfLetter = 4
        pdfLegal = 5
    End Enum

    ''' <summary>
    ''' Stroked_and_filled is 3, which is 1 Or 2. Paint tests these values by equality, so values
    ''' outside 0 to 3 paint nothing.
    ''' </summary>
    Public Enum pdfPathOptions
        NoPaint = 0
        Stroked = 1
        Filled = 2
        stroked_and_filled = 3
    End Enum

    ''' <summary>
    ''' The pixel size and resolution are captured when the image is added, and the image accessors
    ''' answer from them.
    ''' </summary>
    Private Class ImageEntry
        Friend Image As XImage
        Friend Width As Integer
        Friend Height As Integer
        Friend ResX As Integer
        Friend ResY As Integer
    End Class

    ''' <summary>
    ''' Only the request is stored. MakeFont builds a new XFont from it on each use, and the family
    ''' is resolved through PdfFontResolver at that time.
    ''' </summary>
    Private Class FontEntry
        Friend Family As String
        Friend Bold As Boolean
        Friend Italic As Boolean
    End Class

    ''' <summary>
    ''' Nothing means no document is open. Most public methods then return at once, and ClosePDFFile
    ''' clears it on both success and failure.
    ''' </summary>
    Private m_Doc As PdfDocument
    Private m_OutputMode As PdfOutputMode
    Private m_Stream As Stream
    Private m_Path As String = ""
    Private m_Page As PdfPage
    ''' <summary>
    ''' While this drawing context exists, the current page's size is frozen: ApplyPageSize exits.
    ''' EndPage disposes it so the page content is complete before saving.
    ''' </summary>
    Private m_Gfx As XGraphics
    Private m_Images As New List(Of ImageEntry)
    Private m_Fonts As New List(Of FontEntry)
    Private m_PaperSize As pdfPaperSize = pdfPaperSize.pdfA4
    Private m_Orientation As PdfPageOrientation = PdfPageOrientation.PdfPageOrientationPortrait
    ''' <summary>
    ''' Defaults to A4 in points (72 per inch): 595.28 x 841.89.
    ''' </summary>
    Private m_PaperWidth As Single = 595.28F
    Private m_PaperHeight As Single = 841.89F
    Private m_Margin As Single
    Private m_JpegQuality As Integer = 75
    Private m_BitonalCompression As PdfCompression = PdfCompression.PdfCompressionCCITT4
    Private m_ColorCompression As PdfCompression = PdfCompression.PdfCompressionJPEG
    Private m_PDFA As Boolean
    Private m_XMP As String = ""
    Private m_Encryption As PdfEncryption = PdfEncryption.PdfEncryptionNone
    Private m_Rights As PdfRight = PdfRight.PdfRightUndefined
    Private m_OwnerPassword As String = ""
    Private m_UserPassword As String = ""
    ' Graphics state
    Private m_Fill As XColor = XColors.Black
    Private m_Stroke As XColor = XColors.Black
    Private m_Alpha As Double = 1
    Private m_LineWidth As Double = 1
    ''' <summary>
    ''' A DashOn of 0 means a solid line. StrokePen only dashes when DashOn and the line width are
    ''' both above 0.
    ''' </summary>
    Private m_DashOn As Double
    Private m_DashOff As Double
    Private m_LineJoin As XLineJoin = XLineJoin.Miter
    Private m_LineCap As XLineCap = XLineCap.Flat
    Private m_FillMode As XFillMode = XFillMode.Winding
    Private m_TextMode As Integer
    Private m_CharSpacing As Double
    Private m_WordSpacing As Double
    Private m_HScaling As Double = 100
    ''' <summary>
    ''' The path being built by MoveTo, LineTo, the Curve methods and Rectangle without options.
    ''' PaintPath paints and clears it, while EndPath and EndPage drop it.
    ''' </summary>
    Private m_PathObj As XGraphicsPath
    ''' <summary>
    ''' The current point is kept already converted to XGraphics space (y down). Before any MoveTo
    ''' it is (0, 0), the top-left corner of the page.
    ''' </summary>
    Private m_Current As XPoint

#Region "Document"

    ''' <summary>Opens a new document, written at ClosePDFFile to FilePath or to StreamOut.</summary>
    Public Function NewPdfFile(ByVal OutputMode As PdfOutputMode, ByRef StreamOut As Stream, ByVal FilePath As String, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String, ByVal PDFA As Boolean, ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal OwnerPassword As String, ByVal UserPassword As String) As GdPictureStatus
        ' The licence check comes first, so an unlicensed call leaves any open document and
        ' settings untouched.
        If Not modUnlock.CheckLicensePdfExport() Then Return GdPictureStatus.InvalidLicense
        If OutputMode = PdfOutputMode.PdfOutputModeStream Then
            If StreamOut Is Nothing OrElse Not StreamOut.CanWrite Then Return GdPictureStatus.InvalidParameter
        Else
            If String.IsNullOrEmpty(FilePath) Then Return GdPictureStatus.InvalidParameter
            ' The file is created now, so a path that cannot be written fails here.
            Try
                ' Creates or truncates the file at once, so it exists empty until ClosePDFFile
                ' writes the whole document.
                Using fs As New FileStream(FilePath, FileMode.Create, FileAccess.Write)
                End Using
            Catch ex As Exception
                Return GdPictureStatus.CanNotCreateFile
            End Try
        End If
        m_OutputMode = OutputMode
        ' The stream stays owned by the caller. ClosePDFFile writes into it and does not close it.
        m_Stream = StreamOut
        m_Path = If(FilePath, "")
        m_Doc = New PdfDocument()
        m_Doc.Info.Title = If(Title, "")
        m_Doc.Info.Author = If(Author, "")
        m_Doc.Info.Subject = If(Subject, "")
        m_Doc.Info.Keywords = If(Keywords, "")
        m_Doc.Info.Creator = If(Creator, "")
        m_PDFA = PDFA
        ' PDF/A also stops ClosePDFFile from adding the XMP packet as a separate metadata stream.
        If PDFA Then m_Doc.SetPdfA()
        m_Encryption = Encryption
        m_Rights = Rights
        m_OwnerPassword = If(OwnerPassword, "")
        m_UserPassword = If(UserPassword, "")
        PdfFontResolver.Install()
        Return GdPictureStatus.OK
    End Function

    ''' <summary>Ends the last page and writes the document (encrypted when asked).</summary>
    Public Function ClosePDFFile() As GdPictureStatus
        If m_Doc Is Nothing Then Return GdPictureStatus.GenericError
        ' Disposes the drawing context so the last page's content is flushed before saving.
        EndPage()
        ' A document with no pages gets one blank page, so the saved file always has at least one.
        If m_Doc.PageCount = 0 Then m_Doc.AddPage()
        If m_XMP <> "" AndAlso Not m_PDFA Then
            ' The XMP text becomes an XML metadata stream object, referenced from the catalog as
            ' /Metadata.
            Dim meta As New PdfDictionary(m_Doc)
            meta.Elements.SetName("/Type", "/Metadata")
            meta.Elements.SetName("/Subtype", "/XML")
            meta.CreateStream(System.Text.Encoding.UTF8.GetBytes(m_XMP))
            m_Doc.Internals.AddObject(meta)
            m_Doc.Internals.Catalog.Elements.SetReference("/Metadata", meta)
        End If
        ' Encryption must be configured before Save, because it is applied while the document is
        ' written.
        If m_Encryption > PdfEncryption.PdfEncryptionNone Then ApplyEncryption()
        Try
            Using ms As New MemoryStream()
                ' The document is saved to memory first. A failure during Save therefore leaves
                ' the target file empty, as created by NewPdfFile, and the stream unwritten.
                m_Doc.Save(ms, False)
                Dim data As Byte() = ms.ToArray()
                If m_OutputMode = PdfOutputMode.PdfOutputModeStream Then
                    m_Stream.Write(data, 0, data.Length)
                Else
                    File.WriteAllBytes(m_Path, data)
                End If
            End Using
        Catch ex As Exception
            Return GdPictureStatus.GenericError
        Finally
            ' Runs on success and failure alike, so a second ClosePDFFile returns GenericError
            ' instead of saving again.
            m_Doc = Nothing
        End Try
        Return GdPictureStatus.OK
    End Function

    Private Sub ApplyEncryption()
        Select Case m_Encryption
            Case PdfEncryption.PdfEncryption40BitRC4 : m_Doc.SecurityHandler.SetEncryption(PdfSharp.Pdf.Security.PdfDefaultEncryption.V2With40Bits)
            Case PdfEncryption.PdfEncryption128BitRC4 : m_Doc.SecurityHandler.SetEncryption(PdfSharp.Pdf.Security.PdfDefaultEncryption.V2With128Bits)
            Case PdfEncryption.PdfEncryption128BitAES : m_Doc.SecurityHandler.SetEncryption(PdfSharp.Pdf.Security.PdfDefaultEncryption.V4UsingAES)
            ' Any encryption value other than the three named ones selects the V5 handler.
            Case Else : m_Doc.SecurityHandler.SetEncryption(PdfSharp.Pdf.Security.PdfDefaultEncryption.V5)
        End Select
        Dim sec = m_Doc.SecuritySettings
        sec.UserPassword = m_UserPassword
        ' An empty owner password is replaced by a random 32-character GUID string that is not
        ' kept, so the owner password is never empty.
        sec.OwnerPassword = If(m_OwnerPassword <> "", m_OwnerPassword, Guid.NewGuid().ToString("N"))
        ' PdfRightUndefined (-1) has every bit set: no restriction.
        Dim r As Integer = CInt(m_Rights)
        ' Each permission is one bit test. For example, rights made of CanPrint Or CanCopy allow
        ' printing and content extraction, and every other permission is denied.
        sec.PermitPrint = (r And PdfRight.PdfRightCanPrint) <> 0
        sec.PermitModifyDocument = (r And PdfRight.PdfRightCanModify) <> 0
        sec.PermitExtractContent = (r And PdfRight.PdfRightCanCopy) <> 0
        sec.PermitAnnotations = (r And PdfRight.PdfRightCanAddNotes) <> 0
        sec.PermitFormsFill = (r And PdfRight.PdfRightCanFillFields) <> 0
        sec.PermitAssembleDocument = (r And PdfRight.PdfRightCanAssemble) <> 0
        sec.PermitFullQualityPrint = (r And PdfRight.PdfRightCanPrintFull) <> 0
    End Sub

    Public Function PDFGetPath() As String
        Return m_Path
    End Function

    ''' <summary>True once the first page has been begun: document-level settings are fixed then.</summary>
    Public ReadOnly Property PdfHeaderDone As Boolean
        Get
            ' True once any page exists, whether from BeginPage or from a first drawing call that
            ' began one through Gfx.
            Return m_Doc IsNot Nothing AndAlso m_Doc.PageCount > 0
        End Get
    End Property

    Public ReadOnly Property PDFA As Boolean
        Get
            Return m_PDFA
        End Get
    End Property

    Public Property XMP As String
        Get
            Return m_XMP
        End Get
        Set(ByVal value As String)
            m_XMP = If(value, "")
        End Set
    End Property

    Public Property JpegQuality As Integer
        Get
            Return m_JpegQuality
        End Get
        Set(ByVal value As Integer)
            ' Clamped to 1 to 100, so 0 becomes 1 and 150 becomes 100. It applies only to images
            ' added afterwards, since ToXImage encodes at add time.
            m_JpegQuality = Math.Max(1, Math.Min(100, value))
        End Set
    End Property

    Public Property CompressionForBitonalImage As PdfCompression
        Get
            Return m_BitonalCompression
        End Get
        Set(ByVal value As PdfCompression)
            m_BitonalCompression = value
        End Set
    End Property

    Public Property CompressionForColorImage As PdfCompression
        Get
            Return m_ColorCompression
        End Get
        Set(ByVal value As PdfCompression)
            ' Read by ToXImage when an image is added; JPEG is chosen only for images that are not
            ' 1-bit and have no alpha channel.
            m_ColorCompression = value
        End Set
    End Property

#End Region

#Region "Pages"

    ''' <summary>Number of pages begun so far (the current page number).</summary>
    Public ReadOnly Property Pages As Integer
        Get
            Return If(m_Doc Is Nothing, 0, m_Doc.PageCount)
        End Get
    End Property

    ''' <summary>Starts a new page of the current paper size; returns its number.</summary>
    Public Function BeginPage() As Integer
        If m_Doc Is Nothing Then Return 0
        ' Closes the previous page's drawing context, so the old page gets no more content and the
        ' new one takes the current size.
        EndPage()
        m_Page = m_Doc.AddPage()
        ApplyPageSize()
        ' The number is 1-based and equals the page count, for example 3 after the third
        ' BeginPage.
        Return m_Doc.PageCount
    End Function

    Private Sub EndPage()
        If m_Gfx IsNot Nothing Then
            m_Gfx.Dispose()
            m_Gfx = Nothing
        End If
        m_PathObj = Nothing
    End Sub

    ''' <summary>The size takes effect on the current page until something is drawn on it.</summary>
    Private Sub ApplyPageSize()
        ' Once drawing has started on the page, size changes are kept for the next page only.
        If m_Page Is Nothing OrElse m_Gfx IsNot Nothing Then Exit Sub
        Dim w As Double = m_PaperWidth, h As Double = m_PaperHeight
        ' Landscape swaps only named sizes that are taller than wide, so A4 becomes 841.89 x
        ' 595.28. User sizes are taken as given.
        If m_Orientation = PdfPageOrientation.PdfPageOrientationLandscape AndAlso m_PaperSize <> pdfPaperSize.pdfUser AndAlso h > w Then
            Dim t As Double = w : w = h : h = t
        End If
        m_Page.MediaBox = New PdfRectangle(New XPoint(0, 0), New XPoint(w, h))
    End Sub

    Public Property PaperSize As pdfPaperSize
        Get
            Return m_PaperSize
        End Get
        Set(ByVal value As pdfPaperSize)
            m_PaperSize = value
            ' pdfUser keeps whatever width and height were set last.
            Select Case value
                Case pdfPaperSize.pdfA4 : m_PaperWidth = 595.28F : m_PaperHeight = 841.89F
                Case pdfPaperSize.pdfA3 : m_PaperWidth = 841.89F : m_PaperHeight = 1190.55F
                Case pdfPaperSize.pdfA5 : m_PaperWidth = 419.53F : m_PaperHeight = 595.28F
                Case pdfPaperSize.pdfLetter : m_PaperWidth = 612 : m_PaperHeight = 792
                Case pdfPaperSize.pdfLegal : m_PaperWidth = 612 : m_PaperHeight = 1008
            End Select
            ' Resizes the current page too, if nothing has been drawn on it yet.
            ApplyPageSize()
        End Set
    End Property

    Public Property Orientation As PdfPageOrientation
        Get
            Return m_Orientation
        End Get
        Set(ByVal value As PdfPageOrientation)
            m_Orientation = value
            ApplyPageSize()
        End Set
    End Property

    ''' <summary>Page width in points; setting it makes the paper size user-defined.</summary>
    Public Property PaperWidth As Single
        Get
            ' Reads the current page's MediaBox, so after a landscape swap this returns the
            ' swapped width. Before any page exists it returns the stored value.
            If m_Page IsNot Nothing Then Return CSng(m_Page.MediaBox.Width)
            Return m_PaperWidth
        End Get
        Set(ByVal value As Single)
            m_PaperWidth = value
            ' Any explicit width or height makes the size user-defined, which also disables the
            ' landscape swap.
            m_PaperSize = pdfPaperSize.pdfUser
            ApplyPageSize()
        End Set
    End Property

    Public Property PaperHeight As Single
        Get
            If m_Page IsNot Nothing Then Return CSng(m_Page.MediaBox.Height)
            Return m_PaperHeight
        End Get
        Set(ByVal value As Single)
            m_PaperHeight = value
            m_PaperSize = pdfPaperSize.pdfUser
            ApplyPageSize()
        End Set
    End Property

    ''' <summary>Margin in points: drawing coordinates are offset by it from the lower-left corner.</summary>
    Public Property Margin As Single
        Get
            Return m_Margin
        End Get
        Set(ByVal value As Single)
            ' Negative margins are clamped to 0.
            m_Margin = Math.Max(0, value)
        End Set
    End Property

    Private Function Gfx() As XGraphics
        ' Drawing before any BeginPage starts a page implicitly.
        If m_Page Is Nothing Then BeginPage()
        ' Append keeps any content already on the page and draws over it.
        If m_Gfx Is Nothing Then m_Gfx = XGraphics.FromPdfPage(m_Page, XGraphicsPdfPageOptions.Append)
        Return m_Gfx
    End Function

    ''' <summary>PDF user space (points, y up, margin applied) to XGraphics space (y down).</summary>
    Private Function P(ByVal x As Double, ByVal y As Double) As XPoint
        ' Flips y and adds the margin. On A4 with margin 10, (0, 0) maps to (10, 831.89). It reads
        ' the current page's height, so callers call Gfx first to ensure a page exists.
        Return New XPoint(x + m_Margin, m_Page.MediaBox.Height - (y + m_Margin))
    End Function

#End Region

#Region "Images"

    ''' <summary>
    ''' Adds an image from a file path (From = 1) or from an image of the imaging class (From = 2).
    ''' Returns its number (from 1), 0 on failure.
    ''' </summary>
    Public Function PdfAddImage(ByVal Source As Object, ByVal From As Integer, ByVal ImageMask As Boolean) As Integer
        If m_Doc Is Nothing OrElse Source Is Nothing Then Return 0
        Try
            Dim bmp As Bitmap
            Dim owned As Boolean = False
            If From = PdfAddImageFrom.PdfAddImageFromFile Then
                ' Only the value 1 means a path. Any other From value is treated as an image
                ' number of the imaging class.
                If Not File.Exists(CStr(Source)) Then Return 0
                bmp = New Bitmap(CStr(Source))
                owned = True
            Else
                ' That bitmap belongs to the imaging class, so owned stays False and it is not
                ' disposed here.
                bmp = modMain.GetGdiplusBitmap(CInt(Source))
                If bmp Is Nothing Then Return 0
            End If
            Try
                Dim e As New ImageEntry With {.Width = bmp.Width, .Height = bmp.Height,
                    .ResX = CInt(Math.Round(If(bmp.HorizontalResolution > 0, bmp.HorizontalResolution, 96))),
                    .ResY = CInt(Math.Round(If(bmp.VerticalResolution > 0, bmp.VerticalResolution, 96)))}
                ' Encoded once, using the current fill colour, alpha, JPEG quality and
                ' compression. Later changes to those settings do not affect an image already
                ' added.
                e.Image = ToXImage(bmp, ImageMask)
                m_Images.Add(e)
            Finally
                If owned Then bmp.Dispose()
            End Try
            ' Images are never removed, so the count after adding is a stable 1-based number.
            Return m_Images.Count
        Catch ex As Exception
            ' Any failure, such as a file that is not an image, gives 0.
            Return 0
        End Try
    End Function

    Private Function ToXImage(ByVal bmp As Bitmap, ByVal mask As Boolean) As XImage
        Dim ms As New MemoryStream()
        If mask Then
            ' A stencil: dark pixels take the fill colour, light ones stay transparent.
            Using stencil As New Bitmap(bmp.Width, bmp.Height, Imaging.PixelFormat.Format32bppArgb)
                ' The stencil bakes in the fill colour and alpha at add time, as an ARGB ink
                ' colour.
                Dim ink As Color = Color.FromArgb(CInt(m_Alpha * 255), m_Fill.R, m_Fill.G, m_Fill.B)
                For y As Integer = 0 To bmp.Height - 1
                    For x As Integer = 0 To bmp.Width - 1
                        ' A pixel is inked when its HSL brightness is below 0.5. Grey
                        ' (128,128,128) has brightness 128/255, about 0.502, so it stays
                        ' transparent.
                        stencil.SetPixel(x, y, If(bmp.GetPixel(x, y).GetBrightness() < 0.5F, ink, Color.Transparent))
                    Next
                Next
                stencil.Save(ms, Imaging.ImageFormat.Png)
            End Using
        ElseIf m_ColorCompression = PdfCompression.PdfCompressionJPEG AndAlso bmp.PixelFormat <> Imaging.PixelFormat.Format1bppIndexed AndAlso Not Image.IsAlphaPixelFormat(bmp.PixelFormat) Then
            Dim codec = Array.Find(Imaging.ImageCodecInfo.GetImageEncoders(), Function(c) c.FormatID = Imaging.ImageFormat.Jpeg.Guid)
            Dim ep As New Imaging.EncoderParameters(1)
            ep.Param(0) = New Imaging.EncoderParameter(Imaging.Encoder.Quality, CLng(m_JpegQuality))
            bmp.Save(ms, codec, ep)
        Else
            ' Everything else is stored as PNG, which is lossless and keeps transparency.
            bmp.Save(ms, Imaging.ImageFormat.Png)
        End If
        ' Rewinds the stream so XImage reads it from the start.
        ms.Position = 0
        Return XImage.FromStream(ms)
    End Function

    Private Function ImageAt(ByVal ImageNo As Integer) As ImageEntry
        ' Out-of-range numbers give Nothing, and the accessors below then return 0.
        If ImageNo < 1 OrElse ImageNo > m_Images.Count Then Return Nothing
        Return m_Images(ImageNo - 1)
    End Function

    Public ReadOnly Property ImageCount As Integer
        Get
            Return m_Images.Count
        End Get
    End Property

    Public Function ImageWidth(ByVal ImageNo As Integer) As Integer
        Dim e = ImageAt(ImageNo)
        Return If(e Is Nothing, 0, e.Width)
    End Function

    Public Function ImageHeight(ByVal ImageNo As Integer) As Integer
        Dim e = ImageAt(ImageNo)
        Return If(e Is Nothing, 0, e.Height)
    End Function

    Public Function ImageResX(ByVal ImageNo As Integer) As Integer
        Dim e = ImageAt(ImageNo)
        Return If(e Is Nothing, 0, e.ResX)
    End Function

    Public Function ImageResY(ByVal ImageNo As Integer) As Integer
        Dim e = ImageAt(ImageNo)
        Return If(e Is Nothing, 0, e.ResY)
    End Function

    ''' <summary>Draws image ImageNo with its lower-left corner at (X, Y).</summary>
    Public Sub DrawImg(ByVal ImageNo As Integer, ByVal X As Single, ByVal Y As Single, ByVal Width As Single, ByVal Height As Single)
        Dim e = ImageAt(ImageNo)
        If e Is Nothing OrElse m_Doc Is Nothing Then Exit Sub
        Dim g = Gfx()
        ' Y is the bottom edge, so the top-left corner is computed from Y + Height. On A4 with no
        ' margin, Y = 100 and Height = 50 place the top at 841.89 - 150 = 691.89.
        Dim topLeft = P(X, Y + Height)
        g.DrawImage(e.Image, topLeft.X, topLeft.Y, Width, Height)
    End Sub

#End Region

#Region "Graphics state"

    Private Function FillBrush() As XBrush
        ' Opacity is applied per brush. Alpha 0.5 gives 127.5, which Math.Round takes to the even
        ' value 128.
        Return New XSolidBrush(XColor.FromArgb(CInt(Math.Round(m_Alpha * 255)), m_Fill))
    End Function

    Private Function StrokePen() As XPen
        Dim pen As New XPen(XColor.FromArgb(CInt(Math.Round(m_Alpha * 255)), m_Stroke), m_LineWidth)
        pen.LineJoin = m_LineJoin
        pen.LineCap = m_LineCap
        If m_DashOn > 0 AndAlso m_LineWidth > 0 Then
            pen.DashStyle = XDashStyle.Custom
            ' XPen dash lengths are in units of the line width, hence the division. DashOn 6,
            ' DashOff 3 and width 2 give {3, 1.5}. An off length of 0 becomes a tiny gap.
            pen.DashPattern = New Double() {m_DashOn / m_LineWidth, Math.Max(m_DashOff, 0.001) / m_LineWidth}
        End If
        Return pen
    End Function

    Public Sub SetColorFill(ByVal FillColor As Color)
        ' The colour's own alpha is dropped, and opacity comes only from SetAlpha.
        m_Fill = XColor.FromArgb(FillColor.R, FillColor.G, FillColor.B)
    End Sub

    Public Sub SetColorStroke(ByVal StrokeColor As Color)
        m_Stroke = XColor.FromArgb(StrokeColor.R, StrokeColor.G, StrokeColor.B)
    End Sub

    ''' <summary>Opacity of later painting, 0 to 1 (values above 1 are read as 0 to 255).</summary>
    Public Sub SetAlpha(ByVal Alpha As Single)
        ' 128 becomes about 0.502, and exactly 1 stays fully opaque. A value such as 1.5 is read
        ' on the 0 to 255 scale and becomes about 0.006.
        Dim a As Double = If(Alpha > 1, Alpha / 255.0, Alpha)
        m_Alpha = Math.Max(0, Math.Min(1, a))
    End Sub

    Public Sub SetLineWidth(ByVal LineWidth As Single)
        m_LineWidth = Math.Max(0, LineWidth)
    End Sub

    Public Sub SetDash(ByVal DashOn As Single, ByVal DashOff As Single)
        m_DashOn = Math.Max(0, DashOn)
        m_DashOff = Math.Max(0, DashOff)
    End Sub

    Public Sub SetLineJoin(ByVal JoinType As PdfLineJoinStyle)
        Select Case JoinType
            Case PdfLineJoinStyle.PdfLineJoinStyleRound : m_LineJoin = XLineJoin.Round
            Case PdfLineJoinStyle.PdfLineJoinStyleBevel : m_LineJoin = XLineJoin.Bevel
            Case Else : m_LineJoin = XLineJoin.Miter
        End Select
    End Sub

    Public Sub SetLineCap(ByVal CapType As PdfLineCapStyle)
        Select Case CapType
            Case PdfLineCapStyle.PdfLineCapStyleRound : m_LineCap = XLineCap.Round
            Case PdfLineCapStyle.PdfLineCapStyleProjectingSquare : m_LineCap = XLineCap.Square
            Case Else : m_LineCap = XLineCap.Flat
        End Select
    End Sub

    Public Sub SetFillMode(ByVal FillMode As PdfFillMode)
        m_FillMode = If(FillMode = PdfFillMode.PdfFillModeAlternate, XFillMode.Alternate, XFillMode.Winding)
    End Sub

#End Region

#Region "Shapes and paths"

    Private Sub Paint(ByVal path As XGraphicsPath, ByVal options As pdfPathOptions)
        ' With NoPaint nothing is drawn. Callers that build the current path rely on this to leave
        ' the path for PaintPath.
        If options = pdfPathOptions.NoPaint Then Exit Sub
        ' The fill mode in effect at paint time is stamped onto the path.
        path.FillMode = m_FillMode
        Dim stroke As Boolean = (options = pdfPathOptions.Stroked OrElse options = pdfPathOptions.stroked_and_filled)
        Dim fill As Boolean = (options = pdfPathOptions.Filled OrElse options = pdfPathOptions.stroked_and_filled)
        ' A Nothing pen or brush skips that part, so Filled draws no outline and Stroked leaves
        ' the interior empty.
        Gfx().DrawPath(If(stroke, StrokePen(), Nothing), If(fill, FillBrush(), Nothing), path)
    End Sub

    ''' <summary>A rectangle with its lower-left corner at (X, Y); Radius rounds its corners.
    ''' Without Options it is added to the current path.</summary>
    Public Sub Rectangle(ByVal X As Single, ByVal Y As Single, ByVal Width As Single, ByVal Height As Single, Optional ByVal Options As pdfPathOptions = pdfPathOptions.NoPaint, Optional ByVal Radius As Single = 0)
        If m_Doc Is Nothing Then Exit Sub
        ' Ensures a page exists, because P reads its height.
        Gfx()
        Dim tl = P(X, Y + Height)
        ' Without options the rectangle joins the current path. With options it is painted at once
        ' on its own, leaving the current path untouched.
        Dim path As XGraphicsPath = If(Options = pdfPathOptions.NoPaint, CurrentPath(), New XGraphicsPath())
        If Radius > 0 Then
            ' The corner arguments are the width and height of the corner ellipse, so the radius
            ' is doubled.
            path.AddRoundedRectangle(tl.X, tl.Y, Width, Height, Radius * 2, Radius * 2)
        Else
            path.AddRectangle(tl.X, tl.Y, Width, Height)
        End If
        Paint(path, Options)
    End Sub

    Public Sub DrawCircle(ByVal X As Single, ByVal Y As Single, ByVal Ray As Single, ByVal Options As pdfPathOptions)
        If m_Doc Is Nothing Then Exit Sub
        Gfx()
        ' The circle's bounding square starts at the top-left corner (X - Ray, Y + Ray) in user
        ' space. With NoPaint the circle is neither drawn nor added to the current path.
        Dim tl = P(X - Ray, Y + Ray)
        Dim path As New XGraphicsPath()
        path.AddEllipse(tl.X, tl.Y, Ray * 2, Ray * 2)
        Paint(path, Options)
    End Sub

    ''' <summary>
    ''' An arc of the ellipse centred on (X, Y) with horizontal radius Ray and vertical radius
    ''' Ray * Ratio, from StartAngle to EndAngle (degrees, counter-clockwise; Direction -1 turns
    ''' the other way), turned by Rotation degrees. Pie closes it through the centre.
    ''' </summary>
    Public Sub Arc(ByVal X As Single, ByVal Y As Single, ByVal Ray As Single, ByVal StartAngle As Single, ByVal EndAngle As Single, ByVal Ratio As Single, ByVal Pie As Boolean, ByVal Rotation As Single, ByVal Direction As Integer, ByVal Options As pdfPathOptions)
        If m_Doc Is Nothing Then Exit Sub
        Dim g = Gfx()
        Dim ry As Double = Ray * If(Ratio > 0, Ratio, 1)
        Dim c = P(X, Y)
        Dim sweep As Double = EndAngle - StartAngle
        ' Direction -1 goes the other way round the circle. Start 0 and End 90 give a sweep of 90,
        ' or -(360 - 90) = -270 with Direction -1.
        If Direction < 0 Then sweep = -(360 - sweep)
        Dim path As New XGraphicsPath()
        Dim rect As New XRect(c.X - Ray, c.Y - ry, Ray * 2, ry * 2)
        If Pie Then
            ' Angles are negated because XGraphics space has y pointing down, where positive
            ' angles turn clockwise.
            path.AddPie(rect, -StartAngle, -sweep)
        Else
            path.AddArc(rect, -StartAngle, -sweep)
        End If
        Dim st = g.Save()
        ' The rotation is negated for the same reason and centred on the ellipse's centre. Save
        ' and Restore keep it from affecting later drawing.
        If Rotation <> 0 Then g.RotateAtTransform(-Rotation, c)
        Paint(path, Options)
        g.Restore(st)
    End Sub

    Private Function CurrentPath() As XGraphicsPath
        If m_PathObj Is Nothing Then m_PathObj = New XGraphicsPath()
        Return m_PathObj
    End Function

    ''' <summary>Starts a new sub-path at (X, Y).</summary>
    Public Sub MoveTo(ByVal X As Single, ByVal Y As Single)
        If m_Doc Is Nothing Then Exit Sub
        Gfx()
        ' StartFigure keeps the next segment from being joined to the previous figure.
        CurrentPath().StartFigure()
        m_Current = P(X, Y)
    End Sub

    ''' <summary>A line from the current point; with Options it is painted at once on its own.</summary>
    Public Sub LineTo(ByVal X As Single, ByVal Y As Single, Optional ByVal Options As pdfPathOptions = pdfPathOptions.NoPaint)
        If m_Doc Is Nothing Then Exit Sub
        Gfx()
        Dim pt = P(X, Y)
        If Options = pdfPathOptions.NoPaint Then
            ' The segment starts at the last point set by MoveTo, LineTo or a Curve method.
            CurrentPath().AddLine(m_Current, pt)
        Else
            Dim path As New XGraphicsPath()
            path.AddLine(m_Current, pt)
            Paint(path, Options)
        End If
        ' The current point moves even when the line was painted on its own.
        m_Current = pt
    End Sub

    Public Sub Curve3(ByVal X1 As Single, ByVal Y1 As Single, ByVal X2 As Single, ByVal Y2 As Single, ByVal X3 As Single, ByVal Y3 As Single, Optional ByVal Options As pdfPathOptions = pdfPathOptions.NoPaint)
        If m_Doc Is Nothing Then Exit Sub
        Gfx()
        Dim p3 = P(X3, Y3)
        If Options = pdfPathOptions.NoPaint Then
            ' A cubic Bezier with control points (X1, Y1) and (X2, Y2), ending at (X3, Y3).
            CurrentPath().AddBezier(m_Current, P(X1, Y1), P(X2, Y2), p3)
        Else
            Dim path As New XGraphicsPath()
            path.AddBezier(m_Current, P(X1, Y1), P(X2, Y2), p3)
            Paint(path, Options)
        End If
        m_Current = p3
    End Sub

    ''' <summary>A curve whose first control point is the current point.</summary>
    Public Sub Curve2(ByVal X2 As Single, ByVal Y2 As Single, ByVal X3 As Single, ByVal Y3 As Single)
        If m_Doc Is Nothing Then Exit Sub
        Gfx()
        Dim p3 = P(X3, Y3)
        ' The current point is repeated as the first control point.
        CurrentPath().AddBezier(m_Current, m_Current, P(X2, Y2), p3)
        m_Current = p3
    End Sub

    ''' <summary>A curve whose second control point is its end point.</summary>
    Public Sub Curve1(ByVal X1 As Single, ByVal Y1 As Single, ByVal X3 As Single, ByVal Y3 As Single)
        If m_Doc Is Nothing Then Exit Sub
        Gfx()
        Dim p3 = P(X3, Y3)
        ' The end point is repeated as the second control point. Like Curve2, this always adds to
        ' the current path and never paints.
        CurrentPath().AddBezier(m_Current, P(X1, Y1), p3, p3)
        m_Current = p3
    End Sub

    Public Sub ClosePath()
        ' Without a current path there is nothing to close.
        If m_PathObj IsNot Nothing Then m_PathObj.CloseFigure()
    End Sub

    ''' <summary>Drops the current path without painting it.</summary>
    Public Sub EndPath()
        m_PathObj = Nothing
    End Sub

    Private Sub PaintPath(ByVal close As Boolean, ByVal options As pdfPathOptions, ByVal evenOdd As Boolean)
        If m_PathObj Is Nothing OrElse m_Doc Is Nothing Then Exit Sub
        If close Then m_PathObj.CloseFigure()
        Dim keep As XFillMode = m_FillMode
        ' Even-odd filling is switched on only for this paint. The saved mode is restored
        ' afterwards, so later paints keep the mode set by SetFillMode.
        If evenOdd Then m_FillMode = XFillMode.Alternate
        Paint(m_PathObj, options)
        m_FillMode = keep
        ' The path is consumed by painting, so the next MoveTo starts a fresh one.
        m_PathObj = Nothing
    End Sub

    Public Sub StrokePath()
        PaintPath(False, pdfPathOptions.Stroked, False)
    End Sub

    Public Sub CloseAndStrokePath()
        PaintPath(True, pdfPathOptions.Stroked, False)
    End Sub

    Public Sub FillPath()
        PaintPath(False, pdfPathOptions.Filled, False)
    End Sub

    Public Sub FillPathOdd()
        PaintPath(False, pdfPathOptions.Filled, True)
    End Sub

    Public Sub FillAndStrokePath()
        PaintPath(False, pdfPathOptions.stroked_and_filled, False)
    End Sub

    Public Sub FillAndStrokePathOdd()
        PaintPath(False, pdfPathOptions.stroked_and_filled, True)
    End Sub

    Public Sub CloseAndFillAndStrokePath()
        PaintPath(True, pdfPathOptions.stroked_and_filled, False)
    End Sub

    Public Sub CloseAndFillAndStrokePathOdd()
        PaintPath(True, pdfPathOptions.stroked_and_filled, True)
    End Sub

#End Region

#Region "Text"

    ''' <summary>Registers a TrueType font; returns its number (from 1).</summary>
    Public Function LoadTTFont(ByVal FontName As String, ByVal Bold As Boolean, ByVal Italic As Boolean) As Integer
        If String.IsNullOrEmpty(FontName) Then Return 0
        PdfFontResolver.Install()
        ' The family is not checked here; MapFamily substitutes an installed one when the font is
        ' used. Each call gets a new number, even for a repeated request.
        m_Fonts.Add(New FontEntry With {.Family = FontName, .Bold = Bold, .Italic = Italic})
        Return m_Fonts.Count
    End Function

    Private Function MakeFont(ByVal FontID As Integer, ByVal size As Single) As XFont
        ' Returns Nothing for an unknown number or a size of 0 or less. Callers then draw nothing
        ' and measure 0.
        If FontID < 1 OrElse FontID > m_Fonts.Count OrElse size <= 0 Then Return Nothing
        Dim f = m_Fonts(FontID - 1)
        Dim style As XFontStyleEx = XFontStyleEx.Regular
        If f.Bold Then style = style Or XFontStyleEx.Bold
        If f.Italic Then style = style Or XFontStyleEx.Italic
        ' Unicode encoding lets text outside the single-byte range be written.
        Return New XFont(f.Family, size, style, New XPdfFontOptions(PdfFontEncoding.Unicode))
    End Function

    ''' <summary>0 fill, 1 stroke, 2 fill and stroke, 3 invisible (kept for search, as OCR text is).</summary>
    Public Sub SetTextMode(ByVal TextMode As Integer)
        ' Any value is stored. TextBrush distinguishes only 1 and 3, so 0, 2 and other values
        ' fill.
        m_TextMode = TextMode
    End Sub

    Public Sub SetCharSpacing(ByVal CharSpacing As Single)
        m_CharSpacing = CharSpacing
    End Sub

    Public Sub SetWordSpacing(ByVal WordSpacing As Single)
        m_WordSpacing = WordSpacing
    End Sub

    ''' <summary>Horizontal scaling of text in percent (100 = normal).</summary>
    Public Sub SetTextHorizontalScaling(ByVal TextHScaling As Single)
        ' Values of 0 or below are ignored and keep the previous scaling.
        If TextHScaling > 0 Then m_HScaling = TextHScaling
    End Sub

    Private Function TextBrush() As XBrush
        ' Mode 3 paints with a fully transparent brush, so the text is invisible but still present
        ' in the page content.
        If m_TextMode = 3 Then Return New XSolidBrush(XColor.FromArgb(0, m_Fill))
        ' Mode 1 draws the glyphs filled in the stroke colour; no outline is traced.
        If m_TextMode = 1 Then Return New XSolidBrush(XColor.FromArgb(CInt(Math.Round(m_Alpha * 255)), m_Stroke))
        Return FillBrush()
    End Function

    Private Shared ReadOnly s_MeasureLock As New Object()
    ''' <summary>
    ''' One measuring context is shared by all instances and guarded by s_MeasureLock.
    ''' </summary>
    Private Shared s_Measure As XGraphics

    Private Function Measure(ByVal text As String, ByVal font As XFont) As Double
        SyncLock s_MeasureLock
            If s_Measure Is Nothing Then s_Measure = XGraphics.CreateMeasureContext(New XSize(1000, 1000), XGraphicsUnit.Point, XPageDirection.Downwards, New PdfSharp.Events.RenderEvents())
            Dim w As Double = s_Measure.MeasureString(If(text, ""), font).Width
            ' Character spacing is added between characters: "abc" with spacing 2 adds 4.
            If m_CharSpacing <> 0 Then w += m_CharSpacing * Math.Max(0, If(text, "").Length - 1)
            ' The expression equals spacing times the number of spaces, because the part count is
            ' spaces + 1. "a b c" with spacing 3 adds 3 * 3 - 3 = 6.
            If m_WordSpacing <> 0 Then w += m_WordSpacing * If(text, "").Split(" "c).Length - m_WordSpacing
            ' The scaling percentage applies to the whole width: at 50 the text measures half.
            Return w * m_HScaling / 100.0
        End SyncLock
    End Function

    ''' <summary>Width in points of Text in font FontID at FontSize.</summary>
    Public Function TextWidth(ByVal Text As String, ByVal FontID As Integer, ByVal FontSize As Single) As Single
        Dim font = MakeFont(FontID, FontSize)
        If font Is Nothing Then Return 0
        PdfFontResolver.Install()
        Return CSng(Measure(Text, font))
    End Function

    ''' <summary>Draws Text with its baseline at Y, aligned on X, turned by Rotation degrees
    ''' counter-clockwise.</summary>
    Public Sub DrawText(ByVal X As Single, ByVal Y As Single, ByVal Text As String, ByVal FontID As Integer, ByVal FontSize As Single, Optional ByVal Align As TextAlign = TextAlign.TextAlignLeft, Optional ByVal Rotation As Integer = 0)
        If m_Doc Is Nothing OrElse String.IsNullOrEmpty(Text) Then Exit Sub
        Dim font = MakeFont(FontID, FontSize)
        If font Is Nothing Then Exit Sub
        Dim g = Gfx()
        Dim origin = P(X, Y)
        ' The width includes spacing and scaling, so centre and right alignment shift by the width
        ' as drawn.
        Dim width As Double = Measure(Text, font)
        Dim st = g.Save()
        ' The rotation is applied about the anchor point (X, Y) before alignment, so aligned text
        ' turns around that point.
        If Rotation <> 0 Then g.RotateAtTransform(-Rotation, origin)
        Dim x0 As Double = origin.X
        If Align = TextAlign.TextAlignCenter Then x0 -= width / 2
        If Align = TextAlign.TextAlignRight Then x0 -= width
        If m_HScaling <> 100 Then
            ' Scaling is anchored at the aligned start, so the text keeps its starting point and
            ' shrinks or grows towards the right.
            g.ScaleAtTransform(m_HScaling / 100.0, 1, New XPoint(x0, origin.Y))
        End If
        Dim brush = TextBrush()
        ' Without extra spacing the string is drawn in one call.
        If m_CharSpacing = 0 AndAlso m_WordSpacing = 0 Then
            g.DrawString(Text, font, brush, x0, origin.Y, XStringFormats.BaseLineLeft)
        Else
            ' Spacing is added after each character (and after spaces for word spacing).
            Dim cx As Double = x0
            For Each ch In Text
                g.DrawString(ch.ToString(), font, brush, cx, origin.Y, XStringFormats.BaseLineLeft)
                ' The advance uses the unscaled glyph width, because the scale transform already
                ' stretches the drawing.
                cx += g.MeasureString(ch.ToString(), font).Width + m_CharSpacing + If(ch = " "c, m_WordSpacing, 0)
            Next
        End If
        ' Undoes the rotation and scaling, so later drawing on the page is not affected.
        g.Restore(st)
    End Sub

#End Region

End Class
