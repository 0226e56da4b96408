Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Security
Imports System.Runtime.InteropServices.ComTypes
Imports TorsaLio.GdImgPlugImports
Imports TorsaLio.WinApiInvokes
Imports System.Drawing


Partial Public NotInheritable Class GdPictureImaging

    '''	<summary>
    ''' Saves an image as X Pixmap (XPM) file.
    ''' </summary>
    ''' <param name="ImageID">The image identifier.</param>
    ''' <param name="FilePath">The full path of the new file, enter "" to open a Save File Dialog.</param>
    Public Function SaveAsXPM(ImageID As Integer, FilePath As String) As GdPictureStatus
        resetStatus()

        If Not (CheckLicenseImageProc(False)) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If

        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then

            ' An empty path opens a Save dialog filtered to the format's extension, and the chosen
            ' path replaces FilePath.
            If (FilePath = "") Then
                FilePath = SaveOneFileOpenDialog(Nothing, "XPM|*.xpm")
            End If

            m_LastPath = FilePath

            m_Stat = GdPictureBitmapManager.SaveAsXPMGdImgPlug(ImageID, FilePath)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If

        Return m_Stat
    End Function

    Public Function SaveAsICO(ImageID As Integer, FilePath As String, TransparentColor As System.Drawing.Color) As GdPictureStatus
        resetStatus()

        ' The public overloads default to 32x32. The two without a colour pass HasTransparentColor
        ' False, so Color.Empty is never applied.
        Return SaveAsICO(ImageID, FilePath, True, TransparentColor, IconSize.IconSize32x32)
    End Function

    Public Function SaveAsICO(ImageID As Integer, FilePath As String) As GdPictureStatus
        resetStatus()

        Return SaveAsICO(ImageID, FilePath, False, Color.Empty, IconSize.IconSize32x32)
    End Function

    Public Function SaveAsICO(ImageID As Integer, FilePath As String, IconSize As IconSize) As GdPictureStatus
        resetStatus()

        Return SaveAsICO(ImageID, FilePath, False, Color.Empty, IconSize)
    End Function

    Public Function SaveAsICO(ImageID As Integer, FilePath As String, TransparentColor As System.Drawing.Color, IconSize As IconSize) As GdPictureStatus
        resetStatus()

        Return SaveAsICO(ImageID, FilePath, True, TransparentColor, IconSize)
    End Function

    Private Function SaveAsICO(ImageID As Integer, FilePath As String, HasTransparentColor As Boolean, TransparentColor As System.Drawing.Color, IconSize As IconSize) As GdPictureStatus
        ' Use the GdPictureBitmapManager class for Save as ICO file.
        ' If HasTransparentColor is set to False, TransparentColor value is ignored.

        Dim ImgID As Int32
        Dim DesiredWidth As Int32, DesiredHeight As Int32

        ' Only 16x16 and 32x32 set a size. Any other IconSize leaves both values at 0.
        Select Case IconSize
            Case TorsaLio.IconSize.IconSize16x16
                DesiredWidth = 16
                DesiredHeight = 16
            Case TorsaLio.IconSize.IconSize32x32
                DesiredWidth = 32
                DesiredHeight = 32
        End Select

        If Not (CheckLicenseImageProc(False)) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If

        If (FilePath = "") Then
            FilePath = SaveOneFileOpenDialog(Nothing, "ICO|*.ico")
        End If

        m_LastPath = FilePath

        If EnableGdImgPlug(True) Then
            Dim TransparentColorPercent As Integer

            ' the image has to have the size defined by size parameter
            If (GetWidth(ImageID) = DesiredWidth) And (GetHeight(ImageID) = DesiredHeight) Then
                TransparentColorPercent = 100
                ' The icon is always written from a new image: a 32bppPARGB clone at the exact
                ' size, or a resampled copy. SetTransparencyColor therefore never changes the
                ' caller's image, and ImgID is disposed after saving.
                ImgID = CreateClonedGdPictureImage32BppPARGB(ImageID)
            Else
                ' Bicubic resampling blends neighbouring colours, so fewer pixels keep the exact
                ' key colour. For this reason the resampled path passes 80 instead of 100 to
                ' SetTransparencyColor.
                TransparentColorPercent = 80
                ' we create a new image with defined size
                m_Stat = GdPictureBitmapManager.CreateBitmapFromScan0(DesiredWidth, DesiredHeight, 0, Imaging.PixelFormat.Format32bppPArgb, 0, ImgID, False)

                ' draw the image on this new image
                If (m_Stat = GdPictureStatus.OK) Then
                    ' The whole source is stretched into the full icon rectangle, so aspect ratio
                    ' is not kept. For example, a 64x48 source becomes 32x32 with vertical
                    ' stretching.
                    m_Stat = GdPictureBitmapManager.DrawImageRect(ImgID, ImageID, 0, 0, DesiredWidth, DesiredHeight, 0, 0, GetWidth(ImageID), GetHeight(ImageID), Drawing2D.InterpolationMode.HighQualityBicubic)
                End If
            End If

            If (m_Stat = GdPictureStatus.OK) Then
                If HasTransparentColor Then
                    SetTransparencyColor(ImgID, TransparentColor, TransparentColorPercent)
                End If

                m_Stat = GdPictureBitmapManager.SaveAsICOGdImgPlug(ImgID, FilePath)

                GdPictureBitmapManager.DisposeImage(ImgID)
            End If
        Else
            m_Stat = GdPictureStatus.GdimgplugDllRequired
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Saves an image as GIF file.
    ''' </summary>
    ''' <param name="ImageID">The image identifier.</param>
    ''' <param name="FilePath">The full path of the new file, enter "" to open a Save File Dialog.</param>
    ''' <remarks>Information about a file encoded in this format.  Notes:
    ''' 1. Pixel data is highly compressed.
    ''' 2. Up to 8 bits per pixel.
    ''' 3. Multiframe image.
    ''' 4. Not suitable for line art.</remarks>
    Public Function SaveAsGIF(ImageID As Integer, FilePath As String) As GdPictureStatus
        ' Use the GdPictureBitmapManager class for Save as GIF file.

        resetStatus()

        If Not (CheckLicenseImageProc(False)) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If

        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then

            If (FilePath = "") Then
                FilePath = SaveOneFileOpenDialog(Nothing, "GIF|*.gif")
            End If

            m_LastPath = FilePath

            m_Stat = GdPictureBitmapManager.SaveAsGIF(ImageID, FilePath)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' Saves an image as PNG file.
    ''' </summary>
    ''' <param name="ImageID">The image identifier.</param>
    ''' <param name="FilePath">The full path of the new file, enter "" to open a Save File Dialog.</param>
    ''' <remarks>PNG - Portable Network Graphics.  Information about a file encoded in this format.  Notes:
    ''' 1. Lossless pixel data compression (including alpha channel).
    ''' 2. 1, 2, 4, 8, or 16 bits per sample.
    ''' 3. 1 to 4 samples per pixel.
    ''' 4. Single frame image.
    ''' 5. Created to replace GIF.</remarks>
    Public Function SaveAsPNG(ImageID As Integer, FilePath As String) As GdPictureStatus
        resetStatus()

        If Not (CheckLicenseImageProc(False)) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If

        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then

            If (FilePath = "") Then
                FilePath = SaveOneFileOpenDialog(Nothing, "PNG|*.png")
            End If

            m_LastPath = FilePath

            ' libgdiplus writes no tags: there an image that carries tags goes through the plug-in.
            Dim Dib As IntPtr
            If TorreZo.Gdiplus.GdiplusScan0Shadow.IsLibgdiplus AndAlso GdPictureBitmapManager.PropertyCount(ImageID) > 0 AndAlso GdPictureBitmapManager.GdPictureImageToGdImgPlugDib(Dib, ImageID) = GdPictureStatus.OK Then
                m_Stat = If(GDIMGPLUG_Save(GDIMGPLUG_FORMAT.FIF_PNG, Dib, FilePath, 0), GdPictureStatus.OK, GdPictureStatus.GenericError)
                GDIMGPLUG_Unload(Dib)
            Else
                m_Stat = Gdiplus.GdiplusGlobals.SaveAsPNG(ImageID, FilePath)
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' Saves an image as JBIG2 file. An image which is not 1 bpp is converted to 1 bpp first.
    ''' </summary>
    ''' <param name="ImageID">The image identifier.</param>
    ''' <param name="FilePath">The full path of the new file.</param>
    Public Function SaveAsJBIG2(ImageID As Integer, FilePath As String) As GdPictureStatus
        resetStatus()
        Dim JBIGImageID As Integer

        ' An image that is not 1 bpp is converted on a clone, so the caller's image keeps its bit
        ' depth.
        If GetBitDepth(ImageID) <> 1 Then
            JBIGImageID = CreateClonedGdPictureImage(ImageID)

            ' A zero identifier means the clone failed. In that case nothing is saved and m_Stat
            ' is not changed here.
            If JBIGImageID Then
                ' Reduce to 1 bit  
                ConvertTo1BppAT(JBIGImageID)

                ' The result of the 1 bpp conversion is read from m_Stat, which ConvertTo1BppAT
                ' sets.
                If m_Stat = GdPictureStatus.OK Then
                    If (FilePath = "") Then
                        FilePath = SaveOneFileOpenDialog(Nothing, "JBIG2|*.jb2")
                    End If

                    m_LastPath = FilePath

                    ' Save as JBIG2
                    m_Stat = GdPictureBitmapManager.SaveAsJBIG2(JBIGImageID, FilePath)
                End If

                ' Release image data
                ReleaseGdPictureImage(JBIGImageID)
            End If
        Else
            ' Save as JBIG2
            m_Stat = GdPictureBitmapManager.SaveAsJBIG2(ImageID, FilePath)
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' Saves an image as JPEG file.
    ''' </summary>
    ''' <param name="ImageID">The image identifier.</param>
    ''' <param name="FilePath">The full path of the new file, enter "" to open a Save File Dialog.</param>
    ''' <remarks>JPEG - Joint Photographic Experts Group.  Information about a file encoded in this format.  Notes:
    ''' 1. Lossy pixel data compression.
    ''' 2. 8 bits per sample.
    ''' 3. 3 or 4 samples per pixel.
    ''' 4. Typically single frame image.  Multi-frame variant for video sequences: M-JPEG
    ''' 5. Primarily used for gray-scale and color photographic images.
    ''' 6. May also be used for paintings and line art, however this is usually not recommended.</remarks>
    Public Function SaveAsJPEG(ImageID As Integer, FilePath As String) As GdPictureStatus
        ' The default JPEG quality is 90.
        Return SaveAsJPEG(ImageID, FilePath, 90)
    End Function


    ''' <summary>
    ''' Saves an image as JPEG file.
    ''' </summary>
    ''' <param name="ImageID">The image identifier.</param>
    ''' <param name="FilePath">The full path of the new file, enter "" to open a Save File Dialog.</param>
    ''' <param name="Quality">The JPEG quality of the new file.</param>
    ''' <remarks>JPEG - Joint Photographic Experts Group.  Information about a file encoded in this format.  Notes:
    ''' 1. Lossy pixel data compression.
    ''' 2. 8 bits per sample.
    ''' 3. 3 or 4 samples per pixel.
    ''' 4. Typically single frame image.  Multi-frame variant for video sequences: M-JPEG
    ''' 5. Primarily used for gray-scale and color photographic images.
    ''' 6. May also be used for paintings and line art, however this is usually not recommended.</remarks>
    Public Function SaveAsJPEG(ImageID As Integer, FilePath As String, Quality As Integer) As GdPictureStatus
        ' This overload always writes baseline (non-progressive) JPEG.
        Return SaveAsJPEG(ImageID, FilePath, Quality, False)
    End Function

    ''' <summary>
    ''' Saves an image as JPEG file.
    ''' </summary>
    ''' <param name="ImageID">The image identifier.</param>
    ''' <param name="FilePath">The full path of the new file, enter "" to open a Save File Dialog.</param>
    ''' <param name="Quality">The JPEG quality of the new file.</param>
    ''' <param name="Progressive">If <strong>True</strong>, the image will be saved in JPEG progressive format if available.</param>
    ''' <remarks>JPEG - Joint Photographic Experts Group.  Information about a file encoded in this format.  Notes:
    ''' 1. Lossy pixel data compression.
    ''' 2. 8 bits per sample.
    ''' 3. 3 or 4 samples per pixel.
    ''' 4. Typically single frame image.  Multi-frame variant for video sequences: M-JPEG
    ''' 5. Primarily used for gray-scale and color photographic images.
    ''' 6. May also be used for paintings and line art, however this is usually not recommended.</remarks>
    Public Function SaveAsJPEG(ImageID As Integer, FilePath As String, Quality As Integer, Progressive As Boolean) As GdPictureStatus
        resetStatus()

        Dim stripXMP As Boolean = False
        ' Tag indexes start at 1. Only the first XMP tag is checked, because the loop stops at the
        ' first match whether or not it is too long.
        For t As Integer = 1 To TagCount(ImageID)
            If TagGetID(ImageID, t) = Tags.TagXMLPackets Then
                ' JPEG stores XMP in a marker segment whose length is a 16-bit count, so an XMP
                ' packet this long cannot be written into one segment. Any packet of 65503 bytes
                ' or more causes the image to be saved without it.
                If TagGetLength(ImageID, t) >= 65503 Then
                    stripXMP = True
                End If
                Exit For
            End If
        Next

        If stripXMP Then
            ' ImageID now names a clone, so the tag is deleted from the copy and the caller's
            ' image keeps its XMP. The clone is released at the end only when stripXMP is set, so
            ' the caller's image is never released.
            ImageID = CreateClonedGdPictureImageI(ImageID)
            If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
                For t As Integer = 1 To TagCount(ImageID)
                    If TagGetID(ImageID, t) = Tags.TagXMLPackets Then
                        ' Exit For right after the delete, because removing a tag shifts the
                        ' indexes of the tags after it.
                        TagDelete(ImageID, t)
                        Exit For
                    End If
                Next
            End If
        End If

        ' A failed clone leaves an invalid identifier here, which is reported as OutOfMemory
        ' rather than InvalidParameter.
        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            ' Progressive output goes through the plugin encoder, and only this branch checks the
            ' license and opens a Save dialog for an empty path. The baseline branch passes
            ' FilePath to the manager as given.
            If Progressive Then
                If Not (CheckLicenseImageProc(False)) Then
                    m_Stat = GdPictureStatus.InvalidLicense
                    Return m_Stat
                End If

                If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then

                    If (FilePath = "") Then
                        FilePath = SaveOneFileOpenDialog(Nothing, "JPEG|*.jpg")
                    End If

                    m_LastPath = FilePath

                    m_Stat = GdPictureBitmapManager.SaveAsJPEGGdImgPlug(ImageID, FilePath, Quality, True)
                Else
                    m_Stat = GdPictureStatus.InvalidParameter
                End If
            Else
                ' Use the GdPictureBitmapManager class for Save as JPEG file.
                m_Stat = GdPictureBitmapManager.SaveAsJPEG(ImageID, FilePath, Quality, False, False)
            End If
        Else
            m_Stat = GdPictureStatus.OutOfMemory
        End If

        If stripXMP Then
            ReleaseGdPictureImage(ImageID)
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' Saves an image as TGA file.
    ''' </summary>
    ''' <param name="ImageID">The image identifier.</param>
    ''' <param name="FilePath">The full path of the new file, enter "" to open a Save File Dialog.</param>
    Public Function SaveAsTGA(ImageID As Integer, FilePath As String) As GdPictureStatus
        resetStatus()

        If Not (CheckLicenseImageProc(False)) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If

        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then

            If (FilePath = "") Then
                FilePath = SaveOneFileOpenDialog(Nothing, "TGA|*.tga")
            End If

            m_LastPath = FilePath

            m_Stat = GdPictureBitmapManager.SaveAsTGAGdImgPlug(ImageID, FilePath)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' Saves an image as PBM file.
    ''' </summary>
    ''' <param name="ImageID">The image identifier.</param>
    ''' <param name="FilePath">The full path of the new file, enter "" to open a Save File Dialog.</param>
    Public Function SaveAsPBM(ImageID As Integer, FilePath As String) As GdPictureStatus
        resetStatus()

        If Not (CheckLicenseImageProc(False)) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If

        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then

            If (FilePath = "") Then
                FilePath = SaveOneFileOpenDialog(Nothing, "PBM|*.pbm")
            End If

            m_LastPath = FilePath

            m_Stat = GdPictureBitmapManager.SaveAsPBMGdImgPlug(ImageID, FilePath)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' Saves an image as Windows Metafile file.
    ''' </summary>
    ''' <param name="ImageID">The image identifier.</param>
    ''' <param name="FilePath">The full path of the new file, enter "" to open a Save File Dialog.</param>
    Public Function SaveAsWMF(ImageID As Integer, FilePath As String) As GdPictureStatus
        resetStatus()

        If Not (CheckLicenseImageProc(False)) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If

        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then

            If (FilePath = "") Then
                FilePath = SaveOneFileOpenDialog(Nothing, "WMF|*.wmf")
            End If

            m_LastPath = FilePath

            ' Use GDI+ Class Library for Save as WMF file
            Dim GraphicsObject As System.Drawing.Graphics
            Dim m_HDC As IntPtr
            Dim NewWMFImage As System.Drawing.Imaging.Metafile

            ' The image's DC is used only as the reference device while the Metafile is built. It
            ' is released right after the Graphics is created, before any drawing, so no DC stays
            ' held during DrawImage.
            m_HDC = GetDCFromGdPictureImage(ImageID)
            Try
                NewWMFImage = New System.Drawing.Imaging.Metafile(FilePath, m_HDC)
            Catch ex As Exception
                ' A metafile that cannot be made gives the DC back and ends with a status.
                ReleaseGdPictureImageDC(m_HDC)
                m_Stat = ToGdPictureStatus(ex)
                Return m_Stat
            End Try
            GraphicsObject = Graphics.FromImage(NewWMFImage)
            ReleaseGdPictureImageDC(m_HDC)

            ' With smoothing off and nearest-neighbour interpolation at the image's own width and
            ' height, pixels are recorded 1:1 and not blended.
            GraphicsObject.SmoothingMode = Drawing2D.SmoothingMode.None
            GraphicsObject.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
            ' Draw the image to the metafile graphics object.
            Try
                GraphicsObject.DrawImage(GdPictureBitmapManager.GetGdiplusBitmap(ImageID), 0, 0, GetWidth(ImageID), GetHeight(ImageID))
            Catch
                ' Every drawing exception, whatever its cause, is reported as OutOfMemory.
                m_Stat = GdPictureStatus.OutOfMemory
            End Try

            ' GDI+ finishes recording a metafile only when its Graphics is disposed. The Graphics
            ' must therefore be disposed before the Metafile, or the file on disk may be
            ' incomplete.
            GraphicsObject.Dispose()
            NewWMFImage.Dispose()
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' Saves an image as EXR file.
    ''' </summary>
    ''' <param name="ImageID">The image identifier.</param>
    ''' <param name="FilePath">The full path of the new file, enter "" to open a Save File Dialog.</param>
    ''' <param name="Compression">The compression of the new EXR file.</param>
    Public Function SaveAsEXR(ImageID As Integer, FilePath As String, Compression As ExrCompression) As GdPictureStatus
        resetStatus()

        If Not (CheckLicenseImageProc(False)) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If

        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then

            If (FilePath = "") Then
                FilePath = SaveOneFileOpenDialog(Nothing, "EXR|*.exr")
            End If

            m_LastPath = FilePath

            m_Stat = GdPictureBitmapManager.SaveAsEXRGdImgPlug(ImageID, FilePath, Compression)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If

        Return m_Stat
    End Function

    ''' <summary>
    '''  Compresses and saves an image as JPEG2000 Codestream file (raw codestream, J2K or J2C) file.
    ''' </summary>
    ''' <param name="ImageID">The image identifier.</param>
    ''' <param name="FilePath">The full path of the new file, enter "" to open a Save File Dialog.</param>
    Public Function SaveAsJ2K(ImageID As Integer, FilePath As String) As GdPictureStatus
        resetStatus()
        ' The default rate is 16.
        Return SaveAsJ2K(ImageID, FilePath, 16)
    End Function

    ''' <summary>
    '''  Compresses and saves an image as JPEG2000 Codestream file (raw codestream, J2K or J2C) file.
    ''' </summary>
    ''' <param name="ImageID">The image identifier.</param>
    ''' <param name="FilePath">The full path of the new file, enter "" to open a Save File Dialog.</param>
    ''' <param name="Rate">The compression ratio that must be applied to the image.</param>
    Public Function SaveAsJ2K(ImageID As Integer, FilePath As String, Rate As Int32) As GdPictureStatus
        resetStatus()

        If Not (CheckLicenseImageProc(False)) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If

        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then

            If (FilePath = "") Then
                FilePath = SaveOneFileOpenDialog(Nothing, "J2K|*.j2k")
            End If

            m_LastPath = FilePath

            m_Stat = GdPictureBitmapManager.SaveAsJ2KGdImgPlug(ImageID, FilePath, Rate)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' Compresses and saves an image as JPEG2000 Parts 1 file (JP2) file.
    ''' </summary>
    ''' <param name="ImageID">The image identifier.</param>
    ''' <param name="FilePath">The full path of the new file, enter "" to open a Save File Dialog.</param>
    Public Function SaveAsJP2(ImageID As Integer, FilePath As String) As GdPictureStatus
        resetStatus()
        ' The default rate is 16.
        Return SaveAsJP2(ImageID, FilePath, 16)
    End Function

    ''' <summary>
    ''' Compresses and saves an image as JPEG2000 Parts 1 file (JP2) file.
    ''' </summary>
    ''' <param name="ImageID">The image identifier.</param>
    ''' <param name="FilePath">The full path of the new file, enter "" to open a Save File Dialog.</param>
    ''' <param name="Rate">The compression ratio that must be applied to the image.</param>
    Public Function SaveAsJP2(ImageID As Integer, FilePath As String, Rate As Int32) As GdPictureStatus
        resetStatus()

        If Not (CheckLicenseImageProc(False)) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If

        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then

            If (FilePath = "") Then
                FilePath = SaveOneFileOpenDialog(Nothing, "JP2|*.jp2")
            End If

            m_LastPath = FilePath

            m_Stat = GdPictureBitmapManager.SaveAsJP2GdImgPlug(ImageID, FilePath, Rate)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' Saves an image as a file on a FTP Server.
    ''' </summary>
    ''' <param name="ImageID">The image identifier.</param>
    ''' <param name="ImageFormat">Defines the new image format.</param>
    ''' <param name="EncoderParameter">Defines the encoder parameter of the new image format if available.</param>
    ''' <param name="Host">The address of the FTP Server.</param>
    ''' <param name="Path">The path on the specified FTP Server.</param>
    ''' <param name="Login">The username of the FTP Server.</param>
    ''' <param name="Password">The password of the FTP Server.</param>
    ''' <param name="FTPPort">The FTP port.</param>
    Public Function SaveToFTP(ImageID As Integer, ImageFormat As DocumentFormat, EncoderParameter As Integer, Host As String, Path As String, Login As String, Password As String, FTPPort As Integer) As GdPictureStatus

        resetStatus()

        Dim wt As New cWebTransfer()
        ' Backslashes become slashes and up to two leading slashes are removed. For example,
        ' "\\img\a.png" becomes "img/a.png". A single slash is added back below so the path joins
        ' after the port.
        Path = Trim(Replace(Path, "\", "/"))
        If (Mid(Path, 1, 1) = "/") Then
            Path = Mid(Path, 2)
        End If
        If (Mid(Path, 1, 1) = "/") Then
            Path = Mid(Path, 2)
        End If

        Randomize()
        Dim TmpFileName As String = GetNewTmpFile(True)

        ' EncoderParameter is the JPEG quality for JPEG and is passed as the TiffCompression value
        ' for TIFF. BMP, PNG, PDF and GIF ignore it. Any other format falls back to JPEG at
        ' quality 90.
        Select Case ImageFormat
            Case DocumentFormat.DocumentFormatBMP
                m_Stat = SaveAsBMP(ImageID, TmpFileName)
            Case DocumentFormat.DocumentFormatJPEG
                m_Stat = SaveAsJPEG(ImageID, TmpFileName, EncoderParameter)
            Case DocumentFormat.DocumentFormatTIFF
                m_Stat = SaveAsTIFF(ImageID, TmpFileName, EncoderParameter)
            Case DocumentFormat.DocumentFormatPNG
                m_Stat = SaveAsPNG(ImageID, TmpFileName)
            Case DocumentFormat.DocumentFormatPDF
                m_Stat = SaveAsPDF(ImageID, TmpFileName, False, "", "", "", "", "")
            Case DocumentFormat.DocumentFormatGIF
                m_Stat = SaveAsGIF(ImageID, TmpFileName)
            Case Else
                m_Stat = SaveAsJPEG(ImageID, TmpFileName, 90)
        End Select

        If m_Stat = GdPictureStatus.OK Then


            Path = Trim(Replace(Path, "\", "/"))

            Host = Trim(Replace(Host, "\", "/"))
            ' A trailing slash is removed from the host so the upload target has the form
            ' Host:Port/Path with exactly one separator. For example, port 21 and path "img/a.png"
            ' give Host:21/img/a.png.
            If (Host.EndsWith("/")) Then
                Host = Host.Substring(0, Host.Length - 1)
            End If

            If (Path.StartsWith("/") = False) Then
                Path = "/" & Path
            End If

            m_Stat = wt.FtpUpload(TmpFileName, Host.Trim & ":" & FTPPort.ToString.Trim & Path.Trim, Login, Password)
            ' The upload leaves its request stream open; closing it ends the data connection, so
            ' the server stores the whole file.
            wt.Close()
        Else
            ' Any failure while writing the temporary file is reported as
            ' InternetFtpWriteFileError, and the more specific status from the save call is
            ' replaced.
            m_Stat = GdPictureStatus.InternetFtpWriteFileError
        End If

        ' The temporary file is deleted whether or not the upload succeeded. A failed delete is
        ' ignored so it cannot change the returned status.
        Try
            File.Delete(TmpFileName)
        Catch
        End Try

        Return m_Stat

    End Function
    ''' <summary>
    ''' Saves an image as a file uploaded over HTTP.
    ''' </summary>
    ''' <param name="ImageID">The image identifier.</param>
    ''' <param name="ImageFormat">Defines the new image format.</param>
    ''' <param name="EncoderParameter">Defines the encoder parameter of the new image format if available.</param>
    ''' <param name="Address">The end point to which the HTTP request is made.</param>
    Public Function SaveToHTTP(ImageID As Integer, ImageFormat As DocumentFormat, EncoderParameter As Integer, Address As String) As GdPictureStatus
        resetStatus()
        Return SaveToHTTP(ImageID, ImageFormat, EncoderParameter, Address, "", "")
    End Function

    ''' <summary>
    ''' Saves an image as a file uploaded over HTTP.
    ''' </summary>
    ''' <param name="ImageID">The image identifier.</param>
    ''' <param name="ImageFormat">Defines the new image format.</param>
    ''' <param name="EncoderParameter">Defines the encoder parameter of the new image format if available.</param>
    ''' <param name="Address">The end point to which the HTTP request is made.</param>
    ''' <param name="Login">The username when making the request.</param>
    ''' <param name="Password">The password when making the request.</param>
    Public Function SaveToHTTP(ImageID As Integer, ImageFormat As DocumentFormat, EncoderParameter As Integer, Address As String, Login As String, Password As String) As GdPictureStatus

        resetStatus()

        Randomize()
        Dim TmpFileName As String = GetNewTmpFile(True)

        Select Case ImageFormat
            Case DocumentFormat.DocumentFormatBMP
                m_Stat = SaveAsBMP(ImageID, TmpFileName)
            Case DocumentFormat.DocumentFormatJPEG
                m_Stat = SaveAsJPEG(ImageID, TmpFileName, EncoderParameter)
            Case DocumentFormat.DocumentFormatTIFF
                m_Stat = SaveAsTIFF(ImageID, TmpFileName, EncoderParameter)
            Case DocumentFormat.DocumentFormatPNG
                m_Stat = SaveAsPNG(ImageID, TmpFileName)
            Case DocumentFormat.DocumentFormatPDF
                m_Stat = SaveAsPDF(ImageID, TmpFileName, False, "", "", "", "", "")
            Case DocumentFormat.DocumentFormatGIF
                m_Stat = SaveAsGIF(ImageID, TmpFileName)
            Case Else
                m_Stat = SaveAsJPEG(ImageID, TmpFileName, 90)
        End Select

        If m_Stat = GdPictureStatus.OK Then
            ' Credentials are sent only when Login is non-empty. Len of Nothing is 0, so a Nothing
            ' login also uploads without credentials.
            If (Len(Login) > 0) Then
                ' UploadFile reports failure by throwing rather than through a status, so m_Stat
                ' stays OK if this call returns.
                My.Computer.Network.UploadFile(TmpFileName, Address, Login, Password)
            Else
                My.Computer.Network.UploadFile(TmpFileName, Address)
            End If
            Try
                File.Delete(TmpFileName)
            Catch
            End Try
        End If

        Return m_Stat

    End Function

    ''' <summary>
    ''' Saves an image as TIFF file with the desired compression.
    ''' </summary>
    ''' <param name="ImageID">The image identifier.</param>
    ''' <param name="FilePath">The full path of the new file.</param>
    ''' <param name="Compression">The compression of the new TIFF file.</param>
    Public Function SaveAsTIFF(ImageID As Integer, FilePath As String, Compression As TiffCompression) As GdPictureStatus
        resetStatus()

        ' The defaults are JPEG quality 90 and CMYK mode off.
        Return SaveAsTIFF(ImageID, FilePath, Compression, 90)
    End Function

    ''' <summary>
    ''' Saves an image as TIFF file with the desired compression.
    ''' </summary>
    ''' <param name="ImageID">The image identifier.</param>
    ''' <param name="FilePath">The full path of the new file.</param>
    ''' <param name="Compression">The compression of the new TIFF file.</param>
    ''' <param name="JpegQuality">Defines the JPEG quality of the new TIFF file.</param>
    Public Function SaveAsTIFF(ImageID As Integer, FilePath As String, Compression As TiffCompression, JpegQuality As Integer) As GdPictureStatus
        resetStatus()

        Return SaveAsTIFF(ImageID, FilePath, False, Compression, JpegQuality)
    End Function

    ''' <summary>
    ''' Saves an image as TIFF file with the desired compression.
    ''' </summary>
    ''' <param name="ImageID">The image identifier.</param>
    ''' <param name="FilePath">The full path of the new file.</param>
    ''' <param name="CMYKMode">Set this parameter to <strong>True</strong> if you want to save the image as TIFF CMYK file.</param>
    ''' <param name="Compression">The compression of the new TIFF file.</param>
    Public Function SaveAsTIFF(ImageID As Integer, FilePath As String, CMYKMode As Boolean, Compression As TiffCompression) As GdPictureStatus
        resetStatus()


        ' The default JPEG quality is 90.
        Return SaveAsTIFF(ImageID, FilePath, CMYKMode, Compression, 90)
    End Function

    ''' <summary>
    ''' Saves an image as TIFF file with the desired compression.
    ''' </summary>
    ''' <param name="ImageID">The image identifier.</param>
    ''' <param name="FilePath">The full path of the new file, enter "" to open a Save File Dialog.</param>
    ''' <param name="Compression">The compression of the new TIFF file.</param>
    ''' <param name="JpegQuality">Defines the JPEG quality of the new TIFF file.</param>
    ''' <param name="CMYKMode">Set this parameter to <strong>True</strong> if you want to save the image as TIFF CMYK file.</param>
    Public Function SaveAsTIFF(ImageID As Integer, FilePath As String, CMYKMode As Boolean, Compression As TiffCompression, JpegQuality As Int32) As GdPictureStatus
        ' Use the GdPictureBitmapManager class for Save as TIFF file.

        resetStatus()

        If Not (CheckLicenseImageProc(False)) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If

        If (FilePath = "") Then
            FilePath = SaveOneFileOpenDialog(Nothing, "TIFF|*.tif")
        End If

        m_LastPath = FilePath

        ' Unlike the other savers, this overload does no IsValidGdPictureImage check, so an
        ' invalid identifier reaches the manager directly.
        m_Stat = GdPictureBitmapManager.SaveAsTiff(ImageID, FilePath, Compression, JpegQuality, CMYKMode)

        Return m_Stat
    End Function

    ''' <summary>
    ''' Saves an image as TIFF file to a .NET Stream.
    ''' </summary>
    ''' <param name="ImageID">The image identifier.</param>
    ''' <param name="Stream">The stream object to which the image is to be saved.</param>
    ''' <param name="Compression">The compression of the new TIFF file.</param>
    ''' <param name="JpegQuality">Defines the JPEG quality of the new TIFF file.</param>
    ''' <param name="CMYKMode">Set this parameter to <strong>True</strong> if you want to save the image as TIFF CMYK file.</param>
    Public Function SaveAsTIFF(ImageID As Integer, Stream As System.IO.Stream, CMYKMode As Boolean, Compression As TiffCompression, JpegQuality As Int32) As GdPictureStatus
        resetStatus()

        If Not (CheckLicenseImageProc(False)) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If

        m_Stat = GdPictureBitmapManager.SaveAsTiff(ImageID, Stream, Compression, JpegQuality, CMYKMode)

        Return m_Stat
    End Function

    ''' <summary>
    ''' Saves an image as a byte array buffer.
    ''' </summary>
    ''' <param name="ImageID">The image identifier.</param>
    ''' <param name="Data">Receives the byte array data buffer.</param>
    ''' <param name="BytesRead">Receives the size of the data buffer.</param>
    ''' <param name="ImageFormat">Defines the new image format.</param>
    ''' <param name="EncoderParameter">Defines the encoder parameter of the new image format if available.</param>
    Public Function SaveAsByteArray(ImageID As Integer, ByRef Data As Byte(), ByRef BytesRead As Int32, ImageFormat As DocumentFormat, EncoderParameter As Integer) As GdPictureStatus
        resetStatus()

        If Not (CheckLicenseImageProc(False)) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If

        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            ' The manager takes the size before the buffer, the reverse of this method's parameter
            ' order.
            m_Stat = GdPictureBitmapManager.SaveAsByteArray(ImageID, BytesRead, Data, ImageFormat, EncoderParameter)
            Return m_Stat
        End If

        m_Stat = GdPictureStatus.InvalidParameter
        Return m_Stat
    End Function

    ''' <summary>
    ''' Saves an image as a .NET Stream with a specified format.
    ''' </summary>
    ''' <param name="ImageID">The image identifier.</param>
    ''' <param name="Stream">The stream object to which the image is to be saved.</param>
    ''' <param name="ImageFormat">Defines the new image format.</param>
    ''' <param name="EncoderParameter">Defines the encoder parameter of the new image format if available.</param>
    Public Function SaveAsStream(ImageID As Integer, Stream As System.IO.Stream, ImageFormat As DocumentFormat, EncoderParameter As Integer) As GdPictureStatus
        resetStatus()

        If Not (CheckLicenseImageProc(False)) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If

        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = GdPictureBitmapManager.SaveAsStreamGdip(ImageID, Stream, ImageFormat, EncoderParameter, False, False)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If

        Return m_Stat

    End Function

    ''' <summary>
    ''' Saves an image as a COM IStream with a specified format.
    ''' </summary>
    ''' <param name="ImageID">The image identifier.</param>
    ''' <param name="Stream">The stream object to which the image is to be saved.</param>
    ''' <param name="ImageFormat">Defines the new image format.</param>
    ''' <param name="EncoderParameter">Defines the encoder parameter of the new image format if available.</param>
    Public Function SaveAsIStream(ImageID As Integer, Stream As IStream, ImageFormat As DocumentFormat, EncoderParameter As Integer) As GdPictureStatus
        resetStatus()

        If Not (CheckLicenseImageProc(False)) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return m_Stat
        End If

        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            ' The COM IStream is wrapped so the .NET Stream based GDI+ encoder can write to it.
            m_Stat = GdPictureBitmapManager.SaveAsStreamGdip(ImageID, New ComStream(Stream), ImageFormat, EncoderParameter, False, False)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return m_Stat

    End Function
    ''' <summary>
    ''' Saves an image as string with a specified format.
    ''' </summary>
    ''' <param name="ImageID">The image identifier.</param>
    ''' <param name="ImageFormat">Defines the new image format.</param>
    ''' <param name="EncoderParameter">Defines the encoder parameter of the new image format if available.</param>
    Function SaveAsString(ImageID As Integer, ImageFormat As DocumentFormat, EncoderParameter As Integer) As [String]
        resetStatus()
        ' An empty string is returned both on license failure and for an invalid image, so callers
        ' must check m_Stat to tell these apart from a real result.
        Dim MemoryStream As String = ""

        If Not (CheckLicenseImageProc(False)) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return ""
        End If

        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = GdPictureBitmapManager.SaveAsString(ImageID, MemoryStream, ImageFormat, EncoderParameter)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        Return MemoryStream

    End Function

    ''' <summary>
    ''' Retrieves a Windows bitmap for the specified GdPicture image.
    ''' </summary>
    ''' <param name="ImageID">The image identifier.</param>
    ''' <remarks>The specified GdPicture image is not altered.
    ''' The caller is responsible for calling Win32 DeleteObject function to ensure that the object is freed
    ''' when it is no longer needed. Not releasing HBITMAP may result in resources not being properly released and in time
    ''' causing a Win32 Exception being raised.</remarks>
    Public Function GetHBitmapFromGdPictureImage(ImageID As Integer) As IntPtr
        resetStatus()
        Dim Bitmap As IntPtr

        If Not (CheckLicenseImageProc(False)) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return 0
        End If

        ' On success the caller owns the HBITMAP and must free it with ReleaseHBitmap. On license
        ' failure the method returns 0 with m_Stat set.
        m_Stat = GdPictureBitmapManager.CreateHBITMAPFromBitmap(ImageID, Bitmap, 0)
        Return Bitmap
    End Function


    ''' <summary>
    ''' Retrieves a Windows Icon for the specified GdPicture image.
    ''' </summary>
    ''' <param name="ImageID">The image identifier.</param>
    ''' <remarks>The HICON is a copy of the specified GdPicture image and the GdPicture image is not altered.
    ''' The caller is responsible for releasing the icon to ensure that the object is freed when it is no longer needed.
    ''' Not releasing the HICON may result in resources not being properly released.</remarks>
    Public Function GetHICONFromGdPictureImage(ImageID As Integer) As IntPtr
        resetStatus()
        Dim Icon As IntPtr

        If Not (CheckLicenseImageProc(False)) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return 0
        End If

        ' On success the caller owns the HICON and must free it with ReleaseHICON.
        m_Stat = GdPictureBitmapManager.CreateHICONFromBitmap(ImageID, Icon)
        Return Icon
    End Function

    ''' <summary>
    ''' The ReleaseHBitmap releases Win32 object that was obtained from the GetHBitmapFromGdPictureImage function by
    ''' calling the Win32 DeleteObject function. Not releasing HBITMAP may result in memory leaks.
    ''' </summary>
    ''' <param name="HBitmap">The handle of the bitmap.</param>
    Public Sub ReleaseHBitmap(HBitmap As IntPtr)
        modGdi32.DeleteObject(HBitmap)
    End Sub

    ''' <summary>
    ''' The ReleaseHICON releases Win32 object that was obtained from the GetHICONFromGdPictureImage function by
    ''' calling the Win32 DestroyIcon function. Not releasing Icon (HICON) may result in memory leaks.
    ''' </summary>
    ''' <param name="HICON">The handle of the icon.</param>
    Public Sub ReleaseHICON(HICON As IntPtr)
        DestroyIconHandle(HICON)
    End Sub

    Private Declare Function DestroyIconHandle Lib "user32.dll" Alias "DestroyIcon" (ByVal hIcon As IntPtr) As Boolean

    ''' <summary>
    ''' The GetDCFromGdPictureImage function retrieves a handle to a Win32 Device Context (HDC) from a GdPicture image.
    ''' </summary>
    ''' <param name="ImageID">The image identifier.</param>
    ''' <remarks>Release the HDC by calling ReleaseGdPictureImageDC when you are done using it.</remarks>
    Public Function GetDCFromGdPictureImage(ImageID As Integer) As IntPtr
        resetStatus()
        Dim hdc As IntPtr

        If Not (CheckLicenseImageProc(False)) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return 0
        End If

        ' Every HDC returned here must go back through ReleaseGdPictureImageDC, as SaveAsWMF does.
        m_Stat = GdPictureBitmapManager.GetImageDC(ImageID, hdc)
        Return hdc
    End Function

    ''' <summary>
    ''' Returns Nothing on any failure, and m_Stat holds the reason.
    ''' </summary>
    Public Function GetGraphicsFromGdPictureImage(ImageID As Integer) As System.Drawing.Graphics

        resetStatus()

        If Not (CheckLicenseImageProc(False)) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return Nothing
        End If

        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            Try
                ' Graphics.FromImage throws for indexed pixel formats such as 1 or 8 bpp. That
                ' case becomes a status and the method returns Nothing. A returned Graphics
                ' belongs to the caller, who must dispose it.
                Return System.Drawing.Graphics.FromImage(GdPictureBitmapManager.GetGdiplusBitmap(ImageID))
            Catch ex As Exception
                m_Stat = ToGdPictureStatus(ex)
            End Try
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If

        Return Nothing
    End Function

    '''	<summary>
    ''' The ReleaseGdPictureImageDC releases the handle of the Device Context obtained by the GetDCFromGdPictureImage function.
    ''' After the handle (hdc) is released, it is invalid to use it in any other function.
    ''' </summary>
    ''' <param name="hdc">The handle of the Device Context (HDC)</param>
    Public Function ReleaseGdPictureImageDC(hdc As IntPtr) As GdPictureStatus
        ' Use the GdPictureBitmapManager class for release Win32 Image object (DC).
        resetStatus()

        m_Stat = GdPictureBitmapManager.ReleaseImageDC(hdc)
        Return m_Stat

    End Function

    ''' <summary>
    ''' Gets a handle to the device-independent bitmap (DIB) that corresponds to the specified GdPicture image.
    ''' </summary>
    ''' <param name="ImageID">The image identifier.</param>
    ''' <remarks>Not releasing the DIB may result in a memory leak. The DIB must be released using the ReleaseDib function.</remarks>
    Public Function GetDibFromGdPictureImage(ImageID As Integer) As IntPtr
        resetStatus()
        Dim GDIDIB As IntPtr

        If Not (CheckLicenseImageProc(False)) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return 0
        End If

        ' The DIB is freed with GlobalFree through ReleaseDib, so it must not be released with
        ' DeleteObject.
        m_Stat = GdPictureBitmapManager.DibFromGdPictureImage(ImageID, GDIDIB)
        Return GDIDIB
    End Function

    ''' <summary>
    ''' The ReleaseDib releases the memory obtained from the GetDibFromGdPictureImage
    ''' function by calling the Win32 GlobalFree function. Not releasing DIB may result 
    ''' in a memory leak.
    ''' </summary>
    ''' <param name="Dib">The handle of the DIB.</param>
    Public Sub ReleaseDib(Dib As IntPtr)
        WinApiInvokes.modWinapi.GlobalFree(Dib)
    End Sub


    Public Function GetGdiplusImageFromGdPictureImage(ImageID As Integer) As System.IntPtr
        resetStatus()

        If Not (CheckLicenseImageProc(False)) Then
            m_Stat = GdPictureStatus.InvalidLicense
            ' Nothing converts to IntPtr.Zero, so a license failure returns a null handle.
            Return Nothing
        End If

        Dim Image As System.IntPtr
        Image = GdPictureBitmapManager.GetGdiplusImage(ImageID)
        Return Image
    End Function

    Public Function GetBitmapFromGdPictureImage(ImageID As Integer) As System.Drawing.Bitmap
        resetStatus()

        If Not (CheckLicenseImageProc(False)) Then
            m_Stat = GdPictureStatus.InvalidLicense
            Return Nothing
        End If

        ' Returns Nothing on license failure, and m_Stat holds the reason.
        Return GdPictureBitmapManager.GetGdiplusBitmap(ImageID)
    End Function

    ''' <summary>
    ''' Creates a thumbnail of the specified GdPicture image and returns its image identifier.
    ''' </summary>
    ''' <param name="ImageID">The image identifier.</param>
    ''' <param name="Width">The desired width of the thumbnail.</param>
    ''' <param name="Height">The desired height of the thumbnail.</param>
    Public Function CreateThumbnail(ImageID As Integer, Width As Integer, Height As Integer) As Integer
        resetStatus()

        If Not (CheckLicenseImageProc(False)) Then
            m_Stat = GdPictureStatus.InvalidLicense
            ' Nothing converts to 0 for an Integer result, the same value returned when no
            ' thumbnail is made.
            Return Nothing
        End If

        Dim OriginalHeight As Int32, OriginalHRes As Single, OriginalVRes As Single, OriginalWidth As Int32

        Dim ImageID2 As Int32
        ImageID2 = 0

        If GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            GdPictureBitmapManager.GetVerticalResolution(ImageID, OriginalVRes)
            GdPictureBitmapManager.GetHorizontalResolution(ImageID, OriginalHRes)
            GdPictureBitmapManager.GetWidth(ImageID, OriginalWidth)
            GdPictureBitmapManager.GetHeight(ImageID, OriginalHeight)
            m_Stat = GdPictureBitmapManager.GetImageThumbnail(ImageID, Width, Height, ImageID2)

            If m_Stat = GdPictureStatus.OK Then
                ' The DPI is divided by the same factor as the pixel count so the thumbnail keeps
                ' the original's physical size. For example, 2400 px at 300 dpi shrunk to 240 px
                ' gives 300 / (2400 / 240) = 30 dpi, which is 8 inches both times. "/" is
                ' floating-point division in VB, so the ratio is not truncated.
                GdPictureBitmapManager.SetResolution(ImageID2, CSng(OriginalHRes / (OriginalWidth / Width)), CSng(OriginalVRes / (OriginalHeight / Height)), True)
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If

        Return ImageID2
    End Function

End Class
