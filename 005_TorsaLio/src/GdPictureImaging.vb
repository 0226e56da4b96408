' Exposes image-processing operations over integer image handles as a COM-visible class, turning
' each request into calls on native OMR routines or on the filter component m_Filters. Nearly
' every public method first clears the status with resetStatus, checks the image or the license,
' and converts the pixel format where the target routine needs it. It then stores the outcome in
' m_Stat and returns it. The OMR methods work on temporary clones or bitmaps and free them, along
' with the native mark and confidence lists, before returning, so the caller's image is not
' converted. Anchor templates from CreateAnchorTemplate are native handles that the caller owns
' until DeleteAnchorTemplate frees them.
Imports TorsaLio.Tesseract3
Imports System.Runtime.InteropServices
Imports TorsaLio.FiltersLibImports
Imports TorsaLio.OMRLibImports


<ComClass(GdPictureImaging.ClassId, GdPictureImaging.InterfaceId, GdPictureImaging.EventsId)>
Partial Public NotInheritable Class GdPictureImaging
    Implements IDisposable


#Region "local variables"

#Region "Global entities"

    ''' <summary>
    ''' The ComClass attribute on the class reads these three constants, so COM clients find the
    ''' class and its interfaces by them and they must stay unchanged once registered.
    ''' </summary>
    Public Const ClassId As String = "3A4FC44D-5AED-43FB-B247-6029E753A417"
    Public Const InterfaceId As String = "469C1604-AA51-4D39-9864-4034EA80452F"
    Public Const EventsId As String = "29A816BF-CFAF-4D34-87D3-859D46977A11"

#Region "Scanner"
    Private m_TwainFilePath As String
#End Region 'Scanner

#Region "WO"

    Private m_arTesseractPdfOCRCreator As TesseractPdfOCR()

    Private m_OpenTiffMPAsReadOnly As Boolean

    Private m_LoadingURL As Boolean

#End Region


    Private m_PreserveTags As Boolean

#End Region


#Region "Tesseract"
    ''' <summary>
    ''' Filter component behind the alpha, transparency and color methods below; each of them calls
    ''' into it directly, so it must be assigned before any of those methods run.
    ''' </summary>
    Private m_Filters As cFilters   'Filter Library Component
    Private m_FilterTo As FilterDestination
    ''' <summary>
    ''' Shared target rectangle: the filter methods call SetRectFilter(ImageID) just before
    ''' ApplyFilter, so this field always describes the image being filtered in that same call.
    ''' </summary>
    Private m_RectFilter As RECT
    Private m_TesseractChar As TESSERACTOCRPLUG_CHAR()
    Private m_TesseractCharCount As Integer
    Private m_TesseractCharFilters As TESSERACTOCRPLUG_CHAR_FILTERS
    ''' <summary>
    ''' Declared WithEvents so handlers in this class can subscribe to the OCR component's events
    ''' through Handles clauses.
    ''' </summary>
    Private WithEvents m_TesseractOCR As cTesseractOCR
    Private m_Barcode1DReader As cBarcode1DReader
    Private m_BarcodeDMReader As cBarcodeDMReader
    Private m_BarcodeQRReader As cBarcodeQRReader
    Private m_BarcodePDF417Reader As cBarcodePDF417Reader
#End Region

#End Region



    '***********************************************************

