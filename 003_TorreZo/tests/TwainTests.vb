Imports System.Runtime.InteropServices
Imports TorreZo

''' <summary>
''' The TWAIN tests share one TWAIN session (the stand-in library keeps a single state machine)
''' and the settings read from the environment, so they never run side by side.
''' </summary>
<CollectionDefinition("TWAIN session", DisableParallelization:=True)>
Public Class TwainSessionCollection
End Class

''' <summary>
''' TWAIN acquisition of this edition on the stand-in source manager of stubs/twain (a flatbed and
''' feeder scanner, a camera). Opening a source and acquiring check the TWAIN licence first, so the
''' tests enter behind the check, through the Friend import module and store they hand on to.
''' </summary>
<Collection("TWAIN session")>
Public Class TwainTests
    Implements IDisposable

    ''' <summary>
    ''' Exact names the tests expect the source manager to report, used both to open a source and to
    ''' compare with the names it returns.
    ''' </summary>
    Private Const Scanner As String = "TorsaLio Stand-in Scanner"
    Private Const Camera As String = "TorsaLio Stand-in Camera"
    ''' <summary>
    ''' One imaging object per test instance; xUnit builds a fresh instance of the class for each
    ''' test and disposes it afterwards.
    ''' </summary>
    Private ReadOnly m_Img As New TorreZo.GdPictureImaging()
    ''' <summary>
    ''' A per-instance scratch directory under the temp path, made unique by a GUID in N format (32
    ''' hex digits, no hyphens), so one test's scan and settings files cannot collide with
    ''' another's.
    ''' </summary>
    Private ReadOnly m_Dir As String = Path.Combine(Path.GetTempPath(), "twain003-" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' Creates the scratch directory before any test writes to it, then resets the shared session
    ''' so each test starts from an unloaded source manager and known transfer settings.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(m_Dir)
        ResetSession()
    End Sub

    ''' <summary>
    ''' Resets the session first so no source stays open, then deletes the scratch directory
    ''' recursively with everything the test wrote.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ResetSession()
        Directory.Delete(m_Dir, True)
    End Sub

    ''' <summary>
    ''' Undoes whatever a test may have changed in the shared session: the two environment variables
    ''' some tests set, the loaded source manager, and the multi-transfer, auto-close, transfer mode
    ''' and hide-UI settings other tests switch.
    ''' </summary>
    Private Shared Sub ResetSession()
        Environment.SetEnvironmentVariable("TWAIN_STANDIN_SOURCES", Nothing)
        Environment.SetEnvironmentVariable("TWAIN_STANDIN_CANCEL", Nothing)
        modGdTwain.GDTWAIN_UnloadSourceManager2(IntPtr.Zero)
        modGdTwain.GDTWAIN_SetMultiTransfer(0)
        modGdTwain.GDTWAIN_AutoSourceClose(0)
        modGdTwain.GDTWAIN_SetTransferMode(0)
        modGdTwain.GDTWAIN_SetHideUI(1)
    End Sub

    ''' <summary>
    ''' Reports success only when the import call returns exactly 1.
    ''' </summary>
    Private Shared Function Open(name As String) As Boolean
        ' What TwainOpenSource does after its licence check.
        Return modGdTwain.GDTWAIN_OpenSource2(IntPtr.Zero, name) = 1
    End Function

    <Fact>
    Public Sub ListsTheSources()
        ' Expects two sources, the camera at index 2 and the scanner as default, with the listing
        ' leaving the session in the source-manager-open state.
        Assert.Equal(2, m_Img.TwainGetSourceCount(IntPtr.Zero))
        Assert.Equal(Camera, m_Img.TwainGetSourceName(IntPtr.Zero, 2))
        Assert.Equal(Scanner, m_Img.TwainGetDefaultSourceName(IntPtr.Zero))
        Assert.Equal(TwainStatus.TWAIN_SOURCE_MANAGER_OPEN, m_Img.TwainGetState())
    End Sub

    <Fact>
    Public Sub WithNoSourceNothingOpens()
        ' Setting the sources variable to none empties the list, so opening the default source
        ' must return 0 and leave the no-data-source condition code.
        Environment.SetEnvironmentVariable("TWAIN_STANDIN_SOURCES", "none")
        Assert.Equal(0, m_Img.TwainGetSourceCount(IntPtr.Zero))
        Assert.Equal(0, modGdTwain.GDTWAIN_OpenDefaultSource2(IntPtr.Zero))
        Assert.Equal(TwainConditionCode.TWCC_NODS, m_Img.TwainGetLastConditionCode())
    End Sub

    <Fact>
    Public Sub NegotiatesTheCapabilitiesOfTheOpenSource()
        Assert.True(Open(Scanner))
        Assert.Equal(Scanner, m_Img.TwainGetCurrentSourceName(IntPtr.Zero))
        Dim value As Double
        ' The scanner starts at 100 dpi; 200 is accepted and read back through the resolution
        ' shortcut, while 250 below is refused with a bad-value code, so not every number is a
        ' valid resolution.
        Assert.True(m_Img.TwainGetCapCurrentNumeric(TwainCapabilities.ICAP_XRESOLUTION, value))
        Assert.Equal(100.0, value)
        Assert.True(m_Img.TwainSetCapCurrentNumeric(TwainCapabilities.ICAP_XRESOLUTION, TwainItemTypes.TWTY_FIX32, 200))
        Assert.Equal(200, m_Img.TwainGetResolution())
        ' Switching to black and white is expected to bring the bit depth down to 1.
        Assert.True(m_Img.TwainSetPixelType(TwainPixelType.TWPT_BW))
        Assert.Equal(1, m_Img.TwainGetBitDepth())
        Assert.True(m_Img.TwainSetImageLayout(0.5, 0.5, 4, 6))
        Dim l, t, r, b As Double
        Assert.True(m_Img.TwainGetImageLayout(l, t, r, b))
        Assert.Equal({0.5, 0.5, 4.0, 6.0}, {l, t, r, b})
        Assert.False(m_Img.TwainSetCapCurrentNumeric(TwainCapabilities.ICAP_XRESOLUTION, TwainItemTypes.TWTY_FIX32, 250))
        Assert.Equal(TwainConditionCode.TWCC_BADVALUE, m_Img.TwainGetLastConditionCode())
    End Sub

    <Fact>
    Public Sub ACapabilityTheSourceLacksIsReportedUnsupported()
        ' The camera has no duplex capability, so reading it fails with a capability-unsupported
        ' code, and it reports no feeder.
        Assert.True(Open(Camera))
        Dim value As Double
        Assert.False(m_Img.TwainGetCapCurrentNumeric(TwainCapabilities.CAP_DUPLEXENABLED, value))
        Assert.Equal(TwainConditionCode.TWCC_CAPUNSUPPORTED, m_Img.TwainGetLastConditionCode())
        Assert.False(m_Img.TwainHasFeeder())
    End Sub

    <Fact>
    Public Sub AcquiresAPageToAnImageInMemoryTransfer()
        Assert.True(Open(Scanner))
        Assert.True(m_Img.TwainSetResolution(75))
        ' What TwainAcquireToTorreZoImage does after its licence check when the source hands over
        ' a raw buffer (memory transfer).
        modGdTwain.GDTWAIN_SetTransferMode(2)
        ' The result is a raw buffer rather than a DIB, so the LastRAW values give the width,
        ' height, stride and resolution needed to wrap it into an image.
        Dim raw As IntPtr = modGdTwain.GDTWAIN_AcquireNative(IntPtr.Zero)
        Assert.NotEqual(IntPtr.Zero, raw)
        Assert.Equal(1, modGdTwain.GDTWAIN_LastDibIsRAW())
        Assert.Equal(24, modGdTwain.GDTWAIN_LastRAWBPP())
        Dim id As Integer
        ' Wraps the buffer as a 24-bit RGB image of the reported size and stride; id receives the
        ' handle of the new image.
        Assert.Equal(GdPictureStatus.OK, modMain.CreateBitmapFromScan0(modGdTwain.GDTWAIN_LastRAWWidth(), modGdTwain.GDTWAIN_LastRAWHeight(), modGdTwain.GDTWAIN_LastRAWStride(), Imaging.PixelFormat.Format24bppRgb, raw, id, True, False))
        ' The Finally disposes the image even when an assertion below fails.
        Try
            ' Copies the resolution of the last raw transfer onto the image, which the check below
            ' reads back.
            modMain.SetResolution(id, modGdTwain.GDTWAIN_LastRAWResX(), modGdTwain.GDTWAIN_LastRAWResY(), False)
            Dim w, h As Integer, res As Single
            modMain.GetWidth(id, w)
            modMain.GetHeight(id, h)
            modMain.GetHorizontalResolution(id, res)
            ' The exact sizes, 637.5 and 876.75 pixels, are expected rounded up to 638 and 877.
            Assert.Equal(638, w)      ' 8.5 in at 75 dpi
            Assert.Equal(877, h)      ' 11.69 in at 75 dpi
            Assert.Equal(75.0F, res)
        Finally
            modMain.DisposeImage(id)
        End Try
    End Sub

    <Fact>
    Public Sub AcquiresAPageToAFile()
        Assert.True(Open(Scanner))
        Assert.True(m_Img.TwainIsFileTransferModeAvailable())
        Dim target As String = Path.Combine(m_Dir, "scan")
        ' What TwainAcquireToFile does after its licence check.
        modGdTwain.GDTWAIN_SetTransferMode(1)
        modGdTwain.GDTWAIN_SetFilePathTransfer(target)
        ' The returned pointer is ignored; success is checked through the last transfer mode (1,
        ' file) and the failure flag.
        modGdTwain.GDTWAIN_AcquireNative(IntPtr.Zero)
        Assert.Equal(1, modGdTwain.GDTWAIN_LastTransferMode())
        Assert.False(m_Img.TwainLastXferFail())
        ' The file is read from the reported path with an underscore appended; 850 pixels is 8.5
        ' in at the scanner's initial 100 dpi, and the format must be BMP.
        Using bmp As New Bitmap(Marshal.PtrToStringAnsi(modGdTwain.GDTWAIN_GetFilePathTransfer()) & "_")
            Assert.Equal(850, bmp.Width)
            Assert.Equal(Imaging.ImageFormat.Bmp.Guid, bmp.RawFormat.Guid)
        End Using
    End Sub

    <Fact>
    Public Sub AcquiresEveryPageInTheFeeder()
        Assert.True(Open(Scanner))
        Assert.True(m_Img.TwainSelectFeeder(True))
        Assert.True(m_Img.TwainIsFeederLoaded())
        m_Img.TwainSetMultiTransfer(True)
        Dim pages As Integer = 0
        ' The body runs at least once; the loop ends on a null DIB or when the state drops below
        ' transfer-ready, freeing each DIB it receives.
        Do
            Dim dib As IntPtr = modGdTwain.GDTWAIN_AcquireNative(IntPtr.Zero)
            If dib = IntPtr.Zero Then Exit Do
            pages += 1
            modGdTwain.GDTWAIN_FreeNative(dib)
        Loop While m_Img.TwainGetState() >= TwainStatus.TWAIN_TRANSFER_READY
        ' Three pages empty the feeder, so one more acquisition returns null and marks the last
        ' transfer as failed.
        Assert.Equal(3, pages)
        Assert.False(m_Img.TwainIsFeederLoaded())
        Assert.Equal(IntPtr.Zero, modGdTwain.GDTWAIN_AcquireNative(IntPtr.Zero))
        Assert.True(m_Img.TwainLastXferFail())
    End Sub

    <Fact>
    Public Sub ACancelledAcquisitionReportsTheClosedSource()
        Assert.True(Open(Scanner))
        m_Img.TwainSetHideUI(False)
        ' With the interface shown, this variable makes the acquisition end as though the user
        ' closed it; the source is expected to stay open afterwards.
        Environment.SetEnvironmentVariable("TWAIN_STANDIN_CANCEL", "1")
        Assert.Equal(IntPtr.Zero, modGdTwain.GDTWAIN_AcquireNative(IntPtr.Zero))
        Assert.True(m_Img.TwainUserClosedSource())
        Assert.Equal(TwainStatus.TWAIN_SOURCE_OPEN, m_Img.TwainGetState())
    End Sub

    <Fact>
    Public Sub SavesAndRestoresTheSourceSettings()
        Assert.True(Open(Scanner))
        ' Saves at 600 dpi, changes to 150, then reloading the file must bring the resolution back
        ' to 600.
        Assert.True(m_Img.TwainSetResolution(600))
        Dim file As String = Path.Combine(m_Dir, "settings.dat")
        Assert.True(m_Img.TwainSaveConfiguration(file))
        Assert.True(m_Img.TwainSetResolution(150))
        Assert.True(m_Img.TwainLoadConfiguration(file))
        Assert.Equal(600, m_Img.TwainGetResolution())
    End Sub

    <Fact>
    Public Sub ClosesTheSource()
        Assert.True(Open(Scanner))
        ' Closing the source is expected to take the session back to pre-session, so closing the
        ' source manager afterwards reports failure.
        Assert.True(m_Img.TwainCloseSource())
        Assert.Equal(TwainStatus.TWAIN_PRESESSION, m_Img.TwainGetState())
        Assert.False(m_Img.TwainCloseSourceManager(IntPtr.Zero))
    End Sub
End Class
