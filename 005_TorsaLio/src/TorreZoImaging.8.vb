' Public and private members of an imaging class: file and stream format queries, filter-based
' image measurements, Base64 text helpers, FTP upload, handle-based "DA" bitmaps loaded through
' the native plug-in, and private helpers for border detection, channel extraction and 8-bit
' grayscale conversion. Most public methods first reset the status, then check the licence, then
' validate the image ID, and record the outcome in m_Stat, which GetStat returns afterwards. The
' measurement methods share m_FilterTo and m_RectFilter. SetROI limits later CountColor,
' GetAverageColor, IsGrayscale, IsNegative and IsBitonal calls to a rectangle until ResetROI is
' called. Images are kept by integer ID in Globals.GdPictureBitmapManager.
Imports TorsaLio.FiltersLibImports.modFiltersDll
Imports TorsaLio.GdImgPlugImports
Imports TorsaLio.WinApiInvokes

Partial Public NotInheritable Class GdPictureImaging
#Region "Private members"
#End Region


#Region "Public members"
        ''' <summary>
        ''' Returns Nothing when the licence check fails, which a Boolean function turns into False.
        ''' Callers must read GetStat to tell a licence failure from a non-CMYK file.
        ''' </summary>
        Public Function IsCMYKFile(ByVal FilePath As String) As Boolean
            resetStatus()
            If Not CheckLicenseImageProc(False) Then
                Me.m_Stat = TorreZoStatus.InvalidLicense
                Return Nothing
            End If
            Return Globals.GdPictureBitmapManager.IsCMYKFile(FilePath)
        End Function

        Public Function GetDocumentFormatFromFile(ByVal FilePath As String) As DocumentFormat
            resetStatus()
            Return Globals.GdPictureBitmapManager.GetDocumentFormatFromFile(FilePath)
        End Function

        Public Function GetDocumentFormatFromStream(ByVal Stream As System.IO.Stream) As DocumentFormat
            resetStatus()
            Return Globals.GdPictureBitmapManager.GetDocumentFormatFromStream(Stream)
        End Function

        ''' <summary>
        ''' Disposes every image held by the bitmap manager, so every image ID handed out before
        ''' this call is invalid afterwards. The forced collection then reclaims the released
        ''' managed wrappers at once.
        ''' </summary>
        Public Sub ClearTorreZo()
            Globals.GdPictureBitmapManager.DisposeAllImages()
            System.GC.Collect()
        End Sub

        ''' <summary>
        ''' Dispatches on a numeric SupportID and uses the ByRef parameters as both inputs and
        ''' outputs. Unmatched IDs do nothing and return the status left by resetStatus.
        ''' </summary>
        Public Function SupportFunc(ByVal SupportID As Integer, ByVal ImageID As Integer, ByRef ParamDouble1 As Double, ByRef ParamDouble2 As Double, ByRef ParamDouble3 As Double, ByRef ParamInteger1 As Integer, ByRef ParamInteger2 As Integer, ByRef ParamInteger3 As Integer, ByRef sParamString1 As String, ByRef sParamString2 As String, ByRef sParamString3 As String) As TorreZoStatus
            Dim Result As TorreZoOutputIntent
            resetStatus()
            Select Case SupportID
                Case 11
                    ' ParamDouble1 carries the second image ID, truncated by CInt. A mismatch is
                    ' reported as Aborted rather than through the return value.
                    If CompareImages(ImageID, CInt(ParamDouble1)) = False Then
                        Me.m_Stat = TorreZoStatus.Aborted
                    End If
                Case 34254253
                    Me.m_Stat = Globals.GdPictureBitmapManager.SaveAsJBIGGdImgPlug(ImageID, sParamString1)
                Case 65456484
                    GdTwainImports.modGdTwain.GDTWAIN_EnableDirectTransfer(1)
                Case 666
                    If Not Me.TwainSaveConfiguration(sParamString1) Then
                        Me.m_Stat = TorreZoStatus.GenericError
                    End If
                Case 667
                    If Not Me.TwainLoadConfiguration(sParamString1) Then
                        Me.m_Stat = TorreZoStatus.GenericError
                    End If
                Case 676
                    '//NOTHING TO DO
                Case 8573484
                    ' Both calls pass a number, written as text, followed by a string. The first
                    ' uses ImageID with sParamString1, the second ParamDouble1 with sParamString2.
                    modUnlock.Unlock(ImageID.ToString & sParamString1)
                    modUnlock.Unlock(CInt(ParamDouble1).ToString & sParamString2)
                Case 8573485
                    modUnlock.Unlock(sParamString1)
                Case 9573484
                    ' This branch sets the registry flag before unlocking, then returns at once.
                    ' Its result comes from HasCommercialCoreEx and not from m_Stat.
                    DISABLE_REGISTRYLIC = True
                    modUnlock.Unlock(sParamString1)
                    If HasCommercialCoreEx() Then
                        Return CType(9999999, TorreZoStatus)
                    Else
                        Return TorreZoStatus.InvalidLicense
                    End If
                Case 147454
                    Result = Me.ColorDetection(ImageID)
                    ' The ColorDetection enum value is returned to the caller through ParamDouble1
                    ' as a number.
                    ParamDouble1 = CInt(Result)
            End Select
            Return Me.m_Stat
        End Function

        ''' <summary>
        ''' Puts the measurement filters back into whole-image mode. The zeroed rectangle is
        ''' replaced by the real bounds in SetRectFilter on the next filter call.
        ''' </summary>
        Public Sub ResetROI()
            m_FilterTo = FilterDestination.FDEntireImage
            m_RectFilter.Top = 0
            m_RectFilter.Bottom = 0
            m_RectFilter.LeftRect = 0
            m_RectFilter.RightRect = 0
        End Sub

        ''' <summary>
        ''' A failed licence check sets InvalidLicense but does not stop the ROI from being applied.
        ''' The status is not reset first, so an earlier status stays unless the check fails.
        ''' </summary>
        Public Sub SetROI(ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer)
            If Not CheckLicenseImageProc(False) Then
                m_Stat = TorreZoStatus.InvalidLicense
            End If
            ' All four arguments at zero leave the current mode and rectangle unchanged; they do
            ' not reset the ROI. ResetROI is the way to return to whole-image mode.
            If Not (Left = 0 And Top = 0 And Width = 0 And Height = 0) Then
                m_FilterTo = FilterDestination.FDAreaRect
                m_RectFilter.Top = Top
                ' Bottom and RightRect hold the height and width rather than edge coordinates.
                ' This matches the whole-image rectangle that SetRectFilter builds from origin
                ' (0,0). For example, SetROI(10, 20, 100, 50) stores Left 10, Top 20, RightRect
                ' 100 and Bottom 50.
                m_RectFilter.Bottom = Height
                m_RectFilter.LeftRect = Left
                m_RectFilter.RightRect = Width
            End If
        End Sub

        Public Function CountColor(ByVal ImageID As Integer, ByVal PickColor As System.Drawing.Color) As Double
            resetStatus()
            If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
                Dim dRes As Double = Nothing
                SetRectFilter(ImageID)
                ' The colour to count goes to the filter as a packed ARGB integer, and the filter
                ' writes the count into dRes. An invalid image falls through and returns Nothing,
                ' which is 0 for a Double.
                Me.m_Stat = Me.m_Filters.ApplyFilter(GdPictureFilter.CountFilter, ImageID, 0, m_RectFilter, Nothing, 0, 0, 0, PickColor.ToArgb(), 0, 0, dRes)
                Return dRes
            End If
            Me.m_Stat = TorreZoStatus.InvalidParameter
            Return Nothing
        End Function

        Public Function GetAverageColor(ByVal ImageID As Integer) As System.Drawing.Color
            resetStatus()
            Dim dRes As Double = Nothing
            If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
                SetRectFilter(ImageID)
                Me.m_Stat = Me.m_Filters.ApplyFilter(GdPictureFilter.AverageColorFilter, ImageID, 0, m_RectFilter, Nothing, 0, 0, 0, 0, 0, 0, dRes)
            Else
                Me.m_Stat = TorreZoStatus.InvalidParameter
            End If
            ' dRes holds a packed ARGB value, so CInt and FromArgb rebuild the colour. For an
            ' invalid image dRes stays 0, which gives fully transparent black together with
            ' InvalidParameter.
            Return System.Drawing.Color.FromArgb(CInt(dRes))
        End Function

        Public Function GetVersion() As Double
            resetStatus()
            Return TORREZO_VERSION
        End Function

        Public Function Encode64String(ByVal StringToEncode As String) As String
            resetStatus()
            If Not CheckLicenseImageProc(False) Then
                Me.m_Stat = TorreZoStatus.InvalidLicense
                Return ""
            End If
            ' Text is encoded as UTF-8 before Base64, so "Hi" becomes "SGk=". Decode64String
            ' reverses the two steps in the opposite order.
            Return Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(StringToEncode))
        End Function

        Public Function Decode64String(ByVal StringToDecode As String) As String
            resetStatus()
            If Not CheckLicenseImageProc(False) Then
                Me.m_Stat = TorreZoStatus.InvalidLicense
                Return ""
            End If
            ' Convert.FromBase64String throws FormatException on input that is not valid Base64.
            ' The decoded bytes are read as UTF-8, matching Encode64String.
            Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(StringToDecode))
        End Function

        Public Function GetDistance(ByVal ImageID As Integer, ByVal Left1 As Integer, ByVal Top1 As Integer, ByVal Left2 As Integer, ByVal Top2 As Integer) As Double
            resetStatus()
            If Not CheckLicenseImageProc(False) Then
                Me.m_Stat = TorreZoStatus.InvalidLicense
                Return 0
            End If
            ' Each pixel difference is divided by the image resolution on its own axis, so the
            ' distance is in resolution units and not in pixels. For example, at 100 dpi on both
            ' axes, points (0,0) and (300,400) give sqrt(3² + 4²) = 5 inches.
            Return Math.Sqrt(((Top1 - Top2) / GetVerticalResolution(ImageID)) ^ 2 + ((Left1 - Left2) / GetHorizontalResolution(ImageID)) ^ 2)
        End Function

        Public Function UploadFileToFTP(ByVal FilePath As String, ByVal Host As String, ByVal Path As String, ByVal Login As String, ByVal Password As String, ByVal FTPPort As Integer) As TorreZoStatus
            resetStatus()
            If Not CheckLicenseImageProc(False) Then
                Me.m_Stat = TorreZoStatus.InvalidLicense
                Return Me.m_Stat
            End If
            Dim wTransfer As New cWebTransfer
            ' Backslashes become forward slashes everywhere (start 1, count -1 means all matches)
            ' before trimming, so a path typed as "dir\file.txt" turns into "/dir/file.txt" below.
            Path = Trim(Replace(Path, "\", "/", 1, -1, CompareMethod.Binary))
            Host = Trim(Replace(Host, "\", "/", 1, -1, CompareMethod.Binary))
            ' Only one trailing slash is removed. Together with the leading slash forced on Path,
            ' this gives exactly one separator between port and path, for example
            ' "host:21/dir/file.txt".
            If Host.EndsWith("/") Then
                Host = Host.Substring(0, Host.Length - 1)
            End If
            If Not Path.StartsWith("/") Then
                Path = "/" & Path
            End If
            Me.m_Stat = wTransfer.FtpUpload(FilePath, Host.Trim & ":" & FTPPort.ToString.Trim & Path.Trim, Login, Password)
            Return Me.m_Stat
        End Function

        Public Sub SetHttpTransfertBufferSize(ByVal Buffersize As Integer)
            ' The value is only stored in the field here; this method does not check or
            ' range-limit it.
            Me.m_HttpBufferSize = Buffersize
        End Sub

        Public Function ClearImage(ByVal ImageID As Integer, ByVal Color As Integer) As TorreZoStatus
            resetStatus()
            ' The integer is read as packed ARGB, so its top byte is alpha; a value such as
            ' &HFFFF0000 gives opaque red.
            Return ClearImage(ImageID, System.Drawing.Color.FromArgb(Color))
        End Function

        Public Function ClearImage(ByVal ImageID As Integer, ByVal Color As System.Drawing.Color) As TorreZoStatus
            resetStatus()
            If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
                Dim hGraph As IntPtr = Nothing
                ' A graphics context is opened on the image so the whole bitmap can be filled in a
                ' single clear call. Passing PixelFormat.Undefined together with False is how this
                ' file requests a context on an existing image.
                Me.m_Stat = Globals.GdPictureBitmapManager.GetImageGraphicsContext(ImageID, hGraph, Drawing.Imaging.PixelFormat.Undefined, False)
                If Me.m_Stat = TorreZoStatus.OK Then
                    Me.m_Stat = Globals.GdPictureBitmapManager.GraphicsClear(hGraph, Color.ToArgb())
                End If
                ' The context is released after both success and failure of the clear, so no
                ' handle is kept by this method.
                Globals.GdPictureBitmapManager.DeleteGraphics(hGraph)
            Else
                Me.m_Stat = TorreZoStatus.InvalidParameter
            End If
            Return Me.m_Stat
        End Function

        Public Sub SetFtpPassiveMode(ByVal PassiveMode As Boolean)
            Me.m_FtpPassiveMode = PassiveMode
        End Sub

        Public Function ForceImageValidation(ByVal ImageID As Integer) As TorreZoStatus
            resetStatus()
            If Not CheckLicenseImageProc(False) Then
                Me.m_Stat = TorreZoStatus.InvalidLicense
                Return Me.m_Stat
            End If
            Me.m_Stat = Globals.GdPictureBitmapManager.ImageForceValidation(ImageID)
            Return Me.m_Stat
        End Function

        Public Function GetStat() As TorreZoStatus
            Return Me.m_Stat
        End Function

        Public Function IsGrayscale(ByVal ImageID As Integer) As Boolean
            resetStatus()
            ' When the check fails this returns False without setting m_Stat here, unlike the
            ' methods that pass False to CheckLicenseImageProc.
            If Not CheckLicenseImageProc(True) Then
                Return Nothing
            End If
            If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
                Dim dRes As Double = Nothing
                SetRectFilter(ImageID)
                Me.m_Stat = Me.m_Filters.ApplyFilter(GdPictureFilter.IsGrayscaleFilter, ImageID, 0, m_RectFilter, Nothing, 0, 0, 0, 0, 0, 0, dRes)
                ' The filter reports 1 for grayscale; any other value, including a failed filter
                ' call, gives False.
                Return (dRes = 1)
            End If
            Me.m_Stat = TorreZoStatus.InvalidParameter
            Return Nothing
        End Function

        Public Function IsNegative(ByVal ImageID As Integer) As Boolean
            resetStatus()
            If Not CheckLicenseImageProc(True) Then
                Return Nothing
            End If
            Dim bResult As Boolean = False
            If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
                Dim dRes As Double = Nothing
                SetRectFilter(ImageID)
                Me.m_Stat = Me.m_Filters.ApplyFilter(GdPictureFilter.IsNegativeFilter, ImageID, 0, m_RectFilter, Nothing, 0, 0, 0, 0, 0, 0, dRes)
                bResult = (dRes = 1)
                ' For 1-bit images the filter verdict is inverted when palette entry 0 is white.
                ' This makes the result depend on how the palette maps index 0, not only on the
                ' raw bits.
                If GetBitDepth(ImageID) = 1 Then
                    Dim Palette As System.Drawing.Color() = Nothing
                    Dim nPCount As Integer = Nothing
                    If PaletteGet(ImageID, Palette, nPCount) = TorreZoStatus.OK Then
                        If Palette(0).ToArgb() = System.Drawing.Color.White.ToArgb Then
                            bResult = Not bResult
                        End If
                    End If
                End If
            Else
                Me.m_Stat = TorreZoStatus.InvalidParameter
            End If
            Return bResult
        End Function

        Public Function IsBitonal(ByVal ImageID As Integer) As Boolean
            ' A threshold of 0 is the default sent to the filter in the same slot that other
            ' filters use for a colour or confidence value.
            Return IsBitonal(ImageID, 0)
        End Function
        Public Function IsBitonal(ByVal ImageID As Integer, ByVal Threshold As Integer) As Boolean
            resetStatus()
            If Not CheckLicenseImageProc(True) Then
                Return Nothing
            End If
            If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
                Dim dRes As Double = Nothing
                SetRectFilter(ImageID)
                Me.m_Stat = Me.m_Filters.ApplyFilter(GdPictureFilter.IsBitonal, ImageID, 0, m_RectFilter, Nothing, 0, 0, 0, Threshold, 0, 0, dRes)
                Return (dRes = 1)
            End If
            Me.m_Stat = TorreZoStatus.InvalidParameter
            Return Nothing
        End Function

        Public Function IsBlank(ByVal ImageID As Integer) As Boolean
            ' A confidence of 99.5 is the default; AccountForMargins defaults to False in the next
            ' overload.
            Return IsBlank(ImageID, 99.5F)
        End Function

        Public Function IsBlank(ByVal ImageID As Integer, ByVal Confidence As Single) As Boolean
            Return IsBlank(ImageID, Confidence, False)
        End Function

        Public Function IsBlank(ByVal ImageID As Integer, ByVal Confidence As Single, ByVal AccountForMargins As Boolean) As Boolean
            resetStatus()
            If Not CheckLicenseImageProc(True) Then
                Return Nothing
            End If
            If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
                Dim dRes As Double = Nothing
                Dim rct As modTypes.RECT = Nothing
                ' Unlike the other measurements this passes an empty rectangle and skips
                ' SetRectFilter, so any ROI set by SetROI is ignored. Confidence and the margin
                ' flag are passed as the filter's numeric arguments, with the flag as 1 or 0.
                Me.m_Stat = Me.m_Filters.ApplyFilter(GdPictureFilter.IsBlank, ImageID, 0, rct, Nothing, 0, 0, 0, Confidence, CInt(IIf(AccountForMargins, 1, 0)), 0, dRes)
                Return (dRes = 1)
            End If
            Me.m_Stat = TorreZoStatus.InvalidParameter
            Return Nothing
        End Function

        Public Function GetDesktopHwnd() As IntPtr
            resetStatus()
            Return modWinapi.GetDesktopWindow()
        End Function

        ''' <summary>
        ''' There is no licence check or status update beyond the reset; the result is only what
        ''' RegisterKEY returns for the key.
        ''' </summary>
        Function SetLicenseNumber(Key As String) As Boolean
            resetStatus()
            Dim Lic As New LicenseManager()
            Return Lic.RegisterKEY(Key)
        End Function

        ''' <summary>
        ''' Returns a native bitmap handle, not a managed image ID. The handle must be released with
        ''' DAClose, and it is IntPtr.Zero when the licence check fails.
        ''' </summary>
        Public Function DALoadFromFile(ByVal FilePath As String) As IntPtr
            resetStatus()
            Dim dib As IntPtr = IntPtr.Zero
            If Not CheckLicenseImageProc(False) Then
                Me.m_Stat = TorreZoStatus.InvalidLicense
                Return dib
            End If
            ' An empty path opens a single-file dialog, and the chosen path (possibly empty) is
            ' what gets loaded and remembered.
            If FilePath = "" Then
                FilePath = SelectOneFileOpenDialog(Nothing, "")
            End If
            Me.m_LastPath = FilePath
            ' The file type is found by the plug-in from the path itself, and the loader writes
            ' the handle into dib.
            Me.m_Stat = modgdimgplug.GDIMGPLUG_LoaderDA(FilePath, modgdimgplug.GDIMGPLUG_GetFileType(FilePath), True, dib)
            Return dib
        End Function

        Public Sub DAClose(ByVal DABitmap As IntPtr)
            Call modgdimgplug.GDIMGPLUG_Unload(DABitmap)
        End Sub

        Public Function DAGetWidth(ByVal DABitmap As IntPtr) As Integer
            resetStatus()
            Return modgdimgplug.GDIMGPLUG_GetWidth(DABitmap)
        End Function

        Public Function DAGetHeight(ByVal DABitmap As IntPtr) As Integer
            resetStatus()
            Return modgdimgplug.GDIMGPLUG_GetHeight(DABitmap)
        End Function

    Public Function DAGetBitDepth(ByVal DABitmap As IntPtr) As Integer
        resetStatus()
        Return modgdimgplug.GDIMGPLUG_GetBPP(DABitmap)
    End Function

    ''' <summary>
    ''' Maps plug-in colour types onto the public enum. Min-is-white, RGB, palette and
    ''' RGB-with-alpha all count as RGB, and unlisted types count as unknown.
    ''' </summary>
    Public Function DAGetColorSpace(ByVal DABitmap As IntPtr) As ImageColorSpace
        resetStatus()
        Select Case modgdimgplug.GDIMGPLUG_GetColorType(DABitmap)
            Case modgdimgplug.GDIMGPLUG_COLOR_TYPE.FIC_CMYK
                Return ImageColorSpace.ImageColorSpaceCMYK
            Case modgdimgplug.GDIMGPLUG_COLOR_TYPE.FIC_MINISBLACK
                Return ImageColorSpace.ImageColorSpaceGRAY
            Case modgdimgplug.GDIMGPLUG_COLOR_TYPE.FIC_MINISWHITE, modgdimgplug.GDIMGPLUG_COLOR_TYPE.FIC_RGB, modgdimgplug.GDIMGPLUG_COLOR_TYPE.FIC_PALETTE, modgdimgplug.GDIMGPLUG_COLOR_TYPE.FIC_RGBALPHA
                Return ImageColorSpace.ImageColorSpaceRGB
            Case Else
                Return ImageColorSpace.ImageColorSpaceUnknown
        End Select
    End Function

    Public Function DAHasICCProfile(ByVal DABitmap As IntPtr) As Boolean
        resetStatus()
            ' Only a native return of exactly 1 counts as having a profile.
            Return modgdimgplug.GDIMGPLUG_HasICCProfile(DABitmap) = 1
        End Function
#End Region

#Region "Private methods"
        ''' <summary>
        ''' Finds uniform borders of BorderColor and then does one of three things: crops them away,
        ''' paints them white while keeping the size, or with DontCrop only reports the content
        ''' rectangle through the ByRef parameters. Returns True when any side has a border.
        ''' </summary>
        Private Function CropBorderColor(ByVal ImageID As Integer, ByVal Confidence As Single, ByVal BorderColor As System.Drawing.Color, ByVal UncheckedLines As Integer, ByVal AllowedColorDist As Integer, ByVal bSamedimensions As Boolean, ByVal DontCrop As Boolean, ByRef Left As Integer, ByRef Top As Integer, ByRef Width As Integer, ByRef Height As Integer) As Boolean
            resetStatus()
            If Not CheckLicenseImageProc(True) Then
                Me.m_Stat = TorreZoStatus.InvalidLicense
                Return Nothing
            End If
            Dim nSourceBPP As Integer = GetBitDepth(ImageID)
            Dim bDetected As Boolean = False
            Dim i As Integer
            Dim n As Integer = GetWidth(ImageID)
            i = GetHeight(ImageID)
            If nSourceBPP = 1 Then
                ' One-bit pixels are either exactly the border colour or not, so no colour
                ' distance is allowed for them.
                AllowedColorDist = 0
            End If
            Dim BottomLines As Integer = Nothing
            Dim TopLines As Integer = Nothing
            Dim RightLines As Integer = Nothing
            Dim leftLines As Integer = Nothing
            Dim lNEID As Integer = 0
            Dim bNeedConvert As Boolean = False
            If nSourceBPP = 8 Then
                If Globals.GdPictureBitmapManager.HasGrayPalette256(ImageID) = False Then
                    bNeedConvert = True
                End If
            Else
                ' Detection runs only on 1-bit, 24-bit or gray-palette 8-bit pixels. Any other
                ' layout, such as an 8-bit colour palette or 32-bit, is first converted into a
                ' temporary 24-bit copy in lNEID.
                bNeedConvert = (nSourceBPP <> 1 AndAlso nSourceBPP <> 24)
            End If
            If bNeedConvert Then
                Me.m_Stat = Globals.GdPictureBitmapManager.ConvertPixelFormat(ImageID, Drawing.Imaging.PixelFormat.Format24bppRgb, True, lNEID, False, True)
                nSourceBPP = 24
            End If
            ' A failed conversion skips detection. The ByRef outputs are then left untouched and
            ' the method returns False.
            If Me.m_Stat <> TorreZoStatus.OK Then
                '//Nothing to do
            Else
                If Me.m_Stat = TorreZoStatus.OK Then
                    Dim lSID As Integer = CInt(IIf(bNeedConvert, lNEID, ImageID))
                    Dim pScan0 As IntPtr = Nothing
                    Me.m_Stat = Globals.GdPictureBitmapManager.GetScan0(lSID, pScan0, True)
                    If Me.m_Stat = TorreZoStatus.OK Then
                        Dim pStride As Integer = Nothing
                        Globals.GdPictureBitmapManager.GetImageStride(lSID, pStride)
                        ' n and i are the source width and height, and the routine scans raw
                        ' scanlines with the given stride. It writes how many border lines it
                        ' found on each side.
                        Me.m_Stat = CType(GDPICTUREFILTERS_BordersDetection(pScan0, n, i, pStride, nSourceBPP, BorderColor.ToArgb(), AllowedColorDist, UncheckedLines, Confidence, leftLines, TopLines, RightLines, BottomLines), TorreZoStatus)
                        bDetected = ((leftLines <> 0) Or (TopLines <> 0) Or (RightLines <> 0) Or (BottomLines <> 0))
                    End If
                End If
                If bNeedConvert Then
                    ' The temporary 24-bit copy is disposed before any cropping or painting,
                    ' because those steps work on the original ImageID.
                    Globals.GdPictureBitmapManager.DisposeImage(lNEID)
                End If
            End If
            If Me.m_Stat = TorreZoStatus.OK Then
                If bDetected Then
                    If Not DontCrop Then
                        If Not bSamedimensions Then
                            If leftLines < n - 1 And TopLines < i - 1 And leftLines < n - 1 And leftLines < n - 1 Then
                                ' The crop keeps what is left after removing each margin. For
                                ' example, a 1000×800 image with borders left 10, top 20, right 30
                                ' and bottom 40 is cropped at (10,20) to 960×740.
                                Crop(ImageID, leftLines, TopLines, n - leftLines - RightLines, i - TopLines - BottomLines)
                            End If
                        Else
                            If leftLines > 0 Then
                                ' Each side with a border is painted white over its full length,
                                ' so the image keeps its size and corners may be painted twice.
                                DrawFilledRectangle(ImageID, 0, 0, leftLines, i, System.Drawing.Color.White, False)
                            End If
                            If TopLines > 0 Then
                                DrawFilledRectangle(ImageID, 0, 0, n, TopLines, System.Drawing.Color.White, False)
                            End If
                            If RightLines > 0 Then
                                DrawFilledRectangle(ImageID, n - RightLines, 0, RightLines, i, System.Drawing.Color.White, False)
                            End If
                            If BottomLines > 0 Then
                                DrawFilledRectangle(ImageID, 0, i - BottomLines, n, BottomLines, System.Drawing.Color.White, False)
                            End If
                            ' nSourceBPP is still 1 here only if the source was 1-bit, since
                            ' converted images were set to 24. The image is turned back to 1 bit
                            ' after painting.
                            If nSourceBPP = 1 Then
                                ConvertTo1BppFast(ImageID)
                            End If
                        End If
                    Else
                        ' With DontCrop the image is left as it is and the content rectangle is
                        ' computed the same way as the crop box above.
                        Left = leftLines
                        Top = TopLines
                        Width = n - leftLines - RightLines
                        Height = i - TopLines - BottomLines
                    End If
                Else
                    ' With no border found, DontCrop reports the whole image as the content
                    ' rectangle.
                    If DontCrop Then
                        Left = 0
                        Top = 0
                        Width = n
                        Height = i
                    End If
                End If
            End If
            Return bDetected
        End Function
        ''' <summary>
        ''' In ROI mode this leaves the rectangle from SetROI alone. In whole-image mode it
        ''' refreshes the bounds for the given image, because the shared rectangle may still hold
        ''' another image's size.
        ''' </summary>
        Private Sub SetRectFilter(ByVal ImageID As Integer)
            If m_FilterTo = FilterDestination.FDEntireImage Then
                m_RectFilter.Top = 0
                m_RectFilter.Bottom = GetHeight(ImageID)
                m_RectFilter.LeftRect = 0
                m_RectFilter.RightRect = GetWidth(ImageID)
            End If
        End Sub

        ''' <summary>
        ''' Builds a new image that holds one colour channel of ImageID and returns its ID, which
        ''' the caller then owns. It returns 0 when the image is invalid or the attributes or
        ''' graphics context cannot be created.
        ''' </summary>
        Private Function GetColorChannelFlags(ByVal ImageID As Integer, ByVal ColorChannelFlags As Drawing.Imaging.ColorChannelFlag) As Integer
            Dim hGraph, hImgAttr As IntPtr
            Dim hBitmap As Integer
            hBitmap = Nothing
            hGraph = Nothing
            hImgAttr = Nothing
            Dim xRes, yRes As Single
            Dim nWidth As Integer
            If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
                Dim PixelFormat As Drawing.Imaging.PixelFormat
                Dim ICCNewTmp As String = ""
                Dim pScan0 As IntPtr = IntPtr.Zero
                Globals.GdPictureBitmapManager.GetWidth(ImageID, nWidth)
                Dim Height As Integer
                Globals.GdPictureBitmapManager.GetHeight(ImageID, Height)
                Globals.GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID, PixelFormat)
                Globals.GdPictureBitmapManager.GetHorizontalResolution(ImageID, xRes)
                Globals.GdPictureBitmapManager.GetVerticalResolution(ImageID, yRes)
                Me.m_Stat = Globals.GdPictureBitmapManager.CreateImageAttributes(hImgAttr)
                If Me.m_Stat = TorreZoStatus.OK Then
                    ' When the source has an embedded ICC profile, it is exported to a temporary
                    ' file and used as the output-channel profile. This way the channel is
                    ' separated through that profile.
                    If ICCImageHasProfile(ImageID) Then
                        ICCNewTmp = GetNewTmpFile(True)
                        If ICCExportToFile(ImageID, ICCNewTmp) = TorreZoStatus.OK Then
                            Me.m_Stat = Globals.GdPictureBitmapManager.SetImageAttributesOutputChannelColorProfile(hImgAttr, 0, 1, ICCNewTmp)
                        End If
                    End If
                    If Me.m_Stat = TorreZoStatus.OK Then
                        Call Globals.GdPictureBitmapManager.SetImageAttributesOutputChannel(hImgAttr, 0, 1, ColorChannelFlags)
                        ' The target has the same size and pixel format as the source, and the
                        ' zero scan pointer is passed as the buffer argument.
                        Me.m_Stat = Globals.GdPictureBitmapManager.CreateBitmapFromScan0(nWidth, Height, 0, PixelFormat, pScan0, hBitmap, False)
                        If Me.m_Stat = TorreZoStatus.OK Then
                            Me.m_Stat = Globals.GdPictureBitmapManager.GetImageGraphicsContext(hBitmap, hGraph, PixelFormat, False)
                            If Me.m_Stat = TorreZoStatus.OK Then
                                Call Globals.GdPictureBitmapManager.SetDrawingDefault(hGraph)
                                ' Drawing through hImgAttr is where the channel separation
                                ' actually happens. The source and destination rectangles are
                                ' identical, so no scaling takes place.
                                Me.m_Stat = Globals.GdPictureBitmapManager.DrawImageRectRectI(hGraph, ImageID, 0, 0, nWidth, Height, 0, 0, nWidth, Height, 2, hImgAttr)
                                Call Globals.GdPictureBitmapManager.DeleteGraphics(hGraph)
                                ' The resolution is copied over, so the channel image measures the
                                ' same as the source in physical units.
                                Globals.GdPictureBitmapManager.SetResolution(hBitmap, xRes, yRes, True)
                            Else
                                Call Globals.GdPictureBitmapManager.DisposeImage(hBitmap)
                                hBitmap = 0
                            End If
                        End If
                    End If
                    Call Globals.GdPictureBitmapManager.DisposeImageAttributes(hImgAttr)
                    ' The temporary profile is deleted on a best-effort basis; errors from
                    ' deleting it are ignored so they do not change the result.
                    If Len(ICCNewTmp) > 0 And IO.File.Exists(ICCNewTmp) Then
                        Try
                            IO.File.Delete(ICCNewTmp)
                        Catch
                        End Try
                    End If
                End If
            Else
                Me.m_Stat = TorreZoStatus.InvalidParameter
            End If
            Return hBitmap
        End Function

        ''' <summary>
        ''' This method does not reset the status, so it does nothing and returns the existing
        ''' m_Stat unless that status was already OK on entry. Images that already have a 256-entry
        ''' gray palette are left unchanged.
        ''' </summary>
        Private Function GrayScale8Bpp(ByVal ImageID As Integer, ByVal nMode As Integer) As TorreZoStatus
            If Not CheckLicenseImageProc(False) Then
                Me.m_Stat = TorreZoStatus.InvalidLicense
            End If
            If Me.m_Stat = TorreZoStatus.OK Then
                If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
                    Dim lBPP As Integer = GetBitDepth(ImageID)
                    If Not Globals.GdPictureBitmapManager.HasGrayPalette256(ImageID) Then
                        ' Bit depths other than 24 and 32 are converted in place to 32-bit PARGB,
                        ' which changes the caller's image even if a later step fails.
                        If lBPP <> 32 And lBPP <> 24 Then
                            Me.m_Stat = ConvertTo32BppPARGB(ImageID)
                            lBPP = 32
                        End If
                        If Me.m_Stat = TorreZoStatus.OK Then
                            ' The 8-bit target is created filled with black. If nMode is not 1, 2
                            ' or 3, no converter runs and this black image replaces the original.
                            Dim NewID As Integer = CreateNewGdPictureImage(GetWidth(ImageID), GetHeight(ImageID), CShort(8), System.Drawing.Color.Black)
                            If NewID <> 0 Then
                                Dim pScan0Source As IntPtr = New IntPtr
                                Dim pScan0Dest As IntPtr = New IntPtr
                                Dim Pal As modTypes.ColorPalette = Nothing
                                Dim lSourceStride As Integer = Nothing
                                Dim lDestStride As Integer = 0
                                Pal.Initialize()
                                Pal.flags = Pal.flags Or System.Drawing.Imaging.PaletteFlags.GrayScale
                                Pal.Count = 256
                                For i As Integer = 0 To 255
                                    ' Each palette entry i is opaque gray (255, i, i, i), so each
                                    ' 8-bit pixel value is its own gray level, from index 0 black
                                    ' to 255 white.
                                    Pal.Entries(i) = ARGB(CByte(255), CByte(i), CByte(i), CByte(i)).ToArgb
                                Next i
                                Globals.GdPictureBitmapManager.SetImagePalette(NewID, Pal)
                                Globals.GdPictureBitmapManager.GetScan0(ImageID, pScan0Source, True)
                                Globals.GdPictureBitmapManager.GetScan0(NewID, pScan0Dest, False)
                                Globals.GdPictureBitmapManager.GetImageStride(ImageID, lSourceStride)
                                Globals.GdPictureBitmapManager.GetImageStride(NewID, lDestStride)
                                ' Modes 1, 2 and 3 pick the luminance, plain and fast grayscale
                                ' routines. All three read the source at lBPP and write 8-bit
                                ' indices into the new image.
                                Select Case nMode
                                    Case 1
                                        GDPICTUREFILTERS_GrayScaleImgLum(pScan0Source, lBPP, lSourceStride, pScan0Dest, lDestStride, GetWidth(ImageID), GetHeight(ImageID))
                                    Case 2
                                        GDPICTUREFILTERS_GrayScaleImg(pScan0Source, lBPP, lSourceStride, pScan0Dest, lDestStride, GetWidth(ImageID), GetHeight(ImageID))
                                    Case 3
                                        GDPICTUREFILTERS_GrayScaleImgFast(pScan0Source, lBPP, lSourceStride, pScan0Dest, lDestStride, GetWidth(ImageID), GetHeight(ImageID))
                                End Select
                                Dim srcProps As BitmapProperties
                                ' Properties are copied to the new image before
                                ' UpdateTorreZoImage swaps it in for ImageID.
                                srcProps = ImageMGRGlobals.GetBitmapProperties(ImageID, m_PreserveTags)
                                ImageMGRGlobals.SetBitmapProperties(NewID, srcProps)
                                Globals.GdPictureBitmapManager.UpdateGdPictureImage(ImageID, NewID)
                            Else
                                Me.m_Stat = TorreZoStatus.OutOfMemory
                            End If
                        End If
                    End If
                End If
            End If
            Return Me.m_Stat
        End Function
#End Region

    End Class
