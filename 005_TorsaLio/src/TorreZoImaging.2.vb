' Adds several features to the image class: color-intent detection, border and edge cropping,
' drawing to device contexts, window handles or Graphics objects, 1D barcode writing, and QR and
' PDF417 barcode scanning, all on images identified by handles in the shared bitmap manager.
' Nearly every public method first calls resetStatus, records its outcome in m_Stat and returns
' that status; methods that return a value leave any failure in m_Stat instead. Border cropping
' funnels into CropBorderColor, which either crops directly or reports a rectangle that Crop then
' applies. Crop clones the chosen area, copies the bitmap properties onto the clone and swaps the
' clone in behind the same handle. The barcode readers keep the results of the last scan, and the
' getter methods read them by index.
Imports TorsaLio.FiltersLibImports.modFiltersDll
Imports TorsaLio.FiltersLibImports.modFiltersWrapper
Imports System.Drawing.Imaging
Imports TorsaLio.ImageMGRGlobals
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices.Marshal
Imports TorsaLio.Internal

Partial Public NotInheritable Class GdPictureImaging




#Region "Image Processing - Color"
    ''' <summary>
    ''' Classifies an image as black-and-white, grayscale or color. A 1 bpp image is classified at
    ''' once; 24 and 32 bpp images are analysed directly; any other depth is first copied to a
    ''' temporary 24 bpp image. The result is IntentUnknown whenever the license check, the handle
    ''' check, the conversion or the native analysis fails, and m_Stat then holds the reason.
    ''' </summary>
    Private Function ColorDetection(ByVal ImageID As Int32) As TorreZoOutputIntent
        resetStatus()

        ' A failed license check does not return here; setting m_Stat makes the OK test below skip
        ' all the work, so the result stays IntentUnknown.
        If Not modUnlock.CheckLicenseImageProc(False) Then
            m_Stat = TorreZoStatus.InvalidLicense
        End If

        ' IntentUnknown is both the default result and the signal, checked further down, that the
        ' bit depth alone did not decide the answer.
        ColorDetection = TorreZoOutputIntent.IntentUnknown

        If m_Stat = TorreZoStatus.OK Then    'Checking if everything's OK

            If TorsaLio.Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then  'Checking if the ImageID is a valid TorreZo Image
                Dim iBitsPP As Integer
                Dim bNeedTempConversion As Boolean
                Dim iTempID As Integer
                Dim CIELabDiff As Double
                Dim CMYDiff As Double
                Dim gCMYDiff As Double
                Dim SinStrengthMin As Double
                Dim SinStrengthC As Double
                Dim SinStrengthM As Double
                Dim SinStrengthY As Double
                Dim r_tempfinal As Double
                Dim colorPX As Double
                Dim blackPixelsCount As Double
                Dim GRAYTolerance As Double

                ' GetBitDepth may itself set m_Stat, so the status is tested again before its
                ' result is used.
                iBitsPP = GetBitDepth(ImageID)
                If m_Stat = TorreZoStatus.OK Then    'Checking if everything's OK

                    ' A bitonal image is black-and-white by definition; bNeedTempConversion stays
                    ' False, so nothing is disposed later.
                    If iBitsPP = 1 Then 'Checking if image is bitonal
                        ColorDetection = TorreZoOutputIntent.IntentBlackWhite
                    Else
                        ' Only 24 and 32 bpp layouts are passed to the native analysis as they
                        ' are; indexed and 16 bpp formats need a converted copy.
                        If iBitsPP = 24 OrElse iBitsPP = 32 Then
                            bNeedTempConversion = False
                        Else
                            bNeedTempConversion = True
                        End If
                    End If

                    If ColorDetection = TorreZoOutputIntent.IntentUnknown Then
                        If bNeedTempConversion Then 'Checking if the Pixel Format is Indexed or 16bbp
                            'We need to create a temp image
                            iTempID = 0
                            ' The depth is forced to 24 so the value passed to the native routine
                            ' matches the converted copy rather than the source.
                            iBitsPP = 24
                            m_Stat = TorsaLio.Globals.GdPictureBitmapManager.ConvertPixelFormat(ImageID, Imaging.PixelFormat.Format24bppRgb, True, iTempID, False, False)
                            ' From here on ImageID names the temporary copy, so every Get call
                            ' below reads the converted bits. The caller's image is untouched
                            ' because the parameter is ByVal.
                            ImageID = iTempID
                        End If

                        ' The native routine scans the whole image rectangle and returns four
                        ' accumulated measures through its ByRef arguments: CIELabDiff, CMYDiff,
                        ' SinStrengthMin and gCMYDiff.
                        If m_Stat = TorreZoStatus.OK Then    'Checking if everything's OK

                            'Calculating pixel intents
                            m_Stat = CType(GDPICTUREFILTERS_GetPixelIntents(GetBits(ImageID), GetWidth(ImageID), GetHeight(ImageID), iBitsPP, GetStride(ImageID), 0, 0, GetWidth(ImageID), GetHeight(ImageID), CIELabDiff, CMYDiff, SinStrengthMin, gCMYDiff), TorreZoStatus)
                            If m_Stat = TorreZoStatus.OK Then    'Checking if everything's OK

                                Const iBorder As Integer = 1
                                ' The measures are scaled against the interior pixel count, which
                                ' leaves out a one-pixel frame; for a 100 x 50 image that is 98 x
                                ' 48 = 4704.
                                blackPixelsCount = (GetWidth(ImageID) - 2 * iBorder) * (GetHeight(ImageID) - 2 * iBorder)
                                ' Each measure becomes a percentage of that count; for example,
                                ' CIELabDiff = 47 with 4704 pixels gives SinStrengthC = 100 / 4704
                                ' * 47, which is about 0.999.
                                SinStrengthC = 100 / blackPixelsCount * CIELabDiff
                                ' This ratio and r_tempfinal leave the gCMYDiff pixels out of the
                                ' denominator, so they measure a share of the remaining pixels
                                ' only.
                                SinStrengthM = 100 / (blackPixelsCount - gCMYDiff) * CIELabDiff
                                SinStrengthY = 100 / blackPixelsCount * CMYDiff
                                r_tempfinal = 100 / (blackPixelsCount - gCMYDiff) * CMYDiff
                                colorPX = 100 / blackPixelsCount * SinStrengthMin
                                ' blackPixelsCount is reused to hold the gCMYDiff percentage. This
                                ' must stay last, because every line above divides by the original
                                ' count.
                                blackPixelsCount = 100 / blackPixelsCount * gCMYDiff

                                ' Color wins if any one of three tests passes: at least 0.05 % on
                                ' the first ratio, at least 2 % on the adjusted ratio, or the raw
                                ' CIELabDiff exceeding the raw SinStrengthMin. With 4704 pixels, a
                                ' CIELabDiff of 3 already gives about 0.064 % and selects color.
                                If SinStrengthC >= 0.05 Or SinStrengthM >= 2 Or CIELabDiff > SinStrengthMin Then
                                    ColorDetection = TorreZoOutputIntent.IntentColor
                                Else
                                    GRAYTolerance = 0.2
                                    ' Grayscale needs all three of these: the CMYDiff percentage
                                    ' at or above the 0.2 tolerance, either the adjusted ratio
                                    ' above 5 or that percentage above SinStrengthMin, and the
                                    ' gCMYDiff share under 99.5 %. Anything else falls back to
                                    ' black-and-white.
                                    If SinStrengthY >= GRAYTolerance And (r_tempfinal > 5 Or SinStrengthY > SinStrengthMin) And blackPixelsCount < 99.5 Then
                                        ColorDetection = TorreZoOutputIntent.IntentGrayscale
                                    Else
                                        ColorDetection = TorreZoOutputIntent.IntentBlackWhite
                                    End If
                                End If
                            End If
                        End If

                        ' Here ImageID refers to the temporary copy made above, so only that copy
                        ' is released and the caller's image is not.
                        If bNeedTempConversion = True Then
                            TorsaLio.Globals.GdPictureBitmapManager.DisposeImage(ImageID)
                        End If
                    End If
                End If
            Else
                m_Stat = TorreZoStatus.InvalidParameter
            End If
        End If
    End Function

