Imports System.IO
Imports Xunit
Imports TorsaLio

''' <summary>
''' WIA acquisition on the stand-in WIA devices of stubs/wia (WiaStandIn.dll, loaded here in place
''' of the WIA service: a flatbed and feeder scanner, a camera). The imaging class checks the WIA licence on every WIA call, so the
''' tests work behind it, on the Friend device class and module those calls hand on to.
''' </summary>
<Collection("Scan devices")>
Public Class ScanWiaTests
    Implements IDisposable

    ''' <summary>
    ''' Shared, so the assembly is loaded once, in the class's shared initialization, before the
    ''' first test instance touches a device.
    ''' </summary>
    Private Shared ReadOnly s_WiaService As Reflection.Assembly = Reflection.Assembly.Load("WiaStandIn")
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own empty folder, and the
    ''' wizard test can count the files in it.
    ''' </summary>
    Private ReadOnly m_Dir As String = Path.Combine(Path.GetTempPath(), "wia-tests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_Img As New TorsaLio.GdPictureImaging()
    Private ReadOnly m_Dev As New TorsaLio.cWIADevice()

    ''' <summary>
    ''' The device and cancel variables are cleared first so a value set by one test never carries
    ''' into the next; the wizard folder is pointed at this test's folder.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(m_Dir)
        Environment.SetEnvironmentVariable("WIA_STANDIN_DEVICES", Nothing)
        Environment.SetEnvironmentVariable("WIA_STANDIN_CANCEL", Nothing)
        Environment.SetEnvironmentVariable("WIA_STANDIN_WIZARD_DIR", m_Dir)
    End Sub

    ''' <summary>
    ''' The source is closed before the variables are cleared, and the folder is then deleted with
    ''' everything in it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        m_Dev.CloseSource()
        Environment.SetEnvironmentVariable("WIA_STANDIN_DEVICES", Nothing)
        Environment.SetEnvironmentVariable("WIA_STANDIN_CANCEL", Nothing)
        Environment.SetEnvironmentVariable("WIA_STANDIN_WIZARD_DIR", Nothing)
        Directory.Delete(m_Dir, True)
    End Sub

    Private Function OpenScanner() As String
        Dim id As String = m_Dev.SelectSource(WiaSourceType.WiaSourceScanner)
        Assert.True(m_Dev.OpenSourceByID(id))
        Return id
    End Function

    <Fact>
    Public Sub ListsTheDevices()
        ' Sources are counted from 1: with the device variable cleared there are two, the scanner
        ' at 1 and the source at 2 that carries the manufacturer name.
        Assert.Equal(2, modWIA.WIAGetSourceCount())
        Assert.Equal("TorsaLio Stand-in Scanner", modWIA.WIAGetSourceName(1))
        Assert.Equal("TorsaLio Stand-ins", modWIA.WIAGetSourceManufacturer(2))
        Assert.Equal("local", modWIA.WIAGetSourceServer(1))
    End Sub

    <Fact>
    Public Sub SelectsTheSourceAndAcquiresAnImage()
        Dim id As String = OpenScanner()
        Assert.Equal(id, m_Dev.GetSourceID())
        Assert.Equal(WiaSourceType.WiaSourceScanner, m_Dev.GetSourceType())
        Assert.True(m_Dev.SetHorizontalResolution(75))
        Assert.True(m_Dev.SetVerticalResolution(75))
        Dim imageID As Integer
        ' The image id comes back through the ByRef argument; the call's status and the device's
        ' own status are checked separately.
        Assert.Equal(GdPictureStatus.OK, m_Dev.AcquireToGdPictureImage(imageID))
        Try
            Assert.Equal(WiaStatus.WIA_OK, m_Dev.GetLastStatus())
            ' The sizes are truncated, not rounded: 8.5 x 75 = 637.5 gives 637 and 11.69 x 75 =
            ' 876.75 gives 876.
            Assert.Equal(637, m_Img.GetWidth(imageID))     ' 8.5 in at 75 dpi
            Assert.Equal(876, m_Img.GetHeight(imageID))    ' 11.69 in at 75 dpi
            ' The page carries the item's resolution (a BMP holds it in pixels a metre: 75.006).
            Assert.Equal(75.0, CDbl(m_Img.GetHorizontalResolution(imageID)), 1)
            ' The third argument compares to one decimal place, so a stored 75.006 and 75.0 both
            ' round to 75.0 and pass.
            Assert.Equal(75.0, CDbl(m_Img.GetVerticalResolution(imageID)), 1)
        Finally
            ' Released in Finally so a failed assertion above still frees the acquired image.
            m_Img.ReleaseGdPictureImage(imageID)
        End Try
    End Sub

    <Fact>
    Public Sub AcquiresToAFile()
        OpenScanner()
        Dim file As String = Path.Combine(m_Dir, "scan.bmp")
        Assert.Equal(GdPictureStatus.OK, m_Dev.AcquireToFile(file))
        Using bmp As New Bitmap(file)
            ' No resolution is set here, so the width, 850, differs from the 637 pixels of the 75
            ' dpi acquisition.
            Assert.Equal(850, bmp.Width)
        End Using
    End Sub

    <Fact>
    Public Sub AcquiresFromTheFeederUntilItIsEmpty()
        OpenScanner()
        Assert.True(m_Dev.IsFeederAvailable())
        Assert.True(m_Dev.SelectFeeder(True))
        Assert.True(m_Dev.IsFeederSelected())
        Dim pages As Integer = 0
        ' Each page is released as soon as it is acquired; the loop ends when HasMorePage turns
        ' False, here after three pages.
        While m_Dev.HasMorePage()
            Dim imageID As Integer
            Assert.Equal(GdPictureStatus.OK, m_Dev.AcquireToGdPictureImage(imageID))
            m_Img.ReleaseGdPictureImage(imageID)
            pages += 1
        End While
        Assert.Equal(3, pages)
        ' An empty feeder is not an error of the call, only of the device status.
        Dim lastID As Integer
        Assert.Equal(GdPictureStatus.OK, m_Dev.AcquireToGdPictureImage(lastID))
        ' An id of 0 means no image was made by this call.
        Assert.Equal(0, lastID)
        Assert.Equal(WiaStatus.WIA_ERROR_PAPER_EMPTY, m_Dev.GetLastStatus())
    End Sub

    <Fact>
    Public Sub TheWizardSavesTheAcquiredPage()
        OpenScanner()
        Assert.Equal(GdPictureStatus.OK, m_Dev.AcquireWizard())
        ' The wizard writes into WIA_STANDIN_WIZARD_DIR, which the constructor set to this test's
        ' empty folder, so one file means one saved page.
        Assert.Single(Directory.GetFiles(m_Dir))
    End Sub

    <Fact>
    Public Sub ReadsAndSetsTheDeviceProperties()
        OpenScanner()
        Assert.Contains(300.0, m_Dev.GetSupportedHorizontalRes())
        Assert.True(m_Dev.SetHorizontalResolution(200))
        Assert.True(m_Dev.SetVerticalResolution(200))
        ' GetImageLayout hands back the same four values in the same order that SetImageLayout
        ' took.
        Assert.True(m_Dev.SetImageLayout(0.5, 1, 4, 5))
        Dim l, t, w, h As Double
        Assert.True(m_Dev.GetImageLayout(l, t, w, h))
        Assert.Equal({0.5, 1.0, 4.0, 5.0}, {l, t, w, h})
        Assert.True(m_Dev.IsDuplexAvailable())
        Assert.Equal(GdPictureStatus.OK, m_Dev.ShowSourceSetup())
    End Sub

    <Fact>
    Public Sub TakesAPictureWithTheCamera()
        Assert.True(m_Dev.OpenSourceByID(m_Dev.SelectSource(WiaSourceType.WiaSourceCamera)))
        Dim imageID As Integer
        Assert.Equal(GdPictureStatus.OK, m_Dev.TakePictureToGdPictureImage(imageID))
        Try
            Assert.Equal(320, m_Img.GetWidth(imageID))
        Finally
            m_Img.ReleaseGdPictureImage(imageID)
        End Try
    End Sub

    <Fact>
    Public Sub WithNoDeviceNothingIsSelected()
        ' The value none leaves the device list empty, so the count is 0 and selection returns an
        ' empty id.
        Environment.SetEnvironmentVariable("WIA_STANDIN_DEVICES", "none")
        Assert.Equal(0, modWIA.WIAGetSourceCount())
        Assert.Equal("", m_Dev.SelectSource(WiaSourceType.WiaSourceScanner))
        Assert.Equal(WiaStatus.WIA_SCANNER_NOT_AVAILABLE, m_Dev.GetLastStatus())
        Dim imageID As Integer
        ' With no source opened the acquisition fails, and the status moves from
        ' WIA_SCANNER_NOT_AVAILABLE to WIA_OPEN_SOURCE_FIRST.
        Assert.Equal(GdPictureStatus.WIAGenericError, m_Dev.AcquireToGdPictureImage(imageID))
        Assert.Equal(WiaStatus.WIA_OPEN_SOURCE_FIRST, m_Dev.GetLastStatus())
    End Sub

    <Fact>
    Public Sub ACancelledTransferIsReported()
        OpenScanner()
        m_Dev.ShowProgressIndicator = True
        ' Set after the scanner is open and left set, so both the acquisition and the wizard below
        ' run with the cancel in force.
        Environment.SetEnvironmentVariable("WIA_STANDIN_CANCEL", "1")
        Dim imageID As Integer
        Assert.Equal(GdPictureStatus.WIAGenericError, m_Dev.AcquireToGdPictureImage(imageID))
        Assert.Equal(WiaStatus.WIA_OPERATION_CANCELLED, m_Dev.GetLastStatus())
        Assert.Equal(GdPictureStatus.WIAGenericError, m_Dev.AcquireWizard())
    End Sub
End Class
