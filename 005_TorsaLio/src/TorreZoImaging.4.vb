Option Explicit On
Imports System.Runtime.InteropServices
Imports System.IO
Imports TorsaLio.Globals
Imports TorsaLio.Gdiplus
Imports TorsaLio.JBIG2EncoderImports

Partial Public NotInheritable Class GdPictureImaging


#Region "TIFF MultiPage"
    ''' <summary>
    ''' Returns the number of the selected page of a multipage tiff file
    ''' </summary>
    ''' <param name="ImageID">Specifies a valid TorreZo image identifier</param>
    ''' <returns>Number of the selected page of the multipage TIFF file. Returns -1 if an error has occurred. Please check the <see cref="GetStat" /> method for more information.</returns>
    Public Function TiffGetCurrentPage(ByVal ImageID As Integer) As Integer
        Call resetStatus()
        ' The manager counts pages from 0, and +1 converts to the 1-based page numbers used by the
        ' public methods.
        TiffGetCurrentPage = TorreZoBitmapManager.TiffGetSelectedPage(ImageID) + 1
    End Function

    ''' <summary>
    ''' Selects a page of a multipage tiff file
    ''' </summary>
    ''' <param name="ImageID">Specifies a valid TorreZo image identifier</param>
    ''' <param name="Page">Number of the page to select. Page number starts at 1.</param>
    Public Function TiffSelectPage(ByVal ImageID As Integer, ByVal Page As Integer) As TorreZoStatus
        Call resetStatus()

        ' The license is checked before the format, so InvalidLicense is reported even for an
        ' image of the wrong type.
        If Not CheckLicenseImageProc() Then m_Stat = TorreZoStatus.InvalidLicense : Return m_Stat
        If Not TorreZoBitmapManager.TiffIsMultiBitmapTiff(ImageID) Then
            m_Stat = TorreZoStatus.UnsupportedImageFormat
        Else
            ' Page is 1-based here and the manager takes a 0-based index. Selecting requires only
            ' a multipage TIFF, not an editable one.
            m_Stat = TorreZoBitmapManager.TiffSelectPage(ImageID, Page - 1)
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Checks if the TorreZo image represents a multipage tiff file
    ''' </summary>
    ''' <param name="ImageID">Specifies a valid TorreZo image identifier</param>
    ''' <returns>Boolean value representing True (the TorreZo image represents a multipage tiff file), False (the TorreZo image does not represent a multipage tiff file)</returns>
    Public Function TiffIsMultiPage(ByVal ImageID As Integer) As Boolean
        Call resetStatus()
        TiffIsMultiPage = TorreZoBitmapManager.TiffIsMultiBitmapTiff(ImageID)
    End Function

    ''' <summary>
    ''' The flag is stored inverted, so the field's default False means write access until this is
    ''' called with False.
    ''' </summary>
    Public Sub TiffOpenMultiPageForWrite(WriteAccess As Boolean)
        m_OpenTiffMPAsReadOnly = Not WriteAccess
    End Sub

    ''' <summary>
    ''' Loads a file in memory as a multipage tiff file for edit and creates a TorreZo image that will represents the whole multipage tiff file
    ''' </summary>
    ''' <param name="FilePath">Path of the multipage tiff file that we want to open. Please either specify a full absolute file path or configure beforehand a custom root path using the <see cref="SetCustomRootDirectory">TorreZoImaging.SetCustomRootDirectory(rootdir as String)</see> method.</param>
    ''' <returns>A valid TorreZo Image ID. Upon failure, the returned value is 0. Please check the <see cref="GetStat" /> method for more information.</returns>
    Public Function TiffCreateMultiPageFromFile(ByVal FilePath As String) As Integer
        Return TiffCreateMultiPageFromFile(FilePath, False)
    End Function

    ''' <summary>
    ''' Loads a file in memory as a multipage tiff file for edit and creates a TorreZo image that will represents the whole multipage tiff file
    ''' </summary>
    ''' <param name="FilePath">Path of the multipage tiff file that we want to open. Please either specify a full absolute file path or configure beforehand a custom root path using the <see cref="SetCustomRootDirectory">TorreZoImaging.SetCustomRootDirectory(rootdir as String)</see> method.</param>
    ''' <param name="LoadInMemory">Set this value to True to load the image into the memory and release the file immediately after (recommended for web applications) or False to keep the file opened (faster).</param>
    ''' <returns>A valid TorreZo Image ID. Upon failure, the returned value is 0. Please check the <see cref="GetStat" /> method for more information.</returns>
    Public Function TiffCreateMultiPageFromFile(ByVal FilePath As String, ByVal LoadInMemory As Boolean) As Integer
        ' An empty FilePath opens a Windows Forms file dialog and blocks until it closes, so this
        ' call path needs an interactive desktop session. m_LastPath takes whatever path the
        ' dialog returns.
        Call resetStatus()

        Dim tmpID, ImageID As Integer

        If Not CheckLicenseImageProc() Then m_Stat = TorreZoStatus.InvalidLicense : Return 0

        tmpID = 0

        If FilePath = "" Then
            FilePath = modHelper.SelectOneFileOpenDialog(Nothing, "")
        End If

        m_LastPath = FilePath

        m_Stat = TorreZoBitmapManager.LoadFromFile(tmpID, FilePath, False, False, False, True, False, DocumentFormat.DocumentFormatUNKNOWN, LoadInMemory, False)

        ' Nothing sets an Integer to 0, which is the failure value callers check for.
        ImageID = Nothing

        If m_Stat = TorreZoStatus.OK Then
            ' An image that is already editable is returned as is, without a copy. The caller then
            ' owns tmpID and must dispose it.
            If TiffIsEditableMultiPage(tmpID) Then
                ImageID = tmpID
            Else
                ' Otherwise the loaded image is converted into an editable multipage image. The
                ' loaded one is disposed after the conversion, whether or not it succeeded.
                ImageID = TiffCreateMultiPageFromGdPictureImage(tmpID)
                TorreZoBitmapManager.DisposeImage(tmpID)
            End If
        End If

        Return ImageID
    End Function

    ''' <summary>
    ''' Loads a file in memory (with ICM) as a multipage tiff file for edit and creates a TorreZo image that will represents the whole multipage tiff file
    ''' </summary>
    ''' <param name="FilePath">Path of the multipage tiff file that we want to open. Please either specify a full absolute file path or configure beforehand a custom root path using the <see cref="SetCustomRootDirectory">TorreZoImaging.SetCustomRootDirectory(rootdir as String)</see> method.</param>
    ''' <returns>A valid TorreZo Image ID. Upon failure, the returned value is 0. Please check the <see cref="GetStat" /> method for more information.</returns>
    Public Function TiffCreateMultiPageFromFileICM(ByVal FilePath As String) As Integer
        Return TiffCreateMultiPageFromFileICM(FilePath, False)
    End Function

    ''' <summary>
    ''' Loads a file in memory (with ICM) as a multipage tiff file for edit and creates a TorreZo image that will represents the whole multipage tiff file
    ''' </summary>
    ''' <param name="FilePath">Path of the multipage tiff file that we want to open. Please either specify a full absolute file path or configure beforehand a custom root path using the <see cref="SetCustomRootDirectory">TorreZoImaging.SetCustomRootDirectory(rootdir as String)</see> method.</param>
    ''' <param name="LoadInMemory">Set this value to True to load the image into the memory and release the file immediately after (recommended for web applications) or False to keep the file opened (faster).</param>
    ''' <returns>A valid TorreZo Image ID. Upon failure, the returned value is 0. Please check the <see cref="GetStat" /> method for more information.</returns>
    Public Function TiffCreateMultiPageFromFileICM(ByVal FilePath As String, ByVal LoadInMemory As Boolean) As Integer
        Call resetStatus()

        Dim tmpID, ImageID As Integer

        If Not CheckLicenseImageProc() Then m_Stat = TorreZoStatus.InvalidLicense : Return 0

        tmpID = 0

        If FilePath = "" Then
            FilePath = modHelper.SelectOneFileOpenDialog(Nothing, "")
        End If

        m_LastPath = FilePath

        ' The only difference from TiffCreateMultiPageFromFile is the third argument, True, which
        ' turns on ICM when loading.
        m_Stat = TorreZoBitmapManager.LoadFromFile(tmpID, FilePath, True, False, False, True, False, DocumentFormat.DocumentFormatUNKNOWN, LoadInMemory, False)

        ImageID = Nothing

        If m_Stat = TorreZoStatus.OK Then
            If TiffIsEditableMultiPage(tmpID) Then
                ImageID = tmpID
            Else
                ImageID = TiffCreateMultiPageFromGdPictureImage(tmpID)
                TorreZoBitmapManager.DisposeImage(tmpID)
            End If
        End If

        Return ImageID
    End Function

    ''' <summary>
    ''' Creates a TorreZo image for multipage tiff from a single page TorreZo image
    ''' </summary>
    ''' <param name="ImageID">An integer value specifying a valid TorreZo image identifier</param>
    ''' <returns>The TorreZo image identifier representing the multipage tiff file. Upon failure, returns 0. Please check the <seealso cref="GetStat">GetStat</seealso> method for more information.</returns>
    Public Function TiffCreateMultiPageFromGdPictureImage(ByVal ImageID As Integer) As Integer
        Call resetStatus()
        If Not CheckLicenseImageProc() Then m_Stat = TorreZoStatus.InvalidLicense : Return 0
        ' The function's own return variable is passed as the output argument. If
        ' TiffCreateFromImage writes nothing into it, the function returns 0. The source ImageID
        ' is left alive; callers that no longer need it dispose it, as TiffCreateMultiPageFromFile
        ' does.
        m_Stat = TorreZoBitmapManager.TiffCreateFromImage(ImageID, TiffCreateMultiPageFromGdPictureImage)
    End Function

    ''' <summary>
    ''' Checks if the TorreZo image represents a multipage tiff file that is created by using TorreZoImaging methods.
    ''' </summary>
    ''' <param name="ImageID">Specifies a valid TorreZo image identifier</param>
    ''' <returns>Boolean value representing True (The TorreZo image represents a multipage tiff file that is created by using TorreZoImaging methods.) or False (The TorreZo image does not represent a multipage tiff file that is created by using TorreZoImaging methods.)</returns>
    Public Function TiffIsEditableMultiPage(ByVal ImageID As Integer) As Boolean
        Call resetStatus()
        TiffIsEditableMultiPage = TorreZoBitmapManager.TiffIsEditableMultiBitmapTiff(ImageID)
    End Function

    ''' <summary>
    ''' Appends a page at the end of a multipage tiff file
    ''' </summary>
    ''' <param name="ImageID">Specifies a valid TorreZo image identifier representing the multipage tiff file. The TorreZo image identifier should represent a multipage tiff file that is created by using TorreZoImaging methods.</param>
    ''' <param name="FilePath">Path of the multipage tiff file that we want to open. Please either specify a full absolute file path or configure beforehand a custom root path using the <see cref="SetCustomRootDirectory">TorreZoImaging.SetCustomRootDirectory(rootdir as String)</see> method.</param>
    Public Function TiffAppendPageFromFile(ByVal ImageID As Integer, ByVal FilePath As String) As TorreZoStatus
        Call resetStatus()

        If Not CheckLicenseImageProc() Then m_Stat = TorreZoStatus.InvalidLicense : Return m_Stat

        ' Inserting at page count + 1 puts the page after the last one. For example, a 3-page file
        ' gets the new page at position 4.
        TiffAppendPageFromFile = TiffInsertPageFromFile(ImageID, TiffGetPageCount(ImageID) + 1, FilePath)
    End Function

    ''' <summary>
    ''' Appends a page at the end of a multipage tiff file
    ''' </summary>
    ''' <param name="ImageID">Specifies a valid TorreZo image identifier representing the multipage tiff file. The TorreZo image identifier should represent a multipage tiff file that is created by using TorreZoImaging methods.</param>
    ''' <param name="ImageToAddID">The TorreZo image identifier of the page to append. The TorreZo image identifier should be associated to a TIFF file.</param>
    Public Function TiffAppendPageFromGdPictureImage(ByVal ImageID As Integer, ByVal ImageToAddID As Integer) As TorreZoStatus
        Call resetStatus()

        If Not CheckLicenseImageProc() Then m_Stat = TorreZoStatus.InvalidLicense : Return m_Stat

        TiffAppendPageFromGdPictureImage = TiffInsertPageFromGdPictureImage(ImageID, TiffGetPageCount(ImageID) + 1, ImageToAddID)
    End Function

    ''' <summary>
    ''' Inserts a page inside an existing multipage tiff file
    ''' </summary>
    ''' <param name="ImageID">Specifies a valid TorreZo image identifier representing the multipage tiff file. The TorreZo image identifier should represent a multipage tiff file that is created by using TorreZoImaging methods.</param>
    ''' <param name="Position">Specifies the page position where to insert the new page (1-based index).</param>
    ''' <param name="FilePath">Path of the multipage tiff file that we want to open. Please either specify a full absolute file path or configure beforehand a custom root path using the <see cref="SetCustomRootDirectory">TorreZoImaging.SetCustomRootDirectory(rootdir as String)</see> method.</param>
    Public Function TiffInsertPageFromFile(ByVal ImageID As Integer, ByVal Position As Integer, ByVal FilePath As String) As TorreZoStatus
        Call resetStatus()

        If Not CheckLicenseImageProc() Then m_Stat = TorreZoStatus.InvalidLicense : Return m_Stat

        ' Insert, swap, move and delete require an image created through these methods, as
        ' TiffIsEditableMultiPage reports. Any other image gets UnsupportedImageFormat without
        ' being changed.
        If Not TorreZoBitmapManager.TiffIsEditableMultiBitmapTiff(ImageID) Then
            m_Stat = TorreZoStatus.UnsupportedImageFormat
        Else
            ' Position is passed unchanged, without the -1 that TiffSelectPage applies.
            m_Stat = TorreZoBitmapManager.TiffInsertPageFromFile(ImageID, Position, FilePath, False)
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Inserts a page inside an existing multipage tiff file
    ''' </summary>
    ''' <param name="ImageID">Specifies a valid TorreZo image identifier representing the multipage tiff file. The TorreZo image identifier should represent a multipage tiff file that is created by using TorreZoImaging methods.</param>
    ''' <param name="Position">Specifies the page position where to insert the new page (1-based index).</param>
    ''' <param name="ImageToAddID">The TorreZo image identifier of the page to insert. The TorreZo image identifier should be associated to a TIFF file.</param>
    Public Function TiffInsertPageFromGdPictureImage(ByVal ImageID As Integer, ByVal Position As Integer, ByVal ImageToAddID As Integer) As TorreZoStatus
        Call resetStatus()

        If Not CheckLicenseImageProc() Then m_Stat = TorreZoStatus.InvalidLicense : Return m_Stat

        If Not TorreZoBitmapManager.TiffIsEditableMultiBitmapTiff(ImageID) Then
            m_Stat = TorreZoStatus.UnsupportedImageFormat
        Else
            m_Stat = TorreZoBitmapManager.TiffInsertPageFromImage(ImageID, Position, ImageToAddID)
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Inverts two pages of a multipage tiff file
    ''' </summary>
    ''' <param name="ImageID">Specifies a valid TorreZo image identifier representing the multipage tiff file. The TorreZo image identifier should represent a multipage tiff file that is created by using TorreZoImaging methods.</param>
    ''' <param name="Page1">First page index</param>
    ''' <param name="Page2">Second page index</param>
    Public Function TiffSwapPages(ByVal ImageID As Integer, ByVal Page1 As Integer, ByVal Page2 As Integer) As TorreZoStatus
        Call resetStatus()

        If Not CheckLicenseImageProc() Then m_Stat = TorreZoStatus.InvalidLicense : Return m_Stat

        If Not TorreZoBitmapManager.TiffIsEditableMultiBitmapTiff(ImageID) Then
            m_Stat = TorreZoStatus.UnsupportedImageFormat
        Else
            ' Page1 and Page2 are passed unchanged, without the -1 that TiffSelectPage applies.
            m_Stat = TorreZoBitmapManager.TiffSwapPages(ImageID, Page1, Page2)
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Move a page at a new position inside a multipage tiff file
    ''' </summary>
    ''' <param name="ImageID">Specifies a valid TorreZo image identifier representing the multipage tiff file. The TorreZo image identifier should represent a multipage tiff file that is created by using TorreZoImaging methods.</param>
    ''' <param name="PageNo">Selected page number (1-based index)</param>
    ''' <param name="Destination">Page's new position (1-based index).</param>
    Public Function TiffMovePage(ByVal ImageID As Integer, ByVal PageNo As Integer, ByVal Destination As Integer) As TorreZoStatus
        Call resetStatus()

        If Not CheckLicenseImageProc() Then m_Stat = TorreZoStatus.InvalidLicense : Return m_Stat

        If Not TorreZoBitmapManager.TiffIsEditableMultiBitmapTiff(ImageID) Then
            m_Stat = TorreZoStatus.UnsupportedImageFormat
        Else
            m_Stat = TorreZoBitmapManager.TiffMovePage(ImageID, PageNo, Destination)
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Deletes a page of a multipage tiff file
    ''' </summary>
    ''' <param name="ImageID">Specifies a valid TorreZo image identifier representing the multipage tiff file. The TorreZo image identifier should represent a multipage tiff file that is created by using TorreZoImaging methods.</param>
    ''' <param name="Page">Page index (1-based index)</param>
    Public Function TiffDeletePage(ByVal ImageID As Integer, ByVal Page As Integer) As TorreZoStatus
        Call resetStatus()

        If Not CheckLicenseImageProc() Then m_Stat = TorreZoStatus.InvalidLicense : Return m_Stat

        If Not TorreZoBitmapManager.TiffIsEditableMultiBitmapTiff(ImageID) Then
            m_Stat = TorreZoStatus.UnsupportedImageFormat
        Else
            m_Stat = TorreZoBitmapManager.TiffDeletePage(ImageID, Page)
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Save an image to a multipage tiff file
    ''' </summary>
    ''' <param name="ImageID">Specifies a valid TorreZo image identifier representing the multipage tiff file. The TorreZo image identifier should represent a multipage tiff file that is created by using TorreZoImaging methods.</param>
    ''' <param name="FilePath">Path of the multipage tiff file that we want to save. Please either specify a full absolute file path or configure beforehand a custom root path using the <see cref="SetCustomRootDirectory">TorreZoImaging.SetCustomRootDirectory(rootdir as String)</see> method.</param>
    ''' <param name="Compression">The image compression method to use. Possible values are a combination of values of the <see cref="TiffCompression">TiffCompression Enumeration</see></param>
    Public Function TiffSaveMultiPageToFile(ByVal ImageID As Integer, ByVal FilePath As String, ByVal Compression As TiffCompression) As TorreZoStatus
        Call resetStatus()
        ' 90 is the JPEG quality used when Compression includes JPEG.
        Return TiffSaveMultiPageToFile(ImageID, FilePath, Compression, 90)
    End Function

    ''' <summary>
    ''' Save an image to a multipage tiff file
    ''' </summary>
    ''' <param name="ImageID">Specifies a valid TorreZo image identifier representing the multipage tiff file. The TorreZo image identifier should represent a multipage tiff file that is created by using TorreZoImaging methods.</param>
    ''' <param name="FilePath">Path of the multipage tiff file that we want to save. Please either specify a full absolute file path or configure beforehand a custom root path using the <see cref="SetCustomRootDirectory">TorreZoImaging.SetCustomRootDirectory(rootdir as String)</see> method.</param>
    ''' <param name="Compression">The image compression method to use. Possible values are a combination of values of the <see cref="TiffCompression">TiffCompression Enumeration</see></param>
    ''' <param name="JpegQuality">Image saving quality of JPEG compression in percentage [1;100].</param>
    Public Function TiffSaveMultiPageToFile(ByVal ImageID As Integer, ByVal FilePath As String, ByVal Compression As TiffCompression, ByVal JpegQuality As Integer) As TorreZoStatus
        Call resetStatus()

        If Not CheckLicenseImageProc() Then m_Stat = TorreZoStatus.InvalidLicense : Return m_Stat

        ' Writes an editable multipage image as a whole file. TiffSaveAsMultiPageFile instead
        ' starts an output that stays open for TiffAddToMultiPageFile until
        ' TiffCloseMultiPageFile.
        m_Stat = TorreZoBitmapManager.SaveAsMultiPageTiffFile(ImageID, FilePath, Compression, JpegQuality)
        Return m_Stat
    End Function

    ''' <summary>
    ''' Creates a multipage tiff file from the selected image
    ''' </summary>
    ''' <param name="ImageID">Specifies a valid TorreZo image identifier</param>
    ''' <param name="FilePath">Path of the multipage tiff file that we want to save. Please either specify a full absolute file path or configure beforehand a custom root path using the <see cref="SetCustomRootDirectory">TorreZoImaging.SetCustomRootDirectory(rootdir as String)</see> method.</param>
    ''' <param name="Compression">The image compression method to use. Possible values are a combination of values of the <see cref="TiffCompression">TiffCompression Enumeration</see></param>
    Public Function TiffSaveAsMultiPageFile(ByVal ImageID As Integer, ByVal FilePath As String, ByVal Compression As TiffCompression) As TorreZoStatus
        Call resetStatus()
        Return TiffSaveAsMultiPageFile(ImageID, FilePath, Compression, 90)
    End Function

    ''' <summary>
    ''' Creates a multipage tiff file from the selected image
    ''' </summary>
    ''' <param name="ImageID">Specifies a valid TorreZo image identifier</param>
    ''' <param name="FilePath">Path of the multipage tiff file that we want to save. Please either specify a full absolute file path or configure beforehand a custom root path using the <see cref="SetCustomRootDirectory">TorreZoImaging.SetCustomRootDirectory(rootdir as String)</see> method.</param>
    ''' <param name="Compression">The image compression method to use. Possible values are a combination of values of the <see cref="TiffCompression">TiffCompression Enumeration</see></param>
    ''' <param name="JpegQuality">Image saving quality of JPEG compression in percentage [1;100].</param>
    Public Function TiffSaveAsMultiPageFile(ByVal ImageID As Integer, ByVal FilePath As String, ByVal Compression As TiffCompression, ByVal JpegQuality As Integer) As TorreZoStatus
        Call resetStatus()

        If Not CheckLicenseImageProc() Then m_Stat = TorreZoStatus.InvalidLicense : Return m_Stat

        If TorreZoBitmapManager.IsValidGdPictureImage(ImageID) Then
            ' This only begins the output file. Pages added later with TiffAddToMultiPageFile are
            ' part of it only after TiffCloseMultiPageFile.
            m_Stat = TorreZoBitmapManager.SaveAsMultiPageTiff(ImageID, FilePath, Compression, JpegQuality)
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Adds an image to a multipage tiff file
    ''' </summary>
    ''' <param name="ImageID">The TorreZo image identifier representing the multipage tiff file to append. The TorreZo image identifier should be associated to a TIFF file.</param>
    ''' <param name="ImageToAddID">The TorreZo image identifier to add in the multipage tiff file.</param>
    Public Function TiffAddToMultiPageFile(ByVal ImageID As Integer, ByVal ImageToAddID As Integer) As TorreZoStatus
        Call resetStatus()

        If Not CheckLicenseImageProc() Then m_Stat = TorreZoStatus.InvalidLicense : Return m_Stat

        ' And evaluates both sides. ImageToAddID is checked only for being nonzero, not for being
        ' a valid image.
        If TorreZoBitmapManager.IsValidGdPictureImage(ImageID) And ImageToAddID <> Nothing Then
            m_Stat = TorreZoBitmapManager.AddImageToMultiTiff(ImageID, ImageToAddID)
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Closes a multipage tiff file
    ''' </summary>
    ''' <param name="ImageID">The TorreZo image identifier representing the multipage tiff file to close. The TorreZo image identifier should be associated to a TIFF file.</param>
    Public Function TiffCloseMultiPageFile(ByVal ImageID As Integer) As TorreZoStatus
        Call resetStatus()

        If Not CheckLicenseImageProc() Then m_Stat = TorreZoStatus.InvalidLicense : Return m_Stat

        If TorreZoBitmapManager.IsValidGdPictureImage(ImageID) Then
            m_Stat = TorreZoBitmapManager.CloseMultiTiff(ImageID)
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' No status reset or license check here; TiffMergeFiles does both.
    ''' </summary>
    Public Function TiffMerge2Files(ByVal FilePath1 As String, ByVal FilePath2 As String, ByVal FileDest As String, ByVal Compression As TiffCompression) As TorreZoStatus
        Return TiffMergeFiles(New String() {FilePath1, FilePath2}, FileDest, Compression)
    End Function

    ''' <summary>
    ''' Merges the listed files, in order, into one TIFF at FileDest. Every page of every input is
    ''' first written to its own temporary file; FilesIn keeps those files in page order and
    ''' FilesOUT lists the ones to delete at the end. The destination is then built by starting a
    ''' multipage output with the first temporary file and appending the rest one by one.
    ''' Compression is applied only in that final save.
    ''' </summary>
    Public Function TiffMergeFiles(ByVal FilePath() As String, ByVal FileDest As String, ByVal Compression As TiffCompression) As TorreZoStatus
        Dim c, n, PageCount, FirstID, o, Count As Integer
        Dim FilesIn(0) As String
        Dim FilesOUT(0) As String
        Dim TifftoMerge As String
        Call resetStatus()

        If Not CheckLicenseImageProc() Then m_Stat = TorreZoStatus.InvalidLicense : Return m_Stat

        n = 0
        Count = 0
        ' At this point PageCount is the number of array entries, not pages. For an empty array
        ' UBound is -1, so PageCount is 0 and the FileNotFound status stops all later stages.
        PageCount = UBound(FilePath) - LBound(FilePath) + 1
        If PageCount <= 0 Then m_Stat = TorreZoStatus.FileNotFound

        ' VB evaluates a For upper bound once, on entry. Reassigning PageCount inside the loops
        ' below does not change how many times either loop runs.
        For c = 1 To PageCount
            ' A blank or Nothing entry ends the list: the entries after it are ignored instead of
            ' reported. Trim and Len treat Nothing as "", so a Nothing entry also ends the list.
            ' For example, {"a.tif", "", "b.tif"} merges only a.tif.
            If Len(Trim(FilePath(LBound(FilePath) + c - 1))) > 0 Then
                ' Existence is checked on the path resolved through GetFullPath, so relative paths
                ' follow the custom root directory. Load below receives the path as given. One
                ' missing file stops the merge before anything is loaded or written.
                If Not File.Exists(modHelper.GetFullPath(FilePath(LBound(FilePath) + c - 1))) Then m_Stat = TorreZoStatus.FileNotFound : Exit For
            Else
                PageCount = c - 1
                Exit For
            End If
        Next c

        If m_Stat = TorreZoStatus.OK Then
            For c = 1 To PageCount
                ' After a failure inside the page loop, this line stops the file loop on its next
                ' pass, after the current source image has been disposed.
                If Not m_Stat = TorreZoStatus.OK Then Exit For
                FirstID = 0
                m_Stat = TorreZoBitmapManager.LoadFromFile(FirstID, FilePath(LBound(FilePath) + c - 1), False, False, True, True, False, DocumentFormat.DocumentFormatUNKNOWN, False, False)
                If Not m_Stat = TorreZoStatus.OK Then Exit For
                ' PageCount is reused here for the page count of the current file. It is set to 0
                ' first, so a file for which TiffGetPageCount reports nothing keeps 0 and is then
                ' treated as a single page.
                PageCount = 0
                TorreZoBitmapManager.TiffGetPageCount(FirstID, PageCount)
                If PageCount < 1 Then PageCount = 1
                For o = 1 To PageCount

                    n = n + 1
                    ' FilesIn grows by one slot per page, so FilesIn(n - 1) is always the slot for
                    ' the page being handled. For example, two 3-page files give n = 6 and slots 0
                    ' to 5.
                    ReDim Preserve FilesIn(n - 1)

                    If m_Stat = TorreZoStatus.OK Then
                        ' A one-page source is written whole as a temporary PNG, without selecting
                        ' a page. A page of a multipage source is selected and written as a
                        ' temporary LZW TIFF. Both forms are lossless, so the only lossy step can
                        ' be the final Compression.
                        If PageCount = 1 Then
                            FilesIn(n - 1) = modHelper.GetNewTmpFile(True)
                            m_Stat = GdiplusGlobals.SaveAsPNG(FirstID, FilesIn(n - 1))

                            ' Exit For leaves only the page loop. The file loop stops at its
                            ' status check on the next pass.
                            If Not m_Stat = TorreZoStatus.OK Then Exit For
                            Count = Count + 1
                            ReDim Preserve FilesOUT(Count - 1)
                            FilesOUT(Count - 1) = FilesIn(n - 1)

                        Else
                            ' o is 1-based, and TiffSelectPage subtracts one itself.
                            ' TiffSelectPage also rejects images that are not multipage, which is
                            ' why it is only reached when PageCount is above 1.
                            m_Stat = TiffSelectPage(FirstID, o)

                            If m_Stat = TorreZoStatus.OK Then
                                TifftoMerge = modHelper.GetNewTmpFile(True)
                                m_Stat = SaveAsTIFF(FirstID, TifftoMerge, TiffCompression.TiffCompressionLZW)
                                If m_Stat = TorreZoStatus.OK Then
                                    FilesIn(n - 1) = TifftoMerge
                                    Count = Count + 1
                                    ReDim Preserve FilesOUT(Count - 1)
                                    FilesOUT(Count - 1) = TifftoMerge
                                End If
                            End If
                        End If
                    End If
                Next
                ' Each source image is released as soon as its pages are written out, so at most
                ' one input file is held open at a time.
                TorreZoBitmapManager.DisposeImage(FirstID)
            Next c
        End If
        If m_Stat = TorreZoStatus.OK Then
            ' The first temporary page opens the destination. SaveAsMultiPageTiff starts the
            ' output file, AddImageToMultiTiff extends it, and CloseMultiTiff finishes it, in that
            ' order.
            m_Stat = TorreZoBitmapManager.LoadFromFile(FirstID, FilesIn(0), False, False, True, True, False, DocumentFormat.DocumentFormatUNKNOWN, False, False)

            If m_Stat = TorreZoStatus.OK Then
                ' c is free once the loops are done. It now holds the destination image, because
                ' FirstID is reused for each page being appended.
                c = FirstID
                m_Stat = TorreZoBitmapManager.SaveAsMultiPageTiff(FirstID, FileDest, Compression, 90)
                If m_Stat = TorreZoStatus.OK Then
                    ' This loop appends FilesIn(1) to FilesIn(n - 1). FilesIn(0) is already the
                    ' first page of the output.
                    For o = 1 To n - 1
                        If m_Stat = TorreZoStatus.OK Then
                            m_Stat = TorreZoBitmapManager.LoadFromFile(FirstID, FilesIn(o), False, False, True, True, False, DocumentFormat.DocumentFormatUNKNOWN, False, False)
                            If m_Stat = TorreZoStatus.OK Then
                                m_Stat = TorreZoBitmapManager.AddImageToMultiTiff(c, FirstID)
                                ' Each appended page is disposed right after being added, so only
                                ' the destination and one page are in memory.
                                TorreZoBitmapManager.DisposeImage(FirstID)
                            End If
                        End If
                    Next o
                End If

                ' Close the MultiPage Tiff Image
                TorreZoBitmapManager.CloseMultiTiff(c)
                ' Dispose this TorreZo Image
                TorreZoBitmapManager.DisposeImage(c)
            End If
        End If

        ' Cleanup runs whatever the status is. Only temporary files that were written successfully
        ' are listed in FilesOUT, so the input files are never deleted.
        For o = 1 To Count
            Try
                ' Delete errors are swallowed per file, so one locked temporary file does not keep
                ' the others from being removed.
                If File.Exists(FilesOUT(o - 1)) Then File.Delete(FilesOUT(o - 1))
            Catch
            End Try
        Next o

        Return m_Stat

    End Function

    ''' <summary>
    ''' FilesList is split on commas only. Paths that contain commas cannot be passed this way.
    ''' Spaces around the commas stay part of the paths, and an empty item such as in "a.tif,,b.tif"
    ''' ends the list after a.tif.
    ''' </summary>
    Public Function TiffMergeFileList(ByVal FilesList As String, ByVal FileDest As String, ByVal Compression As TiffCompression) As TorreZoStatus
        Dim PageList() As String
        Call resetStatus()
        PageList = Split(FilesList, ",")
        ' The return value is not used because TiffMergeFiles leaves the same status in m_Stat.
        TiffMergeFiles(PageList, FileDest, Compression)

        Return m_Stat

    End Function