#Region "OMR"

    ''' <summary>
    ''' Crops the requested area from the image, converts the crop to 24 bpp and builds a native
    ''' anchor template from its pixels; returns Nothing (a zero handle) when the license check or
    ''' the crop fails.
    ''' </summary>
    Public Function CreateAnchorTemplate(ByVal ImageID As Integer, ByVal PosLeft As Integer, ByVal PosTop As Integer, ByVal Width As Integer, ByVal Height As Integer) As IntPtr
        resetStatus()
        If Not modUnlock.CheckLicenseOMR() Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return Nothing
        End If

        Dim ImgWidth, ImgHeight As Integer
        ImgWidth = GetWidth(ImageID)
        ImgHeight = GetHeight(ImageID)

        ' Negative offsets are pulled to the image edge; the size is then trimmed so the area ends
        ' at the right or bottom edge, e.g. image width 800, PosLeft 750, Width 100 gives Width
        ' 50.
        If PosLeft < 0 Then PosLeft = 0
        If PosTop < 0 Then PosTop = 0

        If Width + PosLeft > ImgWidth Then
            Width = ImgWidth - PosLeft
        End If
        If Height + PosTop > ImgHeight Then
            Height = ImgHeight - PosTop
        End If

        ' Working on a clone lets the 24 bpp conversion below happen without altering the caller's
        ' image.
        Dim lImage As Integer = CreateClonedGdPictureImageArea(ImageID, PosLeft, PosTop, Width, Height)

        Dim Result As IntPtr = Nothing
        If m_Stat = GdPictureStatus.OK Then
            ' The native template builder is fed 24 bpp pixel data, so any other depth is
            ' converted first.
            If GetBitDepth(lImage) <> 24 Then
                ConvertTo24BppRGB(lImage)
            End If

            If m_Stat = GdPictureStatus.OK Then
                Result = GDPICTUREOMR_NewAnchorTemplate(GetBits(lImage), GetStride(lImage), GetWidth(lImage), GetHeight(lImage))
            End If

            ' The clone is released whether or not the template was built; only the native
            ' template outlives this call.
            ReleaseGdPictureImage(lImage)
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Frees a template from CreateAnchorTemplate; call it once per template after the last
    ''' FindAnchor that uses it.
    ''' </summary>
    Public Sub DeleteAnchorTemplate(ByVal AnchorTemplateID As IntPtr)
        GDPICTUREOMR_DeleteAnchorTemplate(AnchorTemplateID)
    End Sub

    ''' <summary>
    ''' Searches the given rectangle of the image for the template and writes the match position,
    ''' size and Accuracy through the ByRef arguments; the status is also returned.
    ''' </summary>
    Public Function FindAnchor(ByVal ImageID As Integer, ByVal AnchorTemplateID As IntPtr, ByVal Mode As OMRMode, ByVal SearchLeft As Integer, ByVal SearchTop As Integer, ByVal SearchWidth As Integer, ByVal SearchHeight As Integer, ByRef PosLeft As Integer, ByRef PosTop As Integer, ByRef PosWidth As Integer, ByRef PosHeight As Integer,
         ByRef Accuracy As Double) As GdPictureStatus

        resetStatus()
        ' A zero template handle is rejected with InvalidParameter without touching the image.
        If AnchorTemplateID <> Nothing Then
            Dim TempImageId As Integer = 0
            Dim BPP As Integer = GetBitDepth(ImageID)
            ' An 8 bpp image with a 256-level gray palette is passed as is; an 8 bpp image with a
            ' colored palette is converted to 24 bpp and BPP is updated so the check below skips
            ' it.
            If BPP = 8 Then
                If Not GdPictureBitmapManager.HasGrayPalette256(ImageID) Then
                    m_Stat = GdPictureBitmapManager.ConvertPixelFormat(ImageID, Imaging.PixelFormat.Format24bppRgb, True, TempImageId, False, False)
                    If m_Stat = GdPictureStatus.OK Then
                        ImageID = TempImageId
                        BPP = 24
                    End If
                End If
            End If
            ' Depths 32, 24, 8 and 1 go to the native search unchanged; any other depth, such as 4
            ' or 16 bpp, is converted to a 24 bpp copy.
            If (m_Stat = GdPictureStatus.OK) And
                    (BPP <> 32) And
                    (BPP <> 24) And
                    (BPP <> 8) And
                    (BPP <> 1) Then
                m_Stat = GdPictureBitmapManager.ConvertPixelFormat(ImageID, Imaging.PixelFormat.Format24bppRgb, True, TempImageId, False, False)
                If m_Stat = GdPictureStatus.OK Then
                    ImageID = TempImageId
                End If
            End If
            ' ImageID may now refer to the temporary copy, so the bits, depth, size and stride are
            ' all read from the image actually searched.
            m_Stat = GDPICTUREOMR_Anchor(AnchorTemplateID, GetBits(ImageID), GetBitDepth(ImageID), GetWidth(ImageID), GetHeight(ImageID), GetStride(ImageID),
                                         SearchLeft, SearchTop, SearchWidth, SearchHeight,
                                         PosLeft, PosTop, PosWidth, PosHeight, Accuracy, Mode)
            ' TempImageId stays 0 unless a conversion succeeded, so only a copy made here is
            ' released.
            If TempImageId <> 0 Then
                ReleaseGdPictureImage(TempImageId)
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If

        ' On any failure Accuracy is forced to 0, so a caller testing only the accuracy will not
        ' read a stale match.
        If m_Stat <> GdPictureStatus.OK Then
            Accuracy = 0
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' Default overload: plain mark detection with no character reading.
    ''' </summary>
    Public Function OMRDetectMarks(ByVal ImageID As Integer, ByVal Areas() As Rectangle, ByVal AreasCount As Integer) As Integer()
        Return OMRDetectMarks(ImageID, Areas, AreasCount, False)
    End Function

    ''' <summary>
    ''' Return the Marks present in the passed areas
    ''' Areas have be in the same bitmap
    ''' </summary>
    ''' <param name="ImageID">The bitmap on which to find the mark</param> 
    ''' <param name="Areas">Array of the each area to find the mark</param> 
    ''' <param name="AreasCount">The number of area</param> 
    ''' <param name="HasCharacter">If true read characters</param>
    ''' <returns>The result data of each Areas items</returns>
    Public Function OMRDetectMarks(ByVal ImageID As Integer, ByVal Areas() As Rectangle, ByVal AreasCount As Integer, ByVal HasCharacter As Boolean) As Integer()
        ' Sensitivity 2 is passed through unclamped by the full overload, and a Nothing Confidence
        ' array means no confidences are read back.
        Dim NullArray As Integer() = Nothing
        Return OMRDetectMarks(ImageID, Areas, AreasCount, 2, NullArray, HasCharacter)
    End Function

    Public Function OMRDetectMarks(ByVal ImageID As Integer, ByVal Areas() As Rectangle, ByVal AreasCount As Integer, ByVal Sensitivity As Double, ByVal Confidence As Integer()) As Integer()
        Return OMRDetectMarks(ImageID, Areas, AreasCount, Sensitivity, Confidence, False)
    End Function

    ''' <summary>
    ''' Converts the image to a 1 bpp bitmap, registers each area in a native mark list, runs
    ''' square-mark detection and copies one result per area into the returned array, plus optional
    ''' confidences.
    ''' </summary>
    Public Function OMRDetectMarks(ByVal ImageID As Integer, ByVal Areas() As Rectangle, ByVal AreasCount As Integer, ByVal Sensitivity As Double, ByVal Confidence As Integer(), ByVal HasCharacter As Boolean) As Integer()
        resetStatus()

        If Not modUnlock.CheckLicenseOMR() Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return Nothing
        End If

        ' 2 is kept as a distinct value; anything else is clamped to 0..1, e.g. 1.5 becomes 1 and
        ' -0.2 becomes 0.
        If Sensitivity <> 2 Then
            If Sensitivity > 1 Then Sensitivity = 1
            If Sensitivity < 0 Then Sensitivity = 0
        End If

        Dim ReturnedMEMHBITMAP As IntPtr
        ReturnedMEMHBITMAP = Nothing

        Dim Result As Integer()
        ' Sized from AreasCount, not from Areas.Length, so Areas must hold at least AreasCount
        ' rectangles; AreasCount 0 gives an empty array.
        ReDim Result(AreasCount - 1)

        ' Detection reads a 1 bpp HBITMAP: a 1 bpp image is used directly, otherwise a clone is
        ' converted to 1 bpp and released right after its HBITMAP is taken.
        If GetBitDepth(ImageID) = 1 Then
            ReturnedMEMHBITMAP = GetHBitmapFromGdPictureImage(ImageID)
        Else
            Dim PictureID As Integer = CreateClonedGdPictureImageI(ImageID)
            If PictureID <> Nothing Then
                If ConvertTo1Bpp(PictureID) = GdPictureStatus.OK Then
                    ReturnedMEMHBITMAP = GetHBitmapFromGdPictureImage(PictureID)
                End If
                ReleaseGdPictureImage(PictureID)
            End If
        End If

        ' When m_Stat isn't OK at this point, the zero-filled Result array is returned and no
        ' native lists are created.
        If m_Stat = GdPictureStatus.OK Then
            Dim HMark As IntPtr = GDPICTUROMR_OMRNewMarks(AreasCount)
            Dim HConf As IntPtr = GDPICTUROMR_NewConfidence(AreasCount)

            Dim i As Integer
            For i = 0 To AreasCount - 1
                ' Areas are given as left, top, right and bottom edges together with the size of
                ' the original image.
                GDPICTUROMR_SetMarkItemArea(HMark, i, Areas(i).Left, Areas(i).Top, Areas(i).Right, Areas(i).Bottom, GetWidth(ImageID), GetHeight(ImageID))
            Next

            m_Stat = GDPICTUREOMR_OMRDetectMarks(HMark, ReturnedMEMHBITMAP, Sensitivity, HConf, IIf(HasCharacter, 1, 0))

            ' The HBITMAP is released immediately after detection, since the results are read from
            ' HMark, not from the bitmap.
            ReleaseHBitmap(ReturnedMEMHBITMAP)

            For i = 0 To AreasCount - 1
                Result(i) = GDPICTUROMR_GetMarkItemResult(HMark, i)
                ' Confidence is optional and may be shorter than AreasCount; only indices inside
                ' its length are written, e.g. a 3-slot array with 5 areas gets the first 3
                ' confidences.
                If Not (Confidence Is Nothing) Then
                    If Confidence.Length > i Then
                        Confidence(i) = GDPICTUROMR_GetItemConfidence(HConf, i)
                    End If
                End If
            Next
            ' Both native lists are freed here, so the handles must not be kept beyond this call.
            GDPICTUROMR_DeleteMarks(HMark)
            GDPICTUROMR_DeleteConfidence(HConf)
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Default overload: oval mark detection with no character reading.
    ''' </summary>
    Public Function OMRDetectOvalMarks(ByVal ImageID As Integer, ByVal Areas() As Rectangle, ByVal AreasCount As Integer) As Integer()
        Return OMRDetectOvalMarks(ImageID, Areas, AreasCount, False)
    End Function

    ''' <summary>
    ''' Return the Marks present in the passed areas
    ''' Areas have be in the same bitmap
    ''' </summary>
    ''' <param name="ImageID">The bitmap on which to find the mark</param> 
    ''' <param name="Areas">Array of the each area to find the mark</param> 
    ''' <param name="AreasCount">The number of area</param> 
    ''' <param name="HasCharacter">If true read characters</param>
    ''' <returns>The result data of each Areas items</returns>
    Public Function OMRDetectOvalMarks(ByVal ImageID As Integer, ByVal Areas() As Rectangle, ByVal AreasCount As Integer, ByVal HasCharacter As Boolean) As Integer()
        ' Sensitivity 2 is passed through unclamped by the full overload, and no confidence array
        ' is supplied.
        Dim NullArray As Integer() = Nothing
        Return OMRDetectOvalMarks(ImageID, Areas, AreasCount, 2, NullArray, HasCharacter)
    End Function

    Public Function OMRDetectOvalMarks(ByVal ImageID As Integer, ByVal Areas() As Rectangle, ByVal AreasCount As Integer, ByVal Sensitivity As Double, ByVal Confidence As Integer()) As Integer()
        Return OMRDetectOvalMarks(ImageID, Areas, AreasCount, Sensitivity, Confidence, False)
    End Function

    ''' <summary>
    ''' Follows the same steps as the square-mark OMRDetectMarks (clamping, 1 bpp bitmap, native
    ''' lists, per-area results), calling the oval detection routine instead.
    ''' </summary>
    Public Function OMRDetectOvalMarks(ByVal ImageID As Integer, ByVal Areas() As Rectangle, ByVal AreasCount As Integer, ByVal Sensitivity As Double, ByVal Confidence As Integer(), ByVal HasCharacter As Boolean) As Integer()
        resetStatus()

        If Not modUnlock.CheckLicenseOMR() Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return Nothing
        End If

        If Sensitivity <> 2 Then
            If Sensitivity > 1 Then Sensitivity = 1
            If Sensitivity < 0 Then Sensitivity = 0
        End If

        Dim ReturnedMEMHBITMAP As IntPtr
        ReturnedMEMHBITMAP = Nothing

        Dim Result As Integer()
        ReDim Result(AreasCount - 1)

        If GetBitDepth(ImageID) = 1 Then
            ReturnedMEMHBITMAP = GetHBitmapFromGdPictureImage(ImageID)
        Else
            Dim PictureID As Integer = CreateClonedGdPictureImageI(ImageID)
            If PictureID <> Nothing Then
                If ConvertTo1Bpp(PictureID) = GdPictureStatus.OK Then
                    ReturnedMEMHBITMAP = GetHBitmapFromGdPictureImage(PictureID)
                End If
                ReleaseGdPictureImage(PictureID)
            End If
        End If

        If m_Stat = GdPictureStatus.OK Then
            Dim HMark As IntPtr = GDPICTUROMR_OMRNewMarks(AreasCount)
            Dim HConf As IntPtr = GDPICTUROMR_NewConfidence(AreasCount)

            Dim i As Integer
            For i = 0 To AreasCount - 1
                GDPICTUROMR_SetMarkItemArea(HMark, i, Areas(i).Left, Areas(i).Top, Areas(i).Right, Areas(i).Bottom, GetWidth(ImageID), GetHeight(ImageID))
            Next

            ' Same arguments as square-mark detection; HasCharacter is passed to the native
            ' routine as 1 or 0.
            m_Stat = GDPICTUREOMR_OMRDetectOvalMarks(HMark, ReturnedMEMHBITMAP, Sensitivity, HConf, IIf(HasCharacter, 1, 0))
            ReleaseHBitmap(ReturnedMEMHBITMAP)

            For i = 0 To AreasCount - 1
                Result(i) = GDPICTUROMR_GetMarkItemResult(HMark, i)
                If Not (Confidence Is Nothing) Then
                    If Confidence.Length > i Then
                        Confidence(i) = GDPICTUROMR_GetItemConfidence(HConf, i)
                    End If
                End If
            Next
            GDPICTUROMR_DeleteMarks(HMark)
            GDPICTUROMR_DeleteConfidence(HConf)
        End If

        Return Result
    End Function

#End Region

    '***********************************************************

    Public Function GetAlphaChannel(ByVal ImageID As Integer, ByRef Alpha As Byte(), ByVal SrcLeft As Integer, ByVal SrcTop As Integer, ByVal Width As Integer, ByVal Height As Integer) As GdPictureStatus
        ' Reads the alpha values of a region into Alpha through the filter component; an invalid
        ' image handle gives InvalidParameter.
        resetStatus()

        ' Bottom holds Height and RightRect holds Width, so this rectangle carries a size in those
        ' two fields rather than far edges; SetAlphaChannel fills it the same way.
        Dim ParamRECT As New RECT

        ParamRECT.Top = SrcTop
        ParamRECT.Bottom = Height
        ParamRECT.LeftRect = SrcLeft
        ParamRECT.RightRect = Width

        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = m_Filters.GetAlphaChannel(ImageID, Alpha, ParamRECT)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    Public Function SetAlphaChannel(ByVal ImageID As Integer, ByVal Alpha As Byte(), ByVal SrcLeft As Integer, ByVal SrcTop As Integer, ByVal Width As Integer, ByVal Height As Integer) As GdPictureStatus

        ' Writes Alpha into a region of the image, after making sure the image has an alpha
        ' channel.
        resetStatus()
        Dim ParamRECT As New RECT

        ParamRECT.Top = SrcTop
        ParamRECT.Bottom = Height
        ParamRECT.LeftRect = SrcLeft
        ParamRECT.RightRect = Width

        ' Only a 32 bpp format that has alpha skips the conversion; for any other format
        ' ConvertPixelFormat is asked for Format32bppArgb, and a failure returns its status before
        ' any alpha data is written.
        If Not ((GdPictureBitmapManager.GetPixelFormatBitDepth(GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID)) = 32) And
                GdPictureBitmapManager.IsPixelFormatHasAlpha(GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID))) Then
            Dim TempImageID As Integer
            m_Stat = GdPictureBitmapManager.ConvertPixelFormat(ImageID, Imaging.PixelFormat.Format32bppArgb, False, TempImageID, True, True)
            If m_Stat <> GdPictureStatus.OK Then Return m_Stat
        End If

        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = m_Filters.SetAlphaChannel(ImageID, Alpha, ParamRECT)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Default threshold of 100 for the color match.
    ''' </summary>
    Public Function SetTransparencyColor(ByVal ImageID As Integer, ByVal TransparentColor As Color) As GdPictureStatus
        resetStatus()
        Return SetTransparencyColor(ImageID, TransparentColor, 100)
    End Function

    ''' <summary>
    ''' Makes pixels that match TransparentColor, within Threshold, transparent; an image without an
    ''' alpha channel is first converted to 32 bpp ARGB.
    ''' </summary>
    Public Function SetTransparencyColor(ByVal ImageID As Integer, ByVal TransparentColor As Color, ByVal Threshold As Single) As GdPictureStatus
        resetStatus()
        Dim TempImageID As Integer

        Dim ParamMatrix As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)

            ' When the image already has alpha no conversion runs and m_Stat keeps the OK set by
            ' resetStatus, so the filter still runs.
            If Not IsPixelFormatHasAlpha(ImageID) Then m_Stat = GdPictureBitmapManager.ConvertPixelFormat(ImageID, Imaging.PixelFormat.Format32bppArgb, False, TempImageID, True, True)

            If m_Stat = GdPictureStatus.OK Then
                ' The color travels to the filter as its ARGB integer in a generic parameter slot.
                m_Stat = m_Filters.ApplyFilter(FiltersLibImports.modFiltersDll.GdPictureFilter.ToTransparencyColor, ImageID, Threshold, m_RectFilter, ParamMatrix, 0, 0, 0,
                                       TransparentColor.ToArgb(), 0, 0, 0)
            End If

        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Applies the Transparency filter with TransparencyValue, converting an image that has no
    ''' alpha channel to 32 bpp ARGB first and stopping if that conversion fails.
    ''' </summary>
    Public Function SetTransparency(ByVal ImageID As Integer, ByVal TransparencyValue As Integer) As GdPictureStatus
        resetStatus()
        Dim TempImageID As Integer

        Dim ParamMatrix As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)

            If Not IsPixelFormatHasAlpha(ImageID) Then
                m_Stat = GdPictureBitmapManager.ConvertPixelFormat(ImageID, Imaging.PixelFormat.Format32bppArgb, False, TempImageID, True, True)
                If m_Stat <> GdPictureStatus.OK Then Return m_Stat
            End If

            m_Stat = m_Filters.ApplyFilter(FiltersLibImports.modFiltersDll.GdPictureFilter.Transparency, ImageID, TransparencyValue, m_RectFilter, ParamMatrix, 0, 0.5, 1,
                                           0, 0, 0, 0)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

#Region "Color Adjustement"

#Region "Single Color Affected"

    ''' <summary>
    ''' Set the Brightness, Contrast, Saturation and Gamma value to a picture
    ''' </summary>
    ''' <param name="ImageID">The picture to be processed</param>
    ''' <param name="Brightness">The amount of brightness to apply</param>
    ''' <param name="Contrast">The amount of contrast to apply</param>
    ''' <param name="Saturation">The amount of saturation to apply</param>
    ''' <param name="Gamma">The amount of gamma correction to apply</param>
    ''' <returns>GdPictureStatus.OK if successful, or an error code otherwise</returns>
    Public Function SetBCSG(ByVal ImageID As Integer, ByVal Brightness As Integer, ByVal Contrast As Integer, ByVal Saturation As Integer, ByVal Gamma As Integer) As GdPictureStatus
        resetStatus()

        Dim ParamMatrix As Matrix3x3xFilter

        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            ' A 1 bpp image is turned into 8 bpp gray first, so the filter works on gray levels;
            ' the caller's image keeps that new depth afterwards.
            If GetBitDepth(ImageID) = 1 Then GrayScale8Bpp(ImageID, 3)

            ' Brightness takes the main value slot, while contrast, saturation and gamma use the
            ' extra slots; Gamma is offset by 100, e.g. 0 becomes 100 and -20 becomes 80.
            m_Stat = m_Filters.ApplyFilter(FiltersLibImports.modFiltersDll.GdPictureFilter.BCSG, ImageID, Brightness, m_RectFilter, ParamMatrix, 0, 0, 0,
                                           Contrast, Saturation, 100 + Gamma, 0)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Set the brightness level to a picture
    ''' </summary>
    ''' <param name="ImageID">The picture to be processed</param>
    ''' <param name="Brightness">The amount of brightness to apply</param>
    ''' <returns>GdPictureStatus.OK if successful, or an error code otherwise</returns>
    Public Function SetBrightness(ByVal ImageID As Integer, ByVal Brightness As Integer) As GdPictureStatus
        ' Same pattern as SetBCSG with only the brightness filter: 1 bpp images become 8 bpp gray
        ' before filtering.
        resetStatus()

        Dim ParamMatrix As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            If GetBitDepth(ImageID) = 1 Then GrayScale8Bpp(ImageID, 3)

            m_Stat = m_Filters.ApplyFilter(FiltersLibImports.modFiltersDll.GdPictureFilter.BrightnessAdjust, ImageID, Brightness, m_RectFilter, ParamMatrix, 0, 0.5, 1,
                                           0, 0, 0, 0)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Set the contrast level to a picture
    ''' </summary>
    ''' <param name="ImageID">The picture to be processed</param>
    ''' <param name="Contrast">The amount of contrast to apply</param>
    ''' <returns>GdPictureStatus.OK if successful, or an error code otherwise</returns>
    Public Function SetContrast(ByVal ImageID As Integer, ByVal Contrast As Integer) As GdPictureStatus
        ' Same pattern as SetBrightness, running the contrast filter on the rectangle set by
        ' SetRectFilter.
        resetStatus()

        Dim ParamMatrix As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            If GetBitDepth(ImageID) = 1 Then GrayScale8Bpp(ImageID, 3)

            m_Stat = m_Filters.ApplyFilter(FiltersLibImports.modFiltersDll.GdPictureFilter.ContrastAdjust, ImageID, Contrast, m_RectFilter, ParamMatrix, 0, 0.5, 1,
                                           0, 0, 0, 0)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Set the gamma correction level to a picture
    ''' </summary>
    ''' <param name="ImageID">The picture to be processed</param>
    ''' <param name="Gamma">The amount of gamma correction to apply</param>
    ''' <returns>GdPictureStatus.OK if successful, or an error code otherwise</returns>
    Public Function SetGammaCorrection(ByVal ImageID As Integer, ByVal Gamma As Integer) As GdPictureStatus
        ' Gamma is passed as 100 + Gamma, the same offset SetBCSG uses, e.g. Gamma 15 is sent as
        ' 115.
        resetStatus()

        Dim ParamMatrix As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            If GetBitDepth(ImageID) = 1 Then GrayScale8Bpp(ImageID, 3)

            m_Stat = m_Filters.ApplyFilter(FiltersLibImports.modFiltersDll.GdPictureFilter.GammaCorrection, ImageID, 100 + Gamma, m_RectFilter, ParamMatrix, 0, 0.5, 1,
                                           0, 0, 0, 0)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Set the saturation level to a picture
    ''' </summary>
    ''' <param name="ImageID">The picture to be processed</param>
    ''' <param name="Saturation">The amount of saturation to apply</param>
    ''' <returns>GdPictureStatus.OK if successful, or an error code otherwise</returns>
    Public Function SetSaturation(ByVal ImageID As Integer, ByVal Saturation As Integer) As GdPictureStatus
        ' Same pattern as SetBrightness, running the saturation filter; a 1 bpp image is turned to
        ' 8 bpp gray first.
        resetStatus()

        Dim ParamMatrix As Matrix3x3xFilter
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            If GetBitDepth(ImageID) = 1 Then GrayScale8Bpp(ImageID, 3)

            m_Stat = m_Filters.ApplyFilter(FiltersLibImports.modFiltersDll.GdPictureFilter.SaturationAdjust, ImageID, Saturation, m_RectFilter, ParamMatrix, 0, 0.5, 1,
                                           0, 0, 0, 0)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

