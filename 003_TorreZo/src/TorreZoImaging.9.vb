Partial Public Class GdPictureImaging

#Region "Twain"
    ''' <summary>
    ''' Check if the TwainPixelType is supported by the source.
    ''' </summary>
    ''' <param name="PixelType">This is the value to look for in the list.</param>
    ''' <returns>Returns True if the value can be used, False if it is not supported by the source.</returns>
    ''' <remarks>If you get false on a value, it may well be that the source was not seleced.</remarks>
    Public Function TwainIsPixelTypeAvailable(ByVal PixelType As TwainPixelType) As Boolean
        Dim b As Boolean = False

        If EnableGdTWAIN() Then
            Dim insert, j As Integer
            ' This loads the source's list of ICAP_PIXELTYPE values and returns how many there
            ' are. The loop then compares each entry by index. A count of 0 or less skips the
            ' loop, leaving False.
            insert = GDTWAIN_LoadCapValuesN(CInt(TwainCapabilities.ICAP_PIXELTYPE), 1)
            For j = 0 To insert - 1
                ' There is no early exit. Once a match sets b to True, later entries cannot reset
                ' it.
                If CInt(GDTWAIN_GetCapValueFromIdx(j)) = PixelType Then b = True
            Next
        End If

        Return b
    End Function

    ''' <summary>
    ''' Opens the default TWAIN source.
    ''' </summary>
    ''' <param name="HANDLE">An IntPtr handle (0 to use the desktop window).</param>
    ''' <returns>Returns True whenever successful, False otherwise.</returns>
    Public Function TwainOpenDefaultSource(ByVal HANDLE As IntPtr) As Boolean
        ' The licence is checked before GdTWAIN is touched. A failed check sets m_Stat to
        ' InvalidLicense and returns False.
        If Not CheckLicenseTwain() Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return False
        End If

        If EnableGdTWAIN() Then
            Return GDTWAIN_OpenDefaultSource2(HANDLE) = 1
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' <para>Opens the specified TWAIN source.</para>
    ''' <para><b>Example:</b></para>
    ''' <code>img.TwainOpenSource(Me.Handle, "PDF Converter")</code>
    ''' </summary>
    ''' <param name="HANDLE">An IntPtr handle (0 to use the desktop window).</param>
    ''' <param name="SourceName">The name of the source</param>
    ''' <returns>Returns True whenever successful, False otherwise.</returns>
    Public Function TwainOpenSource(ByVal HANDLE As IntPtr, ByVal SourceName As String) As Boolean
        ' The licence gate here is the same as in TwainOpenDefaultSource.
        If Not CheckLicenseTwain() Then
            m_Stat = TorreZoStatus.InvalidLicense
            Return False
        End If

        If EnableGdTWAIN() Then
            ' Leading and trailing spaces are trimmed so the name matches the source list. When
            ' GdTWAIN cannot be enabled, the function falls through and returns False.
            Return GDTWAIN_OpenSource2(HANDLE, Trim(SourceName)) = 1
        End If
    End Function

    ''' <summary>
    ''' Resets the ImageLayout property to use real image size instead of user-defined size. See also TwainSetImageLayout()
    ''' </summary>
    ''' <returns>Returns true if successful, false otherwise.</returns>
    Public Function TwainResetImageLayout() As Boolean
        Return GDTWAIN_ResetImageLayout() = 1
    End Function

    ''' <summary>
    ''' Presents a dialog for selecting the data source. See also TwainOpenSource(), TwainOpenDefaultSource(), TwainShowSetupDialogSource() and TwainUnloadSourceManager()
    ''' </summary>
    ''' <param name="HANDLE">An IntPtr handle (0 to use the desktop window).</param>
    ''' <returns>Returns True whenever successful, False otherwise.</returns>
    Public Function TwainSelectSource(ByVal HANDLE As IntPtr) As Boolean
        If EnableGdTWAIN() Then
            ' When GdTWAIN cannot be enabled, the function falls through and returns the default
            ' False.
            Return GDTWAIN_SelectImageSource(HANDLE) = 1
        End If
    End Function

    ''' <summary>
    ''' Automatically adjusts brightness of the acquired image (if supported by the data source).
    ''' </summary>
    ''' <param name="AutoBrightness">True whenever the acquired image should be adjusted, False otherwise.</param>
    ''' <returns>Returns True if the function was successful, False otherwise.</returns>
    Public Function TwainSetAutoBrightness(ByVal AutoBrightness As Boolean) As Boolean
        If EnableGdTWAIN() Then
            ' The Boolean is passed as it stands here, unlike the other switches, which convert to
            ' 1 or 0 first.
            Return GDTWAIN_SetAutoBright(AutoBrightness) = 1
        End If
    End Function

    ''' <summary>
    ''' Enables or disables automatic feeding of pages (if supported by the data source).
    ''' </summary>
    ''' <param name="AutoFeed">True whenever the source should use the AutoFeed mode, False otherwise.</param>
    ''' <returns>Returns True if the function was successful, False otherwise.</returns>
    Public Function TwainSetAutoFeed(ByVal AutoFeed As Boolean) As Boolean
        If EnableGdTWAIN() Then
            ' The native API takes 1 or 0 rather than a Boolean and reports success as exactly 1.
            ' Any other return value counts as failure.
            Return GDTWAIN_SetAutoFeed(CInt(IIf(AutoFeed, 1, 0))) = 1
        End If
    End Function

    ''' <summary>
    ''' Enables automatic border detection in order to remove empty space around the scanned document.
    ''' </summary>
    ''' <param name="AutoBorderDetect">True whenever you want to enable automatic border detection, False otherwise.</param>
    ''' <returns>Returns True if the function was successful, False otherwise.</returns>
    Public Function TwainSetAutomaticBorderDetection(ByVal AutoBorderDetect As Boolean) As Boolean
        If EnableGdTWAIN() Then
            Return GDTWAIN_AutomaticBorderDetection(CInt(IIf(AutoBorderDetect, 1, 0))) = 1
        End If
    End Function

    ''' <summary>
    ''' Returns if TwainCapabilities ICAP_AUTOSIZE is available.
    ''' </summary>
    Public Function TwainIsAutoSizeAvailable() As Boolean
        If EnableGdTWAIN() Then
            ' Availability is the Boolean result of reading the capability's current value, not
            ' the value itself. Without GdTWAIN the function returns the default False.
            Return TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_AUTOSIZE)
        End If
    End Function
    ''' <summary>
    ''' Returns if TwainCapabilities ICAP_ROTATION is available.
    ''' </summary>
    Public Function TwainIsRotationAvailable() As Boolean
        If EnableGdTWAIN() Then
            Return TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_ROTATION)
        End If
    End Function
    ''' <summary>
    ''' Sets the value of TwainCapabilities ICAP_ROTATION.
    ''' </summary>
    Public Function TwainSetRotation(ByVal Rotation As Integer) As Boolean
        TwainSetRotation = False

        If EnableGdTWAIN() Then
            ' ICAP_ROTATION is sent as TWTY_FIX32, so Rotation is passed in a fixed-point type
            ' that can carry fractions.
            TwainSetRotation = TwainSetCapCurrentNumeric(TwainCapabilities.ICAP_ROTATION, TwainItemTypes.TWTY_FIX32, Rotation)
        End If
    End Function
    ''' <summary>Obtains the value of the rotation capability (if supported by the source). </summary>
    ''' <returns>Returns a decimal value or 0 on failure.</returns>
    Public Function TwainGetRotation() As Double
        TwainGetRotation = 0
        ' The function's own return variable is passed as the output, so the value read becomes
        ' the result. It stays 0 when GdTWAIN cannot be enabled.
        If EnableGdTWAIN() Then TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_ROTATION, TwainGetRotation)
    End Function

    ''' <summary>
    ''' Returns if the Orientation property is available.
    ''' </summary>
    ''' <returns>Returns true whenever orientation is supported, false otherwise.</returns>
    Public Function TwainIsOrientationAvailable() As Boolean
        If EnableGdTWAIN() Then
            Return TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_ORIENTATION)
        End If
    End Function
    ''' <summary>
    ''' Sets the Orientation property of the TWAIN image.
    ''' </summary>
    Public Function TwainSetOrientation(ByVal Orientation As TwainOrientation) As Boolean
        TwainSetOrientation = False

        If EnableGdTWAIN() Then
            ' Orientation is an enumerated value and goes out as TWTY_UINT16.
            TwainSetOrientation = TwainSetCapCurrentNumeric(TwainCapabilities.ICAP_ORIENTATION, TwainItemTypes.TWTY_UINT16, Orientation)
        End If
    End Function
    ''' <summary>
    ''' Gets the Orientation property of the TWAIN image.
    ''' </summary>
    Public Function TwainGetOrientation() As TwainOrientation
        Dim result As Double = 0
        If EnableGdTWAIN() Then TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_ORIENTATION, result)
        ' The current value is read as a Double and converted to the enum. Without GdTWAIN this
        ' gives 0.
        Return CInt(result)
    End Function

    ''' <summary>
    ''' Checks if automatic sizing (ICAP_AUTOSIZE) is enabled.
    ''' </summary>
    ''' <returns>Returns True if automatic sizing is enabled, False otherwise.</returns>
    Public Function TwainIsAutoSizeEnabled() As Boolean
        Dim returnValue As Boolean = False
        Dim autoSizeValue As Double
        ' Any value above 0 counts as enabled here. The other Is...Enabled checks require exactly
        ' 1.
        If EnableGdTWAIN() AndAlso TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_AUTOSIZE, autoSizeValue) Then returnValue = CBool(IIf(autoSizeValue > 0, True, False))
        Return returnValue
    End Function

    ''' <summary>
    ''' Enables or disables automatic sizing (ICAP_AUTOSIZE).
    ''' </summary>
    ''' <returns>Returns True if the capability was set, False otherwise.</returns>
    Public Function TwainSetAutoSize(ByVal AutoSize As Boolean) As Boolean
        Dim [auto] As Integer = CInt(IIf(AutoSize, 1, 0))
        ' The item type is read from the source, not fixed, so the 0 or 1 is sent in the type the
        ' source expects. If GdTWAIN cannot be enabled, the function returns the default False.
        If EnableGdTWAIN() Then TwainSetAutoSize = TwainSetCapCurrentNumeric(TwainCapabilities.ICAP_AUTOSIZE, TwainGetCapItemType(TwainCapabilities.ICAP_AUTOSIZE), [auto])
    End Function

    ''' <summary>
    ''' Gets the current scale factor along the X-axis of the image.
    ''' </summary>
    ''' <returns>Returns a decimal value or 0 on failure. </returns>
    Public Function TwainGetXScaling() As Double
        TwainGetXScaling = 0
        ' The return variable receives the value read, as in TwainGetRotation.
        If EnableGdTWAIN() Then TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_XSCALING, TwainGetXScaling)
    End Function
    ''' <summary>
    ''' Returns if TwainCapabilities ICAP_XSCALING is available.
    ''' </summary>
    Public Function TwainIsXScalingAvailable() As Boolean
        If EnableGdTWAIN() Then
            Return TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_XSCALING)
        End If
    End Function
    ''' <summary>
    ''' Sets the value of TwainCapabilities ICAP_XSCALING.
    ''' </summary>
    Public Function TwainSetXScaling(ByVal XScaling As Double) As Boolean
        TwainSetXScaling = False
        If EnableGdTWAIN() Then
            ' TWTY_FIX32 carries fractional scale factors such as 0.5 or 1.25.
            TwainSetXScaling = TwainSetCapCurrentNumeric(TwainCapabilities.ICAP_XSCALING, TwainItemTypes.TWTY_FIX32, XScaling)
        End If
    End Function

    ''' <summary>
    ''' Gets the Noise Filter enum value. 
    ''' </summary>
    ''' <returns>Returns a TwainNoiseFilterMode member value.</returns>
    Public Function TwainGetNoiseFilter() As TwainNoiseFilterMode
        Dim noiseFilter As Double = 0
        If EnableGdTWAIN() Then TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_NOISEFILTER, noiseFilter)
        ' A Double of 0 converts to the enum member with value 0 when nothing could be read.
        Return CInt(noiseFilter)
    End Function
    ''' <summary>
    ''' Returns if TwainCapabilities ICAP_NOISEFILTER is available.
    ''' </summary>
    Public Function TwainIsNoiseFilterAvailable() As Boolean
        If EnableGdTWAIN() Then
            Return TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_NOISEFILTER)
        End If
    End Function
    ''' <summary>
    ''' Sets the value of TwainCapabilities ICAP_NOISEFILTER.
    ''' </summary>
    Public Function TwainSetNoiseFilter(ByVal NoiseFilter As TwainNoiseFilterMode) As Boolean
        TwainSetNoiseFilter = False
        ' The noise filter mode is an enumerated value and is sent as TWTY_UINT16.
        If EnableGdTWAIN() Then TwainSetNoiseFilter = TwainSetCapCurrentNumeric(TwainCapabilities.ICAP_NOISEFILTER, TwainItemTypes.TWTY_UINT16, NoiseFilter)
    End Function

    ''' <summary>
    ''' Returns the current scale along the y-axis(vertical)
    ''' </summary>
    ''' <returns>Returns a decimal value or 0 on failure.</returns>
    Public Function TwainGetYScaling() As Double
        TwainGetYScaling = 0
        If EnableGdTWAIN() Then TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_YSCALING, TwainGetYScaling)
    End Function
    ''' <summary>
    ''' Returns if TwainCapabilities ICAP_YSCALING is available.
    ''' </summary>
    Public Function TwainIsYScalingAvailable() As Boolean
        If EnableGdTWAIN() Then
            Return TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_YSCALING)
        End If
    End Function
    ''' <summary>
    ''' Sets the value of TwainCapabilities ICAP_YSCALING.
    ''' </summary>
    Public Function TwainSetYScaling(ByVal YScaling As Double) As Boolean
        TwainSetYScaling = False
        If EnableGdTWAIN() Then TwainSetYScaling = TwainSetCapCurrentNumeric(TwainCapabilities.ICAP_YSCALING, TwainItemTypes.TWTY_FIX32, YScaling)
    End Function
    ''' <summary>
    ''' Returns the gamma setting of the TWAIN image (if supported by the source).
    ''' </summary>
    ''' <returns>Returns a decimal value or 0 on failure.</returns>
    Public Function TwainGetGamma() As Double
        Dim result As Double = 0
        If EnableGdTWAIN() Then TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_GAMMA, result)
        Return result
    End Function
    ''' <summary>
    ''' Returns if TwainCapabilities ICAP_GAMMA is available.
    ''' </summary>
    Public Function TwainIsGammaAvailable() As Boolean
        If EnableGdTWAIN() Then
            Return TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_GAMMA)
        End If
    End Function
    ''' <summary>
    ''' Sets the gamma setting of the TWAIN image. 
    ''' </summary>
    Public Function TwainSetGamma(ByVal Gamma As Double) As Boolean
        TwainSetGamma = False
        ' Gamma is fractional and is therefore sent as TWTY_FIX32.
        If EnableGdTWAIN() Then TwainSetGamma = TwainSetCapCurrentNumeric(TwainCapabilities.ICAP_GAMMA, TwainItemTypes.TWTY_FIX32, Gamma)
    End Function
    ''' <summary>
    ''' Checks if TwainCapabilities ICAP_AUTOMATICBORDERDETECTION is available.
    ''' </summary>
    Public Function TwainIsAutomaticBorderDetectionAvailable() As Boolean
        If EnableGdTWAIN() Then
            Return TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_AUTOMATICBORDERDETECTION)
        End If
    End Function
    ''' <summary>
    ''' Checks if TwainCapabilities ICAP_AUTOMATICBORDERDETECTION is enabled.
    ''' </summary>
    Public Function TwainIsAutomaticBorderDetectionEnabled() As Boolean
        Dim returnValue As Boolean = False
        Dim autoBorderDetectionValue As Double
        ' Only a current value of exactly 1 counts as enabled. A failed read leaves the result
        ' False.
        If EnableGdTWAIN() AndAlso TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_AUTOMATICBORDERDETECTION, autoBorderDetectionValue) Then returnValue = CBool(IIf(autoBorderDetectionValue = 1, True, False))
        Return returnValue
    End Function
    ''' <summary>
    ''' Set TwainCapabilities ICAP_BARCODEDETECTIONENABLED.
    ''' </summary>
    ''' <param name="bBarcodeDetection">True to enable barcode detection, False to disable it.</param>
    Public Function TwainSetBarcodeDetection(ByVal bBarcodeDetection As Boolean) As Boolean
        If EnableGdTWAIN() Then
            ' The item type comes from the source, as in TwainSetAutoSize. Without GdTWAIN the
            ' function returns the default False.
            Return TwainSetCapCurrentNumeric(TwainCapabilities.ICAP_BARCODEDETECTIONENABLED, TwainGetCapItemType(TwainCapabilities.ICAP_BARCODEDETECTIONENABLED), CInt(IIf(bBarcodeDetection, 1, 0)))
        End If
    End Function
    ''' <summary>
    ''' Enables automatic deskewing.  
    ''' </summary>
    ''' <param name="AutoDeskew">True whenever the acquired image should be deskewed, False otherwise.</param>
    ''' <returns>Returns True if the function was successful, False otherwise.</returns>
    Public Function TwainSetAutomaticDeskew(ByVal AutoDeskew As Boolean) As Boolean
        If EnableGdTWAIN() Then
            Return GDTWAIN_AutomaticDeskew(CInt(IIf(AutoDeskew, 1, 0))) = 1
        End If
    End Function

    ''' <summary>
    ''' Determines if the indicated capability is supported by the source
    ''' </summary>
    Public Function TwainIsAutomaticDeskewAvailable() As Boolean
        If EnableGdTWAIN() Then Return TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_AUTOMATICDESKEW)
    End Function

    ''' <summary>Returns if the CAP_ENDORSER capability is available.</summary>
    ''' <returns>Returns true whenever the CAP_ENDORSER capability is available, false otherwise.</returns>
    Public Function TwainIsEndorserAvailable() As Boolean
        If EnableGdTWAIN() Then Return TwainGetCapCurrentNumeric(TwainCapabilities.CAP_ENDORSER)
    End Function
    ''' <summary>Sets the current value for the CAP_ENDORSER capability.</summary>
    ''' <param name="Number">Endorser number.</param>
    ''' <returns>Returns True if the CAP_ENDORSER capability is set to the requested value, False otherwise.</returns>
    Public Function TwainSetEndorserNumber(ByVal Number As Integer) As Boolean
        Dim i As TwainItemTypes = TwainGetCapItemType(TwainCapabilities.CAP_ENDORSER)
        Return TwainSetCapCurrentNumeric(TwainCapabilities.CAP_ENDORSER, i, Number)
    End Function
    ''' <summary>Gets the current value for the CAP_ENDORSER capability.</summary>
    ''' <returns>Returns the current value for the CAP_ENDORSER capability or -999999 in case of error.</returns>
    Public Function TwainGetEndorserNumber() As Integer
        Dim current As Double
        ' -999999 is the error sentinel documented above. Any value the source actually reports is
        ' returned as read.
        Dim ret As Integer = -999999
        ' CInt rounds the Double to the nearest integer, with halves going to the even neighbour.
        If TwainGetCapCurrentNumeric(TwainCapabilities.CAP_ENDORSER, current) Then ret = CInt(current)
        Return ret
    End Function

    ''' <summary>
    ''' Determines if the indicated capability is set in the source
    ''' </summary>
    Public Function TwainIsAutomaticDeskewEnabled() As Boolean
        Dim returnValue As Boolean = False
        Dim value As Double
        If EnableGdTWAIN() AndAlso TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_AUTOMATICDESKEW, value) Then returnValue = CBool(IIf(value = 1.0, True, False))
        Return returnValue
    End Function

    ''' <summary>
    ''' Determines if the indicated capability is supported
    ''' </summary>
    Public Function TwainIsAutomaticDiscardBlankPagesAvailable() As Boolean
        If EnableGdTWAIN() Then Return TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_AUTODISCARDBLANKPAGES)
    End Function

    ''' <summary>
    ''' Determines if the indicated capability is set
    ''' </summary>
    Public Function TwainIsAutomaticDiscardBlankPagesEnabled() As Boolean
        Dim retVal As Boolean = False
        If EnableGdTWAIN() Then
            Dim val As Double
            If TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_AUTODISCARDBLANKPAGES, val) Then
                ' -1 and positive values count as enabled; 0, -2 and other negatives count as
                ' disabled. Keep this in step with the values that
                ' TwainSetAutomaticDiscardBlankPages writes.
                retVal = ((val = -1) Or (val > 0))
            End If
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Set the indicated capability
    ''' </summary>
    Public Function TwainSetAutomaticDiscardBlankPages(ByVal AutoDiscard As Boolean) As Boolean
        ' Enabling sends -1 and disabling sends -2, not 1 and 0.
        ' TwainIsAutomaticDiscardBlankPagesEnabled treats -1 or any positive value as enabled, so
        ' the -2 written here reads back as disabled. The item type is taken from the source, so
        ' the value goes out in whatever type the source reports.
        Return TwainSetCapCurrentNumeric(TwainCapabilities.ICAP_AUTODISCARDBLANKPAGES, TwainGetCapItemType(TwainCapabilities.ICAP_AUTODISCARDBLANKPAGES), CInt(IIf(AutoDiscard, -1, -2)))
    End Function
    Public Function TwainSetAutomaticRotation(ByVal AutoRotate As Boolean) As Boolean
        Return (GDTWAIN_AutomaticRotate(CInt(IIf(AutoRotate, 1, 0))) = 1)
    End Function
    ''' <summary>
    ''' Determines if the indicated capability is supported
    ''' </summary>
    Public Function TwainIsAutomaticRotationAvailable() As Boolean
        If EnableGdTWAIN() Then Return TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_AUTOMATICROTATE)
    End Function

    ''' <summary>
    ''' Determines if the indicated capability is set
    ''' </summary>
    Public Function TwainIsAutomaticRotationEnabled() As Boolean
        Dim returnValue As Boolean = False
        Dim value As Double
        If EnableGdTWAIN() AndAlso TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_AUTOMATICROTATE, value) Then returnValue = CBool(IIf(value = 1.0, True, False))
        Return returnValue
    End Function

    ''' <summary>
    ''' Determines if the AutoScan mode supported.
    ''' </summary>
    Public Function TwainIsAutoScanAvailable() As Boolean
        If EnableGdTWAIN() Then Return TwainGetCapCurrentNumeric(TwainCapabilities.CAP_AUTOSCAN)
    End Function
    ''' <summary>
    ''' Checks if the AutoScan capability is enabled.
    ''' </summary>
    Public Function TwainIsAutoScanEnabled() As Boolean
        Dim returnValue As Boolean = False
        Dim value As Double
        If EnableGdTWAIN() AndAlso TwainGetCapCurrentNumeric(TwainCapabilities.CAP_AUTOSCAN, value) Then returnValue = CBool(IIf(value = 1.0, True, False))
        Return returnValue
    End Function
    ''' <summary>
    ''' Check if Barcode Detection is available.
    ''' </summary>
    Public Function TwainIsBarcodeDetectionAvailable() As Boolean
        If EnableGdTWAIN() Then Return TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_BARCODEDETECTIONENABLED)
    End Function
    ''' <summary>
    ''' Check if Barcode Detection is enabled.
    ''' </summary>
    Public Function TwainIsBarcodeDetectionEnabled() As Boolean
        Dim returnValue As Boolean = False
        Dim unregistered As Double
        If EnableGdTWAIN() AndAlso TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_BARCODEDETECTIONENABLED, unregistered) Then returnValue = CBool(IIf(unregistered = 1.0, True, False))
        Return returnValue
    End Function

    ''' <summary>
    ''' Determines if the capability is supported
    ''' </summary>
    Public Function TwainIsAutoFeedAvailable() As Boolean
        If EnableGdTWAIN() Then Return TwainGetCapCurrentNumeric(TwainCapabilities.CAP_AUTOFEED)
    End Function

    ''' <summary>
    ''' Determines if the capability is set
    ''' </summary>
    Public Function TwainIsAutoFeedEnabled() As Boolean
        Dim returnValue As Boolean = False
        Dim unregistered As Double
        If EnableGdTWAIN() AndAlso TwainGetCapCurrentNumeric(TwainCapabilities.CAP_AUTOFEED, unregistered) Then returnValue = CBool(IIf(unregistered = 1, True, False))
        Return returnValue
    End Function

    ''' <summary>
    ''' Determines if AutoBrightness capability is supported.
    ''' </summary>
    Public Function TwainIsAutoBrightnessAvailable() As Boolean
        If EnableGdTWAIN() Then Return TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_AUTOBRIGHT)
    End Function

    ''' <summary>
    ''' Checks if the AutoBrightness capability is enabled.
    ''' </summary>
    Public Function TwainIsAutoBrightnessEnabled() As Boolean
        Dim returnValue As Boolean = False
        Dim unregistered As Double
        If EnableGdTWAIN() AndAlso TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_AUTOBRIGHT, unregistered) Then returnValue = CBool(IIf(unregistered = 1, True, False))
        Return returnValue
    End Function

    ''' <summary>
    ''' Enables automatic image-capture.
    ''' </summary>
    Public Function TwainSetAutoScan(ByVal AutoScan As Boolean) As Boolean
        Return (GDTWAIN_SetAutoScan(CInt(IIf(AutoScan, 1, 0))) = 1)
    End Function

    ''' <summary>
    ''' Sets the bit depth of the image. 
    ''' </summary>
    ''' <param name="BitDepth">1, 8, 24 and 32 are examples of standard supported bitdepths.</param>
    ''' <returns>Returns True if the function was successful, False otherwise.</returns>
    Public Function TwainSetBitDepth(ByVal BitDepth As Integer) As Boolean
        Return (GDTWAIN_SetBitDepth(BitDepth) = 1)
    End Function

    ''' <summary>
    ''' Specifies the intensity balance between white and black.
    ''' </summary>
    ''' <param name="Brightness">Brightness value.</param>
    ''' <returns>Returns True if the function was successful, False otherwise.</returns>
    Public Function TwainSetBrightness(ByVal Brightness As Integer) As Boolean
        Dim returnValue As Boolean

        returnValue = (GDTWAIN_SetBrightness(Brightness) = 1)
        ' If the dedicated brightness call fails, the generic capability setter is tried with the
        ' item type the source reports for ICAP_BRIGHTNESS.
        If returnValue = False Then returnValue = TwainSetCapCurrentNumeric(TwainCapabilities.ICAP_BRIGHTNESS, TwainGetCapItemType(TwainCapabilities.ICAP_BRIGHTNESS), Brightness)

        Return returnValue
    End Function
    ''' <summary>
    ''' Sets the level of intensity difference between light and dark in the image.
    ''' </summary>
    ''' <param name="Contrast"> Contrast expressed as a numeric.</param>
    ''' <returns>Returns True if the function was successful, False otherwise</returns>
    Public Function TwainSetContrast(ByVal Contrast As Integer) As Boolean
        Dim returnValue As Boolean

        returnValue = (GDTWAIN_SetContrast(Contrast) = 1)
        ' This is the same fallback as brightness, using ICAP_CONTRAST and its reported item type.
        If returnValue = False Then returnValue = TwainSetCapCurrentNumeric(TwainCapabilities.ICAP_CONTRAST, TwainGetCapItemType(TwainCapabilities.ICAP_CONTRAST), Contrast)

        Return returnValue
    End Function

    ''' <summary>
    ''' Select the colorspace you wish to use.
    ''' </summary>
    ''' <param name="PixelType">The pixel type to use.</param>
    Public Function TwainSetPixelType(ByVal PixelType As TwainPixelType) As Boolean
        Dim result As Boolean

        ' The enum's integer value is what the native call receives.
        result = (GDTWAIN_SetCurrentPixelType(CInt(PixelType)) = 1)

        Return result
    End Function

    ''' <summary>
    ''' Set resolution to be used by the scanner
    ''' </summary>
    ''' <param name="Resolution">Resolution in DPI such as 100, 200, etc.</param>
    ''' <returns>Returns true whenever the function was successful, false otherwise.</returns>
    Public Function TwainSetResolution(ByVal Resolution As Integer) As Boolean

        ' The resolution is passed unchanged in DPI. Only a result of exactly 1 counts as success.
        Return (GDTWAIN_SetCurrentResolution(Resolution) = 1)
    End Function

    ''' <summary>
    ''' <para>Enables / Disables debug mode.</para>
    ''' </summary>
    ''' <param name="DebugMode">Boolean value. Set True to enable the debug mode.</param>
    Public Sub TwainSetDebugMode(ByVal DebugMode As Boolean)
        GDTWAIN_SetDebugMode(CInt(IIf(DebugMode, 1, 0)))
    End Sub

    ''' <summary>
    ''' Informs GdTwain.dll where to look for the TWAIN source manager.
    ''' </summary>
    ''' <param name="DSMPath">String value representing the DSM Path.</param>
    Public Sub TwainSetDSMPath(ByVal DSMPath As String)
        If EnableGdTWAIN() Then GDTWAIN_SetDSMPath(DSMPath)
    End Sub

    ''' <summary>
    ''' Enables / Disables TWAIN error messages.
    ''' </summary>
    ''' <param name="ShowErrors">Boolean value. Set True to display TWAIN error messages.</param>
    Public Sub TwainSetErrorMessage(ByVal ShowErrors As Boolean)
        GDTWAIN_SetShowError(CInt(IIf(ShowErrors, 1, 0)))
    End Sub

    ''' <summary>
    ''' Set the layout of the image if supported (Left, Top, Right, Bottom in Inches)
    ''' </summary>
    Public Function TwainSetImageLayout(ByVal Left As Double, ByVal Top As Double, ByVal Right As Double, ByVal Bottom As Double) As Boolean
        ' The paper size is cleared to NONE before the frame is set, so the explicit
        ' Left/Top/Right/Bottom frame is not tied to a named paper size. The result of that call
        ' is ignored, so the layout call is made even if the source refuses it.
        TwainSetPaperSize(TwainPaperSize.NONE)
        Return (GDTWAIN_SetImageLayout(Left, Top, Right, Bottom) = 1)
    End Function

    ''' <summary>
    ''' Get the current layout of the image if supported (Left, Top, Right, Bottom in Inches)
    ''' </summary>
    Public Function TwainGetImageLayout(ByRef Left As Double, ByRef Top As Double, ByRef Right As Double, ByRef Bottom As Double) As Boolean
        Return (GDTWAIN_GetImageLayout(Left, Top, Right, Bottom) = 1)
    End Function

    ''' <summary>
    ''' Shows / Hides the TWAIN UI prior to the scan.
    ''' (set to true if you just want to acquire using default TWAIN settings)
    ''' </summary>
    Public Sub TwainSetHideUI(ByVal Hide As Boolean)
        GDTWAIN_SetHideUI(CInt(IIf(Hide, 1, 0)))
    End Sub

    ''' <summary>
    ''' Shows the TWAIN UI as modal or modeless.
    ''' </summary>
    Public Sub TwainSetModalUI(ByVal ModalUI As Boolean)
        GDTWAIN_SetModalUI(CInt(IIf(ModalUI, 1, 0)))
    End Sub

    ''' <summary>
    ''' Shows / Hides the TWAIN UI indicators.
    ''' </summary>
    Public Function TwainSetIndicators(ByVal ShowIndicator As Boolean) As Boolean
        Return (GDTWAIN_SetIndicators(CInt(IIf(ShowIndicator, 1, 0))) = 1)
    End Function

    ''' <summary>
    ''' Enables / Disables the transfer of multiple images.
    ''' </summary>
    Public Sub TwainSetMultiTransfer(ByVal MultiTransfer As Boolean)
        Dim multi As Integer = CInt(IIf(MultiTransfer, 1, 0))
        GDTWAIN_SetMultiTransfer(multi)
    End Sub

    ''' <summary>
    ''' Set the size of the paper
    ''' </summary>
    ''' <param name="Size">TwainPaperSize (LETTER, LEGAL, A4, ...)</param>
    Public Function TwainSetPaperSize(ByVal Size As TwainPaperSize) As Boolean
        Return (GDTWAIN_SetPaperSize(CInt(Size)) = 1)
    End Function

    ''' <summary>
    ''' Negotiates the number of images to transfer.
    ''' </summary>
    ''' <returns>Returns True if the function was successful, False otherwise.</returns>
    Public Function TwainSetXferCount(ByVal Xfers As Integer) As Boolean
        ' Only a native result of exactly 1 counts as success.
        Return (GDTWAIN_NegotiateXferCount(Xfers) = 1)
    End Function

    ''' <summary>
    ''' Presents the setup dialog of the data source. The source must be opened first.
    ''' </summary>
    ''' <returns>Returns True if the function was successful, False otherwise.</returns>
    Public Function TwainShowSetupDialogSource(ByVal HANDLE As System.IntPtr) As Boolean

        If EnableGdTWAIN() Then
            ' State 4 or higher means a source is open. Below that, m_Stat is set to BadTwainState
            ' and the function falls through, returning the default False.
            If CInt(TwainGetState()) >= 4 Then
                Return GDTWAIN_SourceSetup(HANDLE) = 1
            Else
                m_Stat = TorreZoStatus.BadTwainState
            End If
        End If
    End Function

    ''' <summary>
    ''' Unload the TWAIN source manager
    ''' </summary>
    ''' <param name="HANDLE">An IntPtr handle (0 to use the desktop window).</param>
    Public Function TwainUnloadSourceManager(ByVal HANDLE As System.IntPtr) As Boolean
        ' Without GdTWAIN the function returns the default False and nothing is unloaded.
        If EnableGdTWAIN() Then Return GDTWAIN_UnloadSourceManager2(HANDLE) = 1
    End Function
#End Region

#Region "GdPdfPlug"
    ''' <summary>Tries to decrypt an encrypted document with an empty password.</summary>
    ''' <param name="hPdf">Specifies a Pdf document handle.</param>
    ''' <returns>Returns false if the encrypted PDF document cannot be decrypted</returns>
    Private Function PdfReaderCheckEncryption(ByVal hPdf As Integer) As Boolean
        PdfReaderCheckEncryption = True
        ' An encrypted document gets one attempt with an empty password. The result is returned,
        ' but the loaders ignore it. Every reader method instead checks PdfReaderIsEncrypted and
        ' refuses with PdfDocumentMustBeUnencrypted while it reports True.
        If PdfReaderIsEncrypted(hPdf) Then PdfReaderCheckEncryption = PdfReaderSetPassword(hPdf, "")
    End Function
    ''' <summary>
    ''' <p>Extracts an image from the specified Pdf Document. The image is extracted with its original pixel format and resolution.</p>
    ''' <p>See Also PdfReaderGetImageCount()</p>
    ''' </summary>
    ''' <param name="hPdf">Integer value specifying a PDF document handle</param>
    ''' <param name="ImageNo">Image index (starting at 1) from which to extract an image.</param>
    ''' <returns>Returns an &lt;Integer&gt; value specifying the ID of an image loaded into memory or 0 on failure</returns>
    Public Function PdfReaderExtractImage(ByVal hPdf As Integer, ByVal ImageNo As Integer) As Integer
        Dim hImage As Integer = 0
        Dim hImageSource As Integer
        If Not PdfReaderIsEncrypted(hPdf) Then
            ' ImageNo is 1-based and must lie between 1 and the image count. Outside that range
            ' nothing is extracted and 0 is returned.
            If PdfReaderGetImageCount(hPdf) >= ImageNo And ImageNo > 0 Then
                Dim gdpImage As System.IntPtr
                Dim hres, vres As Single
                hImageSource = 0

                ' The plugin counts images from 0, so ImageNo 1 becomes index 0.
                gdpImage = GDPDFPLUG_GetImage(New IntPtr(hPdf), ImageNo - 1)
                m_Stat = modMain.LoadFromGdiPlusImage(hImageSource, gdpImage, True)

                If m_Stat = TorreZoStatus.OK Then
                    ' The loaded image is cloned and the intermediate one released. Only the clone
                    ' in hImage reaches the caller, who owns it.
                    m_Stat = modMain.CreateClonedGdPictureImageI(hImageSource, hImage, True)
                    ReleaseGdPictureImage(hImageSource)

                    If m_Stat = TorreZoStatus.OK Then
                        ' The resolution stored in the PDF is applied to the clone, so the
                        ' extracted image keeps its original DPI and not a default.
                        GDPDFPLUG_GetImageResolution(New IntPtr(hPdf), ImageNo - 1, hres, vres)
                        modMain.SetResolution(hImage, hres, vres, False)
                    End If
                End If
            End If
        Else
            ' An encrypted document never reaches the count or range check, so hImage stays 0.
            m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
        End If
        Return hImage
    End Function

    ''' <summary>Returns the number of images present in the PDF document.</summary>
    ''' <param name="hPdf">Specifies a Pdf document handle.</param>
    Public Function PdfReaderGetImageCount(ByVal hPdf As Integer) As Integer
        If Not PdfReaderIsEncrypted(hPdf) Then
            m_Stat = TorreZoStatus.OK
            Return GDPDFPLUG_GetImageCount(New IntPtr(hPdf))
        Else
            m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            ' -1 marks an encrypted document. A real count is never negative, so callers can tell
            ' the two apart.
            Return -1
        End If
    End Function

    ''' <summary>
    ''' PDF handles are carried as Integer. A document whose pointer does not fit in 32 bits is
    ''' closed again and reported as not opened (0).
    ''' </summary>
    Private Function PdfReaderHandle(ByVal hDoc As IntPtr) As Integer
        If hDoc.ToInt64() > Integer.MaxValue OrElse hDoc.ToInt64() < Integer.MinValue Then
            GDPDFPLUG_Close(hDoc)
            Return 0
        End If
        Return hDoc.ToInt32()
    End Function

    ''' <summary>Create a PdfReader instance and loads a PDF file from the specified path.</summary>
    ''' <param name="FilePath">Filename of the PDF document to load.</param>
    ''' <returns>Returns a &lt;Integer&gt; value specifying the handle of the PDF document or 0 on failure.</returns>
    Public Function PdfReaderLoadFromFile(ByVal FilePath As String) As Integer
        Dim hPdf As Integer = 0
        modUnlock.CheckLicensePdfReader()
        If EnableGdpdfPlug() Then
            ' The plugin is unlocked before any document is loaded from it.
            UnlockPdfPlug()
            hPdf = PdfReaderHandle(GDPDFPLUGLoadFromFile(FilePath))
            If hPdf <> 0 Then
                ' The return value is not used. Whether the document can actually be read is
                ' decided per call by the encryption check in each reader method.
                PdfReaderCheckEncryption(hPdf)
                m_Stat = TorreZoStatus.OK
            Else
                m_Stat = TorreZoStatus.PdfRasterizerCanNotOpenFile
            End If
        Else
            m_Stat = TorreZoStatus.PdfRasterizerPluginNotLoaded
        End If
        Return hPdf
    End Function

    ''' <summary>Create a PdfReader instance and loads a PDF file from a Stream object.</summary>
    ''' <param name="Stream">[in] Contains the PDF document to load.</param>
    ''' <returns>Returns a &lt;Integer&gt; value specifying the handle of the PDF document or 0 on failure.</returns>
    Public Function PdfReaderLoadFromStream(ByVal Stream As System.IO.Stream) As Integer
        Dim hPdf As Integer = 0
        modUnlock.CheckLicensePdfReader()
        If EnableGdpdfPlug() Then
            UnlockPdfPlug()
            ' The .NET Stream is wrapped as a COM IStream because the plugin reads through that
            ' interface.
            Dim UStream As System.Runtime.InteropServices.ComTypes.IStream = New IStreamAdapter(Stream)
            hPdf = PdfReaderHandle(GDPDFPLUGLoadFromStream(UStream))
            If hPdf <> 0 Then
                ' As in PdfReaderLoadFromFile, m_Stat is OK once a handle exists, even if the
                ' document stays encrypted.
                PdfReaderCheckEncryption(hPdf)
                m_Stat = TorreZoStatus.OK
            Else
                m_Stat = TorreZoStatus.PdfRasterizerCanNotOpenFile
            End If
        Else
            m_Stat = TorreZoStatus.PdfRasterizerPluginNotLoaded
        End If
        Return hPdf
    End Function

    ''' <summary>Close the specified PdfReader instance</summary>
    ''' <param name="HPdf">Specifies a PdfReader handle.</param>
    Public Function PdfReaderCloseDocument(ByVal hPdf As Integer) As Boolean
        Return GDPDFPLUG_Close(New IntPtr(hPdf)) = 1
    End Function

    ''' <summary>Set the password for the PdfReader instance</summary>
    ''' <param name="hPdf">Specifies a PdfReader handle.</param>
    ''' <param name="PassWord">A valid password for the PDF document</param>
    Public Function PdfReaderSetPassword(ByVal hPdf As Integer, ByVal PassWord As String) As Boolean
        ' Any nonzero result from the plugin counts as True.
        Return CBool(GDPDFPLUGSetPassword(New IntPtr(hPdf), PassWord))
    End Function

    ''' <summary>
    ''' Sets the specified page number of the specified PdfReader instance.
    ''' You can retrieve the current page number using PdfReaderGetCurrentPage
    ''' </summary>
    ''' <param name="hPdf">Specifies a PdfReader handle.</param>
    ''' <param name="PageNo">The page number to set</param>
    Public Function PdfReaderSelectPage(ByVal hPdf As Integer, ByVal PageNo As Integer) As Boolean
        If Not PdfReaderIsEncrypted(hPdf) Then
            m_Stat = TorreZoStatus.OK
            ' Any nonzero result from the plugin counts as a successful page selection.
            Return CBool(GDPDFPLUGSelectPage(New IntPtr(hPdf), PageNo))
        Else
            m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            Return CBool(False)
        End If
    End Function

    ''' <summary>
    ''' Gets the current page number of the PdfReader instance
    ''' </summary>
    ''' <param name="hPdf">Specifies a PdfReader handle.</param>
    Public Function PdfReaderGetCurrentPage(ByVal hPdf As Integer) As Integer
        If Not PdfReaderIsEncrypted(hPdf) Then
            m_Stat = TorreZoStatus.OK
            Return GDPDFPLUG_GetCurrentPage(New IntPtr(hPdf))
        Else
            m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            ' 0 is never a valid page, so it doubles as the refusal value for encrypted documents.
            Return 0
        End If
    End Function

    ''' <summary>Indicates if the PDF documents uses a security-handler to protect its content.</summary>
    ''' <param name="HPdf">Specifies a PdfReader handle.</param>
    ''' <returns>Returns true if the input document uses a security-handler and restricts the access to the content.</returns>
    Public Function PdfReaderIsEncrypted(ByVal hPdf As Integer) As Boolean
        ' Only a plugin result of exactly 1 counts as encrypted. Every other value is treated as
        ' unencrypted.
        Return GDPDFPLUG_HasEncryption(New IntPtr(hPdf)) = 1
    End Function

    ''' <summary>Returns the encryption scheme used to protect a PDF document.</summary>
    ''' <param name="HPdf">Specifies a PdfReader handle.</param>
    ''' <returns>Returns the PDF encryption scheme used to protect a PDF document as a &lt;PdfEncryption&gt; value</returns>
    Public Function PdfReaderGetEncryptionScheme(ByVal hPdf As Integer) As PdfEncryption
        Return GDPDFPLUGGetEncryptionScheme(New IntPtr(hPdf))
    End Function

    ''' <summary>Returns the width of the current PDF page.</summary>
    ''' <param name="hPdf">Specifies a PdfReader handle.</param>
    ''' <returns>Returns the width of the current PDF page as a &lt;Double&gt; value.</returns>
    Public Function PdfReaderGetPageWidth(ByVal hPdf As Integer) As Double
        If Not PdfReaderIsEncrypted(hPdf) Then
            m_Stat = TorreZoStatus.OK
            Return GDPDFPLUG_PageWidth(New IntPtr(hPdf))
        Else
            m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
            ' A width of 0 marks refusal for an encrypted document. m_Stat tells this apart from a
            ' real zero-width page.
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Renders the current page to a new TorreZo image at the specified resolution.
    ''' </summary>
    ''' <param name="hPdf">Specifies a PdfReader handle.</param>
    ''' <param name="DPI">Resolution, in dots per inch, of the redering.</param>
    ''' <param name="RenderFormFields">Specifies if form fields contained in the PDF document should be rendered or not.</param>
    ''' <returns>Returns an &lt;Integer&gt; value specifying the ID of an image loaded into memory or 0 on failure</returns>
    Public Function PdfReaderRenderPageToGdPictureImage(ByVal hPdf As Integer, ByVal DPI As Double, ByVal RenderFormFields As Boolean) As Integer
        Dim hPageImage As Integer = 0

        If Not PdfReaderIsEncrypted(hPdf) Then
            ' The page passed is the one PdfReaderGetCurrentPage reports, rendered at zoom 1.0.
            ' Select the page with PdfReaderSelectPage before calling.
            m_Stat = GDPDFPLUGRenderPageToGdPictureImage(hPageImage, New IntPtr(hPdf), PdfReaderGetCurrentPage(hPdf), 1.0, DPI, True, RenderFormFields, System.Drawing.RotateFlipType.RotateNoneFlipNone, modgdpdfplug.PdfRasterDestinationDev.PRDScreen, 0, 0)
        Else
            m_Stat = TorreZoStatus.PdfDocumentMustBeUnencrypted
        End If
        Return hPageImage
    End Function

    ''' <summary>
    ''' Draws a thumbnail for the current page
    ''' </summary>
    ''' <param name="hPdf">Specifies a PdfReader handle.</param>
    ''' <param name="Width">Maximum width of thumbnail</param>
    ''' <param name="Height">Maximum height of thumbnail</param>
    ''' <param name="BackColor">Background color of thumbnail</param>
    Public Function PdfReaderGetPageThumbnail(ByVal hPdf As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal BackColor As System.Drawing.Color) As Integer
        Dim hImage As Integer = 0
        Dim hImageSource As Integer
        Dim z As Double
        Dim CurrentPage As Integer
        CurrentPage = PdfReaderGetCurrentPage(hPdf)
        ' PdfReaderGetCurrentPage returns 0 for an encrypted document. In that case no thumbnail
        ' is made, the function returns 0, and m_Stat holds PdfDocumentMustBeUnencrypted.
        If CurrentPage > 0 Then
            Dim zoomForHeight, zoomForWidth As Double
            ' Taking the larger of the two zooms makes the render cover the thumbnail box in both
            ' directions. For example, a width zoom of 0.5 and a height zoom of 0.8 give 0.8.
            zoomForHeight = GDPDFPLUGGetZoomForHeight(New IntPtr(hPdf), Height, System.Drawing.RotateFlipType.RotateNoneFlipNone, CurrentPage)
            zoomForWidth = GDPDFPLUGGetZoomForWidth(New IntPtr(hPdf), Width, System.Drawing.RotateFlipType.RotateNoneFlipNone, CurrentPage)
            If zoomForHeight > zoomForWidth Then
                z = zoomForHeight
            Else
                z = zoomForWidth
            End If

            ' Thumbnails always render at 96 DPI with form fields included, whatever the caller
            ' used for full-page renders.
            m_Stat = GDPDFPLUGRenderPageToGdPictureImage(hImageSource, New IntPtr(hPdf), CurrentPage, z, 96.0, True, True, System.Drawing.RotateFlipType.RotateNoneFlipNone, modgdpdfplug.PdfRasterDestinationDev.PRDScreen, 0, 0)

            If m_Stat = TorreZoStatus.OK Then
                ' CreateThumbnailHQ scales the oversized render down into Width x Height and fills
                ' any uncovered area with BackColor.
                m_Stat = modMain.CreateThumbnailHQ(hImageSource, hImage, Width, Height, BackColor)
                ' The intermediate render is released here once the thumbnail has been attempted,
                ' whether or not that step succeeded. A failed render skips both steps and returns
                ' 0.
                modMain.DisposeImage(hImageSource)
            End If
        End If
        Return hImage
    End Function

#End Region

End Class
