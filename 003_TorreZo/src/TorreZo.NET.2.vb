Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.IO

Partial Public Class GdPictureImaging
    ''' <summary>
    ''' These are the size and format of the image last read by GetImageProperties. The remap and
    ''' colour-key code rely on them matching ImageID.
    ''' </summary>
    ''' <summary>
    ''' This is copied onto each new FTP session in SaveToFTP.
    ''' </summary>
    ''' <summary>
    ''' This is the status of the most recent operation. Public methods return it, and some test it
    ''' before doing their work.
    ''' </summary>
    ''' <summary>
    ''' This is replaced on every SaveToFTP call.
    ''' </summary>

    ''' <summary>
    ''' Add an ICC profile to an image file.
    ''' </summary>
    ''' <param name="ImagePath">Specify the path of the source image you want to add an ICC profile to. </param>
    ''' <param name="ProfilePath">Specify the path of the ICC profile you want to add to the image. </param>
    ''' <returns>This function returns a member of the GdPictureStatus enumeration.</returns>
    ''' <remarks>This function supports TIFF, PNG and JPEG image files.</remarks>
    Public Function ICCAddProfileToFile(ByVal ImagePath As String, ByVal ProfilePath As String) As GdPictureStatus
        Dim LeaveOpen As Boolean
        Dim MultiBitmap As IntPtr
        Dim FileHandle As IntPtr
        Dim ImageFormat As GDIMGPLUG_FORMAT
        Dim TiffComp As Integer
        Dim FIFFormat As Integer

        If Not modUnlock.CheckLicenseImageProc Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If

        ImagePath = modHelper.GoodPath(ImagePath)
        ProfilePath = modHelper.GoodPath(ProfilePath)

        ' And does not short-circuit, so all four checks run. A missing image or profile file
        ' gives FileNotFound.
        If File.Exists(ImagePath) And Len(ImagePath) > 0 And File.Exists(ProfilePath) And Len(ProfilePath) > 0 Then
            ImageFormat = CType(modgdimgplug._GDIMGPLUG_GetFileType(ImagePath), GDIMGPLUG_FORMAT)
            ' Only TIFF, PNG and JPEG receive a profile. Any other detected type returns
            ' UnsupportedImageFormat without touching the file.
            If ImageFormat = GDIMGPLUG_FORMAT.FIF_TIFF Or ImageFormat = GDIMGPLUG_FORMAT.FIF_PNG Or ImageFormat = GDIMGPLUG_FORMAT.FIF_JPEG Then
                FIFFormat = CInt(ImageFormat)

                ' The loader reports through LeaveOpen and FileHandle how the bitmap was opened,
                ' and the cleanup at the end must take the matching branch.
                MultiBitmap = modgdimgplug.GDIMGPLUG_Loader(FIFFormat, ImagePath, LeaveOpen, True, FileHandle)
                If MultiBitmap <> IntPtr.Zero Then
                    If modgdimgplug.GDIMGPLUG_CreateICCProfileFromFile(MultiBitmap, ProfilePath) <> 1 Then
                        m_Stat = GdPictureStatus.GenericError
                    Else
                        ' The image is written back over ImagePath, so the source file itself receives
                        ' the profile.
                        Select Case ImageFormat
                            Case GDIMGPLUG_FORMAT.FIF_TIFF
                                TiffComp = modMain.GetTiffCompressionGdimgplug(MultiBitmap)
                                ' The existing TIFF compression is read back and passed to the save,
                                ' so the rewritten file keeps it.
                                m_Stat = CType(IIf(modgdimgplug.GDIMGPLUG_Save(ImageFormat, MultiBitmap, ImagePath, 1 Or TiffComp), GdPictureStatus.OK, GdPictureStatus.GenericError), GdPictureStatus)
                            Case GDIMGPLUG_FORMAT.FIF_JPEG
                                m_Stat = CType(IIf(modgdimgplug.GDIMGPLUG_Save(ImageFormat, MultiBitmap, ImagePath, 0), GdPictureStatus.OK, GdPictureStatus.GenericError), GdPictureStatus)
                            Case GDIMGPLUG_FORMAT.FIF_PNG
                                m_Stat = CType(IIf(modgdimgplug.GDIMGPLUG_Save(ImageFormat, MultiBitmap, ImagePath, 0), GdPictureStatus.OK, GdPictureStatus.GenericError), GdPictureStatus)
                        End Select
                    End If

                    ' When the loader kept the file open, the bitmap and the file handle are
                    ' released separately. Otherwise a single unload frees the bitmap.
                    If LeaveOpen Then
                        modgdimgplug.GDIMGPLUG_CloseMultiBitmap(MultiBitmap, 0)
                        modgdimgplug.GDIMGPLUG_CloseFileHandle(FileHandle)
                    Else
                        modgdimgplug.GDIMGPLUG_Unload(MultiBitmap)
                    End If
                Else
                    ' A zero handle from the loader is reported as OutOfMemory, whatever the
                    ' cause.
                    m_Stat = GdPictureStatus.OutOfMemory
                End If
            Else
                m_Stat = GdPictureStatus.UnsupportedImageFormat
            End If
        Else
            m_Stat = GdPictureStatus.FileNotFound
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' This function allows you to change the color palette of an indexed image by replacing existing colors with new specified colors.
    ''' </summary>
    ''' <param name="ImageID">Specify the ID of the current image that will be remapped.</param>
    ''' <param name="RemapTable">Use this parameter to specify an array of ColorMap structures to describe how the colors are remapped: 
    ''' the array oldColor member of the structure specify a color in the existing image, 
    ''' and the newColor member of the structure specifies the new color with which to replace the old color.</param>
    ''' <returns>This function returns a member of the GdPictureStatus enumeration.</returns>
    Public Function SetColorRemap(ByVal ImageID As Integer, ByRef RemapTable() As ColorMap) As GdPictureStatus
        Dim ColorMapStructure() As modTypes.ColorMapStructure

        If ImageID <> 0 Then
            ' There is one native entry per ColorMap, and each holds both colours as ARGB
            ' integers.
            ReDim ColorMapStructure(RemapTable.Length - 1)

            Dim i, DestImageID As Integer
            Dim ImageAttributesHandle As IntPtr
            Dim DestGraphicsContext As IntPtr
            Dim PixelFormatToAcquire As Imaging.PixelFormat

            DestImageID = 0
            i = 0
            For j As Integer = 0 To RemapTable.Length - 1
                ColorMapStructure(i).oldColor = RemapTable(j).OldColor.ToArgb
                ColorMapStructure(i).newColor = RemapTable(j).NewColor.ToArgb
                i += 1
            Next

            ' m_Stat still holds the status of the previous call on this instance, so a failure
            ' left by an earlier operation stops the remap here.
            If m_Stat = GdPictureStatus.OK Then
                m_Stat = modMain.CreateImageAttributes(ImageAttributesHandle)

                If m_Stat = GdPictureStatus.OK Then

                    ' The count is UBound plus one, so 3 entries give UBound 2 and a count of 3.
                    ' The first element is passed by reference as the start of the table, so
                    ' RemapTable needs at least one entry.
                    m_Stat = modMain.SetImageAttributesRemapTable(ImageAttributesHandle, 0, 1, UBound(ColorMapStructure) + 1, ColorMapStructure(0))

                    If m_Stat = GdPictureStatus.OK Then
                        GetImageProperties(ImageID)

                        ' GDI+ cannot open a Graphics on an indexed pixel format, so an indexed
                        ' source is drawn onto a 24bpp target. The remapped result is therefore no
                        ' longer indexed.
                        If IsPixelFormatIndexed(ImageID) Then
                            'indexed image
                            PixelFormatToAcquire = Imaging.PixelFormat.Format24bppRgb
                        Else
                            PixelFormatToAcquire = m_CurrentImagePixelFormat
                        End If

                        m_Stat = modMain.CreateBitmapFromScan0(m_CurrentImageWidth, m_CurrentImageHeight, 0, PixelFormatToAcquire, IntPtr.Zero, DestImageID, False, False)

                        If m_Stat = GdPictureStatus.OK Then

                            m_Stat = modMain.GetImageGraphicsContext(DestImageID, DestGraphicsContext, PixelFormatToAcquire, False)

                            If m_Stat = GdPictureStatus.OK Then
                                modMain.SetDrawingDefault(DestGraphicsContext)
                                m_Stat = modMain.DrawImageRectRectI(DestGraphicsContext, ImageID, 0, 0, m_CurrentImageWidth, m_CurrentImageHeight, 0, 0, m_CurrentImageWidth, m_CurrentImageHeight, GraphicsUnit.Pixel, ImageAttributesHandle)

                                If m_Stat = GdPictureStatus.OK Then
                                    SetImageProperties(DestImageID, False)
                                    ImageID = modMain.UpdateGdPictureImage(ImageID, DestImageID)
                                Else
                                    modMain.DeleteGraphics(DestGraphicsContext)

                                    modMain.DisposeImage(DestImageID)
                                    ' Setting the context to Nothing turns it into IntPtr.Zero, so
                                    ' the check below does not delete the same graphics context a
                                    ' second time.
                                    DestGraphicsContext = Nothing
                                End If
                                If DestGraphicsContext <> IntPtr.Zero Then modMain.DeleteGraphics(DestGraphicsContext)

                            Else
                                modMain.DisposeImage(DestImageID)
                            End If

                        End If

                        ' The attributes are released here whether or not creating the bitmap, the
                        ' context or the drawing succeeded.
                        modMain.DisposeImageAttributes(ImageAttributesHandle)


                    End If

                End If
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' Create a transparent image by specifying a range of transparent colors.
    ''' </summary>
    ''' <param name="ImageID">Specify the ID of the current image that will be remapped.</param>
    ''' <param name="ColorLow">Specify the lower value of the transparent color range to apply to the image.</param>
    ''' <param name="ColorHigh">Specify the higher value of the transparent color range to apply to the image.</param>
    ''' <returns>This function returns a member of the GdPictureStatus enumeration.</returns>
    Public Function SetColorKey(ByVal ImageID As Integer, ByVal ColorLow As Color, ByVal ColorHigh As Color) As GdPictureStatus
        Dim ImageAttributesHandle As IntPtr
        Dim DestGraphicsContext As IntPtr
        Dim DestImageID As Integer
        Dim PixelFormatToAcquire As Imaging.PixelFormat

        If ImageID <> 0 Then

            m_Stat = modMain.CreateImageAttributes(ImageAttributesHandle)

            If m_Stat = GdPictureStatus.OK Then

                ' GDI+ colour keying makes a pixel transparent when each of its channels lies
                ' between the matching channels of ColorLow and ColorHigh. A range from (0,0,0) to
                ' (10,10,10) clears near-black pixels.
                m_Stat = modMain.SetImageAttributesColorKeys(ImageAttributesHandle, 0, 1, ColorLow, ColorHigh)

                If m_Stat = GdPictureStatus.OK Then
                    GetImageProperties(ImageID)

                    ' An indexed source is drawn onto a 24bpp target because GDI+ cannot open a
                    ' Graphics on an indexed bitmap. The keyed result is therefore not indexed.
                    If IsPixelFormatIndexed(ImageID) Then
                        'indexed image
                        PixelFormatToAcquire = Imaging.PixelFormat.Format24bppRgb
                    Else
                        PixelFormatToAcquire = m_CurrentImagePixelFormat
                    End If

                    m_Stat = modMain.CreateBitmapFromScan0(m_CurrentImageWidth, m_CurrentImageHeight, 0, PixelFormatToAcquire, IntPtr.Zero, DestImageID, False, False)

                    If m_Stat = GdPictureStatus.OK Then

                        m_Stat = modMain.GetImageGraphicsContext(DestImageID, DestGraphicsContext, PixelFormatToAcquire, False)


                        If m_Stat = GdPictureStatus.OK Then
                            modMain.SetDrawingDefault(DestGraphicsContext)
                            m_Stat = modMain.DrawImageRectRectI(DestGraphicsContext, ImageID, 0, 0, m_CurrentImageWidth, m_CurrentImageHeight, 0, 0, m_CurrentImageWidth, m_CurrentImageHeight, GraphicsUnit.Pixel, ImageAttributesHandle)

                            If m_Stat = GdPictureStatus.OK Then
                                SetImageProperties(DestImageID, False)
                                ImageID = modMain.UpdateGdPictureImage(ImageID, DestImageID)
                            Else
                                modMain.DeleteGraphics(DestGraphicsContext)

                                modMain.DisposeImage(DestImageID)
                                ' Setting the context to Nothing turns it into IntPtr.Zero, so the
                                ' check below skips the context that was already deleted on this
                                ' failure path.
                                DestGraphicsContext = Nothing
                            End If
                            If DestGraphicsContext <> IntPtr.Zero Then modMain.DeleteGraphics(DestGraphicsContext)

                        Else
                            modMain.DisposeImage(DestImageID)
                        End If

                    End If

                    ' The attributes are released here whether or not creating the bitmap, the
                    ' context or the drawing succeeded.
                    modMain.DisposeImageAttributes(ImageAttributesHandle)
                End If
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' This function acquires a 256-element array of long values that represents the Red 32-bit color histogram from an image. 
    ''' </summary>
    ''' <param name="ImageID">Specify the ID of the current image that will be used for the graphic histogram.</param>
    ''' <param name="arHistoR">Specify an array of 256 long values variable to acquire the Red 32-bit color histogram by reference. </param>
    ''' <returns>This function returns a member of the GdPictureStatus enumeration.</returns>
    Public Function HistogramGetRed(ByVal ImageID As Integer, ByRef arHistoR() As Integer) As GdPictureStatus
        ' Green, blue and alpha go into one-element throwaway arrays, which HistogramGetARGB grows
        ' to 256 and which are dropped afterwards. The status is the one that call left in m_Stat.
        Dim arHistoG() As Integer = {0}
        Dim arHistoB() As Integer = {0}
        Dim arHistoA() As Integer = {0}

        HistogramGetARGB(ImageID, arHistoA, arHistoR, arHistoG, arHistoB)

        arHistoA = Nothing
        arHistoG = Nothing
        arHistoB = Nothing

        Return m_Stat
    End Function

    ''' <summary>
    ''' This function acquires a 256-element array of long values that represents the Green 32-bit color histogram from an image.
    ''' </summary>
    ''' <param name="ImageID">Specify the ID of the current image that will be used for the graphic histogram.</param>
    ''' <param name="arHistoG">Specify an array of 256 long values variable to acquire the Green 32-bit color histogram by reference.</param>
    ''' <returns>This function returns a member of the GdPictureStatus enumeration.</returns>
    Public Function HistogramGetGreen(ByVal ImageID As Integer, ByRef arHistoG() As Integer) As GdPictureStatus
        ' Red, blue and alpha go into throwaway arrays that the full histogram call grows and that
        ' are then dropped. The status comes from m_Stat.
        Dim arHistoR() As Integer = {0}
        Dim arHistoB() As Integer = {0}
        Dim arHistoA() As Integer = {0}

        HistogramGetARGB(ImageID, arHistoA, arHistoR, arHistoG, arHistoB)

        arHistoA = Nothing
        arHistoR = Nothing
        arHistoB = Nothing

        Return m_Stat
    End Function

    ''' <summary>
    ''' This function acquires a 256-element array of long values that represents the Blue 32-bit color histogram from an image.
    ''' </summary>
    ''' <param name="ImageID">Specify the ID of the current image that will be used for the graphic histogram.</param>
    ''' <param name="arHistoB">Specify an array of 256 long values variable to acquire the Blue 32-bit color histogram by reference.</param>
    ''' <returns>This function returns a member of the GdPictureStatus enumeration.</returns>
    Public Function HistogramGetBlue(ByVal ImageID As Integer, ByRef arHistoB() As Integer) As GdPictureStatus
        ' Red, green and alpha go into throwaway arrays that the full histogram call grows and
        ' that are then dropped. The status comes from m_Stat.
        Dim arHistoG() As Integer = {0}
        Dim arHistoR() As Integer = {0}
        Dim arHistoA() As Integer = {0}

        HistogramGetARGB(ImageID, arHistoA, arHistoR, arHistoG, arHistoB)

        arHistoA = Nothing
        arHistoG = Nothing
        arHistoR = Nothing

        Return m_Stat
    End Function

    ''' <summary>
    ''' This function acquires a 256-element array of long values that represents the Alpha 32-bit color histogram from an image.
    ''' </summary>
    ''' <param name="ImageID">Specify the ID of the current image that will be used for the graphic histogram.</param>
    ''' <param name="arHistoA">Specify an array of 256 long values variable to acquire the Alpha 32-bit color histogram by reference.</param>
    ''' <returns>This function returns a member of the GdPictureStatus enumeration.</returns>
    Public Function HistogramGetAlpha(ByVal ImageID As Integer, ByRef arHistoA() As Integer) As GdPictureStatus
        ' Red, green and blue go into throwaway arrays that the full histogram call grows and that
        ' are then dropped. The status comes from m_Stat.
        Dim arHistoR() As Integer = {0}
        Dim arHistoG() As Integer = {0}
        Dim arHistoB() As Integer = {0}

        HistogramGetARGB(ImageID, arHistoA, arHistoR, arHistoG, arHistoB)

        arHistoR = Nothing
        arHistoG = Nothing
        arHistoB = Nothing

        Return m_Stat
    End Function

    ''' <summary>
    ''' This function acquires four array of 256-element long values that represent the Alpha, Red, Green and Blue 32-bit color histogram from an image. 
    ''' </summary>
    ''' <param name="arHistoA">Specify an array of 256 elements to acquire the Alpha 32-bit color histogram by reference.</param>
    ''' <param name="arHistoR">Specify an array of 256 elements to acquire the Red 32-bit color histogram by reference.</param>
    ''' <param name="arHistoG">Specify an array of 256 elements to acquire the Green 32-bit color histogram by reference.</param>
    ''' <param name="arHistoB">Specify an array of 256 elements to acquire the Blue 32-bit color histogram by reference.</param>
    ''' <returns>This function returns a member of the GdPictureStatus enumeration.</returns>
    Public Function HistogramGetARGB(ByVal ImageID As Integer, ByRef arHistoA() As Integer, ByRef arHistoR() As Integer, ByRef arHistoG() As Integer, ByRef arHistoB() As Integer) As GdPictureStatus
        Dim PixelArray(0) As modTypes.ColorARGB
        Dim RectToLock As modTypes.RECT
        Dim BitmapData As modTypes.BitmapData

        If Not modUnlock.CheckLicenseImageProc Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If


        If ImageID <> 0 Then
            ' An array of 256 or more elements is kept with its contents, so new counts add to
            ' whatever it already holds. A shorter or empty array is replaced with 256 zeroed
            ' bins.
            If modHelper.ArraySize1DInteger(arHistoA) < 256 Then
                ReDim arHistoA(255)
            End If
            If modHelper.ArraySize1DInteger(arHistoR) < 256 Then
                ReDim arHistoR(255)
            End If
            If modHelper.ArraySize1DInteger(arHistoG) < 256 Then
                ReDim arHistoG(255)
            End If
            If modHelper.ArraySize1DInteger(arHistoB) < 256 Then
                ReDim arHistoB(255)
            End If

            ' m_Stat still holds the status of the previous call on this instance, so a failure
            ' left by an earlier operation skips the counting.
            If m_Stat = GdPictureStatus.OK Then
                RectToLock.Top = 0
                RectToLock.LeftRect = 0
                RectToLock.Bottom = GetHeight(ImageID)
                RectToLock.RightRect = GetWidth(ImageID)

                ' One ColorARGB per pixel, so a 640x480 image needs 307200 elements.
                m_Stat = modHelper.AllocateArrayOfColorARGB(PixelArray, RectToLock.Bottom * RectToLock.RightRect)
                If m_Stat = GdPictureStatus.OK Then
                    BitmapData.Height = RectToLock.Bottom
                    BitmapData.Width = RectToLock.RightRect
                    ' The loop below reads PixelArray as Width*Height back-to-back pixels, so the
                    ' stride must equal Width*4 bytes, for example 400 for a width of 100.
                    BitmapData.stride = modMain.GetStrideNext32(RectToLock.RightRect, 32)
                    ' Pixels are read as premultiplied ARGB, so the red, green and blue bins hold
                    ' colour scaled by alpha. A pure red pixel at alpha 128 counts near red 128,
                    ' not 255, and a fully transparent pixel counts as 0 in every colour bin.
                    BitmapData.PixelFormat = PixelFormat.Format32bppPArgb
                    BitmapData.scan0 = modHelper.Vb6VarPtr(PixelArray)


                    m_Stat = modMain.BitmapLockBits(ImageID, RectToLock, 5, PixelFormat.Format32bppPArgb, BitmapData, True)

                    If m_Stat = GdPictureStatus.OK Then

                        ' BitmapData points the lock at PixelArray, so counting reads that array
                        ' after unlock rather than the bitmap's own memory.
                        m_Stat = modMain.BitmapUnlockBits(ImageID, BitmapData)

                        If m_Stat = GdPictureStatus.OK Then
                            ' Each bin index is a channel byte from 0 to 255, so the 256-element
                            ' arrays always fit. An image with no pixels leaves them untouched.
                            For i As Integer = 0 To (RectToLock.Bottom * RectToLock.RightRect) - 1
                                arHistoA(CInt(PixelArray(i).Alpha)) += 1
                                arHistoR(CInt(PixelArray(i).Red)) += 1
                                arHistoG(CInt(PixelArray(i).Green)) += 1
                                arHistoB(CInt(PixelArray(i).Blue)) += 1
                            Next
                        End If
                    End If
                End If
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If

        PixelArray = Nothing

        Return m_Stat
    End Function

    ''' <summary>
    ''' This function acquires a 256-element long array that contains the indexed palette histogram of an indexed image.
    ''' </summary>
    ''' <returns>This function returns a member of the GdPictureStatus enumeration.</returns>
    Public Function HistogramGet8Bpp(ByVal ImageID As Integer, ByRef ArHistoPal() As Integer) As GdPictureStatus
        Dim PixelArray() As Byte
        Dim RectToLock As modTypes.RECT
        Dim BitmapData As modTypes.BitmapData
        Dim CurrentIndex As Integer
        Dim Index As Integer
        Dim PixelFormatSrc As PixelFormat

        If Not modUnlock.CheckLicenseImageProc Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If

        If ImageID <> 0 Then
            m_Stat = modMain.GetImagePixelFormat(ImageID, PixelFormatSrc)
            If m_Stat = GdPictureStatus.OK Then
                ' Only 8bpp indexed is counted. 1bpp and 4bpp indexed images also get
                ' NotIndexedPixelFormat.
                If PixelFormatSrc = PixelFormat.Format8bppIndexed Then
                    ' An array of 256 or more elements keeps its old counts and the new ones are
                    ' added to them. A shorter or empty array is replaced with 256 zeroed bins.
                    If modHelper.ArraySize1DInteger(ArHistoPal) < 256 Then
                        ReDim ArHistoPal(255)
                    End If
                Else
                    m_Stat = GdPictureStatus.NotIndexedPixelFormat
                End If
            End If


            If m_Stat = GdPictureStatus.OK Then
                RectToLock.Top = 0
                RectToLock.LeftRect = 0
                RectToLock.Bottom = GetHeight(ImageID)
                RectToLock.RightRect = GetWidth(ImageID)

                ' From here on any runtime error jumps to L0. VB error 7 (out of memory), as a
                ' large ReDim can raise, becomes OutOfMemory, and any other error becomes
                ' GenericError.
                On Error GoTo L0
                ReDim PixelArray(RectToLock.Bottom * RectToLock.RightRect - 1)

                BitmapData.Height = RectToLock.Bottom
                BitmapData.Width = RectToLock.RightRect
                ' One byte per pixel with the stride equal to the width leaves no row padding in
                ' PixelArray, which the flat loop below depends on. A 10x3 image fills indices 0
                ' to 29.
                BitmapData.stride = RectToLock.RightRect
                BitmapData.PixelFormat = PixelFormat.Format8bppIndexed
                BitmapData.scan0 = modHelper.Vb6VarPtr(PixelArray)


                m_Stat = modMain.BitmapLockBits(ImageID, RectToLock, 5, PixelFormat.Format8bppIndexed, BitmapData, True)

                If m_Stat = GdPictureStatus.OK Then
                    m_Stat = modMain.BitmapUnlockBits(ImageID, BitmapData)
                    If m_Stat = GdPictureStatus.OK Then
                        For Index = 0 To (RectToLock.Bottom * RectToLock.RightRect) - 1
                            CurrentIndex = CInt(PixelArray(Index))
                            ' Palette indices are bytes from 0 to 255, so an array of at least 256
                            ' elements cannot be indexed out of range.
                            ArHistoPal(CurrentIndex) += 1
                        Next
                    End If
                End If

            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If