#End Region
#Region "Image Processing - Crop"
    ''' <summary>
    ''' Uses a default confidence of 98. The overload it calls resets the status again and does the
    ''' work.
    ''' </summary>
    Public Function CropWhiteBorders(ByVal ImageID As Int32) As TorreZoStatus
        resetStatus()
        Return CropWhiteBorders(ImageID, 98)
    End Function

    ''' <summary>
    ''' Removes white borders by calling CropBorderColor. A 1 bpp image gets a tolerance of 0;
    ''' deeper images get CInt(7.65 * (100 - Confidence)), so 98 gives 15.3, which rounds to 15, and
    ''' 100 gives 0. The Boolean from CropBorderColor is not used; the status returned is whatever
    ''' m_Stat holds afterwards.
    ''' </summary>
    Public Function CropWhiteBorders(ByVal ImageID As Int32, ByVal Confidence As Single) As TorreZoStatus
        resetStatus()

        If TorsaLio.Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then  'Checking if the ImageID is a valid TorreZo Image
            If GetBitDepth(ImageID) = 1 Then
                CropBorderColor(ImageID, Confidence, Color.White, 0, 0, False, False, 0, 0, 0, 0)
            Else
                CropBorderColor(ImageID, Confidence, Color.White, 0, CInt(7.65 * (100 - Confidence)), False, False, 0, 0, 0, 0)
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' Same as the two-argument form, but SkipLinesCount goes to CropBorderColor as its fourth
    ''' argument instead of 0.
    ''' </summary>
    Public Function CropWhiteBorders(ByVal ImageID As Int32, ByVal Confidence As Single, ByVal SkipLinesCount As Int32) As TorreZoStatus
        resetStatus()

        If TorsaLio.Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then  'Checking if the ImageID is a valid TorreZo Image
            If GetBitDepth(ImageID) = 1 Then
                CropBorderColor(ImageID, Confidence, Color.White, SkipLinesCount, 0, False, False, 0, 0, 0, 0)
            Else
                CropBorderColor(ImageID, Confidence, Color.White, SkipLinesCount, CInt(7.65 * (100 - Confidence)), False, False, 0, 0, 0, 0)
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' Uses the default confidence of 98 for black borders.
    ''' </summary>
    Public Function CropBlackBorders(ByVal ImageID As Int32) As TorreZoStatus
        resetStatus()
        Return CropBlackBorders(ImageID, 98)
    End Function

    ''' <summary>
    ''' The black-border counterpart of CropWhiteBorders: the tolerance rule is the same, and
    ''' Color.Black is passed as the border color.
    ''' </summary>
    Public Function CropBlackBorders(ByVal ImageID As Int32, ByVal Confidence As Single) As TorreZoStatus
        resetStatus()

        If TorsaLio.Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then  'Checking if the ImageID is a valid TorreZo Image
            If GetBitDepth(ImageID) = 1 Then
                CropBorderColor(ImageID, Confidence, Color.Black, 0, 0, False, False, 0, 0, 0, 0)
            Else
                CropBorderColor(ImageID, Confidence, Color.Black, 0, CInt(7.65 * (100 - Confidence)), False, False, 0, 0, 0, 0)
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' Black-border cropping with SkipLinesCount passed through to CropBorderColor.
    ''' </summary>
    Public Function CropBlackBorders(ByVal ImageID As Int32, ByVal Confidence As Single, ByVal SkipLinesCount As Int32) As TorreZoStatus
        resetStatus()

        If TorsaLio.Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then  'Checking if the ImageID is a valid TorreZo Image
            If GetBitDepth(ImageID) = 1 Then
                CropBorderColor(ImageID, Confidence, Color.Black, SkipLinesCount, 0, False, False, 0, 0, 0, 0)
            Else
                CropBorderColor(ImageID, Confidence, Color.Black, SkipLinesCount, CInt(7.65 * (100 - Confidence)), False, False, 0, 0, 0, 0)
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' Uses the default confidence of 98 for the Ex variant.
    ''' </summary>
    Public Function CropBlackBordersEx(ByVal ImageID As Int32) As TorreZoStatus
        resetStatus()
        Return CropBlackBordersEx(ImageID, 98)
    End Function

    ''' <summary>
    ''' Differs from CropBlackBorders only in passing True as the sixth argument of CropBorderColor,
    ''' where every other border method passes False.
    ''' </summary>
    Public Function CropBlackBordersEx(ByVal ImageID As Int32, ByVal Confidence As Single) As TorreZoStatus
        resetStatus()

        If TorsaLio.Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            If GetBitDepth(ImageID) = 1 Then
                CropBorderColor(ImageID, Confidence, Color.Black, 0, 0, True, False, 0, 0, 0, 0)
            Else
                CropBorderColor(ImageID, Confidence, Color.Black, 0, CInt(7.65 * (100 - Confidence)), True, False, 0, 0, 0, 0)
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' The Ex variant with SkipLinesCount passed through.
    ''' </summary>
    Public Function CropBlackBordersEx(ByVal ImageID As Int32, ByVal Confidence As Single, ByVal SkipLinesCount As Int32) As TorreZoStatus
        resetStatus()

        If TorsaLio.Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then  'Checking if the ImageID is a valid TorreZo Image
            If GetBitDepth(ImageID) = 1 Then
                CropBorderColor(ImageID, Confidence, Color.Black, SkipLinesCount, 0, True, False, 0, 0, 0, 0)
            Else
                CropBorderColor(ImageID, Confidence, Color.Black, SkipLinesCount, CInt(7.65 * (100 - Confidence)), True, False, 0, 0, 0, 0)
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' Picks the confidence from the context: 92 for photos and 98 for everything else. A lower
    ''' confidence yields a larger colour tolerance: 92 gives 61, and 98 gives 15.
    ''' </summary>
    Overloads Function CropBorders(ByVal ImageID As Int32, ByVal Context As ImagingContext) As TorreZoStatus
        resetStatus()
        Dim fConfidence As Single

        If Context = ImagingContext.ContextPhoto Then
            fConfidence = 92
        Else
            fConfidence = 98
        End If

        CropBorders = CropBorders(ImageID, fConfidence, Context)
    End Function

    ''' <summary>
    ''' The reference color defaults to the top-left pixel.
    ''' </summary>
    Overloads Function CropBorders(ByVal ImageID As Int32, ByVal Confidence As Single, ByVal Context As ImagingContext) As TorreZoStatus
        resetStatus()
        Return CropBorders(ImageID, Confidence, ReferencePoint.ReferencePointTopLeft, Context)
    End Function

    ''' <summary>
    ''' In document context, border detection runs on a 1 bpp version of the image and the resulting
    ''' rectangle is then cut from the original, so the original keeps its bit depth. Every other
    ''' context crops directly through CropBordersInternal, with a tolerance derived from
    ''' Confidence.
    ''' </summary>
    Overloads Function CropBorders(ByVal ImageID As Int32, ByVal Confidence As Single, ByVal PixelReference As ReferencePoint, ByVal Context As ImagingContext) As TorreZoStatus
        resetStatus()

        If Context = ImagingContext.ContextDocument Then
            Dim iLeft As Int32
            Dim iTop As Int32
            Dim iWidth As Int32
            Dim iHeight As Int32
            Dim iSourceImageID As Int32
            Dim iImageToCrop As Int32
            Dim colorRef As Color

            iSourceImageID = ImageID
            iImageToCrop = 0

            If GetBitDepth(ImageID) <> 1 Then
                ' Get1BppATInternal (with 10 as its last argument) creates a separate 1 bpp image
                ' whose handle comes back in iImageToCrop; from here on ImageID points at that
                ' copy.
                m_Stat = Get1BppATInternal(ImageID, iImageToCrop, 10)
                ImageID = iImageToCrop
            End If

            ' The reference color is read from the image that is analysed, so it is comparable
            ' with the pixels that CropBorderColor tests.
            colorRef = GetColorRef(ImageID, PixelReference)
            ' True as the seventh argument makes CropBorderColor report the border rectangle
            ' through the ByRef variables, and Crop then applies it. Its True result is the only
            ' case in which anything is cropped.
            If CropBorderColor(ImageID, Confidence, colorRef, 0, 0, False, True, iLeft, iTop, iWidth, iHeight) = True Then
                Crop(iSourceImageID, iLeft, iTop, iWidth, iHeight)
            End If

            ' iImageToCrop stays 0 when the input was already 1 bpp, so only a copy made above is
            ' released.
            If iImageToCrop <> 0 Then ReleaseGdPictureImage(iImageToCrop)

        Else
            ' The four zero arguments are placeholders for the unused rectangle outputs; DontCrop
            ' is False, so the image is cropped in place.
            CropBordersInternal(ImageID, Confidence, PixelReference, False, 0, 0, 0, 0)
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' Runs the detection only. It passes DontCrop as True, the same flag the document branch sets
    ''' before calling Crop itself, and the found rectangle comes back through Left, Top, Width and
    ''' Height.
    ''' </summary>
    Overloads Function CropBorders(ByVal ImageID As Int32, ByVal Confidence As Single, ByVal PixelReference As ReferencePoint, ByRef Left As Int32, ByRef Top As Int32, ByRef Width As Int32, ByRef Height As Int32) As TorreZoStatus
        resetStatus()
        Return CropBordersInternal(ImageID, Confidence, PixelReference, True, Left, Top, Width, Height)
    End Function

    ''' <summary>
    ''' Does not reset the status itself; every caller has already done so.
    ''' </summary>
    Private Function CropBordersInternal(ByVal ImageID As Int32, ByVal Confidence As Single, ByVal PixelReference As ReferencePoint, ByVal DontCrop As Boolean, ByRef Left As Int32, ByRef Top As Int32, ByRef Width As Int32, ByRef Height As Int32) As TorreZoStatus

        ' Returns before any work is done if the license check fails.
        If Not modUnlock.CheckLicenseImageProc(True) Then Exit Function

        Dim iImgW As Int32
        Dim iImgH As Int32
        Dim iDeltaEMax As Int32

        iImgW = GetWidth(ImageID)
        iImgH = GetHeight(ImageID)

        ' A confidence outside 0 to 100 is replaced by 98.
        If Confidence < 0 Or Confidence > 100 Then Confidence = 98
        ' Int truncates before CInt, so this tolerance can differ from the rounded one in
        ' CropWhiteBorders: a confidence of 99.9 gives 0.765, which becomes 0 here but 1 there.
        iDeltaEMax = CInt(Int(7.65 * (100 - Confidence)))

        If TorsaLio.Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then  'Checking if the ImageID is a valid TorreZo Image
            ' Images narrower or shorter than 10 pixels are left alone, and the status stays as it
            ' was.
            If iImgW >= 10 And iImgH >= 10 Then 'Large enough to be cropped!
                CropBorderColor(ImageID, Confidence, GetColorRef(ImageID, PixelReference), 0, iDeltaEMax, False, DontCrop, Left, Top, Width, Height)
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If

        Return m_Stat
    End Function


    ''' <summary>
    ''' Returns the color of the corner pixel chosen by RefPoint. A value that matches none of the
    ''' four cases leaves the default Color value created below.
    ''' </summary>
    Private Function GetColorRef(ByVal ImageID As Int32, ByVal RefPoint As ReferencePoint) As Color
        Dim iWidth As Int32
        Dim iHeight As Int32
        Dim Ret As Color

        iWidth = GetWidth(ImageID)
        iHeight = GetHeight(ImageID)

        Ret = New Color

        Select Case RefPoint
            Case ReferencePoint.ReferencePointTopLeft
                Ret = PixelGetColor(ImageID, 0, 0)
            Case ReferencePoint.ReferencePointTopRight
                Ret = PixelGetColor(ImageID, iWidth - 1, 0)
            Case ReferencePoint.ReferencePointBottomRight
                Ret = PixelGetColor(ImageID, iWidth - 1, iHeight - 1)
            Case ReferencePoint.ReferencePointBottomLeft
                Ret = PixelGetColor(ImageID, 0, iHeight - 1)
        End Select

        GetColorRef = Ret
    End Function

    ''' <summary>
    ''' Replaces the image behind ImageID with the given rectangle. The rectangle must start at
    ''' non-negative coordinates, have a positive size and lie fully inside the image; otherwise the
    ''' result is InvalidParameter and the image is unchanged.
    ''' </summary>
    Public Function Crop(ByVal ImageID As Int32, ByVal Left As Int32, ByVal Top As Int32, ByVal Width As Int32, ByVal Height As Int32) As TorreZoStatus
        resetStatus()

        If Not modUnlock.CheckLicenseImageProc(False) Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If


        If TorsaLio.Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then  'Checking if the ImageID is a valid TorreZo Image
            Dim ImageDest As Int32
            Dim iCurrentWidth As Int32
            Dim iCurrentHeight As Int32

            ' Zero or negative width or height is rejected here, before the image size is read.
            If Top >= 0 AndAlso Left >= 0 AndAlso Width > 0 AndAlso Height > 0 Then
                iCurrentWidth = GetWidth(ImageID)
                iCurrentHeight = GetHeight(ImageID)

                ' The right and bottom edges may touch the image edge but not pass it; on a
                ' 200-pixel-wide image, Left 50 with Width 150 passes, while Width 151 fails.
                If iCurrentWidth < Left + Width Then
                    m_Stat = TorreZoStatus.InvalidParameter
                Else
                    If iCurrentHeight < Top + Height Then
                        m_Stat = TorreZoStatus.InvalidParameter
                    End If
                End If
            Else
                m_Stat = TorreZoStatus.InvalidParameter
            End If

            If m_Stat = TorreZoStatus.OK Then 'Checking if everything's OK
                Dim p As BitmapProperties
                Dim pxFormat As PixelFormat
                ' The bitmap properties are captured before the swap, subject to m_PreserveTags,
                ' so they can be restored on the clone.
                p = GetBitmapProperties(ImageID, m_PreserveTags)
                pxFormat = PixelFormat.Undefined
                ImageDest = 0
                m_Stat = TorsaLio.Globals.GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID, pxFormat)
                If m_Stat = TorreZoStatus.OK Then
                    ' The clone keeps the source pixel format, so cropping never changes the bit
                    ' depth.
                    m_Stat = TorsaLio.Globals.GdPictureBitmapManager.CloneBitmapAreaI(Left, Top, Width, Height, pxFormat, ImageID, ImageDest)
                    If m_Stat = TorreZoStatus.OK Then
                        Call SetBitmapProperties(ImageDest, p)
                        ' The clone is installed under the existing ImageID, so the caller's
                        ' handle stays valid and now refers to the cropped image.
                        TorsaLio.Globals.GdPictureBitmapManager.UpdateGdPictureImage(ImageID, ImageDest)
                    End If
                End If
            End If
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' Removes Lines rows from the top by keeping the rectangle that starts at row Lines. A Lines
    ''' value at or above the height, or a negative one, leads Crop to return InvalidParameter.
    ''' </summary>
    Public Function CropTop(ByVal ImageID As Int32, ByVal Lines As Int32) As TorreZoStatus
        resetStatus()

        If TorsaLio.Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then  'Checking if the ImageID is a valid TorreZo Image
            Crop(ImageID, 0, Lines, GetWidth(ImageID), GetHeight(ImageID) - Lines)
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' Keeps the top Height - Lines rows; a negative Lines asks for more rows than exist and is
    ''' rejected by Crop.
    ''' </summary>
    Public Function CropBottom(ByVal ImageID As Int32, ByVal Lines As Int32) As TorreZoStatus
        resetStatus()

        If TorsaLio.Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then  'Checking if the ImageID is a valid TorreZo Image
            Crop(ImageID, 0, 0, GetWidth(ImageID), GetHeight(ImageID) - Lines)
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' Removes Lines columns from the left, keeping the remaining width from column Lines.
    ''' </summary>
    Public Function CropLeft(ByVal ImageID As Int32, ByVal Lines As Int32) As TorreZoStatus
        resetStatus()

        If TorsaLio.Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then  'Checking if the ImageID is a valid TorreZo Image
            Crop(ImageID, Lines, 0, GetWidth(ImageID) - Lines, GetHeight(ImageID))
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' Keeps the leftmost Width - Lines columns.
    ''' </summary>
    Public Function CropRight(ByVal ImageID As Int32, ByVal Lines As Int32) As TorreZoStatus
        resetStatus()

        If TorsaLio.Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then  'Checking if the ImageID is a valid TorreZo Image
            Crop(ImageID, 0, 0, GetWidth(ImageID) - Lines, GetHeight(ImageID))
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If

        Return m_Stat
    End Function

