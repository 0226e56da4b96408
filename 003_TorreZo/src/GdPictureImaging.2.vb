' Exposes the class's public entry points that create, clone, release and restructure images
' identified by integer IDs, and that manage matching templates held in m_ADR. Most methods first
' check the image-processing license; on failure they set m_Stat to InvalidLicense and return it,
' or return 0 when the method yields an ID. Otherwise they pass the request to loaders or modMain
' helpers and store the helper's status in m_Stat, so a caller that gets an ID back reads the
' outcome from that shared field. Creators start their result at 0 and let the helper fill it by
' reference, so 0 means no image was made. Loaders pass the m_OpenTiffMPAsReadOnly and
' m_OpenGifMPAsReadOnly flags; TiffOpenMultiPageForWrite sets the TIFF flag and must run before
' the load it should affect. TIFF page selection and append positions are 1-based at this surface.
Partial Public Class GdPictureImaging




    ''' <summary>
    ''' Appending is an insert at frame count + 1, so a GIF with 3 frames gets the new frame at
    ''' position 4. The license is checked here and again inside the insert. The editable-GIF check
    ''' happens only in the insert, so a non-editable image still yields UnsupportedImageFormat.
    ''' </summary>
    Public Function GifAppendFrameFromGdPictureImage(ByVal ImageID As Integer, ByVal ImageToAddID As Integer) As GdPictureStatus
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return m_Stat
        Return GifInsertFrameFromGdPictureImage(ImageID, GifGetFrameCount(ImageID) + 1, ImageToAddID)
    End Function

    ''' <summary>
    ''' Only a GIF open as an editable multi-bitmap accepts the insert. Any other image is left
    ''' untouched and the method returns UnsupportedImageFormat. Position and FilePath reach modMain
    ''' unchanged.
    ''' </summary>
    Public Function GifInsertFrameFromFile(ByVal ImageID As Integer, ByVal Position As Integer, ByVal FilePath As String) As GdPictureStatus
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return m_Stat
        If GifIsEditableMultiBitmapGif(ImageID) = True Then
            m_Stat = modMain.GifInsertFrameFromFile(ImageID, Position, FilePath, False)
        Else
            m_Stat = GdPictureStatus.UnsupportedImageFormat
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Uses the same gate as the file variant, but the frame comes from an image that is already
    ''' loaded. That image's ID is handed to GifInsertFrameFromImage.
    ''' </summary>
    Public Function GifInsertFrameFromGdPictureImage(ByVal ImageID As Integer, ByVal Position As Integer, ByVal ImageToAddID As Integer) As GdPictureStatus
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return m_Stat
        If GifIsEditableMultiBitmapGif(ImageID) = True Then
            m_Stat = GifInsertFrameFromImage(ImageID, Position, ImageToAddID)
        Else
            m_Stat = GdPictureStatus.UnsupportedImageFormat
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Frame1 and Frame2 are passed through without conversion, unlike TiffSelectPage, which
    ''' subtracts 1. Their base is whatever modMain.GifSwapFrames expects.
    ''' </summary>
    Public Function GifSwapFrames(ByVal ImageID As Integer, ByVal Frame1 As Integer, ByVal Frame2 As Integer) As GdPictureStatus
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return m_Stat
        If GifIsEditableMultiBitmapGif(ImageID) = True Then
            m_Stat = modMain.GifSwapFrames(ImageID, Frame1, Frame2)
        Else
            m_Stat = GdPictureStatus.UnsupportedImageFormat
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' ID 0 is rejected with InvalidParameter before DisposeImage runs, since 0 is what the
    ''' creators return on failure. No license check is made, so an image can be released whatever
    ''' the license state.
    ''' </summary>
    Public Function ReleaseGdPictureImage(ByVal ImageID As Integer) As GdPictureStatus
        If ImageID <> 0 Then
            m_Stat = DisposeImage(ImageID)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' The source's properties are read before cloning and applied to the new image only when
    ''' CloneImage returns OK. NewImageID starts as Nothing, which is 0 for Integer, so a failed
    ''' clone returns 0 and skips the property copy.
    ''' </summary>
    Public Function CreateClonedGdPictureImage(ByVal ImageID As Integer) As Integer
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return 0
        Dim NewImageID As Integer = Nothing
        GetImageProperties(ImageID)
        m_Stat = modMain.CloneImage(NewImageID, ImageID)
        If m_Stat = GdPictureStatus.OK Then SetImageProperties(NewImageID, False)
        Return NewImageID
    End Function

    ''' <summary>
    ''' The helper writes the new ID by reference straight into this function's return variable, so
    ''' the ID returned is whatever it stored, and its status goes to m_Stat.
    ''' </summary>
    Public Function CreateClonedGdPictureImageI(ByVal ImageID As Integer) As Integer
        m_Stat = modMain.CreateClonedGdPictureImageI(ImageID, CreateClonedGdPictureImageI, False)
    End Function

    ''' <summary>
    ''' CloneToXBpp fills the return value by reference with a copy converted to 32 bpp ARGB. This
    ''' method does not assign m_Stat from that call.
    ''' </summary>
    Public Function CreateClonedGdPictureImage32BppARGB(ByVal ImageID As Integer) As Integer
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return 0
        CloneToXBpp(ImageID, CreateClonedGdPictureImage32BppARGB, Drawing.Imaging.PixelFormat.Format32bppArgb)
    End Function

    ''' <summary>
    ''' Works like the ARGB variant, but the copy uses Format32bppPArgb, where each color channel is
    ''' stored already multiplied by alpha.
    ''' </summary>
    Public Function CreateClonedGdPictureImage32BppPARGB(ByVal ImageID As Integer) As Integer
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return 0
        CloneToXBpp(ImageID, CreateClonedGdPictureImage32BppPARGB, Drawing.Imaging.PixelFormat.Format32bppPArgb)
    End Function

    ''' <summary>
    ''' The area is cloned in the source's own pixel format, which is read first. If that read
    ''' fails, the result stays 0 and m_Stat holds the read error. For example, Left 10, Top 20,
    ''' Width 100, Height 50 copies the 100x50 block whose top-left corner is (10,20). ID 0 gives
    ''' GenericError, not InvalidParameter.
    ''' </summary>
    Public Function CreateClonedGdPictureImageArea(ByVal ImageID As Integer, ByVal SrcLeft As Integer, ByVal SrcTop As Integer, ByVal Width As Integer, ByVal Height As Integer) As Integer
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return 0
        If ImageID <> 0 Then
            Dim pf As Drawing.Imaging.PixelFormat = Nothing
            CreateClonedGdPictureImageArea = 0
            m_Stat = GetImagePixelFormat(ImageID, pf)
            If m_Stat = GdPictureStatus.OK Then
                m_Stat = CloneBitmapAreaI(SrcLeft, SrcTop, Width, Height, pf, ImageID, CreateClonedGdPictureImageArea)
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
    End Function

    ''' <summary>
    ''' The third argument, False, is the ICM flag; CreateGdPictureImageFromByteArrayICM sets it to
    ''' True. Both variants pass the current TIFF and GIF multipage read-only flags.
    ''' </summary>
    Public Function CreateGdPictureImageFromByteArray(ByRef arBytes As Byte()) As Integer
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return 0
        CreateGdPictureImageFromByteArray = 0
        m_Stat = LoadFromByteArray(CreateGdPictureImageFromByteArray, arBytes, False, m_OpenTiffMPAsReadOnly, m_OpenGifMPAsReadOnly)
    End Function

    ''' <summary>
    ''' Differs from CreateGdPictureImageFromByteArray only in passing True as the ICM flag.
    ''' </summary>
    Public Function CreateGdPictureImageFromByteArrayICM(ByRef arBytes As Byte()) As Integer
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return 0
        CreateGdPictureImageFromByteArrayICM = 0
        m_Stat = LoadFromByteArray(CreateGdPictureImageFromByteArrayICM, arBytes, True, m_OpenTiffMPAsReadOnly, m_OpenGifMPAsReadOnly)
    End Function

    Public Function CreateGdPictureImageFromClipboard() As Integer
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return 0
        CreateGdPictureImageFromClipboard = 0
        ' The ID stays 0 unless LoadFromClipboard fills it; its status is kept in m_Stat.
        m_Stat = LoadFromClipboard(CreateGdPictureImageFromClipboard)
    End Function

    Public Function CreateGdPictureImageFromDIB(ByVal Dib As IntPtr) As Integer
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return 0
        CreateGdPictureImageFromDIB = 0
        ' The DIB arrives as a raw pointer, and both boolean options passed to LoadFromGdiDib are
        ' False.
        m_Stat = modMain.LoadFromGdiDib(CreateGdPictureImageFromDIB, Dib, False, False)
    End Function

    Public Function CreateGdPictureImageFromGdiplusImage(ByVal GdiplusImage As IntPtr) As Integer
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return 0
        CreateGdPictureImageFromGdiplusImage = 0
        m_Stat = modMain.LoadFromGdiPlusImage(CreateGdPictureImageFromGdiplusImage, GdiplusImage, True)
    End Function

    Public Function CreateGdPictureImageFromFile(ByVal FilePath As String) As Integer
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return 0
        CreateGdPictureImageFromFile = 0
        ' Loads without ICM (third argument False). CreateGdPictureImageFromFileICM differs only
        ' in that flag, and both honour the multipage read-only flags.
        m_Stat = LoadFromFile(CreateGdPictureImageFromFile, FilePath, False, False, m_OpenTiffMPAsReadOnly, Nothing, False, m_OpenGifMPAsReadOnly)
    End Function

    Public Function CreateGdPictureImageFromMetaFile(ByVal FilePath As String) As Integer
        ' ScaleBy defaults to 1.0 (a Single literal), so the metafile is loaded at its own scale.
        Return CreateGdPictureImageFromMetaFile(FilePath, 1.0!)
    End Function

    Public Function CreateGdPictureImageFromMetaFile(ByVal FilePath As String, ByVal ScaleBy As Single) As Integer
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return 0
        CreateGdPictureImageFromMetaFile = 0
        ' ScaleBy goes to LoadFromMetaFile unchanged; for example, 2 asks for twice the native
        ' scale.
        m_Stat = LoadFromMetaFile(CreateGdPictureImageFromMetaFile, FilePath, ScaleBy, True)
    End Function

    Public Function CreateGdPictureImageFromFileICM(ByVal FilePath As String) As Integer
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return 0
        CreateGdPictureImageFromFileICM = 0
        m_Stat = LoadFromFile(CreateGdPictureImageFromFileICM, FilePath, True, False, m_OpenTiffMPAsReadOnly, Nothing, False, m_OpenGifMPAsReadOnly)
    End Function

    Public Function CreateGdPictureImageFromHBitmap(ByVal hBitmap As IntPtr) As Integer
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return 0
        CreateGdPictureImageFromHBitmap = 0
        ' A null palette handle is passed along with the GDI bitmap.
        Dim hPalette As IntPtr = Nothing
        m_Stat = CreateBitmapFromHBITMAP(hBitmap, hPalette, CreateGdPictureImageFromHBitmap)
    End Function

    Public Function CreateGdPictureImageFromBitmap(ByVal Bm As Drawing.Bitmap) As Integer
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return 0
        CreateGdPictureImageFromBitmap = 0
        m_Stat = LoadFromBitmap(CreateGdPictureImageFromBitmap, Bm)
    End Function

    Public Function CreateGdPictureImageFromHICON(ByVal hicon As IntPtr) As Integer
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return 0
        CreateGdPictureImageFromHICON = 0
        m_Stat = CreateBitmapFromHICON(hicon, CreateGdPictureImageFromHICON)
    End Function

    ''' <summary>
    ''' Captures the whole window, frame included, by copying its window DC into a compatible bitmap
    ''' and converting that bitmap to an image. The size comes from GetWindowRect: a rect from
    ''' (100,50) to (740,530) gives a 640x480 capture. The temporary GDI objects are released in
    ''' reverse order of creation.
    ''' </summary>
    Public Function CreateGdPictureImageFromHwnd(ByVal HANDLE As IntPtr) As Integer
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return 0

        Dim iHeight As Integer

        Dim lTemp As IntPtr
        Dim lBitmap As IntPtr
        Dim lhdcCompatible As IntPtr
        Dim lngDefaultBitmap As IntPtr
        Dim WindowRECT As modTypes.RECT

        CreateGdPictureImageFromHwnd = 0
        lTemp = GetWindowDC(HANDLE)
        GetWindowRect(HANDLE, WindowRECT)
        Dim iWidth As Integer = WindowRECT.RightRect - WindowRECT.LeftRect
        iHeight = WindowRECT.Bottom - WindowRECT.Top

        ' A memory DC compatible with the window DC hosts the new bitmap so that BitBlt can draw
        ' into it.
        lhdcCompatible = CreateCompatibleDC(lTemp)
        lBitmap = CreateCompatibleBitmap(lTemp, iWidth, iHeight)

        ' The DC's original bitmap is kept so it can be selected back before DeleteDC. That frees
        ' lBitmap from the memory DC before it is converted and deleted.
        lngDefaultBitmap = SelectObject(lhdcCompatible, lBitmap)
        BitBlt(lhdcCompatible, 0, 0, iWidth, iHeight, lTemp, 0, 0, &HCC0020)
        SelectObject(lhdcCompatible, lngDefaultBitmap)
        DeleteDC(lhdcCompatible)

        ' The window DC came from GetWindowDC, so it goes back through ReleaseDC rather than
        ' DeleteDC.
        ReleaseDC(HANDLE, lTemp)

        Dim hPalette As IntPtr = Nothing
        ' The image is built from lBitmap, and the GDI bitmap is deleted right after, whatever the
        ' conversion status.
        m_Stat = CreateBitmapFromHBITMAP(lBitmap, hPalette, CreateGdPictureImageFromHwnd)

        DeleteObject(lBitmap)
    End Function

    ''' <summary>
    ''' Stride is the byte length of one scan line in Bits. For example, 101 pixels at 24 bpp take
    ''' 303 bytes, which a 4-byte-aligned GDI+ buffer pads to 304.
    ''' </summary>
    Public Function CreateGdPictureImageFromRawBits(ByVal Width As Integer, ByVal Height As Integer, ByVal Stride As Integer, ByVal PixelFormat As Drawing.Imaging.PixelFormat, ByVal Bits As IntPtr) As Integer
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return 0
        CreateGdPictureImageFromRawBits = 0
        m_Stat = CreateBitmapFromScan0(Width, Height, Stride, PixelFormat, Bits, CreateGdPictureImageFromRawBits, False, False)
    End Function

    Public Function CreateGdPictureImageFromStream(ByVal Stream As IO.Stream) As Integer
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return 0
        CreateGdPictureImageFromStream = 0
        ' Loads without ICM. The stream is read by LoadFromStream with the current multipage
        ' read-only flags.
        m_Stat = LoadFromStream(CreateGdPictureImageFromStream, Stream, False, m_OpenTiffMPAsReadOnly, m_OpenGifMPAsReadOnly)
    End Function

    Public Function CreateGdPictureImageFromStreamICM(ByVal Stream As IO.Stream) As Integer
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return 0
        CreateGdPictureImageFromStreamICM = 0
        ' Differs from CreateGdPictureImageFromStream only in passing True as the ICM flag.
        m_Stat = LoadFromStream(CreateGdPictureImageFromStreamICM, Stream, True, m_OpenTiffMPAsReadOnly, m_OpenGifMPAsReadOnly)
    End Function

    Public Function CreateGdPictureImageFromString(ByVal ImageData As String) As Integer
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return 0
        CreateGdPictureImageFromString = 0
        ' ImageData is given as a string to LoadFromString. The ICM variant below changes only the
        ' third argument.
        m_Stat = LoadFromString(CreateGdPictureImageFromString, ImageData, False, m_OpenTiffMPAsReadOnly, m_OpenGifMPAsReadOnly)
    End Function

    Public Function CreateGdPictureImageFromStringICM(ByVal ImageData As String) As Integer
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return 0
        CreateGdPictureImageFromStringICM = 0
        m_Stat = LoadFromString(CreateGdPictureImageFromStringICM, ImageData, True, m_OpenTiffMPAsReadOnly, m_OpenGifMPAsReadOnly)
    End Function

    ''' <summary>
    ''' Downloads the remote file over a fresh connection into a new temporary file, then loads it
    ''' like a local file. Passive mode follows m_FtpPassiveMode. Each failure stage sets its own
    ''' status: InternetOpenError, InternetConnectError or InternetFtpGetFileError.
    ''' </summary>
    Public Function CreateGdPictureImageFromFTP(ByVal Host As String, ByVal Path As String, ByVal Login As String, ByVal Password As String, ByVal FTPPort As Integer) As Integer

        Dim lngFTP As Integer
        ' Each call replaces m_inet with a new connection object, and that object is closed at the
        ' end on every branch.
        m_inet = New cInet

        CreateGdPictureImageFromFTP = 0
        If m_inet.hInternet <> 0 Then
            m_inet.bFtpPassiveMode = m_FtpPassiveMode
            lngFTP = m_inet.FtpOpenSession(Host, CType(FTPPort, modWiniNet.INETPORT), Login, Password)

            If lngFTP <> 0 Then
                Dim bSuccess As Boolean
                Dim m_sFilename As String
                Randomize()
                m_sFilename = GetNewTmpFile()
                ' Backslashes become slashes and up to two leading slashes are dropped. For
                ' example, "\\images\a.tif" becomes "//images/a.tif", then "/images/a.tif", then
                ' "images/a.tif".
                Path = Trim(Replace(Path, "\", "/"))
                If Mid$(Path, 1, 1) = "/" Then
                    Path = Mid$(Path, 2)
                End If
                If Mid$(Path, 1, 1) = "/" Then
                    Path = Mid$(Path, 2)
                End If
                bSuccess = FtpGetFile(lngFTP, Path, m_sFilename, False, 0, 0, 0)
                If bSuccess = True Then
                    ' The temporary copy is loaded with the same options as
                    ' CreateGdPictureImageFromFile.
                    m_Stat = LoadFromFile(CreateGdPictureImageFromFTP, m_sFilename, False, False, m_OpenTiffMPAsReadOnly, Nothing, False, m_OpenGifMPAsReadOnly)
                    If m_Stat = GdPictureStatus.OK Then
                        ' After a successful load, the temporary file is handed to
                        ' ForceRemoveFileSource along with the new image ID instead of being
                        ' deleted here.
                        ForceRemoveFileSource(CreateGdPictureImageFromFTP, m_sFilename)
                    Else
                        Try
                            ' When the load fails, the temporary file is deleted and any error
                            ' from Kill is ignored, so the status reported stays the load status.
                            Kill(m_sFilename)
                        Catch
                        End Try
                    End If
                Else
                    m_Stat = GdPictureStatus.InternetFtpGetFileError
                End If
                ' The FTP session handle is closed only on the branch that opened it.
                InternetCloseHandle(lngFTP)
            Else
                m_Stat = GdPictureStatus.InternetConnectError
            End If
        Else
            m_Stat = GdPictureStatus.InternetOpenError
        End If
        m_inet.CloseCnx()
    End Function

    ''' <summary>
    ''' m_LoadingURL blocks a second HTTP load while one is running; in that case the method returns
    ''' 0 and leaves m_Stat as it was. Only a response whose Content-Length is positive is read, and
    ''' its bytes are then decoded by LoadFromByteArray.
    ''' </summary>
    Public Function CreateGdPictureImageFromHTTP(ByVal Host As String, ByVal Path As String, ByVal HTTPPort As Integer) As Integer
        Dim ArBytes(0) As Byte
        CreateGdPictureImageFromHTTP = 0
        If m_LoadingURL = False Then
            m_inet = New cInet
            If m_inet.hInternet <> 0 Then
                m_inet.BufferSize = m_HttpBufferSize
                m_LoadingURL = True
                If UCase(Mid$(Trim$(Host), 1, 7)) = "HTTP://" Then   ' Elimination d'un éventuel préfixe.
                    Host = Mid$(Trim$(Host), 8)
                End If
                If UCase(Mid$(Trim$(Host), 1, 8)) = "HTTPS://" Then   ' Elimination d'un éventuel préfixe.
                    Host = Mid$(Trim$(Host), 9)
                End If
                ' Backslashes in Path become slashes. Unlike the FTP path, leading slashes are
                ' kept.
                Path = Replace(Path, "\", "/")
                If m_inet.Request("GET", Host, Path, CType(HTTPPort, modWiniNet.INETPORT), modWiniNet.INETSERVICE.INTERNET_SERVICE_HTTP, "*/*") <> 0 Then
                    If m_inet.SendRequest(Nothing, Nothing) <> 0 Then
                        Dim bufLen As Integer
                        ' Asks for the Content-Length header as a number, written into bufLen. A
                        ' missing header ends in InternetHttpQueryError, and a zero length in
                        ' InternetHttpInvalidFileLength.
                        If m_inet.QueryInfo(modWiniNet.HTTPQUERY.HTTP_QUERY_CONTENT_LENGTH Or modWiniNet.HTTPQUERY.HTTP_QUERY_FLAG_NUMBER, Nothing, bufLen) <> 0 Then
                            If bufLen > 0 Then
                                If m_inet.ReadArray(ArBytes, bufLen) Then
                                    m_Stat = LoadFromByteArray(CreateGdPictureImageFromHTTP, ArBytes, False, m_OpenTiffMPAsReadOnly, m_OpenGifMPAsReadOnly)
                                Else
                                    m_Stat = GdPictureStatus.InternetHttpTransferError
                                End If
                            Else
                                m_Stat = GdPictureStatus.InternetHttpInvalidFileLength
                            End If
                        Else
                            m_Stat = GdPictureStatus.InternetHttpQueryError
                        End If
                    Else
                        m_Stat = GdPictureStatus.InternetHttpSendRequestError
                    End If
                Else
                    ' A zero session handle separates a failed connect from a failed request open.
                    If m_inet.hSession = 0 Then m_Stat = GdPictureStatus.InternetConnectError Else m_Stat = GdPictureStatus.InternetHttpOpenRequestError
                End If
            Else
                m_Stat = GdPictureStatus.InternetOpenError
            End If
            ' The busy flag is cleared before the connection closes, on every branch inside the
            ' guard, so the next call can proceed.
            m_LoadingURL = False
            m_inet.CloseCnx()
        End If
        ArBytes = Nothing
    End Function

    ''' <summary>
    ''' Maps a bit depth to a GDI+ pixel format and delegates to the overload below: 16 gives RGB555
    ''' and 64 gives premultiplied ARGB. Any other depth, for example 12, returns 0 without setting
    ''' m_Stat.
    ''' </summary>
    Public Function CreateNewGdPictureImage(ByVal Width As Integer, ByVal Height As Integer, ByVal BitDepth As Short, ByVal BackColor As Drawing.Color) As Integer
        Select Case BitDepth
            Case 1
                Return CreateNewGdPictureImage(Width, Height, Drawing.Imaging.PixelFormat.Format1bppIndexed, BackColor)
            Case 4
                Return CreateNewGdPictureImage(Width, Height, Drawing.Imaging.PixelFormat.Format4bppIndexed, BackColor)
            Case 8
                Return CreateNewGdPictureImage(Width, Height, Drawing.Imaging.PixelFormat.Format8bppIndexed, BackColor)
            Case 16
                Return CreateNewGdPictureImage(Width, Height, Drawing.Imaging.PixelFormat.Format16bppRgb555, BackColor)
            Case 24
                Return CreateNewGdPictureImage(Width, Height, Drawing.Imaging.PixelFormat.Format24bppRgb, BackColor)
            Case 32
                Return CreateNewGdPictureImage(Width, Height, Drawing.Imaging.PixelFormat.Format32bppArgb, BackColor)
            Case 48
                Return CreateNewGdPictureImage(Width, Height, Drawing.Imaging.PixelFormat.Format48bppRgb, BackColor)
            Case 64
                Return CreateNewGdPictureImage(Width, Height, Drawing.Imaging.PixelFormat.Format64bppPArgb, BackColor)
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Creates a blank bitmap through CreateBitmapFromScan0, with stride 0 and a null buffer, and
    ''' then paints it with BackColor. Indexed formats skip the fill, so BackColor has no effect on
    ''' 1, 4 and 8 bpp images created here.
    ''' </summary>
    Public Function CreateNewGdPictureImage(ByVal Width As Integer, ByVal Height As Integer, ByVal PixelFormat As Drawing.Imaging.PixelFormat, ByVal BackColor As Drawing.Color) As Integer
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return 0
        Dim graph As IntPtr = Nothing
        CreateNewGdPictureImage = 0
        Dim dud As IntPtr = Nothing
        m_Stat = CreateBitmapFromScan0(Width, Height, 0, PixelFormat, dud, CreateNewGdPictureImage, False, False)
        If m_Stat = GdPictureStatus.OK Then
            If modMain.IsPixelFormatIndexed(PixelFormat) = False Then
                ' If no graphics context can be obtained, the image is still returned, only
                ' unpainted. The context is deleted right after the clear.
                If GetImageGraphicsContext(CreateNewGdPictureImage, graph, Drawing.Imaging.PixelFormat.Undefined, False) = GdPictureStatus.OK Then
                    GraphicsClear(graph, BackColor.ToArgb)
                    DeleteGraphics(graph)
                End If
            End If
        Else
            CreateNewGdPictureImage = 0
        End If

    End Function

    ''' <summary>
    ''' Loads the file with both multipage read-only arguments True, builds a one-image template
    ''' from it, then disposes the temporary image. A load failure returns 0 and leaves the load
    ''' status in m_Stat.
    ''' </summary>
    Public Function ADRCreateTemplateFromFile(ByVal FilePath As String) As Integer
        Dim lImg As Integer = Nothing
        m_Stat = LoadFromFile(lImg, FilePath, False, False, True, Nothing, False, True)
        If m_Stat = GdPictureStatus.OK Then
            ADRCreateTemplateFromFile = ADRCreateTemplateFromGdPictureImage(lImg)
            DisposeImage(lImg)
        Else
            ADRCreateTemplateFromFile = 0
        End If
    End Function

    Public Function ADRCreateTemplateEmpty() As Integer
        ' The template starts with no images. ADRAddGdPictureImageToTemplate adds them.
        Return m_ADR.NewTemplate
    End Function

    Public Function ADRCreateTemplateFromFileICM(ByVal FilePath As String) As Integer
        Dim lImg As Integer = Nothing
        m_Stat = LoadFromFile(lImg, FilePath, True, False, True, Nothing, False, True)
        If m_Stat = GdPictureStatus.OK Then
            ADRCreateTemplateFromFileICM = ADRCreateTemplateFromGdPictureImage(lImg)
            DisposeImage(lImg)
        Else
            ADRCreateTemplateFromFileICM = 0
        End If
    End Function

    ''' <summary>
    ''' If the add fails, the new template is deleted again so it does not stay registered, and 0 is
    ''' returned; m_Stat keeps the add status.
    ''' </summary>
    Public Function ADRCreateTemplateFromGdPictureImage(ByVal ImageID As Integer) As Integer
        Dim lTemplate As Integer
        lTemplate = m_ADR.NewTemplate()
        m_Stat = m_ADR.AddImageToTemplate(lTemplate, ImageID)
        If m_Stat <> GdPictureStatus.OK Then
            m_ADR.DeleteTemplate(lTemplate)
            lTemplate = 0
        End If
        Return lTemplate
    End Function

    Public Function ADRAddGdPictureImageToTemplate(ByVal TemplateID As Integer, ByVal ImageID As Integer) As GdPictureStatus
        Return m_ADR.AddImageToTemplate(TemplateID, ImageID)
    End Function

    Public Function ADRDeleteTemplate(ByVal TemplateID As Integer) As Boolean
        Return m_ADR.DeleteTemplate(TemplateID)
    End Function

    Public Function ADRSetTemplateTag(ByVal TemplateID As Integer, ByVal TemplateTag As String) As Boolean
        Return m_ADR.SetTemplateTag(TemplateID, TemplateTag)
    End Function

    Public Function ADRLoadTemplateConfig(ByVal FileConfig As String) As Boolean
        Return m_ADR.LoadTemplateConfig(FileConfig)
    End Function

    Public Sub ADRStartNewTemplateConfig()
        m_ADR.NewConfig()
    End Sub

    Public Function ADRSaveTemplateConfig(ByVal FileConfig As String) As Boolean
        Return m_ADR.SaveTemplateConfig(FileConfig)
    End Function

    Public Function ADRGetTemplateTag(ByVal TemplateID As Integer) As String
        Return m_ADR.GetTemplateTag(TemplateID)
    End Function

    Public Function ADRGetTemplateImageCount(ByVal TemplateID As Integer) As Integer
        Return m_ADR.GetTemplateImageCount(TemplateID)
    End Function

    Public Function ADRGetTemplateCount() As Integer
        Return m_ADR.GetTemplateCount
    End Function

    ''' <summary>
    ''' TemplateNo selects a template by position. The ID returned is the value the other ADR
    ''' methods take.
    ''' </summary>
    Public Function ADRGetTemplateID(ByVal TemplateNo As Integer) As Integer
        Return m_ADR.GetTemplateID(TemplateNo)
    End Function

    Public Function ADRGetCloserTemplateForGdPictureImage(ByVal ImageID As Integer) As Integer
        Return m_ADR.FindCloserTemplate(ImageID)
    End Function

    ''' <summary>
    ''' Unlike the template builders, this runs the search even when the load fails, with lImg still
    ''' 0. The image is disposed only when one was actually loaded.
    ''' </summary>
    Public Function ADRGetCloserTemplateForFile(ByVal FilePath As String) As Integer
        Dim lImg As Integer
        m_Stat = LoadFromFile(lImg, FilePath, False, False, True, Nothing, False, True)
        ADRGetCloserTemplateForFile = ADRGetCloserTemplateForGdPictureImage(lImg)
        If lImg <> 0 Then DisposeImage(lImg)
    End Function

    ''' <summary>
    ''' ICM twin of ADRGetCloserTemplateForFile; the load status is kept in m_Stat while the search
    ''' result is returned.
    ''' </summary>
    Public Function ADRGetCloserTemplateForFileICM(ByVal FilePath As String) As Integer
        Dim lImg As Integer
        m_Stat = LoadFromFile(lImg, FilePath, True, False, True, Nothing, False, True)
        ADRGetCloserTemplateForFileICM = ADRGetCloserTemplateForGdPictureImage(lImg)
        If lImg <> 0 Then DisposeImage(lImg)
    End Function

    Public Function ADRGetLastConfidenceFromTemplate(ByVal TemplateID As Integer) As Double
        Return m_ADR.GetlastTemplateConfidence(TemplateID)
    End Function

    Public Function ADRGetLastConfidence() As Double
        Return m_ADR.GetLastConfidence()
    End Function

    Public Function TiffGetPageCount(ByVal ImageID As Integer) As Integer
        TiffGetPageCount = Nothing
        ' The helper writes the count straight into the return value and its status into m_Stat.
        m_Stat = modMain.TiffGetPageCount(ImageID, TiffGetPageCount)
    End Function

    Public Function TiffGetCurrentPage(ByVal ImageID As Integer) As Integer
        ' Converts the 0-based selected page to a 1-based number, so selected index 0 reports page
        ' 1.
        Return TiffGetSelectedPage(ImageID) + 1
    End Function

    ''' <summary>
    ''' Page is 1-based, so Page 3 selects index 2. Any multi-bitmap TIFF is accepted, editable or
    ''' not, unlike the page-editing methods.
    ''' </summary>
    Public Function TiffSelectPage(ByVal ImageID As Integer, ByVal Page As Integer) As GdPictureStatus
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return m_Stat
        If TiffIsMultiBitmapTiff(ImageID) = True Then
            m_Stat = modMain.TiffSelectPage(ImageID, Page - 1)
        Else
            m_Stat = GdPictureStatus.UnsupportedImageFormat
        End If
        Return m_Stat
    End Function

    Public Function TiffIsMultiPage(ByVal ImageID As Integer) As Boolean
        Return TiffIsMultiBitmapTiff(ImageID)
    End Function

    Public Sub TiffOpenMultiPageForWrite(ByVal WriteAccess As Boolean)
        ' Only loads made after this call read the flag. WriteAccess True opens later multipage
        ' TIFFs editable.
        m_OpenTiffMPAsReadOnly = Not WriteAccess
    End Sub

    Public Function TiffCreateMultiPageFromFile(ByVal FilePath As String) As Integer
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return 0
        Dim ImageID As Integer = 0
        ' The TIFF read-only argument is False, so a multipage TIFF opens editable regardless of
        ' m_OpenTiffMPAsReadOnly. On load failure the result stays 0.
        m_Stat = LoadFromFile(ImageID, FilePath, False, False, False, Nothing, False, True)
        If m_Stat = GdPictureStatus.OK Then
            ' An already editable multipage TIFF is returned as the loaded image itself. Any other
            ' image is converted into a new multipage TIFF. The source is disposed after that
            ' conversion whether or not it succeeded, and a failed conversion returns 0.
            If TiffIsEditableMultiPage(ImageID) Then
                TiffCreateMultiPageFromFile = ImageID
            Else
                TiffCreateMultiPageFromFile = TiffCreateMultiPageFromGdPictureImage(ImageID)
                DisposeImage(ImageID)
            End If
        End If
    End Function

    Public Function TiffCreateMultiPageFromFileICM(ByVal FilePath As String) As Integer
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return 0
        Dim ImageID As Integer = 0
        ' ICM twin of TiffCreateMultiPageFromFile, with the same editable-or-convert rule and the
        ' same disposal of a converted source.
        m_Stat = LoadFromFile(ImageID, FilePath, True, False, False, Nothing, False, True)
        If m_Stat = GdPictureStatus.OK Then
            If TiffIsEditableMultiPage(ImageID) Then
                TiffCreateMultiPageFromFileICM = ImageID
            Else
                TiffCreateMultiPageFromFileICM = TiffCreateMultiPageFromGdPictureImage(ImageID)
                DisposeImage(ImageID)
            End If
        End If
    End Function

    ''' <summary>
    ''' The source image is not disposed here; the file-based creators above release it themselves
    ''' after conversion.
    ''' </summary>
    Public Function TiffCreateMultiPageFromGdPictureImage(ByVal ImageID As Integer) As Integer
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return 0
        TiffCreateMultiPageFromGdPictureImage = 0
        m_Stat = modMain.TiffCreateFromImage(ImageID, TiffCreateMultiPageFromGdPictureImage)
    End Function

    Public Function TiffIsEditableMultiPage(ByVal ImageID As Integer) As Boolean
        Return TiffIsEditableMultiBitmapTiff(ImageID)
    End Function

    ''' <summary>
    ''' Appends at page count + 1, so a 5-page TIFF gets the new page at position 6. The editable
    ''' check runs inside the insert.
    ''' </summary>
    Public Function TiffAppendPageFromFile(ByVal ImageID As Integer, ByVal FilePath As String) As GdPictureStatus
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return m_Stat
        Return TiffInsertPageFromFile(ImageID, TiffGetPageCount(ImageID) + 1, FilePath)
    End Function

    Public Function TiffAppendPageFromGdPictureImage(ByVal ImageID As Integer, ByVal ImageToAddID As Integer) As GdPictureStatus
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return m_Stat
        Return TiffInsertPageFromGdPictureImage(ImageID, TiffGetPageCount(ImageID) + 1, ImageToAddID)
    End Function

    ''' <summary>
    ''' Requires an editable multipage TIFF. Otherwise nothing changes and the method returns
    ''' UnsupportedImageFormat.
    ''' </summary>
    Public Function TiffInsertPageFromFile(ByVal ImageID As Integer, ByVal Position As Integer, ByVal FilePath As String) As GdPictureStatus
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return m_Stat
        If TiffIsEditableMultiBitmapTiff(ImageID) = True Then
            m_Stat = modMain.TiffInsertPageFromFile(ImageID, Position, FilePath, False)
        Else
            m_Stat = GdPictureStatus.UnsupportedImageFormat
        End If
        Return m_Stat
    End Function

    Public Function TiffInsertPageFromGdPictureImage(ByVal ImageID As Integer, ByVal Position As Integer, ByVal ImageToAddID As Integer) As GdPictureStatus
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return m_Stat
        If TiffIsEditableMultiBitmapTiff(ImageID) = True Then
            m_Stat = TiffInsertPageFromImage(ImageID, Position, ImageToAddID)
        Else
            m_Stat = GdPictureStatus.UnsupportedImageFormat
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Page1 and Page2 are passed through unchanged, with no -1 conversion.
    ''' </summary>
    Public Function TiffSwapPages(ByVal ImageID As Integer, ByVal Page1 As Integer, ByVal Page2 As Integer) As GdPictureStatus
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return m_Stat
        If TiffIsEditableMultiBitmapTiff(ImageID) = True Then
            m_Stat = modMain.TiffSwapPages(ImageID, Page1, Page2)
        Else
            m_Stat = GdPictureStatus.UnsupportedImageFormat
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Page goes to modMain.TiffDeletePage unchanged, without the -1 that TiffSelectPage applies.
    ''' </summary>
    Public Function TiffDeletePage(ByVal ImageID As Integer, ByVal Page As Integer) As GdPictureStatus
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return m_Stat
        If TiffIsEditableMultiBitmapTiff(ImageID) = True Then
            m_Stat = modMain.TiffDeletePage(ImageID, Page)
        Else
            m_Stat = GdPictureStatus.UnsupportedImageFormat
        End If
        Return m_Stat
    End Function

    Public Function TiffSaveMultiPageToFile(ByVal ImageID As Integer, ByVal FilePath As String, ByVal Compression As TiffCompression) As GdPictureStatus
        ' Uses JPEG quality 75 by default; the value matters only for the two JPEG compressions.
        Return TiffSaveMultiPageToFile(ImageID, FilePath, Compression, 75)
    End Function

    Public Function TiffSaveMultiPageToFile(ByVal ImageID As Integer, ByVal FilePath As String, ByVal Compression As TiffCompression, ByVal JpegQuality As Integer) As GdPictureStatus
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return m_Stat
        If TiffIsEditableMultiBitmapTiff(ImageID) = True Then
            ' Both JPEG compressions go through a separate saver that takes the quality value.
            ' Every other compression is saved through GDI+ (under Mono through the plug-in), and
            ' JpegQuality is ignored.
            If Compression = TiffCompression.TiffCompressionOJPEG Or Compression = TiffCompression.TiffCompressionJPEG Then
                m_Stat = TiffSaveJpegGdimgplug(ImageID, FilePath, JpegQuality)
            Else
                ' ToGdipTiffCompression converts the TiffCompression value into the form
                ' TiffSaveGdip takes.
                m_Stat = TiffSaveGdip(ImageID, FilePath, ToGdipTiffCompression(Compression))
            End If
        Else
            m_Stat = GdPictureStatus.UnsupportedImageFormat
        End If
        Return m_Stat
    End Function

    Public Function TiffSaveAsMultiPageFile(ByVal ImageID As Integer, ByVal FilePath As String, ByVal Compression As TiffCompression) As GdPictureStatus
        Return TiffSaveAsMultiPageFile(ImageID, FilePath, Compression, 75)
    End Function

    ''' <summary>
    ''' Unlike TiffSaveMultiPageToFile, this does not require an editable multipage TIFF. Any
    ''' nonzero ID goes to SaveAsMultiPageTiff, with the compression and quality passed through
    ''' unchanged.
    ''' </summary>
    Public Function TiffSaveAsMultiPageFile(ByVal ImageID As Integer, ByVal FilePath As String, ByVal Compression As TiffCompression, ByVal JpegQuality As Integer) As GdPictureStatus
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return m_Stat
        If ImageID <> 0 Then
            m_Stat = SaveAsMultiPageTiff(ImageID, FilePath, Compression, JpegQuality)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Both IDs must be nonzero, otherwise InvalidParameter is returned. No editable-TIFF check is
    ''' made before AddImageToMultiTiff is called.
    ''' </summary>
    Public Function TiffAddToMultiPageFile(ByVal ImageID As Integer, ByVal ImageToAddID As Integer) As GdPictureStatus
        If CheckLicenseImageProc() = False Then m_Stat = GdPictureStatus.InvalidLicense : Return m_Stat
        If ImageID <> 0 And ImageToAddID <> 0 Then
            m_Stat = modMain.AddImageToMultiTiff(ImageID, ImageToAddID)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

End Class
