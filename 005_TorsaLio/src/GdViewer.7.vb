' Loads a document into the viewer from a file, stream, byte array, string, unmanaged memory, raw
' pixel buffer, GDI handle, the clipboard, or an HTTP or FTP download, and also handles zoom,
' clearing the selection and magnifier, redraw and rotation. Most loaders follow the same order:
' close any open native PDF, call ReinitViewer, load into m_NativeImage or m_NativePdf, set
' m_DocumentType, then call BeforePageChanged(1), LoadImageProperties, RefreshControl and
' AfterPageChanged. Each step writes its outcome to the shared m_Stat field, and later steps read
' that field to decide whether to go on, so m_Stat is what the caller gets back. Public entry
' points check the license and then hand off to Friend "_Internal" versions. Loading from a file
' picks a loader from the detected format and falls back to the other loaders when the first one
' fails.
Imports System.IO

Partial Public Class GdViewer
    Inherits System.Windows.Forms.UserControl

    'Behavior

    'Magnification tool

    'App

    'Stream

    'Native Image

    Public Function DisplayFromFTP(ByVal Host As String, ByVal Path As String, ByVal Login As String, ByVal Password As String, ByVal FTPPort As Integer) As GdPictureStatus
        ' Backslashes become forward slashes, a trailing slash is removed from the host, and the
        ' path is given a leading slash, so the host and path join cleanly. For example, host
        ' "srv/", path "in\x.tif" and port 21 become "srv:21/in/x.tif".
        Path = Trim(Replace(Path, "\", "/"))
        Host = Trim(Replace(Host, "\", "/"))
        If Host.EndsWith("/") Then Host = Host.Substring(0, Host.Length - 1)
        If Not Path.StartsWith("/") Then Path = "/" & Path
        ' Unlike the HTTP overload, no scheme prefix is added; the URI is passed on as host, port
        ' and path.
        Return DisplayFromFTP(Host.Trim & ":" & FTPPort.ToString().Trim & Path.Trim, Login, Password)
    End Function
    ''' <summary>
    ''' Closes any native PDF and resets the viewer before the transfer begins, then shows a
    ''' progress bar capped at 100 for the download.
    ''' </summary>
    Public Function DisplayFromFTP(ByVal Uri As String, ByVal Login As String, ByVal Password As String) As GdPictureStatus
        If m_DocumentType = DocumentType.DocumentTypePDF Then PDFCloseNativePDF()
        Call ReinitViewer(False, False, False, False, False, False, False)
        Call ActivateProgressBar(100, False)
        ' The progress bar stays up while the transfer runs; it is hidden here only if the start
        ' call does not return OK.
        m_Stat = m_WebTransfer.FTPDownloadAsync(Uri, Login, Password)
        If m_Stat <> GdPictureStatus.OK Then Call HideProgressBar(False)
        Return m_Stat
    End Function
    ''' <summary>
    ''' m_WebTransfer is the same object used by both the HTTP and FTP downloads, so this chunk size
    ''' applies to both.
    ''' </summary>
    Public Sub SetHttpTransfertBufferSize(ByVal Buffersize As Integer)
        m_WebTransfer.ChunkSize = Buffersize
    End Sub
    Public Sub SetFtpPassiveMode(ByVal PassiveMode As Boolean)
        m_WebTransfer.FtpPassiveMode = PassiveMode
    End Sub
    ''' <summary>
    ''' Cancels only while a transfer is busy, and because FTP downloads use the same m_WebTransfer
    ''' object, this stops them as well.
    ''' </summary>
    Public Sub DisplayFromHTTPStop()
        If Not m_WebTransfer Is Nothing Then
            If m_WebTransfer.IsBusy Then
                m_WebTransfer.CancelTransfer()
                HideProgressBar(False)
            End If
        End If
    End Sub
    Public Function DisplayFromHTTP(ByVal Host As String, ByVal Path As String, ByVal HTTPPort As Integer) As GdPictureStatus
        Path = Trim(Replace(Path, "\", "/"))
        Host = Trim(Replace(Host, "\", "/"))
        If Host.EndsWith("/") Then Host = Host.Substring(0, Host.Length - 1)
        If Not Path.StartsWith("/") Then Path = "/" & Path
        If Host.Length < 7 Then
            Host = "http://" & Host
        ElseIf Not Host.ToUpper.StartsWith("HTTP://") And Not Host.ToUpper.StartsWith("HTTPS://") Then
            If HTTPPort <> 443 Then
                '80
                Host = "http://" & Host
            Else
                Host = "https://" & Host
            End If
        End If
        ' This overload never sends credentials; both Login and Password are passed as empty
        ' strings.
        Return DisplayFromHTTP(Host.Trim & ":" & HTTPPort.ToString().Trim & Path.Trim, "", "")
    End Function
    Public Function DisplayFromHTTP(ByVal Uri As String, ByVal Login As String, ByVal Password As String) As GdPictureStatus
        ' If the license check fails, the method returns Aborted before any download starts.
        If Not CheckLicenseImageViewer() Then m_Stat = GdPictureStatus.Aborted : Return m_Stat
        If m_DocumentType = DocumentType.DocumentTypePDF Then PDFCloseNativePDF()
        Call ActivateProgressBar(100, False)
        m_Stat = m_WebTransfer.HTTPDownloadAsync(Uri, Login, Password)
        If m_Stat <> GdPictureStatus.OK Then Call HideProgressBar(False)
        Return m_Stat
    End Function
    Public Function GetLastTransferError() As String
        Return m_WebTransfer.getLastError
    End Function
    ''' <summary>
    ''' The stream is kept in the m_Stream field rather than in a local variable.
    ''' </summary>
    Public Function DisplayFromByteArray(ByVal Data() As Byte) As GdPictureStatus
        m_Stream = New MemoryStream(Data)
        Return DisplayFromStream(m_Stream)
    End Function
    Public Function DisplayFromByteArrayICM(ByVal Data() As Byte) As GdPictureStatus
        m_Stream = New MemoryStream(Data)
        ' As with DisplayFromFileICM, ICM applies to images: a PDF is displayed as DisplayFromByteArray does.
        If GdPictureBitmapManager.GetDocumentFormatFromStream(m_Stream) = DocumentFormat.DocumentFormatPDF Then Return DisplayFromStream(m_Stream)
        Return DisplayFromStreamICM(m_Stream)
    End Function
    ''' <summary>
    ''' Copies Length bytes from the unmanaged block into a managed array and then displays them
    ''' like a byte array. If the copy fails, nothing is displayed and the copy's status is
    ''' returned.
    ''' </summary>
    Public Function DisplayFromMemory(ByVal hMem As IntPtr, ByVal Length As Integer, ByVal UseICM As Boolean) As GdPictureStatus
        Dim tabVal() As Byte = Nothing
        m_Stat = PtrToBytes(hMem, Length, tabVal, False)
        If m_Stat = GdPictureStatus.OK Then
            If UseICM Then
                DisplayFromByteArrayICM(tabVal)
            Else
                DisplayFromByteArray(tabVal)
            End If
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Builds a new GdPicture image from the pixel buffer and displays it through the public
    ''' DisplayFromGdPictureImage, which also runs the license check.
    ''' </summary>
    Public Function DisplayFromRawBits(ByVal Width As Integer, ByVal Height As Integer, ByVal Stride As Integer, ByVal PixelFormat As System.Drawing.Imaging.PixelFormat, ByVal Bits As System.IntPtr) As GdPictureStatus
        Dim imgId As Int32
        m_Stat = Globals.GdPictureBitmapManager.CreateBitmapFromScan0(Width, Height, Stride, PixelFormat, Bits, imgId, False)
        If m_Stat = GdPictureStatus.OK Then
            DisplayFromGdPictureImage(imgId)
            ' DisplayFromGdPictureImage marks every image passed to it as external; the flag is
            ' reset here because this method created the image itself.
            m_ExternalImage = False
        End If
        Return m_Stat
    End Function
    Public Function DisplayFromString(ByVal Data As String) As GdPictureStatus
        Dim tabVal() As Byte
        ' An empty string fails with InvalidParameter. Code page 1252 turns each character into
        ' one byte, so a one-character string gives UBound 0 and fails with GenericError; at least
        ' two characters are needed to reach the byte-array loader.
        Dim dataLenght As Integer = Len(Data)
        If dataLenght > 0 Then
            tabVal = System.Text.Encoding.GetEncoding(1252).GetBytes(Data)
            If UBound(tabVal) > 0 Then
                DisplayFromByteArray(tabVal)
            Else
                m_Stat = GdPictureStatus.GenericError
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function
    Public Function DisplayFromStringICM(ByVal Data As String) As GdPictureStatus
        Dim tabVal() As Byte
        ' Same checks as DisplayFromString, but the bytes go through the ICM byte-array path.
        Dim dataLenght As Integer = Len(Data)
        If dataLenght > 0 Then
            tabVal = System.Text.Encoding.GetEncoding(1252).GetBytes(Data)
            If UBound(tabVal) > 0 Then
                DisplayFromByteArrayICM(tabVal)
            Else
                m_Stat = GdPictureStatus.GenericError
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    Public Function DisplayFromFile(ByVal FilePath As String) As GdPictureStatus
        Return DisplayFromFile(FilePath, "")
    End Function
    Public Function DisplayFromFile(ByVal FilePath As String, ByVal PassWord As String) As GdPictureStatus
        Return DisplayFromFile(FilePath, PassWord, False)
    End Function
    ''' <summary>
    ''' All the public file overloads end here: the status is reset, then the license is checked,
    ''' and only then does the shared internal loader run.
    ''' </summary>
    Private Function DisplayFromFile(ByVal FilePath As String, ByVal PassWord As String, ByVal bUseICM As Boolean) As GdPictureStatus
        resetStatus()
        If Not CheckLicenseImageViewer() Then m_Stat = GdPictureStatus.Aborted : Return m_Stat
        Return DisplayFromFile_Internal(FilePath, PassWord, bUseICM)
    End Function
    ''' <summary>
    ''' Called by the public overloads once the license has been checked.
    ''' </summary>
    Friend Function DisplayFromFile_Internal(ByVal FilePath As String, ByVal PassWord As String, ByVal bUseICM As Boolean) As GdPictureStatus
        If m_DocumentType = DocumentType.DocumentTypePDF Then PDFCloseNativePDF()
        Call ReinitViewer(False, False, False, False, False, False, False)

        ' A blank or whitespace-only path opens a file dialog and uses the file the user picks.
        If Len(Trim(FilePath)) = 0 Then FilePath = SelectOneFileOpenDialog(Me, "")
        FilePath = GetFullPath(FilePath)
        ' The resolved path is recorded in m_LastPath even when the file turns out not to exist.
        m_LastPath = FilePath
        If File.Exists(FilePath) Then
            Dim currentFormat As DocumentFormat

                modgdimgplug.EnableGdImgPlug(True)
                ' The loader is chosen from the format detected in the file's content: EMF and WMF
                ' go to the metafile loader, PDF to the PDF loader, and everything else to the
                ' image loader.
                currentFormat = GdPictureBitmapManager.GetDocumentFormatFromFile(FilePath)
                Select Case currentFormat
                    Case DocumentFormat.DocumentFormatEMF, DocumentFormat.DocumentFormatWMF
                        DisplayFromMetaFile(FilePath)
                    Case DocumentFormat.DocumentFormatPDF
                        DisplayFromPdfFile(FilePath, PassWord, False)
                    Case Else
                        DisplayFromImageFile(FilePath, bUseICM, currentFormat)
                End Select
                ' If a non-PDF load fails, the file is tried again as a metafile and then as a PDF
                ' in silent mode, so no message box appears for a guess that was wrong. A failed
                ' PDF is not retried.
                If (m_Stat <> GdPictureStatus.OK) And currentFormat <> DocumentFormat.DocumentFormatPDF Then
                    Dim statImage As GdPictureStatus = m_Stat
                    ' m_Stat is set back to OK before each retry, because the PDF path only
                    ' finishes the display when m_Stat is OK on entry to SubLoadPDF.
                    m_Stat = GdPictureStatus.OK
                    DisplayFromMetaFile(FilePath)
                    If (m_Stat <> GdPictureStatus.OK) Then
                        m_Stat = GdPictureStatus.OK
                        DisplayFromPdfFile(FilePath, PassWord, True)
                    End If
                    ' If every fallback fails, the caller gets the first loader's error rather
                    ' than the last one's.
                    If (m_Stat <> GdPictureStatus.OK) Then m_Stat = statImage
                End If
        Else
            m_Stat = GdPictureStatus.FileNotFound
        End If
        Return m_Stat
    End Function
    Private Sub DisplayFromImageFile(ByVal FilePath As String, ByVal bUseICM As Boolean, ByVal DocFormat As DocumentFormat)
        ' In temporary mode the file is copied to m_TmpImageFilePath and the copy is loaded; if
        ' the copy does not appear, the original path is used.
        If m_ForceTemporaryModeForImage = True Then
            FileCopy(FilePath, m_TmpImageFilePath)
            If File.Exists(m_TmpImageFilePath) Then
                m_IsTmpImageFilePath = True
                FilePath = m_TmpImageFilePath
            End If
        End If
            m_Stat = GdPictureBitmapManager.LoadFromFile(m_NativeImage, FilePath, bUseICM, False, True, True, False, DocFormat, False, False)
        If m_Stat = GdPictureStatus.OK Then
            m_DocumentType = DocumentType.DocumentTypeBitmap
            BeforePageChanged(1)
            LoadImageProperties(0, True)
            RefreshControl(0)
            AfterPageChanged(1)
        Else
            ' On failure the temporary copy is deleted so it does not outlive a load that did not
            ' succeed.
            If m_IsTmpImageFilePath Then Call DeleteTmpImageFilePath()
        End If
    End Sub
    ''' <summary>
    ''' Follows the same temporary-copy and cleanup rules as DisplayFromImageFile, but marks the
    ''' document as a metafile.
    ''' </summary>
    Private Sub DisplayFromMetaFile(ByVal FilePath As String)
        If m_ForceTemporaryModeForImage = True Then
            FileCopy(FilePath, m_TmpImageFilePath)
            If File.Exists(m_TmpImageFilePath) Then
                m_IsTmpImageFilePath = True
                FilePath = m_TmpImageFilePath
            End If
        End If
            m_Stat = GdPictureBitmapManager.LoadFromMetaFileGdip(m_NativeImage, FilePath, 0, True)
        If m_Stat = GdPictureStatus.OK Then
            m_DocumentType = DocumentType.DocumentTypeMetaFile
            BeforePageChanged(1)
            Call LoadImageProperties(0, False)
            RefreshControl(0)
            AfterPageChanged(1)
        Else
            If m_IsTmpImageFilePath Then Call DeleteTmpImageFilePath()
        End If
    End Sub
    Private Sub DisplayFromPdfFile(ByVal sFilePath As String, ByVal sPassword As String, ByVal ForceSilentMode As Boolean)
        ' A PDF is opened when the PDF license is valid or the viewer is not a commercial build;
        ' otherwise the result is InvalidLicense.
        If CheckLicensePdfViewer() Or Not IsCommercialViewer() Then
            sPassword = Trim(sPassword)
            ' In temporary PDF mode the copy is used with no check that it exists; if the copy is
            ' missing, the load below reports the failure.
            If m_ForceTemporaryModeForPDF Then
                FileCopy(sFilePath, m_TmpPDfFilePath)
                sFilePath = m_TmpPDfFilePath
            End If
            m_NativePdf = New GdPicturePDF()
            ' A new GdPicturePDF is created for each load and stored in m_NativePdf before it is
            ' opened.
            If m_NativePdf.LoadFromFile_internal(Trim(sFilePath), False) = GdPictureStatus.OK Then
                SubLoadPDF(sPassword, ForceSilentMode)
            Else
                m_Stat = GdPictureStatus.PdfCanNotOpenFile
                ' The message box is suppressed when either the viewer is in silent mode or the
                ' caller forces silence, as the fallback in DisplayFromFile_Internal does.
                If Not m_SilentMode And Not ForceSilentMode Then MsgBox("This PDF seems to be corrupted.", MsgBoxStyle.Critical)
            End If
        Else
            m_Stat = GdPictureStatus.InvalidLicense
        End If
    End Sub
    ''' <summary>
    ''' Same as DisplayFromPdfFile but reads from a stream, with no temporary copy.
    ''' </summary>
    Private Sub DisplayFromPdfStream(ByVal PdfStream As Stream, ByVal sPassword As String, ByVal ForceSilentMode As Boolean)
        If CheckLicensePdfViewer() Or Not IsCommercialViewer() Then
            sPassword = Trim(sPassword)
            m_NativePdf = New GdPicturePDF()
            If m_NativePdf.LoadFromStream_Internal(PdfStream) = GdPictureStatus.OK Then
                SubLoadPDF(sPassword, ForceSilentMode)
            Else
                m_Stat = GdPictureStatus.PdfCanNotOpenFile
                If Not m_SilentMode And Not ForceSilentMode Then MsgBox("This PDF seems to be corrupted.", MsgBoxStyle.Critical)
            End If
        Else
            m_Stat = GdPictureStatus.InvalidLicense
        End If
    End Sub
    Private Sub SubLoadPDF(ByVal sPassword As String, ByVal ForceSilentMode As Boolean)
        ' For an encrypted PDF, the given password is tried first. If it fails and was not blank,
        ' an empty password is tried next. Only then is the user asked, through an input box in
        ' interactive sessions when that option is on, and otherwise through the
        ' PdfPasswordRequest event.
        If m_NativePdf.IsEncrypted Then
            Dim isSuccess As Boolean = m_NativePdf.SetPassword(sPassword)
            If Not (isSuccess) AndAlso Trim(sPassword) <> "" Then
                isSuccess = m_NativePdf.SetPassword("")
            End If
            If Not isSuccess Then
                If m_PDFShowDialogForPassword AndAlso Environment.UserInteractive Then
                    sPassword = InputBox("Password: ", "PDF password", "")
                Else
                    RaiseEvent PdfPasswordRequest(sPassword)
                End If

                If m_NativePdf.SetPassword((sPassword)) Then
                    isSuccess = True
                End If
            End If

            ' The failure is classified by the last password tried. For example, a blank dialog
            ' entry gives PdfPasswordNeeded, while any non-empty wrong entry gives PdfBadPassword.
            ' Either way the native PDF is closed first.
            If Not isSuccess Then
                PDFCloseNativePDF()
                If Len(sPassword) > 0 Then
                    m_Stat = GdPictureStatus.PdfBadPassword
                    If Not m_SilentMode And Not ForceSilentMode Then MsgBox("The password supplied is incorrect.", MsgBoxStyle.Critical)
                Else
                    m_Stat = GdPictureStatus.PdfPasswordNeeded
                    If Not m_SilentMode And Not ForceSilentMode Then MsgBox("A password was required.", MsgBoxStyle.Critical)
                End If
            End If
        End If

        ' The page setup runs only while m_Stat is still OK. Unencrypted PDFs skip straight here,
        ' so the status the caller arrived with decides the outcome.
        If m_Stat = GdPictureStatus.OK Then
            m_DocumentType = DocumentType.DocumentTypePDF
            ' A PDF that opens but has no pages is treated as PdfGenericError.
            If PageCount > 0 Then
                m_NativePdf.EnableCompression(True)
                BeforePageChanged(1)
                LoadImageProperties(0, False)
                RefreshControl(0)
                AfterPageChanged(1)
            Else
                m_Stat = GdPictureStatus.PdfGenericError
            End If
        End If
    End Sub
    Public Function DisplayFromFileICM(ByVal FilePath As String) As GdPictureStatus
        Return DisplayFromFileICM(FilePath, "")
    End Function
    Public Function DisplayFromFileICM(ByVal FilePath As String, ByVal PassWord As String) As GdPictureStatus
        Return DisplayFromFile(FilePath, PassWord, True)
    End Function
    ''' <summary>
    ''' Unlike most loaders here, a failed license check returns InvalidLicense rather than Aborted.
    ''' </summary>
    Public Function DisplayFromGdPictureImage(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        If Not CheckLicenseImageViewer() Then m_Stat = GdPictureStatus.InvalidLicense : Return m_Stat
        Return DisplayFromGdPictureImage_Internal(ImageID)
    End Function
    Friend Function DisplayFromGdPictureImage_Internal(ByVal ImageID As Integer) As GdPictureStatus
        ' Showing the image that is already on screen does not close the PDF or reset the viewer;
        ' it only redraws.
        If m_DocumentType = DocumentType.DocumentTypePDF Then
            If ImageID <> m_NativeImage Then PDFCloseNativePDF()
        End If
        If ImageID <> m_NativeImage Then
            Call ReinitViewer(False, False, False, False, False, False, False)
                If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
                    m_DocumentType = DocumentType.DocumentTypeBitmap
                    m_NativeImage = ImageID
                    ' m_ExternalImage records that the image was supplied by the caller rather
                    ' than created by the viewer.
                    m_ExternalImage = True
                Else
                    m_Stat = GdPictureStatus.InvalidParameter
                End If
                If m_Stat = GdPictureStatus.OK Then
                    BeforePageChanged(1)
                    LoadImageProperties(0, True)
                    RefreshControl(0)
                    ' The page handed to AfterPageChanged is the image's current page within a
                    ' multi-page bitmap, not always 1.
                    AfterPageChanged(GdPictureBitmapManager.GetCurrentPageInMultiBitmap(m_NativeImage, 1))
                End If
        Else
            Call Redraw_Internal(False)
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Takes a PDF object the caller has already opened and displays it through the same password
    ''' and page logic used for files. No password is offered, so an encrypted document goes
    ''' straight to the dialog or the event.
    ''' </summary>
    Public Function DisplayFromGdPicturePDF(ByVal PDF As GdPicturePDF) As GdPictureStatus
        If Not CheckLicensePdfViewer() Then m_Stat = GdPictureStatus.Aborted : Return m_Stat
        If m_DocumentType = DocumentType.DocumentTypePDF Then PDFCloseNativePDF()
        ReinitViewer(False, False, False, False, False, False, False)
        m_NativePdf = PDF
        If Not m_NativePdf Is Nothing Then
            SubLoadPDF("", m_SilentMode)
            ' The PDF is marked as external even when SubLoadPDF has failed and closed it.
            m_ExternalPDF = True
        Else
            m_Stat = GdPictureStatus.PdfCanNotOpenFile
            If Not m_SilentMode Then MsgBox("Invalid PDF handle.", MsgBoxStyle.Critical)
        End If
        Return m_Stat
    End Function
    Public Function DisplayFromHBitmap(ByVal Hbitmap As IntPtr) As GdPictureStatus
        If Not CheckLicenseImageViewer() Then m_Stat = GdPictureStatus.Aborted : Return m_Stat
        If m_DocumentType = DocumentType.DocumentTypePDF Then PDFCloseNativePDF()
        Call ReinitViewer(False, False, False, False, False, False, False)
            ' hpal is never assigned, so IntPtr.Zero is passed as the palette handle.
            Dim hpal As IntPtr
            m_Stat = GdPictureBitmapManager.CreateBitmapFromHBITMAP(Hbitmap, hpal, m_NativeImage)
        If m_Stat = GdPictureStatus.OK Then
            m_DocumentType = DocumentType.DocumentTypeBitmap
            BeforePageChanged(1)
            Call LoadImageProperties(0, False)
            RefreshControl(0)
            AfterPageChanged(1)
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Loads the given Bitmap into m_NativeImage and then runs the standard page setup.
    ''' </summary>
    Public Function DisplayFromBitmap(ByVal bm As System.Drawing.Bitmap) As GdPictureStatus
        If Not CheckLicenseImageViewer() Then m_Stat = GdPictureStatus.Aborted : Return m_Stat
        If m_DocumentType = DocumentType.DocumentTypePDF Then PDFCloseNativePDF()
        Call ReinitViewer(False, False, False, False, False, False, False)
            m_Stat = GdPictureBitmapManager.LoadFromBitmap(m_NativeImage, bm, False)
        If m_Stat = GdPictureStatus.OK Then
            m_DocumentType = DocumentType.DocumentTypeBitmap
            BeforePageChanged(1)
            Call LoadImageProperties(0, True)
            RefreshControl(0)
            AfterPageChanged(1)
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Builds a bitmap from the icon handle in m_NativeImage, using the same sequence as the other
    ''' handle loaders.
    ''' </summary>
    Public Function DisplayFromHICON(ByVal HICON As IntPtr) As GdPictureStatus
        If CheckLicenseImageViewer() <> True Then m_Stat = GdPictureStatus.Aborted : Return m_Stat
        If m_DocumentType = DocumentType.DocumentTypePDF Then PDFCloseNativePDF()
        Call ReinitViewer(False, False, False, False, False, False, False)

            m_Stat = GdPictureBitmapManager.CreateBitmapFromHICON(HICON, m_NativeImage)
        If m_Stat = GdPictureStatus.OK Then
            m_DocumentType = DocumentType.DocumentTypeBitmap
            BeforePageChanged(1)
            Call LoadImageProperties(0, False)
            RefreshControl(0)
            AfterPageChanged(1)
        End If
        Return m_Stat
    End Function
    ''' <summary>
    ''' Reads the clipboard image into m_NativeImage; if there is no usable image, the status from
    ''' LoadFromClipboard is returned.
    ''' </summary>
    Public Function DisplayFromClipboard() As GdPictureStatus
        If CheckLicenseImageViewer() <> True Then m_Stat = GdPictureStatus.Aborted : Return m_Stat
        If m_DocumentType = DocumentType.DocumentTypePDF Then PDFCloseNativePDF()
        Call ReinitViewer(False, False, False, False, False, False, False)
            m_Stat = GdPictureBitmapManager.LoadFromClipboard(m_NativeImage)
        If m_Stat = GdPictureStatus.OK Then
            m_DocumentType = DocumentType.DocumentTypeBitmap
            BeforePageChanged(1)
            LoadImageProperties(0, True)
            RefreshControl(0)
            AfterPageChanged(1)
        End If
        Return m_Stat
    End Function
    Public Function DisplayFromDIB(ByVal Dib As IntPtr) As GdPictureStatus
        If Not CheckLicenseImageViewer() Then m_Stat = GdPictureStatus.Aborted : Return m_Stat
        If m_DocumentType = DocumentType.DocumentTypePDF Then PDFCloseNativePDF()
        Call ReinitViewer(False, False, False, False, False, False, False)
            m_Stat = GdPictureBitmapManager.LoadFromGdiDib(m_NativeImage, Dib, False, False)
        If m_Stat = GdPictureStatus.OK Then
            m_DocumentType = DocumentType.DocumentTypeBitmap
            BeforePageChanged(1)
            Call LoadImageProperties(0, False)
            RefreshControl(0)
            AfterPageChanged(1)
        End If
        Return m_Stat
    End Function

    Public Function ZoomIN() As GdPictureStatus
        ' Zoom is scaled by the ratio m_ZoomStep / DEFAULT_ZOOM_MAX. If that ratio were 0.25, a
        ' zoom of 2 would become 2.5 going in and 1.5 going out. Because each step is relative to
        ' the current zoom, zooming in and then out does not return to the start: 2 goes to 2.5
        ' and then to 1.875.
        ChangeZoom(m_Zoom + m_Zoom * (m_ZoomStep / DEFAULT_ZOOM_MAX))
        Return m_Stat
    End Function
    Public Function ZoomOUT() As GdPictureStatus
        ChangeZoom(m_Zoom - m_Zoom * (m_ZoomStep / DEFAULT_ZOOM_MAX))
        Return m_Stat
    End Function
    ''' <summary>
    ''' Does nothing while zoom is locked or no document is loaded, and always switches the mode to
    ''' custom.
    ''' </summary>
    Private Sub ChangeZoom(ByVal sNewZoom As Double)
        If m_LockControlZoom Then Return
        If m_DocumentType <> DocumentType.DocumentTypeUnknown Then
            ' The mouse position in document coordinates is read before the zoom changes, so it
            ' still refers to the point under the cursor.
            Dim ptX As Integer = GetMouseLeftInDocument()
            Dim ptY As Integer = GetMouseTopInDocument()
            UpdateZoom(sNewZoom)
            m_ZoomMode = ViewerZoomMode.ZoomModeCustom
            ' To keep the zoom centred on the mouse, drawing is locked and ZoomArea is run on a
            ' 2×2 box around the saved point to bring it into view. UpdateZoom is then applied
            ' again so the requested factor is the final one. If the pointer reads (0,0), this
            ' step is skipped.
            If (m_ZoomCenterAtMousePosition) And (ptY <> 0 Or ptX <> 0) Then
                Dim oldLockViewer As Boolean = m_LockViewer
                m_LockViewer = True
                ZoomArea(ptX - 1, ptY - 1, 2, 2)
                UpdateZoom(sNewZoom)
                m_LockViewer = oldLockViewer
                RefreshControl(0)
            Else
                RefreshControl(0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Collapses the selection rectangle to zero size, saves that state, and resets the click
    ''' origin and the inside/outside flags so the next drag starts fresh.
    ''' </summary>
    Public Sub ClearRect()
        If m_Rectangle Is Nothing Then Return
        m_Rectangle.SetBounds(0, 0, 0, 0)
        SaveRectState(True, False)
        m_PtXClick = 0
        m_PtYClick = 0
        m_OutsideRectX = True
        m_OutsideRectY = True
        m_KeepRect = False
    End Sub
    ''' <summary>
    ''' Hides the magnifier, repainting only when the viewer is not locked, and shows the cursor
    ''' again if the magnifier hid it.
    ''' </summary>
    Private Sub ClearMagnifier()
        If m_Magnifier.Width > 0 Or m_Magnifier.Height > 0 Then
            m_Magnifier.SetBounds(0, 0, 0, 0)
            If m_LockViewer = False Then Me.Invalidate()
        End If
        If m_CursorHidden Then
            System.Windows.Forms.Cursor.Show()
            m_CursorHidden = False
        End If
    End Sub

    Public Function SetZoom100() As GdPictureStatus
        ' The ZoomMode setter runs only when the mode actually changes. Each of these methods
        ' returns m_Stat as it stands after that.
        If ZoomMode <> ViewerZoomMode.ZoomMode100 Then ZoomMode = ViewerZoomMode.ZoomMode100
        Return m_Stat
    End Function
    Public Function SetZoomFitViewer() As GdPictureStatus
        If ZoomMode <> ViewerZoomMode.ZoomModeFitToViewer Then ZoomMode = ViewerZoomMode.ZoomModeFitToViewer
        Return m_Stat
    End Function
    Public Function SetZoomWidthViewer() As GdPictureStatus
        If ZoomMode <> ViewerZoomMode.ZoomModeWidthViewer Then ZoomMode = ViewerZoomMode.ZoomModeWidthViewer
        Return m_Stat
    End Function
    Public Function SetZoomHeightViewer() As GdPictureStatus
        If ZoomMode <> ViewerZoomMode.ZoomModeHeightViewer Then ZoomMode = ViewerZoomMode.ZoomModeHeightViewer
        Return m_Stat
    End Function
    Public Function SetZoomViewer() As GdPictureStatus
        If ZoomMode <> ViewerZoomMode.ZoomModeToViewer Then ZoomMode = ViewerZoomMode.ZoomModeToViewer
        Return m_Stat
    End Function
    ''' <summary>
    ''' Registers the key through a new LicenseManager and returns whether registration succeeded.
    ''' </summary>
    Public Function SetLicenseNumber(ByVal Key As String) As Boolean
        Dim mgr As New LicenseManager
        Return mgr.RegisterKEY(Key)
    End Function
    Public Function Redraw() As GdPictureStatus
        Call Redraw_Internal(True)
        Return m_Stat
    End Function
    Friend Sub Redraw_Internal(ByVal FromUser As Boolean)
        ' Nothing is redrawn when m_NativeImage is 0.
        If m_NativeImage = 0 Then Return
        BeforePageChanged(CurrentPage)
        ' Dropping the cloned image makes the redraw start again from the native image, so any
        ' rotation held only by the clone is lost.
        Call CloseClonedNativeImage()
        Call LoadImageProperties(0, False)
        If m_DocumentType = DocumentType.DocumentTypePDF Then
            ' A PDF page is re-rendered only on a user-requested redraw with a non-zero current
            ' page; the internal redraw used by DisplayFromGdPictureImage_Internal only refreshes.
            If FromUser AndAlso CurrentPage <> 0 Then
                Call DisplayPage(CurrentPage, True, True)
            Else
                RefreshControl(0)
            End If
        Else
            RefreshControl(0)
        End If
        AfterPageChanged(CurrentPage)
    End Sub

    Public Function Rotate(ByVal Rotation As RotateFlipType) As GdPictureStatus
        Return Rotate_Internal(Rotation, False)
    End Function
    ''' <summary>
    ''' lock_events suppresses both the BeforeRotation and Rotation events.
    ''' </summary>
    Friend Function Rotate_Internal(ByVal Rotation As RotateFlipType, ByVal lock_events As Boolean) As GdPictureStatus
        If Rotation = RotateFlipType.RotateNoneFlipNone Then Return m_Stat
        If m_DocumentType = DocumentType.DocumentTypePDF Then
            ' PDFs accept only the three pure quarter turns, with no flip; metafiles cannot be
            ' rotated at all. Both cases return NotImplemented before any state changes.
            If Rotation <> RotateFlipType.Rotate90FlipNone And Rotation <> RotateFlipType.Rotate180FlipNone And Rotation <> RotateFlipType.Rotate270FlipNone Then
                m_Stat = GdPictureStatus.NotImplemented
                Return m_Stat
            End If
        ElseIf m_DocumentType = DocumentType.DocumentTypeMetaFile Then
            m_Stat = GdPictureStatus.NotImplemented
            Return m_Stat
        End If
        Dim blnProcess As Boolean = False
        ' With no native image, InvalidParameter is returned directly and m_Stat keeps its earlier
        ' value.
        If m_NativeImage = 0 Then Return GdPictureStatus.InvalidParameter
        Dim bMakeCloneImage As Boolean = False
        Dim bQuarter As Boolean
        Dim bBitmap As Boolean = False
        Dim tmpRot As Boolean
        bQuarter = False
        ' The page rotation is accumulated before any pixels are touched.
        m_PageRotation = AddPageRotation(Rotation)
        m_Stat = GdPictureStatus.OK
        Select Case m_DocumentType
            Case DocumentType.DocumentTypeBitmap
                tmpRot = Globals.GdPictureBitmapManager.IsMultiBitmap(m_NativeImage)
                ' For a multi-page bitmap only a clone is rotated, and the clone is created on
                ' first use so the source pages stay unrotated. A single bitmap rotates the native
                ' image, and also the clone if one exists, so the two stay aligned.
                If tmpRot Then
                    If m_ClonedNativeImage = 0 Then bMakeCloneImage = True
                    bQuarter = True
                Else
                    bBitmap = True
                    If m_ClonedNativeImage <> 0 Then bQuarter = True
                End If
                If Not lock_events Then RaiseEvent BeforeRotation(Rotation)
                blnProcess = True
                If bMakeCloneImage Then
                    m_Stat = CloneNativeImage()
                End If
                If m_Stat = GdPictureStatus.OK Then
                    If bQuarter Then m_Stat = Globals.GdPictureBitmapManager.Rotate(m_ClonedNativeImage, Rotation, False)
                    If m_Stat = GdPictureStatus.OK Then
                        If bBitmap Then m_Stat = Globals.GdPictureBitmapManager.Rotate(m_NativeImage, Rotation, False)
                    End If
                End If
                ' Properties and display come from the clone whenever one exists, otherwise from
                ' the native image.
                LoadImageProperties(CInt(IIf(m_ClonedNativeImage = 0, m_NativeImage, m_ClonedNativeImage)), False)
                RefreshControl(CInt(IIf(m_ClonedNativeImage = 0, m_NativeImage, m_ClonedNativeImage)))
            Case DocumentType.DocumentTypePDF
                blnProcess = True
                If Not lock_events Then RaiseEvent BeforeRotation(Rotation)
                ' A PDF is re-rendered at its current page, after m_PageRotation has been updated
                ' above.
                Call DisplayPage(CurrentPage, True, True)
        End Select
        ' The Rotation event fires only after a successful rotation, while BeforeRotation fires
        ' before the work whatever its result.
        If blnProcess AndAlso m_Stat = GdPictureStatus.OK AndAlso Not lock_events Then
            RaiseEvent Rotation(Rotation)
        End If
        Return m_Stat
    End Function

End Class