#End Region


    ''' <summary>
    ''' Clones the requested region in the image's own pixel format, places the clone on the
    ''' clipboard and disposes it, leaving the source image untouched.
    ''' </summary>
    Public Function CopyRegionToClipboard(ByVal ImageID As Integer, ByVal SrcLeft As Integer, ByVal SrcTop As Integer, ByVal Width As Integer, ByVal Height As Integer) As GdPictureStatus
        resetStatus()
        If Not modUnlock.CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If

        Dim ClonedImageID As Integer
        Dim ImagePixelFormat As Imaging.PixelFormat
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID, ImagePixelFormat)
            If m_Stat = GdPictureStatus.OK Then
                m_Stat = GdPictureBitmapManager.CloneBitmapAreaI(SrcLeft, SrcTop, Width, Height, ImagePixelFormat, ImageID, ClonedImageID)

                If m_Stat = GdPictureStatus.OK Then
                    m_Stat = GdPictureBitmapManager.CopyToClipboard(ClonedImageID)
                    ' The clone is disposed whether or not the clipboard copy succeeded; the
                    ' status returned is the copy's.
                    GdPictureBitmapManager.DisposeImage(ClonedImageID)
                End If
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Copies the whole image after the image-processing license check; the result comes straight
    ''' from the bitmap manager.
    ''' </summary>
    Public Function CopyToClipboard(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()
        If Not modUnlock.CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If
        m_Stat = GdPictureBitmapManager.CopyToClipboard(ImageID)
        Return m_Stat
    End Function

    ''' <summary>
    ''' Clears the whole clipboard, whatever data is on it, not only images placed there by this
    ''' class.
    ''' </summary>
    Public Sub DeleteClipboardData()
        System.Windows.Forms.Clipboard.Clear()
    End Sub

#End Region

    ''' <summary>
    ''' Per-channel offsets travel in the extra filter slots with 0 as the main value; unlike the
    ''' brightness family, a 1 bpp image is not converted to gray first.
    ''' </summary>
    Public Function AdjustRGB(ByVal ImageID As Integer, ByVal RedAdjust As Integer, ByVal GreenAdjust As Integer, ByVal BlueAdjust As Integer) As GdPictureStatus
        resetStatus()


        Dim ParamMatrix As Matrix3x3xFilter

        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(FiltersLibImports.modFiltersDll.GdPictureFilter.AdjustRGB, ImageID, 0, m_RectFilter, ParamMatrix, 0, 0.5, 1,
                                           RedAdjust, GreenAdjust, BlueAdjust, 0)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Default threshold of 100 for the color match.
    ''' </summary>
    Public Function SwapColor(ByVal ImageID As Integer, ByVal ColorSrc As Color, ByVal ColorDst As Color) As GdPictureStatus
        resetStatus()
        Return SwapColor(ImageID, ColorSrc, ColorDst, 100)
    End Function

    ''' <summary>
    ''' Integer colors are read as ARGB values through Color.FromArgb before the swap.
    ''' </summary>
    Public Function SwapColor(ByVal ImageID As Integer, ByVal ColorSrc As Integer, ByVal ColorDst As Integer, ByVal Threshold As Single) As GdPictureStatus
        resetStatus()
        Return SwapColor(ImageID, Color.FromArgb(ColorSrc), Color.FromArgb(ColorDst), Threshold)
    End Function

    ''' <summary>
    ''' Replaces pixels that match ColorSrc within Threshold by ColorDst; both colors go to the
    ''' filter as ARGB integers.
    ''' </summary>
    Public Function SwapColor(ByVal ImageID As Integer, ByVal ColorSrc As Color, ByVal ColorDst As Color, ByVal Threshold As Single) As GdPictureStatus
        resetStatus()

        Dim ParamMatrix As Matrix3x3xFilter

        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(FiltersLibImports.modFiltersDll.GdPictureFilter.SwapColor, ImageID, Threshold, m_RectFilter, ParamMatrix, 0, 0, 0,
                                           ColorSrc.ToArgb(), ColorDst.ToArgb(), 0, 0)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Runs the KeepRed filter on the rectangle set by SetRectFilter; no extra parameters are used.
    ''' </summary>
    Public Function KeepRedComponent(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()

        Dim ParamMatrix As Matrix3x3xFilter

        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(FiltersLibImports.modFiltersDll.GdPictureFilter.KeepRed, ImageID, 0, m_RectFilter, ParamMatrix, 0, 0.5, 1,
                                           0, 0, 0, 0)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Same as KeepRedComponent with the KeepGreen filter.
    ''' </summary>
    Public Function KeepGreenComponent(ByVal ImageID As Integer) As GdPictureStatus
        resetStatus()

        Dim ParamMatrix As Matrix3x3xFilter

        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            SetRectFilter(ImageID)
            m_Stat = m_Filters.ApplyFilter(FiltersLibImports.modFiltersDll.GdPictureFilter.KeepGreen, ImageID, 0, m_RectFilter, ParamMatrix, 0, 0.5, 1,
                                           0, 0, 0, 0)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

End Class
