Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.IO

Partial Public Class GdPictureImaging

    ''' <summary>
    ''' Acquires one image through a file transfer and leaves it at FilePath. The driver writes to a
    ''' temporary file, which is then copied to FilePath and deleted. Every exit path sets m_Stat
    ''' before returning, including the license, version and state failures, so the field always
    ''' holds the result of the last call.
    ''' </summary>
    Public Function TwainAcquireToFile(FilePath As String, HANDLE As IntPtr) As TorreZoStatus

        If Not CheckLicenseTwain() Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return m_Stat
        End If

        If EnableGdTWAIN() Then

            ' A source must already be open. Below that state the call returns BadTwainState
            ' before the unlock or transfer-mode settings are applied, so those settings are left
            ' as they were.
            If TwainGetState() < TwainStatus.TWAIN_SOURCE_OPEN Then
                m_Stat = TorreZoStatus.BadTwainState
                Return m_Stat
            End If

            ' Receives the native handle returned by the acquire call. It is released only on the
            ' branch where no file transfer took place.
            Dim Stat As IntPtr
            Dim NewFilePath As String

            'set unlocking codes
            GDTWAIN_Unlock(12543, 69, 13343, 1343)

            'force file transfer
            GDTWAIN_SetTransferMode(1)

            m_TwainFilePath = GetNewTmpFile()

            ' The path handed to the driver is capped at 255 characters. A 300-character temporary
            ' path keeps only its first 255 characters, so a long temporary folder gives a
            ' truncated and different file name.
            If Len(m_TwainFilePath) > 255 Then
                m_TwainFilePath = Mid(m_TwainFilePath, 1, 255)
            End If

            NewFilePath = m_TwainFilePath
            GDTWAIN_SetFilePathTransfer(NewFilePath)

            ' The outcome is read afterwards from GDTWAIN_LastTransferMode,
            ' GDTWAIN_UserClosedSource and GDTWAIN_XferFail, not from the handle returned here.
            Stat = GDTWAIN_AcquireNative(HANDLE)

            ' Transfer mode 1 was requested before acquiring; TwainIsFileTransferModeAvailable
            ' treats the same value as TWSX_FILE. If the source ran any other kind of transfer, no
            ' file is expected: the handle returned by the acquire is freed and
            ' TwainInvalidTransferMode is returned.
            If GDTWAIN_LastTransferMode = 1 Then

                ' The order of these checks matters. A user closing the source is reported as
                ' TwainTransferCanceled even if the transfer also flagged a failure.
                If GDTWAIN_UserClosedSource <> 0 Then
                    ' Source UI closed
                    m_Stat = TorreZoStatus.TwainTransferCanceled
                Else
                    If GDTWAIN_XferFail <> 0 Then
                        ' Transfer error
                        m_Stat = TorreZoStatus.TwainTransferError
                    Else
                        ' Get file path
                        m_TwainFilePath = PtrToStr(GDTWAIN_GetFilePathTransfer) & "_"
                        ' The file checked here is the path GDTWAIN reports back with "_"
                        ' appended, not the path set before acquiring. If either naming changes,
                        ' the existence check fails and every acquisition ends in TwainError even
                        ' when the scan worked.
                        If File.Exists(m_TwainFilePath) Then
                            ' Any exception from the copy or the delete is swallowed. A copy
                            ' that did not throw and FilePath existing afterwards decide
                            ' between OK and TwainError.
                            Dim Copied As Boolean = False
                            Try
                                FileCopy(m_TwainFilePath, FilePath)
                                Copied = True
                            Catch
                            End Try
                            ' The temporary file is deleted whether or not the copy threw.
                            Try
                                Kill(m_TwainFilePath)
                            Catch
                            End Try
                            ' Success requires a completed copy and FilePath existing after it.
                            If Copied AndAlso File.Exists(FilePath) Then
                                m_Stat = TorreZoStatus.OK
                            Else
                                m_Stat = TorreZoStatus.TwainError
                            End If
                        Else
                            m_Stat = TorreZoStatus.TwainError
                        End If
                    End If
                End If
            Else
                If Stat <> Nothing Then GlobalFree(Stat)
                m_Stat = TorreZoStatus.TwainInvalidTransferMode
            End If

        Else
            m_Stat = TorreZoStatus.WrongGdTwainVersion
        End If

        Return m_Stat

    End Function

    ''' <summary>
    ''' Starts a TWAIN log file. All subsequent TWAIN operations are logged in the specified file to help identifying any issues.
    ''' </summary>
    ''' <param name="LogPath">Full path to the log file.</param>
    ''' <returns>True if succeeded, otherwise False.</returns>
    Public Function TwainLogStart(LogPath As String) As Boolean
        ' AndAlso skips GDTWAIN_StartLog when GdTWAIN cannot be enabled. Only a native result of
        ' exactly 1 counts as success.
        Return EnableGdTWAIN() AndAlso GDTWAIN_StartLog(LogPath) = 1
    End Function

    ''' <summary>
    ''' Stops the generation of the current TWAIN Log.
    ''' </summary>
    Public Sub TwainLogStop()
        GDTWAIN_StopLog()
    End Sub

    ''' <summary>
    ''' Saves the configuration of the TWAIN source in use. This function allows a user to restore the settings of his source through TorreZoImaging.TwainLoadConfiguration.
    ''' </summary>
    ''' <param name="FilePath">Full path where the configuration of the TWAIN source should be saved.</param>
    ''' <returns>True if succeeded, otherwise False.</returns>
    Public Function TwainSaveConfiguration(FilePath As String) As Boolean
        Dim Stat As Boolean = False
        If EnableGdTWAIN() Then
            ' Only a native result of exactly 1 counts as success.
            Stat = GDTWAIN_GetCustomDSDataToFile(FilePath) = 1
        End If
        Return Stat
    End Function

    ''' <summary>
    ''' Restores the configuration of the TWAIN source in use. To do so, please specify a valid configuration file previously saved through TorreZoImaging.TwainSaveConfiguration.
    ''' </summary>
    ''' <param name="FilePath">Full path of the configuration file to load.</param>
    ''' <returns>True if succeeded, otherwise False.</returns>
    Public Function TwainLoadConfiguration(FilePath As String) As Boolean
        Dim Stat As Boolean = True
        If EnableGdTWAIN() Then
            ' Only a native result of exactly 1 counts as success.
            Stat = GDTWAIN_SetCustomDSDataFromFile(FilePath) = 1
        Else
            Stat = False
        End If
        Return Stat
    End Function

    ''' <summary>
    ''' Ends the data source and changes the session status from the Source Open to the Source Manager Loaded state. Called after all pending transfers have been ended (see the TorreZoImaging.TwainEndAllXfers function).
    ''' </summary>
    ''' <returns>True if successful, otherwise False.</returns>
    Public Function TwainCloseSource() As Boolean
        Dim Stat As Boolean
        Dim hParent As IntPtr
        If EnableGdTWAIN() Then
            ' The source manager is unloaded right after closing the source, whether or not the
            ' close succeeded. hParent is never assigned, so IntPtr.Zero is passed. The return
            ' value reflects only the source close.
            If GDTWAIN_CloseSource() = 1 Then Stat = True
            TwainUnloadSourceManager(hParent)
        Else
            Stat = False
        End If
        Return Stat
    End Function

    ''' <summary>
    ''' Closes the source manager. Do not call TorreZoImaging.TwainCloseSource or any other data source-related function with the specified parent window handle.
    ''' </summary>
    ''' <param name="HANDLE">A parent window handle of type HWND. This window is made "temporarily disabled" (with calls to EnableWindow(hParent, 0) and EnableWindow(hParent, 1)) while the Source Manager is open. Pass an HWND of zero for invisible operation; in this case you must call Acquire with 'hParent="0"'. This parameter must be set to zero if run from a thread other than the Windows main thread. Windows UI must run from the main thread to avoid unexpected behavior.</param>
    ''' <returns>True if successful, otherwise False.</returns>
    Public Function TwainCloseSourceManager(HANDLE As IntPtr) As Boolean
        If EnableGdTWAIN() Then
            TwainCloseSourceManager = GDTWAIN_CloseSourceManager(HANDLE) = 1
        Else
            TwainCloseSourceManager = False
        End If
    End Function

    ''' <summary>
    ''' Specifies whether TorreZoImaging.TwainAcquire or TorreZoImaging.TwainAcquireToFile leave the source open after the acquisition has completed or close the connection to the source after each acquisition.
    ''' </summary>
    ''' <param name="AutoSourceClose">When <b>True</b> (default), TwainAcquire* methods always close a source once acquisition has completed.
    '''  When <b>False</b>, the source is left open after an acquisition is completed. You should see TwainEndAllXfers in documentation to properly end transfers before calling TwainCloseSource or TwainCloseSourceManager.
    '''  </param>
    Public Sub TwainSetAutoSourceClose(AutoSourceClose As Boolean)
        If EnableGdTWAIN() Then
            ' The Boolean is passed as 1 or 0.
            GDTWAIN_AutoSourceClose(IIf(AutoSourceClose, 1, 0))
        End If
    End Sub

    ''' <summary>
    ''' Disables (hides) the source user interface. This command should be called from a state 5 to a state 4, while a source is enabled and to be closed.
    ''' </summary>
    ''' <returns>True if successful, otherwise False.</returns>
    Public Function TwainDisableSource() As Boolean
        If EnableGdTWAIN() Then
            TwainDisableSource = GDTWAIN_DisableSource() = 1
        Else
            TwainDisableSource = False
        End If
    End Function

    ''' <summary>
    ''' Sets up or cancels duplex capability. This is a convenient call for real or virtual experiments and how-tos.
    ''' <para>Note: (1) You may optionally call TwainIsDuplexEnabled to check whether the source driver supports duplex or not. Consult TWAIN_SDK_RefCard when used as a reference guide.
    '''  (2) This function does the equivalent of setting CAP_DUPLEXENABLED as TWON_ONEVALUE with the current value. This behaviour prevents the user from being able to set a new value. If needed, please use GDTWAIN_SetCapOneValue(CAP_DUPLEXENABLED, 4, Value) instead.</para>
    ''' </summary>
    ''' <param name="Duplex">Specify true to set full color duplex, false to disable this option.</param>
    ''' <returns>True if successful, otherwise False.</returns>
    Public Function TwainEnableDuplex(Duplex As Boolean) As Boolean
        If EnableGdTWAIN() Then
            ' The Boolean is passed as 1 or 0. Only a native result of exactly 1 counts as
            ' success.
            TwainEnableDuplex = GDTWAIN_EnableDuplex(IIf(Duplex, 1, 0)) = 1
        Else
            TwainEnableDuplex = False
        End If
    End Function

    ''' <summary>
    ''' Passes major and minor version number, the country id of the country application is running in, language id of application language. In addition, provides a manufacturer name, product family, and name.
    ''' <para>Note: Please call this version early in your application flow, before calling any TWAIN function through TorreZoImaging.</para>
    ''' </summary>
    ''' <param name="MajorNumVersion">Major number of the version.</param>
    ''' <param name="MinorNumVersion">Minor number of the version.</param>
    ''' <param name="LanguageID">ID of the language (see TwainLanguage member).</param>
    ''' <param name="CountryID">Id of the country (see TwainCountry member).</param>
    ''' <param name="VersionInfo">Any text that your application will present as the version of the software. TWAIN applications are encouraged to present the version information to the user in an “About Box”.</param>
    ''' <param name="CompanyName">The name of the Manufacturer or Software Company. TWAIN programs are encouraged to place this information on the “About Box”.</param>
    ''' <param name="ProductFamily">The product family of software this application belongs to. This information is for TWAIN software it is encouraged to be placed on the “About Box ”.</param>
    ''' <param name="ProductName">The name of the software application. TWAIN applications are encouraged to place their software product name in the title bar and in the “About Box”.</param>
    Public Sub TwainSetApplicationInfo(MajorNumVersion As Integer, MinorNumVersion As Integer, LanguageID As TwainLanguage, CountryID As TwainCountry, VersionInfo As String, CompanyName As String, ProductFamily As String, ProductName As String)
        If EnableGdTWAIN() Then
            ' Registration happens only before the source is enabled. In later states the call
            ' does nothing and reports nothing.
            If TwainGetState() < TwainStatus.TWAIN_SOURCE_ENABLED Then
                GDTWAIN_RegisterApp(MajorNumVersion, MinorNumVersion, LanguageID, CountryID, VersionInfo, CompanyName, ProductFamily, ProductName)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Tests if the data source has been closed since a TwainAcquire function has been called. Can be used to test whether the "CANCEL" button has been pressed during the acquisition.
    ''' </summary>
    ''' <returns>True if the source has been closed, otherwise False.</returns>
    Public Function TwainUserClosedSource() As Boolean
        Return EnableGdTWAIN() AndAlso GDTWAIN_UserClosedSource() = 1
    End Function

    ''' <summary>
    ''' Tests if the last transfer has failed. This function is useful during a memory / file transfer in native or DIB mode, within a loop able to scan a batch of pages.
    ''' </summary>
    ''' <returns>True if the last transfer failed, otherwise False.</returns>
    Public Function TwainLastXferFail() As Boolean
        Return EnableGdTWAIN() AndAlso GDTWAIN_XferFail() = 1
    End Function

    ''' <summary>
    ''' Tells the source that the application will no longer accept data for all pending transfers. Used when acquiring a batch of different sheets, usually with an Autoincrement supported on the current source. This function should be called when a sequence of Autoincrement scanning returns an error, which may mean the source reached its page count limit.
    ''' </summary>
    ''' <returns>True if successful, otherwise False.</returns>
    Public Function TwainEndAllXfers() As Boolean
        Dim Stat As Boolean
        Stat = GDTWAIN_AbortAllPendingXfers = 1
        Return Stat
    End Function

    ''' <summary>
    ''' Tells the source that the application will no longer accept data for the current transfer. Used when acquiring a batch of different sheets, usually with an Autoincrement supported on the current source. This function should be called when Autoincrement returns a sheet error for a specified sheet only, and is still deemed able to keep on scanning the next sheets.
    ''' <para>Note: For feeders which autoincrement the image file path internally by naming the files with a numeric incremental convention (in GDTWAIN, e.g., "Document1.bmp", "Document2.bmp", etc.), it must be assumed that the source will automatically autoincrement for you. In such a case, the subsequent call to TwainAcquire*** will also increment the file path to one unit.
    ''' 
    ''' In contrast, there are some source drivers which look into the current file path while you start the next new scanning session by a specific call to GDTWAIN_AcquireFile. Therefore, we suggest by symmetry to also replace TorreZoImaging.TwainAcquire* by a set of GDTWAIN file path handler, e.g.,
    '''  
    ''' ===========================<br/>
    ''' 'Error on sheet n-1.<br/>
    ''' xferstat = TorreZoImaging.TwainEndXfer()<br/>
    ''' Dim Folder as string<br/>
    ''' Dim Prefix as string<br/>
    ''' Dim Number as Integer<br/>
    ''' Dim Digits as Integer<br/>
    ''' Dim SetArchivableFileFlag as boolean<br/>
    ''' 'set new current file path (same number)<br/>
    ''' GDTWAIN_SetCurrentAutoFilePath1<br/><br/>(Folder, Prefix, Number, Digits, SetArchivableFileFlag)<br/>
    ''' 'start new acquire transfer<br/>
    ''' GDTWAIN_AcquireFile(0)<br/>
    ''' ===========================</para>
    ''' </summary>
    ''' <returns>True if successful, otherwise False.</returns>
    Public Function TwainEndXfer() As Boolean
        Dim Stat As Boolean
        Stat = GDTWAIN_EndXfer = 1
        Return Stat
    End Function

    ''' <summary>
    ''' Get the total number of supported image file formats by this source.
    ''' </summary>
    ''' <returns>The total number of supported image file formats.</returns>
    Public Function TwainGetAvailableImageFileFormatCount() As Integer
        Dim Write As Integer = 0
        If EnableGdTWAIN() Then
            Write = GDTWAIN_LoadCapValuesN(CType(TwainCapabilities.ICAP_IMAGEFILEFORMAT, Integer), 1)
        End If
        Return Write
    End Function

    ''' <summary>
    ''' Get the available image file format according to its index.
    ''' </summary>
    ''' <param name="Number">A value larger than 0 and lesser or equal to the return value of TorreZoImaging.TwainGetAvailableImageFileFormatCount.</param>
    ''' <returns>The available image file format.</returns>
    Public Function TwainGetAvailableImageFileFormatNo(Number As Integer) As TwainImageFileFormats
        ' Number is 1-based: 1 reads index 0 of the freshly loaded list. The list is reloaded on
        ' every call, so reading all N entries loads the capability N times. When Number is out of
        ' range or GdTWAIN is unavailable, Stat stays -1 and is cast to TwainImageFileFormats as
        ' is.
        Dim possibility As Integer = 0
        Dim Stat As Double = -1
        If EnableGdTWAIN() Then
            possibility = GDTWAIN_LoadCapValuesN(CType(TwainCapabilities.ICAP_IMAGEFILEFORMAT, Integer), 1)
        End If
        If possibility >= Number And Number > 0 Then
            Stat = GDTWAIN_GetCapValueFromIdx(Number - 1)
        End If
        Return CType(CInt(Stat), TwainImageFileFormats)
    End Function

    ''' <summary>
    ''' Sets the image file format for an acquisition.
    ''' <para>Note: The image file format must be shown as an available image file format in your user interface or the value retrieved through TorreZoImaging.GetAvailableImageFileFormatNo.</para>
    ''' </summary>
    ''' <param name="ImageFileFormat">The desired image file format (See TorreZo.TwainImageFileFormats).</param>
    ''' <returns>True if the image file format applied correctly, otherwise False.</returns>
    Public Function TwainSetImageFileFormat(ImageFileFormat As TwainImageFileFormats) As Boolean
        ' The item type is queried from the source on every call, so the value is encoded the way
        ' the source reports it, for example FIX32.
        Dim Cap As TwainCapabilities = TwainCapabilities.ICAP_IMAGEFILEFORMAT
        Dim ItemType As TwainItemTypes = TwainGetCapItemType(Cap)
        Return TwainSetCapCurrentNumeric(Cap, ItemType, ImageFileFormat)
    End Function

    ''' <summary>
    ''' Gets the current image file format.
    ''' </summary>
    ''' <returns>The current image file format.</returns>
    Public Function TwainGetImageFileFormat() As TwainImageFileFormats
        Dim value As TwainImageFileFormats = TwainImageFileFormats.TWFF_UNSUPPORTED
        Dim tempValue As Double
        If TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_IMAGEFILEFORMAT, tempValue) Then
            value = CType(CInt(tempValue), TwainImageFileFormats)
        End If

        Return value
    End Function


    ''' <summary>
    ''' Sets the data value that the source will use to reduce the bit depth of the acquired image. For example, a bit depth of 8 is reduced to 1 bit when the source is grayscale and the data value is TWBR_THRESHOLD. If the source is color, bit depth is converted from 24 bits to 8 bits if the data value is TWBR_GRAY.
    ''' <para>Note: Please make sure that the CAP_AUTOMATICBORDERDETECTION capability is set to False.
    ''' 
    ''' Also, before using this function, TwainGetAvailableBitDepthCount must be called to determine which values are acceptable.</para>
    ''' </summary>
    ''' <param name="BitDepthReduction">Value acceptable to the source.</param>
    ''' <returns>True if succeeded, otherwise False.</returns>
    Public Function TwainSetBitDepthReduction(BitDepthReduction As TwainBitDepthReduction) As Boolean
        ' The item type is read from the source so the value is encoded to match it.
        Dim Cap As TwainCapabilities = TwainCapabilities.ICAP_BITDEPTHREDUCTION
        Dim ItemType As TwainItemTypes = TwainGetCapItemType(Cap)
        Return TwainSetCapCurrentNumeric(Cap, ItemType, BitDepthReduction)
    End Function

    ''' <summary>
    ''' Gets the data value that the source uses to reduce the bit depth of the acquired image.
    ''' </summary>
    ''' <returns>The bit depth reduction value.</returns>
    Public Function TwainGetBitDepthReduction() As TwainBitDepthReduction
        Dim value As TwainBitDepthReduction = TwainBitDepthReduction.TWBR_UNSUPPORTED
        Dim tempValue As Double
        If TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_BITDEPTHREDUCTION, tempValue) Then
            value = CType(CInt(tempValue), TwainBitDepthReduction)
        End If

        Return value
    End Function

    ''' <summary>
    ''' Sets the type of data compression to be use on acquired images to save space.
    ''' <para>Note: The compression format should be shown as an available compression format in your user interface or the value retrieved through TorreZoImaging.TwainGetAvailableCompressionNo.</para>
    ''' </summary>
    ''' <param name="Compression">The type of data compression to apply (See TorreZo.TwainCompression).</param>
    ''' <returns>True if the compression format applied correctly, otherwise False.</returns>
    Public Function TwainSetCompression(Compression As TwainCompression) As Boolean
        Dim Cap As TwainCapabilities = TwainCapabilities.ICAP_COMPRESSION
        Dim ItemType As TwainItemTypes = TwainGetCapItemType(Cap)
        Return TwainSetCapCurrentNumeric(Cap, ItemType, Compression)
    End Function

    ''' <summary>
    ''' Gets the current type of data compression for this source.
    ''' </summary>
    ''' <returns>The type of data compression (See TorreZo.TwainCompression).</returns>
    Public Function TwainGetCompression() As TwainCompression
        Dim value As TwainCompression = TwainCompression.TWCP_UNSUPPORTED
        Dim tempValue As Double
        If TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_COMPRESSION, tempValue) Then
            value = CType(CInt(tempValue), TwainCompression)
        End If
        Return value
    End Function

    ''' <summary>
    ''' Gets the number of compression formats supported by this source.
    ''' </summary>
    ''' <returns>The number of compression formats supported by this source.</returns>
    Public Function TwainGetAvailableCompressionCount() As Integer
        Dim possibility As Integer = 0
        If EnableGdTWAIN() Then
            possibility = GDTWAIN_LoadCapValuesN(CType(TwainCapabilities.ICAP_COMPRESSION, Integer), 1)
        End If
        Return possibility
    End Function

    ''' <summary>
    ''' Gets the compression format according to its index.
    ''' </summary>
    ''' <param name="Number">A value larger than 0 and lesser or equal to the return value of TorreZoImaging.TwainGetAvailableCompressionCount.</param>
    ''' <returns>An acceptable data compression value.</returns>
    Public Function TwainGetAvailableCompressionNo(Number As Integer) As TwainCompression
        ' Number is 1-based and the list is reloaded on each call. Out of range, -1 is cast to
        ' TwainCompression.
        Dim possibility As Integer = 0
        Dim Stat As Double = -1
        If EnableGdTWAIN() Then
            possibility = GDTWAIN_LoadCapValuesN(CType(TwainCapabilities.ICAP_COMPRESSION, Integer), 1)
        End If
        If possibility >= Number And Number > 0 Then
            Stat = GDTWAIN_GetCapValueFromIdx(Number - 1)
        End If
        Return CType(CInt(Stat), TwainCompression)
    End Function

    ''' <summary>
    ''' Gets the total number of brightness levels supported by this source.
    ''' </summary>
    ''' <returns>The number of brightness levels supported by this source.</returns>
    Public Function TwainGetAvailableBrightnessCount() As Integer
        Dim possibility As Integer = 0
        If EnableGdTWAIN() Then
            possibility = GDTWAIN_LoadCapValuesN(CType(TwainCapabilities.ICAP_BRIGHTNESS, Integer), 1)
        End If
        Return possibility
    End Function

    ''' <summary>
    ''' Gets the brightness level according to its index.
    ''' </summary>
    ''' <param name="Number">A value larger than 0 and lesser or equal to the return value of TorreZoImaging.TwainGetAvailableBrightnessCount.</param>
    ''' <returns>An acceptable brightness level.</returns>
    Public Function TwainGetAvailableBrightnessNo(Number As Integer) As Double
        ' Out of range or when GdTWAIN is unavailable, 0 is returned, which cannot be told apart
        ' from a real brightness level of 0.
        Dim Stat As Double
        Dim possibility As Integer = 0
        If EnableGdTWAIN() Then
            possibility = GDTWAIN_LoadCapValuesN(CType(TwainCapabilities.ICAP_BRIGHTNESS, Integer), 1)
        End If
        If possibility >= Number And Number > 0 Then
            Stat = GDTWAIN_GetCapValueFromIdx(Number - 1)
        End If
        Return Stat
    End Function

    ''' <summary>
    ''' Gets the total number of contrast levels supported by this source.
    ''' </summary>
    ''' <returns>The number of contrast levels supported by this source.</returns>
    Public Function TwainGetAvailableContrastCount() As Integer
        Dim possibility As Integer = 0
        If EnableGdTWAIN() Then
            possibility = GDTWAIN_LoadCapValuesN(CType(TwainCapabilities.ICAP_CONTRAST, Integer), 1)
        End If
        Return possibility
    End Function

    ''' <summary>
    ''' Gets the contrast level according to its index.
    ''' </summary>
    ''' <param name="Number">A value larger than 0 and lesser or equal to the return value of TorreZoImaging.TwainGetAvailableContrastCount.</param>
    ''' <returns>An acceptable contrast level.</returns>
    Public Function TwainGetAvailableContrastNo(Number As Integer) As Double
        ' Out of range or when GdTWAIN is unavailable, 0 is returned, which cannot be told apart
        ' from a real contrast level of 0.
        Dim Stat As Double
        Dim possibility As Integer = 0
        If EnableGdTWAIN() Then
            possibility = GDTWAIN_LoadCapValuesN(CType(TwainCapabilities.ICAP_CONTRAST, Integer), 1)
        End If
        If possibility >= Number And Number > 0 Then
            Stat = GDTWAIN_GetCapValueFromIdx(Number - 1)
        End If
        Return Stat
    End Function

    ''' <summary>
    ''' Gets the total number of bit depth values supported by the scanner.
    ''' <para>Note: This function is useful when you want to retrieve the images acquired natively.</para>
    ''' </summary>
    ''' <returns>The number of Bit Depth values supported by this source.</returns>
    Public Function TwainGetAvailableBitDepthCount() As Integer
        Dim possibility As Integer = 0
        If EnableGdTWAIN() Then
            possibility = GDTWAIN_LoadCapValuesN(CType(TwainCapabilities.ICAP_BITDEPTH, Integer), 1)
        End If
        Return possibility
    End Function

    ''' <summary>
    ''' Gets the bit depth value according to its index.
    ''' <para>Note: This function is useful when you want to retrieve the images acquired natively.</para>
    ''' </summary>
    ''' <param name="Number">A value larger than 0 and lesser or equal to the return value of TorreZoImaging.TwainGetAvailableBitDepthCount.</param>
    ''' <returns>An acceptable bit depth value.</returns>
    Public Function TwainGetAvailableBitDepthNo(Number As Integer) As Integer
        ' Number is 1-based. Out of range, 0 is returned. Values are rounded with CInt.
        Dim possibility As Integer = 0
        Dim Stat As Integer = 0
        If EnableGdTWAIN() Then
            possibility = GDTWAIN_LoadCapValuesN(CType(TwainCapabilities.ICAP_BITDEPTH, Integer), 1)
        End If
        If possibility >= Number And Number > 0 Then
            Stat = CInt(GDTWAIN_GetCapValueFromIdx(Number - 1))
        End If
        Return Stat
    End Function

    ''' <summary>
    ''' Gets the total number of Pixel Type numbers supported by the scanner.
    ''' <para>Note: This function is useful when you want to retrieve the images acquired natively.</para>
    ''' </summary>
    ''' <returns>The number of Pixel Types values supported by this source.</returns>
    Public Function TwainGetAvailablePixelTypeCount() As Integer
        Dim possibility As Integer = 0
        If EnableGdTWAIN() Then
            possibility = GDTWAIN_LoadCapValuesN(CType(TwainCapabilities.ICAP_PIXELTYPE, Integer), 1)
        End If
        Return possibility
    End Function

    ''' <summary>
    ''' Gets the pixel type according to its index.
    ''' <para>Note: This function is useful when you want to retrieve the images acquired natively.</para>
    ''' </summary>
    ''' <param name="Number">A value larger than 0 and lesser or equal to the return value of TorreZoImaging.TwainGetAvailablePixelTypeCount.</param>
    ''' <returns>The pixel type value.</returns>
    Public Function TwainGetAvailablePixelTypeNo(Number As Integer) As TwainPixelType
        ' Number is 1-based. Out of range, 0 is cast to TwainPixelType.
        Dim possibility As Integer = 0
        Dim Stat As Integer
        If EnableGdTWAIN() Then
            possibility = GDTWAIN_LoadCapValuesN(CType(TwainCapabilities.ICAP_PIXELTYPE, Integer), 1)
        End If
        If possibility >= Number And Number > 0 Then
            Stat = CInt(GDTWAIN_GetCapValueFromIdx(Number - 1))
        End If
        Return CType(Stat, TwainPixelType)
    End Function

    ''' <summary>
    ''' Gets the total number of X resolution levels supported by this source.
    ''' </summary>
    ''' <returns>The number of X resolution levels supported by this source.</returns>
    Public Function TwainGetAvailableXResolutionCount() As Integer
        Dim possibility As Integer = 0
        If EnableGdTWAIN() Then
            possibility = GDTWAIN_LoadCapValuesN(CType(TwainCapabilities.ICAP_XRESOLUTION, Integer), 1)
        End If
        Return possibility
    End Function

    ''' <summary>
    ''' Gets the X resolution level according to its index.
    ''' </summary>
    ''' <param name="Number">A value larger than 0 and lesser or equal to the return value of TorreZoImaging.TwainGetAvailableXResolutionCount.</param>
    ''' <returns>An acceptable X resolution level.</returns>
    Public Function TwainGetAvailableXResolutionNo(Number As Integer) As Integer
        ' Number is 1-based. Out of range, 0 is returned. Fractional resolutions are rounded with
        ' CInt.
        Dim possibility As Integer = 0
        Dim Stat As Integer
        If EnableGdTWAIN() Then
            possibility = GDTWAIN_LoadCapValuesN(CType(TwainCapabilities.ICAP_XRESOLUTION, Integer), 1)
        End If
        If possibility >= Number And Number > 0 Then
            Stat = CInt(GDTWAIN_GetCapValueFromIdx(Number - 1))
        End If
        Return Stat
    End Function

    ''' <summary>
    ''' Gets the total number of Y resolution levels supported by this source.
    ''' </summary>
    ''' <returns>The number of Y resolution levels supported by this source.</returns>
    Public Function TwainGetAvailableYResolutionCount() As Integer
        Dim possibility As Integer = 0
        If EnableGdTWAIN() Then
            possibility = GDTWAIN_LoadCapValuesN(CType(TwainCapabilities.ICAP_YRESOLUTION, Integer), 1)
        End If
        Return possibility
    End Function

    ''' <summary>
    ''' Gets the Y resolution level according to its index.
    ''' </summary>
    ''' <param name="Number">A value larger than 0 and lesser or equal to the return value of TorreZoImaging.TwainGetAvailableYResolutionCount.</param>
    ''' <returns>An acceptable Y resolution level.</returns>
    Public Function TwainGetAvailableYResolutionNo(Number As Integer) As Integer
        ' Number is 1-based. Out of range, 0 is returned. Fractional resolutions are rounded with
        ' CInt.
        Dim possibility As Integer = 0
        Dim Stat As Integer
        If EnableGdTWAIN() Then
            possibility = GDTWAIN_LoadCapValuesN(CType(TwainCapabilities.ICAP_YRESOLUTION, Integer), 1)
        End If
        If possibility >= Number And Number > 0 Then
            Stat = CInt(GDTWAIN_GetCapValueFromIdx(Number - 1))
        End If
        Return Stat
    End Function

    ''' <summary>
    ''' Gets the total number of values supported by this source for a specific type of cap.
    ''' </summary>
    ''' <param name="Cap">The TwainCapabilities of the cap value to query.</param>
    ''' <returns>The number of cap values supported by this source.</returns>
    Public Function TwainGetAvailableCapValuesCount(Cap As TwainCapabilities) As Integer
        Dim possibility As Integer = 0
        If EnableGdTWAIN() Then
            ' The caps listed here are loaded as strings and all others as numbers. The count
            ' therefore matches TwainGetAvailableCapValueNoString for these caps and
            ' TwainGetAvailableCapValueNoNumeric for the rest.
            If Cap = TwainCapabilities.ICAP_HALFTONES Or Cap = TwainCapabilities.CAP_AUTHOR Or Cap = TwainCapabilities.CAP_CAPTION Or Cap = TwainCapabilities.CAP_TIMEDATE Or Cap = TwainCapabilities.CAP_DEVICETIMEDATE Or Cap = TwainCapabilities.CAP_PRINTERSTRING Or Cap = TwainCapabilities.CAP_PRINTERSUFFIX Or Cap = TwainCapabilities.CAP_SERIALNUMBER Or Cap = TwainCapabilities.ICAP_HALFTONES Then
                possibility = GDTWAIN_LoadCapValuesS(CType(Cap, Integer), 1)
            Else
                possibility = GDTWAIN_LoadCapValuesN(CType(Cap, Integer), 1)
            End If
        End If
        Return possibility
    End Function

    ''' <summary>
    ''' Gets the cap value according to its index.
    ''' </summary>
    ''' <param name="Cap">The TwainCapabilities of the cap value to query.</param>
    ''' <param name="Number">A value larger than 0 and lesser or equal to the return value of TorreZoImaging.TwainGetAvailableCapValuesCount.</param>
    ''' <returns>An acceptable cap value.</returns>
    Public Function TwainGetAvailableCapValueNoNumeric(Cap As TwainCapabilities, Number As Integer) As Double
        ' The list is always loaded numerically here, whatever the cap's type. Out of range, 0 is
        ' returned.
        Dim Stat As Double
        Dim possibility As Integer = 0
        If EnableGdTWAIN() Then
            possibility = GDTWAIN_LoadCapValuesN(CType(Cap, Integer), 1)
        End If
        If possibility >= Number And Number > 0 Then
            Stat = GDTWAIN_GetCapValueFromIdx(Number - 1)
        End If
        Return Stat
    End Function

    ''' <summary>
    ''' Gets the cap value according to its index.
    ''' </summary>
    ''' <param name="Cap">The TwainCapabilities of the cap value to query.</param>
    ''' <param name="Number">A value larger than 0 and lesser or equal to the return value of TorreZoImaging.TwainGetAvailableCapValuesCount.</param>
    ''' <returns>An acceptable cap value.</returns>
    Public Function TwainGetAvailableCapValueNoString(Cap As TwainCapabilities, Number As Integer) As String
        ' The list is always loaded as strings here. Out of range, an empty string is returned.
        Dim Stat As String = ""
        Dim possibility As Integer = 0
        If EnableGdTWAIN() Then
            possibility = GDTWAIN_LoadCapValuesS(CType(Cap, Integer), 1)
        End If
        If possibility >= Number And Number > 0 Then
            Stat = PtrToStr(GDTWAIN_GetCapValueFromIdxS(Number - 1))
        End If
        Return Stat
    End Function


    ''' <summary>
    ''' Gets the current acceptable cap value for this source.
    ''' </summary>
    ''' <param name="Cap">The TwainCapabilities of the cap value to query.</param>
    ''' <param name="CurrentValue">When this function returns, CurrentValue contains the current cap value.</param>
    ''' <returns>True if succeeded, otherwise False.</returns>
    Public Function TwainGetCapCurrentNumeric(Cap As TwainCapabilities, Optional ByRef CurrentValue As Double = 0) As Boolean
        ' CurrentValue is zeroed first, so after any failure the caller sees 0 rather than its old
        ' value. TwainHasCameraPreviewUI relies on this.
        CurrentValue = 0
        Dim Res As Boolean
        Dim res0 As Integer
        If EnableGdTWAIN() Then
            ' Mode 2 is used where the current value is read next; mode 1 is used elsewhere where
            ' indexed values are read. A load that yields no values counts as failure.
            res0 = GDTWAIN_LoadCapValuesN(CType(Cap, Integer), 2)
            Res = (res0 >= 1)
            If Res Then CurrentValue = GDTWAIN_GetLastCapValueCurrent()
        End If
        Return Res
    End Function

    ''' <summary>
    ''' Gets the current range for this source.
    ''' </summary>
    ''' <param name="Cap">The TwainCapabilities of the cap value to query.</param>
    ''' <param name="nMinValue">When this function returns, nMinValue contains the minimum possible value for this cap.</param>
    ''' <param name="nMaxValue">When this function returns, nMaxValue contains the maximum possible value for this cap.</param>
    ''' <param name="nStepValue">When this function returns, nStepValue contains the step value between two possible values for this cap.</param>
    ''' <returns>True if succeeded, otherwise False.</returns>
    Public Function TwainGetCapRangeNumeric(Cap As TwainCapabilities, ByRef nMinValue As Double, ByRef nMaxValue As Double, ByRef nStepValue As Double) As Boolean
        ' Unlike the current-value getters, the ByRef outputs are not reset. On failure they keep
        ' whatever the caller passed in.
        Dim Res As Boolean = False
        If EnableGdTWAIN() Then
            If GDTWAIN_LoadCapValuesRangeN(CType(Cap, Integer)) > 0 Then
                ' Step, minimum and maximum come from the last range load, so these reads must
                ' directly follow GDTWAIN_LoadCapValuesRangeN.
                nStepValue = GDTWAIN_GetLastStepCapValueRange()
                nMinValue = GDTWAIN_GetLastMinCapValueRange()
                nMaxValue = GDTWAIN_GetLastMaxCapValueRange()
                Res = True
            End If
        End If
        Return Res
    End Function

    ''' <summary>
    ''' Gets the current acceptable string cap value for this source.
    ''' </summary>
    ''' <param name="Cap">The TwainCapabilities of the cap value to query.</param>
    ''' <param name="CurrentValue">When this function returns, CurrentValue contains the current cap value.</param>
    ''' <returns>True if succeeded, otherwise False.</returns>
    Public Function TwainGetCapCurrentString(Cap As TwainCapabilities, ByRef CurrentValue As String) As Boolean
        ' CurrentValue is cleared first, so on failure the caller gets an empty string. Mode 2 is
        ' the load used before reading the current value.
        CurrentValue = ""
        Dim Res As Boolean
        Dim res0 As Integer
        If EnableGdTWAIN() Then
            res0 = GDTWAIN_LoadCapValuesS(CType(Cap, Integer), 2)
            Res = (res0 >= 1)
            If Res Then CurrentValue = PtrToStr(GDTWAIN_GetLastCapValueCurrentS())
        End If
        Return Res
    End Function

    ''' <summary>
    ''' Tests if the connected source is a flatbed/ADF source.
    ''' </summary>
    ''' <returns>True if the selected source has a flatbed and an ADF, otherwise False.</returns>
    Public Function TwainHasFeeder() As Boolean
        ' Probes for a feeder by switching CAP_FEEDERENABLED to 1, then writes back the value read
        ' beforehand whether or not the probe succeeded. The capability is written twice, and the
        ' result of the restore is not checked. If the current value cannot be read, nothing is
        ' written and False is returned.
        Dim Stat As Boolean = False
        Dim LastFeederValue As Double

        If EnableGdTWAIN() Then

            If TwainGetCapCurrentNumeric(TwainCapabilities.CAP_FEEDERENABLED, LastFeederValue) Then
                If TwainSetCapCurrentNumeric(TwainCapabilities.CAP_FEEDERENABLED, TwainGetCapItemType(TwainCapabilities.CAP_FEEDERENABLED), 1) Then
                    Stat = True
                End If

                ' The saved value is put back even when the probe failed, so the caller's feeder
                ' selection is kept.
                TwainSetCapCurrentNumeric(TwainCapabilities.CAP_FEEDERENABLED, TwainGetCapItemType(TwainCapabilities.CAP_FEEDERENABLED), CInt(LastFeederValue))

            End If

        End If

        Return Stat
    End Function

    ''' <summary>
    ''' Tests if the source has a flatbed.
    ''' </summary>
    ''' <returns>True if the selected source has a flatbed, otherwise False.</returns>
    Public Function TwainHasFlatBed() As Boolean
        ' Uses the same probe as TwainHasFeeder, but with 0. When the current feeder value cannot
        ' be read, this returns True while TwainHasFeeder returns False for the same source.
        Dim Stat As Boolean = False
        Dim LastFeederValue As Double

        If EnableGdTWAIN() Then

            If TwainGetCapCurrentNumeric(TwainCapabilities.CAP_FEEDERENABLED, LastFeederValue) Then
                If TwainSetCapCurrentNumeric(TwainCapabilities.CAP_FEEDERENABLED, TwainGetCapItemType(TwainCapabilities.CAP_FEEDERENABLED), 0) Then
                    Stat = True
                End If

                ' Restores the feeder value read before the probe, whatever the probe's result.
                TwainSetCapCurrentNumeric(TwainCapabilities.CAP_FEEDERENABLED, TwainGetCapItemType(TwainCapabilities.CAP_FEEDERENABLED), CInt(LastFeederValue))

            Else
                ' A source whose CAP_FEEDERENABLED cannot be read is reported as having a flatbed.
                Stat = True
            End If

        End If

        Return Stat
    End Function

    ''' <summary>
    ''' Tests whether the feeder is selected or if the user manually selected the flatbed.
    ''' </summary>
    ''' <returns>True if the feeder is selected, otherwise False.</returns>
    Public Function TwainIsFeederSelected() As Boolean

        Dim Stat As Boolean = False
        Dim LastFeederValue As Double

        If EnableGdTWAIN() Then

            If TwainGetCapCurrentNumeric(TwainCapabilities.CAP_FEEDERENABLED, LastFeederValue) Then
                ' Only a value of exactly 1 counts as selected. A read failure also gives False.
                Stat = LastFeederValue = 1
            End If

        End If

        Return Stat
    End Function

    ''' <summary>
    ''' Tests whether the device is online or offline.
    ''' </summary>
    ''' <returns>True if the device is online, otherwise False.</returns>
    Public Function TwainIsDeviceOnline() As Boolean
        Dim Stat As Boolean = False
        Dim LastDeviceValue As Double

        If EnableGdTWAIN() Then

            If TwainGetCapCurrentNumeric(TwainCapabilities.CAP_DEVICEONLINE, LastDeviceValue) Then
                ' Only a value of exactly 1 counts as online. A read failure gives False.
                Stat = LastDeviceValue = 1
            End If

        End If

        Return Stat
    End Function

    ''' <summary>
    ''' Selects the feeder or the flatbed.
    ''' </summary>
    ''' <param name="SelectFeeder">True to select the feeder, False to select the flatbed.</param>
    ''' <returns>True if succeeded, otherwise False.</returns>
    Public Function TwainSelectFeeder(SelectFeeder As Boolean) As Boolean
        Dim Stat As Boolean = False

        If EnableGdTWAIN() Then
            ' IIf returns an Object, and CInt turns it into 1 or 0.
            Stat = TwainSetCapCurrentNumeric(TwainCapabilities.CAP_FEEDERENABLED, TwainGetCapItemType(TwainCapabilities.CAP_FEEDERENABLED), CInt(IIf(SelectFeeder, 1, 0)))
        End If

        Return Stat
    End Function

    ''' <summary>
    ''' Tests whether the feeder is loaded.
    ''' </summary>
    ''' <returns>True if the feeder is loaded, otherwise False.</returns>
    Public Function TwainIsFeederLoaded() As Boolean
        Dim Stat As Boolean = False
        Dim LastFeederValue As Double

        If EnableGdTWAIN() Then

            If TwainGetCapCurrentNumeric(TwainCapabilities.CAP_FEEDERLOADED, LastFeederValue) Then
                ' Only a value of exactly 1 counts as loaded. A read failure gives False.
                Stat = LastFeederValue = 1
            End If

        End If

        Return Stat
    End Function

    ''' <summary>
    ''' Sets the acceptable cap value to a specific value.
    ''' </summary>
    ''' <param name="Cap">The TwainCapabilities of the cap value to query.</param>
    ''' <param name="ItemType">The TwainItemTypes.</param>
    ''' <param name="NewValue">The new values for the specified cap.</param>
    ''' <returns>True if succeeded, otherwise False.</returns>
    Public Function TwainSetCapCurrentNumeric(Cap As TwainCapabilities, ItemType As TwainItemTypes, NewValue As Double) As Boolean
        ' TWTY_FIX32 values go through GDTWAIN_ToFix32 so fractions are kept. Every other item
        ' type is rounded with CInt, which rounds halves to even: 2.5 becomes 2 and 3.5 becomes 4.
        ' Any nonzero native result counts as success, while most other wrappers require exactly
        ' 1.
        Dim Res As Boolean
        If EnableGdTWAIN() Then
            Dim Value As Integer
            If ItemType = TwainItemTypes.TWTY_FIX32 Then
                Value = GDTWAIN_ToFix32(NewValue)
            Else
                Value = CInt(NewValue)
            End If
            Res = GDTWAIN_SetCapOneValue(CType(Cap, Integer), CType(ItemType, Integer), Value) <> 0
        End If

        Return Res
    End Function

    ''' <summary>
    ''' Sets the string acceptable cap value to a specific value.
    ''' </summary>
    ''' <param name="Cap">The TwainCapabilities of the cap value to query.</param>
    ''' <param name="ItemType">The TwainItemTypes.</param>
    ''' <param name="NewValue">The new values for the specified cap.</param>
    ''' <returns>True if succeeded, otherwise False.</returns>
    Public Function TwainSetCapCurrentString(Cap As TwainCapabilities, ItemType As TwainItemTypes, NewValue As String) As Boolean
        Dim Res As Boolean
        If EnableGdTWAIN() Then
            Res = GDTWAIN_SetCapOneValueS(CType(Cap, Integer), CType(ItemType, Integer), NewValue) <> 0
        End If
        Return Res
    End Function

    ''' <summary>
    ''' Resets a cap to its factory or original settings.
    ''' </summary>
    ''' <param name="Cap">The TwainCapabilities of the cap value to reset.</param>
    ''' <returns>True if succeeded, otherwise False.</returns>
    Public Function TwainResetCap(Cap As TwainCapabilities) As Boolean
        Dim Res As Boolean
        If EnableGdTWAIN() Then
            Res = GDTWAIN_Reset(CType(Cap, Integer)) <> 0
        End If
        Return Res
    End Function

    ''' <summary>
    ''' Gets the current acceptable item type for a cap.
    ''' </summary>
    ''' <param name="Cap">The TwainCapabilities of the cap value to query.</param>
    ''' <returns>The item type of the specified cap (See TorreZo.TwainItemTypes).</returns>
    Public Function TwainGetCapItemType(Cap As TwainCapabilities) As TwainItemTypes
        Dim NewValue As TwainItemTypes = TwainItemTypes.TWTY_INVALID
        If EnableGdTWAIN() Then
            NewValue = CType(GDTWAIN_GetCapItemType(CType(Cap, Integer)), TwainItemTypes)
        End If
        Return NewValue
    End Function

    ''' <summary>
    ''' Gets the bit depth value of the most recently acquired image.
    ''' <para>Note: Please consider that ICAP_BITDEPTH is read-only and cannot be set. This function may only be called on state 4 or higher.</para>
    ''' </summary>
    ''' <returns>Bit depth value of the most recently acquired image. Result is 0 when an error occurred.</returns>
    Public Function TwainGetBitDepth() As Integer
        ' IIf evaluates both arguments, so GDTWAIN_GetBitDepth is called even when the state is
        ' below TWAIN_SOURCE_OPEN. Only its result is discarded, and 0 is returned.
        Return IIf(TwainGetState() >= TwainStatus.TWAIN_SOURCE_OPEN, GDTWAIN_GetBitDepth(), 0)
    End Function

    ''' <summary>
    ''' Gets the current acceptable threshold integer value for this source.
    ''' </summary>
    ''' <returns>Threshold integer value.</returns>
    Public Function TwainGetThreshold() As Integer
        ' Returns -1 when the threshold cannot be read. Fractional thresholds are rounded with
        ' CInt.
        Dim Stat As Integer = -1
        Dim LastThresholdValue As Double
        If TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_THRESHOLD, LastThresholdValue) Then
            Stat = CInt(LastThresholdValue)
        End If
        Return Stat
    End Function

    ''' <summary>
    ''' Sets the acceptable value for the threshold cap to an integer value.
    ''' </summary>
    ''' <param name="Threshold">New value for ICAP_THRESHOLD.</param>
    ''' <returns>True if succeeded, otherwise False.</returns>
    Public Function TwainSetThreshold(Threshold As Integer) As Boolean
        Dim Cap As TwainCapabilities = TwainCapabilities.ICAP_THRESHOLD
        Dim ItemType As TwainItemTypes = TwainGetCapItemType(Cap)
        Return TwainSetCapCurrentNumeric(Cap, ItemType, Threshold)
    End Function

    ''' <summary>
    ''' Tests whether a Source manages his own user interface when the CAP_CAMERAPREVIEWUI cap is enabled.
    ''' </summary>
    ''' <returns>True if the source manages the user interface, otherwise False.</returns>
    Public Function TwainHasCameraPreviewUI() As Boolean
        Dim Result As Double
        ' The read result is ignored. On failure Result stays 0, so False is returned.
        TwainGetCapCurrentNumeric(TwainCapabilities.CAP_CAMERAPREVIEWUI, Result)
        Return Result = 1
    End Function

    ''' <summary>
    ''' Gets the current acceptable ICAP_PLANARCHUNKY cap for this source.
    ''' </summary>
    ''' <returns>Current ICAP_PLANARCHUNKY value. Result is -1 when an error occurred.</returns>
    Public Function TwainGetPlanarChunky() As Integer
        ' Returns -1 when the capability cannot be read.
        Dim Stat As Integer = -1
        Dim LastPlanarChunkyValue As Double
        If TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_PLANARCHUNKY, LastPlanarChunkyValue) Then
            Stat = CInt(LastPlanarChunkyValue)
        End If
        Return Stat
    End Function

    ''' <summary>
    ''' Sets an acceptable value for the ICAP_PLANARCHUNKY cap.
    ''' </summary>
    ''' <param name="PlanarChunky">New value for ICAP_PLANARCHUNKY</param>
    ''' <returns>True if succeeded, otherwise False.</returns>
    Public Function TwainSetPlanarChunky(PlanarChunky As Integer) As Boolean
        Dim Cap As TwainCapabilities = TwainCapabilities.ICAP_PLANARCHUNKY
        Dim ItemType As TwainItemTypes = TwainGetCapItemType(Cap)
        Return TwainSetCapCurrentNumeric(Cap, ItemType, PlanarChunky)
    End Function

    ''' <summary>
    ''' Gets the pixel flavor of the acquired bitmap.
    ''' </summary>
    ''' <returns>Pixel flavor (white vs. black or black vs. white).</returns>
    Public Function TwainGetPixelFlavor() As TwainPixelFlavor
        Dim PixelFlavor As TwainPixelFlavor = TwainPixelFlavor.TwainPixelFlavorUndefined
        Dim LastPixelFlavor As Double
        If TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_PIXELFLAVOR, LastPixelFlavor) Then
            PixelFlavor = CType(CInt(LastPixelFlavor), TwainPixelFlavor)
        End If
        Return PixelFlavor
    End Function

    ''' <summary>
    ''' Sets the pixel flavor of the acquired bitmap.
    ''' </summary>
    ''' <param name="PixelFlavor">New value for ICAP_PIXELFLAVOR.</param>
    ''' <returns>True if succeeded, otherwise False.</returns>
    Public Function TwainSetPixelFlavor(PixelFlavor As TwainPixelFlavor) As Boolean
        Dim Cap As TwainCapabilities = TwainCapabilities.ICAP_PIXELFLAVOR
        Dim ItemType As TwainItemTypes = TwainGetCapItemType(Cap)
        Return TwainSetCapCurrentNumeric(Cap, ItemType, PixelFlavor)
    End Function

    ''' <summary>
    ''' Gets the brightness value of the acquired image.
    ''' </summary>
    ''' <returns>Brightness value. -99999 if any error occurred.</returns>
    Public Function TwainGetBrightness() As Integer
        ' IIf evaluates both branches, so GDTWAIN_GetBrightness runs in every state. -99999 is
        ' returned below TWAIN_SOURCE_OPEN.
        Return IIf(TwainGetState() >= TwainStatus.TWAIN_SOURCE_OPEN, GDTWAIN_GetBrightness(), -99999)
    End Function

    ''' <summary>
    ''' Gets the contrast value.
    ''' </summary>
    ''' <returns>Contrast value. -99999 if any error occurred.</returns>
    Public Function TwainGetContrast() As Integer
        ' IIf evaluates both branches, so GDTWAIN_GetContrast runs in every state. -99999 is
        ' returned below TWAIN_SOURCE_OPEN.
        Return IIf(TwainGetState() >= TwainStatus.TWAIN_SOURCE_OPEN, GDTWAIN_GetContrast(), -99999)
    End Function

    ''' <summary>
    ''' Gets the current acceptable ICAP_PIXELTYPE cap for this source.
    ''' </summary>
    ''' <returns>Current ICAP_PIXELTYPE value. Result is -1 when an error occurred.</returns>
    Public Function TwainGetPixelType() As TwainPixelType
        ' IIf evaluates both branches. Below TWAIN_SOURCE_OPEN, -1 is cast to TwainPixelType and
        ' may not name any member.
        Return CType(IIf(TwainGetState() >= TwainStatus.TWAIN_SOURCE_OPEN, GDTWAIN_GetPixelType(), -1), TwainPixelType)
    End Function

    ''' <summary>
    ''' Gets the resolution.
    ''' </summary>
    ''' <returns>Resolution value. -1 if any error occurred.</returns>
    Public Function TwainGetResolution() As Integer
        ' IIf evaluates both branches, so the resolution is read and rounded with CInt even when
        ' -1 is returned.
        Return IIf(TwainGetState() >= TwainStatus.TWAIN_SOURCE_OPEN, CInt(GDTWAIN_GetCurrentResolution()), -1)
    End Function

    ''' <summary>
    ''' Gets the current TWAIN source name.
    ''' </summary>
    ''' <param name="HANDLE">HWND cast to long.</param>
    ''' <returns>Current TWAIN source name.</returns>
    Public Function TwainGetCurrentSourceName(HANDLE As IntPtr) As String

        Return PtrToStr(GDTWAIN_GetCurrentSourceName())

    End Function

    ''' <summary>
    ''' Gets the default TWAIN source name.
    ''' </summary>
    ''' <param name="HANDLE">HWND cast to long.</param>
    ''' <returns>Default TWAIN source name.</returns>
    Public Function TwainGetDefaultSourceName(HANDLE As IntPtr) As String

        ' Opens the source manager with HANDLE only when needed and does not close it again.
        ' Closing it is left to TwainCloseSourceManager.
        If TwainGetState() < TwainStatus.TWAIN_SOURCE_MANAGER_OPEN Then GDTWAIN_OpenSourceManager(HANDLE)
        Dim DeviceName As String = PtrToStr(GDTWAIN_GetDefaultSourceName())

        Return DeviceName

    End Function

    ''' <summary>
    ''' Gets the current duplex mode value. The value is only filled when State 4 to 5 transition has occurred. The Source Manager must be open to use this command.
    ''' </summary>
    ''' <returns>0 = not supported, 1 = simplex, 2 = duplex non stop, 3 = duplex flip on horizontal, 4 = duplex flip on vertical, 5 = duplex autodetect.</returns>
    Public Function TwainGetDuplexMode() As Integer
        If EnableGdTWAIN() Then
            TwainGetDuplexMode = GDTWAIN_GetDuplexMode()
        Else
            TwainGetDuplexMode = 0
        End If
    End Function

    ''' <summary>
    ''' Gets the Hide UI property previously stored through TwainSetHideUI. This function is helpful to check if the TWAIN user interface has been requested to be hidden.
    ''' </summary>
    ''' <returns>True if the Hide UI property was asked, otherwise False.</returns>
    Public Function TwainGetHideUI() As Boolean
        Return GDTWAIN_GetHideUI() = 1
    End Function

    ''' <summary>
    ''' Gets the Modal UI stored through TwainSetModalUI which affects the behaviour of the user interface window used. This function is helpful to check if the TWAIN user interface has been requested to be modal.
    ''' </summary>
    ''' <returns>True if the Modal UI property was asked, otherwise False.</returns>
    Public Function TwainGetModalUI() As Boolean
        Return GDTWAIN_GetModalUI() = 1
    End Function

    ''' <summary>
    ''' Gets the last TWAIN Condition Code. Same as reading DSM data triplet (DG_CONTROL/DAT_STATUS/MSG_GET) from the source.
    ''' <para>Note: Using MSG_GET in this low level way never clears the code.</para>
    ''' </summary>
    ''' <returns>A TWAIN_COND_XXX constant.</returns>
    Public Function TwainGetLastConditionCode() As TwainConditionCode
        ' TWCC_BUMMER is returned when GdTWAIN cannot be enabled.
        Dim Stat As TwainConditionCode = TwainConditionCode.TWCC_BUMMER
        If EnableGdTWAIN() Then
            Stat = CType(GDTWAIN_GetLastConditionCode(), TwainConditionCode)
        End If
        Return Stat
    End Function

    ''' <summary>
    ''' Gets the last TWAIN Result Code.
    ''' </summary>
    ''' <returns>A TWAIN_RC_XXX constant.</returns>
    Public Function TwainGetLastResultCode() As TwainResultCode
        ' TWRC_SUCCESS is returned when GdTWAIN cannot be enabled, the same as a real success.
        Dim Stat As TwainResultCode = TwainResultCode.TWRC_SUCCESS
        If EnableGdTWAIN() Then
            Stat = CType(GDTWAIN_GetLastResultCode(), TwainResultCode)
        End If
        Return Stat
    End Function

    ''' <summary>
    ''' Gets the current acceptable Paper Size cap value (ICAP_SUPPORTEDSIZES) for this source.
    ''' </summary>
    ''' <returns>Paper size value.</returns>
    Public Function TwainGetPaperSize() As TwainPaperSize
        ' There is no state or availability check here. The native value is cast to TwainPaperSize
        ' unchanged.
        Return CType(GDTWAIN_GetPaperSize(), TwainPaperSize)
    End Function

    ''' <summary>
    ''' Gets the total number of Paper Sizes supported by the scanner.
    ''' </summary>
    ''' <returns>The number of Paper Sizes supported by this source.</returns>
    Public Function TwainGetAvailablePaperSizeCount() As Integer
        Dim possibility As Integer = 0
        If EnableGdTWAIN() Then
            possibility = GDTWAIN_LoadCapValuesN(CType(TwainCapabilities.ICAP_SUPPORTEDSIZES, Integer), 1)
        End If
        Return possibility
    End Function

    ''' <summary>
    ''' Gets the paper size according to its index.
    ''' </summary>
    ''' <param name="Number">A value larger than 0 and lesser or equal to the return value of TorreZoImaging.TwainGetAvailablePaperSizeCount.</param>
    ''' <returns>The paper size value.</returns>
    Public Function TwainGetAvailablePaperSizeNo(Number As Integer) As TwainPaperSize
        ' Number is 1-based. Out of range, 0 is cast to TwainPaperSize.
        Dim possibility As Integer = 0
        Dim Stat As Double
        If EnableGdTWAIN() Then
            possibility = GDTWAIN_LoadCapValuesN(CType(TwainCapabilities.ICAP_SUPPORTEDSIZES, Integer), 1)
        End If
        If possibility >= Number And Number > 0 Then
            Stat = CInt(GDTWAIN_GetCapValueFromIdx(Number - 1))
        End If
        Return CType(CInt(Stat), TwainPaperSize)
    End Function

    ''' <summary>
    ''' Gets the height of the last image GDTWAIN processed, in TWUN_IN units (1000th).
    ''' <para>Note: Please make sure that the CAP_AUTHOR capability is set to False.
    ''' 
    ''' When reading from memory - Information available from state 5 via memory buffers. When transferring using natively - Info is filled after a successful buffer transfer and before the image has been saved.
    ''' 
    ''' The value set in ICAP_PHYSICALHEIGHT cap is not necessarily the same as the height of the live image.</para>
    ''' </summary>
    ''' <returns>Height of last image GDTWAIN processed. -1 when an error occurred.</returns>
    Public Function TwainGetPhysicalHeight() As Double
        ' IIf evaluates both branches, so the native height is read in every state. -1 is returned
        ' below TWAIN_SOURCE_OPEN.
        Return IIf(TwainGetState() >= TwainStatus.TWAIN_SOURCE_OPEN, GDTWAIN_GetPhysicalHeight(), -1)
    End Function

    ''' <summary>
    ''' Gets the width of the last image GDTWAIN processed, in TWUN_IN units (1000th).
    ''' <para>Note: Please make sure that the CAP_AUTHOR capability is set to False.
    ''' 
    ''' When reading from memory - Information available from state 5 via memory buffers. When transferring using natively - Info is filled after a successful buffer transfer and before the image has been saved.
    ''' 
    ''' The value set in ICAP_PHYSICALWIDTH cap is not necessarily the same as the width of the live image.</para>
    ''' </summary>
    ''' <returns>Width of last image GDTWAIN processed. -1 when an error occurred.</returns>
    Public Function TwainGetPhysicalWidth() As Double
        ' IIf evaluates both branches, so the native width is read in every state. -1 is returned
        ' below TWAIN_SOURCE_OPEN.
        Return IIf(TwainGetState() >= TwainStatus.TWAIN_SOURCE_OPEN, GDTWAIN_GetPhysicalWidth(), -1)
    End Function

    ''' <summary>
    ''' Gets the source count. If the Source Manager is not opened through GDTWAIN, the source count is then filled.
    ''' </summary>
    ''' <param name="HANDLE">HWND cast to long.</param>
    ''' <returns>The total number of Sources.</returns>
    Public Function TwainGetSourceCount(HANDLE As IntPtr) As Integer
        Dim SMSourceCount As Integer = 0
        Dim Str As String

        ' Opens the source manager with HANDLE only when it is not already open, and leaves it
        ' open afterwards.
        If TwainGetState() < TwainStatus.TWAIN_SOURCE_MANAGER_OPEN Then GDTWAIN_OpenSourceManager(HANDLE)

        ' Counting starts again from the first name on each call and stops at the first blank or
        ' whitespace-only name. A source with such a name, and every source after it, is not
        ' counted.
        Str = PtrToStr(GDTWAIN_GetFirstSourceName())
        If Trim$(Str) <> "" Then
            ' Source found

            SMSourceCount = 1
            Str = PtrToStr(GDTWAIN_GetNextSourceName())

            Do While Trim$(Str) <> ""
                SMSourceCount = SMSourceCount + 1
                Str = PtrToStr(GDTWAIN_GetNextSourceName())
            Loop

        End If

        Return SMSourceCount
    End Function

    ''' <summary>
    ''' Gets the source name according to its index.
    ''' <para>Note: Please consider that the connected list of sources is not refreshed if a source is plugged in when TorreZoImaging.TwainGetSourceName is called. In order to refresh the list, the Source Manager must be closed and reopened once again: make sure that at least TwainCloseSource is called.</para>
    ''' </summary>
    ''' <param name="HANDLE">HWND cast to long.</param>
    ''' <param name="SourceNo">Source number from this connected source.</param>
    ''' <returns>A string containing the source name according to its index.</returns>
    Public Function TwainGetSourceName(HANDLE As IntPtr, SourceNo As Integer) As String
        ' SourceNo is 1-based. For example, 3 means the first name plus two calls for the next
        ' one. A SourceNo of 1, 0 or below returns the first name because the loop body never
        ' runs. Enumeration restarts on every call, so reading all n names costs n(n+1)/2 native
        ' name lookups; 4 sources take 10.
        If TwainGetState() < TwainStatus.TWAIN_SOURCE_MANAGER_OPEN Then GDTWAIN_OpenSourceManager(HANDLE)

        Dim str As String = PtrToStr(GDTWAIN_GetFirstSourceName())
        For i As Integer = 1 To SourceNo - 1
            str = PtrToStr(GDTWAIN_GetNextSourceName())
        Next i

        Return str

    End Function

    ''' <summary>
    ''' Shows the current session state.
    ''' </summary>
    ''' <returns>A value from the TwainStatus enumeration. Result is TWAIN_ERROR when an error occurred.</returns>
    Public Function TwainGetState() As TwainStatus
        If EnableGdTWAIN() Then
            TwainGetState = CType(GDTWAIN_State(), TwainStatus)
        Else
            ' TWAIN_ERROR is returned when GdTWAIN cannot be enabled. Callers compare this result
            ' with other states using < and >=.
            TwainGetState = TwainStatus.TWAIN_ERROR
        End If
    End Function

    ''' <summary>
    ''' Tests whether a TWAIN Source Manager is available.
    ''' <para>Note: Consider using this function after TorreZoImaging.TwainIsLibAvailable to check if a Source Manager is installed and may be used.</para>
    ''' </summary>
    ''' <returns>True indicates that TWAIN is available, otherwise False.</returns>
    Public Function TwainIsAvailable() As Boolean
        If EnableGdTWAIN() Then
            TwainIsAvailable = GDTWAIN_IsAvailable() = 1
        Else
            TwainIsAvailable = False
        End If
        Return TwainIsAvailable
    End Function

    ''' <summary>
    ''' Tests whether duplex is enabled. Use this command before attempting to scan both sides. This function can be seen as a convenient call for real or virtual experiments.
    ''' </summary>
    ''' <returns>True if duplex is enabled, otherwise False.</returns>
    Public Function TwainIsDuplexEnabled() As Boolean
        Dim Stat As Boolean = False
        Dim LastDuplexValue As Double

        If EnableGdTWAIN() Then

            If TwainGetCapCurrentNumeric(TwainCapabilities.CAP_DUPLEXENABLED, LastDuplexValue) Then
                ' Only a value of exactly 1 counts as enabled. A read failure gives False.
                Stat = LastDuplexValue = 1
            End If

        End If
        Return Stat
    End Function

    ''' <summary>
    ''' Tests whether the source supports file transfer mode according to the values of ICAP_XFERMECH. This can change when you connect another source.
    ''' </summary>
    ''' <returns>True if file transfer mode is supported, otherwise False.</returns>
    Public Function TwainIsFileTransferModeAvailable() As Boolean
        Dim Stat As Boolean = False

        If EnableGdTWAIN() Then

            Const TWSX_FILE As Integer = 1

            ' A count of zero or less skips the loop, giving False. Every loaded value is scanned;
            ' a match does not end the loop.
            Dim DevPossibilities As Integer = GDTWAIN_LoadCapValuesN(CType(TwainCapabilities.ICAP_XFERMECH, Integer), 1)

            Dim i As Integer
            For i = 0 To DevPossibilities - 1
                If CInt(GDTWAIN_GetCapValueFromIdx(i)) = TWSX_FILE Then Stat = True
            Next i

        End If

        Return Stat
    End Function

End Class
