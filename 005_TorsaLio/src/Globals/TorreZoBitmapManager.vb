' Maps integer image IDs to native GDI+ objects and detects document formats for the rest of the
' program. Format detection runs a fixed order of probes (file extension, the GDIMGPLUG type
' readers, signature bytes) and stops at the first one that yields a known format. The bitmap
' creators call a native Gdip function, and when it returns a handle they register it with the
' shared oImgManager, which fills in the ID the caller uses from then on. Later calls turn that ID
' back into a handle through the same manager. The remaining functions are thin wrappers that pass
' handles and ARGB colors to GDI+ and return its status.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.IO
Imports TorsaLio.GdImgPlugImports
Imports TorsaLio.Gdiplus.GdiPlusImports
Imports TorsaLio.WinApiInvokes

Namespace Globals
Partial Friend Module GdPictureBitmapManager
    Public Const THRESHOLD_DEF As Byte = 160
    Friend DEBUG As Boolean = False

    Friend Const TORREZO_VERSION As Double = 9.2004
    Friend Const TORREZO_VERSIONS As String = "9.2.4"
    Friend Const TORREZO_MAJOR_VERSION As Integer = 9
    ''' <summary>
    ''' Shared registry through which the functions here register new native images and look up the
    ''' handle behind an image ID.
    ''' </summary>
    Friend oImgManager As New cImageMgr

