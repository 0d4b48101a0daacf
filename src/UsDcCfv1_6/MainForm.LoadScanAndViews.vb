Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading

Namespace UsDcCfv1_6
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

#Region " Instance Data "

#End Region ' Instance Data

#Region " Methods "

    Public Shared Sub Main()
        Try
            ' The named event is the single-instance guard: a second launch gets a handle to the
            ' same event instead of a new one, and the handle stays open until Main returns.
            gEventHandle = Bitsy.CreateEvent(IntPtr.Zero, 0, 0, "PelreZoUniSpec")

            ' The error must be read straight after CreateEvent, before any other call can
            ' overwrite the thread's last error.
            Dim errorWin32 As Integer = Marshal.GetLastWin32Error()
            If gEventHandle.Equals(IntPtr.Zero) Then
                MsgBox("Please report to PelreZo Error= failed to create OS event object.", MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, "UniSpec")
            Else
                ' 183 is the Win32 ERROR_ALREADY_EXISTS code, meaning another instance already
                ' holds the event; this launch then exits without showing a form.
                If (errorWin32 = 183) Then
                    MsgBox("UniSpec is already running. Please use TaskBar to activate.", MsgBoxStyle.OkOnly Or MsgBoxStyle.Information, "UniSpec")
                Else
                    gMainForm = New MainForm
                    Application.Run(gMainForm)
                End If
            End If
        Catch ex As Exception
            MsgBox("Please report to PelreZo Unhandled exception= " & ex.Message, MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, "UniSpec")
            ' The form is only closed if it was created; a failure before that point only shows
            ' the message.
            If (Not IsNothing(gMainForm)) Then
                DebugLogWriteLineTS("MainForm.Main: " & ex.Message, ETrace.eNone)
                gMainForm.Close()
                gMainForm.Dispose()
            End If
        Finally
            ' Runs on every path, so the guard is released when Application.Run returns or throws.
            If (Not gEventHandle.Equals(IntPtr.Zero)) Then
                Bitsy.CloseHandle(gEventHandle)
            End If
        End Try
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        Dim rect As Rectangle = tcMain.Bounds
        Dim rectSB As Rectangle = sbMain.Bounds
        ' The tab control is stretched down to the top of the status bar so the two do not overlap
        ' after a resize.
        rect.Height = sbMain.Top - tcMain.Top
        tcMain.Bounds = rect
    End Sub 'OnResize

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        ' ReDim takes an upper bound, so 257 gives 258 elements (0 to 257) and gMaxNumSpectra 21
        ' gives 22 slots (0 to 21). Slot 20 is used for the RCF.
        Dim maxNumPointsL As Int16 = 257
        gMaxNumSpectra = 21
        ReDim Spectra(gMaxNumSpectra)
        ReDim ValY(maxNumPointsL)
        ReDim gDerivArray(maxNumPointsL)
        ReDim RefArray(gMaxNumSpectra, maxNumPointsL)
        ReDim DataArray(gMaxNumSpectra, maxNumPointsL)
        ReDim WaveArray(gMaxNumSpectra, maxNumPointsL)
        ReDim gChAWaves(256)
        ReDim gChBWaves(256)
        ReDim gUseAverageArray(3)
        ReDim gAutoScaleOnArray(8)
        ReDim gManScaleMinYArray(8)
        ReDim gManScaleMaxYArray(8)
        ReDim gFormSPCArray(7)
        ReDim temparray(maxNumPointsL)

        ' allocate class which handles data
        gScanData = New ScansData
        dgScanBuffers.DataSource = gScanData.GetScansDT
        gScanData.AddCustomDataTableStyle(dgScanBuffers)
        ' The table is read-only, but its cells' edit boxes still take the focus: keys typed there
        ' are shortcuts too.
        For Each column As DataGridTextBoxColumn In dgScanBuffers.TableStyles(0).GridColumnStyles
            AddHandler column.TextBox.KeyPress, AddressOf dgScanBuffers_KeyPress
        Next
        ' A value the program writes into the current row stays pending there; it shows at once.
        AddHandler gScanData.GetScansDT.ColumnChanged, Sub() dgScanBuffers.Invalidate()

        ' allocate class which handles solutions
        gKineticsData = New KineticsData
        dgKinetics.DataSource = gKineticsData.GetDT
        gKineticsData.AddCustomDataTableStyle(dgKinetics)

        ' set up default table's rows
        gKineticsData.myDTbl.Rows.Add(New Object() {"0", "now", "--", "0", "1", "2", "3", "4", "5", "6", "7"})

        ' set up default path for app: used to store ini file, logs etc
        Try
            gstrAppPath = Path.GetDirectoryName(New Uri(Assembly.GetExecutingAssembly.GetName.CodeBase).LocalPath)
        Catch ex As Exception
            gstrAppPath = "\FlashFX Disk\UsDcCfv1_6" 'backup setting
        End Try


        ' set default integration time, default num of scans to average =1
        gReqIntTime = 2000
        gReqNumtoa = 1
        gReqIntens = 0

        ' must read ini file in case debug log is set as overwrite and if comm port is non standard
        ReadIni()

        ' setup default coeffs
        UseZeissCoeffs()

        Try
            ' opens a file new every session; to be reset if desired by user
            If gnDebugLogOverwrite = 0 Then
                ' Append mode: with overwrite off, the log grows across sessions.
                gswDebugLog = New StreamWriter(gstrAppPath & "\debuglog.txt", True, Encoding.GetEncoding(1252))
            Else
                ' let user delete log, logs take up memory
                ' before overwritting log copy to another file
                If File.Exists(gstrAppPath & "\debuglog.txt") Then
                    Try
                        ' The previous log is kept as debugOLD.txt, replacing any older copy. If
                        ' the copy fails, the user is told and the log is still truncated.
                        File.Copy(gstrAppPath & "\debuglog.txt", gstrAppPath & "\debugOLD.txt", True)
                    Catch ex As Exception
                        MsgBox("Not enough room for backup copy of error log.", MsgBoxStyle.OkOnly Or MsgBoxStyle.Information, "UniSpec")
                    End Try
                End If
                gswDebugLog = New StreamWriter(gstrAppPath & "\debuglog.txt", False, Encoding.GetEncoding(1252))
            End If
        Catch ex As Exception
            ' If the log cannot be opened, gswDebugLog stays unset and the program goes on
            ' loading.
            Dim msg As String = "Error openning debug log. May be write protected or in use by another program."
            MsgBox(msg, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, "UniSpec")
        End Try

        ' mark start of session in debug log
        FILEUTIL.DebugLogWriteLineTS("***** starting UniSpec Dual Channel NETCF version 1.6", ETrace.eNone)
        ' mark which com port is being used by c standard dll
        FILEUTIL.DebugLogWriteLine("Com port in use at app start is " & CStr(gnPort), ETrace.eNone)

        Dim CurrentSystemtime As SYSTEMTIME
        Dim CurrentTime As DateTime
        Dim desiredTime As DateTime
        Try
            CurrentSystemtime = New SYSTEMTIME
            Bitsy.GetLocalTime(CurrentSystemtime)
            CurrentTime = Now()
            desiredTime = New DateTime(CurrentSystemtime.wYear, CurrentSystemtime.wMonth, _
                                       CurrentSystemtime.wDay, CurrentSystemtime.wHour, _
                                       CurrentSystemtime.wMinute, CurrentSystemtime.wSecond)
            ' The .NET clock is compared with the OS local time at whole seconds, as the OS time has
            ' no milliseconds. On any mismatch, the date and time are set from the OS values and both
            ' are logged.
            If (New DateTime(CurrentTime.Ticks - CurrentTime.Ticks Mod TimeSpan.TicksPerSecond) <> desiredTime) Then
                Today = desiredTime
                TimeOfDay = desiredTime
                FILEUTIL.DebugLogWriteLineTS("Reset clock from " & CurrentTime.ToString & " to " & desiredTime.ToString, ETrace.eNone)
            End If
        Catch ex As Exception
            FILEUTIL.DebugLogWriteLine("Exception trying to sync clocks: Exp=" & ex.Message, ETrace.eNone)
        End Try

        rbCh1.Checked = True
        sbMain.Text = "COM" & CStr(gnPort) & ": selected"
        If (gBinInterpolate = 0) Then
            sbMain.Text = sbMain.Text & ", bin interpolation Off"
        End If

        ' select initial colors for the SPC indices
        ckbxRatio.ForeColor = SelectColorBySPC(11)
        ckbxNormDif.ForeColor = SelectColorBySPC(12)
        ckbxExperimental.ForeColor = SelectColorBySPC(13)
        ckbxDerivative.ForeColor = SelectColorBySPC(14)
        ckbxIntegral.ForeColor = SelectColorBySPC(15)
        ckbxAverage.ForeColor = SelectColorBySPC(16)
        ckbxMax.Checked = True
        ckbxMax.ForeColor = SelectColorBySPC(18)
        ckbxMin.ForeColor = SelectColorBySPC(19)
        rbChBIndices.Checked = True
        ' set initial background colors for indices - in case default is backcolor, highlites colors when checked
        ckbxRatio.BackColor = Color.White
        ckbxNormDif.BackColor = Color.White
        ckbxExperimental.BackColor = Color.White
        ckbxDerivative.BackColor = Color.White
        ckbxIntegral.BackColor = Color.White
        ckbxAverage.BackColor = Color.White
        ckbxMax.BackColor = Color.White
        ckbxMin.BackColor = Color.White
        gRefreshIndices = False


        If (Not gIniFound) Then
            ' tell user the coeffs must be entered from sheet supplied with board
            MsgBox("Before accurate wavelengths can be displayed on the spectrometer," _
                 & "the detector coefficients from the included calibration sheet must be " _
                 & "entered into the System Parameter Dialog.", _
                  MsgBoxStyle.OkOnly Or MsgBoxStyle.Information, "UniSpec")
            ' pop up wavelength config dlg
            DoSysParamDlg()
        ElseIf gCoeffA < 200 Or gCoeffD < 200 Then
            ' tell user the coeffs must be entered from sheet supplied with board
            MsgBox("The detector coefficients in use seem wrong. " _
                   & "Please use the System Parameter Dialog " _
                   & "to verify them with the calibration sheet. ", _
                   MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, "UniSpec")
            ' pop up wavelength config dlg
            DoSysParamDlg()
        End If
    End Sub 'OnLoad

    Private Sub btnToggleGraph_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnToggleGraph.Click

        Dim lastIndexNumber As Integer = -1
        Dim checkedCount As Integer
        Dim checked As Integer
        Dim scanDataAL As ArrayList = gScanData.GetScansAL
        Dim linestring As String = ""

        Dim c As DataGridCell = dgScanBuffers.CurrentCell
        ' Column 2 holds the graph flag ("Yes" or "No"), column 3 is empty for a buffer with no
        ' data, and column 1 holds "RCF" or "Data".
        linestring = dgScanBuffers.Item(c.RowNumber, 2).ToString()
        If (linestring = "No") Then
            ' user is trying  to turn graph on for this buffer
            linestring = dgScanBuffers.Item(c.RowNumber, 3).ToString()
            If (linestring <> "") Then
                ' flag buffer entry to be graphed
                dgScanBuffers.Item(c.RowNumber, 2) = "Yes"
                ' we want to limit the number of graphed spectra
                For checked = 0 To (scanDataAL.Count - 1)
                    linestring = dgScanBuffers.Item(checked, 2).ToString()
                    If (linestring = "Yes") Then
                        checkedCount += 1
                        If (lastIndexNumber = -1) And checked <> c.RowNumber Then
                            ' record first index to uncheck
                            lastIndexNumber = checked
                        End If
                        ' deselect lastindex number when we are going over our checked limit
                        If (checkedCount > 8) Then
                            ' When a 9th row would be graphed, the lowest-indexed "Yes" row other
                            ' than the one just turned on is turned off.
                            dgScanBuffers.Item(lastIndexNumber, 2) = "No"
                            Exit For
                        End If
                    End If
                Next
            Else
                MsgBox("Can not graph an empty buffer.", MsgBoxStyle.OkOnly Or MsgBoxStyle.Information, "UniSpec")
            End If
        Else
            ' user is trying to turn graph off for this buffer
            dgScanBuffers.Item(c.RowNumber, 2) = "No"
        End If

        ' do advance check, makes it so user just has to press toggle button to change buffers
        ' after on index for graphing is selected (buffers are rows, datagrid is sorted in reverse order)
        checked = dgScanBuffers.CurrentRowIndex + 1

        ' does checking load on other highest row buffer
        If (checked < scanDataAL.Count) Then
            ' check to see if buffer has data to graph
            linestring = dgScanBuffers.Item(checked, 3).ToString()
            If (linestring <> "") Then
                dgScanBuffers.CurrentRowIndex = checked
            End If
        End If

        ' The chart is only redrawn when tab 1 is showing.
        If (tcMain.SelectedIndex = eTabs.eGraph1) Then
            ' graph them off buffers
            pbScanChart.Refresh()
        End If

    End Sub 'btnToggleGraph_Click

    Private Sub btnToggleRCF_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnToggleRCF.Click

        ' trigger recomputing indices by setting program switch
        Dim linestring As String = ""
        Dim c As DataGridCell = dgScanBuffers.CurrentCell

        ' Row 0 is the dark scan and is never allowed as RCF.
        If (c.RowNumber = 0) Then
            ' cant use dark scan as rcf
            MsgBox("Can not use Dark scan as RCF.", MsgBoxStyle.OkOnly Or MsgBoxStyle.Information, "UniSpec")
        Else
            linestring = dgScanBuffers.Item(c.RowNumber, 1).ToString()
            If (linestring = "RCF") Then
                ' user is trying to turn off RCF for this buffer
                dgScanBuffers.Item(c.RowNumber, 1) = "Data"
                ' -1 means no RCF is selected. Only one buffer is RCF at a time, so the previous
                ' one is reset to "Data" before the new one is marked.
                gCurrentRcfID = -1
            Else
                ' unmark current rcf
                If (gCurrentRcfID <> -1) Then
                    dgScanBuffers.Item(gCurrentRcfID, 1) = "Data"
                End If
                gCurrentRcfID = CType(c.RowNumber, Int16)
                ' flag buffer entry to normalize or derivatize
                dgScanBuffers.Item(c.RowNumber, 1) = "RCF"
            End If
            ' cause indices to be updated
            gRefreshIndices = True
        End If

    End Sub 'btnToggleRCF_Click

    Private Sub miPreferences_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miPreferences.Click
        DoScanProfileDlg()
    End Sub

    ' toolbar button down not up, captures on down so visual interface changes fast to user
    ' can not depend on ckbox for state of scan button, since user can interrupt scan with
    ' some other button
    Private Sub tlbrMain_ButtonClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles tlbrMain.ButtonClick

        ' Buttons are told apart by image index, so reordering the toolbar images changes which
        ' action runs.
        Select Case e.Button.ImageIndex

            Case 0 'preferences
                DoScanProfileDlg()

            Case 1 ' Scan Button
                ' A scan or dark scan started from tab 2 or 3 switches to tab 0 first.
                If (tcMain.SelectedIndex = eTabs.eKin) Or (tcMain.SelectedIndex = eTabs.eGraph2) Then
                    tcMain.SelectedIndex = eTabs.eMainTab
                End If
                DoScanProfile(True) ' allow cancel

            Case 2  'collect dark
                If (tcMain.SelectedIndex = eTabs.eKin) Or (tcMain.SelectedIndex = eTabs.eGraph2) Then
                    tcMain.SelectedIndex = eTabs.eMainTab
                End If
                DarkScan() 'does not allow cancel

            Case Else
                MsgBox("Unknown toolbar button selected!")

        End Select

    End Sub 'tlbrMain_ButtonClick

    Private Sub DoScanProfileDlg()
        Dim prefs As New PrefsDlg
        Dim x As Integer

        Dim saveOutTriggerMode As EOutTrigger = gOutTriggerMode

        'fill dlg
        prefs.rbAutoScan.Checked = gScanButtonTogglesAuto
        prefs.rbOneScan.Checked = Not gScanButtonTogglesAuto
        prefs.udAutoScanInterval.Value = CDec(gAutoScanDelay)
        prefs.cbxAutoExposure.Checked = gDoITOnScan
        prefs.udITLevel.Value = CDec(gITLevel)
        prefs.cbxCollectScan.Checked = gBufferScan
        prefs.cbxVisualizeScan.Checked = gVisualizeScan
        prefs.ckbxNotOverlay.Checked = gDoNotOverlay
        prefs.cbxStoreScan.Checked = (gAutoSaveOn <> 0)
        prefs.tbxFilePrefix.Text = gAutoSaveNamePrefix
        prefs.udFileIndex.Value = CDec(gAutoSaveIndex)
        prefs.cbxTransmitScan.Checked = gTransmitScan

        Select Case gOutTriggerMode
            Case EOutTrigger.eNone
                ' none of radio button is checked 
            Case EOutTrigger.eHighLevelAuto
                prefs.rbHiAuto.Checked = True
            Case EOutTrigger.eLowLevelAuto
                prefs.rbLoAuto.Checked = True
            Case EOutTrigger.eHighPulseScan
                prefs.rbHiPulse.Checked = True
            Case EOutTrigger.eLowPulseScan
                prefs.rbLoPulse.Checked = True
        End Select
        ' The dialog shows integration time divided by 10 and the result is multiplied by 10 on
        ' OK. For example, 2000 shows as 200, and entering 250 stores 2500.
        prefs.udITime.Value = CDec(gIntegTime / 10)
        prefs.udSPA.Value = CDec(gNumToAverage)

        ' add default data path list to dlg
        prefs.udDefaultDataDirectory.Text = gstrDefaultDataPath & "\" & gstrDefaultDataFilename
        prefs.udDefaultDataDirectory.Items.Clear()
        Dim NumPaths As Integer = gPathArrayList.Count
        If NumPaths > 0 Then
            For x = 0 To NumPaths - 1
                prefs.udDefaultDataDirectory.Items.Add(gPathArrayList.Item(x).ToString & "\" & gstrDefaultDataFilename)
            Next
        End If

        prefs.ShowDialog()

        If prefs.DialogResult = DialogResult.OK Then
            If prefs.rbAutoScan.Checked Then
                gScanButtonTogglesAuto = True
            Else
                gScanButtonTogglesAuto = False
            End If
            gAutoScanDelay = CSng(prefs.udAutoScanInterval.Value)
            If prefs.cbxAutoExposure.Checked Then
                gDoITOnScan = True
            Else
                gDoITOnScan = False
            End If
            gITLevel = CShort(prefs.udITLevel.Value)

            If prefs.cbxVisualizeScan.Checked Then
                gVisualizeScan = True
            Else
                gVisualizeScan = False
            End If
            gDoNotOverlay = prefs.ckbxNotOverlay.Checked
            If prefs.cbxStoreScan.Checked Then
                ' -1 stands for True in these integer flags, like the view flags set by the radio
                ' buttons.
                gAutoSaveOn = -1
            Else
                gAutoSaveOn = 0
            End If
            gAutoSaveNamePrefix = prefs.tbxFilePrefix.Text
            gAutoSaveNamePrefix = gAutoSaveNamePrefix.Trim
            gAutoSaveIndex = CShort(prefs.udFileIndex.Value)
            If prefs.cbxTransmitScan.Checked Then
                gTransmitScan = True
            Else
                gTransmitScan = False
            End If
            If prefs.rbHiAuto.Checked Then
                gOutTriggerMode = EOutTrigger.eHighLevelAuto
            ElseIf prefs.rbLoAuto.Checked Then
                gOutTriggerMode = EOutTrigger.eLowLevelAuto
            ElseIf prefs.rbHiPulse.Checked Then
                gOutTriggerMode = EOutTrigger.eHighPulseScan
            ElseIf prefs.rbLoPulse.Checked Then
                gOutTriggerMode = EOutTrigger.eLowPulseScan
            Else
                gOutTriggerMode = EOutTrigger.eNone
            End If
            gReqIntTime = CInt(prefs.udITime.Value * 10)
            gReqNumtoa = CInt(prefs.udSPA.Value)
            ' only the device will change if these change
            If gReqIntTime <> gIntegTime Or gReqNumtoa <> gNumToAverage Or gOutTriggerMode <> saveOutTriggerMode Then
                SetRequestedScanParams()
            End If

            'change default data directory
            gstrDefaultDataPath = Path.GetDirectoryName(prefs.udDefaultDataDirectory.Text)
            gstrDefaultDataFilename = Path.GetFileName(prefs.udDefaultDataDirectory.Text)
            ' The chosen directory goes to the front of the list shown in the dialog next time.
            gPathArrayList.Remove(gstrDefaultDataPath)
            gPathArrayList.Insert(0, gstrDefaultDataPath)

            ' Preferences are written to the ini file only when the dialog ends with OK.
            WriteIni()
        End If
        prefs.Dispose()

        ' return cursor to default
        Cursor.Current = Cursors.Default

    End Sub

#End Region ' Methods

    Private Sub miExecuteScan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miExecuteScan.Click
        If (tcMain.SelectedIndex = eTabs.eKin) Or (tcMain.SelectedIndex = eTabs.eGraph2) Then
            tcMain.SelectedIndex = eTabs.eMainTab
        End If
        DoScanProfile(True) ' allow cancel
    End Sub

    Private Sub miInitDetector_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim isInit As Boolean = False
        Dim msg As String

        ' flush the log to the disk so we have most recent data on SD storage card
        If Not IsNothing(gswDebugLog) Then gswDebugLog.Flush()
        ' in case of non call due to hardware freeze or wait for status, save log
        msg = "CAUTION: if you have important scans which have not been saved, please do so "
        msg = msg & "before initializing detectors.  If you start initializing, and the process "
        msg = msg & "does not finish within a minute, power cycle the UniSpec, note "
        msg = msg & "all unsaved data will be lost." & vbLf
        msg = msg & "   Hit Yes to return to program." & vbLf
        msg = msg & "   Hit No to Initialize Scan Detectors."
        ' "No" starts initialization and "Yes" backs out, the reverse of the usual default.
        If MsgBox(msg, MsgBoxStyle.YesNo, "UniSpec") = MsgBoxResult.No Then
            ' Init detector and set scan timing parameters
            ' make sure wavelength computations are done in InitSpectrometer.
            isInit = InitSpectrometer(CShort(gIntegTime), gNumToAverage, 0, 0, 10, 1, False)
            If (gBeepOn <> 0) Then
                gSoundPlayer.Play()
            End If
            If isInit Then
                MsgBox("Initialization completed. Ready for scan.", _
                        MsgBoxStyle.OkOnly Or MsgBoxStyle.Information, "UniSpec")
            Else
                MsgBox("Initialization failed. Power cycle UniSpec-DC.", _
                      MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, "UniSpec")
            End If

        End If
    End Sub

    ' cleanup before form closes
    Protected Overrides Sub OnClosing(ByVal e As CancelEventArgs)
        Try
            ' All steps share one Try, so a failure here skips closing the ports and the log.
            WriteIni()
            If Not IsNothing(SerialPort) Then
                SerialPort.Close()
                Thread.Sleep(5)
                SerialPort.Dispose()
            End If
            If Not IsNothing(SerialPortExternal) Then
                SerialPortExternal.Close()
                Thread.Sleep(5)
                SerialPortExternal.Dispose()
            End If
            If Not IsNothing(gswDebugLog) Then
                ' The closing line is written before the flush so that it reaches the file.
                DebugLogWriteLineTS("***** closing UniSpec Dual Channel NETCF version 1.6", ETrace.eNone)
                ' required to flush stream for write and close all
                ' write the flushed log to file and close the file
                gswDebugLog.Flush()
                gswDebugLog.Close()
            End If
        Catch ex As Exception
            MsgBox("Closing application caused exception " & ex.ToString, _
                   MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, "UniSpec")
        End Try
    End Sub

    Private Sub pbScanChart_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pbScanChart.Paint

        Dim checked As Integer
        Dim chartIndex As Integer
        Dim doREAFit As Boolean = False
        Dim scanDataAL As ArrayList = gScanData.GetScansAL
        Dim scanData As ScansData.ScanObject
        Dim RCFData As ScansData.ScanObject

        ' While a GraphDlg shows a result from the shared spectra slots, they are left alone; the
        ' chart is drawn again when it closes.
        If processing Then Exit Sub

        ' The stored Graphics belongs to this paint event only, so code that draws through gGrfx
        ' is valid only while this handler runs.
        gGrfx = e.Graphics
        gGraphedBuffersArrayList.Clear()

        ' get the bg data out of array list if user has already selected bg dark
        If (gCurrentRcfID <> -1) Then
            ' The RCF buffer is always copied into spectra slot 20, apart from the chart slots 0
            ' to 7, so ApplyRCF can use it while each charted buffer is copied in.
            RCFData = CType(scanDataAL.Item(gCurrentRcfID), ScansData.ScanObject)
            RCFData.CopyToSpectraArrays(20, True)
        End If

        ' Grid row numbers are used as array list indexes, so grid rows and list items must stay
        ' in the same order.
        For checked = 0 To (scanDataAL.Count - 1)
            ' get darkcorrected ch1 A and ch2 B abs out of array list of ScanObjects
            If dgScanBuffers.Item(checked, 2).ToString() = "Yes" Then
                ' store spc number of this graphed buffer
                gnSPCNum = CShort(chartIndex)
                ' copy arraylist item to data table
                scanData = CType(scanDataAL.Item(checked), ScansData.ScanObject)
                ' Buffer 0 is the dark scan; it is copied with the flag False, while every other
                ' buffer is copied with it True.
                If checked = 0 Then
                    scanData.CopyToSpectraArrays(gnSPCNum, False)
                Else
                    scanData.CopyToSpectraArrays(gnSPCNum, True)
                End If
                If (gBinInterpolate <> 0) Then
                    ' The dark scan is never bin interpolated. A failed interpolation is only
                    ' logged, and that buffer is still charted.
                    If checked <> 0 Then
                        Try
                            BinInterpolate(gnSPCNum)
                        Catch ex As Exception
                            DebugLogWriteLine("Paint: interpolation ex=" & ex.Message, ETrace.eBreif)
                        End Try
                    End If
                End If
                If gCurrentRcfID <> -1 Then
                    ' The RCF buffer and the dark scan are never divided by the RCF, because the
                    ' RCF divided by itself gives no information and the dark scan is not a
                    ' sample.
                    If gCurrentRcfID <> checked Then
                        ' do not RCF an RCF since div by o.0000
                        ' do not RCF dark scanData
                        If checked <> 0 Then
                            ApplyRCF()
                        End If
                    End If
                End If
                ' remember scans graphed
                gGraphedBuffersArrayList.Add(checked)
                chartIndex += 1
                ' At most 8 buffers are charted, in slots 0 to 7, matching the limit kept by the
                ' toggle button.
                If chartIndex > 7 Then
                    ' too many buffers selected to graph
                    Exit For
                End If
            End If
        Next
        If chartIndex > 0 Then
            gStartSPCNum = 0

            ' added for X or Y zoom
            gnMainViewSpectraNumber = gnSPCNum

            ' gnSPCNum is left at the last slot filled. For example, 3 charted buffers fill slots
            ' 0, 1 and 2, so gnSPCNum is 2 and NumOverlays is 2.
            NumOverlays = CShort(chartIndex - 1)
            ShowSpectra(e.Graphics, gnSPCNum, "MainForm")
        End If

    End Sub 'pbScanChart_Paint

    Private Sub pbKineticsChart_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pbKineticsChart.Paint
        ShowIndices(e, "BufferID")
    End Sub 'pbKineticsChart_Paint

    ' when channel 1 is selected, plot channel 1 data
    Private Sub rbCh1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbCh1.CheckedChanged
        If rbCh1.Checked Then
            gViewCh1 = True
            ' Channel 1 view turns reflectance and absorbance off. Absorbance sets both flags, so
            ' it is drawn as a form of reflectance.
            gViewReflectanceOn = 0
            gViewAbsorbanceOn = 0
            ' regraph now
            pbScanChart.Refresh()
        End If

    End Sub

    ' when channel 2 is selected, plot channel 2 data
    Private Sub rbCh2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbCh2.CheckedChanged
        If rbCh2.Checked Then
            gViewCh1 = False
            gViewReflectanceOn = 0
            gViewAbsorbanceOn = 0
            ' regraph now
            pbScanChart.Refresh()
        End If

    End Sub
    Private Sub rbReflectance_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbReflectance.CheckedChanged
        If rbReflectance.Checked Then
            gViewCh1 = False
            gViewReflectanceOn = -1
            gViewAbsorbanceOn = 0
            ' regraph now
            pbScanChart.Refresh()
        End If

    End Sub

    Private Sub rbAbsorbance_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbAbsorbance.CheckedChanged
        If rbAbsorbance.Checked Then
            gViewCh1 = False
            gViewReflectanceOn = -1
            gViewAbsorbanceOn = -1
            ' regraph now
            pbScanChart.Refresh()
        End If

    End Sub

    Private Sub miSystemParameters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miSystemParameters.Click
        DoSysParamDlg()
    End Sub

End Class 'MainForm
End Namespace