#End Region

#Region "JBIG2 MultiPage"
    ''' <summary>
    ''' Save an image to a multipage jbig2 file
    ''' </summary>
    ''' <param name="ImageID">Specifies a valid TorreZo image identifier representing the multipage jbig2 file. The TorreZo image identifier should represent a JBIG2 file.</param>
    ''' <param name="FilePath">Path of the multipage JBIG2 file that we want to save.</param>
    ''' <remarks>The number of images in the multipage JBIG2 file is dynamic depending on the number of images added through the <see cref="JBIG2AddToMultiPageFile">JBIG2AddToMultiPageFile</see> method.</remarks>
    Public Function JBIG2SaveAsMultiPageFile(ByVal ImageID As Integer, ByVal FilePath As String) As TorreZoStatus
        ' Starts a multipage JBIG2 output written directly to FilePath and adds ImageID as its
        ' first page. The encoder handle is attached to ImageID, so later JBIG2AddToMultiPageFile
        ' and JBIG2CloseMultiPageFile calls must pass this same ImageID.
        Dim jb2Img As IntPtr
        Call resetStatus()

        ' Only this call checks the JBIG2 license. Adding and closing rely on the handle attached
        ' here.
        If Not CheckLicenseJbig2(True) Then m_Stat = TorreZoStatus.InvalidLicense : Return m_Stat

        jb2Img = JBIG2ENCODER_NewImage(15874528, FilePath, -1)

        ' For an IntPtr, Nothing is IntPtr.Zero, so this tests whether the encoder returned a
        ' handle.
        If Not jb2Img = Nothing Then
            AddPageToJB2Img(ImageID, jb2Img)
            ' AddPageToJB2Img is a Sub and reports only through m_Stat. The handle is attached
            ' only if the first page was added; otherwise it is ended here so it is not left open
            ' with no owner.
            If m_Stat = TorreZoStatus.OK Then
                TorreZoBitmapManager.JB2AttachMultiPageImgOutput(ImageID, jb2Img)
            Else
                JBIG2ENCODER_EndImage(jb2Img)
            End If
        Else
            m_Stat = TorreZoStatus.CanNotCreateFile
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Adds an image to a multipage jbig2 file
    ''' </summary>
    ''' <param name="ImageID">The TorreZo image identifier representing the multipage jbig2 file to append. The TorreZo image identifier should be associated to a JBIG2 file.</param>
    ''' <param name="ImageToAddID">The TorreZo image identifier to add in the multipage jbig2 file.</param>
    Public Function JBIG2AddToMultiPageFile(ByVal ImageID As Integer, ByVal ImageToAddID As Integer) As TorreZoStatus
        Dim jb2ImgHandle As IntPtr
        Call resetStatus()

        ' No license check here: a nonzero handle attached by JBIG2SaveAsMultiPageFile is the only
        ' requirement. ImageToAddID may have any bit depth; AddPageToJB2Img converts a copy.
        jb2ImgHandle = TorreZoBitmapManager.JB2GetAttachedMultiPageImgOutput(ImageID)

        ' If this TorreZo Image is a valid one
        If Not jb2ImgHandle = Nothing Then
            AddPageToJB2Img(ImageToAddID, jb2ImgHandle)
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If

        ' Return the status
        Return m_Stat

    End Function

    ''' <summary>
    ''' Closes a multipage jbig2 file
    ''' </summary>
    ''' <param name="ImageID">The TorreZo image identifier representing the multipage jbig2 file to close. The TorreZo image identifier should be associated to a JBIG2 file.</param>
    Public Function JBIG2CloseMultiPageFile(ByVal ImageID As Integer) As TorreZoStatus
        Dim jb2ImgHandle As IntPtr
        Call resetStatus()

        ' Get the attached Multi Page output of this TorreZo Image
        jb2ImgHandle = TorreZoBitmapManager.JB2GetAttachedMultiPageImgOutput(ImageID)

        ' If this TorreZo Image is a valid one
        If Not jb2ImgHandle = Nothing Then
            ' Finish saving the Multi Page output
            If JBIG2ENCODER_EndImage(jb2ImgHandle) <> 0 Then m_Stat = TorreZoStatus.InvalidParameter
            ' Remove the TorreZo attribute
            TorreZoBitmapManager.JB2AttachMultiPageImgOutput(ImageID, IntPtr.Zero)
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If
        ' Return the status
        Return m_Stat
    End Function

    ''' <summary>
    ''' Checks if the TorreZo image represents a multipage JBIG2 file
    ''' </summary>
    ''' <param name="ImageID">Specifies a valid TorreZo image identifier</param>
    ''' <returns>Boolean value representing True (the TorreZo image represents a multipage JBIG2 file), False (the TorreZo image does not represent a multipage JBIG2 file)</returns>
    Public Function JBIG2IsMultiPage(ByVal ImageID As Integer) As Boolean
        Call resetStatus()
        JBIG2IsMultiPage = TorreZoBitmapManager.JB2IsMultiBitmapJB2(ImageID)
    End Function

    ''' <summary>
    ''' Selects a page of a multipage jbig2 file
    ''' </summary>
    ''' <param name="ImageID">Specifies a valid TorreZo image identifier</param>
    ''' <param name="Page">Number of the page to select. Page number starts at 1.</param>
    Public Function JBIG2SelectPage(ByVal ImageID As Integer, ByVal Page As Integer) As TorreZoStatus
        Call resetStatus()

        If Not CheckLicenseImageProc() Then m_Stat = TorreZoStatus.InvalidLicense : Return m_Stat
        If Not TorreZoBitmapManager.JB2IsMultiBitmapJB2(ImageID) Then
            m_Stat = TorreZoStatus.UnsupportedImageFormat
        Else
            m_Stat = TorreZoBitmapManager.JB2SelectPage(ImageID, Page - 1)
        End If
        Return m_Stat
    End Function

    ''' <summary>
    ''' Gets the number of pages of a multipage JBIG2 file
    ''' </summary>
    ''' <param name="ImageID">Specifies a valid TorreZo image identifier</param>
    ''' <returns>The number of pages. Upon failure, a value of -1 is returned. Please check the <see cref="GetStat" /> method for more information.</returns>
    Public Function JBIG2GetPageCount(ByVal ImageID As Integer) As Integer
        Dim PageCount As Integer
        Call resetStatus()

        ' PageCount starts at 0, so it has a defined value even if JB2GetPageCount does not set
        ' it. Any error is reported only through m_Stat.
        PageCount = 0

        m_Stat = TorreZoBitmapManager.JB2GetPageCount(ImageID, PageCount)

        Return PageCount
    End Function

    ' Add a new image as page at the end of a multipage jbig2 file
    Private Sub AddPageToJB2Img(ByVal ImageID As Integer, ByVal jb2img As IntPtr)
        ' Appends ImageID to the open encoder as one page. The encoder is fed 1bpp bits only. Any
        ' other bit depth is converted on a clone, so the caller's image is never changed.
        Dim CurImageID As Integer
        Dim mustDispose As Boolean
        Call resetStatus()

        CurImageID = ImageID
        mustDispose = False
        ' If the bitdepth of the Image is Not 1bpp,
        If GetBitDepth(ImageID) <> 1 Then
            ' Create a new TorreZo Image with a 1bpp bitdepth
            mustDispose = True
            CurImageID = CreateClonedGdPictureImageI(ImageID)
            ' The conversion runs only if the clone was created, because
            ' CreateClonedTorreZoImageI reports through m_Stat.
            If m_Stat = TorreZoStatus.OK Then ConvertTo1BppAT(CurImageID)
        Else
            CurImageID = ImageID
        End If
        ' Now that the image has a 1bpp bitdepth, add it to the multipage
        If m_Stat = TorreZoStatus.OK Then
            ' A nonzero result from JBIG2ENCODER_AppendPage is reported as InvalidParameter. The
            ' stride is passed with the bits so that padded rows are read correctly.
            If JBIG2ENCODER_AppendPage(jb2img, GetBits(CurImageID), GetWidth(CurImageID), GetHeight(CurImageID), GetStride(CurImageID), GetVerticalResolution(CurImageID), GetHorizontalResolution(CurImageID)) <> 0 Then m_Stat = TorreZoStatus.InvalidParameter
        End If
        ' If a temporary TorreZo Image was created, destroy it
        If mustDispose Then
            ' The clone is disposed whether or not the append worked, so failed appends do not
            ' leave temporary images behind.
            TorreZoBitmapManager.DisposeImage(CurImageID)
        End If
    End Sub