#Region "Global Declarations"

    ''' <summary>
    ''' Probes a file in four steps: extension, then GDIMGPLUG type detection, then the JB2 check,
    ''' then a raw scan of the start of the file for %PDF. Each later step runs only while the
    ''' result is still UNKNOWN. Any failure to open or read the file in the last step is swallowed
    ''' and leaves UNKNOWN.
    ''' </summary>
    Friend Function GetDocumentFormatFromFile(ByVal FilePath As String) As DocumentFormat
        GetDocumentFormatFromFile = DocumentFormat.DocumentFormatUNKNOWN
        FilePath = GetFullPath(FilePath)
        Dim strEx As String = ""
        ' Takes the last three characters, upper-cased, as the extension: "C:\scan.pdf" gives
        ' "PDF", while "photo.jpeg" gives "PEG", which no case matches, so it falls to the later
        ' probes. Paths of three characters or fewer leave the extension empty.
        If Len(Trim(FilePath)) > 3 Then
            strEx = UCase$(Mid$(Trim(FilePath), Len(Trim(FilePath)) - 2, 3))
        End If

        Select Case strEx
            Case "PDF"
                GetDocumentFormatFromFile = DocumentFormat.DocumentFormatPDF
            Case "WMF"
                GetDocumentFormatFromFile = DocumentFormat.DocumentFormatWMF
            Case "EMF"
                GetDocumentFormatFromFile = DocumentFormat.DocumentFormatEMF
            Case Else
        End Select

        If GetDocumentFormatFromFile = DocumentFormat.DocumentFormatUNKNOWN Then
            ' Only PDF, WMF and EMF are matched by extension here, so every other type, images
            ' included, is resolved by converting the GDIMGPLUG file-type result to a
            ' DocumentFormat.
            GetDocumentFormatFromFile = GDIMGPLUG_ImageFormatToDocumentFormat(GDIMGPLUG_GetFileType(FilePath))
        End If

        If GetDocumentFormatFromFile = DocumentFormat.DocumentFormatUNKNOWN Then
            ' Only a return value of exactly 1 counts as a JBIG2 match.
            If GDIMGPLUG_JB2_IsJB2File(FilePath) = 1 Then
                GetDocumentFormatFromFile = DocumentFormat.DocumentFormatJBIG2
            End If
        End If


        If GetDocumentFormatFromFile = DocumentFormat.DocumentFormatUNKNOWN Then
            Dim mfs As FileStream
            Try
                mfs = New FileStream(FilePath, FileMode.Open, FileAccess.Read)
                Try
                    If Not (mfs Is Nothing) Then
                        ' Only files longer than 512 bytes are scanned; shorter ones stay UNKNOWN.
                        Dim bytebuffer(512) As Byte
                        Dim isHeader As Boolean = False
                        If mfs.Length > 512 Then
                            mfs.Seek(0, SeekOrigin.Begin)
                            mfs.Read(bytebuffer, 0, 512)
                            ' Code page 1252 maps each byte to one character, so a %PDF marker is
                            ' found anywhere in the first 512 bytes, even after leading bytes of
                            ' other data. CompareMethod.Text makes the match case-insensitive.
                            Dim strAscii As String = System.Text.Encoding.GetEncoding(1252).GetString(bytebuffer)
                            If InStr(strAscii, "%PDF", CompareMethod.Text) > 0 Then
                                GetDocumentFormatFromFile = DocumentFormat.DocumentFormatPDF
                            Else
                            End If
                        Else
                        End If
                    Else
                    End If
                Finally
                    If Not (mfs Is Nothing) Then
                        ' Closes the file whether or not the scan matched. A failure in the
                        ' FileStream constructor itself never reaches this block and is absorbed
                        ' by the outer Catch.
                        CType(mfs, IDisposable).Dispose()
                    End If
                End Try
            Catch
            End Try
        End If
    End Function

    ''' <summary>
    ''' Unlike GetDocumentFormatFromFile, it reads no bytes itself. It applies the same
    ''' three-character extension test, which here also recognises JB2, and then the GDIMGPLUG
    ''' lookup by filename.
    ''' </summary>
    Friend Function GetDocumentFormatFromFileName(ByVal FilePath As String) As DocumentFormat
        GetDocumentFormatFromFileName = DocumentFormat.DocumentFormatUNKNOWN
        FilePath = GetFullPath(FilePath)
        Dim strEx As String = ""
        If Len(Trim(FilePath)) > 3 Then
            strEx = UCase$(Mid$(Trim(FilePath), Len(Trim(FilePath)) - 2, 3))
        End If

        Select Case strEx
            Case "PDF"
                GetDocumentFormatFromFileName = DocumentFormat.DocumentFormatPDF
            Case "WMF"
                GetDocumentFormatFromFileName = DocumentFormat.DocumentFormatWMF
            Case "EMF"
                GetDocumentFormatFromFileName = DocumentFormat.DocumentFormatEMF
            ' IG2 catches names such as "page.jbig2", whose last three characters are IG2.
            Case "JB2", "IG2"
                GetDocumentFormatFromFileName = DocumentFormat.DocumentFormatJBIG2
            Case Else
        End Select

        If GetDocumentFormatFromFileName = DocumentFormat.DocumentFormatUNKNOWN Then
            ' Anything not matched by extension goes to the GDIMGPLUG filename lookup, whose
            ' converted result may itself be UNKNOWN.
            GetDocumentFormatFromFileName = GDIMGPLUG_ImageFormatToDocumentFormat(GDIMGPLUG_GetFIFFromFilenameU(FilePath))
        End If
    End Function

    ''' <summary>
    ''' Needs a seekable stream; otherwise it returns UNKNOWN without reading anything. The probes
    ''' run in this order: PDF marker, trailing signature, leading JBIG2 signature, then GDIMGPLUG
    ''' detection. Each of the first three rewinds to position 0, so the next probe starts from the
    ''' beginning.
    ''' </summary>
    Friend Function GetDocumentFormatFromStream(ByVal Stream As Stream) As DocumentFormat
        GetDocumentFormatFromStream = DocumentFormat.DocumentFormatUNKNOWN
        If Stream.CanSeek = True Then
            ' Streams of 512 bytes or less skip the PDF scan but still reach the later probes.
            If Stream.Length > 512 Then
                Dim bytebuffer(512) As Byte
                Stream.Seek(0, SeekOrigin.Begin)
                Stream.Read(bytebuffer, 0, 512)
                Dim strAscii As String = System.Text.Encoding.GetEncoding(1252).GetString(bytebuffer)
                If InStr(strAscii, "%PDF", CompareMethod.Text) > 0 Then
                    GetDocumentFormatFromStream = DocumentFormat.DocumentFormatPDF
                Else
                End If
                ' Rewinds so the signature probes and the GDIMGPLUG reader start at offset 0.
                Stream.Seek(0, SeekOrigin.Begin)
            Else
            End If

            If GetDocumentFormatFromStream = DocumentFormat.DocumentFormatUNKNOWN Then
                ' A length above 20 keeps the backward seek by the 18-byte signature inside the
                ' stream.
                If Stream.Length > 20 Then
                    Dim tgasig() As Byte = {&H54, &H52, &H55, &H45, &H56, &H49, &H53, &H49, &H4F, &H4E, &H2D, &H58, &H46, &H49, &H4C, &H45, &H2E, &H0}
                    Dim lngindex As Integer
                    ' Positions at the last 18 bytes; the loop compares them one by one with the
                    ' signature and stops at the first mismatch. ReadByte returns -1 at end of
                    ' stream, which never equals a byte value, so a short read counts as a
                    ' mismatch.
                    Stream.Seek(-tgasig.Length, System.IO.SeekOrigin.End)
                    Dim lngvalidtarga As Boolean = True
                    For lngindex = 0 To tgasig.Length - 1
                        If Not Stream.ReadByte() = tgasig(lngindex) Then
                            lngvalidtarga = False
                            Exit For
                        Else
                        End If
                    Next
                    If lngvalidtarga = True Then
                        GetDocumentFormatFromStream = DocumentFormat.DocumentFormatTARGA
                    End If
                    Stream.Seek(0, SeekOrigin.Begin)
                End If
            Else

            End If
            If GetDocumentFormatFromStream = DocumentFormat.DocumentFormatUNKNOWN Then
                If Stream.Length > 20 Then
                    ' The first eight bytes of the stream must equal this fixed signature for the
                    ' stream to be reported as JBIG2.
                    Dim bytebuffer() As Byte = {&H97, &H4A, &H42, &H32, &HD, &HA, &H1A, &HA}
                    Stream.Seek(0, SeekOrigin.Begin)
                    Dim isValid As Boolean = True
                    For I As Integer = 0 To bytebuffer.Length - 1 Step 1
                        If Stream.ReadByte <> bytebuffer(I) Then
                            isValid = False
                            Exit For
                        End If
                    Next
                    If isValid Then GetDocumentFormatFromStream = DocumentFormat.DocumentFormatJBIG2
                    Stream.Seek(0, SeekOrigin.Begin)
                Else

                End If

            End If

            If GetDocumentFormatFromStream = DocumentFormat.DocumentFormatUNKNOWN Then
                ' Last resort: the stream is wrapped for the GDIMGPLUG reader, and the wrapper is
                ' disposed right after. This step does not rewind the stream itself.
                Dim StreamHandler As New modgdimgplug.GdimgplugStreamHandler(Stream)
                GetDocumentFormatFromStream = GDIMGPLUG_ImageFormatToDocumentFormat(GDIMGPLUG_GetFileType(StreamHandler))
                StreamHandler.Dispose()
            End If
        Else

        End If
    End Function

    ''' <summary>
    ''' Draws img scaled into the destination rectangle and returns OK if either attempt succeeds.
    ''' If the single DrawImage call throws, the image is drawn again as three horizontal bands,
    ''' each mapping one third of the source height onto one third of the destination height. For a
    ''' 300-pixel-high image drawn 90 units high, source rows 0-100, 100-200 and 200-300 go to
    ''' destination strips 30 units high.
    ''' </summary>
    Friend Function DrawImageEx(ByVal g As Graphics, ByVal img As Image, ByVal nXDst As Single, ByVal nYDst As Single, ByVal nWidth As Single, ByVal nHeight As Single) As TorreZoStatus
        DrawImageEx = TorreZoStatus.OK
        Dim imgWidth As Integer, imgHeight As Integer, imgSplitHeight As Single, dstSplitHeight As Single
        imgWidth = img.Width
        imgHeight = img.Height
        imgSplitHeight = imgHeight / 3
        dstSplitHeight = nHeight / 3
        Try
            g.DrawImage(img, nXDst, nYDst, nWidth, nHeight)
        Catch ex As Exception
            Try
                ' The fallback switches g to its fastest settings before the banded draw; these
                ' settings stay on the caller's Graphics after return.
                g.InterpolationMode = InterpolationMode.NearestNeighbor
                g.PixelOffsetMode = PixelOffsetMode.None
                g.CompositingQuality = CompositingQuality.HighSpeed
                g.PixelOffsetMode = PixelOffsetMode.None
                g.SmoothingMode = SmoothingMode.None
                g.DrawImage(img, New RectangleF(nXDst, nYDst, nWidth, dstSplitHeight), New RectangleF(0, 0, imgWidth, imgSplitHeight), GraphicsUnit.Pixel)
                g.DrawImage(img, New RectangleF(nXDst, nYDst + dstSplitHeight, nWidth, dstSplitHeight), New RectangleF(0, imgSplitHeight, imgWidth, imgSplitHeight), GraphicsUnit.Pixel)
                g.DrawImage(img, New RectangleF(nXDst, nYDst + (dstSplitHeight * 2), nWidth, dstSplitHeight), New RectangleF(0, (imgSplitHeight * 2), imgWidth, imgSplitHeight), GraphicsUnit.Pixel)
            Catch ex2 As Exception
                ' Only the exception from the banded attempt is reported; the first one is
                ' discarded.
                DrawImageEx = ToGdPictureStatus(ex2)
            End Try
        End Try
    End Function