' This label is also reached on normal completion. Err.Number is then 0 and m_Stat stays as set
' above.
L0:
        If (Err.Number <> 0) Then
            Select Case Err.Number
                Case 7
                    m_Stat = GdPictureStatus.OutOfMemory
                Case Else
                    m_Stat = GdPictureStatus.GenericError
            End Select
        End If

        PixelArray = Nothing

        Return m_Stat
    End Function

    ''' <summary>
    ''' Save an image as a BMP file.
    ''' </summary>
    ''' <param name="ImageID">Specify the ID of the image to save as BMP.</param>
    ''' <param name="FilePath">Specify the path of the BMP file to be created.</param>
    ''' <returns>This function returns a member of the GdPictureStatus enumeration.</returns>
    Public Function SaveAsBMP(ByVal ImageID As Integer, ByVal FilePath As String) As GdPictureStatus
        If Not modUnlock.CheckLicenseImageProc Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If
        If ImageID <> 0 Then
            m_Stat = modMain.SaveAsBMP(ImageID, FilePath)
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Save an image as a Windows BMP file.
    ''' </summary>
    ''' <param name="ImageID">Specify the ID of the image to save as WBMP.</param>
    ''' <param name="FilePath">Specify the path of the WBMP file to be created.</param>
    ''' <returns>This function returns a member of the GdPictureStatus enumeration.</returns>
    Public Function SaveAsWBMP(ByVal ImageID As Integer, ByVal FilePath As String) As GdPictureStatus
        If Not modUnlock.CheckLicenseImageProc Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If
        If ImageID <> 0 Then
            m_Stat = modMain.SaveAsWBMPGdImgPlug(ImageID, FilePath)
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Save an image as a XPM file.
    ''' </summary>
    Public Function SaveAsXPM(ByVal ImageID As Integer, ByVal FilePath As String) As GdPictureStatus
        If Not modUnlock.CheckLicenseImageProc Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If
        If ImageID <> 0 Then
            m_Stat = modMain.SaveAsXPMGdImgPlug(ImageID, FilePath)
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Save an image as ICO file and specify a transparent color.
    ''' </summary>
    ''' <param name="ImageID">Specify the ID of the image to save as ICO.</param>
    ''' <param name="FilePath">Specify the path of the ICO file to be created.</param>
    ''' <param name="TransparentColor">Specify the transparent color.</param>
    Public Overloads Function SaveAsICO(ByVal ImageID As Integer, ByVal FilePath As String, ByVal TransparentColor As Color) As GdPictureStatus
        Return SaveAsICO(ImageID, FilePath, True, TransparentColor, IconSize.IconSize32x32)
    End Function

    ''' <summary>
    ''' Save an image as a standard icon file.
    ''' </summary>
    ''' <returns>This function returns a member of the GdPictureStatus enumeration.</returns>
    Public Overloads Function SaveAsICO(ByVal ImageID As Integer, ByVal FilePath As String) As GdPictureStatus
        ' Nothing becomes Color.Empty here. It is ignored because HasTransparentColor is False.
        Return SaveAsICO(ImageID, FilePath, False, Nothing, IconSize.IconSize32x32)
    End Function

    ''' <summary>
    ''' Save an image as a standard icon file.
    ''' </summary>
    ''' <returns>This function returns a member of the GdPictureStatus enumeration.</returns>
    Public Overloads Function SaveAsICO(ByVal ImageID As Integer, ByVal FilePath As String, ByVal IconSize As IconSize) As GdPictureStatus
        Return SaveAsICO(ImageID, FilePath, False, Nothing, IconSize)
    End Function

    ''' <summary>
    ''' Save an image as ICO file and specify a transparent color.
    ''' </summary>
    ''' <param name="ImageID">Specify the ID of the image to save as ICO.</param>
    ''' <param name="FilePath">Specify the path of the ICO file to be created.</param>
    ''' <param name="TransparentColor">Specify the transparent color.</param>
    ''' <param name="IconSize">Specify the size of the icon to be created.</param>
    Public Overloads Function SaveAsICO(ByVal ImageID As Integer, ByVal FilePath As String, ByVal TransparentColor As Color, ByVal IconSize As IconSize) As GdPictureStatus
        Return SaveAsICO(ImageID, FilePath, True, TransparentColor, IconSize)
    End Function

    Private Overloads Function SaveAsICO(ByVal ImageID As Integer, ByVal FilePath As String, ByVal HasTransparentColor As Boolean, ByVal TransparentColor As Color, ByVal IconSize As IconSize) As GdPictureStatus
        Dim BpcInt As Integer
        Dim DestHeightInt As Integer
        Dim DestWidthInt As Integer
        ' Only the two listed sizes set the target dimensions.
        Select Case IconSize
            Case IconSize.IconSize16x16
                DestWidthInt = 16 : DestHeightInt = 16
            Case IconSize.IconSize32x32
                DestWidthInt = 32 : DestHeightInt = 32
        End Select

        If Not modUnlock.CheckLicenseImageProc Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If

        ' Without the plug-in no icon file is written and GdimgplugDllRequired is returned.
        If modgdimgplug.EnableGdImgPlug Then
            Dim DestImageID As Integer
            ' An image already at icon size is cloned to 32bpp PARGB unchanged. Any other size is
            ' resampled with bicubic interpolation into a new 32bpp PARGB bitmap, and the aspect
            ' ratio is not kept, so 256x128 is squeezed to 32x32.
            If GetWidth(ImageID) = DestWidthInt And GetHeight(ImageID) = DestHeightInt Then
                ' The value passed to SetTransparencyColor differs: 100 for the unscaled clone and
                ' 80 for a resampled image.
                BpcInt = 100
                DestImageID = CreateClonedGdPictureImage32BppPARGB(ImageID)
            Else
                BpcInt = 80
                m_Stat = modMain.CreateBitmapFromScan0(DestWidthInt, DestHeightInt, 0, PixelFormat.Format32bppPArgb, IntPtr.Zero, DestImageID, False, False)
                If m_Stat = GdPictureStatus.OK Then
                    m_Stat = modMain.DrawImageRect(DestImageID, ImageID, 0, 0, DestWidthInt, DestHeightInt, 0, 0, GetWidth(ImageID), GetHeight(ImageID), InterpolationMode.HighQualityBicubic)
                End If
            End If

            If m_Stat = GdPictureStatus.OK Then
                ' Transparency is applied to the copy, so the caller's image is not changed by
                ' saving an icon.
                If HasTransparentColor Then SetTransparencyColor(DestImageID, TransparentColor, BpcInt)
                m_Stat = modMain.SaveAsICOGdImgPlug(DestImageID, FilePath)
                modMain.DisposeImage(DestImageID)
            End If
        Else
            m_Stat = GdPictureStatus.GdimgplugDllRequired
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Save an image as GIF format.
    ''' </summary>
    ''' <param name="ImageID">Specify the ID of the image to save as GIF.</param>
    ''' <param name="FilePath">Specify the path of the GIF file to be created.</param>
    ''' <returns>This function returns a member of the GdPictureStatus enumeration.</returns>
    Public Function SaveAsGIF(ByVal ImageID As Integer, ByVal FilePath As String) As GdPictureStatus
        If Not modUnlock.CheckLicenseImageProc Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If
        If ImageID <> 0 Then
            m_Stat = modMain.SaveAsGIF(ImageID, FilePath, False)
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Save an image as PNG format.
    ''' </summary>
    ''' <param name="ImageID">Specify the ID of the image to save as PNG.</param>
    ''' <param name="FilePath">Specify the path of the PNG file to be created.</param>
    ''' <returns>This function returns a member of the GdPictureStatus enumeration.</returns>
    Public Function SaveAsPNG(ByVal ImageID As Integer, ByVal FilePath As String) As GdPictureStatus
        If Not modUnlock.CheckLicenseImageProc Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If
        If ImageID <> 0 Then
            m_Stat = modMain.SaveAsPNG(ImageID, FilePath, False)
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Save an image as JPEG format.
    ''' </summary>
    ''' <param name="ImageID">Specify the ID of the image to save as JPEG.</param>
    ''' <param name="FilePath">Specify the path of the JPG file to be created.</param>
    ''' <returns>This function returns a member of the GdPictureStatus enumeration.</returns>
    Public Overloads Function SaveAsJPEG(ByVal ImageID As Integer, ByVal FilePath As String) As GdPictureStatus
        ' The default JPEG quality is 75, the same value the upload methods use as their fallback.
        Return SaveAsJPEG(ImageID, FilePath, 75)
    End Function

    ''' <summary>
    ''' Save an image as JPEG format.
    ''' </summary>
    ''' <param name="ImageID">Specify the ID of the image to save as JPEG.</param>
    ''' <param name="FilePath">Specify the path of the JPG file to be created.</param>
    ''' <param name="Quality">Specify the quality level of the JPEG file to be created.</param>
    ''' <returns>This function returns a member of the GdPictureStatus enumeration.</returns>
    Public Overloads Function SaveAsJPEG(ByVal ImageID As Integer, ByVal FilePath As String, ByVal Quality As Integer) As GdPictureStatus
        If Not modUnlock.CheckLicenseImageProc Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If
        If ImageID <> 0 Then
            m_Stat = modMain.SaveAsJPEG(ImageID, FilePath, Quality, False, False)
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Save an image as TGA file.
    ''' </summary>
    ''' <param name="ImageID">Specify the ID of the image to save as TGA.</param>
    ''' <param name="FilePath">Specify the path of the TGA file to be created.</param>
    ''' <returns>This function returns a member of the GdPictureStatus enumeration.</returns>
    Public Function SaveAsTGA(ByVal ImageID As Integer, ByVal FilePath As String) As GdPictureStatus
        If Not modUnlock.CheckLicenseImageProc Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If
        If ImageID <> 0 Then
            m_Stat = modMain.SaveAsTGAGdImgPlug(ImageID, FilePath)
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Save an image as PBM file.
    ''' </summary>
    ''' <param name="ImageID">Specify the ID of the image to save as PBM.</param>
    ''' <param name="FilePath">Specify the path of the PBM file to be created.</param>
    Public Function SaveAsPBM(ByVal ImageID As Integer, ByVal FilePath As String) As GdPictureStatus
        If Not modUnlock.CheckLicenseImageProc Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If
        If ImageID <> 0 Then
            m_Stat = modMain.SaveAsPBMGdImgPlug(ImageID, FilePath)
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Save an image as WMF file.
    ''' </summary>
    ''' <param name="ImageID">Specify the ID of the image to save as WMF.</param>
    ''' <param name="FilePath">Specify the path of the WMF file to be created.</param>
    Public Function SaveAsWMF(ByVal ImageID As Integer, ByVal FilePath As String) As GdPictureStatus
        If Not modUnlock.CheckLicenseImageProc Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If

        If ImageID <> 0 Then

            Dim gr As Graphics
            Dim hdc As IntPtr = GetDCFromTorreZoImage(ImageID)
            Dim metafile1 As Metafile
            Try
                metafile1 = New Metafile(FilePath, hdc)
            Catch ex As Exception
                ' A metafile that cannot be made gives the DC back and ends with a status.
                ReleaseTorreZoImageDC(hdc)
                m_Stat = ToGdPictureStatus(ex)
                Return m_Stat
            End Try
            gr = Graphics.FromImage(metafile1)

            ' The metafile needs the image's DC only as a reference device at construction, so the
            ' DC is released before drawing.
            ReleaseTorreZoImageDC(hdc)

            gr.SmoothingMode = SmoothingMode.None
            ' The image is drawn at its own size, with no smoothing or interpolation that could
            ' blend pixels.
            gr.InterpolationMode = InterpolationMode.NearestNeighbor

            Try
                gr.DrawImage(modMain.GetGdiplusBitmap(ImageID), 0, 0, GetWidth(ImageID), GetHeight(ImageID))
                m_Stat = GdPictureStatus.OK
            Catch
                ' Any exception from drawing, not only a memory failure, is reported as
                ' OutOfMemory.
                m_Stat = GdPictureStatus.OutOfMemory
            End Try

            ' The Graphics is disposed before the metafile so that recording is finished before
            ' the file is closed.
            gr.Dispose()
            metafile1.Dispose()
        Else
            m_Stat = GdPictureStatus.GenericError

        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Save an image as a OpenEXR file.
    ''' </summary>
    ''' <param name="ImageID">Specify the ID of the image to save as EXR.</param>
    ''' <param name="FilePath">Specify the path of the EXR file to be created.</param>
    ''' <param name="Compression">Specify the compression method used to reduce the size of the EXR file.</param>
    ''' <returns>This function returns a member of the GdPictureStatus enumeration.</returns>
    Public Function SaveAsEXR(ByVal ImageID As Integer, ByVal FilePath As String, ByVal Compression As ExrCompression) As GdPictureStatus
        If Not modUnlock.CheckLicenseImageProc Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If
        If ImageID <> 0 Then
            m_Stat = modMain.SaveAsEXRGdImgPlug(ImageID, FilePath, Compression)
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Save an image as JPEG2000 format.
    ''' </summary>
    ''' <param name="ImageID">Specify the ID of the image to save as JPEG2000.</param>
    ''' <param name="FilePath">Specify the path of the JPEG2000 file to be created.</param>
    ''' <returns>This function returns a member of the GdPictureStatus enumeration.</returns>
    Public Overloads Function SaveAsJ2K(ByVal ImageID As Integer, ByVal FilePath As String) As GdPictureStatus
        ' The default rate of 16 means a 1/16 compression ratio.
        Return SaveAsJ2K(ImageID, FilePath, 16)
    End Function

    ''' <summary>
    ''' Save an image as JPEG2000 format.
    ''' </summary>
    ''' <param name="ImageID">Specify the ID of the image to save as JPEG2000.</param>
    ''' <param name="FilePath">Specify the path of the JPEG2000 file to be created.</param>
    ''' <param name="Rate">Specifies the compression ratio (for exemple 16 results in a 1/16 compression ratio). The ratio must be lower or equal to 1000.</param>
    ''' <returns>This function returns a member of the GdPictureStatus enumeration.</returns>
    Public Overloads Function SaveAsJ2K(ByVal ImageID As Integer, ByVal FilePath As String, ByVal Rate As Integer) As GdPictureStatus
        If Not modUnlock.CheckLicenseImageProc Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If
        If ImageID <> 0 Then
            m_Stat = modMain.SaveAsJ2KGdImgPlug(ImageID, FilePath, Rate)
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Save an image as JPEG-2000 (JP2) format.
    ''' </summary>
    ''' <param name="ImageID">Specify the ID of the image to save as JPEG2000 (JP2) format.</param>
    ''' <param name="FilePath">Specify the path of the JPEG2000 (JP2) file to be created.</param>
    ''' <returns>This function returns a member of the GdPictureStatus enumeration.</returns>
    Public Overloads Function SaveAsJP2(ByVal ImageID As Integer, ByVal FilePath As String) As GdPictureStatus
        ' The default rate of 16 means a 1/16 compression ratio.
        Return SaveAsJP2(ImageID, FilePath, 16)
    End Function

    ''' <summary>
    ''' Save an image as JPEG-2000 (JP2) format, and specify a compression rate.
    ''' </summary>
    ''' <param name="ImageID">Specify the ID of the image to save as JPEG2000 (JP2) format.</param>
    ''' <param name="FilePath">Specify the path of the JPEG2000 (JP2) file to be created.</param>
    ''' <param name="Rate">Specifies the compression ratio (for exemple 16 results in a 1/16 compression ratio). The ratio must be lower or equal to 1000.</param>
    ''' <returns>This function returns a member of the GdPictureStatus enumeration.</returns>
    Public Overloads Function SaveAsJP2(ByVal ImageID As Integer, ByVal FilePath As String, ByVal Rate As Integer) As GdPictureStatus
        If Not modUnlock.CheckLicenseImageProc Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If
        If ImageID <> 0 Then
            m_Stat = modMain.SaveAsJP2GdImgPlug(ImageID, FilePath, Rate)
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Save an image file to a FTP server.
    ''' </summary>
    ''' <param name="ImageID">Specify the ID of the image to save to an FTP server.</param>
    ''' <param name="ImageFormat">Specify the format of the image file to be created, on the server.</param>
    ''' <param name="EncoderParameter">Specify an encoder parameter value to use for the file to be created, on the server.</param>
    ''' <param name="Host">Specify the Host DNS of the FTP server.</param>
    ''' <param name="Path">Specify the Path, saved on the FTP server.</param>
    ''' <param name="Login">Specify the Login to the FTP server.</param>
    ''' <param name="Password">Specify the Password to the FTP server.</param>
    ''' <param name="FTPPort">Specify the port number to be used to connect to the FTP server.</param>
    ''' <returns>This function returns a member of the GdPictureStatus enumeration.</returns>
    Public Function SaveToFTP(ByVal ImageID As Integer, ByVal ImageFormat As DocumentFormat, ByVal EncoderParameter As Integer, ByVal Host As String, ByVal Path As String, ByVal Login As String, ByVal Password As String, ByVal FTPPort As Integer) As GdPictureStatus
        Dim ConnID As Integer
        Dim LocalFile As String

        ' Backslashes become forward slashes and the path is trimmed. Then up to two leading
        ' slashes are removed, so "\\img\a.png" ends up as "img/a.png", relative to the session's
        ' current directory.
        Path = Trim(Replace(Path, "\", "/"))

        If Mid(Path, 1, 1) = "/" Then
            Path = Mid(Path, 2)
        End If

        If Mid(Path, 1, 1) = "/" Then Path = Mid(Path, 2)

        ' A new cInet is created on every call, and passive mode is copied from m_FtpPassiveMode
        ' before the session opens.
        m_inet = New cInet

        If m_inet.hInternet <> 0 Then

            m_inet.bFtpPassiveMode = m_FtpPassiveMode

            ConnID = m_inet.FtpOpenSession(Host, CType(FTPPort, modWiniNet.INETPORT), Login, Password)

            If ConnID <> 0 Then
                Randomize()

                LocalFile = modHelper.GetNewTmpFile
                ' EncoderParameter is the JPEG quality for JPEG and a TiffCompression value for
                ' TIFF. Other formats ignore it, and an unlisted format falls back to JPEG at
                ' quality 75.
                Select Case ImageFormat
                    Case DocumentFormat.DocumentFormatBMP
                        m_Stat = SaveAsBMP(ImageID, LocalFile)

                    Case DocumentFormat.DocumentFormatJPEG
                        m_Stat = SaveAsJPEG(ImageID, LocalFile, EncoderParameter)

                    Case DocumentFormat.DocumentFormatTIFF
                        m_Stat = SaveAsTIFF(ImageID, LocalFile, CType(EncoderParameter, TiffCompression))

                    Case DocumentFormat.DocumentFormatPNG
                        m_Stat = SaveAsPNG(ImageID, LocalFile)

                    Case DocumentFormat.DocumentFormatPDF
                        m_Stat = SaveAsPDF(ImageID, LocalFile, False, "", "", "", "", "")


                    Case DocumentFormat.DocumentFormatGIF
                        m_Stat = SaveAsGIF(ImageID, LocalFile)

                    Case Else
                        m_Stat = SaveAsJPEG(ImageID, LocalFile, 75)

                End Select

                ' The temporary file is deleted only when the local save succeeded, whether or not
                ' the upload worked. A failed deletion is ignored.
                If m_Stat = GdPictureStatus.OK Then
                    If modWiniNet.FtpPutFile(ConnID, LocalFile, Path, 0, 0) Then
                        m_Stat = GdPictureStatus.OK
                    Else
                        m_Stat = GdPictureStatus.InternetFtpWriteFileError
                    End If
                    Try
                        Kill(LocalFile)
                    Catch
                    End Try
                End If

            Else
                m_Stat = GdPictureStatus.InternetConnectError
            End If
        Else
            m_Stat = GdPictureStatus.InternetOpenError
        End If


        Return m_Stat

    End Function

    ''' <summary>
    ''' Save an image to a Web Server.
    ''' </summary>
    ''' <param name="ImageID">Sepcify the ID of the image file to be created (saved).</param>
    ''' <param name="ImageFormat">Specify the format of the image file to be created, on the web server.</param>
    ''' <param name="EncoderParameter">Specify an encoder parameter value to use for the file to be created, on the web server.</param>
    ''' <param name="Address">Specify the full address of the file to create, on the web server.</param>
    ''' <returns>This function returns a member of the GdPictureStatus enumeration.</returns>
    ''' <remarks>You may use this function to upload a file to a web-hosting, for example.This function is based on the .NET Framework.</remarks>
    Public Overloads Function SaveToHTTP(ByVal ImageID As Integer, ByVal ImageFormat As DocumentFormat, ByVal EncoderParameter As Integer, ByVal Address As String) As GdPictureStatus
        Return SaveToHTTP(ImageID, ImageFormat, EncoderParameter, Address, "", "")
    End Function

    ''' <summary>
    ''' Save an image to a Web Server.
    ''' </summary>
    ''' <param name="ImageID">Sepcify the ID of the image file to be created (saved).</param>
    ''' <param name="ImageFormat">Specify the format of the image file to be created, on the web server.</param>
    ''' <param name="EncoderParameter">Specify an encoder parameter value to use for the file to be created, on the web server.</param>
    ''' <param name="Address">Specify the full address of the file to create, on the web server.</param>
    ''' <param name="Login">Specify the login, if authentication is required.</param>
    ''' <param name="Password">Specify the password, if authentication is required.</param>
    ''' <returns>This function returns a member of the GdPictureStatus enumeration.</returns>
    Public Overloads Function SaveToHTTP(ByVal ImageID As Integer, ByVal ImageFormat As DocumentFormat, ByVal EncoderParameter As Integer, ByVal Address As String, ByVal Login As String, ByVal Password As String) As GdPictureStatus
        Randomize()

        Dim LocalFile As String = modHelper.GetNewTmpFile
        ' EncoderParameter is the JPEG quality for JPEG and a TiffCompression value for TIFF.
        ' Other formats ignore it, and an unlisted format falls back to JPEG at quality 75.
        Select Case ImageFormat
            Case DocumentFormat.DocumentFormatBMP
                m_Stat = SaveAsBMP(ImageID, LocalFile)

            Case DocumentFormat.DocumentFormatJPEG
                m_Stat = SaveAsJPEG(ImageID, LocalFile, EncoderParameter)

            Case DocumentFormat.DocumentFormatTIFF
                m_Stat = SaveAsTIFF(ImageID, LocalFile, CType(EncoderParameter, TiffCompression))

            Case DocumentFormat.DocumentFormatPNG
                m_Stat = SaveAsPNG(ImageID, LocalFile)

            Case DocumentFormat.DocumentFormatPDF
                m_Stat = SaveAsPDF(ImageID, LocalFile, False, "", "", "", "", "")

            Case DocumentFormat.DocumentFormatGIF
                m_Stat = SaveAsGIF(ImageID, LocalFile)

            Case Else
                m_Stat = SaveAsJPEG(ImageID, LocalFile, 75)

        End Select

        ' UploadFile reports failure by throwing, not by status, so m_Stat here reflects only the
        ' local save.
        If m_Stat = GdPictureStatus.OK Then
            ' A non-empty Login sends credentials. With an empty Login the upload goes without
            ' them and Password is ignored.
            If Len(Login) > 0 Then
                My.Computer.Network.UploadFile(LocalFile, Address, Login, Password)
            Else
                My.Computer.Network.UploadFile(LocalFile, Address)
            End If

            ' The temporary file is removed after the upload returns, and a failed deletion is
            ' ignored.
            Try
                Kill(LocalFile)
            Catch
            End Try
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' Save an image as TIFF format.
    ''' </summary>
    ''' <param name="ImageID">Specify the ID of the image to save as TIFF.</param>
    ''' <param name="FilePath">Specify the path of the TIFF file to be created.</param>
    ''' <param name="Compression">Specify the compression method to be used.</param>
    ''' <returns>This function returns a member of the GdPictureStatus enumeration.</returns>
    Public Overloads Function SaveAsTIFF(ByVal ImageID As Integer, ByVal FilePath As String, ByVal Compression As TiffCompression) As GdPictureStatus
        ' JpegQuality defaults to 75 and is used only for JPEG or OJPEG compression.
        Return SaveAsTIFF(ImageID, FilePath, Compression, 75)
    End Function

    ''' <summary>
    ''' Save an image as TIFF format.
    ''' </summary>
    ''' <param name="ImageID">Specify the ID of the image to save as TIFF.</param>
    ''' <param name="FilePath">Specify the path of the TIFF file to be created.</param>
    ''' <param name="Compression">Specify the compression method to be used.</param>
    ''' <param name="JpegQuality">If JPEG (or OJPEG) compression is specified, this parameter sets the quality level.</param>
    ''' <returns>This function returns a member of the GdPictureStatus enumeration.</returns>
    Public Overloads Function SaveAsTIFF(ByVal ImageID As Integer, ByVal FilePath As String, ByVal Compression As TiffCompression, ByVal JpegQuality As Integer) As GdPictureStatus
        If Not modUnlock.CheckLicenseImageProc Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If
        If ImageID <> 0 Then
            ' The GDI+ TIFF encoder has no JPEG compression, so JPEG and OJPEG go through the
            ' plug-in. libgdiplus (Mono) ignores the compression: there the plug-in writes the
            ' other compressions too, as a multipage TIFF of one page.
            If Type.GetType("Mono.Runtime") IsNot Nothing And Compression <> TiffCompression.TiffCompressionJPEG And Compression <> TiffCompression.TiffCompressionOJPEG Then
                m_Stat = modMain.SaveAsMultiPageTiff(ImageID, FilePath, Compression, JpegQuality)
                If m_Stat = GdPictureStatus.OK Then m_Stat = modMain.CloseMultiTiff(ImageID)
            ElseIf Compression <> TiffCompression.TiffCompressionJPEG And Compression <> TiffCompression.TiffCompressionOJPEG Then
                m_Stat = modMain.SaveAsTIFFGdip(ImageID, FilePath, modMain.ToGdipTiffCompression(Compression), False)
            Else
                m_Stat = modMain.SaveAsTiffJpgGdImgPlug(ImageID, FilePath, JpegQuality)
            End If
        Else
            m_Stat = GdPictureStatus.GenericError
        End If
        Return m_Stat
    End Function

End Class
