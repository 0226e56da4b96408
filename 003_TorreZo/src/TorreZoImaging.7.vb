' Converts images, identified by integer IDs where 0 means no image, into byte arrays, streams,
' strings, GDI handles, DCs, DIBs and GDI+ objects. It also reads and writes image metadata tags,
' builds PDFs one image per page, and acquires images and barcode results from a TWAIN source. The
' export, thumbnail and acquisition methods check a license first, then forward to modMain or
' modGdTwain and keep the outcome in the shared m_Stat. PDF builders sit in m_arPDFCreator under
' 1-based IDs: a start method creates one, TwainAddTorreZoImageToPdf adds pages and TwainPdfStop
' closes it. TwainAcquireToTorreZoImage wraps TwainAcquireToDib and exchanges m_TwainAcceptRaw and
' m_TwainFilePath with it.
Option Strict Off
Option Explicit On

Imports System.IO
Imports TorreZo.cPDF

Partial Public Class GdPictureImaging
    ''' <summary>
    ''' Temporary file for a TWAIN file transfer, set by TwainAcquireToDib and read by
    ''' TwainAcquireToTorreZoImage.
    ''' </summary>
    Private m_TwainFilePath As String

    ''' <summary>
    ''' Written by TagsSetPreserve.
    ''' </summary>
    Private m_PreserveTags As Boolean


    ''' <summary>
    ''' Encodes the image into arBytes in the given format and reports the encoded size in
    ''' BytesRead. Both arguments are ByRef, so the caller receives the buffer and the count that
    ''' modMain fills. The status is returned and also kept in m_Stat.
    ''' </summary>
    Public Function SaveAsByteArray(ByVal ImageID As Integer, ByRef arBytes() As Byte, ByRef BytesRead As Integer, ByVal ImageFormat As DocumentFormat, ByVal EncoderParameter As Integer) As TorreZoStatus

        ' The license failure returns before any encoding, and the ByRef arguments are left as the
        ' caller passed them.
        If CheckLicenseImageProc() = False Then
            m_Stat = TorreZoStatus.InvalidLicense
            SaveAsByteArray = m_Stat
            Exit Function
        End If

        ' An ID of 0 gives GenericError here, whereas the thumbnail and Graphics methods report 0
        ' as InvalidParameter.
        If (ImageID <> 0) Then
            ' modMain's parameter order puts the count before the buffer, which differs from this
            ' method's own signature.
            m_Stat = modMain.SaveAsByteArray(ImageID, BytesRead, arBytes, ImageFormat, EncoderParameter)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        SaveAsByteArray = m_Stat

    End Function

    ''' <summary>
    ''' Writes the encoded image into the caller's stream. Because the stream is passed ByRef,
    ''' modMain receives the caller's variable itself.
    ''' </summary>
    Public Function SaveAsStream(ByVal ImageID As Integer, ByRef Stream As System.IO.Stream, ByVal ImageFormat As DocumentFormat, ByVal EncoderParameter As Integer) As TorreZoStatus

        If CheckLicenseImageProc() = False Then
            m_Stat = TorreZoStatus.InvalidLicense
            SaveAsStream = m_Stat
            Exit Function
        End If
        If (ImageID <> 0) Then
            ' Both trailing flags are passed as False to modMain's wider SaveAsStream.
            m_Stat = modMain.SaveAsStream(ImageID, Stream, ImageFormat, EncoderParameter, False, False)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If

        SaveAsStream = m_Stat

    End Function


    ''' <summary>
    ''' Returns the encoded image as a string. The status is not returned; callers must read m_Stat
    ''' instead.
    ''' </summary>
    Public Function SaveAsString(ByVal ImageID As Integer, ByVal ImageFormat As DocumentFormat, ByVal EncoderParameter As Integer) As String

        Dim Str As String
        Str = ""

        If CheckLicenseImageProc() = False Then
            m_Stat = TorreZoStatus.InvalidLicense
            ' With an invalid license, or an ID of 0, the caller gets an empty string, so an empty
            ' result alone does not tell these failures apart from a real result.
            SaveAsString = ""
            Exit Function
        End If


        If (ImageID <> 0) Then
            m_Stat = modMain.SaveAsString(ImageID, Str, ImageFormat, EncoderParameter)
        Else
            m_Stat = TorreZoStatus.GenericError
        End If
        SaveAsString = Str
    End Function

    ''' <summary>
    ''' Creates a GDI bitmap handle from the image. Release it with ReleaseHBitmap, which frees it
    ''' through GDI DeleteObject.
    ''' </summary>
    Public Function GetHBitmapFromTorreZoImage(ByVal ImageID As Integer) As IntPtr

        Dim HBitmap As IntPtr
        If CheckLicenseImageProc() = False Then
            m_Stat = TorreZoStatus.InvalidLicense
            GetHBitmapFromTorreZoImage = IntPtr.Zero
            Exit Function
        End If

        ' If creation fails, HBitmap keeps its default IntPtr.Zero, and the failure is only
        ' visible in m_Stat.
        m_Stat = modMain.CreateHBITMAPFromBitmap(ImageID, HBitmap, 0)
        GetHBitmapFromTorreZoImage = HBitmap

    End Function


    ''' <summary>
    ''' Creates an icon handle from the image. Release it with ReleaseHICON, which calls the user32
    ''' DestroyIcon function declared below.
    ''' </summary>
    Public Function GetHICONFromTorreZoImage(ByVal ImageID As Integer) As IntPtr

        Dim HICON As IntPtr
        If CheckLicenseImageProc() = False Then
            m_Stat = TorreZoStatus.InvalidLicense
            GetHICONFromTorreZoImage = IntPtr.Zero
            Exit Function
        End If

        m_Stat = modMain.CreateHICONFromBitmap(ImageID, HICON)
        GetHICONFromTorreZoImage = HICON

    End Function


    ''' <summary>
    ''' Neither this method nor ReleaseHICON checks the license or updates m_Stat.
    ''' </summary>
    Public Sub ReleaseHBitmap(ByVal HBitmap As IntPtr)

        modGdi32.DeleteObject(HBitmap)

    End Sub


    Public Sub ReleaseHICON(ByVal HICON As IntPtr)

        DestroyIconHandle(HICON)

    End Sub

    ''' <summary>
    ''' Maps the user32 DestroyIcon export under a private name for use by ReleaseHICON.
    ''' </summary>
    Private Declare Function DestroyIconHandle Lib "user32.dll" Alias "DestroyIcon" (ByVal hIcon As IntPtr) As Boolean

    ''' <summary>
    ''' Set by TwainAcquireToTorreZoImage so TwainAcquireToDib hands RAW buffers back to it.
    ''' </summary>
    Private m_TwainAcceptRaw As Boolean

    ''' <summary>
    ''' The returned DC is released with ReleaseTorreZoImageDC.
    ''' </summary>
    Public Function GetDCFromTorreZoImage(ByVal ImageID As Integer) As IntPtr

        ' Filled ByRef by modMain.GetImageDC; it stays IntPtr.Zero if no DC is produced.
        Dim lngHDC As IntPtr

        If CheckLicenseImageProc() = False Then
            m_Stat = TorreZoStatus.InvalidLicense
            GetDCFromTorreZoImage = IntPtr.Zero
            Exit Function
        End If

        m_Stat = modMain.GetImageDC(ImageID, lngHDC)
        GetDCFromTorreZoImage = lngHDC

    End Function


    ''' <summary>
    ''' Returns a System.Drawing.Graphics over the Bitmap that modMain.GetGdiplusBitmap returns for
    ''' the image. Graphics is IDisposable, so the caller should dispose it when drawing is done.
    ''' </summary>
    Public Function GetGraphicsFromTorreZoImage(ByVal ImageID As Integer) As System.Drawing.Graphics

        If CheckLicenseImageProc() = False Then
            m_Stat = TorreZoStatus.InvalidLicense
            GetGraphicsFromTorreZoImage = Nothing
            Exit Function
        End If

        ' Unlike the handle getters above, this method rejects ID 0 before calling modMain.
        If ImageID = 0 Then
            GetGraphicsFromTorreZoImage = Nothing
            m_Stat = TorreZoStatus.InvalidParameter
            Exit Function
        End If
        ' m_Stat is not set on this success path, so it still holds the value from the last call
        ' that set it.
        GetGraphicsFromTorreZoImage = Graphics.FromImage(modMain.GetGdiplusBitmap(ImageID))

    End Function


    ''' <summary>
    ''' Pairs with GetDCFromTorreZoImage. It returns the status directly and does not write m_Stat.
    ''' </summary>
    Public Function ReleaseTorreZoImageDC(ByVal hdc As IntPtr) As TorreZoStatus

        Dim Result As TorreZoStatus

        Result = modMain.ReleaseImageDC(hdc)
        ReleaseTorreZoImageDC = Result

    End Function


    ''' <summary>
    ''' Produces a DIB memory handle for the image. ReleaseDib frees it with GlobalFree.
    ''' </summary>
    Public Function GetDibFromTorreZoImage(ByVal ImageID As Integer) As IntPtr

        Dim lngHSAVE As IntPtr

        If CheckLicenseImageProc() = False Then
            m_Stat = TorreZoStatus.InvalidLicense
            GetDibFromTorreZoImage = IntPtr.Zero
            Exit Function
        End If

        m_Stat = modMain.DibFromTorreZoImage(ImageID, lngHSAVE)
        GetDibFromTorreZoImage = lngHSAVE

    End Function


    Public Sub ReleaseDib(ByVal Dib As IntPtr)

        modWinapi.GlobalFree(Dib)

    End Sub


    ''' <summary>
    ''' If the license check fails, the function value is never assigned, so VB returns IntPtr.Zero.
    ''' </summary>
    Public Function GetGdiplusImageFromTorreZoImage(ByVal ImageID As Integer) As IntPtr

        If CheckLicenseImageProc() = False Then
            m_Stat = TorreZoStatus.InvalidLicense
            Exit Function
        End If
        GetGdiplusImageFromTorreZoImage = modMain.GetGdiplusImage(ImageID)

    End Function


    ''' <summary>
    ''' If the license check fails, the result is never assigned, so the function returns Nothing.
    ''' </summary>
    Public Function GetBitmapFromTorreZoImage(ByVal ImageID As Integer) As System.Drawing.Bitmap

        If CheckLicenseImageProc() = False Then
            m_Stat = TorreZoStatus.InvalidLicense
            Exit Function
        End If
        GetBitmapFromTorreZoImage = modMain.GetGdiplusBitmap(ImageID)

    End Function


    ''' <summary>
    ''' Makes a thumbnail of Width by Height pixels and returns its ID, or 0 on failure. The
    ''' thumbnail's resolution is scaled so that it keeps the source's physical size.
    ''' </summary>
    Public Function CreateThumbnail(ByVal ImageID As Integer, ByVal Width As Integer, ByVal Height As Integer) As Integer

        Dim SrcHRes As Single
        Dim SrcVRes As Single
        Dim ThumbID As Integer
        Dim SrcWidth As Integer, SrcHeight As Integer

        If CheckLicenseImageProc() = False Then
            m_Stat = TorreZoStatus.InvalidLicense
            ' The result is never assigned before this exit, so the function returns 0.
            Exit Function
        End If
        ThumbID = 0

        If ImageID <> 0 Then
            'thumb res
            modMain.GetVerticalResolution(ImageID, SrcVRes)
            modMain.GetHorizontalResolution(ImageID, SrcHRes)
            'build thumb
            modMain.GetWidth(ImageID, SrcWidth)
            modMain.GetHeight(ImageID, SrcHeight)
            m_Stat = modMain.GetImageThumbnail(ImageID, Width, Height, ThumbID)
            If m_Stat = TorreZoStatus.OK Then
                ' The resolution is divided by the shrink factor. For example, a 2500-pixel-wide
                ' source at 300 dpi with Width 300 gives 300 / (2500/300) = 36 dpi. VB's /
                ' operator divides in floating point, so the fractional ratio is kept. The
                ' calculation uses the requested Width and Height.
                modMain.SetResolution(ThumbID, SrcHRes / (SrcWidth / Width), SrcVRes / (SrcHeight / Height), True)
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        CreateThumbnail = ThumbID

    End Function


    ''' <summary>
    ''' High-quality thumbnail: resamples to exactly Width by Height with bicubic interpolation into
    ''' a new 24-bit RGB image, and returns its ID or 0.
    ''' </summary>
    Public Function CreateThumbnailHQ(ByVal ImageID As Integer, ByVal Width As Integer, ByVal Height As Integer) As Integer

        Dim ThumbID As Integer

        If CheckLicenseImageProc() = False Then
            m_Stat = TorreZoStatus.InvalidLicense
            Exit Function
        End If
        ThumbID = 0

        If ImageID <> 0 Then
            m_Stat = GetResizedTorreZoImageInternal(ImageID, ThumbID, Width, Height, System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic, System.Drawing.Imaging.PixelFormat.Format24bppRgb, False)
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If

        CreateThumbnailHQ = ThumbID

    End Function


    ''' <summary>
    ''' This overload gives BackColor to modMain.CreateThumbnailHQ. It does not test for ID 0 itself
    ''' and leaves that case to modMain.
    ''' </summary>
    Public Function CreateThumbnailHQ(ByVal ImageID As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal BackColor As System.Drawing.Color) As Integer

        Dim ThumbID As Integer

        If CheckLicenseImageProc() = False Then
            m_Stat = TorreZoStatus.InvalidLicense
            Exit Function
        End If

        m_Stat = modMain.CreateThumbnailHQ(ImageID, ThumbID, Width, Height, BackColor)
        CreateThumbnailHQ = ThumbID

    End Function


    ''' <summary>
    ''' Only stores the flag in m_PreserveTags.
    ''' </summary>
    Public Sub TagsSetPreserve(ByVal Preserve As Boolean)

        m_PreserveTags = Preserve

    End Sub


    ''' <summary>
    ''' Returns the number of metadata tags and sets m_Stat. Tag positions across this class are
    ''' 1-based, from 1 to this count.
    ''' </summary>
    Public Function TagCount(ByVal ImageID As Integer) As Integer

        ' Named with a suffix because inside a function VB would take a bare TagCount to mean the
        ' function's return value.
        Dim TagCount_Renamed As Integer
        TagCount_Renamed = 0
        m_Stat = modMain.TagsCount(ImageID, TagCount_Renamed)
        TagCount = TagCount_Renamed

    End Function


    Public Function IPTCCount(ByVal ImageID As Integer) As Integer

        Dim TagCount As Integer
        TagCount = 0
        m_Stat = modMain.IPTCCount(ImageID, TagCount)
        IPTCCount = TagCount

    End Function


    ''' <summary>
    ''' Removes the tag at 1-based position TagNo. The position is turned into the tag's ID, and the
    ''' tag is removed by that ID.
    ''' </summary>
    Public Function TagDelete(ByVal ImageID As Integer, ByVal TagNo As Integer) As TorreZoStatus

        Dim intCount As Integer
        intCount = TagCount(ImageID)

        ' Positions of 0, negative positions and positions past the count give PropertyNotFound
        ' without touching the image.
        If TagNo <= intCount And TagNo > 0 Then
            Dim Item As cGDIPPropertyItem
            Item = modMain.PropertyItem(ImageID, TagNo, intCount)
            Dim TagID As Integer
            TagID = Item.ID
            m_Stat = modMain.RemovePropertyItem(ImageID, TagID)
        Else
            m_Stat = TorreZoStatus.PropertyNotFound
        End If
        TagDelete = m_Stat

    End Function


    ''' <summary>
    ''' Deletes every tag by removing position 1 once for each tag counted at the start. Each
    ''' removal shifts the remaining tags forward, so repeatedly taking the first tag never goes
    ''' past the shrinking count.
    ''' </summary>
    Public Function TagDeleteAll(ByVal ImageID As Integer) As TorreZoStatus

        Dim intCount As Integer
        Dim i As Integer
        intCount = TagCount(ImageID)

        For i = 1 To intCount
            TagDelete(ImageID, 1)
        Next
        ' Returns the status of the last deletion. With zero tags, it returns whatever TagCount
        ' left in m_Stat.
        TagDeleteAll = m_Stat

    End Function


    ''' <summary>
    ''' Returns the ID of the tag at a 1-based position. An ID of 0 or an out-of-range position
    ''' gives 0.
    ''' </summary>
    Public Function TagGetID(ByVal ImageID As Integer, ByVal TagNo As Integer) As Tags

        Dim Item As cGDIPPropertyItem
        Dim intCount As Integer
        Dim TagID As Integer

        If ImageID <> 0 Then
            intCount = TagCount(ImageID)

            If TagNo <= intCount And TagNo > 0 Then
                Item = modMain.PropertyItem(ImageID, TagNo, intCount)
                TagID = Item.ID
            Else
                TagID = 0
            End If
        Else
            TagID = 0
        End If
        TagGetID = TagID

    End Function


    Public Function IPTCGetID(ByVal ImageID As Integer, ByVal TagNo As Integer) As IPTCTags

        Dim tmpID As IPTCTags
        tmpID = 0
        m_Stat = modMain.IPTCGetID(ImageID, TagNo, tmpID)
        IPTCGetID = tmpID

    End Function


    Public Function IPTCGetLength(ByVal ImageID As Integer, ByVal TagNo As Integer) As Integer

        Dim Length As Integer
        Length = 0
        m_Stat = modMain.IPTCGetLength(ImageID, TagNo, Length)
        IPTCGetLength = Length

    End Function


    ''' <summary>
    ''' Returns the tag's data length from its property item, or 0 for ID 0 or an out-of-range
    ''' position.
    ''' </summary>
    Public Function TagGetLength(ByVal ImageID As Integer, ByVal TagNo As Integer) As Integer

        Dim Item As cGDIPPropertyItem
        Dim intCount As Integer
        Dim TagLength As Integer

        If ImageID <> 0 Then
            intCount = TagCount(ImageID)

            If TagNo <= intCount And TagNo > 0 Then
                Item = modMain.PropertyItem(ImageID, TagNo, intCount)
                TagLength = Item.Length
            Else
                TagLength = 0
            End If
        Else
            TagLength = 0
        End If

        TagGetLength = TagLength

    End Function


    ''' <summary>
    ''' Returns the tag's name, or an empty string when the image ID or the position is invalid.
    ''' </summary>
    Public Function TagGetName(ByVal ImageID As Integer, ByVal TagNo As Integer) As String

        Dim Item As cGDIPPropertyItem
        Dim intCount As Integer
        Dim TagName As String

        TagName = ""

        If ImageID <> 0 Then
            intCount = TagCount(ImageID)

            If TagNo <= intCount And TagNo > 0 Then
                Item = modMain.PropertyItem(ImageID, TagNo, intCount)
                TagName = Item.GetName
            End If
        End If

        TagGetName = TagName

    End Function


    ''' <summary>
    ''' Out-of-range positions and ID 0 both give TagTypeUndefined, the same value an undefined-type
    ''' tag would report.
    ''' </summary>
    Public Function TagGetType(ByVal ImageID As Integer, ByVal TagNo As Integer) As TagType

        Dim Item As cGDIPPropertyItem
        Dim intCount As Integer
        Dim TagT As TagType

        If ImageID <> 0 Then
            intCount = TagCount(ImageID)

            If TagNo <= intCount And TagNo > 0 Then
                Item = modMain.PropertyItem(ImageID, TagNo, intCount)
                TagT = Item.ItemType
            Else
                TagT = TagType.TagTypeUndefined
            End If
        Else
            TagT = TagType.TagTypeUndefined
        End If
        TagGetType = TagT

    End Function


    Public Function IPTCGetType(ByVal ImageID As Integer, ByVal TagNo As Integer) As TagType

        Dim Tmp As TagType
        Tmp = 0
        m_Stat = modMain.IPTCGetType(ImageID, TagNo, Tmp)
        IPTCGetType = Tmp

    End Function


    ''' <summary>
    ''' Unlike the other tag getters, this one calls modMain directly without a range check and does
    ''' not set m_Stat.
    ''' </summary>
    Public Function TagGetValueString(ByVal ImageID As Integer, ByVal TagNo As Integer) As String

        Dim tmpstr As String
        tmpstr = modMain.TagGetValueString(ImageID, TagNo)
        TagGetValueString = tmpstr

    End Function


    Public Function IPTCGetValueString(ByVal ImageID As Integer, ByVal TagNo As Integer) As String

        Dim strTag As String
        strTag = ""
        m_Stat = modMain.IPTCGetValueString(ImageID, TagNo, strTag)
        IPTCGetValueString = strTag

    End Function


    ''' <summary>
    ''' Copies the raw bytes of the tag at position TagNo into arTagData and returns the number of
    ''' bytes. It returns 0 and leaves arTagData untouched when the position is invalid.
    ''' </summary>
    Public Function TagGetValueBytes(ByVal ImageID As Integer, ByVal TagNo As Integer, ByRef arTagData() As Byte) As Integer

        Dim Item As cGDIPPropertyItem
        Dim TagCount As Integer
        Dim NbElement As Integer

        NbElement = 0

        If ImageID <> 0 Then
            ' This calls modMain.TagsCount directly rather than the TagCount method, so m_Stat is
            ' not changed here. The local variable TagCount hides the method inside this function.
            modMain.TagsCount(ImageID, TagCount)
            If TagNo <= TagCount And TagNo > 0 Then
                Item = modMain.PropertyItem(ImageID, TagNo, TagCount)
                Item.GetDataB(arTagData)
                NbElement = arTagData.Length
            End If
        End If

        TagGetValueBytes = NbElement

    End Function


    ''' <summary>
    ''' Fills arTagData with the IPTC tag's bytes and returns the same tag as a string. m_Stat ends
    ''' up with the byte call's status, because it overwrites the string call's status.
    ''' </summary>
    Public Function IPTCGetValueBytes(ByVal ImageID As Integer, ByVal TagNo As Integer, ByRef arTagData() As Byte) As String

        Dim strTag As String
        strTag = ""
        m_Stat = modMain.IPTCGetValueString(ImageID, TagNo, strTag)
        m_Stat = modMain.IPTCGetValueBytes(ImageID, TagNo, arTagData)
        IPTCGetValueBytes = strTag

    End Function


    Public Function TagSetValueBytes(ByVal ImageID As Integer, ByVal TagID As Tags, ByVal TagType As TagType, ByRef arTagData() As Byte) As TorreZoStatus

        m_Stat = modMain.TagsSetValueB(ImageID, TagID, TagType, arTagData, True)
        TagSetValueBytes = m_Stat

    End Function


    ''' <summary>
    ''' Picks the modMain setter that matches TagType and passes the string data to it.
    ''' </summary>
    Public Function TagSetValueString(ByVal ImageID As Integer, ByVal TagID As Tags, ByVal TagType As TagType, ByVal TagData As String) As TorreZoStatus

        Select Case TagType
            Case TagType.TagTypeASCII
                m_Stat = modMain.TagSetString(ImageID, TagID, TagData, True)
            Case TagType.TagTypeByte
                m_Stat = modMain.TagSetByte(ImageID, TagID, TagData, True)
            Case TagType.TagTypeLong
                m_Stat = modMain.TagSetLong(ImageID, TagID, TagData, True, False)
            Case TagType.TagTypeShort
                m_Stat = modMain.TagSetShort(ImageID, TagID, TagData, True)
            Case TagType.TagTypeRational
                m_Stat = modMain.TagSetRational(ImageID, TagID, TagData, True, False)
            ' Tag types other than the five listed are rejected with InvalidParameter, and the
            ' image is not changed.
            Case Else
                m_Stat = TorreZoStatus.InvalidParameter
        End Select
        TagSetValueString = m_Stat

    End Function


    ''' <summary>
    ''' Starts a file-backed PDF with optional PDF/A and no encryption. It returns the new PDF ID,
    ''' or 0 on failure.
    ''' </summary>
    Public Function TwainPdfStart(ByVal FilePath As String, ByVal PDFA As Boolean, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String) As Integer

        Return TwainPdfStart(cPDF.PdfOutputMode.PdfOutputModeFile, Nothing, FilePath, PDFA, Title, Author, Subject, Keywords, Creator, PdfEncryption.PdfEncryptionNone, PdfRight.PdfRightUndefined, "", "")

    End Function


    ''' <summary>
    ''' Starts a file-backed PDF with encryption and rights. PDF/A is always off in this overload.
    ''' </summary>
    Public Function TwainPdfStart(ByVal FilePath As String, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String, ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As Integer

        Return TwainPdfStart(cPDF.PdfOutputMode.PdfOutputModeFile, Nothing, FilePath, False, Title, Author, Subject, Keywords, Creator, Encryption, Rights, UserPassword, OwnerPassword)

    End Function


    ''' <summary>
    ''' Same as the first file overload, but the PDF is written to the caller's stream and the file
    ''' path is empty.
    ''' </summary>
    Public Function TwainPdfStartStream(ByRef PDFStream As System.IO.Stream, ByVal PDFA As Boolean, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String) As Integer

        Return TwainPdfStart(cPDF.PdfOutputMode.PdfOutputModeStream, PDFStream, "", PDFA, Title, Author, Subject, Keywords, Creator, PdfEncryption.PdfEncryptionNone, PdfRight.PdfRightUndefined, "", "")

    End Function


    Public Function TwainPdfStartStream(ByRef PDFStream As System.IO.Stream, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String, ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As Integer

        Return TwainPdfStart(cPDF.PdfOutputMode.PdfOutputModeStream, PDFStream, "", False, Title, Author, Subject, Keywords, Creator, Encryption, Rights, UserPassword, OwnerPassword)

    End Function


    ''' <summary>
    ''' Allocates the next PDF ID, creates an A4 portrait builder with JPEG quality 75, and opens
    ''' its output. For example, with 2 builders already made, the count becomes 3 and the array is
    ''' resized to upper bound 3. The builder goes into index 2, and ID 3 is returned.
    ''' </summary>
    Private Function TwainPdfStart(ByVal OutputMode As PdfOutputMode, ByRef StreamOut As System.IO.Stream, ByVal FilePath As String, ByVal PDFA As Boolean, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String, ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As Integer

        Dim PDFID As Integer
        m_PDFCreatorObjects = m_PDFCreatorObjects + 1
        PDFID = m_PDFCreatorObjects
        ' ReDim Preserve keeps existing builders. The upper bound equals the count, so index
        ' count-1 always exists for the new builder.
        ReDim Preserve m_arPDFCreator(m_PDFCreatorObjects)
        m_arPDFCreator(m_PDFCreatorObjects - 1) = New cPDF
        m_arPDFCreator(PDFID - 1).PaperSize = cPDF.pdfPaperSize.pdfA4
        m_arPDFCreator(PDFID - 1).Orientation = PdfPageOrientation.PdfPageOrientationPortrait 'PAGESIZE_PORTRAIT
        m_arPDFCreator(PDFID - 1).JpegQuality = 75
        ' NewPdfFile receives the owner password before the user password, which is the reverse of
        ' this method's parameter order.
        m_Stat = m_arPDFCreator(PDFID - 1).NewPdfFile(OutputMode, StreamOut, FilePath, Title, Author, Subject, Keywords, Creator, PDFA, Encryption, Rights, OwnerPassword, UserPassword)

        ' On failure the slot is cleared and the count is rolled back, so the next start reuses
        ' this ID. The original status is replaced by CanNotCreateFile, and the function returns
        ' 0.
        If m_Stat <> TorreZoStatus.OK Then
            PDFID = 0
            m_arPDFCreator(m_PDFCreatorObjects - 1) = Nothing
            m_PDFCreatorObjects = m_PDFCreatorObjects - 1
            m_Stat = TorreZoStatus.CanNotCreateFile
        End If
        TwainPdfStart = PDFID

    End Function


    ''' <summary>
    ''' Adds the image to the PDF and puts it on a new page sized to the image's physical
    ''' dimensions.
    ''' </summary>
    Public Function TwainAddTorreZoImageToPdf(ByVal PdfID As Integer, ByVal ImageID As Integer) As TorreZoStatus

        ' PdfID must be 1..m_PDFCreatorObjects and not stopped, and ImageID nonzero, else InvalidParameter.
        If ImageID <> 0 AndAlso PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects AndAlso m_arPDFCreator(PdfID - 1) IsNot Nothing Then

            Dim LastImageID As Integer
            ' PdfAddImage returns the builder's index for the added image, and 0 means the add
            ' failed.
            LastImageID = m_arPDFCreator(PdfID - 1).PdfAddImage(ImageID, 2, False)

            m_Stat = IIf(LastImageID <> 0, TorreZoStatus.OK, TorreZoStatus.PdfErrorAddingImage)
            If m_Stat = TorreZoStatus.OK Then
                'new page
                'this calculus is made because the image must be drawn with its resolution
                m_arPDFCreator(PdfID - 1).BeginPage()
                ' PDF units are points, at 72 per inch, so the page size is pixels * 72 / dpi. For
                ' example, 2480 pixels at 300 dpi gives 595.2 points.
                m_arPDFCreator(PdfID - 1).PaperWidth = m_arPDFCreator(PdfID - 1).ImageWidth(LastImageID) * 72 / m_arPDFCreator(PdfID - 1).ImageResX(LastImageID)
                m_arPDFCreator(PdfID - 1).PaperHeight = m_arPDFCreator(PdfID - 1).ImageHeight(LastImageID) * 72 / m_arPDFCreator(PdfID - 1).ImageResY(LastImageID)
                ' The image is drawn from the page origin at the full page size, so it fills the
                ' page with no margin.
                m_arPDFCreator(PdfID - 1).DrawImg(LastImageID, 0, 0, m_arPDFCreator(PdfID - 1).PaperWidth, m_arPDFCreator(PdfID - 1).PaperHeight)
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If

        TwainAddTorreZoImageToPdf = m_Stat

    End Function


    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
    Public Function TwainPdfStop(ByVal PdfID As Integer) As TorreZoStatus

        ' An ID outside 1..m_PDFCreatorObjects, or already stopped, gives TwainPdfMustBeCreatedFirst.
        If PdfID > 0 AndAlso PdfID <= m_PDFCreatorObjects AndAlso m_arPDFCreator(PdfID - 1) IsNot Nothing Then
            Dim PageNo As Integer
            ' The image count and path are read before closing, because the slot is cleared right
            ' after ClosePDFFile.
            PageNo = m_arPDFCreator(PdfID - 1).ImageCount
            Dim PDFPath As String
            PDFPath = m_arPDFCreator(PdfID - 1).PDFGetPath
            m_Stat = m_arPDFCreator(PdfID - 1).ClosePDFFile()
            m_arPDFCreator(PdfID - 1) = Nothing
            ' A PDF with no images is deleted after closing. Any error from the delete is
            ' swallowed, and m_Stat keeps the close status.
            If PageNo = 0 Then 'no page inserted
                Try
                    Kill(PDFPath)
                Catch
                End Try
            End If
        Else
            m_Stat = TorreZoStatus.TwainPdfMustBeCreatedFirst
        End If
        TwainPdfStop = m_Stat

    End Function


    ''' <summary>
    ''' Follows the same allocation, defaults and rollback on failure as the private TwainPdfStart,
    ''' and shares the same m_arPDFCreator array and ID counter.
    ''' </summary>
    Private Function PdfOCRStart(ByVal OutputMode As PdfOutputMode, ByRef StreamOut As System.IO.Stream, ByVal FilePath As String, ByVal PDFA As Boolean, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String, ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As Integer

        Dim PDFID As Integer
        m_PDFCreatorObjects = m_PDFCreatorObjects + 1
        PDFID = m_PDFCreatorObjects
        ReDim Preserve m_arPDFCreator(m_PDFCreatorObjects)
        m_arPDFCreator(m_PDFCreatorObjects - 1) = New cPDF
        m_arPDFCreator(PDFID - 1).PaperSize = cPDF.pdfPaperSize.pdfA4
        m_arPDFCreator(PDFID - 1).Orientation = PdfPageOrientation.PdfPageOrientationPortrait 'PAGESIZE_PORTRAIT
        m_arPDFCreator(PDFID - 1).JpegQuality = 75
        m_Stat = m_arPDFCreator(PDFID - 1).NewPdfFile(OutputMode, StreamOut, FilePath, Title, Author, Subject, Keywords, Creator, PDFA, Encryption, Rights, OwnerPassword, UserPassword)

        If m_Stat <> TorreZoStatus.OK Then
            PDFID = 0
            m_arPDFCreator(m_PDFCreatorObjects - 1) = Nothing
            m_PDFCreatorObjects = m_PDFCreatorObjects - 1
            m_Stat = TorreZoStatus.CanNotCreateFile
        End If
        PdfOCRStart = PDFID

    End Function


    ''' <summary>
    ''' Returns how many values modGdTwain loads for the capability queried here. It returns 0 when
    ''' the TWAIN layer cannot be enabled.
    ''' </summary>
    Public Function TwainGetAvailableBarCodeTypeCount() As Integer

        Dim NbCaps As Integer
        NbCaps = 0

        If EnableGdTWAIN() = True Then
            NbCaps = modGdTwain.GDTWAIN_LoadCapValuesN(4408, 1)
        End If
        TwainGetAvailableBarCodeTypeCount = NbCaps

    End Function

    ''' <summary>
    ''' Returns the 1-based entry from the same capability list. The list is reloaded on every call.
    ''' </summary>
    Public Function TwainGetAvailableBarCodeTypeNo(ByVal Number As Integer) As TwainBarCodeType

        Dim NbCaps As Integer
        Dim Value As Double
        NbCaps = 0
        Value = -1
        If EnableGdTWAIN() = True Then
            NbCaps = modGdTwain.GDTWAIN_LoadCapValuesN(4408, 1)
        End If
        ' Out-of-range numbers keep Value at -1, which is then cast to TwainBarCodeType like any
        ' other value.
        If NbCaps >= Number And Number > 0 Then
            Value = modGdTwain.GDTWAIN_GetCapValueFromIdx(Number - 1)
        End If
        TwainGetAvailableBarCodeTypeNo = CType(Value, TwainBarCodeType)

    End Function


    ''' <summary>
    ''' Returns the count of barcodes that modGdTwain reports for the last acquisition. The getters
    ''' below accept BarCodeNo from 1 to this count.
    ''' </summary>
    Public Function TwainBarCodeGetCount() As Integer

        Dim Ret As Integer
        Ret = modGdTwain.GDTWAIN_BarCodeCount()
        TwainBarCodeGetCount = Ret

    End Function

    ''' <summary>
    ''' Each barcode getter queries the count again, checks the 1-based number, and passes the
    ''' 0-based index to modGdTwain.
    ''' </summary>
    Public Function TwainBarCodeGetValue(ByVal BarCodeNo As Integer) As String

        Dim Nb As Integer
        Nb = TwainBarCodeGetCount()

        If Nb >= BarCodeNo And BarCodeNo > 0 Then
            Dim Ret As IntPtr
            Ret = modGdTwain.GDTWAIN_BarCodeValue(BarCodeNo - 1)
            ' The barcode text comes back as a native string pointer and is converted by
            ' modHelper.PtrToStr.
            TwainBarCodeGetValue = modHelper.PtrToStr(Ret)
        Else
            TwainBarCodeGetValue = ""
        End If

    End Function

    Public Function TwainBarCodeGetType(ByVal BarCodeNo As Integer) As TwainBarCodeType

        Dim Nb As Integer
        Dim Ret As Integer
        Nb = TwainBarCodeGetCount()

        If Nb >= BarCodeNo And BarCodeNo > 0 Then
            Ret = modGdTwain.GDTWAIN_BarCodeType(BarCodeNo - 1)
            TwainBarCodeGetType = CType(Ret, TwainBarCodeType)
        Else
            ' Out-of-range numbers return TWBT_3OF9, the same value a real barcode of that type
            ' would return.
            TwainBarCodeGetType = TwainBarCodeType.TWBT_3OF9
        End If

    End Function

    Public Function TwainBarCodeGetXPos(ByVal BarCodeNo As Integer) As Integer

        Dim Ret As Integer
        Dim Nb As Integer
        Ret = 0
        Nb = TwainBarCodeGetCount()

        If Nb >= BarCodeNo And BarCodeNo > 0 Then
            Ret = modGdTwain.GDTWAIN_BarCodeX(BarCodeNo - 1)
        End If
        TwainBarCodeGetXPos = Ret

    End Function

    Public Function TwainBarCodeGetYPos(ByVal BarCodeNo As Integer) As Integer

        Dim Ret As Integer
        Dim Nb As Integer
        Ret = 0
        Nb = TwainBarCodeGetCount()

        If Nb >= BarCodeNo And BarCodeNo > 0 Then
            Ret = modGdTwain.GDTWAIN_BarCodeY(BarCodeNo - 1)
        End If
        TwainBarCodeGetYPos = Ret

    End Function

    ''' <summary>
    ''' Returns -1 for out-of-range numbers, while the position getters above return 0.
    ''' </summary>
    Public Function TwainBarCodeGetConfidence(ByVal BarCodeNo As Integer) As Integer

        Dim Ret As Integer
        Dim Nb As Integer
        Ret = -1
        Nb = TwainBarCodeGetCount()

        If Nb >= BarCodeNo And BarCodeNo > 0 Then 'in valid range
            Ret = modGdTwain.GDTWAIN_BarCodeConfidence(BarCodeNo - 1)
        End If
        TwainBarCodeGetConfidence = Ret

    End Function

    Public Function TwainBarCodeGetRotation(ByVal BarCodeNo As Integer) As TwainBarCodeRotation

        Dim Nb As Integer
        Nb = TwainBarCodeGetCount()

        If Nb >= BarCodeNo And BarCodeNo > 0 Then
            Dim Ret As Integer
            Ret = modGdTwain.GDTWAIN_BarCodeRotation(BarCodeNo - 1)
            TwainBarCodeGetRotation = CType(Ret, TwainBarCodeRotation)
        Else
            ' Out-of-range numbers return TWBCOR_ROT0.
            TwainBarCodeGetRotation = TwainBarCodeRotation.TWBCOR_ROT0
        End If

    End Function


    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
    Public Function TwainAcquireToTorreZoImage(ByVal HANDLE As IntPtr) As Integer

        Dim tmpID As Integer
        Dim BitmapMemory As IntPtr
        Dim pxFormat As System.Drawing.Imaging.PixelFormat

        If CheckLicenseTwain() = False Then
            m_Stat = TorreZoStatus.InvalidLicense
            TwainAcquireToTorreZoImage = 0
            Exit Function
        End If

        tmpID = 0
        ' The flag is raised only for this call, so TwainAcquireToDib keeps RAW buffers instead of
        ' freeing them. It is lowered again straight after the call.
        m_TwainAcceptRaw = True
        BitmapMemory = TwainAcquireToDib(HANDLE)
        m_TwainAcceptRaw = False

        If modGdTwain.GDTWAIN_LastTransferMode() <> TwainTransferMode.TWSX_FILE Then
            If BitmapMemory <> IntPtr.Zero Then
                ' A non-RAW result is a GDI DIB. A RAW result is bare pixel data that needs the
                ' width, height, stride and bit depth reported by modGdTwain.
                If modGdTwain.GDTWAIN_LastDibIsRAW() = 0 Then
                    m_Stat = modMain.LoadFromGdiDib(tmpID, BitmapMemory, True, True)
                Else

                    ' Maps the RAW bit depth to a GDI+ pixel format. pxFormat starts at 0, which
                    ' is PixelFormat.Undefined, so a depth not listed here skips bitmap creation.
                    Select Case modGdTwain.GDTWAIN_LastRAWBPP()
                        Case 1
                            pxFormat = System.Drawing.Imaging.PixelFormat.Format1bppIndexed
                        Case 4
                            pxFormat = System.Drawing.Imaging.PixelFormat.Format4bppIndexed
                        Case 8
                            pxFormat = System.Drawing.Imaging.PixelFormat.Format8bppIndexed
                        Case 16
                            pxFormat = System.Drawing.Imaging.PixelFormat.Format16bppRgb555
                        Case 24
                            pxFormat = System.Drawing.Imaging.PixelFormat.Format24bppRgb
                        Case 32
                            pxFormat = System.Drawing.Imaging.PixelFormat.Format32bppRgb
                        Case 48
                            pxFormat = System.Drawing.Imaging.PixelFormat.Format48bppRgb
                        Case 64
                            pxFormat = System.Drawing.Imaging.PixelFormat.Format64bppArgb
                    End Select

                    If pxFormat <> System.Drawing.Imaging.PixelFormat.Undefined Then
                        m_Stat = modMain.CreateBitmapFromScan0(modGdTwain.GDTWAIN_LastRAWWidth(), modGdTwain.GDTWAIN_LastRAWHeight(), modGdTwain.GDTWAIN_LastRAWStride(), pxFormat, BitmapMemory, tmpID, True, False)
                        If m_Stat = TorreZoStatus.OK Then
                            ' The resolution is copied from the RAW transfer, because the bare
                            ' buffer does not carry it.
                            modMain.SetResolution(tmpID, modGdTwain.GDTWAIN_LastRAWResX(), modGdTwain.GDTWAIN_LastRAWResY(), False)
                        End If
                    End If
                End If

                ' The native buffer is freed only when building the image failed. On success it is
                ' not freed here.
                If m_Stat <> TorreZoStatus.OK Then
                    modGdTwain.GDTWAIN_FreeNative(BitmapMemory)
                End If
            Else
                m_Stat = TorreZoStatus.TwainError
            End If
        Else
            ' File transfer: m_Stat still holds TwainInvalidTransferMode from TwainAcquireToDib,
            ' and it changes only in the branches below.
            If modGdTwain.GDTWAIN_UserClosedSource() Then
                m_Stat = TorreZoStatus.TwainTransferCanceled
            ElseIf modGdTwain.GDTWAIN_XferFail() Then
                m_Stat = TorreZoStatus.TwainTransferError
            Else
                ' m_TwainFilePath was set by TwainAcquireToDib to the source's transfer path with
                ' "_" appended.
                tmpID = CreateGdPictureImageFromFile(m_TwainFilePath)
                ' The status tested here is the one in m_Stat after the load.
                If m_Stat = TorreZoStatus.OK Then modMain.ForceRemoveFileSource(tmpID, m_TwainFilePath)
            End If
            Try
                ' The transferred file is deleted only when the load did not end OK. Errors from
                ' the delete are ignored.
                If m_Stat <> TorreZoStatus.OK And System.IO.File.Exists(m_TwainFilePath) Then
                    Kill(m_TwainFilePath)
                End If
            Catch
            End Try
        End If
        TwainAcquireToTorreZoImage = tmpID

    End Function


    ''' <summary>
    ''' Runs a TWAIN acquisition and returns a memory handle, or IntPtr.Zero. It also records the
    ''' file path for file transfers in m_TwainFilePath.
    ''' </summary>
    Public Function TwainAcquireToDib(ByVal HANDLE As IntPtr) As IntPtr

        Dim Ptr As IntPtr

        If CheckLicenseTwain() = False Then
            m_Stat = TorreZoStatus.InvalidLicense
            TwainAcquireToDib = IntPtr.Zero
            Exit Function
        End If

        If EnableGdTWAIN() = True Then
            modGdTwain.GDTWAIN_Unlock(12543, 69, 13343, 1343)

            Try

                ' Native transfer is forced only when a source is already open. Otherwise the
                ' transfer mode is left unchanged.
                If TwainGetState() = TwainStatus.TWAIN_SOURCE_OPEN Then
                    modGdTwain.GDTWAIN_SetTransferMode(TwainTransferMode.TWSX_NATIVE)
                End If
                ' A temporary path is set up in case the source uses file transfer. Paths longer
                ' than 255 characters are cut to their first 255.
                m_TwainFilePath = modHelper.GetNewTmpFile()
                If Len(m_TwainFilePath) > 255 Then
                    m_TwainFilePath = Mid(m_TwainFilePath, 1, 255)
                End If
                modGdTwain.GDTWAIN_SetFilePathTransfer(m_TwainFilePath)
                Ptr = modGdTwain.GDTWAIN_AcquireNative(HANDLE)

                If modGdTwain.GDTWAIN_LastTransferMode() <> TwainTransferMode.TWSX_FILE Then
                    If Ptr <> IntPtr.Zero Then
                        If modGdTwain.GDTWAIN_LastDibIsRAW() = 0 Then
                            m_Stat = TorreZoStatus.OK
                        Else
                            ' RAW buffers are freed here and rejected unless TwainAcquireToTorreZoImage
                            ' asked for them, so other callers only get non-RAW DIBs. A returned
                            ' handle is released with ReleaseDib, which also uses GlobalFree.
                            If m_TwainAcceptRaw Then
                                m_Stat = TorreZoStatus.OK
                            Else
                                modWinapi.GlobalFree(Ptr)
                                Ptr = IntPtr.Zero
                                m_Stat = TorreZoStatus.TwainInvalidTransferMode
                            End If
                        End If
                    Else
                        ' With no handle, the cause is found by checking in order: the user closed
                        ' the source, then a failed transfer, then a generic TwainError.
                        If modGdTwain.GDTWAIN_UserClosedSource() Then
                            m_Stat = TorreZoStatus.TwainTransferCanceled
                        ElseIf modGdTwain.GDTWAIN_XferFail() Then
                            m_Stat = TorreZoStatus.TwainTransferError
                        Else
                            m_Stat = TorreZoStatus.TwainError
                        End If
                    End If

                Else
                    ' File transfer gives no memory handle. The status TwainInvalidTransferMode
                    ' tells TwainAcquireToTorreZoImage to load from the path instead.
                    m_TwainFilePath = modHelper.PtrToStr(modGdTwain.GDTWAIN_GetFilePathTransfer()) & "_"
                    m_Stat = TorreZoStatus.TwainInvalidTransferMode
                End If
            Catch
                ' Any exception during acquisition becomes TwainError with a zero handle.
                m_Stat = TorreZoStatus.TwainError
                Ptr = IntPtr.Zero
            End Try
        Else
            m_Stat = TorreZoStatus.WrongGdTwainVersion
        End If
        TwainAcquireToDib = Ptr

    End Function
End Class
