Option Strict On
Option Explicit On
Imports System.IO
Imports System.Runtime.InteropServices.ComTypes
Imports System.Drawing.Imaging
Imports TorsaLio.WinApiInvokes.modWinapi
Imports TorsaLio.FiltersLibImports.modFiltersDll

Partial Public NotInheritable Class GdPictureImaging
    Implements IDisposable

#Region "Class Members"

#End Region

#Region "Create"

    ''' <summary>
    ''' Creates a clone of a bitmap (COM-compatible version).
    ''' </summary>
    ''' <param name="ImageID">GdPicture image identifier.</param>
    ''' <returns>New GdPicture image identifier for the cloned image</returns>
    Public Function CreateClonedGdPictureImageI(ByVal ImageID As Integer) As Integer

        resetStatus()
        Dim retImg As Integer = 0
        m_Stat = Globals.GdPictureBitmapManager.CreateClonedGdPictureImageI(ImageID, retImg, False)
        Return retImg

    End Function

    ''' <summary>
    ''' Creates a clone of a bitmap (.NET-compatible version with PixelFormat.Format32bppArgb). This function is thread-safe if another GdPictureImaging instance is used per thread.
    ''' </summary>
    ''' <param name="ImageID">GdPicture image identifier.</param>
    ''' <returns>New GdPicture image identifier for the 32bppARGB cloned image.</returns>
    ''' <remarks>This feature requires a valid ImageSDK or ImageXpress License.</remarks>
    Public Function CreateClonedGdPictureImage32BppARGB(ByVal ImageID As Integer) As Integer

        resetStatus()
        Dim retImg As Integer = 0
        ' Every creation method returns 0 when the license check fails. The reason is reported
        ' only through m_Stat as InvalidLicense.
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return retImg
        End If
        m_Stat = Globals.GdPictureBitmapManager.ConvertPixelFormat(ImageID, PixelFormat.Format32bppArgb, True, retImg, False, True)
        Return retImg

    End Function

    ''' <summary>
    ''' Creates a clone of a bitmap (.NET-compatible version with PixelFormat.Format32bppPRGB). This function is thread-safe if another GdPictureImaging instance is used per thread.
    ''' </summary>
    ''' <param name="ImageID">GdPicture image identifier.</param>
    ''' <returns>New GdPicture image identifier for the 32bppPARGB cloned image.</returns>
    ''' <remarks>This feature requires a valid ImageSDK or ImageXpress License.</remarks>
    Public Function CreateClonedGdPictureImage32BppPARGB(ByVal ImageID As Integer) As Integer

        resetStatus()
        Dim retImg As Integer = 0
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return retImg
        End If
        m_Stat = Globals.GdPictureBitmapManager.ConvertPixelFormat(ImageID, PixelFormat.Format32bppPArgb, True, retImg, False, True)
        Return retImg

    End Function

    ''' <summary>
    ''' Clone One Area of a bitmap. This function is thread-safe if another GdPictureImaging instance is used per thread.
    ''' </summary>
    ''' <param name="ImageID">GdPicture image identifier.</param>
    ''' <param name="SrcLeft">Horizontal offset from where the image will be cropped.</param>
    ''' <param name="SrcTop">Vertical offset from where the image will be cropped.</param>
    ''' <param name="Width">Width of the crop frame.</param>
    ''' <param name="Height">Height of the crop frame.</param>
    ''' <returns>New GdPicture image identifier containing the cropped bitmap.</returns>
    ''' <remarks>This feature requires a valid ImageSDK or ImageXpress License.</remarks>
    Public Function CreateClonedGdPictureImageArea(ByVal ImageID As Integer, ByVal SrcLeft As Integer, ByVal SrcTop As Integer, ByVal Width As Integer, ByVal Height As Integer) As Integer

        resetStatus()
        Dim retImg As Integer = 0
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return retImg
        End If

        ' An invalid source sets InvalidParameter. A valid one is cloned with its own pixel
        ' format, read just before the area copy.
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            Dim PF As PixelFormat = PixelFormat.Undefined
            m_Stat = Globals.GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID, PF)
            If m_Stat = GdPictureStatus.OK Then
                m_Stat = Globals.GdPictureBitmapManager.CloneBitmapAreaI(SrcLeft, SrcTop, Width, Height, CInt(PF), ImageID, retImg)
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If

        Return retImg

    End Function

    ''' <summary>
    ''' Creates a new GdPicture image by loading an image from memory.
    ''' </summary>
    ''' <param name="hMem">Handle to a global memory object.</param>
    ''' <param name="Length">The length of the data in the global memory object.</param>
    ''' <param name="UseICM">Boolean defining if image color management is enabled or not.</param>
    ''' <returns>GdPicture image identifier of the newly loaded image.</returns>
    Public Function CreateGdPictureImageFromMemory(ByVal hMem As IntPtr, ByVal Length As Integer, ByVal UseICM As Boolean) As Integer

        resetStatus()

        Dim retImg As Integer = 0
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return retImg
        End If

        Dim byteData As Byte() = Nothing
        ' The memory read runs after the license check, so an invalid license returns 0 without
        ' touching hMem.
        m_Stat = PtrToBytes(hMem, Length, byteData, False)
        If m_Stat = GdPictureStatus.OK Then
            If UseICM Then
                ' The byte-array loaders reset and overwrite m_Stat, so after this call the status
                ' reflects decoding, not the memory read.
                retImg = CreateGdPictureImageFromByteArrayICM(byteData)
            Else
                retImg = CreateGdPictureImageFromByteArray(byteData)
            End If
        End If
        Return retImg
    End Function

    ''' <summary>
    ''' Creates a new GdPicture image by loading an image from a ByteArray. This function is thread-safe if another GdPictureImaging instance is used per thread.
    ''' </summary>
    ''' <param name="Data">Array of byte.</param>
    ''' <returns>GdPicture image identifier.</returns>
    ''' <remarks>This feature requires a valid ImageSDK or ImageXpress License.</remarks>
    Public Function CreateGdPictureImageFromByteArray(ByVal Data As Byte()) As Integer

        resetStatus()
        Dim retImg As Integer = 0
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return retImg
        End If
        m_Stat = Globals.GdPictureBitmapManager.LoadFromByteArray(retImg, Data, False, m_OpenTiffMPAsReadOnly, m_OpenGifMPAsReadOnly, False, False, DocumentFormat.DocumentFormatUNKNOWN)
        Return retImg

    End Function

    ''' <summary>
    ''' Creates a new GdPicture image by loading an image from a ByteArray using Image Color Management. This function is thread-safe if another GdPictureImaging instance is used per thread.
    ''' </summary>
    ''' <param name="Data">Array of byte.</param>
    ''' <returns>GdPicture image identifier.</returns>
    ''' <remarks>This feature requires a valid ImageSDK or ImageXpress License.</remarks>
    Public Function CreateGdPictureImageFromByteArrayICM(ByVal Data As Byte()) As Integer

        resetStatus()
        Dim retImg As Integer = 0
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return retImg
        End If
        m_Stat = Globals.GdPictureBitmapManager.LoadFromByteArray(retImg, Data, True, m_OpenTiffMPAsReadOnly, m_OpenGifMPAsReadOnly, False, False, DocumentFormat.DocumentFormatUNKNOWN)
        Return retImg

    End Function

    ''' <summary>
    ''' Creates a new GdPicture image by loading an image from the clipboard.
    ''' </summary>
    ''' <returns>GdPicture image identifier.</returns>
    Public Function CreateGdPictureImageFromClipboard() As Integer

        resetStatus()
        Dim retImg As Integer = 0
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return retImg
        End If
        m_Stat = Globals.GdPictureBitmapManager.LoadFromClipboard(retImg)
        Return retImg

    End Function

    ''' <summary>
    ''' Creates a new GdPicture image by loading an image from a Gdi Device Independent Bitmap.
    ''' </summary>
    ''' <param name="Dib">Handle to the GdiDib object.</param>
    ''' <returns>GdPicture image identifier.</returns>
    Public Function CreateGdPictureImageFromDIB(ByVal Dib As IntPtr) As Integer

        resetStatus()
        Dim retImg As Integer = 0
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return retImg
        End If
        m_Stat = Globals.GdPictureBitmapManager.LoadFromGdiDib(retImg, Dib, False, False)
        Return retImg

    End Function

    ''' <summary>
    ''' Creates a new GdPicture image by loading an image from a Gdi plus GdiplusImage object.
    ''' </summary>
    ''' <param name="GdiplusImage">Handle to a Gdi plus Image object.</param>
    ''' <returns>GdPicture image identifier.</returns>
    Public Function CreateGdPictureImageFromGdiplusImage(ByVal GdiplusImage As IntPtr) As Integer

        resetStatus()
        Dim retImg As Integer = 0
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return retImg
        End If
        m_Stat = Globals.GdPictureBitmapManager.LoadFromGdiPlusImage(retImg, GdiplusImage)
        Return retImg

    End Function

    ''' <summary>
    ''' Creates a new GdPicture image by loading an image from a file.
    ''' </summary>
    ''' <param name="FilePath">The Path of the file to load.</param>
    ''' <returns>GdPicture image identifier.</returns>
    Public Function CreateGdPictureImageFromFile(ByVal FilePath As String) As Integer
        Return CreateGdPictureImageFromFile(FilePath, False)
    End Function

    ''' <summary>
    ''' Creates a new GdPicture image by loading an image from file. This function is thread-safe if another GdPictureImaging instance is used per thread.
    ''' </summary>
    ''' <param name="FilePath">The Path of the file to load.</param>
    ''' <param name="LoadInMemory">If set to true, the image is loaded in a memory stream to automatically release file intern array handle.</param>
    ''' <returns>GdPicture image identifier.</returns>
    ''' <remarks>This feature requires a valid ImageSDK or ImageXpress License.</remarks>
    Public Function CreateGdPictureImageFromFile(ByVal FilePath As String, ByVal LoadInMemory As Boolean) As Integer

        resetStatus()
        Dim retImg As Integer = 0
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return retImg
        End If
        ' An empty path opens a file-open dialog instead of failing. The chosen path replaces
        ' FilePath.
        If FilePath = "" Then
            FilePath = SelectOneFileOpenDialog(Nothing, "")
        End If
        ' m_LastPath is set before loading, so it records the requested or dialog-chosen path even
        ' when the load fails.
        m_LastPath = FilePath
        ' The multipage read-only behaviour for TIFF and GIF follows this instance's
        ' m_OpenTiffMPAsReadOnly and m_OpenGifMPAsReadOnly settings.
        m_Stat = Globals.GdPictureBitmapManager.LoadFromFile(retImg, FilePath, False, False, m_OpenTiffMPAsReadOnly, m_OpenGifMPAsReadOnly, False, DocumentFormat.DocumentFormatUNKNOWN, LoadInMemory, False)
        Return retImg

    End Function

    ''' <summary>
    ''' Creates a new GdPicture image by loading an image from a WMF/EMF Metafile. This function is thread-safe if another GdPictureImaging instance is used per thread.
    ''' </summary>
    ''' <param name="FilePath">The Path of the file to load.</param>
    ''' <returns>GdPicture image identifier.</returns>
    ''' <remarks>This feature requires a valid ImageSDK or ImageXpress License.</remarks>
    Public Function CreateGdPictureImageFromMetaFile(ByVal FilePath As String) As Integer

        resetStatus()
        Return CreateGdPictureImageFromMetaFile(FilePath, 1.0F)
    End Function

    ''' <summary>
    ''' Creates a new GdPicture image by loading an image from a WMF/EMF Metafile. This function is thread-safe if another GdPictureImaging instance is used per thread.
    ''' </summary>
    ''' <param name="FilePath">The Path of the file to load.</param>
    ''' <param name="ScaleBy">The factor by which the metafile will be scaled.</param>
    ''' <returns>GdPicture image identifier.</returns>
    ''' <remarks>This feature requires a valid ImageSDK or ImageXpress License.</remarks>
    Public Function CreateGdPictureImageFromMetaFile(ByVal FilePath As String, ByVal ScaleBy As Single) As Integer

        resetStatus()
        Dim retImg As Integer = 0
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return retImg
        End If
        If FilePath = "" Then
            FilePath = SelectOneFileOpenDialog(Nothing, "")
        End If
        m_LastPath = FilePath
        m_Stat = Globals.GdPictureBitmapManager.LoadFromMetaFileGdip(retImg, FilePath, ScaleBy, True)
        Return retImg

    End Function

    ''' <summary>
    ''' Creates a new GdPicture image by loading an image from a file using Image Color Management.
    ''' </summary>
    ''' <param name="FilePath">The Path of the file to load.</param>
    ''' <returns>GdPicture image identifier.</returns>
    ''' <remarks>This feature requires a valid ImageSDK or ImageXpress License.</remarks>
    Public Function CreateGdPictureImageFromFileICM(ByVal FilePath As String) As Integer
        Return CreateGdPictureImageFromFileICM(FilePath, False)
    End Function

    ''' <summary>
    ''' Creates a new GdPicture image by loading an image from a file using Image Color Management. This function is thread-safe if another GdPictureImaging instance is used per thread.
    ''' </summary>
    ''' <param name="FilePath">The Path of the file to load.</param>
    ''' <param name="LoadInMemory">If set to true, the image is loaded in a memory stream to automatically release file intern array handle.</param>
    ''' <returns>GdPicture image identifier.</returns>
    ''' <remarks>This feature requires a valid ImageSDK or ImageXpress License.</remarks>
    Public Function CreateGdPictureImageFromFileICM(ByVal FilePath As String, ByVal LoadInMemory As Boolean) As Integer

        resetStatus()
        Dim retImg As Integer = 0
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return retImg
        End If
        If FilePath = "" Then
            FilePath = SelectOneFileOpenDialog(Nothing, "")
        End If
        m_LastPath = FilePath
        m_Stat = Globals.GdPictureBitmapManager.LoadFromFile(retImg, FilePath, True, False, m_OpenTiffMPAsReadOnly, m_OpenGifMPAsReadOnly, False, DocumentFormat.DocumentFormatUNKNOWN, LoadInMemory, False)
        Return retImg

    End Function

    ''' <summary>
    ''' Creates a GdPicture image object from a Windows HBITMAP.
    ''' </summary>
    ''' <param name="hBitmap">Handle to the Windows bitmap object.</param>
    ''' <returns>GdPicture image identifier of the newly imported bitmap.</returns>
    ''' <remarks>For more details see <a href="http://msdn.microsoft.com/en-us/library/windows/desktop/dd183368.aspx">http://msdn.microsoft.com/en-us/library/windows/desktop/dd183368.aspx</a></remarks>
    Public Function CreateGdPictureImageFromHBitmap(ByVal hBitmap As IntPtr) As Integer

        resetStatus()
        Dim retImg As Integer = 0
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return retImg
        End If
        ' Palette is never assigned, so IntPtr.Zero is passed and no palette handle is supplied.
        Dim Palette As IntPtr
        m_Stat = Globals.GdPictureBitmapManager.CreateBitmapFromHBITMAP(hBitmap, Palette, retImg)
        Return retImg

    End Function
    ''' <summary>
    ''' Creates a GdPicture image object from a .NET Bitmap.
    ''' </summary>
    ''' <param name="Bm">The .net Bitmap object to load.</param>
    ''' <returns>GdPicture image identifier of the newly imported bitmap.</returns>
    Public Function CreateGdPictureImageFromBitmap(ByVal Bm As System.Drawing.Bitmap) As Integer

        resetStatus()
        Dim retImg As Integer = 0
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return retImg
        End If
        m_Stat = Globals.GdPictureBitmapManager.LoadFromBitmap(retImg, Bm, False)
        Return retImg

    End Function

    ''' <summary>
    ''' Creates a new GdPicture image from four CMYK imageID separation channels.
    ''' </summary>
    ''' <param name="CyanImageID">GdPicture image identifier containing the Cyan channel.</param>
    ''' <param name="MagentaImageID">GdPicture image identifier containing the Magenta channel.</param>
    ''' <param name="YellowImageID">GdPicture image identifier containing the Yellow channel.</param>
    ''' <param name="BlackImageID">GdPicture image identifier containing the Black channel.</param>
    ''' <returns>GdPicture image identifier of the newly created image.</returns>
    ''' <remarks>This feature requires a valid ImageSDK or ImageXpress License.</remarks>
    Public Function CreateGdPictureImageFromCMYKSep(ByVal CyanImageID As Integer, ByVal MagentaImageID As Integer, ByVal YellowImageID As Integer, ByVal BlackImageID As Integer) As Integer

        resetStatus()
        Dim retImg As Integer = 0
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return retImg
        End If

        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(CyanImageID) AndAlso
            Globals.GdPictureBitmapManager.IsValidGdPictureImage(MagentaImageID) AndAlso
            Globals.GdPictureBitmapManager.IsValidGdPictureImage(YellowImageID) AndAlso
            Globals.GdPictureBitmapManager.IsValidGdPictureImage(BlackImageID) Then

            ' Cyan sets the reference size. Every other channel must match it exactly in width and
            ' height, or the call ends with InvalidParameter.
            Dim Width As Integer = GetWidth(CyanImageID),
                Height As Integer = GetHeight(CyanImageID)

            If GetWidth(MagentaImageID) = Width AndAlso GetHeight(MagentaImageID) = Height AndAlso
                GetWidth(YellowImageID) = Width AndAlso GetHeight(YellowImageID) = Height AndAlso
                GetWidth(BlackImageID) = Width AndAlso GetHeight(BlackImageID) = Height Then

                ' The scan0 pointers and strides are read once, before the output image is
                ' created. The native filter reads the four channels through these pointers and
                ' writes into the new image's buffer.
                Dim C_SCAN0 As IntPtr = GetBits(CyanImageID),
                    C_STRIDE As Integer = GetStride(CyanImageID),
                    M_SCAN0 As IntPtr = GetBits(MagentaImageID),
                    M_STRIDE As Integer = GetStride(MagentaImageID),
                    Y_SCAN0 As IntPtr = GetBits(YellowImageID),
                    Y_STRIDE As Integer = GetStride(YellowImageID),
                    K_SCAN0 As IntPtr = GetBits(BlackImageID),
                    K_STRIDE As Integer = GetStride(BlackImageID)

                ' All four separations must share one depth. Depth 8 produces a 24bpp RGB image,
                ' and depth 1 produces an 8bpp indexed image with a 16-entry palette. Mixed or
                ' other depths set InvalidParameter, and no image is created.
                If GetBitDepth(CyanImageID) = 8 AndAlso
                        GetBitDepth(MagentaImageID) = 8 AndAlso
                        GetBitDepth(YellowImageID) = 8 AndAlso
                        GetBitDepth(BlackImageID) = 8 Then

                    ' CreateNewGdPictureImage resets and then sets m_Stat itself, so the check on
                    ' the next line reads the outcome of this allocation, not an earlier step.
                    retImg = CreateNewGdPictureImage(Width, Height, PixelFormat.Format24bppRgb, Color.Black)
                    If m_Stat = GdPictureStatus.OK Then
                        Dim RGB_SCAN0 As IntPtr = GetBits(retImg),
                            RGB_STRIDE As Integer = GetStride(retImg)
                        ' The native return code is cast straight to GdPictureStatus, so its
                        ' values are read as status codes.
                        m_Stat = CType(GDPICTUREFILTERS_CMYKChannels2BGR_8(RGB_SCAN0, Width, Height, RGB_STRIDE, C_SCAN0, C_STRIDE, M_SCAN0, M_STRIDE, Y_SCAN0, Y_STRIDE, K_SCAN0, K_STRIDE), GdPictureStatus)
                    End If

                ElseIf GetBitDepth(CyanImageID) = 1 AndAlso
                        GetBitDepth(MagentaImageID) = 1 AndAlso
                        GetBitDepth(YellowImageID) = 1 AndAlso
                        GetBitDepth(BlackImageID) = 1 Then

                    ' CreateNewGdPictureImage resets and sets m_Stat, so the following check tests
                    ' this allocation.
                    retImg = CreateNewGdPictureImage(Width, Height, PixelFormat.Format8bppIndexed, Color.Black)
                    If m_Stat = GdPictureStatus.OK Then
                        Dim RGB_SCAN0 As IntPtr = GetBits(retImg),
                            RGB_STRIDE As Integer = GetStride(retImg)
                        m_Stat = CType(GDPICTUREFILTERS_CMYKChannels2BGR_1(RGB_SCAN0, Width, Height, RGB_STRIDE, C_SCAN0, C_STRIDE, M_SCAN0, M_STRIDE, Y_SCAN0, Y_STRIDE, K_SCAN0, K_STRIDE, 0), GdPictureStatus)
                        ' The palette is built only after the native fill succeeds. On failure,
                        ' the image is disposed further down.
                        If m_Stat = GdPictureStatus.OK Then
                            Dim RGBPal As New ColorPalette
                            RGBPal.Initialize()
                            ' Sixteen entries is 2^4, one for every on/off mix of the four 1-bit
                            ' separations. Changing the loop order or the count changes which
                            ' index maps to which colour.
                            RGBPal.Count = 16
                            RGBPal.flags = RGBPal.flags Or PaletteFlags.Halftone
                            Dim index As Integer = 0,
                                R, G, B As Byte
                            ' The four nested loops step each channel through only 0 and 255,
                            ' giving 16 combinations. Cyan varies fastest, so index = C/255 +
                            ' 2*M/255 + 4*Y/255 + 8*K/255. Entry 0 is no ink, entry 3 is cyan plus
                            ' magenta, entry 5 is cyan plus yellow, and entry 15 is all four
                            ' channels on.
                            For cK As Integer = 0 To 255 Step 255
                                For cY As Integer = 0 To 255 Step 255
                                    For cM As Integer = 0 To 255 Step 255
                                        For cC As Integer = 0 To 255 Step 255
                                            ' Each palette colour comes from the same native
                                            ' CMYK-to-RGB conversion, applied to pure 0/255 ink
                                            ' values.
                                            GDPICTUREFILTERS_CMYKToRGB(CByte(cC), CByte(cM), CByte(cY), CByte(cK), R, G, B)
                                            RGBPal.Entries(index) = Color.FromArgb(R, G, B).ToArgb
                                            index += 1
                                        Next
                                    Next
                                Next
                            Next
                            Globals.GdPictureBitmapManager.SetImagePaletteEx(retImg, RGBPal)
                        End If
                    End If
                Else
                    m_Stat = GdPictureStatus.InvalidParameter
                End If

                ' On any failure after the output image exists, it is disposed so the caller never
                ' receives a partial image. On success, the result takes its resolution from the
                ' cyan channel only.
                If m_Stat <> GdPictureStatus.OK AndAlso retImg <> 0 Then
                    Globals.GdPictureBitmapManager.DisposeImage(retImg)
                    retImg = 0
                Else
                    Globals.GdPictureBitmapManager.SetResolution(retImg, GetHorizontalResolution(CyanImageID), GetVerticalResolution(CyanImageID), False)
                End If
            Else
                m_Stat = GdPictureStatus.InvalidParameter
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return retImg

    End Function

    ''' <summary>
    ''' Creates a GdPicture image object from a Windows HICON.
    ''' </summary>
    ''' <param name="hicon">Handle to the Windows icon object.</param>
    ''' <returns>GdPicture image identifier of the newly imported bitmap.</returns>
    ''' <remarks>For more details see <a href="http://msdn.microsoft.com/en-us/library/windows/desktop/dd183369.aspx">http://msdn.microsoft.com/en-us/library/windows/desktop/dd183369.aspx</a></remarks>
    Public Function CreateGdPictureImageFromHICON(ByVal hicon As IntPtr) As Integer

        resetStatus()
        Dim retImg As Integer = 0
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return retImg
        End If
        m_Stat = Globals.GdPictureBitmapManager.CreateBitmapFromHICON(hicon, retImg)
        Return retImg

    End Function

    ''' <summary>
    ''' Creates a new GdPicture image by taking a snapshot of a target area.
    ''' </summary>
    ''' <param name="HANDLE">Identifier of the window on which the snapshot will be performed.</param>
    ''' <returns>GdPicture image identifier.</returns>
    ''' <remarks>See also <a href="http://msdn.microsoft.com/en-us/library/windows/desktop/ff536123.aspx">BitBlt function</a> for more details.</remarks>
    Public Function CreateGdPictureImageFromHwnd(ByVal HANDLE As IntPtr) As Integer

        resetStatus()

        Dim MSwitImWidth As Integer,
            MSwitImHeight As Integer
        Dim hscrdc As IntPtr
        Dim MShBMP As IntPtr
        Dim MShMDC As IntPtr
        Dim MSHOLDBMP As IntPtr
        Dim retImg As Integer = 0

        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            ' Assigning to the function name and then exiting returns 0, the same as Return retImg
            ' in the other methods.
            CreateGdPictureImageFromHwnd = retImg
            Exit Function
        End If

        ' GetWindowDC covers the whole window, including the title bar and borders. Width and
        ' height therefore come from GetWindowRect, not the client area. Example: left 100 and
        ' right 740 give a width of 640.
        hscrdc = GetWindowDC(HANDLE)

        Dim r As RECT
        GetWindowRect(HANDLE, r)
        MSwitImWidth = r.RightRect - r.LeftRect
        MSwitImHeight = r.Bottom - r.Top

        MShMDC = CreateCompatibleDC(hscrdc)
        MShBMP = CreateCompatibleBitmap(hscrdc, MSwitImWidth, MSwitImHeight)
        MSHOLDBMP = SelectObject(MShMDC, MShBMP)

        ' SRCCOPY is a straight copy of the window pixels starting at 0,0.
        BitBlt(MShMDC, 0, 0, MSwitImWidth, MSwitImHeight, hscrdc, 0, 0, SRCCOPY)
        SelectObject(MShMDC, MSHOLDBMP)

        ' The original bitmap was selected back first. This releases the capture bitmap from the
        ' memory DC before the DC is deleted, so MShBMP stays valid for the import below.
        DeleteDC(MShMDC)
        ReleaseDC(HANDLE, hscrdc)
        ' The capture is imported before DeleteObject frees MShBMP. Moving DeleteObject above this
        ' call would import a deleted handle.
        m_Stat = Globals.GdPictureBitmapManager.CreateBitmapFromHBITMAP(MShBMP, Nothing, retImg)

        DeleteObject(MShBMP)

        CreateGdPictureImageFromHwnd = retImg

    End Function

    ''' <summary>
    ''' Creates a new GdPicture image object from the given scan0 buffer. This function is thread-safe if another GdPictureImaging instance is used per thread.
    ''' </summary>
    ''' <param name="Width">Width of the image.</param>
    ''' <param name="Height">Height of the image.</param>
    ''' <param name="Stride">Stride of the image.</param>
    ''' <param name="PixelFormat">Format of the image data.</param>
    ''' <param name="Bits">Pointer to a byte array containing the image data.</param>
    ''' <returns>GdPicture image identifier.</returns>
    ''' <remarks>This feature requires a valid ImageSDK or ImageXpress License.</remarks>
    Public Function CreateGdPictureImageFromRawBits(ByVal Width As Integer, ByVal Height As Integer, ByVal Stride As Integer, ByVal PixelFormat As PixelFormat, ByVal Bits As IntPtr) As Integer

        resetStatus()
        Dim retImg As Integer = 0
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return retImg
        End If
        m_Stat = Globals.GdPictureBitmapManager.CreateBitmapFromScan0(Width, Height, Stride, PixelFormat, Bits, retImg, False)
        Return retImg

    End Function

    ''' <summary>
    ''' Loads a stream containing a GdPicture image. This function is thread-safe if another GdPictureImaging instance is used per thread.
    ''' </summary>
    ''' <param name="Stream">Memory stream object containing the image.</param>
    ''' <returns>GdPicture image identifier of the new image.</returns>
    ''' <remarks>This feature requires a valid ImageSDK or ImageXpress License.</remarks>
    Public Function CreateGdPictureImageFromStream(ByVal Stream As Stream) As Integer
        Return CreateGdPictureImageFromStream(Stream, DocumentFormat.DocumentFormatUNKNOWN)
    End Function

    ''' <summary>
    ''' Loads a stream containing a GdPicture image, using the specified DocumentFormat. This function is thread-safe if another GdPictureImaging instance is used per thread.
    ''' </summary>
    ''' <param name="Stream">Memory stream object containing the image.</param>
    ''' <returns>GdPicture image identifier of the new image.</returns>
    ''' <remarks>This feature requires a valid ImageSDK or ImageXpress License.</remarks>
    Public Function CreateGdPictureImageFromStream(ByVal Stream As Stream, ByVal ImageFormat As DocumentFormat) As Integer

        resetStatus()
        Dim retImg As Integer = 0
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return retImg
        End If
        m_Stat = Globals.GdPictureBitmapManager.LoadFromStream(retImg, Stream, False, m_OpenTiffMPAsReadOnly, m_OpenGifMPAsReadOnly, False, ImageFormat)
        Return retImg

    End Function

    ''' <summary>
    ''' Loads a stream containing a GdPicture image, using the specified file name to detect file format. This function is thread-safe if another GdPictureImaging instance is used per thread.
    ''' </summary>
    ''' <param name="Stream">Memory stream object containing the image.</param>
    ''' <returns>GdPicture image identifier of the new image.</returns>
    ''' <remarks>This feature requires a valid ImageSDK or ImageXpress License.</remarks>
    Public Function CreateGdPictureImageFromStream(ByVal Stream As Stream, ByVal FileName As String) As Integer
        ' FileName is used only to choose the DocumentFormat passed to the stream loader.
        Return CreateGdPictureImageFromStream(Stream, Globals.GdPictureBitmapManager.GetDocumentFormatFromFileName(FileName))
    End Function

    ''' <summary>
    ''' Loads a stream containing a GdPicture image. (COM-compatible version)
    ''' </summary>
    ''' <param name="Stream">Memory stream object containing the image.</param>
    ''' <returns>GdPicture image identifier of the new image.</returns>
    ''' <remarks>This feature requires a valid ImageSDK or ImageXpress License.</remarks>
    Public Function CreateGdPictureImageFromIStream(ByVal Stream As IStream) As Integer
        ' ComStream wraps the COM IStream as a .NET Stream so the regular stream loader can read
        ' it.
        Return CreateGdPictureImageFromStream(New ComStream(Stream))
    End Function

    ''' <summary>
    ''' Loads a stream containing a GdPicture image using Image Color Management. This function is thread-safe if another GdPictureImaging instance is used per thread.
    ''' </summary>
    ''' <param name="Stream">Memory stream object containing the image.</param>
    ''' <returns>GdPicture image identifier of the new image.</returns>
    ''' <remarks>This feature requires a valid ImageSDK or ImageXpress License.</remarks>
    Public Function CreateGdPictureImageFromStreamICM(ByVal Stream As Stream) As Integer
        Return CreateGdPictureImageFromStreamICM(Stream, DocumentFormat.DocumentFormatUNKNOWN)
    End Function

    ''' <summary>
    ''' Loads a stream containing a GdPicture image using Image Color Management, using the specified DocumentFormat. This function is thread-safe if another GdPictureImaging instance is used per thread.
    ''' </summary>
    ''' <param name="Stream">Memory stream object containing the image.</param>
    ''' <returns>GdPicture image identifier of the new image.</returns>
    ''' <remarks>This feature requires a valid ImageSDK or ImageXpress License.</remarks>
    Public Function CreateGdPictureImageFromStreamICM(ByVal Stream As Stream, ByVal ImageFormat As DocumentFormat) As Integer

        resetStatus()
        Dim retImg As Integer = 0
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return retImg
        End If
        m_Stat = Globals.GdPictureBitmapManager.LoadFromStream(retImg, Stream, True, m_OpenTiffMPAsReadOnly, m_OpenGifMPAsReadOnly, False, ImageFormat)
        Return retImg

    End Function

    ''' <summary>
    ''' Loads a stream containing a GdPicture image using Image Color Management, using the specified file name to detect file format. This function is thread-safe if another GdPictureImaging instance is used per thread.
    ''' </summary>
    ''' <param name="Stream">Memory stream object containing the image.</param>
    ''' <returns>GdPicture image identifier of the new image.</returns>
    ''' <remarks>This feature requires a valid ImageSDK or ImageXpress License.</remarks>
    Public Function CreateGdPictureImageFromStreamICM(ByVal Stream As Stream, ByVal FileName As String) As Integer
        Return CreateGdPictureImageFromStreamICM(Stream, Globals.GdPictureBitmapManager.GetDocumentFormatFromFileName(FileName))
    End Function

    ''' <summary>
    ''' Loads a stream containing a GdPicture image using Image Color Management. (COM-compatible version)
    ''' </summary>
    ''' <param name="Stream">Memory stream object containing the image.</param>
    ''' <returns>GdPicture image identifier of the new image.</returns>
    ''' <remarks>This feature requires a valid ImageSDK or ImageXpress License.</remarks>
    Public Function CreateGdPictureImageFromIStreamICM(ByVal Stream As IStream) As Integer

        resetStatus()
        Return CreateGdPictureImageFromStreamICM(New ComStream(Stream))

    End Function

    ''' <summary>
    ''' Creates a new GdPicture image from a base64 data string. This function is thread-safe if another GdPictureImaging instance is used per thread.
    ''' </summary>
    ''' <param name="ImageData">Base64 String containing the image.</param>
    ''' <returns>GdPicture image identifier of the new image.</returns>
    ''' <remarks>This method is useful for HTML 5 native Canvas.toDataURL() integration. The class System.Drawing.ImageConverter can be used to import a System.Drawing.Image.</remarks>
    ''' <example>Example of HTML Canvas snapshot image pasting with Google Chrome Browser:<code>
    ''' Dim SnapshotImageID As Integer = oGdViewerIE.Paste("")</code></example>
    Public Function CreateGdPictureImageFromString(ByVal ImageData As String) As Integer

        resetStatus()
        Dim retImg As Integer = 0
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return retImg
        End If
        m_Stat = Globals.GdPictureBitmapManager.LoadFromString(retImg, ImageData, False, m_OpenTiffMPAsReadOnly, m_OpenGifMPAsReadOnly, False, DocumentFormat.DocumentFormatUNKNOWN)
        Return retImg

    End Function

    ''' <summary>
    ''' Creates a new GdPicture image from a base64 data string using Image Color Management. This function is thread-safe if another GdPictureImaging instance is used per thread.
    ''' </summary>
    ''' <param name="ImageData">Base64 String containing the image.</param>
    ''' <returns>GdPicture image identifier of the new image.</returns>
    ''' <remarks>This method is useful for HTML 5 native Canvas.toDataURL() integration. The class System.Drawing.ImageConverter can be used to import a System.Drawing.Image.</remarks>
    ''' <example>Example of HTML Canvas snapshot image pasting with Google Chrome Browser:<code>
    ''' Dim SnapshotImageID As Integer = oGdViewerIE.Paste("")</code></example>
    Public Function CreateGdPictureImageFromStringICM(ByVal ImageData As String) As Integer

        resetStatus()
        Dim retImg As Integer = 0
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return retImg
        End If
        m_Stat = Globals.GdPictureBitmapManager.LoadFromString(retImg, ImageData, True, m_OpenTiffMPAsReadOnly, m_OpenGifMPAsReadOnly, False, DocumentFormat.DocumentFormatUNKNOWN)
        Return retImg

    End Function

    ''' <summary>
    ''' Creates a new GdPicture image from a remote image file downloaded from an FTP connection. This function is thread-safe if another GdPictureImaging instance is used per thread.
    ''' </summary>
    ''' <param name="Host">Host string.</param>
    ''' <param name="Path">Path string.</param>
    ''' <param name="Login">Login string.</param>
    ''' <param name="Password">Password string.</param>
    ''' <param name="FTPPort">Port number to use.</param>
    ''' <returns>GdPicture image identifier of the new image.</returns>
    ''' <remarks>This feature requires a valid ImageSDK or ImageXpress License.</remarks>
    Public Function CreateGdPictureImageFromFTP(ByVal Host As String, ByVal Path As String, ByVal Login As String, ByVal Password As String, ByVal FTPPort As Integer) As Integer

        resetStatus()
        Dim retImg As Integer = 0, dataArr() As Byte = Nothing

        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return retImg
        End If

        Dim wc As New cWebTransfer
        ' Backslashes become forward slashes and surrounding blanks are trimmed, so Windows-style
        ' paths can be passed.
        Path = Trim(Replace(Path, "\", "/"))
        Host = Trim(Replace(Host, "\", "/"))
        ' Only one trailing slash is removed. The path is then forced to start with "/", so
        ' exactly one separator joins host, port and path.
        If Host.EndsWith("/") Then
            Host = CStr(Host.Substring(0, Host.Length - 1))
        End If
        If Not Path.StartsWith("/") Then
            Path = "/" + Path
        End If

        ' The FTP address is host, colon, port and path, with no scheme added here. Example: Host
        ' "srv/", Path "img\a.png" and port 21 give "srv:21/img/a.png".
        m_Stat = wc.FTPDownload(CType(Host.Trim & ":" & FTPPort.ToString.Trim & Path.Trim, String), Login, Password, dataArr)
        If m_Stat = GdPictureStatus.OK Then
            ' The byte-array loader repeats the license check and overwrites m_Stat with the load
            ' result.
            retImg = CreateGdPictureImageFromByteArray(dataArr)
        End If
        Return retImg

    End Function

    ''' <summary>
    ''' Creates a new GdPicture image from a Http available remote image path. This function is thread-safe if another GdPictureImaging instance is used per thread.
    ''' </summary>
    ''' <param name="Host">Host string.</param>
    ''' <param name="Path">Path string.</param>
    ''' <param name="HTTPPort">Port number to use.</param>
    ''' <returns>GdPicture image identifier of the new image.</returns>
    ''' <remarks>This feature requires a valid ImageSDK or ImageXpress License.</remarks>
    Public Function CreateGdPictureImageFromHTTP(ByVal Host As String, ByVal Path As String, ByVal HTTPPort As Integer) As Integer

        resetStatus()
        Dim retImg As Integer = 0, dataArr() As Byte = Nothing

        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return retImg
        End If

        Dim wc As New cWebTransfer
        Path = Trim(Replace(Path, "\", "/"))
        Host = Trim(Replace(Host, "\", "/"))
        If Host.EndsWith("/") Then
            Host = CStr(Host.Substring(0, Host.Length - 1))
        End If
        If Not Path.StartsWith("/") Then
            Path = "/" + Path
        End If

        If Host.Length < 7 Then
            Host = "http://" + Host
        Else
            ' When a host of 7 or more characters has no scheme, port 443 selects https and any
            ' other port selects http. A scheme given by the caller is kept unchanged.
            If Not Host.ToUpper.StartsWith("HTTP://") And Not Host.ToUpper.StartsWith("HTTPS://") Then
                If HTTPPort <> 443 Then
                    Host = "http://" + Host
                Else
                    Host = "https://" + Host
                End If
            End If
        End If

        m_Stat = wc.HTTPDownload(CType(Host.Trim & ":" & HTTPPort.ToString.Trim & Path.Trim, String), "", "", dataArr)
        If m_Stat = GdPictureStatus.OK Then
            ' The byte-array loader repeats the license check and overwrites m_Stat with the load
            ' result.
            retImg = CreateGdPictureImageFromByteArray(dataArr)
        End If
        Return retImg
    End Function

    ''' <summary>
    ''' Creates a new bitmap
    ''' </summary>
    ''' <param name="Width">Width of the image.</param>
    ''' <param name="Height">Height of the image.</param>
    ''' <param name="BitDepth">Number of bits per pixel.</param>
    ''' <param name="BackColor">Background Color.</param>
    ''' <returns>GdPicture image identifier.</returns>
    Public Function CreateNewGdPictureImage(ByVal Width As Integer, ByVal Height As Integer, ByVal BitDepth As Short, ByVal BackColor As Integer) As Integer

        resetStatus()
        ' Color.FromArgb reads the integer as packed ARGB, so 0 means alpha 0, which is
        ' transparent black.
        Return CreateNewGdPictureImage(Width, Height, BitDepth, Color.FromArgb(BackColor))

    End Function

    ''' <summary>
    ''' Creates a new bitmap
    ''' </summary>
    ''' <param name="Width">Width of the image.</param>
    ''' <param name="Height">Height of the image.</param>
    ''' <param name="BitDepth">Number of bits per pixel.</param>
    ''' <param name="BackColor">Background color.</param>
    ''' <returns>GdPicture image identifier.</returns>
    Public Function CreateNewGdPictureImage(ByVal Width As Integer, ByVal Height As Integer, ByVal BitDepth As Short, ByVal BackColor As Color) As Integer

        ' Only depths 1, 4, 8, 16, 24, 32, 48 and 64 are accepted. 16 maps to RGB555 and 64 maps
        ' to premultiplied ARGB. Any other value sets InvalidParameter and returns 0.
        resetStatus()
        Select Case BitDepth

            Case 1 : Return CreateNewGdPictureImage(Width, Height, PixelFormat.Format1bppIndexed, BackColor)
            Case 4 : Return CreateNewGdPictureImage(Width, Height, PixelFormat.Format4bppIndexed, BackColor)
            Case 8 : Return CreateNewGdPictureImage(Width, Height, PixelFormat.Format8bppIndexed, BackColor)
            Case 16 : Return CreateNewGdPictureImage(Width, Height, PixelFormat.Format16bppRgb555, BackColor)
            Case 24 : Return CreateNewGdPictureImage(Width, Height, PixelFormat.Format24bppRgb, BackColor)
            Case 32 : Return CreateNewGdPictureImage(Width, Height, PixelFormat.Format32bppArgb, BackColor)
            Case 48 : Return CreateNewGdPictureImage(Width, Height, PixelFormat.Format48bppRgb, BackColor)
            Case 64 : Return CreateNewGdPictureImage(Width, Height, PixelFormat.Format64bppPArgb, BackColor)
            Case Else
                m_Stat = GdPictureStatus.InvalidParameter
                Return 0
        End Select

    End Function

    ''' <summary>
    ''' Creates a new bitmap
    ''' </summary>
    ''' <param name="Width">Width of the image.</param>
    ''' <param name="Height">Height of the image.</param>
    ''' <param name="PixelFormat">Pixel format of the image.</param>
    ''' <param name="BackColor">Background color.</param>
    ''' <returns>GdPicture image identifier.</returns>
    Public Function CreateNewGdPictureImage(ByVal Width As Integer, ByVal Height As Integer, ByVal PixelFormat As PixelFormat, ByVal BackColor As Color) As Integer

        resetStatus()
        Dim Bitmap As IntPtr
        Dim retImg As Integer = 0
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return retImg
        End If

        ' A stride of 0 and a null bits pointer are passed in place of caller data for a blank
        ' canvas.
        m_Stat = Globals.GdPictureBitmapManager.CreateBitmapFromScan0(Width, Height, 0, PixelFormat, Nothing, retImg, False)
        If m_Stat = GdPictureStatus.OK Then
            ' Indexed formats (1, 4 and 8 bpp) skip the clear, so BackColor has no effect on them.
            If Not Globals.GdPictureBitmapManager.IsPixelFormatIndexed(PixelFormat) Then
                ' The variable named Bitmap receives the graphics context handle here. It is
                ' released right after the clear.
                If Globals.GdPictureBitmapManager.GetImageGraphicsContext(retImg, Bitmap, PixelFormat.Undefined, False) = GdPictureStatus.OK Then
                    Globals.GdPictureBitmapManager.GraphicsClear(Bitmap, BackColor.ToArgb)
                    Globals.GdPictureBitmapManager.DeleteGraphics(Bitmap)
                End If
            End If
        Else
            retImg = 0
        End If
        Return retImg

    End Function

    ''' <summary>
    ''' Creates a new bitmap
    ''' </summary>
    ''' <param name="Width">Width of the image.</param>
    ''' <param name="Height">Height of the image.</param>
    ''' <param name="PixelFormat">Pixel format of the image.</param>
    ''' <param name="BackColor">Background color.</param>
    ''' <returns>GdPicture image identifier.</returns>
    Public Function CreateNewGdPictureImage(ByVal Width As Integer, ByVal Height As Integer, ByVal PixelFormat As PixelFormat, ByVal BackColor As Integer) As Integer

        Return CreateNewGdPictureImage(Width, Height, PixelFormat, Color.FromArgb(BackColor))

    End Function

#End Region

#Region "Aided Data Recognization"

    ''' <summary>
    ''' Creates a new template for Aided Data Reading
    ''' </summary>
    ''' <param name="FilePath">Path of the file to use as template. </param>
    ''' <returns>Template ID.</returns>
    Public Function ADRCreateTemplateFromFile(ByVal FilePath As String) As Integer

        resetStatus()

        If FilePath = "" Then
            FilePath = SelectOneFileOpenDialog(Nothing, "")
        End If
        m_LastPath = FilePath

        Dim ImageID As Integer, RetTemplate As Integer
        ' Template loads always pass True for the multipage TIFF and GIF read-only flags. The
        ' instance settings m_OpenTiffMPAsReadOnly and m_OpenGifMPAsReadOnly are not used here.
        m_Stat = Globals.GdPictureBitmapManager.LoadFromFile(ImageID, FilePath, False, False, True, True, False, DocumentFormat.DocumentFormatUNKNOWN, False, False)
        If m_Stat = GdPictureStatus.OK Then
            RetTemplate = ADRCreateTemplateFromGdPictureImage(ImageID)
            ' This method owns the loaded image and disposes it once the template call returns,
            ' whether or not the template was created.
            Globals.GdPictureBitmapManager.DisposeImage(ImageID)
        Else
            RetTemplate = 0
        End If

        Return RetTemplate

    End Function

    ''' <summary>
    ''' Creates a new empty Aided Data Reading template.
    ''' </summary>
    ''' <returns>Template ID.</returns>
    Public Function ADRCreateTemplateEmpty() As Integer

        resetStatus()
        Return m_ADR.NewTemplate()

    End Function

    ''' <summary>
    ''' Creates a new template for Aided Data Reading using Image Color Management. This function is thread-safe if another GdPictureImaging instance is used per thread.
    ''' </summary>
    ''' <param name="FilePath">Path of the file to use as template.</param>
    ''' <returns>Template ID.</returns>
    Public Function ADRCreateTemplateFromFileICM(ByVal FilePath As String) As Integer

        resetStatus()
        If FilePath = "" Then
            FilePath = SelectOneFileOpenDialog(Nothing, "")
        End If
        m_LastPath = FilePath

        Dim ImageID As Integer, RetTemplate As Integer
        ' Same load as the non-ICM variant, except that colour management is on. Multipage TIFF
        ' and GIF are forced read-only.
        m_Stat = Globals.GdPictureBitmapManager.LoadFromFile(ImageID, FilePath, True, False, True, True, False, DocumentFormat.DocumentFormatUNKNOWN, False, False)

        If m_Stat = GdPictureStatus.OK Then
            RetTemplate = ADRCreateTemplateFromGdPictureImage(ImageID)
            Globals.GdPictureBitmapManager.DisposeImage(ImageID)
        Else
            RetTemplate = 0
        End If
        Return RetTemplate
    End Function

    ''' <summary>
    ''' Creates a new template for Aided Data Reading.
    ''' </summary>
    ''' <param name="ImageID">GdPicture image identifier to use as template.</param>
    ''' <returns>Template ID.</returns>
    Public Function ADRCreateTemplateFromGdPictureImage(ByVal ImageID As Integer) As Integer

        resetStatus()
        ' The template is created before the image is added. If adding fails, the template is
        ' deleted and 0 is returned, so no empty template is left behind.
        Dim retID As Integer = m_ADR.NewTemplate()
        m_Stat = m_ADR.AddImageToTemplate(retID, ImageID)
        If m_Stat <> GdPictureStatus.OK Then
            m_ADR.DeleteTemplate(retID)
            retID = 0
        End If
        Return retID

    End Function

    ''' <summary>
    ''' Adds a new variation of image to a template for Aided Data Reading. Use this feature to increase the character recognition rate by providing better match of the image data.
    ''' </summary>
    ''' <param name="TemplateID">Template ID.</param>
    ''' <param name="ImageID">GdPicture image identifier to use as template data variation.</param>
    ''' <returns>GdPictureStatus enumeration.</returns>
    Public Function ADRAddGdPictureImageToTemplate(ByVal TemplateID As Integer, ByVal ImageID As Integer) As GdPictureStatus

        resetStatus()
        Return m_ADR.AddImageToTemplate(TemplateID, ImageID)

    End Function

    ''' <summary>
    ''' Deletes the given template ID.
    ''' </summary>
    ''' <param name="TemplateID">Template ID.</param>
    ''' <returns>Boolean.</returns>
    Public Function ADRDeleteTemplate(ByVal TemplateID As Integer) As Boolean

        resetStatus()
        Return m_ADR.DeleteTemplate(TemplateID)

    End Function

    ''' <summary>
    ''' Sets a string to attach to a Template for the Aided Data Reading.
    ''' </summary>
    ''' <param name="TemplateID">Template ID.</param>
    ''' <param name="TemplateTag">A string.</param>
    ''' <returns>Boolean.</returns>
    Public Function ADRSetTemplateTag(ByVal TemplateID As Integer, ByVal TemplateTag As String) As Boolean

        resetStatus()
        Return m_ADR.SetTemplateTag(TemplateID, TemplateTag)

    End Function

    ''' <summary>
    ''' Loads an Aided Data Reading configuration.
    ''' </summary>
    ''' <param name="FileConfig">Configuration file path to load.</param>
    ''' <returns>Boolean.</returns>
    Public Function ADRLoadTemplateConfig(ByVal FileConfig As String) As Boolean

        resetStatus()
        Return m_ADR.LoadTemplateConfig(FileConfig)

    End Function

    ''' <summary>
    ''' Starts a new Aided Data Reading configuration.
    ''' </summary>
    Public Sub ADRStartNewTemplateConfig()

        ' This does not call resetStatus, so m_Stat keeps the result of the previous call.
        m_ADR.NewConfig()

    End Sub

    ''' <summary>
    ''' Saves the Aided Data Reading configuration.
    ''' </summary>
    ''' <param name="FileConfig">Configuration file path to save.</param>
    ''' <returns>Boolean.</returns>
    Public Function ADRSaveTemplateConfig(ByVal FileConfig As String) As Boolean

        resetStatus()
        Return m_ADR.SaveTemplateConfig(FileConfig)

    End Function

    ''' <summary>
    ''' Gets the tag attached to a template for the Aided Data Reading.
    ''' </summary>
    ''' <param name="TemplateID">Template ID.</param>
    ''' <returns>Tag.</returns>
    Public Function ADRGetTemplateTag(ByVal TemplateID As Integer) As String

        resetStatus()
        Return m_ADR.GetTemplateTag(TemplateID)

    End Function

    ''' <summary>
    ''' Gets the number of images defined in a template for the Aided Data Reading.
    ''' </summary>
    ''' <param name="TemplateID">Template ID.</param>
    ''' <returns>Number of images.</returns>
    Public Function ADRGetTemplateImageCount(ByVal TemplateID As Integer) As Integer

        resetStatus()
        Return m_ADR.GetTemplateImageCount(TemplateID)

    End Function

    ''' <summary>
    ''' Gets the number of template for the Aided Data Reading. 
    ''' </summary>
    ''' <returns>Number of templates.</returns>
    Public Function ADRGetTemplateCount() As Integer

        resetStatus()
        Return m_ADR.GetTemplateCount()

    End Function

    ''' <summary>
    ''' Gets the template ID by using the position of the template in GdPicture internal template array. 
    ''' <code>Example:
    ''' Set ID = gdPic.ADRGetTemplateID(1)
    ''' </code>
    ''' </summary>
    ''' <param name="TemplateNo">Position of the template in GdPicture internal template array.</param>
    ''' <returns>Template ID.</returns>
    Public Function ADRGetTemplateID(ByVal TemplateNo As Integer) As Integer

        resetStatus()
        Return m_ADR.GetTemplateID(TemplateNo)

    End Function

    ''' <summary>
    ''' Gets the id of the closest template for the Aided Data Reading.
    ''' </summary>
    ''' <param name="ImageID">GdPicture image identifier to check.</param>
    ''' <returns>Template ID.</returns>
    Public Function ADRGetCloserTemplateForGdPictureImage(ByVal ImageID As Integer) As Integer

        resetStatus()
        Return m_ADR.FindCloserTemplate(ImageID)

    End Function

    ''' <summary>
    ''' Gets the id of the closest template for the Aided Data Reading by reading image from file path.
    ''' </summary>
    ''' <param name="FilePath">Path of the file to use.</param>
    ''' <returns>Template ID.</returns>
    Public Function ADRGetCloserTemplateForFile(ByVal FilePath As String) As Integer

        resetStatus()
        If FilePath = "" Then
            FilePath = SelectOneFileOpenDialog(Nothing, "")
        End If
        m_LastPath = FilePath

        Dim ImageID As Integer
        m_Stat = Globals.GdPictureBitmapManager.LoadFromFile(ImageID, FilePath, False, False, True, True, False, DocumentFormat.DocumentFormatUNKNOWN, False, False)
        Dim RetTemp As Integer = ADRGetCloserTemplateForGdPictureImage(ImageID)
        ' An ImageID of 0 means nothing was loaded, so there is nothing to dispose.
        If ImageID <> 0 Then
            Globals.GdPictureBitmapManager.DisposeImage(ImageID)
        End If
        Return RetTemp

    End Function

    ''' <summary>
    ''' Gets the id of the closest template for the Aided Data Reading by reading image from file path using Image Color Management. This function is thread-safe if another GdPictureImaging instance is used per thread.
    ''' </summary>
    ''' <param name="FilePath">Path of the file to use.</param>
    ''' <returns>Template ID.</returns>
    Public Function ADRGetCloserTemplateForFileICM(ByVal FilePath As String) As Integer

        resetStatus()
        If FilePath = "" Then
            FilePath = SelectOneFileOpenDialog(Nothing, "")
        End If
        m_LastPath = FilePath

        Dim ImageID As Integer
        m_Stat = Globals.GdPictureBitmapManager.LoadFromFile(ImageID, FilePath, True, False, True, True, False, DocumentFormat.DocumentFormatUNKNOWN, False, False)
        Dim RetTemp As Integer = ADRGetCloserTemplateForGdPictureImage(ImageID)
        If ImageID <> 0 Then
            Globals.GdPictureBitmapManager.DisposeImage(ImageID)
        End If
        Return RetTemp

    End Function

    ''' <summary>
    ''' Gets the Confidence of the closest template for the last GdPictureImaging.ADRGetCloserTemplateXXX call for a specific template.
    ''' </summary>
    ''' <param name="TemplateID">A template ID.</param>
    ''' <returns>Confidence rate.</returns>
    Public Function ADRGetLastConfidenceFromTemplate(ByVal TemplateID As Integer) As Double
        resetStatus()
        ' The confidence refers to the most recent closest-template search made through this
        ' instance's m_ADR.
        Return m_ADR.GetlastTemplateConfidence(TemplateID)
    End Function

    ''' <summary>
    ''' Gets the Confidence of the closest template for the last GdPictureImaging.ADRGetCloserTemplateXXX call.
    ''' </summary>
    ''' <returns>Confidence rate.</returns>
    Public Function ADRGetLastConfidence() As Double
        resetStatus()
        Return m_ADR.GetLastConfidence()
    End Function

    ''' <summary>
    ''' Gets the number of pages contained in a Tiff bitmap.
    ''' </summary>
    ''' <param name="ImageID">GdPicture image identifier.</param>
    ''' <returns>Number of pages contained in a bitmap.</returns>
    Public Function TiffGetPageCount(ByVal ImageID As Integer) As Integer

        resetStatus()
        ' PageCount starts at 0, so a call that leaves it unset returns 0. Callers should check
        ' the status.
        Dim PageCount As Integer = 0
        m_Stat = Globals.GdPictureBitmapManager.TiffGetPageCount(ImageID, PageCount)
        Return PageCount

    End Function

#End Region

End Class