#End Region


#Region "Global GDI+ Functions"
    ''' <summary>
    ''' Clearing first removes every earlier clipboard format, so only the new bitmap is offered.
    ''' Any exception, including one from looking up ImageID, becomes a status instead of
    ''' propagating.
    ''' </summary>
    Friend Function CopyToClipboard(ByVal ImageID As Integer) As TorreZoStatus
        CopyToClipboard = TorreZoStatus.OK
        Try
            Clipboard.Clear()
            ' The clipboard gets its own copy: it may render the bitmap only when it is asked for
            ' (the X11 clipboard of Mono does), after the caller has disposed the image.
            Clipboard.SetData(DataFormats.Bitmap, New Bitmap(GetGdiplusBitmap(ImageID)))
        Catch ex As Exception
            CopyToClipboard = ToGdPictureStatus(ex)
        End Try
    End Function

    Friend Function ImageForceValidation(ByVal ImageID As Integer) As TorreZoStatus
        ' Passes the native handle behind ImageID to GdipImageForceValidation and returns its
        ' status unchanged.
        ImageForceValidation = GdipImageForceValidation(oImgManager.GetGdipImageFromGdPictureImage(ImageID))
    End Function

    ''' <summary>
    ''' Copies a rectangle of the image into a new native bitmap in nPixelFormat. As in CloneImage
    ''' and the other one-call creators that follow, the new handle is registered only when GDI+
    ''' returned one, and the ByRef ID is written only then. On failure nImageClone keeps whatever
    ''' the caller passed, and the returned status is the native one.
    ''' </summary>
    Friend Function CloneBitmapAreaI(ByVal nXsrc As Integer, ByVal nYsrc As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal nPixelFormat As Integer, ByVal ImageID As Integer, ByRef nImageClone As Integer) As TorreZoStatus
        Dim ghbmp As IntPtr
        CloneBitmapAreaI = GdipCloneBitmapAreaI(nXsrc, nYsrc, nWidth, nHeight, nPixelFormat, oImgManager.GetGdipImageFromGdPictureImage(ImageID), ghbmp)
        Dim newimageID As Integer
        If Not ghbmp = Nothing Then
            oImgManager.CreateGdPictureBitmap(newimageID, ghbmp, DocumentFormat.DocumentFormatUNKNOWN, , PixelSource.UnknownSource)
            nImageClone = newimageID
        End If
    End Function

    ''' <summary>
    ''' Full copy of the image under a new ID; nImageClone is left unchanged if GDI+ returns no
    ''' handle.
    ''' </summary>
    Friend Function CloneImage(ByRef nImageClone As Integer, ByVal ImageID As Integer) As TorreZoStatus
        Dim ghbmp As IntPtr
        CloneImage = GdipCloneImage(oImgManager.GetGdipImageFromGdPictureImage(ImageID), ghbmp)
        Dim newimageID As Integer
        If Not ghbmp = Nothing Then
            oImgManager.CreateGdPictureBitmap(newimageID, ghbmp, DocumentFormat.DocumentFormatUNKNOWN, , PixelSource.UnknownSource)
            nImageClone = newimageID
        End If
    End Function

    Friend Function CreateImageAttributes(ByRef nImageAttr As IntPtr) As TorreZoStatus
        CreateImageAttributes = GdipCreateImageAttributes(nImageAttr)
    End Function

    ''' <summary>
    ''' Loads the file through GDI+ directly and tags the result FileSourceGdip; the document format
    ''' is recorded as UNKNOWN rather than detected.
    ''' </summary>
    Friend Function CreateBitmapFromFileGdip(ByVal sImagePath As String, ByRef ImageID As Integer) As TorreZoStatus
        Dim ghbmp As IntPtr
        CreateBitmapFromFileGdip = GdipCreateBitmapFromFile(sImagePath, ghbmp)
        Dim newimageID As Integer
        If Not ghbmp = Nothing Then
            oImgManager.CreateGdPictureBitmap(newimageID, ghbmp, DocumentFormat.DocumentFormatUNKNOWN, , PixelSource.FileSourceGdip)
            ImageID = newimageID
        End If
    End Function

    ''' <summary>
    ''' Makes a blank bitmap of nWidth by nHeight based on the given native graphics handle and
    ''' registers it under a new ID.
    ''' </summary>
    Friend Function CreateBitmapFromGraphics(ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal graphics As IntPtr, ByRef ImageID As Integer) As TorreZoStatus
        Dim ghbmp As IntPtr
        CreateBitmapFromGraphics = GdipCreateBitmapFromGraphics(nWidth, nHeight, graphics, ghbmp)
        Dim newimageID As Integer
        If Not ghbmp = Nothing Then
            oImgManager.CreateGdPictureBitmap(newimageID, ghbmp, DocumentFormat.DocumentFormatUNKNOWN, , PixelSource.UnknownSource)
            ImageID = newimageID
        End If
    End Function

    ''' <summary>
    ''' Renders a metafile into a new 32 bpp premultiplied bitmap scaled by nScale: a 400 by 300
    ''' metafile with nScale 2 gives an 800 by 600 bitmap. ImageID is written only on full success.
    ''' Any failing step after the bitmap exists disposes the partly built bitmap.
    ''' </summary>
    Friend Function CreateBitmapFromMetaFile(ByVal sImagePath As String, ByVal nScale As Single, ByRef ImageID As Integer) As TorreZoStatus
        Dim nGraphics As IntPtr
        Dim nWidth As Integer, nHeight As Integer, nMetafile As IntPtr
        Dim newimageID As Integer
        CreateBitmapFromMetaFile = GdipCreateMetafileFromFile(sImagePath, nMetafile)
        If CreateBitmapFromMetaFile = TorreZoStatus.OK Then
            GdipGetImageWidth(nMetafile, nWidth)
            GdipGetImageHeight(nMetafile, nHeight)
            ' IntPtr.Zero as scan0 lets GDI+ allocate the pixels. The Single products are rounded
            ' to whole pixels when converted to the Integer parameters.
            CreateBitmapFromMetaFile = CreateBitmapFromScan0(nWidth * nScale, nHeight * nScale, 0, PixelFormat.Format32bppPArgb, IntPtr.Zero, newimageID)
            If CreateBitmapFromMetaFile = TorreZoStatus.OK Then
                CreateBitmapFromMetaFile = GetImageGraphicsContext(newimageID, nGraphics, PixelFormat.Format32bppPArgb, True)
                If CreateBitmapFromMetaFile = TorreZoStatus.OK Then
                    ' Draws the whole metafile stretched to the scaled size; the graphics is
                    ' released right after, whatever the draw returned.
                    CreateBitmapFromMetaFile = GdipDrawImageRectI(nGraphics, nMetafile, 0, 0, nWidth * nScale, nHeight * nScale)
                    DeleteGraphics(nGraphics)
                End If
            End If
            ' The metafile is needed only for drawing and is freed on every path once it has been
            ' loaded.
            GdipDisposeImage(nMetafile)
        End If
        If Not CreateBitmapFromMetaFile = TorreZoStatus.OK Then
            ' An ID of 0 (Nothing) means no bitmap was created yet, so there is nothing to
            ' dispose.
            If Not newimageID = Nothing Then DisposeImage(newimageID)
        Else
            ImageID = newimageID
        End If
    End Function

    ''' <summary>
    ''' Same as CreateBitmapFromFileGdip, but through the GDI+ loader that applies ICM color
    ''' correction.
    ''' </summary>
    Friend Function CreateBitmapFromFileICMGdip(ByVal sImagePath As String, ByRef ImageID As Integer) As TorreZoStatus
        Dim ghbmp As IntPtr
        CreateBitmapFromFileICMGdip = GdipCreateBitmapFromFileICM(sImagePath, ghbmp)
        Dim newimageID As Integer
        If Not ghbmp = Nothing Then
            oImgManager.CreateGdPictureBitmap(newimageID, ghbmp, DocumentFormat.DocumentFormatUNKNOWN, , PixelSource.FileSourceGdip)
            ImageID = newimageID
        End If
    End Function

    ''' <summary>
    ''' Converts an icon handle into a registered bitmap tagged HIconSource.
    ''' </summary>
    Friend Function CreateBitmapFromHICON(ByVal hicon As IntPtr, ByRef ImageID As Integer) As TorreZoStatus
        Dim ghbmp As IntPtr
        CreateBitmapFromHICON = GdipCreateBitmapFromHICON(hicon, ghbmp)
        Dim newimageID As Integer
        If Not ghbmp = Nothing Then
            oImgManager.CreateGdPictureBitmap(newimageID, ghbmp, DocumentFormat.DocumentFormatUNKNOWN, , PixelSource.HIconSource)
            ImageID = newimageID
        End If
    End Function

    ''' <summary>
    ''' Builds a bitmap from a DIB header pointer and its pixel data, tagged DibSource.
    ''' </summary>
    Friend Function CreateBitmapFromGdiDib(ByRef ogdibitmapinfo As IntPtr, ByVal nImageData As IntPtr, ByRef ImageID As Integer) As TorreZoStatus
        Dim ghbmp As IntPtr
        CreateBitmapFromGdiDib = GdipCreateBitmapFromGdiDib(ogdibitmapinfo, nImageData, ghbmp)
        Dim newimageID As Integer
        If Not ghbmp = Nothing Then
            oImgManager.CreateGdPictureBitmap(newimageID, ghbmp, DocumentFormat.DocumentFormatUNKNOWN, , PixelSource.DibSource)
            ImageID = newimageID
        End If
    End Function

    ''' <summary>
    ''' Wraps a WMF handle as a GDI+ metafile and registers it under an image ID like a bitmap.
    ''' nDeleteWmf and the placeable header go to GDI+ unchanged.
    ''' </summary>
    Friend Function CreateMetafileFromWmf(ByVal hWmf As IntPtr, ByVal nDeleteWmf As Integer, ByRef oWmfPlaceableFileHeader As WmfPlaceableFileHeader, ByRef ImageID As Integer) As TorreZoStatus
        Dim ghbmp As IntPtr
        CreateMetafileFromWmf = GdipCreateMetafileFromWmf(hWmf, nDeleteWmf, oWmfPlaceableFileHeader, ghbmp)
        Dim newimageID As Integer
        If Not ghbmp = Nothing Then
            oImgManager.CreateGdPictureBitmap(newimageID, ghbmp, DocumentFormat.DocumentFormatUNKNOWN, , PixelSource.UnknownSource)
            ImageID = newimageID
        End If
    End Function

    ''' <summary>
    ''' EMF counterpart of CreateMetafileFromWmf; nDeleteEmf is passed through unchanged.
    ''' </summary>
    Friend Function CreateMetafileFromEmf(ByVal hEmf As IntPtr, ByVal nDeleteEmf As Integer, ByRef ImageID As Integer) As TorreZoStatus
        Dim ghbmp As IntPtr
        CreateMetafileFromEmf = GdipCreateMetafileFromEmf(hEmf, nDeleteEmf, ghbmp)
        Dim newimageID As Integer
        If Not ghbmp = Nothing Then
            oImgManager.CreateGdPictureBitmap(newimageID, ghbmp, DocumentFormat.DocumentFormatUNKNOWN, , PixelSource.UnknownSource)
            ImageID = newimageID
        End If
    End Function

    ''' <summary>
    ''' An HBITMAP plus an optional palette handle hpal becomes a registered bitmap tagged
    ''' HBitmapSource.
    ''' </summary>
    Friend Function CreateBitmapFromHBITMAP(ByVal lhMemBmp As IntPtr, ByVal hpal As IntPtr, ByRef ImageID As Integer) As TorreZoStatus
        Dim ghbmp As IntPtr
        CreateBitmapFromHBITMAP = GdipCreateBitmapFromHBITMAP(lhMemBmp, hpal, ghbmp)
        Dim newimageID As Integer
        If Not ghbmp = Nothing Then
            oImgManager.CreateGdPictureBitmap(newimageID, ghbmp, DocumentFormat.DocumentFormatUNKNOWN, , PixelSource.HBitmapSource)
            ImageID = newimageID
        End If
    End Function

    ''' <summary>
    ''' Asks GDI+ for a thumbnail of nWidth by nHeight with no abort callback (the two zeros) and
    ''' registers it as MemorySource.
    ''' </summary>
    Friend Function GetImageThumbnail(ByVal ImageID As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByRef nThumbImage As Integer) As TorreZoStatus
        Dim gphbmp As IntPtr
        GetImageThumbnail = GdipGetImageThumbnail(oImgManager.GetGdipImageFromGdPictureImage(ImageID), nWidth, nHeight, gphbmp, 0, 0)
        Dim newimageID As Integer
        If Not gphbmp = Nothing Then
            oImgManager.CreateGdPictureBitmap(newimageID, gphbmp, DocumentFormat.DocumentFormatUNKNOWN, , PixelSource.MemorySource)
            nThumbImage = newimageID
        End If
    End Function

    ''' <summary>
    ''' Builds a Width by Height thumbnail filled with BackColor and draws the image centred in it
    ''' at the largest size that fits with its aspect ratio kept, optionally burning in annotations.
    ''' The steps run as a chain, and the first failing status stops the rest. At the end, a failure
    ''' disposes the half-built thumbnail and resets nThumbImage to 0.
    ''' </summary>
    Friend Function CreateThumbnailHQ(ByVal ImageID As Integer, ByRef nThumbImage As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal BackColor As System.Drawing.Color, ByVal burnXMPAnnots As Boolean, ByVal Annots As AnnotationManager) As TorreZoStatus
        Dim bDeleteAnnots As Boolean = False
        Dim graphics As IntPtr
        Dim ivptrScan0 As IntPtr
        Dim iprdInterpolationMode As Drawing2D.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        Dim realheight As Integer
        Dim realwidth As Integer
        Dim imvres As Single, imhres As Single
        Dim bmpheight As Integer, bmpwidth As Integer
        Dim bmpratio As Double
        Dim displayratio As Double
        Dim pctsize As Single
        Dim xctop As Integer, yctop As Integer


        nThumbImage = Nothing
        If IsValidGdPictureImage(ImageID) = True Then
            CreateThumbnailHQ = GetHeight(ImageID, bmpheight)
            If CreateThumbnailHQ = TorreZoStatus.OK Then
                CreateThumbnailHQ = GetWidth(ImageID, bmpwidth)
                If CreateThumbnailHQ = TorreZoStatus.OK Then
                    CreateThumbnailHQ = GetVerticalResolution(ImageID, imvres)
                    If CreateThumbnailHQ = TorreZoStatus.OK Then
                        CreateThumbnailHQ = GetHorizontalResolution(ImageID, imhres)
                        If CreateThumbnailHQ = TorreZoStatus.OK Then
                            ' ivptrScan0 is only declared, never assigned, so it is zero and GDI+
                            ' allocates the pixels.
                            CreateThumbnailHQ = CreateBitmapFromScan0(Width, Height, 0, PixelFormat.Format32bppPArgb, ivptrScan0, nThumbImage)
                            ' Fills the whole thumbnail with BackColor, so the bands left around
                            ' the fitted image show that color.
                            If GetImageGraphicsContext(nThumbImage, graphics, PixelFormat.Format32bppPArgb, True) = TorreZoStatus.OK Then
                                GraphicsClear(graphics, BackColor.ToArgb)
                                DeleteGraphics(graphics)
                            End If
                            If CreateThumbnailHQ = TorreZoStatus.OK Then
                                ' The vertical-over-horizontal resolution factor corrects for
                                ' non-square pixels, so bmpratio is the displayed width-to-height
                                ' ratio.
                                bmpratio = (bmpwidth / bmpheight) * (imvres / imhres)
                                displayratio = (Width / Height)
                                ' An image relatively taller than the box is fitted to height. For
                                ' a 1000 by 2000 image at equal resolutions in a 200 by 200 box,
                                ' bmpratio 0.5 is below 1, pctsize is 0.1, realwidth 100,
                                ' realheight 200, xctop 50, yctop 0. A 2000 by 1000 image takes
                                ' the Else branch: pctsize 0.1, realwidth 200, realheight 100,
                                ' xctop 0, yctop 50.
                                If bmpratio < displayratio Then
                                    ''new height = image height (adjusted for resolution) * control height / image height
                                    pctsize = Height / bmpheight * (imvres / imhres)
                                Else
                                    '''centre on width
                                    '''new width = image width *  control width / image width
                                    pctsize = Width / bmpwidth
                                End If

                                realwidth = bmpwidth * pctsize
                                ' Height follows from width through bmpratio, so the resolution
                                ' correction carries into the drawn size.
                                realheight = realwidth / bmpratio
                                xctop = (Width - realwidth) / 2
                                yctop = (Height - realheight) / 2
                                ' When no resizing happens, nearest-neighbor copies the pixels
                                ' exactly instead of resampling them with the bicubic default.
                                If realwidth = bmpwidth And realheight = bmpheight Then iprdInterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
                                CreateThumbnailHQ = DrawImageRect(nThumbImage, ImageID, xctop, yctop, realwidth, realheight, 0, 0, bmpwidth, bmpheight, iprdInterpolationMode)

                                If CreateThumbnailHQ = TorreZoStatus.OK And burnXMPAnnots = True Then
                                    If CheckLicenseAnnot(False) = True Then
                                        ' Without a caller-supplied manager, a temporary one is
                                        ' built from ImageID and disposed after rendering; a
                                        ' supplied one is left for the caller.
                                        If Annots Is Nothing Then
                                            Annots = New AnnotationManager
                                            Annots.InitFromGdPictureImage(ImageID)
                                            bDeleteAnnots = True
                                        End If
                                        ' Saves the layer's canvas state so the thumbnail scale
                                        ' and offsets set next do not stay on the caller's
                                        ' manager; RestoreCanvasState must follow the render.
                                        Annots.AnnotationUnderLayer.SaveCanvasState()
                                        ' Uses the same pctsize, xctop and yctop as the image
                                        ' draw, so annotations land on the drawn pixels.
                                        Annots.AnnotationUnderLayer.SetCanvasState(pctsize, pctsize, imhres, imvres, xctop, yctop, Width, Height, False, RotateFlipType.RotateNoneFlipNone)
                                        Annots.AnnotationUnderLayer.Render(nThumbImage, True, TorreZoOutputIntent.IntentColor, False)
                                        Annots.AnnotationUnderLayer.RestoreCanvasState()
                                    End If
                                End If

                            End If
                        End If
                    End If
                End If
            End If
            If bDeleteAnnots = True Then
                Annots.Dispose()
            End If
        Else
            ' An ImageID that fails IsValidGdPictureImage yields InvalidParameter, and nothing is
            ' created.
            CreateThumbnailHQ = TorreZoStatus.InvalidParameter
        End If

        If Not CreateThumbnailHQ = TorreZoStatus.OK Then
            If Not nThumbImage = Nothing Then DisposeImage(nThumbImage)
            nThumbImage = Nothing
        End If
    End Function

    ''' <summary>
    ''' Creates a native bitmap over the memory behind a handle, or over GDI+-allocated pixels when
    ''' scan0 is zero, and registers it as MemorySource. scan0 is treated as a global memory handle:
    ''' it is locked only for the native call and then stored on the descriptor. Non-positive sizes
    ''' return InvalidParameter, and every native failure is reported as OutOfMemory.
    ''' </summary>
    Friend Function CreateBitmapFromScan0(ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal nStride As Integer, ByVal nPixelFormat As PixelFormat, ByVal scan0 As IntPtr, ByRef ImageID As Integer, Optional ByVal bRemoveDataOnRelease As Boolean = False) As TorreZoStatus
        Dim ghbmp As IntPtr
        Dim gpicBitmapDescriptor As GdPictureBitmapDescriptor
        Dim newimageID As Integer
        Dim ivptr As IntPtr
        If nWidth > 0 And nHeight > 0 Then
            ivptr = Nothing
            ' GlobalLock turns the handle into the pixel pointer the native call takes.
            If Not scan0 = Nothing Then ivptr = GlobalLock(scan0)
            If TorreZo.Gdiplus.GdiplusScan0Shadow.NeedsShadow(nPixelFormat) AndAlso ivptr <> IntPtr.Zero Then
                ' libgdiplus keeps 24 bpp pixels four bytes apiece (ARGB premultiplied) and cannot work on the caller's
                ' buffer: the bitmap gets pixels of its own and the buffer is kept beside it.
                CreateBitmapFromScan0 = GdipCreateBitmapFromScan0(nWidth, nHeight, 0, nPixelFormat, IntPtr.Zero, ghbmp)
                ' Adopt ties the caller's pointer to the new handle and runs only if creation
                ' succeeded.
                If CreateBitmapFromScan0 = TorreZoStatus.OK Then TorreZo.Gdiplus.GdiplusScan0Shadow.Adopt(ghbmp, ivptr)
            Else
                CreateBitmapFromScan0 = GdipCreateBitmapFromScan0(nWidth, nHeight, nStride, nPixelFormat, ivptr, ghbmp)
            End If
            If Not scan0 = Nothing Then GlobalUnlock(scan0)
            If CreateBitmapFromScan0 = TorreZoStatus.OK Then
                gpicBitmapDescriptor = oImgManager.CreateGdPictureBitmap(newimageID, ghbmp, DocumentFormat.DocumentFormatUNKNOWN, , PixelSource.MemorySource)
                ' The descriptor keeps the handle itself, not the pointer returned by GlobalLock.
                gpicBitmapDescriptor.MemoryHandle = scan0
                ImageID = newimageID
                If bRemoveDataOnRelease = True Then gpicBitmapDescriptor.RemoveMemorySource = True
            Else
                CreateBitmapFromScan0 = TorreZoStatus.OutOfMemory
            End If
        Else
            CreateBitmapFromScan0 = TorreZoStatus.InvalidParameter
        End If
    End Function

    Friend Function CreateFont(ByVal nFontFam As IntPtr, ByVal nFontSize As Single, ByVal nFontStyle As Integer, ByVal nUnitPoint As Integer, ByRef nCurFont As IntPtr) As TorreZoStatus
        ' Thin wrapper: the family handle, size, style and unit go to GDI+ unchanged.
        CreateFont = GdipCreateFont(nFontFam, nFontSize, nFontStyle, nUnitPoint, nCurFont)
    End Function

    Friend Function CreateStringFormat(ByVal formatAttributes As Integer, ByVal language As Short, ByRef StringFormat As IntPtr) As TorreZoStatus
        CreateStringFormat = GdipCreateStringFormat(formatAttributes, language, StringFormat)
    End Function

    ''' <summary>
    ''' nFontCollection is passed as given to select which font collection the name is looked up in.
    ''' </summary>
    Friend Function CreateFontFamilyFromName(ByVal sFontName As String, ByVal nFontCollection As Integer, ByRef nFontFamily As IntPtr) As TorreZoStatus
        CreateFontFamilyFromName = GdipCreateFontFamilyFromName(sFontName, nFontCollection, nFontFamily)
    End Function

    ''' <summary>
    ''' Reports through boundingBox, codepointsFitted and linesFilled how much of the first Length
    ''' characters of sText fits in layoutRect.
    ''' </summary>
    Friend Function MeasureString(ByVal graphics As IntPtr, ByVal sText As String, ByVal Length As Integer, ByVal thefont As IntPtr, ByRef layoutRect As RECTF, ByVal StringFormat As IntPtr, ByRef boundingBox As RECTF, ByRef codepointsFitted As Integer, ByRef linesFilled As Integer) As TorreZoStatus
        MeasureString = GdipMeasureString(graphics, sText, Length, thefont, layoutRect, StringFormat, boundingBox, codepointsFitted, linesFilled)
    End Function

    Friend Function DrawString(ByVal graphics As IntPtr, ByVal sText As String, ByVal Length As Integer, ByVal thefont As IntPtr, ByRef layoutRect As RECTF, ByVal StringFormat As IntPtr, ByVal Brush As IntPtr) As TorreZoStatus
        DrawString = GdipDrawString(graphics, sText, Length, thefont, layoutRect, StringFormat, Brush)
    End Function

    ''' <summary>
    ''' Colors go to GDI+ as packed ARGB integers from ToArgb, as in CreatePen1 and CreateSolidFill.
    ''' </summary>
    Friend Function CreateLineBrushI(ByRef pt1 As Point, ByRef pt2 As Point, ByVal nStartColor As System.Drawing.Color, ByVal nEndColor As System.Drawing.Color, ByVal nWrapMode As Integer, ByRef nBrush As IntPtr) As TorreZoStatus
        CreateLineBrushI = GdipCreateLineBrushI(pt1, pt2, nStartColor.ToArgb, nEndColor.ToArgb, nWrapMode, nBrush)
    End Function

    Friend Function CreatePen1(ByVal nColor As System.Drawing.Color, ByVal nPenWidth As Single, ByVal nUnit As Integer, ByRef npen As IntPtr) As TorreZoStatus
        CreatePen1 = GdipCreatePen1(nColor.ToArgb, nPenWidth, nUnit, npen)
    End Function

    Friend Function SetPenEndCap(ByVal pen As IntPtr, ByVal endCap As Integer) As TorreZoStatus
        SetPenEndCap = GdipSetPenEndCap(pen, endCap)
    End Function

    ''' <summary>
    ''' Pen that paints with a brush instead of a single color; width and unit are passed as in
    ''' CreatePen1.
    ''' </summary>
    Friend Function CreatePen2(ByVal nBrush As IntPtr, ByVal nPenWidth As Single, ByVal nUnit As Integer, ByRef npen As IntPtr) As TorreZoStatus
        CreatePen2 = GdipCreatePen2(nBrush, nPenWidth, nUnit, npen)
    End Function

    Friend Function CreateSolidFill(ByVal nColor As System.Drawing.Color, ByRef nBrush As IntPtr) As TorreZoStatus
        CreateSolidFill = GdipCreateSolidFill(nColor.ToArgb, nBrush)
    End Function

    Friend Function DeleteBrush(ByVal nBrush As IntPtr) As TorreZoStatus
        DeleteBrush = GdipDeleteBrush(nBrush)
    End Function

    Friend Function DeleteFont(ByVal nFont As IntPtr) As TorreZoStatus
        DeleteFont = GdipDeleteFont(nFont)
    End Function

    Friend Function DeleteFontFamily(ByVal nFontFamily As IntPtr) As TorreZoStatus
        DeleteFontFamily = GdipDeleteFontFamily(nFontFamily)
    End Function

    ''' <summary>
    ''' A null handle is rejected with InvalidParameter without calling GDI+, so callers may pass a
    ''' handle that was never set.
    ''' </summary>
    Friend Function DeleteGraphics(ByVal graphics As IntPtr) As TorreZoStatus
        If Not graphics = Nothing Then
            DeleteGraphics = GdipDeleteGraphics(graphics)
        Else
            DeleteGraphics = TorreZoStatus.InvalidParameter
        End If
    End Function

    Friend Function DisposeImageAttributes(ByVal nImageAttr As IntPtr) As TorreZoStatus
        DisposeImageAttributes = GdipDisposeImageAttributes(nImageAttr)
    End Function

    Friend Function DeleteRegion(ByVal nRegion As IntPtr) As TorreZoStatus
        DeleteRegion = GdipDeleteRegion(nRegion)
    End Function

    Friend Function SetStringFormatAlign(ByVal StringFormat As IntPtr, ByVal Align As Integer) As TorreZoStatus
        SetStringFormatAlign = GdipSetStringFormatAlign(StringFormat, Align)
    End Function

    Friend Function SetStringFormatLineAlign(ByVal StringFormat As IntPtr, ByVal Align As Integer) As TorreZoStatus
        SetStringFormatLineAlign = GdipSetStringFormatLineAlign(StringFormat, Align)
    End Function

    ''' <summary>
    ''' CombineMd is the GDI+ combine mode that merges the region with the current clip.
    ''' </summary>
    Friend Function SetClipRegion(ByVal graphics As IntPtr, ByVal region As IntPtr, ByVal CombineMd As Integer) As TorreZoStatus
        SetClipRegion = GdipSetClipRegion(graphics, region, CombineMd)
    End Function


    ''' <summary>
    ''' Releases a pen made by CreatePen1 or CreatePen2.
    ''' </summary>
    Friend Function DeletePen(ByVal npen As IntPtr) As TorreZoStatus
        DeletePen = GdipDeletePen(npen)
    End Function

#End Region


End Module
End Namespace
