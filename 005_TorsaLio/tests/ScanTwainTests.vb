Imports System.IO
Imports Xunit
Imports TorsaLio

''' <summary>
''' The scanner tests share one TWAIN session (the stand-in library keeps a single state machine)
''' and the settings read from the environment, so they never run side by side.
''' </summary>
<CollectionDefinition("Scan devices", DisableParallelization:=True)>
Public Class ScanDevicesCollection
End Class

''' <summary>
''' TWAIN acquisition on the stand-in source manager of stubs/twain (two sources: a flatbed and
''' feeder scanner, a camera). The public calls that check the TWAIN licence first (open source,
''' acquire) are entered behind the check, through the Friend import module and bitmap manager
''' they hand on to.
''' </summary>
<Collection("Scan devices")>
Public Class ScanTwainTests
    Implements IDisposable

    ''' <summary>
    ''' These names match what the source list reports for source 1 and source 2.
    ''' </summary>
    Private Const Scanner As String = "TorsaLio Stand-in Scanner"
    Private Const Camera As String = "TorsaLio Stand-in Camera"
    ''' <summary>
    ''' This object serves the listing, state and negotiation calls. Licence-checked steps go
    ''' straight to modGdTwain or the bitmap manager.
    ''' </summary>
    Private ReadOnly m_Img As New TorsaLio.GdPictureImaging()
    Private ReadOnly m_Dir As String = Path.Combine(Path.GetTempPath(), "twain-tests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(m_Dir)
        ' The reset runs in both the constructor and Dispose, so each test starts and ends with no
        ' environment overrides, the manager unloaded and the same transfer settings, whatever an
        ' earlier test left.
        ResetSession()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ResetSession()
        Directory.Delete(m_Dir, True)
    End Sub

    Private Shared Sub ResetSession()
        ' Clearing both variables restores the default two-source list with no cancel.
        Environment.SetEnvironmentVariable("TWAIN_STANDIN_SOURCES", Nothing)
        Environment.SetEnvironmentVariable("TWAIN_STANDIN_CANCEL", Nothing)
        ' Unloading drops any open source and the manager, so the next call starts the session
        ' again. For example, TwainGetSourceCount then leaves the state at SOURCE_MANAGER_OPEN.
        modGdTwain.GDTWAIN_UnloadSourceManager2(IntPtr.Zero)
        ' Multi-transfer and auto-close are off, the transfer mode is 0 and the UI is hidden.
        ' Tests that need other settings set them themselves.
        modGdTwain.GDTWAIN_SetMultiTransfer(0)
        modGdTwain.GDTWAIN_AutoSourceClose(0)
        modGdTwain.GDTWAIN_SetTransferMode(0)
        modGdTwain.GDTWAIN_SetHideUI(1)
    End Sub

    Private Shared Function Open(name As String) As Boolean
        ' What TwainOpenSource does after its licence check.
        Return modGdTwain.GDTWAIN_OpenSource2(IntPtr.Zero, name) = 1
    End Function

    ''' <summary>What TwainAcquireToGdPictureImage does after its licence check, for a native transfer.</summary>
    Private Shared Function AcquireToImage() As Integer
        Dim dib As IntPtr = modGdTwain.GDTWAIN_AcquireNative(IntPtr.Zero)
        ' A zero pointer means nothing was transferred, for example after a cancel or with no
        ' source, and it is reported as id 0.
        If dib = IntPtr.Zero Then Return 0
        Dim id As Integer
        Assert.Equal(GdPictureStatus.OK, Globals.GdPictureBitmapManager.LoadFromGdiDib(id, dib, True, True))
        Return id
    End Function

    <Fact>
    Public Sub ListsTheSourcesWithTheirDetails()
        ' Counting the sources opens the manager, as the state check on the next line shows.
        Assert.Equal(2, m_Img.TwainGetSourceCount(IntPtr.Zero))
        Assert.Equal(TwainStatus.TWAIN_SOURCE_MANAGER_OPEN, m_Img.TwainGetState())
        ' Source numbers are 1-based: 1 is the scanner and 2 is the camera.
        Assert.Equal(Camera, m_Img.TwainGetSourceName(IntPtr.Zero, 2))
        Assert.Equal("Flatbed and ADF", m_Img.TwainGetSourceFamily(IntPtr.Zero, 1))
        Assert.Equal("TorsaLio Stand-ins", m_Img.TwainGetSourceManufacturer(IntPtr.Zero, 2))
        Dim major, minor As Integer, language As TwainLanguage, country As TwainCountry, info As String = ""
        Assert.Equal(GdPictureStatus.OK, m_Img.TwainGetSourceVersionInfo(IntPtr.Zero, 2, major, minor, language, country, info))
        Assert.Equal(1, major)
        Assert.Equal(0, minor)
        Assert.Equal(TwainLanguage.ENGLISH, language)
        Assert.Equal(TwainCountry.USA, country)
        Assert.Equal("1.0 stand-in camera", info)
        Assert.Equal(Scanner, m_Img.TwainGetDefaultSourceName(IntPtr.Zero))
    End Sub

    <Fact>
    Public Sub ASourceNumberPastTheListIsAnError()
        ' With two sources, number 3 gives an empty name, and GetStat reports TwainError.
        Assert.Equal("", m_Img.TwainGetSourceName(IntPtr.Zero, 3))
        Assert.Equal(GdPictureStatus.TwainError, m_Img.GetStat())
    End Sub

    <Fact>
    Public Sub WithNoSourceNothingOpens()
        ' This is set after ResetSession cleared it, and Dispose clears it again.
        Environment.SetEnvironmentVariable("TWAIN_STANDIN_SOURCES", "none")
        Assert.Equal(0, m_Img.TwainGetSourceCount(IntPtr.Zero))
        ' With an empty list, opening the default source returns 0 with NODS, acquiring gives a
        ' zero pointer, and the state does not advance.
        Assert.Equal(0, modGdTwain.GDTWAIN_OpenDefaultSource2(IntPtr.Zero))
        Assert.Equal(TwainConditionCode.TWCC_NODS, m_Img.TwainGetLastConditionCode())
        Assert.Equal(IntPtr.Zero, modGdTwain.GDTWAIN_AcquireNative(IntPtr.Zero))
        Assert.Equal(TwainStatus.TWAIN_SOURCE_MANAGER_OPEN, m_Img.TwainGetState())
    End Sub

    <Fact>
    Public Sub OpensASourceAndNegotiatesItsCapabilities()
        Assert.True(Open(Scanner))
        Assert.Equal(TwainStatus.TWAIN_SOURCE_OPEN, m_Img.TwainGetState())
        Assert.Equal(Scanner, m_Img.TwainGetCurrentSourceName(IntPtr.Zero))
        Assert.Equal(6, m_Img.TwainGetAvailableXResolutionCount())
        ' The resolution list is also 1-based: the sixth and last entry is 600.
        Assert.Equal(600, m_Img.TwainGetAvailableXResolutionNo(6))
        ' 300 is among the offered values, so setting it succeeds; the next test tries 301.
        Assert.True(m_Img.TwainSetCapCurrentNumeric(TwainCapabilities.ICAP_XRESOLUTION, TwainItemTypes.TWTY_FIX32, 300))
        Assert.Equal(300, m_Img.TwainGetResolution())
        Assert.True(m_Img.TwainIsPixelTypeAvailable(TwainPixelType.TWPT_GRAY))
        Assert.True(m_Img.TwainSetPixelType(TwainPixelType.TWPT_GRAY))
        ' Choosing gray gives a depth of 8 bits.
        Assert.Equal(8, m_Img.TwainGetBitDepth())
        Dim min, max, [step] As Double
        Assert.True(m_Img.TwainGetCapRangeNumeric(TwainCapabilities.ICAP_BRIGHTNESS, min, max, [step]))
        Assert.Equal(-1000, min)
        Assert.Equal(1000, max)
        Assert.True(m_Img.TwainSetBrightness(-200))
        Assert.Equal(-200, m_Img.TwainGetBrightness())
        Assert.True(m_Img.TwainSetImageLayout(1, 1, 3, 2))
        Dim l, t, r, b As Double
        Assert.True(m_Img.TwainGetImageLayout(l, t, r, b))
        Assert.Equal({1.0, 1.0, 3.0, 2.0}, {l, t, r, b})
    End Sub

    <Fact>
    Public Sub AValueTheSourceDoesNotOfferIsRefused()
        Assert.True(Open(Scanner))
        ' The value 301 is not offered, so the call fails with BADVALUE and the resolution stays
        ' at the 100 a freshly opened source reports.
        Assert.False(m_Img.TwainSetCapCurrentNumeric(TwainCapabilities.ICAP_XRESOLUTION, TwainItemTypes.TWTY_FIX32, 301))
        Assert.Equal(TwainConditionCode.TWCC_BADVALUE, m_Img.TwainGetLastConditionCode())
        Assert.Equal(100, m_Img.TwainGetResolution())
    End Sub

    <Fact>
    Public Sub ACapabilityTheSourceLacksIsReportedUnsupported()
        Assert.True(Open(Camera))
        Dim value As Double
        ' The camera lacks the feeder capability, so reading it gives CAPUNSUPPORTED. The feeder,
        ' duplex and gray checks that follow also come back False.
        Assert.False(m_Img.TwainGetCapCurrentNumeric(TwainCapabilities.CAP_FEEDERENABLED, value))
        Assert.Equal(TwainConditionCode.TWCC_CAPUNSUPPORTED, m_Img.TwainGetLastConditionCode())
        Assert.False(m_Img.TwainHasFeeder())
        Assert.False(m_Img.TwainEnableDuplex(True))
        Assert.False(m_Img.TwainIsPixelTypeAvailable(TwainPixelType.TWPT_GRAY))
    End Sub

    <Fact>
    Public Sub AcquiresAPageToAnImage()
        Assert.True(Open(Scanner))
        Assert.True(m_Img.TwainSetResolution(150))
        Dim id As Integer = AcquireToImage()
        Try
            Assert.NotEqual(0, id)
            Assert.Equal(1275, m_Img.GetWidth(id))      ' 8.5 in at 150 dpi
            Assert.Equal(1754, m_Img.GetHeight(id))     ' 11.69 in at 150 dpi
            Assert.Equal(150.0F, m_Img.GetHorizontalResolution(id))
            ' With multi-transfer and auto-close both off from ResetSession, one transfer leaves
            ' the session at source open.
            Assert.Equal(TwainStatus.TWAIN_SOURCE_OPEN, m_Img.TwainGetState())
        Finally
            ' This runs even when an assertion fails, including with id 0 after a failed
            ' acquisition.
            m_Img.ReleaseGdPictureImage(id)
        End Try
    End Sub

    <Fact>
    Public Sub AcquiresAPageToAFile()
        Assert.True(Open(Scanner))
        Assert.True(m_Img.TwainIsFileTransferModeAvailable())
        Assert.True(m_Img.TwainSetImageFileFormat(TwainImageFileFormats.TWFF_TIFF))
        Dim target As String = Path.Combine(m_Dir, "page")
        ' What TwainAcquireToFile does after its licence check.
        modGdTwain.GDTWAIN_SetTransferMode(TwainTransferModes.TWSX_FILE)
        modGdTwain.GDTWAIN_SetFilePathTransfer(target)
        ' In file mode the native call returns a zero pointer, so success is judged by
        ' LastTransferMode and TwainLastXferFail instead.
        Assert.Equal(IntPtr.Zero, modGdTwain.GDTWAIN_AcquireNative(IntPtr.Zero))
        Assert.Equal(TwainTransferModes.TWSX_FILE, CType(modGdTwain.GDTWAIN_LastTransferMode(), TwainTransferModes))
        Assert.False(m_Img.TwainLastXferFail())
        ' The file is opened at the reported path with an underscore appended.
        Dim written As String = Runtime.InteropServices.Marshal.PtrToStringAnsi(modGdTwain.GDTWAIN_GetFilePathTransfer()) & "_"
        Using bmp As New Bitmap(written)
            ' 850 pixels is 8.5 in at the 100 dpi the source keeps when no resolution is set.
            Assert.Equal(850, bmp.Width)
            Assert.Equal(Imaging.ImageFormat.Tiff.Guid, bmp.RawFormat.Guid)
        End Using
    End Sub

    <Fact>
    Public Sub AcquiresEveryPageInTheFeeder()
        Assert.True(Open(Scanner))
        Assert.True(m_Img.TwainHasFeeder())
        Assert.True(m_Img.TwainSelectFeeder(True))
        Assert.True(m_Img.TwainIsFeederLoaded())
        ' With multi-transfer on, the loop goes on while the state stays at TRANSFER_READY or
        ' above. It stops on a zero pointer or when the state falls back.
        m_Img.TwainSetMultiTransfer(True)
        Dim pages As Integer = 0
        Do
            Dim dib As IntPtr = modGdTwain.GDTWAIN_AcquireNative(IntPtr.Zero)
            If dib = IntPtr.Zero Then Exit Do
            pages += 1
            ' Each DIB is freed right away because it is only counted, never loaded.
            modGdTwain.GDTWAIN_FreeNative(dib)
        Loop While m_Img.TwainGetState() >= TwainStatus.TWAIN_TRANSFER_READY
        Assert.Equal(3, pages)
        Assert.False(m_Img.TwainIsFeederLoaded())
        ' With the feeder empty the next acquisition fails.
        Assert.Equal(IntPtr.Zero, modGdTwain.GDTWAIN_AcquireNative(IntPtr.Zero))
        Assert.True(m_Img.TwainLastXferFail())
    End Sub

    <Fact>
    Public Sub DuplexGivesBothSidesOfEverySheet()
        Assert.True(Open(Scanner))
        Assert.True(m_Img.TwainSelectFeeder(True))
        Assert.True(m_Img.TwainEnableDuplex(True))
        Assert.True(m_Img.TwainIsDuplexEnabled())
        m_Img.TwainSetMultiTransfer(True)
        modGdTwain.GDTWAIN_FreeNative(modGdTwain.GDTWAIN_AcquireNative(IntPtr.Zero))
        ' Three sheets with two sides each make six images; after the first transfer, five are
        ' pending.
        Assert.Equal(5, m_Img.TwainGetPendingXfersCount())
    End Sub

    <Fact>
    Public Sub ACancelledAcquisitionReportsTheClosedSource()
        Assert.True(Open(Scanner))
        ' The UI is shown and a cancel is requested through the environment, so the acquisition
        ' returns id 0.
        m_Img.TwainSetHideUI(False)
        Environment.SetEnvironmentVariable("TWAIN_STANDIN_CANCEL", "1")
        Assert.Equal(0, AcquireToImage())
        Assert.True(m_Img.TwainUserClosedSource())
        Assert.Equal(TwainResultCode.TWRC_CANCEL, m_Img.TwainGetLastResultCode())
        ' A cancel leaves the source open rather than closing the session.
        Assert.Equal(TwainStatus.TWAIN_SOURCE_OPEN, m_Img.TwainGetState())
    End Sub

    <Fact>
    Public Sub SavesAndRestoresTheSourceSettings()
        Assert.True(Open(Scanner))
        Assert.True(m_Img.TwainSetResolution(300))
        Dim file As String = Path.Combine(m_Dir, "settings.dat")
        ' The settings are saved at 300 and then changed to 75; loading the file must bring back
        ' 300.
        Assert.True(m_Img.TwainSaveConfiguration(file))
        Assert.True(m_Img.TwainSetResolution(75))
        Assert.True(m_Img.TwainLoadConfiguration(file))
        Assert.Equal(300, m_Img.TwainGetResolution())
    End Sub

    <Fact>
    Public Sub ClosesTheSourceAndTheManager()
        Assert.True(Open(Scanner))
        ' Closing the manager while a source is open succeeds and drops the state to SM_LOADED.
        Assert.True(m_Img.TwainCloseSourceManager(IntPtr.Zero))
        Assert.Equal(TwainStatus.TWAIN_SM_LOADED, m_Img.TwainGetState())
        ' A second close is out of sequence, so it returns False with SEQERROR.
        Assert.False(m_Img.TwainCloseSourceManager(IntPtr.Zero))
        Assert.Equal(TwainConditionCode.TWCC_SEQERROR, m_Img.TwainGetLastConditionCode())
        ' The source opens again after that, and closing just the source ends at PRESESSION.
        Assert.True(Open(Scanner))
        Assert.True(m_Img.TwainCloseSource())
        Assert.Equal(TwainStatus.TWAIN_PRESESSION, m_Img.TwainGetState())
    End Sub
End Class
