' Extends the imaging class with thin wrappers over native and module-level helpers: PDF text and
' metadata reads through a numeric document handle, file-to-file JPEG transforms and crops,
' pixel-analysis filters, border detection and cropping, FTP upload, and license unlock calls.
' Many methods record their outcome in the shared m_Stat field, which GetStat returns, so callers
' of value-returning methods read the status afterwards. SetROI and ResetROI choose the area that
' CountColor, GetAverageColor, IsGrayscale, IsBitonal and IsBlank examine through SetRectFilter
' and m_RectFilter. CropBorderColor first caches the image size in fields through
' GetImageProperties and copies the pixels into a 32-bit buffer.
' GetPcentNbSpecifiedColorPixelInLine then scores single rows or columns of that buffer against a
' border color.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.ComponentModel
Imports System.Threading.Thread

Partial Public Class GdPictureImaging

#Region "Private Declarations"


#End Region

#Region "PDF Reader"

    'Get content (formatted text) from pdf document
    Public Function PdfReaderGetPageText(ByVal hPdf As Integer) As String

        ' The page-level readers check encryption first and return an empty value with
        ' PdfDocumentMustBeUnencrypted when it fails. The metadata getters further down skip this
        ' check and leave m_Stat untouched.
        If PdfReaderIsEncrypted(hPdf) = False Then
            m_Stat = GdPictureStatus.OK
            ' Passes -1 for all four area bounds instead of a caller-given rectangle. The native
            ' call returns a pointer to a wide string, and PtrToStrW turns it into a managed
            ' String.
            Return PtrToStrW(GDPDFPLUG_GetTextAreaW(New IntPtr(hPdf), -1, -1, -1, -1))
        Else
            m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            Return ""
        End If

    End Function
    Public Function PdfReaderGetPageTextArea(ByVal hPdf As Integer, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As String

        If PdfReaderIsEncrypted(hPdf) = False Then
            m_Stat = GdPictureStatus.OK
            ' The area values go to the native call as given, with no check of range or sign.
            Return PtrToStrW(GDPDFPLUG_GetTextAreaW(New IntPtr(hPdf), Left, Top, Width, Height))
        Else
            m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            Return ""
        End If

    End Function
    Public Function PdfReaderGetPageRotation(ByVal hPdf As Integer) As Integer

        If PdfReaderIsEncrypted(hPdf) = False Then
            m_Stat = GdPictureStatus.OK
            ' The rotation comes straight from the native plug-in. When the document is encrypted,
            ' 0 is returned, which callers cannot tell apart from an unrotated page without
            ' GetStat.
            Return GDPDFPLUG_PageRotation(New IntPtr(hPdf))
        Else
            m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            Return 0
        End If

    End Function
    Public Function PdfReaderGetPageCount(ByVal hPdf As Integer) As Integer

        If PdfReaderIsEncrypted(hPdf) = False Then
            m_Stat = GdPictureStatus.OK
            ' The second argument is a fixed True passed to the native page counter.
            Return GDPDFPLUGGetPageCount(New IntPtr(hPdf), True)
        Else
            m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            Return 0
        End If

    End Function
    Public Function PdfReaderGetPageHeight(ByVal hPdf As Integer) As Double

        If PdfReaderIsEncrypted(hPdf) = False Then
            m_Stat = GdPictureStatus.OK
            ' When the document is encrypted this returns 0, so a zero height with a non-OK status
            ' means the page was not read.
            Return GDPDFPLUG_PageHeight(New IntPtr(hPdf))
        Else
            m_Stat = GdPictureStatus.PdfDocumentMustBeUnencrypted
            Return 0
        End If

    End Function
    Public Function PdfReaderGetAuthor(ByVal hPdf As Integer) As String
        ' Each descriptive getter passes a fixed selector to GDPDFPLUGGetDescription. Author is 1,
        ' title 2, subject 3, keywords 4, creator 5, producer 6, creation date 7, modification
        ' date 8, and the version getter uses 0.
        Return GDPDFPLUGGetDescription(New IntPtr(hPdf), 1)
    End Function
    Public Function PdfReaderGetTitle(ByVal hPdf As Integer) As String
        Return GDPDFPLUGGetDescription(New IntPtr(hPdf), 2)
    End Function
    Public Function PdfReaderGetSubject(ByVal hPdf As Integer) As String
        Return GDPDFPLUGGetDescription(New IntPtr(hPdf), 3)
    End Function
    Public Function PdfReaderGetKeywords(ByVal hPdf As Integer) As String
        Return GDPDFPLUGGetDescription(New IntPtr(hPdf), 4)
    End Function
    Public Function PdfReaderGetCreator(ByVal hPdf As Integer) As String
        Return GDPDFPLUGGetDescription(New IntPtr(hPdf), 5)
    End Function
    Public Function PdfReaderGetProducer(ByVal hPdf As Integer) As String
        Return GDPDFPLUGGetDescription(New IntPtr(hPdf), 6)
    End Function
    Public Function PdfReaderGetCreationDate(ByVal hPdf As Integer) As String
        ' The date comes back as the raw string from the native call and is not parsed into a date
        ' value.
        Return GDPDFPLUGGetDescription(New IntPtr(hPdf), 7)
    End Function
    Public Function PdfReaderGetModificationDate(ByVal hPdf As Integer) As String
        Return GDPDFPLUGGetDescription(New IntPtr(hPdf), 8)
    End Function
    Public Function PdfReaderGetVersion(ByVal hPdf As Integer) As String

        Return GDPDFPLUGGetDescription(New IntPtr(hPdf), 0)

    End Function
    Public Function PdfReaderGetMetadata(ByVal hPdf As Integer) As String
        ' Returns the document metadata string in one call, without the encryption check or any
        ' status update.
        Return GDPDFPLUGGetMetadata(New IntPtr(hPdf))
    End Function

#End Region

#Region "JPEG Transformation"

    ''' <summary>
    ''' Unlike the JPEGLossless* methods below, this stops with InvalidLicense when the license
    ''' check fails. Otherwise it hands the work to modMain.TransformJPEG, which sets the status.
    ''' </summary>
    Public Function TransformJPEG(ByVal InputFile As String, ByVal OutputFile As String, ByVal Transformation As JPEGTransformation) As GdPictureStatus
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return m_Stat
        m_Stat = modMain.TransformJPEG(InputFile, OutputFile, Transformation)
        Return m_Stat
    End Function
    ''' <summary>
    ''' Each lossless variant follows the same chain: missing source gives FileNotFound, a non-JPEG
    ''' source gives UnsupportedImageFormat, and a native result other than 1 gives GenericError.
    ''' Only the selector passed to GDIMGPLUG_JPEGTransformU differs: 1 here, then 2 to 7 for flip
    ''' Y, transpose, transverse, and rotations by 90, 180 and 270.
    ''' </summary>
    Private Function JPEGLosslessFlipX(ByVal SrcFile As String, ByVal DstFile As String) As GdPictureStatus
        CheckLicenseImageProc()
        If File.Exists(SrcFile) = True Then
            ' Format is detected from the file contents through GetDocumentFormatFromFile, so a
            ' JPEG with any file extension passes this check.
            If Me.GetDocumentFormatFromFile(SrcFile) = DocumentFormat.DocumentFormatJPEG Then
                ' The trailing 1 is the same fixed fourth argument in all seven transform
                ' variants.
                If GDIMGPLUG_JPEGTransformU(SrcFile, DstFile, 1, 1) = 1 Then
                    m_Stat = GdPictureStatus.OK
                Else
                    m_Stat = GdPictureStatus.GenericError
                End If
            Else
                m_Stat = GdPictureStatus.UnsupportedImageFormat
            End If
        Else
            m_Stat = GdPictureStatus.FileNotFound
        End If
        Return m_Stat
    End Function
    Public Function JPEGLosslessFlipY(ByVal SrcFile As String, ByVal DstFile As String) As GdPictureStatus
        CheckLicenseImageProc()
        If File.Exists(SrcFile) = True Then
            If Me.GetDocumentFormatFromFile(SrcFile) = DocumentFormat.DocumentFormatJPEG Then
                If GDIMGPLUG_JPEGTransformU(SrcFile, DstFile, 2, 1) = 1 Then
                    m_Stat = GdPictureStatus.OK
                Else
                    m_Stat = GdPictureStatus.GenericError
                End If
            Else
                m_Stat = GdPictureStatus.UnsupportedImageFormat
            End If
        Else
            m_Stat = GdPictureStatus.FileNotFound
        End If
        Return m_Stat
    End Function
    Public Function JPEGLosslessTranspose(ByVal SrcFile As String, ByVal DstFile As String) As GdPictureStatus
        CheckLicenseImageProc()
        If File.Exists(SrcFile) = True Then
            If Me.GetDocumentFormatFromFile(SrcFile) = DocumentFormat.DocumentFormatJPEG Then
                ' Selector 3 is passed to the native transform, which is the only difference from
                ' the neighbouring variants.
                If GDIMGPLUG_JPEGTransformU(SrcFile, DstFile, 3, 1) = 1 Then
                    m_Stat = GdPictureStatus.OK
                Else
                    m_Stat = GdPictureStatus.GenericError
                End If
            Else
                m_Stat = GdPictureStatus.UnsupportedImageFormat
            End If
        Else
            m_Stat = GdPictureStatus.FileNotFound
        End If
        Return m_Stat
    End Function
    Public Function JPEGLosslessTransverse(ByVal SrcFile As String, ByVal DstFile As String) As GdPictureStatus
        CheckLicenseImageProc()
        If File.Exists(SrcFile) = True Then
            If Me.GetDocumentFormatFromFile(SrcFile) = DocumentFormat.DocumentFormatJPEG Then
                If GDIMGPLUG_JPEGTransformU(SrcFile, DstFile, 4, 1) = 1 Then
                    m_Stat = GdPictureStatus.OK
                Else
                    m_Stat = GdPictureStatus.GenericError
                End If
            Else
                m_Stat = GdPictureStatus.UnsupportedImageFormat
            End If
        Else
            m_Stat = GdPictureStatus.FileNotFound
        End If
        Return m_Stat
    End Function
    Public Function JPEGLosslessRotate90(ByVal SrcFile As String, ByVal DstFile As String) As GdPictureStatus
        CheckLicenseImageProc()
        If File.Exists(SrcFile) = True Then
            If Me.GetDocumentFormatFromFile(SrcFile) = DocumentFormat.DocumentFormatJPEG Then
                ' Selector 5 is passed here. The rotate 180 and rotate 270 variants use 6 and 7.
                If GDIMGPLUG_JPEGTransformU(SrcFile, DstFile, 5, 1) = 1 Then
                    m_Stat = GdPictureStatus.OK
                Else
                    m_Stat = GdPictureStatus.GenericError
                End If
            Else
                m_Stat = GdPictureStatus.UnsupportedImageFormat
            End If
        Else
            m_Stat = GdPictureStatus.FileNotFound
        End If
        Return m_Stat
    End Function
    Public Function JPEGLosslessRotate180(ByVal SrcFile As String, ByVal DstFile As String) As GdPictureStatus
        CheckLicenseImageProc()
        If File.Exists(SrcFile) = True Then
            If Me.GetDocumentFormatFromFile(SrcFile) = DocumentFormat.DocumentFormatJPEG Then
                If GDIMGPLUG_JPEGTransformU(SrcFile, DstFile, 6, 1) = 1 Then
                    m_Stat = GdPictureStatus.OK
                Else
                    m_Stat = GdPictureStatus.GenericError
                End If
            Else
                m_Stat = GdPictureStatus.UnsupportedImageFormat
            End If
        Else
            m_Stat = GdPictureStatus.FileNotFound
        End If
        Return m_Stat
    End Function
    Public Function JPEGLosslessRotate270(ByVal SrcFile As String, ByVal DstFile As String) As GdPictureStatus
        CheckLicenseImageProc()
        If File.Exists(SrcFile) = True Then
            If Me.GetDocumentFormatFromFile(SrcFile) = DocumentFormat.DocumentFormatJPEG Then
                If GDIMGPLUG_JPEGTransformU(SrcFile, DstFile, 7, 1) = 1 Then
                    m_Stat = GdPictureStatus.OK
                Else
                    m_Stat = GdPictureStatus.GenericError
                End If
            Else
                m_Stat = GdPictureStatus.UnsupportedImageFormat
            End If
        Else
            m_Stat = GdPictureStatus.FileNotFound
        End If
        Return m_Stat
    End Function
    Public Function JPEGLosslessCrop(ByVal SrcFile As String, ByVal DstFile As String, ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer) As GdPictureStatus
        CheckLicenseImageProc()
        If File.Exists(SrcFile) = True Then
            If Me.GetDocumentFormatFromFile(SrcFile) = DocumentFormat.DocumentFormatJPEG Then
                ' The native crop takes the right and bottom edges rather than a size. For
                ' example, Left 16 and Width 320 give a right edge of 336, and Top 8 and Height
                ' 240 give a bottom edge of 248.
                If GDIMGPLUG_JPEGCropU(SrcFile, DstFile, Left, Top, Left + Width, Top + Height) = 1 Then
                    m_Stat = GdPictureStatus.OK
                Else
                    m_Stat = GdPictureStatus.GenericError
                End If
            Else
                m_Stat = GdPictureStatus.UnsupportedImageFormat
            End If
        Else
            m_Stat = GdPictureStatus.FileNotFound
        End If
        Return m_Stat
    End Function

#End Region

#Region "Utilities"

    Public Function IsCMYKFile(ByVal FilePath As String) As Boolean
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return False
        ' A failed license check returns False, which looks the same as a non-CMYK file, so the
        ' status has to be read to tell the two apart.
        Return modMain.IsCMYKFile(FilePath)
    End Function
    Public Function GetDocumentFormatFromFile(ByVal FilePath As String) As DocumentFormat
        Return modMain.GetDocumentFormatFromFile(FilePath)
    End Function
    Public Sub ClearGdPicture()
        ' Disposes every image the module tracks. GC.Collect then asks the runtime to reclaim the
        ' released managed objects at once instead of waiting for a later collection.
        modMain.DisposeAllImages()
        GC.Collect()
    End Sub
    ''' <summary>
    ''' Dispatches on a numeric SupportID, and only sParamString1 and ImageID are used by the cases
    ''' shown. The ByRef parameters are never written back.
    ''' </summary>
    Public Function SupportFunc(ByVal SupportID As Integer, ByVal ImageID As Integer, ByRef ParamDouble1 As Double, ByRef ParamDouble2 As Double, ByRef ParamDouble3 As Double, ByRef ParamInteger1 As Integer, ByRef ParamInteger2 As Integer, ByRef ParamInteger3 As Integer, ByRef sParamString1 As String, ByRef sParamString2 As String, ByRef sParamString3 As String) As GdPictureStatus
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return m_Stat
        ' m_Stat is not reset before the Select. IDs that do not set it, including unknown ones
        ' and 65456484 and 676, return whatever status the previous call left.
        Select Case SupportID
            Case 34254253
                'JBIG Save function
                m_Stat = SaveAsJBIGGdImgPlug(ImageID, sParamString1)
            Case 65456484
                GDTWAIN_EnableDirectTransfer(1)
            Case 666
                ' IDs 666 and 667 save and load the TWAIN configuration to and from the path in
                ' sParamString1. A False result is mapped to GenericError.
                If TwainSaveConfiguration(sParamString1) = False Then m_Stat = GdPictureStatus.GenericError
            Case 667
                If TwainLoadConfiguration(sParamString1) = False Then m_Stat = GdPictureStatus.GenericError
            Case 676
                ' Turns on the module-wide debug flag, which stays on for the rest of the process
                ' because nothing here clears it.
                modMain.DEBUG = True
        End Select

        Return m_Stat
    End Function
#End Region

#Region "Filters and FilterOptions"
    ''' <summary>
    ''' Switches the filters back to the whole image and zeroes the stored rectangle. SetRectFilter
    ''' then supplies the real bounds when a filter runs.
    ''' </summary>
    Public Sub ResetROI()
        m_FilterTo = FilterDestination.FDEntireImage
        m_RectFilter.Top = 0
        m_RectFilter.Bottom = 0
        m_RectFilter.LeftRect = 0
        m_RectFilter.RightRect = 0
    End Sub
    Public Sub SetROI(ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer)
        ' A failed license check only sets the status here, and the rectangle is still stored.
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense
        ' All four values at zero leave the current ROI as it was. Use ResetROI to go back to the
        ' whole image.
        If Left = 0 And Top = 0 And Width = 0 And Height = 0 Then
        Else
            m_FilterTo = FilterDestination.FDAreaRect
            m_RectFilter.Top = Top
            ' Height and Width are stored in Bottom and RightRect exactly as passed. Any
            ' conversion to edge coordinates is left to SetRectFilter and the filter code.
            m_RectFilter.Bottom = Height
            m_RectFilter.LeftRect = Left
            m_RectFilter.RightRect = Width
        End If
    End Sub
    ''' <summary>
    ''' Returns the value the fCOUNTCOLOR filter writes into Output for the current ROI. PickColor
    ''' travels as its packed ARGB integer. An ImageID of 0 gives 0 with GenericError.
    ''' </summary>
    Public Function CountColor(ByVal ImageID As Integer, ByVal PickColor As Color) As Double
        Dim Output As Double, dummy As modTypes.Matrix3x3xFilter
        If ImageID <> 0 Then
            SetRectFilter(ImageID)
            ' The filters in this file share one ApplyFilter signature. The unused matrix is
            ' passed as an uninitialised dummy, and the single numeric option goes in the ninth
            ' argument.
            m_Stat = m_Filters.ApplyFilter(cFilters.GdPictureFilter.fCOUNTCOLOR, ImageID, 0, m_RectFilter, dummy, 0, 0, 0, PickColor.ToArgb, 0, 0, Output)
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        Return Output
    End Function
    Public Function GetAverageColor(ByVal ImageID As Integer) As Color
        Dim Output As Double, dummy As modTypes.Matrix3x3xFilter
        If ImageID <> 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.GdPictureFilter.fAVERAGECOLOR, ImageID, 0, m_RectFilter, dummy, 0, 0, 0, 0, 0, 0, Output)
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        ' The filter hands back the packed ARGB value as a Double, and CInt restores it. With
        ' ImageID 0, Output stays 0, so the result is Color.FromArgb(0), which is fully
        ' transparent black.
        Return Color.FromArgb(CInt(Output))
    End Function

    Public Function GetVersion() As Double
        ' Returns a fixed constant and does not check the license or touch m_Stat.
        Return 6.7005
    End Function

    Public Function Encode64String(ByVal StringToEncode As String) As String
        ' Returns an empty string when the license check fails, which is indistinguishable from
        ' encoding an empty input unless GetStat is read.
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return ""
        Return Encode64(StringToEncode)
    End Function
    Public Function Decode64String(ByVal StringToDecode As String) As String
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return ""
        Return Decode64(StringToDecode)
    End Function
    ''' <summary>
    ''' Converts the two pixel offsets into resolution units by dividing each by the image's
    ''' resolution on that axis, then applies Pythagoras. For example, at 300 on both axes, dx 300
    ''' and dy 400 pixels give sqrt(1 + 1.778), which is about 1.667.
    ''' </summary>
    Public Function GetDistance(ByVal ImageID As Integer, ByVal Left1 As Integer, ByVal Top1 As Integer, ByVal Left2 As Integer, ByVal Top2 As Integer) As Double
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return 0
        Dim Output As Double
        Output = Math.Sqrt(((Top1 - Top2) / GetVerticalResolution(ImageID)) ^ 2 + ((Left1 - Left2) / GetHorizontalResolution(ImageID)) ^ 2)
        Return Output
    End Function
    Public Function UploadFileToFTP(ByVal FilePath As String, ByVal Host As String, ByVal Path As String, ByVal Login As String, ByVal Password As String, ByVal FTPPort As Integer) As GdPictureStatus
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return m_Stat
        ' Normalises the remote path by turning backslashes into forward slashes and then
        ' trimming. Up to two leading slashes are dropped, so "\\dir\file.tif" becomes
        ' "dir/file.tif".
        Path = Trim(Replace(Path, "\", "/"))
        If Mid(Path, 1, 1) = "/" Then Path = Mid(Path, 2)
        If Mid(Path, 1, 1) = "/" Then Path = Mid(Path, 2)
        ' A new connection wrapper is created on each call and kept in m_inet. hInternet being 0
        ' means the internet session itself could not be opened.
        m_inet = New cInet
        If m_inet.hInternet <> 0 Then
            ' The passive-mode choice set by SetFtpPassiveMode is copied onto the new connection
            ' before the session opens.
            m_inet.bFtpPassiveMode = Me.m_FtpPassiveMode
            Dim hFtp As Integer
            hFtp = m_inet.FtpOpenSession(Host, FTPPort, Login, Password)
            If hFtp <> 0 Then
                ' The upload runs only while m_Stat still reads OK from earlier in this call.
                ' Otherwise the status already in place is returned without sending the file.
                If m_Stat = GdPictureStatus.OK Then
                    If FtpPutFile(hFtp, FilePath, Path, 0, 0) Then
                        m_Stat = GdPictureStatus.OK
                    Else
                        m_Stat = GdPictureStatus.InternetFtpWriteFileError
                    End If
                End If
            Else
                m_Stat = GdPictureStatus.InternetConnectError
            End If
        Else
            m_Stat = GdPictureStatus.InternetOpenError
        End If
        Return m_Stat
    End Function
    Public Sub SetHttpTransfertBufferSize(ByVal Buffersize As Integer)
        ' The value is stored as given, with no lower or upper bound applied.
        m_HttpBufferSize = Buffersize
    End Sub
    Public Function ClearImage(ByVal ImageID As Integer, ByVal ClearColor As Color) As GdPictureStatus
        Dim hGraphics As IntPtr
        If ImageID <> 0 Then
            ' PixelFormat.Undefined and False are passed so the context is taken on the image as
            ' it is. The context is deleted afterwards whether or not the clear succeeded.
            m_Stat = GetImageGraphicsContext(ImageID, hGraphics, PixelFormat.Undefined, False)
            If m_Stat = GdPictureStatus.OK Then
                ' The whole image is filled with ClearColor, alpha included, and the ROI is not
                ' consulted.
                m_Stat = GraphicsClear(hGraphics, ClearColor.ToArgb)
            End If
            DeleteGraphics(hGraphics)
        Else
            m_Stat = GdPictureStatus.GenericError
        End If

        Return m_Stat
    End Function
    Public Sub SetFtpPassiveMode(ByVal PassiveMode As Boolean)
        ' Takes effect on the next UploadFileToFTP call, which copies this flag onto its
        ' connection.
        m_FtpPassiveMode = PassiveMode
    End Sub
    Public Function ForceImageValidation(ByVal ImageID As Integer) As GdPictureStatus
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return m_Stat
        m_Stat = modMain.ImageForceValidation(ImageID)
        Return m_Stat
    End Function
    Public Function GetStat() As GdPictureStatus
        ' Holds the outcome of the most recent call that set m_Stat. Getters that leave it alone,
        ' such as the PDF metadata readers, do not change it.
        Return Me.m_Stat
    End Function
    Public Function IsGrayscale(ByVal ImageID As Integer) As Boolean
        Dim Output As Double, dummy As modTypes.Matrix3x3xFilter
        If ImageID <> 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.GdPictureFilter.fISGRAYSCALE, ImageID, 0, m_RectFilter, dummy, 0, 0, 0, 0, 0, 0, Output)
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        ' The filter reports its verdict as the number 1. Any other value, including the untouched
        ' 0 when ImageID is 0, is read as False.
        Return (Output = 1)
    End Function
    Public Function IsBitonal(ByVal ImageID As Integer) As Boolean
        Dim Output As Double, dummy As modTypes.Matrix3x3xFilter
        If ImageID <> 0 Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(cFilters.GdPictureFilter.fISBITONAL, ImageID, 0, m_RectFilter, dummy, 0, 0, 0, 0, 0, 0, Output)
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        Return (Output = 1)
    End Function
    Public Function IsBitonal(ByVal ImageID As Integer, ByVal Threshold As Integer) As Boolean
        Dim Output As Double, dummy As modTypes.Matrix3x3xFilter
        If ImageID <> 0 Then
            SetRectFilter(ImageID)
            ' Threshold travels in the same option slot that CountColor uses for its color. The
            ' overload above passes 0 there.
            m_Stat = m_Filters.ApplyFilter(cFilters.GdPictureFilter.fISBITONAL, ImageID, 0, m_RectFilter, dummy, 0, 0, 0, Threshold, 0, 0, Output)
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        Return (Output = 1)
    End Function
    ''' <summary>
    ''' With a user ROI, the area is checked as set. For the whole image, a margin of one twentieth
    ''' is trimmed from the left, right and bottom, while the top edge is kept.
    ''' </summary>
    Public Function IsBlank(ByVal ImageID As Integer, ByVal Confidence As Single) As Boolean
        Dim Output As Double, dummy As modTypes.Matrix3x3xFilter
        Dim RectMargin As RECT, HorMargin As Integer, VertMargin As Integer
        If ImageID <> 0 Then
            SetRectFilter(ImageID)
            Select Case m_FilterTo
                Case FilterDestination.FDAreaRect
                    RectMargin.LeftRect = Me.m_RectFilter.LeftRect
                    RectMargin.RightRect = Me.m_RectFilter.RightRect
                    RectMargin.Top = Me.m_RectFilter.Top
                    RectMargin.Bottom = Me.m_RectFilter.Bottom
                Case FilterDestination.FDEntireImage
                    ' For example, RightRect 2000 and Bottom 1000 give HorMargin 100 and
                    ' VertMargin 50, so the checked area runs from 100 to 1900 across and from the
                    ' top to 950 down. CInt rounds halves to even, so 1010 / 20 = 50.5 becomes 50.
                    VertMargin = CInt(Me.m_RectFilter.Bottom / 20)
                    HorMargin = CInt(Me.m_RectFilter.RightRect / 20)
                    RectMargin.LeftRect = Me.m_RectFilter.LeftRect + HorMargin
                    RectMargin.RightRect = Me.m_RectFilter.RightRect - HorMargin
                    RectMargin.Top = Me.m_RectFilter.Top
                    RectMargin.Bottom = Me.m_RectFilter.Bottom - VertMargin
            End Select
            ' Confidence is passed in the filter's option slot, and the one-argument overload uses
            ' 99.
            m_Stat = m_Filters.ApplyFilter(cFilters.GdPictureFilter.fISBLANK, ImageID, 0, RectMargin, dummy, 0, 0, 0, Confidence, 0, 0, Output)
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        Return (Output = 1)
    End Function
    Public Function IsBlank(ByVal ImageID As Integer) As Boolean
        Return Me.IsBlank(ImageID, 99)
    End Function
    ''' <summary>
    ''' Returns the percentage of pixels in one line of the cached 32-bit buffer that match
    ''' ColorValue. Orientation 1 is a row counted from the top, 2 a column from the left, 3 a row
    ''' from the bottom, and 4 a column from the right. LineNumber is 1-based, and the image size
    ''' comes from fields set by GetImageProperties.
    ''' </summary>
    Private Function GetPcentNbSpecifiedColorPixelInLine(ByVal ColorValue As Color, ByVal Orientation As Byte, ByVal LineNumber As Integer, ByVal AllowedColorDist As Integer, ByRef iDATA() As ColorARGB) As Single
        Dim NbSpecifiedColorPixel As Integer, i As Integer
        Dim TestWidth As Integer, TestHeight As Integer
        Dim xPos As Integer, yPos As Integer
        Dim DestRed As Byte, DestBlue As Byte, DestGreen As Byte
        Dim x As Integer, y As Integer, GreyDiff As Integer

        'Initialize the return values
        NbSpecifiedColorPixel = 0

        'Get the Dest pixels' RGB information
        DestRed = ColorValue.R
        DestBlue = ColorValue.B
        DestGreen = ColorValue.G

        ' The start point and the pixel count i depend on the orientation. For example, in a
        ' 1000-pixel-high image, orientation 3 with LineNumber 1 starts at row 1000 and walks
        ' m_CurrentImageWidth pixels along it.
        Select Case Orientation
            Case 1
                x = 1
                TestWidth = m_CurrentImageWidth
                y = LineNumber
                TestHeight = LineNumber
                i = m_CurrentImageWidth
            Case 2
                x = LineNumber
                TestWidth = LineNumber
                y = 1
                TestHeight = m_CurrentImageHeight
                i = m_CurrentImageHeight
            Case 3
                x = 1
                TestWidth = m_CurrentImageWidth
                y = m_CurrentImageHeight - LineNumber + 1
                TestHeight = m_CurrentImageHeight - LineNumber + 1
                i = m_CurrentImageWidth
            Case 4
                x = m_CurrentImageWidth - LineNumber + 1
                TestWidth = m_CurrentImageWidth - LineNumber + 1
                y = 1
                TestHeight = m_CurrentImageHeight
                i = m_CurrentImageHeight
        End Select

        xPos = x
        yPos = y
        For j As Integer = 1 To i

            'Get the X/Y pixel position
            If Orientation = 1 Or Orientation = 3 Then
                xPos = x + (j - 1)
                ' Clamps the position to the last column or row so the walk cannot pass the image
                ' edge.
                If xPos > m_CurrentImageWidth Then xPos = m_CurrentImageWidth
            Else
                yPos = y + (j - 1)
                If yPos > m_CurrentImageHeight Then yPos = m_CurrentImageHeight
            End If

            'Check if the color pixel match
            With iDATA((yPos - 1) * m_CurrentImageWidth + xPos - 1)
                ' A distance of 0 demands an exact RGB match. Alpha is never compared in either
                ' branch.
                If AllowedColorDist = 0 Then
                    If .Blue = DestBlue And .Green = DestGreen And .Red = DestRed Then
                        'inc the counter
                        NbSpecifiedColorPixel = NbSpecifiedColorPixel + 1
                    End If
                Else
                    'calculate the color distance
                    GreyDiff = Math.Abs(CInt(.Blue) - DestBlue) + Math.Abs(CInt(.Green) - DestGreen) + Math.Abs(CInt(.Red) - DestRed)
                    'if the color distance is small, inc the pixel counter
                    If GreyDiff <= AllowedColorDist Then
                        NbSpecifiedColorPixel = NbSpecifiedColorPixel + 1
                    End If
                End If
            End With
        Next

        'Save the pixel count as pcent of total line pixels
        Return CSng((NbSpecifiedColorPixel / i) * 100)

    End Function
    ''' <summary>
    ''' Finds how many border lines on each side mostly hold BorderColor and returns whether any
    ''' side qualifies. With DontCrop it only reports the remaining rectangle through the ByRef
    ''' values. With bSamedimensions it paints the borders white instead of cropping. Otherwise it
    ''' crops the image. Left, Top, Width and Height are written only in the DontCrop case.
    ''' </summary>
    Private Function CropBorderColor(ByVal ImageID As Integer, ByVal Percent As Single, ByVal BorderColor As Color, ByVal UncheckedLines As Integer, ByVal AllowedColorDist As Integer, ByVal bSamedimensions As Boolean, ByVal DontCrop As Boolean, ByRef Left As Integer, ByRef Top As Integer, ByRef Width As Integer, ByRef Height As Integer) As Boolean
        Dim bCropped As Boolean, bLeftCrop As Boolean, bTopCrop As Boolean, bRightCrop As Boolean, bBottomCrop As Boolean
        Dim LeftLines As Integer, TopLines As Integer, RightLines As Integer, BottomLines As Integer
        Dim tmpRect As RECT, BitmapData90 As modTypes.BitmapData, iDATA90() As ColorARGB
        Dim BitPerPixelBackup As Integer
        BitPerPixelBackup = GetBitDepth(ImageID)
        iDATA90 = Nothing
        GetImageProperties(ImageID)
        m_Stat = GdPictureStatus.OK
        ' For 1-bit images, tolerance is forced to exact matching, since bitonal pixels are either
        ' exactly the border color or not.
        If BitPerPixelBackup = 1 Then AllowedColorDist = 0

        'Enumerate pixels from the entire image
        tmpRect.Top = 0
        tmpRect.Bottom = m_CurrentImageHeight
        tmpRect.LeftRect = 0
        tmpRect.RightRect = m_CurrentImageWidth

        BitmapData90.stride = GetStrideNext32(m_CurrentImageWidth, 32)
        ' Allocates one ColorARGB per pixel (the upper bound adds one spare element). An
        ' allocation failure becomes OutOfMemory and skips the rest.
        Try : iDATA90 = New ColorARGB(m_CurrentImageWidth * m_CurrentImageHeight) {} : Catch : m_Stat = GdPictureStatus.OutOfMemory : End Try
        If m_Stat = GdPictureStatus.OK Then

            'Make a clone of the image
            BitmapData90.scan0 = Vb6VarPtr(iDATA90)
            ' Locking into a user buffer copies the image pixels as 32bppPArgb into iDATA90, which
            ' is why the bits can be unlocked right away and scanning works on the copy.
            m_Stat = modMain.BitmapLockBits(ImageID, tmpRect, ImageLockMode.ReadOnly Or ImageLockMode.UserInputBuffer, PixelFormat.Format32bppPArgb, BitmapData90, True)
            If m_Stat = GdPictureStatus.OK Then

                modMain.BitmapUnlockBits(ImageID, BitmapData90)

                'Loop inside all lines
                TopLines = UncheckedLines : BottomLines = UncheckedLines : LeftLines = UncheckedLines : RightLines = UncheckedLines : bCropped = False

                'Top
                While GetPcentNbSpecifiedColorPixelInLine(BorderColor, 1, TopLines + 1, AllowedColorDist, iDATA90) >= Percent And (TopLines + 1) < m_CurrentImageHeight
                    bTopCrop = True
                    TopLines += 1
                End While
                'Bottom
                While GetPcentNbSpecifiedColorPixelInLine(BorderColor, 3, BottomLines + 1, AllowedColorDist, iDATA90) >= Percent And (BottomLines + 1) < m_CurrentImageHeight
                    bBottomCrop = True
                    BottomLines += 1
                End While
                'Left
                While GetPcentNbSpecifiedColorPixelInLine(BorderColor, 2, LeftLines + 1, AllowedColorDist, iDATA90) >= Percent And (LeftLines + 1) < m_CurrentImageWidth
                    bLeftCrop = True
                    LeftLines += 1
                End While
                'Right
                While GetPcentNbSpecifiedColorPixelInLine(BorderColor, 4, RightLines + 1, AllowedColorDist, iDATA90) >= Percent And (RightLines + 1) < m_CurrentImageWidth
                    bRightCrop = True
                    RightLines += 1
                End While
                ' Releases the pixel copy before any crop or drawing changes the image.
                iDATA90 = Nothing

                bCropped = (bTopCrop Or bLeftCrop Or bRightCrop Or bBottomCrop)

                'In case of no crop: set remained dimension without a reccord
                If bTopCrop = False Then TopLines = 0
                If bLeftCrop = False Then LeftLines = 0
                If bRightCrop = False Then RightLines = 0
                If bBottomCrop = False Then BottomLines = 0

                If bCropped = True Then

                    If DontCrop = False Then
                        If bSamedimensions = False Then

                            'Perform real crop
                            If LeftLines < (m_CurrentImageWidth - 1) And TopLines < (m_CurrentImageHeight - 1) Then
                                If LeftLines < (m_CurrentImageWidth - 1) And LeftLines < (m_CurrentImageWidth - 1) Then
                                    ' The new size removes both opposite borders. For example,
                                    ' width 1000 with LeftLines 10 and RightLines 15 leaves 975.
                                    Crop(ImageID, LeftLines, TopLines, m_CurrentImageWidth - LeftLines - RightLines, m_CurrentImageHeight - TopLines - BottomLines)
                                End If
                            End If

                        Else

                            'Only hide the border color

                            If LeftLines > 0 Then DrawFilledRectangle(ImageID, 0, 0, LeftLines, m_CurrentImageHeight, Color.White, False)
                            If TopLines > 0 Then DrawFilledRectangle(ImageID, 0, 0, m_CurrentImageWidth, TopLines, Color.White, False)
                            If RightLines > 0 Then DrawFilledRectangle(ImageID, m_CurrentImageWidth - RightLines, 0, RightLines, m_CurrentImageHeight, Color.White, False)
                            If BottomLines > 0 Then DrawFilledRectangle(ImageID, 0, m_CurrentImageHeight - BottomLines, m_CurrentImageWidth, BottomLines, Color.White, False)

                            'Restore Bitonal format
                            If BitPerPixelBackup = 1 Then
                                ' Drawing worked on the image as it was, so a source that started
                                ' at 1 bpp is converted back to 1 bpp afterwards.
                                ConvertTo1BppFast(ImageID)
                            End If

                        End If

                    Else

                        'Get only dimensions
                        Left = LeftLines
                        Top = TopLines
                        Width = m_CurrentImageWidth - LeftLines - RightLines
                        Height = m_CurrentImageHeight - TopLines - BottomLines

                    End If

                Else

                    ' When no side qualifies under DontCrop, the full image bounds are reported so
                    ' the ByRef values are always set in that mode.
                    If DontCrop = True Then
                        Left = 0
                        Top = 0
                        Width = m_CurrentImageWidth
                        Height = m_CurrentImageHeight
                    End If

                End If


            End If
        End If
        Return bCropped
    End Function
    ''' <summary>
    ''' Caches the width, height, resolutions and pixel format in fields that the line scanner and
    ''' the crop code read. Validation runs first so the values describe the current image.
    ''' </summary>
    Private Sub GetImageProperties(ByVal ImageID As Integer)
        modMain.ImageForceValidation(ImageID)
        modMain.GetWidth(ImageID, m_CurrentImageWidth)
        modMain.GetHeight(ImageID, m_CurrentImageHeight)
        modMain.GetVerticalResolution(ImageID, m_CurrentImageVerticalResolution)
        modMain.GetHorizontalResolution(ImageID, m_CurrentImageHorizontalResolution)
        m_CurrentImagePixelFormat = modMain.GetImagePixelFormat2(ImageID)
        ' When tags are being preserved, each property item is copied into m_arPropertyItems.
        ' PropertyItem takes a 1-based index, hence i + 1.
        If m_PreserveTags Then
            m_NativeTagCount = modMain.PropertyCount(ImageID)
            If m_NativeTagCount > 0 Then
                ReDim m_arPropertyItems(m_NativeTagCount - 1)
                For i As Integer = 0 To m_NativeTagCount - 1
                    m_arPropertyItems(i) = modMain.PropertyItem(ImageID, i + 1, m_NativeTagCount)
                Next
            End If
        End If
    End Sub

#End Region

    Public Function GetDesktopHwnd() As IntPtr
        ' Returns the desktop window handle from the Windows API with no license check or status
        ' change.
        Return GetDesktopWindow()
    End Function


#Region "License Unlock"

    Public Function SetLicenseNumber(ByVal Key As String) As Boolean
        ' Every key setter except the upgrade one goes through the same Unlock call and returns
        ' its result directly.
        Return Unlock(Key)
    End Function

    Public Function SetLicenseNumberUpgrade(ByVal OldKey As String, ByVal UpgradeKey As String) As Boolean
        ' The old key and the upgrade key are passed together to UnlockWithUpgrade, which decides
        ' the outcome.
        Return UnlockWithUpgrade(OldKey, UpgradeKey)
    End Function

    Public Function SetLicenseNumberOCRTesseract(ByVal Key As String) As Boolean
        ' This setter and the two barcode setters below run exactly the same code as
        ' SetLicenseNumber, so a key given to any of them is handled identically.
        Return Unlock(Key)
    End Function

    Public Function SetLicenseNumber1DBarcodeRecognition(ByVal Key As String) As Boolean
        Return Unlock(Key)
    End Function

    Public Function SetLicenseNumberDataMatrixBarcodeRecognition(ByVal Key As String) As Boolean
        Return Unlock(Key)
    End Function

#End Region

End Class