#End Region
#Region "Image Drawing"
    ''' <summary>
    ''' Draws the whole image scaled into the destination rectangle of the device context. The
    ''' interpolation mode is passed as its integer value, between the fixed arguments 3 and 2.
    ''' </summary>
    Public Function DrawGdPictureImageOnHDC(ByVal ImageID As Int32, ByVal hdc As IntPtr, ByVal DstLeft As Int32, ByVal DstTop As Int32, ByVal DstWidth As Int32, ByVal DstHeight As Int32, ByVal InterpolationMode As InterpolationMode) As TorreZoStatus
        resetStatus()
        m_Stat = TorsaLio.Globals.GdPictureBitmapManager.DrawGdPictureImageOnHDC(ImageID, hdc, DstLeft, DstTop, DstWidth, DstHeight, 3, CType(InterpolationMode, Int32), 2)
        Return m_Stat
    End Function

    Public Function DrawGdPictureImageOnGraphics(ByVal ImageID As Int32, ByVal g As Graphics, ByVal DstLeft As Int32, ByVal DstTop As Int32, ByVal DstWidth As Int32, ByVal DstHeight As Int32, ByVal InterpolationMode As InterpolationMode) As TorreZoStatus
        resetStatus()
        ' While the device context is held, the Graphics object must not be used for its own
        ' drawing, so ReleaseHdc follows right after the native draw.
        Dim hdc As System.IntPtr = g.GetHdc()

        m_Stat = TorsaLio.Globals.GdPictureBitmapManager.DrawGdPictureImageOnHDC(ImageID, hdc, DstLeft, DstTop, DstWidth, DstHeight, 3, CType(InterpolationMode, Int32), 2)

        g.ReleaseHdc(hdc)
        Return m_Stat
    End Function

    Public Function DrawGdPictureImageOnHwnd(ByVal ImageID As Int32, ByVal HANDLE As IntPtr, ByVal DstLeft As Int32, ByVal DstTop As Int32, ByVal DstWidth As Int32, ByVal DstHeight As Int32, ByVal InterpolationMode As InterpolationMode) As TorreZoStatus
        resetStatus()
        m_Stat = TorsaLio.Globals.GdPictureBitmapManager.DrawGdPictureImageOnHwnd(ImageID, HANDLE, DstLeft, DstTop, DstWidth, DstHeight, 3, CType(InterpolationMode, Int32), 2)
        Return m_Stat
    End Function

    ''' <summary>
    ''' Draws the source rectangle of the image into the destination rectangle, scaling as needed.
    ''' </summary>
    Public Function DrawGdPictureImageRectOnHDC(ByVal ImageID As Int32, ByVal hdc As IntPtr, ByVal DstLeft As Int32, ByVal DstTop As Int32, ByVal DstWidth As Int32, ByVal DstHeight As Int32, ByVal SrcLeft As Int32, ByVal SrcTop As Int32, ByVal SrcWidth As Int32, ByVal SrcHeight As Int32, ByVal InterpolationMode As InterpolationMode) As TorreZoStatus
        resetStatus()
        m_Stat = TorsaLio.Globals.GdPictureBitmapManager.DrawGdPictureImageRectOnHDC(ImageID, hdc, DstLeft, DstTop, DstWidth, DstHeight, SrcLeft, SrcTop, SrcWidth, SrcHeight, 3, CType(InterpolationMode, Int32), 2)
        Return m_Stat
    End Function

    ''' <summary>
    ''' Same as the HDC rectangle variant, using a device context borrowed from the Graphics object
    ''' and released right after drawing.
    ''' </summary>
    Public Function DrawGdPictureImageRectOnGraphics(ByVal ImageID As Int32, ByVal g As Graphics, ByVal DstLeft As Int32, ByVal DstTop As Int32, ByVal DstWidth As Int32, ByVal DstHeight As Int32, ByVal SrcLeft As Int32, ByVal SrcTop As Int32, ByVal SrcWidth As Int32, ByVal SrcHeight As Int32, ByVal InterpolationMode As InterpolationMode) As TorreZoStatus
        resetStatus()
        Dim hdc As System.IntPtr = g.GetHdc()
        m_Stat = TorsaLio.Globals.GdPictureBitmapManager.DrawGdPictureImageRectOnHDC(ImageID, hdc, DstLeft, DstTop, DstWidth, DstHeight, SrcLeft, SrcTop, SrcWidth, SrcHeight, 3, CType(InterpolationMode, Int32), 2)
        g.ReleaseHdc(hdc)
        Return m_Stat
    End Function

    ''' <summary>
    ''' Same rectangle drawing, aimed at a window handle instead of a device context.
    ''' </summary>
    Public Function DrawGdPictureImageRectOnHwnd(ByVal ImageID As Int32, ByVal HANDLE As IntPtr, ByVal DstLeft As Int32, ByVal DstTop As Int32, ByVal DstWidth As Int32, ByVal DstHeight As Int32, ByVal SrcLeft As Int32, ByVal SrcTop As Int32, ByVal SrcWidth As Int32, ByVal SrcHeight As Int32, ByVal InterpolationMode As InterpolationMode) As TorreZoStatus
        resetStatus()
        m_Stat = TorsaLio.Globals.GdPictureBitmapManager.DrawGdPictureImageRectOnHwnd(ImageID, HANDLE, DstLeft, DstTop, DstWidth, DstHeight, SrcLeft, SrcTop, SrcWidth, SrcHeight, 3, CType(InterpolationMode, Int32), 2)
        Return m_Stat
    End Function

