' Extends the image-processing class with colour management, colour remapping, colour keying,
' histogram extraction and BMP/WBMP saving for images identified by integer IDs held in the shared
' bitmap manager. Every public function starts with ResetStatus and reports through the shared
' m_Stat field, which later steps test before going on, so the returned status is the first
' failure met or OK. Pixel-changing functions draw into a new bitmap, copy the saved properties
' onto it and then call UpdateGdPictureImage so the caller's ID points at the result. ICC
' functions either edit the ICC profile tag of a loaded image or load, change and rewrite an image
' file through the GDIMGPLUG plug-in. Histograms copy pixels into a pinned managed buffer through
' a user-buffer lock and count values into 256 bins.
Imports System.Runtime.InteropServices
Imports System.IO
Imports TorsaLio.GdImgPlugImports
Imports TorsaLio.FiltersLibImports
Imports TorsaLio.modTypes
Imports TorsaLio.ImageMGRGlobals

Partial Public NotInheritable Class GdPictureImaging

    ''' <summary>
    ''' The four CMYK wrappers differ only in the channel flag they hand to GetColorChannelFlags,
    ''' and they pass its integer result through unchanged; ResetStatus first clears the status left
    ''' by earlier calls.
    ''' </summary>
    Public Function GetColorChannelFlagsC(ImageID As Integer) As Integer
        ResetStatus()
        GetColorChannelFlagsC = GetColorChannelFlags(ImageID, Drawing.Imaging.ColorChannelFlag.ColorChannelC)
    End Function

    Public Function GetColorChannelFlagsM(ImageID As Integer) As Integer
        ResetStatus()
        GetColorChannelFlagsM = GetColorChannelFlags(ImageID, Drawing.Imaging.ColorChannelFlag.ColorChannelM)
    End Function

    Public Function GetColorChannelFlagsY(ImageID As Integer) As Integer
        ResetStatus()
        GetColorChannelFlagsY = GetColorChannelFlags(ImageID, Drawing.Imaging.ColorChannelFlag.ColorChannelY)
    End Function

    Public Function GetColorChannelFlagsK(ImageID As Integer) As Integer
        ResetStatus()
        GetColorChannelFlagsK = GetColorChannelFlags(ImageID, Drawing.Imaging.ColorChannelFlag.ColorChannelK)
    End Function

    ''' <summary>
    ''' Rebuilds the image through a GDI memory DC that has the given profile attached and ICM
    ''' switched on. The pixels are written into a 32-bit DIB section with SetDIBits, that bitmap
    ''' becomes a new image, and the new image replaces ImageID's content. The image is left as it
    ''' was when the profile file is missing, ICM can't be enabled, the DIB can't be made or reading
    ''' pixels fails.
    ''' </summary>
    Public Function ICCSetRGBProfile(ImageID As Integer, ProfilePath As String) As GdPictureStatus
        ResetStatus()
        ' Placeholder one-element array that receives the pixel bytes from GetPixelArrayByte
        ' before it is pinned.
        Dim arr() As Byte = {0}
        Dim BI As BITMAPINFO
        Dim Handle As IntPtr
        Dim hDC As IntPtr
        Dim NewID As Integer
        Dim Stride As Integer
        Dim BP As BitmapProperties
        Dim hArr As GCHandle
        ' Both tests must pass, and And does not short-circuit, so File.Exists runs even for an
        ' empty path. Properties and stride are read before anything is rebuilt so they can be
        ' applied to the new image.
        If File.Exists(ProfilePath) And Len(ProfilePath) > 1 Then
            BP = GetBitmapProperties(ImageID, m_PreserveTags)
            Globals.GdPictureBitmapManager.GetImageStride(ImageID, Stride)
            hDC = CreateCompatibleDC(IntPtr.Zero)
            ' In the Win32 SetICMMode API, mode 2 is ICM_ON and mode 3 is ICM_QUERY. Querying
            ' after enabling confirms that colour management is active on this DC; any other
            ' answer gives Win32Error.
            SetICMProfile(hDC, ProfilePath)
            SetICMMode(hDC, 2)
            If SetICMMode(hDC, 3) = 2 Then
                BI.bmiHeader.biSize = Len(BI.bmiHeader)
                BI.bmiHeader.biWidth = GetWidth(ImageID)
                ' A negative height makes the DIB top-down, so the first row in memory is the top
                ' of the image.
                BI.bmiHeader.biHeight = -GetHeight(ImageID)
                BI.bmiHeader.biPlanes = 1
                BI.bmiHeader.biBitCount = 32
                ' 0 is BI_RGB, uncompressed pixels.
                BI.bmiHeader.biCompression = 0
                ' The size uses the source image's stride, so a stride of 400 bytes and a height
                ' of 50 gives 20000.
                BI.bmiHeader.biSizeImage = Stride * GetHeight(ImageID)
                Handle = CreateDIBSection(hDC, BI, 0, IntPtr.Zero, IntPtr.Zero, 0)
                If Handle <> IntPtr.Zero Then
                    SelectObject(hDC, Handle)
                    GetPixelArrayByte(ImageID, arr, 0, 0, GetWidth(ImageID), GetHeight(ImageID))
                    If m_Stat = GdPictureStatus.OK Then
                        ' The array is pinned only for the SetDIBits call so the garbage collector
                        ' can't move it while GDI reads from its address, and it is released right
                        ' after.
                        hArr = GCHandle.Alloc(arr, GCHandleType.Pinned)
                        SetDIBits(hDC, Handle, 0, GetHeight(ImageID), hArr.AddrOfPinnedObject, BI, 0)
                        hArr.Free()
                        ' The DIB section is turned into a new managed image. The GDI bitmap and
                        ' the DC are deleted whether or not that step succeeded.
                        m_Stat = Globals.GdPictureBitmapManager.CreateBitmapFromHBITMAP(Handle, IntPtr.Zero, NewID)
                        DeleteObject(Handle)
                        DeleteDC(hDC)
                        If m_Stat = GdPictureStatus.OK Then
                            ' Properties captured at the start with the m_PreserveTags setting go
                            ' onto the new image before it takes ImageID's place.
                            SetBitmapProperties(NewID, BP)
                            Globals.GdPictureBitmapManager.UpdateGdPictureImage(ImageID, NewID)
                        End If
                    End If
                Else
                    m_Stat = GdPictureStatus.OutOfMemory
                End If
            Else
                m_Stat = GdPictureStatus.Win32Error
            End If
        Else
            m_Stat = GdPictureStatus.ProfileNotFound
        End If
        ICCSetRGBProfile = m_Stat
    End Function

    ''' <summary>
    ''' Writes the raw bytes of the first ICC profile tag found on the image to FilePath, replacing
    ''' any existing file. Tags are scanned from index 1 to TagCount.
    ''' </summary>
    Public Function ICCExportToFile(ImageID As Integer, FilePath As String) As GdPictureStatus
        ResetStatus()
        Dim arr() As Byte = {0}
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            ICCExportToFile = m_Stat
            Exit Function
        End If
        ' Preset so that ProfileNotFound is the result when no tag matches.
        m_Stat = GdPictureStatus.ProfileNotFound
        Dim inUse As Boolean = False
        Dim LFil As Integer
        Dim iter As Integer
        For iter = 1 To TagCount(ImageID)
            If TagGetID(ImageID, iter) = Tags.TagICCProfile Then
                ' The write is attempted only when the shared m_Stat reads OK after the tag value
                ' has been fetched.
                TagGetValueBytes(ImageID, iter, arr)
                If m_Stat = GdPictureStatus.OK Then
                    Try
                        LFil = FreeFile()
                        ' File.Delete does not fail when the file is absent. Deleting first makes
                        ' the binary write produce exactly the profile bytes, instead of
                        ' overwriting only the start of an older, longer file.
                        File.Delete(FilePath)
                        FileOpen(LFil, FilePath, OpenMode.Binary, OpenAccess.Write)
                        ' inUse marks an open handle, so that if FilePut throws, the file is still
                        ' closed after the loop.
                        inUse = True
                        FilePut(LFil, arr)
                        FileClose(LFil)
                        inUse = False
                    Catch
                        m_Stat = GdPictureStatus.CanNotCreateFile
                    End Try
                End If
                ' Only the first profile tag is exported.
                Exit For
            End If
        Next
        If inUse Then
            FileClose(LFil)
        End If
        ICCExportToFile = m_Stat
    End Function

    ''' <summary>
    ''' Deletes the first tag whose ID is the ICC profile tag and returns TagDelete's status, or
    ''' ProfileNotFound when the image has none. Only one tag is removed per call.
    ''' </summary>
    Public Function ICCRemove(ImageID As Integer) As GdPictureStatus
        ResetStatus()
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            ICCRemove = m_Stat
            Exit Function
        End If
        m_Stat = GdPictureStatus.ProfileNotFound
        Dim i As Integer
        For i = 1 To TagCount(ImageID)
            If TagGetID(ImageID, i) = Tags.TagICCProfile Then
                m_Stat = TagDelete(ImageID, i)
                Exit For
            End If
        Next
        ICCRemove = m_Stat
    End Function

    ''' <summary>
    ''' Reads a whole profile file into memory and stores it on the image as the ICC profile tag.
    ''' Any existing profile is removed first so that the new one replaces it.
    ''' </summary>
    Public Function ICCAddFromFile(ImageID As Integer, FilePath As String) As GdPictureStatus
        ResetStatus()
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            ICCAddFromFile = m_Stat
            Exit Function
        End If
        ' The path is expanded once, so File.Exists, FileLen and FileOpen all receive the same
        ' full path.
        FilePath = GetFullPath(FilePath)
        Dim inUse As Boolean = False
        Dim LngSize As Integer
        Dim LFil As Integer
        Dim BytArr() As Byte
        If File.Exists(FilePath) Then
            LFil = FreeFile()
            LngSize = FileLen(FilePath)
            ' A zero-length file adds nothing and leaves the status as ResetStatus set it.
            If LngSize > 0 Then
                Try
                    ReDim BytArr(0 To LngSize - 1)
                    FileOpen(LFil, FilePath, OpenMode.Binary, OpenAccess.Read)
                    inUse = True
                    Dim iter As Integer
                    ' Bytes are read one FileGet call at a time, so a 3144-byte profile takes 3144
                    ' iterations filling indices 0 to 3143.
                    For iter = 0 To LngSize - 1
                        FileGet(LFil, BytArr(iter))
                    Next
                    FileClose(LFil)
                    inUse = False
                    ' The old profile is removed only after the new file was read completely, so a
                    ' read failure keeps the old profile. The status ICCRemove sets is overwritten
                    ' by the tag call below.
                    ICCRemove(ImageID)
                    Dim hArr As GCHandle
                    hArr = GCHandle.Alloc(BytArr, GCHandleType.Pinned)
                    ' The pinned address and byte count go to the bitmap manager with the ASCII
                    ' tag type, and the array is unpinned right after the call.
                    m_Stat = Globals.GdPictureBitmapManager.TagsSetValueRef(ImageID, Tags.TagICCProfile, TagType.TagTypeASCII, BytArr.Length, hArr.AddrOfPinnedObject(), True)
                    hArr.Free()
                Catch ex As Exception
                    ' Any exception from allocating, reading or tagging is mapped to a status by
                    ' ToGdPictureStatus. The open file, if any, is closed below.
                    m_Stat = ToGdPictureStatus(ex)
                End Try
            End If
        Else
            m_Stat = GdPictureStatus.FileNotFound
        End If
        If inUse Then
            FileClose(LFil)
        End If
        ICCAddFromFile = m_Stat
    End Function

    ''' <summary>
    ''' Returns True when any tag on the image carries the ICC profile ID. A failed licence check
    ''' returns False and sets m_Stat to InvalidLicense for the caller to read.
    ''' </summary>
    Public Function ICCImageHasProfile(ImageID As Integer) As Boolean
        ResetStatus()
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            ICCImageHasProfile = False
            Exit Function
        End If
        ICCImageHasProfile = False
        Dim iter As Integer
        For iter = 1 To TagCount(ImageID)
            If TagGetID(ImageID, iter) = Tags.TagICCProfile Then
                ICCImageHasProfile = True
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Strips the embedded ICC profile from a TIFF file on disk: the file is loaded through the
    ''' plug-in, the profile is destroyed and the result is saved over the same path. Other formats
    ''' give UnsupportedImageFormat. A TIFF without a profile gives ProfileNotFound and is not
    ''' rewritten.
    ''' </summary>
    Public Function ICCRemoveProfileOfFile(FilePath As String) As GdPictureStatus
        ResetStatus()
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            ICCRemoveProfileOfFile = m_Stat
            Exit Function
        End If
        FilePath = GetFullPath(FilePath)
        If File.Exists(FilePath) Then
            Dim FIO As GDIMGPLUG_FORMAT = GDIMGPLUG_GetFileType(FilePath)
            If FIO = GDIMGPLUG_FORMAT.FIF_TIFF Then
                Dim Multi As Boolean
                Dim hBmp As IntPtr = GDIMGPLUG_LoadFromFile(FIO, FilePath, Multi, True, False, False, False)
                If hBmp <> IntPtr.Zero Then
                    If GDIMGPLUG_GetICCProfile(hBmp) <> 0 Then
                        GDIMGPLUG_DestroyICCProfile(hBmp)
                        ' The plug-in's Boolean save result becomes OK or GenericError, with 1
                        ' passed as the save flag.
                        m_Stat = If(GDIMGPLUG_Save(FIO, hBmp, FilePath, 1), GdPictureStatus.OK, GdPictureStatus.GenericError)
                    Else
                        m_Stat = GdPictureStatus.ProfileNotFound
                    End If
                    ' The handle is released the way it was loaded: Multi, set by the load call,
                    ' selects the multi-page close instead of Unload.
                    If Multi Then
                        GDIMGPLUG_CloseMultiBitmap(hBmp, 0)
                    Else
                        GDIMGPLUG_Unload(hBmp)
                    End If
                Else
                    m_Stat = GdPictureStatus.OutOfMemory
                End If
            Else
                m_Stat = GdPictureStatus.UnsupportedImageFormat
            End If
        Else
            m_Stat = GdPictureStatus.FileNotFound
        End If
        ICCRemoveProfileOfFile = m_Stat
    End Function

    ''' <summary>
    ''' Embeds the profile from ProfilePath into a TIFF, PNG or JPEG file and saves it back in
    ''' place. Unless the plug-in reports 1 from creating the profile, nothing is saved and the
    ''' status is InvalidParameter.
    ''' </summary>
    Public Function ICCAddProfileToFile(ImagePath As String, ProfilePath As String) As GdPictureStatus
        ResetStatus()
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            ICCAddProfileToFile = m_Stat
            Exit Function
        End If
        ImagePath = GetFullPath(ImagePath)
        ProfilePath = GetFullPath(ProfilePath)
        ' And evaluates both File.Exists calls, and either missing file gives FileNotFound.
        If File.Exists(ImagePath) And File.Exists(ProfilePath) Then
            Dim FIO As GDIMGPLUG_FORMAT = GDIMGPLUG_GetFileType(ImagePath)
            If FIO = GDIMGPLUG_FORMAT.FIF_TIFF Or FIO = GDIMGPLUG_FORMAT.FIF_PNG Or FIO = GDIMGPLUG_FORMAT.FIF_JPEG Then
                Dim Multi As Boolean
                Dim hBmp As IntPtr = GDIMGPLUG_LoadFromFile(FIO, ImagePath, Multi, True, False, False, False)
                If hBmp <> IntPtr.Zero Then
                    If GDIMGPLUG_CreateICCProfileFromFile(hBmp, ProfilePath) <> 1 Then
                        m_Stat = GdPictureStatus.InvalidParameter
                    Else
                        Dim tmpTiffCompression As Integer
                        Select Case FIO
                            Case GDIMGPLUG_FORMAT.FIF_TIFF
                                ' For TIFF, the compression value read from the loaded image is
                                ' OR-ed with 1 to form the save flags.
                                tmpTiffCompression = GDIMGPLUG_GetTiffCompression(hBmp)
                                m_Stat = If(GDIMGPLUG_Save(FIO, hBmp, ImagePath, 1 Or tmpTiffCompression), GdPictureStatus.OK, GdPictureStatus.GenericError)
                            Case GDIMGPLUG_FORMAT.FIF_JPEG
                                ' JPEG and PNG rows are flipped vertically in place, using the
                                ' plug-in's bits pointer, height and pitch, before saving with
                                ' flag 0. The TIFF branch saves without this flip.
                                GDPICTUREFILTERS_FlipY(GDIMGPLUG_GetBits(hBmp), GDIMGPLUG_GetHeight(hBmp), GDIMGPLUG_GetPitch(hBmp))
                                m_Stat = If(GDIMGPLUG_Save(FIO, hBmp, ImagePath, 0), GdPictureStatus.OK, GdPictureStatus.GenericError)
                            Case GDIMGPLUG_FORMAT.FIF_PNG
                                GDPICTUREFILTERS_FlipY(GDIMGPLUG_GetBits(hBmp), GDIMGPLUG_GetHeight(hBmp), GDIMGPLUG_GetPitch(hBmp))
                                m_Stat = If(GDIMGPLUG_Save(FIO, hBmp, ImagePath, 0), GdPictureStatus.OK, GdPictureStatus.GenericError)
                        End Select
                    End If
                    ' Released by the same Multi rule as in ICCRemoveProfileOfFile.
                    If Multi Then
                        GDIMGPLUG_CloseMultiBitmap(hBmp, 0)
                    Else
                        GDIMGPLUG_Unload(hBmp)
                    End If
                Else
                    m_Stat = GdPictureStatus.OutOfMemory
                End If
            Else
                m_Stat = GdPictureStatus.UnsupportedImageFormat
            End If
        Else
            m_Stat = GdPictureStatus.FileNotFound
        End If
        ICCAddProfileToFile = m_Stat
    End Function

    ''' <summary>
    ''' Replaces the colours listed in RemapTable. The image is drawn into a new bitmap of the same
    ''' size through GDI+ image attributes that carry a remap table, and the new bitmap then takes
    ''' ImageID's place.
    ''' </summary>
    Public Function SetColorRemap(ImageID As Integer, RemapTable() As Drawing.Imaging.ColorMap) As GdPictureStatus
        ResetStatus()
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            Dim RemapStructureTable() As modTypes.ColorMapStructure
            ReDim RemapStructureTable(RemapTable.Length - 1)
            Dim SmallIter As Integer = 0
            Dim iter As Integer
            ' Each ColorMap pair is flattened into two ARGB integers. SmallIter advances in step
            ' with iter, so input entry k fills native entry k.
            For iter = 0 To RemapTable.Length - 1
                With RemapStructureTable(SmallIter)
                    .oldColor = RemapTable(iter).OldColor.ToArgb()
                    .newColor = RemapTable(iter).NewColor.ToArgb()
                End With
                SmallIter = SmallIter + 1
            Next
            Dim IA As IntPtr
            If m_Stat = GdPictureStatus.OK Then
                Dim hDst As Integer
                Dim Handle As IntPtr
                Dim PxFmt As Drawing.Imaging.PixelFormat
                m_Stat = Globals.GdPictureBitmapManager.CreateImageAttributes(IA)
                If m_Stat = GdPictureStatus.OK Then
                    ' The count is UBound+1, the number of pairs. The first element is passed by
                    ' reference as the start of the contiguous table. ColorAdjustType.Bitmap
                    ' applies the remap to bitmap drawing.
                    m_Stat = Globals.GdPictureBitmapManager.SetImageAttributesRemapTable(IA, 0, Drawing.Imaging.ColorAdjustType.Bitmap, UBound(RemapStructureTable) + 1, RemapStructureTable(0))
                    If m_Stat = GdPictureStatus.OK Then
                        Dim BP As BitmapProperties = GetBitmapProperties(ImageID, m_PreserveTags)
                        ' GDI+ can't open a Graphics on an indexed pixel format, so indexed images
                        ' are redrawn into a 24-bit RGB bitmap and lose their palette. Other
                        ' images keep their own format.
                        If IsPixelFormatIndexed(ImageID) Then
                            PxFmt = Drawing.Imaging.PixelFormat.Format24bppRgb
                        Else
                            PxFmt = Globals.GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID)
                        End If
                        ' The new bitmap has the source's width and height, so the draw below
                        ' copies pixel for pixel with no scaling.
                        m_Stat = Globals.GdPictureBitmapManager.CreateBitmapFromScan0(GetWidth(ImageID), GetHeight(ImageID), 0, PxFmt, IntPtr.Zero, hDst, False)
                        If m_Stat = GdPictureStatus.OK Then
                            m_Stat = Globals.GdPictureBitmapManager.GetImageGraphicsContext(hDst, Handle, PxFmt, False)
                            If m_Stat = GdPictureStatus.OK Then
                                Globals.GdPictureBitmapManager.SetDrawingDefault(Handle)
                                ' Source and destination rectangles both cover the full image in
                                ' pixels, so only the attributes change the colours.
                                m_Stat = Globals.GdPictureBitmapManager.DrawImageRectRectI(Handle, ImageID, 0, 0, GetWidth(ImageID), GetHeight(ImageID), 0, 0, GetWidth(ImageID), GetHeight(ImageID), GpUnit.UnitPixel, IA)
                                If m_Stat = GdPictureStatus.OK Then
                                    SetBitmapProperties(hDst, BP)
                                    Globals.GdPictureBitmapManager.UpdateGdPictureImage(ImageID, hDst)
                                Else
                                    ' On a failed draw, both the context and the new bitmap are
                                    ' freed here. Handle is zeroed so the check below doesn't
                                    ' delete the context a second time.
                                    Globals.GdPictureBitmapManager.DeleteGraphics(Handle)
                                    Globals.GdPictureBitmapManager.DisposeImage(hDst)
                                    Handle = IntPtr.Zero
                                End If
                                ' On success the context is still open and is deleted here. hDst
                                ' is not disposed because it was passed to UpdateGdPictureImage.
                                If Handle <> IntPtr.Zero Then
                                    Globals.GdPictureBitmapManager.DeleteGraphics(Handle)
                                End If
                            Else
                                Globals.GdPictureBitmapManager.DisposeImage(hDst)
                            End If
                        End If
                        ' The attributes are freed once drawing has finished or failed.
                        Globals.GdPictureBitmapManager.DisposeImageAttributes(IA)
                    End If
                End If
            End If
        Else
            ' An unknown ImageID changes nothing and returns InvalidParameter.
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        SetColorRemap = m_Stat
    End Function

    ''' <summary>
    ''' Runs the same redraw pipeline as SetColorRemap, but the attributes carry a colour-key range.
    ''' GDI+ makes a pixel transparent when each of its components lies between the matching
    ''' components of ColorLow and ColorHigh. With (200,200,200) to (255,255,255), a pixel of
    ''' (230,240,210) is keyed, but (230,240,190) is not because its blue value, 190, is below 200.
    ''' </summary>
    Public Function SetColorKey(ImageID As Integer, ColorLow As Drawing.Color, ColorHigh As Drawing.Color) As GdPictureStatus
        ResetStatus()
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            Dim IA As IntPtr
            Dim hDst As Integer
            Dim Handle As IntPtr
            Dim PxFmt As Drawing.Imaging.PixelFormat
            m_Stat = Globals.GdPictureBitmapManager.CreateImageAttributes(IA)
            If m_Stat = GdPictureStatus.OK Then
                m_Stat = Globals.GdPictureBitmapManager.SetImageAttributesColorKeys(IA, 0, Drawing.Imaging.ColorAdjustType.Bitmap, ColorLow, ColorHigh)
                If m_Stat = GdPictureStatus.OK Then
                    Dim BP As BitmapProperties = GetBitmapProperties(ImageID, m_PreserveTags)
                    ' The pixel format is chosen as in SetColorRemap, 24-bit RGB for indexed
                    ' sources.
                    If IsPixelFormatIndexed(ImageID) Then
                        PxFmt = Drawing.Imaging.PixelFormat.Format24bppRgb
                    Else
                        PxFmt = Globals.GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID)
                    End If
                    m_Stat = Globals.GdPictureBitmapManager.CreateBitmapFromScan0(GetWidth(ImageID), GetHeight(ImageID), 0, PxFmt, IntPtr.Zero, hDst, False)
                    If m_Stat = GdPictureStatus.OK Then
                        m_Stat = Globals.GdPictureBitmapManager.GetImageGraphicsContext(hDst, Handle, PxFmt, False)
                        If m_Stat = GdPictureStatus.OK Then
                            Globals.GdPictureBitmapManager.SetDrawingDefault(Handle)
                            m_Stat = Globals.GdPictureBitmapManager.DrawImageRectRectI(Handle, ImageID, 0, 0, GetWidth(ImageID), GetHeight(ImageID), 0, 0, GetWidth(ImageID), GetHeight(ImageID), GpUnit.UnitPixel, IA)
                            If m_Stat = GdPictureStatus.OK Then
                                SetBitmapProperties(hDst, BP)
                                Globals.GdPictureBitmapManager.UpdateGdPictureImage(ImageID, hDst)
                            Else
                                ' Same cleanup as in SetColorRemap: free both objects and zero
                                ' Handle to avoid a second delete.
                                Globals.GdPictureBitmapManager.DeleteGraphics(Handle)
                                Globals.GdPictureBitmapManager.DisposeImage(hDst)
                                Handle = IntPtr.Zero
                            End If
                            If Handle <> IntPtr.Zero Then
                                Globals.GdPictureBitmapManager.DeleteGraphics(Handle)
                            End If
                        Else
                            Globals.GdPictureBitmapManager.DisposeImage(hDst)
                        End If
                    End If
                    Globals.GdPictureBitmapManager.DisposeImageAttributes(IA)
                End If
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        SetColorKey = m_Stat
    End Function

    ''' <summary>
    ''' Each single-channel wrapper puts Data in its channel's slot of HistogramGetARGB's A, R, G, B
    ''' order and throwaway arrays in the others. ByRef lets HistogramGetARGB resize Data to 256
    ''' entries.
    ''' </summary>
    Public Function HistogramGetRed(ImageID As Integer, ByRef Data() As Integer) As GdPictureStatus
        ResetStatus()
        Dim tmpTable() As Integer = {0}
        Dim tmpTable0() As Integer = {0}
        Dim tmpTable1() As Integer = {0}
        HistogramGetARGB(ImageID, tmpTable, Data, tmpTable0, tmpTable1)
        HistogramGetRed = m_Stat
    End Function

    Public Function HistogramGetGreen(ImageID As Integer, ByRef Data() As Integer) As GdPictureStatus
        ResetStatus()
        Dim tmpTable() As Integer = {0}
        Dim tmpTable0() As Integer = {0}
        Dim tmpTable1() As Integer = {0}
        HistogramGetARGB(ImageID, tmpTable, tmpTable0, Data, tmpTable1)
        HistogramGetGreen = m_Stat
    End Function

    Public Function HistogramGetBlue(ImageID As Integer, ByRef Data() As Integer) As GdPictureStatus
        ResetStatus()
        Dim tmpTable() As Integer = {0}
        Dim tmpTable0() As Integer = {0}
        Dim tmpTable1() As Integer = {0}
        HistogramGetARGB(ImageID, tmpTable, tmpTable0, tmpTable1, Data)
        HistogramGetBlue = m_Stat
    End Function

    ''' <summary>
    ''' Alpha is the first slot, so Data comes before the three throwaway arrays.
    ''' </summary>
    Public Function HistogramGetAlpha(ImageID As Integer, ByRef Data() As Integer) As GdPictureStatus
        ResetStatus()
        Dim tmpTable0() As Integer = {0}
        Dim tmpTable1() As Integer = {0}
        Dim tmpTable2() As Integer = {0}
        HistogramGetARGB(ImageID, Data, tmpTable0, tmpTable1, tmpTable2)
        HistogramGetAlpha = m_Stat
    End Function

    ''' <summary>
    ''' Copies the whole image as 32-bit premultiplied ARGB into a pinned array of ColorARGB, one
    ''' element per pixel, and counts each channel value into four 256-bin tables.
    ''' </summary>
    Public Function HistogramGetARGB(ImageID As Integer, ByRef HistoA() As Integer, ByRef HistoR() As Integer, ByRef HistoG() As Integer, ByRef HistoB() As Integer) As GdPictureStatus
        ResetStatus()
        Dim arrOriginal() As ColorARGB = {New ColorARGB()}
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            HistogramGetARGB = m_Stat
            Exit Function
        End If
        Dim InternalFlashData As BitmapData
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            ' The tables are resized, which also clears them, only for a valid image. Each bin
            ' index is a channel value from 0 to 255, so for a 2x3 image the counts in each table
            ' add up to 6.
            ReDim HistoA(255)
            ReDim HistoR(255)
            ReDim HistoG(255)
            ReDim HistoB(255)
            If m_Stat = GdPictureStatus.OK Then
                Dim iter As Integer
                Dim RectForSave As RECT
                RectForSave.Top = 0
                RectForSave.LeftRect = 0
                RectForSave.Bottom = GetHeight(ImageID)
                RectForSave.RightRect = GetWidth(ImageID)
                Try
                    ' One element per pixel, width times height. A failed allocation becomes
                    ' OutOfMemory instead of an exception.
                    ReDim arrOriginal(0 To RectForSave.Bottom * RectForSave.RightRect - 1)
                Catch ex As Exception
                    m_Stat = GdPictureStatus.OutOfMemory
                End Try
                If m_Stat = GdPictureStatus.OK Then
                    Dim hArr As GCHandle
                    hArr = GCHandle.Alloc(arrOriginal, GCHandleType.Pinned)
                    InternalFlashData.Height = RectForSave.Bottom
                    InternalFlashData.Width = RectForSave.RightRect
                    ' The stride comes from GetStrideNext32 at 32 bits per pixel. The loop below
                    ' walks width times height elements in order.
                    InternalFlashData.stride = Globals.GdPictureBitmapManager.GetStrideNext32(RectForSave.RightRect, 32)
                    InternalFlashData.PixelFormat = Drawing.Imaging.PixelFormat.Format32bppPArgb
                    InternalFlashData.scan0 = hArr.AddrOfPinnedObject
                    ' ReadOnly with UserInputBuffer makes the lock convert and copy the pixels
                    ' into the pinned buffer given in scan0 instead of one allocated by GDI+.
                    ' Unlocking right away ends the lock, and the copied pixels stay in
                    ' arrOriginal.
                    m_Stat = Globals.GdPictureBitmapManager.BitmapLockBits(ImageID, RectForSave, Drawing.Imaging.ImageLockMode.ReadOnly Or Drawing.Imaging.ImageLockMode.UserInputBuffer, Drawing.Imaging.PixelFormat.Format32bppPArgb, InternalFlashData, True)
                    If m_Stat = GdPictureStatus.OK Then
                        m_Stat = Globals.GdPictureBitmapManager.BitmapUnlockBits(ImageID, InternalFlashData)
                        If m_Stat = GdPictureStatus.OK Then
                            ' Colour values are premultiplied, so a pixel with alpha 128 and full
                            ' red counts in bin 128 of the red table, not in bin 255.
                            For iter = 0 To RectForSave.Bottom * RectForSave.RightRect - 1
                                With arrOriginal(iter)
                                    HistoA(.Alpha) += 1
                                    HistoR(.Red) += 1
                                    HistoG(.Green) += 1
                                    HistoB(.Blue) += 1
                                End With
                            Next
                        End If
                    End If
                    ' Unpinned whether or not locking succeeded.
                    hArr.Free()
                End If
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        HistogramGetARGB = m_Stat
    End Function

    ''' <summary>
    ''' Counts how many pixels use each palette index of an 8-bit indexed image, so bins are
    ''' indices, not brightness. Any other format returns NotIndexedPixelFormat, and Data is not
    ''' resized.
    ''' </summary>
    Public Function HistogramGet8Bpp(ImageID As Integer, ByRef Data() As Integer) As GdPictureStatus
        ResetStatus()
        Dim arrOriginal() As Byte = Nothing
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            HistogramGet8Bpp = m_Stat
            Exit Function
        End If
        Dim RectForSave As RECT
        Dim InternalFlashData As BitmapData
        Dim pxFmt As Drawing.Imaging.PixelFormat
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = Globals.GdPictureBitmapManager.GetGdPictureImagePixelFormat(ImageID, pxFmt)
            If m_Stat = GdPictureStatus.OK Then
                If pxFmt = Drawing.Imaging.PixelFormat.Format8bppIndexed Then
                    ReDim Data(255)
                Else
                    m_Stat = GdPictureStatus.NotIndexedPixelFormat
                End If
            End If
            If m_Stat = GdPictureStatus.OK Then
                Dim ptrByte As Integer
                Dim iter As Integer
                RectForSave.Top = 0
                RectForSave.LeftRect = 0
                RectForSave.Bottom = GetHeight(ImageID)
                RectForSave.RightRect = GetWidth(ImageID)
                Try
                    ReDim arrOriginal(0 To RectForSave.Bottom * RectForSave.RightRect - 1)
                Catch ex As Exception
                    m_Stat = GdPictureStatus.OutOfMemory
                End Try
                If m_Stat = GdPictureStatus.OK Then
                    Dim hArr As GCHandle
                    hArr = GCHandle.Alloc(arrOriginal, GCHandleType.Pinned)
                    InternalFlashData.Height = RectForSave.Bottom
                    InternalFlashData.Width = RectForSave.RightRect
                    ' One byte per pixel with the stride set to the width, so rows are packed end
                    ' to end. A 10x4 image needs a 40-byte buffer, and its counts add up to 40.
                    InternalFlashData.stride = RectForSave.RightRect
                    InternalFlashData.PixelFormat = Drawing.Imaging.PixelFormat.Format8bppIndexed
                    InternalFlashData.scan0 = hArr.AddrOfPinnedObject
                    m_Stat = Globals.GdPictureBitmapManager.BitmapLockBits(ImageID, RectForSave, Drawing.Imaging.ImageLockMode.ReadOnly Or Drawing.Imaging.ImageLockMode.UserInputBuffer, Drawing.Imaging.PixelFormat.Format8bppIndexed, InternalFlashData, True)
                    If m_Stat = GdPictureStatus.OK Then
                        m_Stat = Globals.GdPictureBitmapManager.BitmapUnlockBits(ImageID, InternalFlashData)
                        If m_Stat = GdPictureStatus.OK Then
                            ' Each byte is a palette index from 0 to 255, so it falls within the
                            ' 256 bins of Data.
                            For iter = 0 To RectForSave.Bottom * RectForSave.RightRect - 1
                                ptrByte = arrOriginal(iter)
                                Data(ptrByte) = Data(ptrByte) + 1
                            Next
                        End If
                    End If
                    hArr.Free()
                End If
            End If
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        HistogramGet8Bpp = m_Stat
    End Function

    ''' <summary>
    ''' Saves through the GDI+ helper. An empty path opens a save dialog filtered to .bmp, and the
    ''' resulting path is stored in m_LastPath before saving.
    ''' </summary>
    Public Function SaveAsBMP(ImageID As Integer, FilePath As String) As GdPictureStatus
        ResetStatus()
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            SaveAsBMP = m_Stat
            Exit Function
        End If
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            If FilePath = "" Then
                FilePath = SaveOneFileOpenDialog(Nothing, "BMP|*.bmp")
            End If
            m_LastPath = FilePath
            m_Stat = Gdiplus.GdiplusGlobals.SaveAsBMP(ImageID, FilePath)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        SaveAsBMP = m_Stat
    End Function

    ''' <summary>
    ''' Same flow as SaveAsBMP, but the file is written through the bitmap manager's GdImgPlug WBMP
    ''' routine, with a .wbmp dialog filter.
    ''' </summary>
    Public Function SaveAsWBMP(ImageID As Integer, FilePath As String) As GdPictureStatus
        ResetStatus()
        If Not CheckLicenseImageProc(False) Then
            m_Stat = GdPictureStatus.InvalidLicense
            SaveAsWBMP = m_Stat
            Exit Function
        End If
        If Globals.GdPictureBitmapManager.IsValidGdPictureImage(ImageID) Then
            If FilePath = "" Then
                FilePath = SaveOneFileOpenDialog(Nothing, "WBMP|*.wbmp")
            End If
            m_LastPath = FilePath
            m_Stat = Globals.GdPictureBitmapManager.SaveAsWBMPGdImgPlug(ImageID, FilePath)
        Else
            m_Stat = GdPictureStatus.InvalidParameter
        End If
        SaveAsWBMP = m_Stat
    End Function

End Class
