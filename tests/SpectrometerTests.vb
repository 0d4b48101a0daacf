Imports Devices

''' <summary>The program running against the spectrometer stand-in on COM2.</summary>
Public Class SpectrometerFixture
    Implements IDisposable
    Public ReadOnly Device As New Spectrometer(0)

    Public Sub New()
        ' Set before StartProgram so that the program's COM2 reaches this device's local port.
        Environment.SetEnvironmentVariable("COM2", "localhost:" & Device.Port)
        StartProgram()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The device is stopped only after the program, so it is still listening while the program
        ' shuts down.
        StopProgram()
        Device.Stop()
    End Sub
End Class

''' <summary>
''' xUnit builds a new instance per test, so the constructor resets the device and the globals that
''' tests change, whatever order the tests run in.
''' </summary>
Public Class SpectrometerTests
    Implements IClassFixture(Of SpectrometerFixture)
    Private ReadOnly myDevice As Spectrometer

    Public Sub New(ByVal fixture As SpectrometerFixture)
        myDevice = fixture.Device
        ' Uncovered, so scans see light unless a test covers the device.
        myDevice.Covered = False
        Run(Sub()
                gScanButtonTogglesAuto = False
                gAutoSaveOn = 0
                gDoITOnScan = False
                gOutTriggerMode = EOutTrigger.eNone
            End Sub)
    End Sub

    Private Function Row(ByVal column As Integer) As String
        Return Run(Function() gMainForm.dgScanBuffers(gCurrentScanBufferID, column).ToString())
    End Function

    Private Sub SetPreferences(ByVal change As Action(Of PrefsDlg))
        Answer(Of PrefsDlg)(Sub(d)
                                change(d)
                                Click(d.btnPrefsOK)
                            End Sub)
        Run(Sub() gMainForm.miPreferences.PerformClick())
    End Sub

    <Fact>
    Public Sub DoScanFillsNextBufferAndAutoSavesIt()
        ' -1 turns auto save on, so the scan's file name goes into column 4 and the file into the
        ' data folder.
        Run(Sub() gAutoSaveOn = -1)
        Dim before As Integer = Run(Function() gCurrentScanBufferID)
        Run(Sub() gMainForm.miExecuteScan.PerformClick())
        ' One scan fills exactly the next buffer.
        Assert.Equal(before + 1, Run(Function() gCurrentScanBufferID))
        Assert.Contains("end of init", myDevice.LogText())
        Assert.NotEqual("", Row(3))
        Assert.Equal("7.4", Row(7))
        Assert.Equal("24.9", Row(8))
        ' After a scan the program is on tab 1, the Scan Graphs tab.
        Assert.Equal(1, Run(Function() gMainForm.tcMain.SelectedIndex))
        Assert.NotEqual("", Row(4))
        Assert.True(File.Exists(Path.Combine(Run(Function() gstrDefaultDataPath), Row(4))))
        ' The toolbar's scan button (image 1) and key 2 scan too.
        Run(Sub() GetType(ToolBar).GetMethod("OnButtonClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(gMainForm.tlbrMain, {New ToolBarButtonClickEventArgs(gMainForm.tlbrMain.Buttons(1))}))
        Run(Sub() Key(gMainForm, "2"c))
        ' The menu, the toolbar and key 2 make three scans: before + 3.
        Assert.Equal(before + 3, Run(Function() gCurrentScanBufferID))
    End Sub

    <Fact>
    Public Sub ScanButtonTogglesAutoScanIntoSuccessiveBuffers()
        ' With this option the scan command toggles auto scanning, with an interval of 1.
        SetPreferences(Sub(d)
                           d.rbAutoScan.Checked = True
                           d.udAutoScanInterval.Value = 1
                       End Sub)
        Dim first As Integer = Run(Function() gCurrentScanBufferID)
        Run(Sub() gMainForm.miExecuteScan.PerformClick())
        Assert.True(Run(Function() gAutoScanningOn))
        ' Waits, with a limit of 20000 passed to WaitUntil, until at least two more buffers have
        ' been filled.
        WaitUntil(Function() Run(Function() gCurrentScanBufferID) >= first + 2, 20000)
        ' The second click turns auto scanning off.
        Run(Sub() gMainForm.miExecuteScan.PerformClick())
        Dim last As Integer = Run(Function() gCurrentScanBufferID)
        ' A 2.5 s pause: had scanning gone on, the buffer ID would have moved past last.
        Threading.Thread.Sleep(2500)
        Assert.False(Run(Function() gAutoScanningOn))
        Assert.Equal(last, Run(Function() gCurrentScanBufferID))
        Run(Sub() gScanButtonTogglesAuto = False)
    End Sub

    <Fact>
    Public Sub DarkScanFillsBufferZeroAndLaterScansAreDarkCorrected()
        ' Covered, the device gives only its dark level while key 3 takes the dark scan; it is
        ' uncovered again before the checks.
        myDevice.Covered = True
        Run(Sub() Key(gMainForm, "3"c))
        myDevice.Covered = False
        ' -1 is True: dark correction is on after the dark scan.
        Assert.Equal(-1, Run(Function() gDarkCorrectionOn))
        ' Slots 8 and 9 are expected within 30 counts of the device's dark level.
        Assert.InRange(Run(Function() DataArray(8, 100)), Spectrometer.DarkLevel - 30, Spectrometer.DarkLevel + 30)
        Assert.InRange(Run(Function() DataArray(9, 100)), Spectrometer.DarkLevel - 30, Spectrometer.DarkLevel + 30)
        Run(Sub() gMainForm.miExecuteScan.PerformClick())
        Dim value As Single = Run(Function()
                                      CType(gScanData.GetScansAL()(gCurrentScanBufferID), ScansData.ScanObject).CopyToSpectraArrays(1, True)
                                      Return DataArray(1, 100)
                                  End Function)
        ' The expectation has no dark term: after dark correction the value at point 100 is
        ' illumination times shape times reflectance times integration time, within 40 counts.
        Dim expected As Double = Spectrometer.Illumination * Spectrometer.Shape(100) * Spectrometer.Reflectance(100) * myDevice.IntegrationTime
        Assert.InRange(value, expected - 40, expected + 40)
    End Sub

    <Fact>
    Public Sub OptimizeIntegrationProbesAt4msAndSendsTheNewTime()
        ' Integration times are in tenths of ms (123 is sent as 1230 below), so the 40 probe is 4
        ' ms.
        Run(Sub() gMainForm.miExecuteITime.PerformClick())
        Dim newTime As Integer = Run(Function() gIntegTime)
        ' Sending is not awaited, so the test waits until the device's last log line carries the
        ' new time.
        WaitUntil(Function() myDevice.LogLines().Last().StartsWith("parameters IT=" & newTime & " "))
        Dim log As String = myDevice.LogText()
        Assert.Contains("parameters IT=40 SPA=1", log)
        ' The 4 ms probe scan must follow the last 4 ms parameter line.
        Assert.Contains("scan IT=40 SPA=1", log.Substring(log.LastIndexOf("parameters IT=40 SPA=1")))
        Assert.NotEqual(40, newTime)
        ' Channel A, the brighter, sets the time: its probe peak times the multiplier reaches the target.
        Dim target As Double = 65535 * Run(Function() gITLevel) / 100
        Dim peakA As Double = Spectrometer.DarkLevel + Spectrometer.Illumination * 40
        ' Integer division gives the multiplier over the 40 probe; it must lie between target /
        ' (peak + 20) and target / (peak - 20).
        Assert.InRange(newTime \ 40, CInt(target / (peakA + 20)), CInt(target / (peakA - 20)))
        ' The message gives the time in ms, newTime / 10.
        Assert.Contains("New integration time of " & newTime / 10 & "ms", SeenText())
    End Sub

    <Fact>
    Public Sub AutoIntegrationBeforeScanProbesFirst()
        SetPreferences(Sub(d) d.cbxAutoExposure.Checked = True)
        ' Only log lines after this mark belong to the scan below.
        Dim mark As Integer = myDevice.LogLines().Length
        Run(Sub() gMainForm.miExecuteScan.PerformClick())
        Dim after As String = String.Join(vbLf, myDevice.LogLines().Skip(mark))
        Assert.StartsWith("parameters IT=40 SPA=1", after)
        ' Adding 10 skips past "scan IT=40" (10 characters), so the next scan line found is the
        ' real scan at the optimized time.
        Assert.Contains("scan IT=" & Run(Function() gIntegTime), after.Substring(after.IndexOf("scan IT=40") + 10))
        Run(Sub() gDoITOnScan = False)
    End Sub

    <Fact>
    Public Sub PreferencesSendScanParametersAndPulseTriggerAroundScans()
        SetPreferences(Sub(d)
                           d.udITime.Value = 123
                           d.udSPA.Value = 3
                           d.rbHiPulse.Checked = True
                       End Sub)
        ' The program does not wait until the device has taken the parameters.
        WaitUntil(Function() myDevice.LogText().Contains("parameters IT=1230 SPA=3"))
        Dim mark As Integer = myDevice.LogLines().Length
        Run(Sub() gMainForm.miExecuteScan.PerformClick())
        Dim after As List(Of String) = myDevice.LogLines().Skip(mark).ToList()
        ' The trigger goes high, then low, both before the scan line.
        Assert.StartsWith("trigger high", after(0))
        Assert.StartsWith("trigger low", after(1))
        Assert.StartsWith("scan IT=1230 SPA=3", after(2))
    End Sub

    <Fact>
    Public Sub ScanWithNoDeviceListeningEndsInFailureMessage()
        ' Port 0 lets the system choose a free loopback port; stopping the listener leaves nothing
        ' on it, so the program's COM2 finds no device.
        Dim unused As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        unused.Start()
        Environment.SetEnvironmentVariable("COM2", "localhost:" & CType(unused.LocalEndpoint, Net.IPEndPoint).Port)
        unused.Stop()
        Try
            ' Forces detector initialization on this scan, which then fails.
            Run(Sub() gDetectorInited = False)
            Run(Sub() gMainForm.miExecuteScan.PerformClick())
            Assert.Contains("did not respond to Attention command", SeenText())
            Assert.Contains("Detector initialization FAILED! Scanning aborted.", SeenText())
            Assert.StartsWith("SCAN FAILED", Run(Function() gMainForm.sbMain.Text))
        Finally
            ' COM2 is pointed back at the device for the other tests.
            Environment.SetEnvironmentVariable("COM2", "localhost:" & myDevice.Port)
        End Try
    End Sub
End Class