#End Region
#Region "Barcode Writer 1D"
    ''' <summary>
    ''' Center alignment is the default.
    ''' </summary>
    Public Function Barcode1DWrite(ByVal ImageID As Int32, ByVal BarcodeType As Barcode1DWriterType, ByVal Data As String, ByVal DstLeft As Int32, ByVal DstTop As Int32, ByVal DstWidth As Int32, ByVal DstHeight As Int32, ByVal FillColor As Color) As TorreZoStatus
        resetStatus()
        Return Barcode1DWrite(ImageID, BarcodeType, Data, DstLeft, DstTop, DstWidth, DstHeight, FillColor, BarcodeAlign.BarcodeAlignCenter)
    End Function

    ''' <summary>
    ''' An angle of 0 (no rotation) is the default.
    ''' </summary>
    Public Function Barcode1DWrite(ByVal ImageID As Int32, ByVal BarcodeType As Barcode1DWriterType, ByVal Data As String, ByVal DstLeft As Int32, ByVal DstTop As Int32, ByVal DstWidth As Int32, ByVal DstHeight As Int32, ByVal FillColor As Color, ByVal Alignment As BarcodeAlign) As TorreZoStatus
        resetStatus()
        Return Barcode1DWrite(ImageID, BarcodeType, Data, DstLeft, DstTop, DstWidth, DstHeight, FillColor, Alignment, 0)
    End Function

    ''' <summary>
    ''' The integer fill color is read as a packed ARGB value; the overload it calls resets the
    ''' status.
    ''' </summary>
    Public Function Barcode1DWrite(ByVal ImageID As Int32, ByVal BarcodeType As Barcode1DWriterType, ByVal Data As String, ByVal DstLeft As Int32, ByVal DstTop As Int32, ByVal DstWidth As Int32, ByVal DstHeight As Int32, ByVal FillColor As Int32, ByVal Alignment As BarcodeAlign, ByVal Angle As Single) As TorreZoStatus
        Return Barcode1DWrite(ImageID, BarcodeType, Data, DstLeft, DstTop, DstWidth, DstHeight, Color.FromArgb(FillColor), Alignment, Angle)
    End Function

    ''' <summary>
    ''' Renders the barcode into a separate image of DstWidth x DstHeight with a transparent
    ''' background, then draws that image onto the target at DstLeft, DstTop, rotating it first if
    ''' Angle is not zero.
    ''' </summary>
    Public Function Barcode1DWrite(ByVal ImageID As Int32, ByVal BarcodeType As Barcode1DWriterType, ByVal Data As String, ByVal DstLeft As Int32, ByVal DstTop As Int32, ByVal DstWidth As Int32, ByVal DstHeight As Int32, ByVal FillColor As Color, ByVal Alignment As BarcodeAlign, ByVal Angle As Single) As TorreZoStatus
        resetStatus()

        Dim gBmp As Image = Nothing

        If TorsaLio.Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then  'Checking if the ImageID is a valid TorreZo Image
            Try
                gBmp = TorsaLio.Internal.Barcode.Writer1D.Barcode.BarcodeCreator(BarcodeType, Data, False, FillColor, Color.Transparent, DstWidth, DstHeight, "YOUR_BARCODE_WRITER_KEY", "Arial", 10, CType(Alignment, Int32))
            Catch ex As Exception
                ' The barcode writer reports failure through a numeric exception message. That
                ' number is shifted by 1000 into the TorreZoStatus range.
                m_Stat = CType(CInt(ex.Message) + 1000, TorreZoStatus)
            End Try

            ' If the barcode could not be created, nothing is drawn and the image stays as it was.
            If m_Stat = TorreZoStatus.OK Then  'Checking if everything's OK
                ' GDI+ cannot create a Graphics object on an indexed pixel format, so such images
                ' are converted to 24 bpp first; the conversion changes the caller's image for
                ' good.
                If IsPixelFormatIndexed(ImageID) Then
                    m_Stat = ConvertTo24BppRGB(ImageID)
                End If
                If m_Stat = TorreZoStatus.OK Then  'Checking if everything's OK
                    Dim g As Graphics = Graphics.FromImage(TorsaLio.Globals.GdPictureBitmapManager.GetGdiplusBitmap(ImageID))
                    Dim m As New Matrix(1, 0, 0, 1, 0, 0)
                    g.PageUnit = GraphicsUnit.Pixel
                    ' Without rotation, nearest-neighbour drawing with no smoothing keeps the bar
                    ' edges sharp and unblended.
                    If Angle = 0 Then
                        g.InterpolationMode = InterpolationMode.NearestNeighbor
                        g.SmoothingMode = SmoothingMode.None
                    Else
                        g.InterpolationMode = InterpolationMode.HighQualityBicubic
                        g.SmoothingMode = SmoothingMode.HighQuality
                        ' RotateAt turns the drawing by Angle degrees about the top-left corner of
                        ' the destination rectangle, so the barcode pivots around DstLeft, DstTop.
                        m.RotateAt(Angle, New PointF(DstLeft, DstTop))
                        g.Transform = m
                    End If
                    g.DrawImage(gBmp, DstLeft, DstTop, DstWidth, DstHeight)
                    g.Dispose()
                    m.Dispose()
                End If
            End If
            ' The barcode image is released on every path; it is still Nothing if the writer
            ' threw.
            If gBmp IsNot Nothing Then gBmp.Dispose()
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' Returns the minimum width the barcode writer reports for the data. On failure it returns 0
    ''' and leaves the converted error code in m_Stat.
    ''' </summary>
    Public Function Barcode1DWriteGetMinWidth(ByVal BarcodeType As Barcode1DWriterType, ByVal Data As String) As Int32
        resetStatus()

        Dim ret As Int32 = 0

        Try
            ret = TorsaLio.Internal.Barcode.Writer1D.Barcode.BarcodeWidth(BarcodeType, Data, "YOUR_BARCODE_WRITER_KEY")
        Catch ex As Exception
            m_Stat = CType(CInt(ex.Message) + 1000, TorreZoStatus)
        End Try

        Return ret
    End Function

#End Region
#Region "Barcode Reader (QR)"
    ''' <summary>
    ''' Scans with scan mode 1 and an expected count of 1.
    ''' </summary>
    Public Function BarcodeQRReaderDoScan(ByVal ImageID As Int32) As TorreZoStatus
        resetStatus()
        Return BarcodeQRReaderDoScan(ImageID, 1)
    End Function

    Public Function BarcodeQRReaderDoScan(ByVal ImageID As Int32, ByVal ScanMode As BarcodeQRReaderScanMode) As TorreZoStatus
        resetStatus()
        Return BarcodeQRReaderDoScan(ImageID, ScanMode, 1)
    End Function


    ''' <summary>
    ''' SetRectFilter prepares m_RectFilter for this image before the scan. The results stay in
    ''' m_BarcodeQRReader for the getters below until the next scan or BarcodeQRReaderClear.
    ''' </summary>
    Public Function BarcodeQRReaderDoScan(ByVal ImageID As Int32, ByVal ScanMode As BarcodeQRReaderScanMode, ByVal ExpectedCount As Int32) As TorreZoStatus
        resetStatus()
        SetRectFilter(ImageID)
        m_Stat = m_BarcodeQRReader.ReadBarcodes(ImageID, m_RectFilter, ScanMode, False, False, ExpectedCount)
        Return m_Stat
    End Function

    ''' <summary>
    ''' Reports the number of barcodes found by the most recent scan.
    ''' </summary>
    Public Function BarcodeQRReaderGetBarcodeCount() As Int32
        resetStatus()
        Return m_BarcodeQRReader.GetBarcodeCount
    End Function

    ''' <summary>
    ''' The getters here index into the results of the most recent scan by BarcodeNo.
    ''' </summary>
    Public Function BarcodeQRReaderGetBarcodeValue(ByVal BarcodeNo As Int32) As String
        resetStatus()
        Return m_BarcodeQRReader.GetBarcodeValue(BarcodeNo)
    End Function

    Public Function BarcodeQRReaderGetBarcodeConfidence(ByVal BarcodeNo As Int32) As Single
        resetStatus()
        Return m_BarcodeQRReader.GetBarcodeConfidence(BarcodeNo)
    End Function

    Public Function BarcodeQRReaderGetVersion(ByVal BarcodeNo As Int32) As Int32
        resetStatus()
        Return m_BarcodeQRReader.GetBarcodeVersion(BarcodeNo)
    End Function

    ''' <summary>
    ''' X1/Y1 through X4/Y4 are four coordinate pairs of the barcode as located by the reader, each
    ''' read separately by index.
    ''' </summary>
    Public Function BarcodeQRReaderGetBarcodeX1(ByVal BarcodeNo As Int32) As Int32
        resetStatus()
        Return m_BarcodeQRReader.GetBarcodeX1(BarcodeNo)
    End Function

    Public Function BarcodeQRReaderGetBarcodeY1(ByVal BarcodeNo As Int32) As Int32
        resetStatus()
        Return m_BarcodeQRReader.GetBarcodeY1(BarcodeNo)
    End Function

    Public Function BarcodeQRReaderGetBarcodeX2(ByVal BarcodeNo As Int32) As Int32
        resetStatus()
        Return m_BarcodeQRReader.GetBarcodeX2(BarcodeNo)
    End Function

    Public Function BarcodeQRReaderGetBarcodeY2(ByVal BarcodeNo As Int32) As Int32
        resetStatus()
        Return m_BarcodeQRReader.GetBarcodeY2(BarcodeNo)
    End Function

    Public Function BarcodeQRReaderGetBarcodeX3(ByVal BarcodeNo As Int32) As Int32
        resetStatus()
        Return m_BarcodeQRReader.GetBarcodeX3(BarcodeNo)
    End Function

    Public Function BarcodeQRReaderGetBarcodeY3(ByVal BarcodeNo As Int32) As Int32
        resetStatus()
        Return m_BarcodeQRReader.GetBarcodeY3(BarcodeNo)
    End Function

    Public Function BarcodeQRReaderGetBarcodeX4(ByVal BarcodeNo As Int32) As Int32
        resetStatus()
        Return m_BarcodeQRReader.GetBarcodeX4(BarcodeNo)
    End Function

    Public Function BarcodeQRReaderGetBarcodeY4(ByVal BarcodeNo As Int32) As Int32
        resetStatus()
        Return m_BarcodeQRReader.GetBarcodeY4(BarcodeNo)
    End Function

    ''' <summary>
    ''' Discards the stored scan results; unlike the other methods, this one leaves m_Stat alone.
    ''' </summary>
    Public Sub BarcodeQRReaderClear()
        m_BarcodeQRReader.ClearScanner()
    End Sub

#End Region
#Region "Barcode Reader (PDF417)"

    ''' <summary>
    ''' Scans for PDF417 barcodes with scan mode 1 and an expected count of 1.
    ''' </summary>
    Public Function BarcodePDF417ReaderDoScan(ByVal ImageID As Int32) As TorreZoStatus
        resetStatus()
        Return BarcodePDF417ReaderDoScan(ImageID, 1)
    End Function

    Public Function BarcodePDF417ReaderDoScan(ByVal ImageID As Int32, ByVal ScanMode As BarcodePDF417ReaderScanMode) As TorreZoStatus
        resetStatus()
        Return BarcodePDF417ReaderDoScan(ImageID, ScanMode, 1)
    End Function

    ''' <summary>
    ''' Follows the QR flow: the rectangle filter is set for the image, then m_BarcodePDF417Reader
    ''' scans it and keeps the results.
    ''' </summary>
    Public Function BarcodePDF417ReaderDoScan(ByVal ImageID As Int32, ByVal ScanMode As BarcodePDF417ReaderScanMode, ByVal ExpectedCount As Int32) As TorreZoStatus
        resetStatus()
        SetRectFilter(ImageID)
        m_Stat = m_BarcodePDF417Reader.ReadBarcodes(ImageID, m_RectFilter, ScanMode, False, False, ExpectedCount)
        Return m_Stat
    End Function


#End Region

End Class