#End Region

#Region "PDF"

    ''' <summary>
    ''' Returns a Rights flag
    ''' </summary>
    ''' <param name="CanPrint">If True, the user can print to a representation from which a faithful digital copy of the PDF content could be generated. When this is False, printing is restricted to a low-level printing of the document.</param>
    ''' <param name="CanModify">If True, the user can modify the contents of the document by operations other than those controlled by the other bit values.</param>
    ''' <param name="CanCopy">If True, the user can extract text and graphics from the document, including through accessibility devices.</param>
    ''' <param name="CanAddNotes">If True, the user can add or modify text annotations, fill in interactive form fields, and, if the CanModify bit is also True, create or modify interactive form fields (including signature fields).</param>
    ''' <param name="CanFillFields">If True, the user must set this flag to True for accessibility of the document to be enabled to visually impaired persons.</param>
    ''' <param name="CanCopyAccess">If True, the user can extract text and graphics from the document, including through accessibility devices.</param>
    ''' <param name="CanAssemble">The user can insert, rotate, or delete pages and create bookmarks or thumbnail images, even if the CanModify bit is False.</param>
    ''' <param name="CanPrintFull">If True, the user can print a faithful digital copy of the document to a representation of the document, even if the CanPrint bit is True.</param>
    Public Function PdfCreateRights(ByVal CanPrint As Boolean, ByVal CanModify As Boolean, ByVal CanCopy As Boolean, ByVal CanAddNotes As Boolean, ByVal CanFillFields As Boolean, ByVal CanCopyAccess As Boolean, ByVal CanAssemble As Boolean, ByVal CanPrintFull As Boolean) As PdfRight
        ' Builds the PdfRight mask for the encrypting SaveAsPDF and SaveAsPDFOCR overloads. The
        ' mask always starts with PdfRightCanView, and each True argument ORs in its own flag. For
        ' example, CanPrint and CanCopy True with the rest False gives CanView Or CanPrint Or
        ' CanCopy.
        Call resetStatus()
        PdfCreateRights = CType(PdfRight.PdfRightCanView, PdfRight)
        If CanPrint Then PdfCreateRights = CType(PdfCreateRights Or PdfRight.PdfRightCanPrint, PdfRight)
        If CanModify Then PdfCreateRights = CType(PdfCreateRights Or PdfRight.PdfRightCanModify, PdfRight)
        If CanCopy Then PdfCreateRights = CType(PdfCreateRights Or PdfRight.PdfRightCanCopy, PdfRight)
        If CanAddNotes Then PdfCreateRights = CType(PdfCreateRights Or PdfRight.PdfRightCanAddNotes, PdfRight)
        If CanFillFields Then PdfCreateRights = CType(PdfCreateRights Or PdfRight.PdfRightCanFillFields, PdfRight)
        If CanCopyAccess Then PdfCreateRights = CType(PdfCreateRights Or PdfRight.PdfRightCanCopyAccess, PdfRight)
        If CanAssemble Then PdfCreateRights = CType(PdfCreateRights Or PdfRight.PdfRightCanAssemble, PdfRight)
        If CanPrintFull Then PdfCreateRights = CType(PdfCreateRights Or PdfRight.PdfRightCanPrintFull, PdfRight)
    End Function

    ''' <summary>
    ''' Save an image to a PDF file
    ''' </summary>
    ''' <param name="ImageID">Specifies a valid TorreZo image identifier</param>
    ''' <param name="FilePath">Path of the PDF file that we want to save. Please either specify a full absolute file path or configure beforehand a custom root path using the <see cref="SetCustomRootDirectory">TorreZoImaging.SetCustomRootDirectory(rootdir as String)</see> method.</param>
    ''' <param name="PDFA">Should be set to True to generate a PDF/A-1b compliant document or False otherwise</param>
    ''' <param name="Title">The title of the document</param>
    ''' <param name="Author">The author of the document</param>
    ''' <param name="Subject">The subject of the document</param>
    ''' <param name="Keywords">The keywords associated to the document</param>
    ''' <param name="Creator">The program that created the PDF document</param>
    Public Function SaveAsPDF(ByVal ImageID As Integer, ByVal FilePath As String, ByVal PDFA As Boolean, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String) As TorreZoStatus
        Call resetStatus()
        ' Encryption is off and rights are undefined in this overload, so PDFA can be honored.
        Return SaveAsPDFInternal(ImageID, Nothing, FilePath, PDFA, Title, Author, Subject, Keywords, Creator, PdfEncryption.PdfEncryptionNone, PdfRight.PdfRightUndefined, "", "")
    End Function

    ''' <summary>
    ''' Save an image to a PDF file
    ''' </summary>
    ''' <param name="ImageID">Specifies a valid TorreZo image identifier</param>
    ''' <param name="PDFStream">A stream that will be used to generate the PDF document.</param>
    ''' <param name="PDFA">Should be set to True to generate a PDF/A-1b compliant document or False otherwise</param>
    ''' <param name="Title">The title of the document</param>
    ''' <param name="Author">The author of the document</param>
    ''' <param name="Subject">The subject of the document</param>
    ''' <param name="Keywords">The keywords associated to the document</param>
    ''' <param name="Creator">The program that created the PDF document</param>
    Public Function SaveAsPDF(ByVal ImageID As Integer, ByVal PDFStream As System.IO.Stream, ByVal PDFA As Boolean, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String) As TorreZoStatus
        Call resetStatus()
        Return SaveAsPDFInternal(ImageID, PDFStream, "", PDFA, Title, Author, Subject, Keywords, Creator, PdfEncryption.PdfEncryptionNone, PdfRight.PdfRightUndefined, "", "")
    End Function

    ''' <summary>
    ''' Save an image to a PDF file
    ''' </summary>
    ''' <param name="ImageID">Specifies a valid TorreZo image identifier</param>
    ''' <param name="FilePath">Path of the PDF file that we want to save. Please either specify a full absolute file path or configure beforehand a custom root path using the <see cref="SetCustomRootDirectory">TorreZoImaging.SetCustomRootDirectory(rootdir as String)</see> method.</param>
    ''' <param name="Title">The title of the document</param>
    ''' <param name="Author">The author of the document</param>
    ''' <param name="Subject">The subject of the document</param>
    ''' <param name="Keywords">The keywords associated to the document</param>
    ''' <param name="Creator">The program that created the PDF document</param>
    ''' <param name="Encryption">The encryption method to use. Possible values are Accessible through the <see cref="PdfEncryption">PdfEncryption Enumeration</see></param>
    ''' <param name="Rights">The properties allowed on the PDF file. Possible values can be build throught the <seealso cref="PdfCreateRights">PdfCreateRights function</seealso></param>
    ''' <param name="UserPassword">The password that will give access to the PDF file. <see langword="Set this value to null" /> to let any PDF reader to open this document.</param>
    ''' <param name="OwnerPassword">The password that give full access to the PDF file. <see langword="Set this value to null" /> to let any PDF reader to set this document as full-access.</param>
    Public Function SaveAsPDF(ByVal ImageID As Integer, ByVal FilePath As String, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String, ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As TorreZoStatus
        Call resetStatus()
        ' PDFA is forced to False because this overload can encrypt.
        Return SaveAsPDFInternal(ImageID, Nothing, FilePath, False, Title, Author, Subject, Keywords, Creator, Encryption, Rights, UserPassword, OwnerPassword)
    End Function

    ''' <summary>
    ''' Save an image to a PDF file
    ''' </summary>
    ''' <param name="ImageID">Specifies a valid TorreZo image identifier</param>
    ''' <param name="PDFStream">A stream that will be used to generate the PDF document.</param>
    ''' <param name="Title">The title of the document</param>
    ''' <param name="Author">The author of the document</param>
    ''' <param name="Subject">The subject of the document</param>
    ''' <param name="Keywords">The keywords associated to the document</param>
    ''' <param name="Creator">The program that created the PDF document</param>
    ''' <param name="Encryption">The encryption method to use. Possible values are Accessible through the <see cref="PdfEncryption">PdfEncryption Enumeration</see></param>
    ''' <param name="Rights">The properties allowed on the PDF file. Possible values can be build throught the <seealso cref="PdfCreateRights">PdfCreateRights function</seealso></param>
    ''' <param name="UserPassword">The password that will give access to the PDF file. <see langword="Set this value to null" /> to let any PDF reader to open this document.</param>
    ''' <param name="OwnerPassword">The password that give full access to the PDF file. <see langword="Set this value to null" /> to let any PDF reader to set this document as full-access.</param>
    Public Function SaveAsPDF(ByVal ImageID As Integer, ByVal PDFStream As System.IO.Stream, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String, ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As TorreZoStatus
        Call resetStatus()
        Return SaveAsPDFInternal(ImageID, PDFStream, "", False, Title, Author, Subject, Keywords, Creator, Encryption, Rights, UserPassword, OwnerPassword)
    End Function

    ''' <summary>
    ''' Shared by all SaveAsPDF overloads. A non-Nothing StreamOut takes priority, and FilePath is
    ''' used only when there is no stream. A save dialog appears only when both are missing. The
    ''' public overloads pass either PDFA with no encryption or encryption with PDFA False. PDF/A-1
    ''' does not allow encryption, so the two are never combined.
    ''' </summary>
    Private Function SaveAsPDFInternal(ByVal ImageID As Integer, ByVal StreamOut As System.IO.Stream, ByVal FilePath As String, ByVal PDFA As Boolean, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String, ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As TorreZoStatus
        Call resetStatus()

        If Not CheckLicensePdfExport() Then m_Stat = TorreZoStatus.InvalidLicense : Return m_Stat

        If TorreZoBitmapManager.IsValidGdPictureImage(ImageID) Then
            ' we open a File dialog if no destination is specified
            If StreamOut Is Nothing And FilePath = "" Then FilePath = modHelper.SaveOneFileOpenDialog(Nothing, "PDF|*.pdf")
            ' we save the last path
            m_LastPath = FilePath
            ' Using disposes the document even if an exception is thrown. CloseDocument below runs
            ' only on the normal path, including after PdfErrorAddingImage.
            Using PDF As New TorreZoPDF
                ' JPEG quality is fixed at 90 for this export. It is set before NewPDF_Internal
                ' creates the document.
                PDF.SetJpegQuality(90)
                PDF.NewPDF_Internal(PDFA, False)

                PDF.SetTitle(Title)
                PDF.SetAuthor(Author)
                PDF.SetSubject(Subject)
                PDF.SetKeyWords(Keywords)
                PDF.SetCreator(Creator)
                ' An empty result means the image was not added. Saving is then skipped and the
                ' status stays PdfErrorAddingImage.
                If PDF.AddImageFromGdPictureImage(ImageID, False, True) = "" Then m_Stat = TorreZoStatus.PdfErrorAddingImage
                If m_Stat = TorreZoStatus.OK Then
                    If Not StreamOut Is Nothing Then
                        ' The save methods take one Boolean per right, so the Rights bit mask is
                        ' split flag by flag. For example, Rights = PdfRightCanView Or
                        ' PdfRightCanPrint gives True only for the print argument. The stream and
                        ' file saves get the same rights arguments and differ in what comes after.
                        m_Stat = PDF.SaveToStream_Internal(StreamOut, Encryption, UserPassword, OwnerPassword, (Rights And PdfRight.PdfRightCanPrint) <> 0, (Rights And PdfRight.PdfRightCanCopy) <> 0, (Rights And PdfRight.PdfRightCanModify) <> 0, (Rights And PdfRight.PdfRightCanAddNotes) <> 0, (Rights And PdfRight.PdfRightCanFillFields) <> 0, (Rights And PdfRight.PdfRightCanCopyAccess) <> 0, (Rights And PdfRight.PdfRightCanAssemble) <> 0, (Rights And PdfRight.PdfRightCanPrintFull) <> 0, False)
                    Else
                        ' When a stream was used, m_LastPath was set to the empty FilePath above,
                        ' not to any earlier path.
                        m_Stat = PDF.SaveToFile_Internal(FilePath, Encryption, UserPassword, OwnerPassword, (Rights And PdfRight.PdfRightCanPrint) <> 0, (Rights And PdfRight.PdfRightCanCopy) <> 0, (Rights And PdfRight.PdfRightCanModify) <> 0, (Rights And PdfRight.PdfRightCanAddNotes) <> 0, (Rights And PdfRight.PdfRightCanFillFields) <> 0, (Rights And PdfRight.PdfRightCanCopyAccess) <> 0, (Rights And PdfRight.PdfRightCanAssemble) <> 0, (Rights And PdfRight.PdfRightCanPrintFull) <> 0, False, False)
                    End If
                End If
                PDF.CloseDocument()
            End Using
        Else
            m_Stat = TorreZoStatus.InvalidParameter
        End If

        Return m_Stat
    End Function

    ''' <summary>
    ''' Save a searchable text PDF file
    ''' </summary>
    ''' <param name="ImageID">Specifies a valid TorreZo image identifier</param>
    ''' <param name="PDFStream">A stream that will be used to generate the PDF document.</param>
    ''' <param name="DictionaryPath">Path to an existing dictionary. Set this parameter to "" to use the built-in English dictionary</param>
    ''' <param name="CharWhiteList">The white list of the Optical Character Recognition. Set this parameter to "" to use the default available characters.</param>
    ''' <param name="PDFA">Should be set to True to generate a PDF/A-1b compliant document or False otherwise</param>
    ''' <param name="Title">The title of the document</param>
    ''' <param name="Author">The author of the document</param>
    ''' <param name="Subject">The subject of the document</param>
    ''' <param name="Keywords">The keywords associated to the document</param>
    ''' <param name="Creator">The program that created the PDF document</param>
    ''' <returns>Returns a string that contains the recognized text.</returns>
    Public Function SaveAsPDFOCR(ByVal ImageID As Integer, ByVal PDFStream As System.IO.Stream, ByVal Dictionary As String, ByVal DictionaryPath As String, ByVal CharWhiteList As String, ByVal PDFA As Boolean, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String) As String
        Call resetStatus()
        ' The stream overloads pass "" as FilePath, so the shared implementation writes to the
        ' stream.
        Return SaveAsPDFOCR(ImageID, PDFStream, "", Dictionary, DictionaryPath, CharWhiteList, PDFA, Title, Author, Subject, Keywords, Creator, PdfEncryption.PdfEncryptionNone, PdfRight.PdfRightUndefined, "", "")
    End Function

    ''' <summary>
    ''' Save a searchable text PDF file
    ''' </summary>
    ''' <param name="ImageID">Specifies a valid TorreZo image identifier</param>
    ''' <param name="PDFStream">A stream that will be used to generate the PDF document.</param>
    ''' <param name="Dictionary">The name of a custom dictionary: "English", "French", "Italian" or "Spanish". Alternatively, you can specify a custom dictionnary in the xml format. This parameter is used only if the DictionaryPath parameter is set to an empty string "".</param>
    ''' <param name="DictionaryPath">Path to an existing dictionary. Set this parameter to "" to use the built-in English dictionary</param>
    ''' <param name="CharWhiteList">The white list of the Optical Character Recognition. Set this parameter to "" to use the default available characters.</param>
    ''' <param name="Title">The title of the document</param>
    ''' <param name="Author">The author of the document</param>
    ''' <param name="Subject">The subject of the document</param>
    ''' <param name="Keywords">The keywords associated to the document</param>
    ''' <param name="Creator">The program that created the PDF document</param>
    ''' <param name="Encryption">The encryption method to use. Possible values are Accessible through the <see cref="PdfEncryption">PdfEncryption Enumeration</see></param>
    ''' <param name="Rights">The properties allowed on the PDF file. Possible values can be build throught the <seealso cref="PdfCreateRights">PdfCreateRights function</seealso></param>
    ''' <param name="UserPassword">The password that will give access to the PDF file. <see langword="Set this value to null" /> to let any PDF reader to open this document.</param>
    ''' <param name="OwnerPassword">The password that give full access to the PDF file. <see langword="Set this value to null" /> to let any PDF reader to set this document as full-access.</param>
    ''' <returns>Returns a string that contains the recognized text.</returns>
    ''' <remarks>To perform an accurate recognition, please specify the correct language parameter. For other languages than English, please sets the dictionary.</remarks>
    Public Function SaveAsPDFOCR(ByVal ImageID As Integer, ByVal PDFStream As System.IO.Stream, ByVal Dictionary As String, ByVal DictionaryPath As String, ByVal CharWhiteList As String, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String, ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As String
        Call resetStatus()
        ' PDFA is forced to False because this overload can encrypt.
        Return SaveAsPDFOCR(ImageID, PDFStream, "", Dictionary, DictionaryPath, CharWhiteList, False, Title, Author, Subject, Keywords, Creator, Encryption, Rights, UserPassword, OwnerPassword)
    End Function

    ''' <summary>
    ''' Save a searchable text PDF file
    ''' </summary>
    ''' <param name="ImageID">Specifies a valid TorreZo image identifier</param>
    ''' <param name="FilePath">Path of the PDF file that we want to save. Please either specify a full absolute file path or configure beforehand a custom root path using the <see cref="SetCustomRootDirectory">TorreZoImaging.SetCustomRootDirectory(rootdir as String)</see> method.</param>
    ''' <param name="Dictionary">The name of a custom dictionary: "English", "French", "Italian" or "Spanish". Alternatively, you can specify a custom dictionnary in the xml format. This parameter is used only if the DictionaryPath parameter is set to an empty string "".</param>
    ''' <param name="DictionaryPath">Path to an existing dictionary. Set this parameter to "" to use the built-in English dictionary</param>
    ''' <param name="CharWhiteList">The white list of the Optical Character Recognition. Set this parameter to "" to use the default available characters.</param>
    ''' <param name="PDFA">Should be set to True to generate a PDF/A-1b compliant document or False otherwise</param>
    ''' <param name="Title">The title of the document</param>
    ''' <param name="Author">The author of the document</param>
    ''' <param name="Subject">The subject of the document</param>
    ''' <param name="Keywords">The keywords associated to the document</param>
    ''' <param name="Creator">The program that created the PDF document</param>
    ''' <returns>Returns a string that contains the recognized text.</returns>
    ''' <remarks>To perform an accurate recognition, please specify the correct language parameter. For other languages than English, please sets the dictionary.</remarks>
    Public Function SaveAsPDFOCR(ByVal ImageID As Integer, ByVal FilePath As String, ByVal Dictionary As String, ByVal DictionaryPath As String, ByVal CharWhiteList As String, ByVal PDFA As Boolean, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String) As String
        Call resetStatus()
        ' Nothing is passed as the stream, so FilePath is used and an empty FilePath leads to the
        ' save dialog.
        Return SaveAsPDFOCR(ImageID, Nothing, FilePath, Dictionary, DictionaryPath, CharWhiteList, PDFA, Title, Author, Subject, Keywords, Creator, PdfEncryption.PdfEncryptionNone, PdfRight.PdfRightUndefined, "", "")
    End Function

    ''' <summary>
    ''' Save a searchable text PDF file
    ''' </summary>
    ''' <param name="ImageID">Specifies a valid TorreZo image identifier</param>
    ''' <param name="FilePath">Path of the PDF file that we want to save. Please either specify a full absolute file path or configure beforehand a custom root path using the <see cref="SetCustomRootDirectory">TorreZoImaging.SetCustomRootDirectory(rootdir as String)</see> method.</param>
    ''' <param name="Dictionary">The name of a custom dictionary: "English", "French", "Italian" or "Spanish". Alternatively, you can specify a custom dictionnary in the xml format. This parameter is used only if the DictionaryPath parameter is set to an empty string "".</param>
    ''' <param name="DictionaryPath">Path to an existing dictionary. Set this parameter to "" to use the built-in English dictionary</param>
    ''' <param name="CharWhiteList">The white list of the Optical Character Recognition. Set this parameter to "" to use the default available characters.</param>
    ''' <param name="Title">The title of the document</param>
    ''' <param name="Author">The author of the document</param>
    ''' <param name="Subject">The subject of the document</param>
    ''' <param name="Keywords">The keywords associated to the document</param>
    ''' <param name="Creator">The program that created the PDF document</param>
    ''' <param name="Encryption">The encryption method to use. Possible values are Accessible through the <see cref="PdfEncryption">PdfEncryption Enumeration</see></param>
    ''' <param name="Rights">The properties allowed on the PDF file. Possible values can be build throught the <seealso cref="PdfCreateRights">PdfCreateRights function</seealso></param>
    ''' <param name="UserPassword">The password that will give access to the PDF file. <see langword="Set this value to null" /> to let any PDF reader to open this document.</param>
    ''' <param name="OwnerPassword">The password that give full access to the PDF file. <see langword="Set this value to null" /> to let any PDF reader to set this document as full-access.</param>
    ''' <returns>Returns a string that contains the recognized text.</returns>
    ''' <remarks>To perform an accurate recognition, please specify the correct language parameter. For other languages than English, please sets the dictionary.</remarks>
    Public Function SaveAsPDFOCR(ByVal ImageID As Integer, ByVal FilePath As String, ByVal Dictionary As String, ByVal DictionaryPath As String, ByVal CharWhiteList As String, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String, ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As String
        Call resetStatus()
        ' PDFA is forced to False because this overload can encrypt.
        Return SaveAsPDFOCR(ImageID, Nothing, FilePath, Dictionary, DictionaryPath, CharWhiteList, False, Title, Author, Subject, Keywords, Creator, Encryption, Rights, UserPassword, OwnerPassword)
    End Function

#End Region

End Class
