Imports System.Reflection
Imports Devices

''' <summary>The program with the GPS receiver stand-in on COM1 and the spectrometer on COM2.</summary>
Public Class GpsFixture
    Implements IDisposable
    ''' <summary>
    ''' The tests expect this position shown as N 40°26.766' and W 79°58.932', since 0.4461 × 60 =
    ''' 26.766 and 0.9822 × 60 = 58.932 minutes. The altitude of 250 m shows as 820.2 ft.
    ''' </summary>
    Public ReadOnly Receiver As New GpsReceiver(0, 40.4461, -79.9822, 250, 8) With {.IntervalMs = 200}
    Public ReadOnly Device As New Spectrometer(0)

    Public Sub New()
        ' Each COMn variable names the TCP endpoint that the serial port class dials for that
        ' port.
        Environment.SetEnvironmentVariable("COM1", "localhost:" & Receiver.Port)
        Environment.SetEnvironmentVariable("COM2", "localhost:" & Device.Port)
        ' Binding to port 0 takes a free port. Stopping the listener leaves nothing there, so a
        ' connection to COM9 is refused and the port opens with no peer.
        Dim unused As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        unused.Start()
        Environment.SetEnvironmentVariable("COM9", "localhost:" & CType(unused.LocalEndpoint, Net.IPEndPoint).Port)
        unused.Stop()
        StartProgram()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StopProgram()
        Receiver.Stop()
        Device.Stop()
        ' Cleared so that the COM9 setting does not outlive this class.
        Environment.SetEnvironmentVariable("COM9", Nothing)
    End Sub
End Class

Public Class GpsTests
    Implements IClassFixture(Of GpsFixture)

    Public Sub New(ByVal fixture As GpsFixture)
    End Sub

    Private Function Connect(ByVal port As String) As Gps_PT_Frm
        ' OpenDialog returns while the modal GPS form stays open, so the settings below act on the
        ' live form.
        Dim frm As Gps_PT_Frm = OpenDialog(Of Gps_PT_Frm)(Sub() gMainForm.miPassThru.PerformClick())
        Run(Sub()
                frm.ComboPort.Text = port
                ' Index 0 of each list gives degrees with decimal minutes, and metres, as the
                ' first check expects.
                frm.ComboLatLonFormat.SelectedIndex = 0
                frm.ComboAltUnits.SelectedIndex = 0
                Click(frm.cmdOpen)
            End Sub)
        Return frm
    End Function

    Private Sub Disconnect(ByVal frm As Gps_PT_Frm)
        Run(Sub()
                Click(frm.cmdClose)
                frm.Close()
            End Sub)
    End Sub

    Private Function Shown(ByVal frm As Gps_PT_Frm) As String
        Return Run(Function() frm.tbxLat.Text & " | " & frm.tbxLon.Text & " | " & frm.tbxAlt.Text)
    End Function

    <Fact>
    Public Sub GpsScreenShowsFixInEachFormatAndDisconnects()
        Dim frm As Gps_PT_Frm = Connect("COM1")
        Try
            Run(Sub() frm.ckbxLogGps.Checked = True)
            WaitUntil(Function() Shown(frm) = "N 40°26.766' | W 79°58.932' | 250.0 m")
            WaitUntil(Function() Run(Function() frm.tbxFixStatus.Text) = "Valid 3D")
            Run(Sub()
                    frm.ComboLatLonFormat.SelectedIndex = 1
                    frm.ComboAltUnits.SelectedIndex = 1
                End Sub)
            ' Index 1 gives decimal degrees and feet.
            WaitUntil(Function() Shown(frm) = "N 40.446100° | W 79.982200° | 820.2 ft")
            Run(Sub() frm.ComboLatLonFormat.SelectedIndex = 2)
            ' Index 2 gives degrees, minutes and seconds: 0.766' × 60 = 45.96" and 0.932' × 60 =
            ' 55.92".
            WaitUntil(Function() Shown(frm) = "N 40°26'45.96"" | W 79°58'55.92"" | 820.2 ft")
            WaitUntil(Function() Run(Function() frm.tbxFixTime.Text) <> "")
            ' The bar array is private to the form, so reflection reads it.
            Dim bars As VertBarArray = GetType(Gps_PT_Frm).GetField("SNRBarArray", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(frm)
            WaitUntil(Function() Run(Function() bars(7).Value) > 0)
            Assert.Equal(0, Run(Function() bars(8).Value))
            ' FileShare.ReadWrite lets the test read the log while the program may still hold it
            ' open for writing. Checking the log box put raw $GPGGA sentences in it.
            Using log As New FileStream(Path.Combine(AppDir, "debuglog.txt"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Assert.Contains("$GPGGA,", New StreamReader(log).ReadToEnd())
            End Using
        Finally
            Disconnect(frm)
        End Try
        Assert.Equal("GPS disabled", Run(Function() gMainForm.sbMain.Text))
        ' All three globals must be Ukn: removing "UknUkn" from "UknUknUkn" leaves "Ukn".
        Assert.Equal("Ukn", Run(Function() gstrLat & gstrLon & gstrAlt).Replace("UknUkn", ""))
    End Sub

    <Fact>
    Public Sub StatusBarShowsPositionWhileConnected()
        Dim frm As Gps_PT_Frm = Connect("COM1")
        Try
            ' A short timer interval lets the status bar refresh within WaitUntil's default ten
            ' seconds.
            Run(Sub() gMainForm.TimerAltSerial.Interval = 200)
            WaitUntil(Function() Run(Function() gMainForm.sbMain.Text) = "Lat:N 40°26.766' Lon:W 79°58.932' Alt:250.0 m")
        Finally
            Disconnect(frm)
        End Try
    End Sub

    <Fact>
    Public Sub ScanSavedWithFixCarriesGpsLineAndReadsBack()
        Dim frm As Gps_PT_Frm = Connect("COM1")
        Try
            WaitUntil(Function() Run(Function() gstrLat) = "N 40°26.766'")
            ' The form closes but the link stays, so the scan below still has the fix.
            Run(Sub() frm.Close())
            Run(Sub()
                    ' -1 turns auto-save on, so the scan, answered by the spectrometer on COM2,
                    ' writes a file whose header carries the fix.
                    gAutoSaveOn = -1
                    gScanButtonTogglesAuto = False
                    gMainForm.miExecuteScan.PerformClick()
                End Sub)
            Dim saved As String = Path.Combine(Run(Function() gstrDefaultDataPath), Run(Function() gMainForm.dgScanBuffers(gCurrentScanBufferID, 4).ToString()))
            ' Read with code page 1252 so that the degree sign in the header matches the expected
            ' text.
            Dim header As String = File.ReadAllText(saved, Text.Encoding.GetEncoding(1252))
            Assert.Contains("LAT= N 40°26.766' " & vbTab & "LON=W 79°58.932' " & vbTab & "ALT=250.0 m", header)
            AnswerFile(saved)
            Run(Sub() gMainForm.miFileRead.PerformClick())
            Dim scanned As Integer = Run(Function() gCurrentScanBufferID)
            ' The read lands in another row with the same file name. The scanned row is skipped so
            ' that the check is made on the copy read from disk.
            Dim readRow As Integer = Run(Function() Enumerable.Range(0, gScanData.GetScansAL().Count).First(Function(r) r <> scanned AndAlso gMainForm.dgScanBuffers(r, 4).ToString() = Path.GetFileName(saved)))
            Dim read As ScansData.ScanObject = Run(Function() gScanData.GetScansAL()(readRow))
            Assert.Contains("N 40°26.766'", read.mypLat)
        Finally
            ' The form was closed while still connected, so it is opened again to press Close and
            ' disconnect.
            Disconnect(OpenDialog(Of Gps_PT_Frm)(Sub() gMainForm.miPassThru.PerformClick()))
        End Try
    End Sub

    <Fact>
    Public Sub ConnectWithNoReceiverShowsFormMessage()
        Dim frm As Gps_PT_Frm = Connect("COM9")
        ' The endpoint for COM9 refuses, so the form reports that no receiver answers. It stays
        ' unconnected, with Open still enabled.
        WaitUntil(Function() SeenText().Contains("No GPS receiver answers on COM9"))
        Assert.Equal("", Run(Function() frm.tbxFixStatus.Text))
        Assert.True(Run(Function() frm.cmdOpen.Enabled))
        Run(Sub() frm.Close())
    End Sub
End Class
