' Startup, grid handling, preferences and drawing for the main form. OnLoad runs first: it sizes
' the shared global arrays, binds the scan and kinetics grids and reads the ini. It then opens the
' debug log, syncs the clock and sets the default view controls. The scan grid is the shared
' state: column 1 holds "RCF" or "Data", column 2 holds the "Yes"/"No" graph flag, and column 3
' holds buffer content. gCurrentRcfID holds the RCF row, or -1 when there is none. The toggle,
' view and preference handlers change that state and then force a repaint. pbScanChart_Paint reads
' it, copies up to eight selected buffers into spectra slots and hands them to ShowSpectra.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports OpenNETCF
Imports OpenNETCF.IO
Imports OpenNETCF.Windows.Forms
Namespace UsDcCfv1_5
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form
#Region " Windows Form Designer generated code "
#End Region

    ''' <summary>
    ''' ReDim sets the upper bound, not the element count, so ReDim x(i3648) gives indices 0 to 257,
    ''' which is 258 channels. Spectra(gMaxNumSpectra) gives slots 0 to 21.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        'highest channel index
        Dim i3648 As Short = 257

        ' With an upper bound of 21, slot 20 used by pbScanChart_Paint for the RCF and slots 0 to
        ' 7 used for graphed buffers all fall inside the arrays.
        gMaxNumSpectra = 21

        'size spectral array for num scans
        ReDim Spectra(gMaxNumSpectra)
        'size 1 num spectra array used just for lib search
        ReDim ValY(i3648)
        'size deriv array, channels
        ReDim gDerivArray(i3648)
        'size ref array based on number spectra
        ReDim RefArray(gMaxNumSpectra, i3648)
        'size data array based on number spectra
        ReDim DataArray(gMaxNumSpectra, i3648)
        'size wave length array based on number spectra
        ReDim WaveArray(gMaxNumSpectra, i3648)
        'size array for channel A wavelengths
        ReDim gChAWaves(256)
        'size array for channel B wavelengths
        ReDim gChBWaves(256)
        'size array used to store use/not use average value selections
        ReDim gUseAverageArray(3) 'save 0,1,2,3
        'size array to store whether each axis should be auto scaled or not
        ReDim gAutoScaleOnArray(8)
        'size array used to store manual scale min y values
        ReDim gManScaleMinYArray(8)
        'size array used to store manual scale max y values
        ReDim gManScaleMaxYArray(8)
        'size array used to store Ratio, Norm Dif, Exp, Deriv, Integ, Average booleans
        ReDim gFormSPCArray(7)
        ' Scratch array with one entry per channel, the same bound as ValY and gDerivArray.
        ReDim temparray(i3648)
        ' gScanData must exist before any handler below runs, since each of them calls GetScansAL.
        ' The paint and toggle code treat grid row i and list item i as the same buffer.
        gScanData = New ScansData
        dgScanBuffers.DataSource = gScanData.GetScansDT
        gScanData.AddCustomDataTableStyle(dgScanBuffers)

        gKineticsData = New KineticsData
        dgKinetics.DataSource = gKineticsData.GetDT
        gKineticsData.AddCustomDataTableStyle(dgKinetics)
        ' Seeds the kinetics table with one starting row, so the kinetics grid is not empty when
        ' first shown.
        gKineticsData.myDTbl.Rows.Add("0", "now", "--", "0", "1", "2", "3", "4", "5", "6", "7")

        'get application path
        Try
            ' CodeBase includes the assembly file name; GetDirectoryName strips it so the log and
            ' other files are built beside the executable. On any exception the fixed folder below
            ' is used instead.
            gstrAppPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.GetName.CodeBase.ToString)
        Catch ex As Exception
            gstrAppPath = "\FlashFX Disk\" & "UsDcCfv1_4"
        End Try

        'assume default integ time of 2 secs
        gReqIntTime = 2000
        'assume do not average
        gReqNumtoa = 1
        'assume do not bin
        gReqIntens = 0

        'check for ini file, create if not found
        ReadIni()

        UseZeissCoeffs()

        'open the debug log file
        Try
            ' Zero means append to the existing log. Any other value backs the log up to
            ' debugOLD.txt and then truncates it. Both branches write code page 1252.
            If gnDebugLogOverwrite = 0 Then
                'if no overwrite, open file and position to the end
                gswDebugLog = New IO.StreamWriter(gstrAppPath & "\debuglog.txt", True, System.Text.Encoding.GetEncoding(1252))
            Else
                'if overwrite, copy existing fileto OLD and delete existing file
                If IO.File.Exists(gstrAppPath & "\debuglog.txt") Then
                    ' A failed backup copy only shows a message; the log is still reopened with
                    ' overwrite, so its earlier contents are replaced.
                    Try
                        IO.File.Copy(gstrAppPath & "\debuglog.txt", gstrAppPath & "\debugOLD.txt", True)
                    Catch exc As Exception
                        MsgBox("Not enough room for backup copy of error log.", MsgBoxStyle.Information, "UniSpec")
                    End Try
                End If
                'now open file overwriting the old file
                gswDebugLog = New IO.StreamWriter(gstrAppPath & "\debuglog.txt", False, System.Text.Encoding.GetEncoding(1252))
            End If    'gnDebugLogOverwrite = 0
        Catch ex3 As Exception
            ' A failure to open the log is only reported, and startup carries on.
            Dim strTemp As String = "Error openning debug log. May be write protected or in use by another program."
            MsgBox(strTemp, 48, "UniSpec")
        End Try
        DebugLogWriteLineTS("***** starting UniSpec Dual Channel NETCF version 1.5", ETrace.eNone)
        DebugLogWriteLine("Com port in use at app start is " & CStr(gnPort), ETrace.eNone)
        ' Reads local time through the native GetLocalTime call and compares it with the managed
        ' Now.
        Dim mySystemTime As New SYSTEMTIME
        Bitsy.GetLocalTime(mySystemTime)
        Dim dt1 As Date = Now()
        ' dt2 carries whole seconds only, so dt1 is compared at whole seconds as well.
        Dim dt2 As New Date(CInt(mySystemTime.wYear), CInt(mySystemTime.wMonth), CInt(mySystemTime.wDay), CInt(mySystemTime.wHour), CInt(mySystemTime.wMinute), CInt(mySystemTime.wSecond))
        ' Dropping the sub-second ticks from dt1 makes the comparison fair. For example,
        ' 12:00:05.730 becomes 12:00:05 and matches a native 12:00:05, while a native 12:00:07
        ' differs and triggers the reset.
        If Date.Compare(New Date(dt1.Ticks - dt1.Ticks Mod TimeSpan.TicksPerSecond), dt2) <> 0 Then
            ' The date and the time of day are assigned separately, both from the native value,
            ' and the change is logged with both readings.
            DateAndTime.Today = dt2
            DateAndTime.TimeOfDay = dt2
            DebugLogWriteLineTS("Reset clock from " & dt1.ToString & " to " & dt2.ToString, ETrace.eNone)
        End If
        'view by channel by default
        rbCh1.Checked = True
        ' The status bar shows the selected port. The interpolation note is added only when
        ' gBinInterpolate is zero.
        sbMain.Text = "COM" & CStr(gnPort) & ": selected"
        If gBinInterpolate = 0 Then
            sbMain.Text &= ", bin interpolation Off"
        End If
        'set up check box colors
        ckbxRatio.ForeColor = SelectColorBySPC(CShort(11))
        ckbxNormDif.ForeColor = SelectColorBySPC(CShort(12))
        ckbxExperimental.ForeColor = SelectColorBySPC(CShort(13))
        ckbxDerivative.ForeColor = SelectColorBySPC(CShort(14))
        ckbxIntegral.ForeColor = SelectColorBySPC(CShort(15))
        ckbxAverage.ForeColor = SelectColorBySPC(CShort(16))
        ' Max starts checked and Min starts unchecked; every check box gets its colour from
        ' SelectColorBySPC with its own code.
        ckbxMax.Checked = True
        ckbxMax.ForeColor = SelectColorBySPC(CShort(18))
        ckbxMin.ForeColor = SelectColorBySPC(CShort(19))
        rbChBIndices.Checked = True

        ckbxRatio.BackColor = Drawing.Color.White
        ckbxNormDif.BackColor = Drawing.Color.White
        ckbxExperimental.BackColor = Drawing.Color.White
        ckbxDerivative.BackColor = Drawing.Color.White
        ckbxIntegral.BackColor = Drawing.Color.White
        ckbxAverage.BackColor = Drawing.Color.White
        ckbxMax.BackColor = Drawing.Color.White
        ckbxMin.BackColor = Drawing.Color.White

        ' Starts false; btnToggleRCF_Click sets it true whenever the RCF row changes.
        gRefreshIndices = False

        'check detector coefficients
        If Not gIniFound Then
            ' With no ini the user is sent straight to the parameter dialog to enter coefficients.
            MsgBox("Before accurate wavelengths can be displayed on the spectrometer,the detector coefficients from the included calibration sheet must be entered into the System Parameter Dialog.", MsgBoxStyle.Information, "UniSpec")
            DoSysParamDlg()
        ElseIf gCoeffA < 200 Or gCoeffD < 200 Then
            ' The ini exists but coefficient A or D is below 200; for example, a gCoeffA of 150
            ' alone is enough to warn and open the dialog.
            MsgBox("The detector coefficients in use seem wrong. Please use the System Parameter Dialog to verify them with the calibration sheet. ", MsgBoxStyle.Exclamation, "UniSpec")
            DoSysParamDlg()
        End If


    End Sub
    ''' <summary>
    ''' Flips column 2 of the current row. A row can be switched on only when column 3 is not empty.
    ''' After a switch-on the rows are counted, and if a ninth "Yes" appears, the lowest-numbered
    ''' selected row is switched off. For example, with rows 1 to 8 selected, turning on row 9
    ''' clears row 1. If the new row is itself the lowest selected row, it is the one cleared.
    ''' </summary>
    Private Sub btnToggleGraph_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnToggleGraph.Click
        Dim index As Integer = -1
        Dim MyDGCed As DataGridCell
        Dim MySAL As ArrayList = gScanData.GetScansAL
        Dim ib As Integer
        Dim nSelections As Integer

        MyDGCed = dgScanBuffers.CurrentCell
        If CStr(dgScanBuffers.Item(MyDGCed.RowNumber, 2)) = "No" Then
            Dim s As String
            s = dgScanBuffers.Item(MyDGCed.RowNumber, 3).ToString
            If s <> "" Then
                dgScanBuffers.Item(MyDGCed.RowNumber, 2) = "Yes"
                For ib = 0 To MySAL.Count - 1
                    If dgScanBuffers.Item(ib, 2) = "Yes" Then
                        nSelections += 1
                        If index = -1 Then index = ib
                        If nSelections > 8 Then
                            dgScanBuffers.Item(index, 2) = "No"
                            Exit For
                        End If 'nSelections > 8
                    End If
                Next ib
            Else
                MsgBox("Can not graph an empty buffer.", 64, "UniSpec")
            End If 's <> ""
        Else
            '"Yes" selection
            dgScanBuffers.Item(MyDGCed.RowNumber, 2) = "No"
        End If '"No" selection

        ' Moves the cursor to the next row when that row has content, so repeated presses walk
        ' down the buffer list.
        ib = dgScanBuffers.CurrentRowIndex + 1
        If ib < MySAL.Count Then
            Dim s As String = dgScanBuffers.Item(ib, 3).ToString
            If s <> "" Then
                dgScanBuffers.CurrentRowIndex = ib
            End If
        End If
        ' Repaints only while the chart tab, index 1, is showing; otherwise the next paint picks
        ' up the change.
        If tcMain.SelectedIndex = 1 Then
            pbScanChart.Refresh()
        End If


    End Sub
    ''' <summary>
    ''' Row 0 holds the dark scan and can never become the RCF. Marking a new row first turns the
    ''' previous RCF row back into "Data", so this handler leaves at most one RCF row. Pressing on
    ''' the current RCF row clears it and sets gCurrentRcfID to -1.
    ''' </summary>
    Private Sub btnToggleRCF_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnToggleRCF.Click
        Dim MyDGCed As DataGridCell
        Dim s As String

        MyDGCed = dgScanBuffers.CurrentCell
        If MyDGCed.RowNumber = 0 Then
            MsgBox("Can not use Dark scan as RCF.", 64, "UniSpec")
        Else
            s = CStr(dgScanBuffers.Item(MyDGCed.RowNumber, 1))
            If s = "RCF" Then
                'convert curr RCF to data
                dgScanBuffers(MyDGCed.RowNumber, 1) = "Data"
                gCurrentRcfID = -1
            Else
                'convert curr RCF to data and new to RCF, and store RCF number.
                If gCurrentRcfID <> -1 Then
                    dgScanBuffers(gCurrentRcfID, 1) = "Data"
                End If
                gCurrentRcfID = MyDGCed.RowNumber
                dgScanBuffers(MyDGCed.RowNumber, 1) = "RCF"
            End If

            ' Tells the indices code the reference has changed.
            gRefreshIndices = True
        End If

    End Sub
    Private Sub miPreferences_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miPreferences.Click
        DoScanProfileDlg()
    End Sub
    ''' <summary>
    ''' Dispatches on the button's image index: 0 opens preferences, 1 scans and 2 takes a dark
    ''' scan. Before a scan, tabs 2 and 3 switch back to tab 0.
    ''' </summary>
    Private Sub tlbrMain_ButtonClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles tlbrMain.ButtonClick
        Select Case e.Button.ImageIndex
            Case 0
                DoScanProfileDlg()
            Case 1
                If (tcMain.SelectedIndex = 2) Or _
                   (tcMain.SelectedIndex = 3) Then
                    tcMain.SelectedIndex = 0
                End If
                DoScanProfile(True)
            Case 2
                If (tcMain.SelectedIndex = 2) Or _
                   (tcMain.SelectedIndex = 3) Then
                    tcMain.SelectedIndex = 0
                End If
                DarkScan()
            Case Else
                MsgBox("Unknown toolbar button selected!")
        End Select

    End Sub
    ''' <summary>
    ''' Copies the globals into the dialog, shows it modally and, only on OK, copies the values
    ''' back. It then updates the instrument if needed and saves the ini. On Cancel no global
    ''' changes.
    ''' </summary>
    Private Sub DoScanProfileDlg()
        Dim myPrefsDlg As New PrefsDlg
        Dim i1 As Integer
        Dim oldOutTrigger As EOutTrigger = gOutTriggerMode

        myPrefsDlg.rbAutoScan.Checked = gScanButtonTogglesAuto
        myPrefsDlg.rbOneScan.Checked = Not gScanButtonTogglesAuto
        myPrefsDlg.udAutoScanInterval.Value = CDec(gAutoScanDelay)
        myPrefsDlg.cbxAutoExposure.Checked = gDoITOnScan
        myPrefsDlg.udITLevel.Value = CDec(gITLevel)
        myPrefsDlg.cbxCollectScan.Checked = gBufferScan
        myPrefsDlg.cbxVisualizeScan.Checked = gVisualizeScan
        myPrefsDlg.ckbxNotOverlay.Checked = gDoNotOverlay
        '02/11/07 add autosave
        myPrefsDlg.cbxStoreScan.Checked = (gAutoSaveOn <> 0)
        myPrefsDlg.tbxFilePrefix.Text = gAutoSaveNamePrefix
        myPrefsDlg.udFileIndex.Value = gAutoSaveIndex
        'add transmit option
        myPrefsDlg.cbxTransmitScan.Checked = gTransmitScan

        'add trigger out
        Select Case gOutTriggerMode
            ' eNone checks no trigger button; on OK with none checked, the Else branch below maps
            ' back to eNone.
            Case EOutTrigger.eNone
            Case EOutTrigger.eHighLevelAuto
                myPrefsDlg.rbHiAuto.Checked = True
            Case EOutTrigger.eLowLevelAuto
                myPrefsDlg.rbLoAuto.Checked = True
            Case EOutTrigger.eHighPulseScan
                myPrefsDlg.rbHiPulse.Checked = True
            Case EOutTrigger.eLowPulseScan
                myPrefsDlg.rbLoPulse.Checked = True
        End Select
        ' The dialog works in units of ten. For example, a gIntegTime of 2000 shows as 200, and
        ' entering 150 gives a gReqIntTime of 1500.
        myPrefsDlg.udITime.Value = CDec(gIntegTime / 10)
        myPrefsDlg.udSPA.Value = CDec(gNumToAverage)
        ' The combo text is the current path plus file name. Each remembered path in
        ' gPathArrayList is listed with the same current file name.
        myPrefsDlg.udDefaultDataDirectory.Text = gstrDefaultDataPath & "\" & gstrDefaultDataFilename
        'clear everything in combo
        myPrefsDlg.udDefaultDataDirectory.Items.Clear()
        'copy arraylist to combo
        Dim nSize As Integer = gPathArrayList.Count
        If nSize > 0 Then
            For i1 = 0 To nSize - 1
                myPrefsDlg.udDefaultDataDirectory.Items.Add(gPathArrayList(i1) & "\" & gstrDefaultDataFilename)
            Next i1
        End If

        myPrefsDlg.ShowDialog()
        ' DialogResult is read after ShowDialog returns; every other result discards the edits.
        If myPrefsDlg.DialogResult = DialogResult.OK Then
            If myPrefsDlg.rbAutoScan.Checked Then
                gScanButtonTogglesAuto = True
            Else
                gScanButtonTogglesAuto = False
            End If
            gAutoScanDelay = CSng(myPrefsDlg.udAutoScanInterval.Value)
            If myPrefsDlg.cbxAutoExposure.Checked Then
                gDoITOnScan = True
            Else
                gDoITOnScan = False
            End If
            gITLevel = CShort(myPrefsDlg.udITLevel.Value)
            If myPrefsDlg.cbxVisualizeScan.Checked Then
                gVisualizeScan = True
            Else
                gVisualizeScan = False
            End If
            gDoNotOverlay = myPrefsDlg.ckbxNotOverlay.Checked
            '02/11/07 add autosave
            If myPrefsDlg.cbxStoreScan.Checked Then
                ' Stored as -1 or 0, the VB True/False values; the load above treats any nonzero
                ' value as on.
                gAutoSaveOn = -1
            Else
                gAutoSaveOn = 0
            End If
            gAutoSaveNamePrefix = myPrefsDlg.tbxFilePrefix.Text
            ' Leading and trailing spaces are dropped so they never end up in auto-saved file
            ' names.
            gAutoSaveNamePrefix = gAutoSaveNamePrefix.Trim
            gAutoSaveIndex = CShort(myPrefsDlg.udFileIndex.Value)

            'add transmit option
            If myPrefsDlg.cbxTransmitScan.Checked Then
                gTransmitScan = True
            Else
                gTransmitScan = False
            End If

            'add trigger out
            If myPrefsDlg.rbHiAuto.Checked Then
                gOutTriggerMode = EOutTrigger.eHighLevelAuto
            ElseIf myPrefsDlg.rbLoAuto.Checked Then
                gOutTriggerMode = EOutTrigger.eLowLevelAuto
            ElseIf myPrefsDlg.rbHiPulse.Checked Then
                gOutTriggerMode = EOutTrigger.eHighPulseScan
            ElseIf myPrefsDlg.rbLoPulse.Checked Then
                gOutTriggerMode = EOutTrigger.eLowPulseScan
            Else
                gOutTriggerMode = EOutTrigger.eNone
            End If
            gReqIntTime = CInt(myPrefsDlg.udITime.Value * 10)
            gReqNumtoa = CInt(myPrefsDlg.udSPA.Value)

            'update instrument if necessary
            If (gReqIntTime <> gIntegTime) Or _
               (gReqNumtoa <> gNumToAverage) Or _
               gOutTriggerMode <> oldOutTrigger Then
                ' The instrument is sent new settings only when the integration time, the averages
                ' count or the trigger mode actually changed.
                SetRequestedScanParams()
            End If

            'set default data path
            gstrDefaultDataPath = System.IO.Path.GetDirectoryName(myPrefsDlg.udDefaultDataDirectory.Text)
            ' The combo text is split into folder and file name. The folder is inserted at the
            ' front of gPathArrayList without any check for duplicates, so each OK adds an entry,
            ' and WriteIni then saves everything.
            gstrDefaultDataFilename = System.IO.Path.GetFileName(myPrefsDlg.udDefaultDataDirectory.Text)
            gPathArrayList.Insert(0, gstrDefaultDataPath)
            WriteIni()
        End If
        myPrefsDlg.Dispose()
        ' Restores the normal cursor once the dialog has closed.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

    End Sub
    ''' <summary>
    ''' Behaves the same as toolbar button 1.
    ''' </summary>
    Private Sub miExecuteScan_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miExecuteScan.Click
        If (tcMain.SelectedIndex = 2) Or _
           (tcMain.SelectedIndex = 3) Then
            tcMain.SelectedIndex = 0
        End If
        DoScanProfile(True)
    End Sub
    Private Sub miInitDetector_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim bStat As Boolean = False
        Dim strTemp As String
        ' Flushes the log so its entries are on disk before an initialisation that may need a
        ' power cycle.
        gswDebugLog.Flush()

        strTemp = "CAUTION: if you have important scans which have not been saved, please do so "
        strTemp &= "before initializing detectors.  If you start initializing, and the process "
        strTemp &= "does not finish within a minute, power cycle the UniSpec, note "
        strTemp &= "all unsaved data will be lost." & ControlChars.Lf
        strTemp &= "   Hit Yes to return to program." & ControlChars.Lf
        strTemp &= "   Hit No to Initialize Scan Detectors."
        ' Yes backs out; only No starts the initialisation.
        If MsgBox(strTemp, MsgBoxStyle.YesNo, "UniSpec") = MsgBoxResult.No Then
            ' CShort throws an overflow exception if gIntegTime is above 32767.
            bStat = InitSpectrometer(CShort(gIntegTime), gNumToAverage, 0, 0, 10, 1, False)
            ' The beep sounds whether initialisation succeeds or fails.
            If gBeepOn Then
                gSoundPlayer.Play()
            End If
            If bStat Then
                MsgBox("Initialization completed. Ready for scan.", MsgBoxStyle.Information, "UniSpec")
            Else
                MsgBox("Initialization failed. Power cycle UniSpec-DC.", 16, "UniSpec")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Saves the ini, then closes and disposes each serial port that exists, with a short pause
    ''' between Close and Dispose. Finally it logs the shutdown and closes the log. Any exception
    ''' stops the remaining steps and is shown to the user.
    ''' </summary>
    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        Try
            WriteIni()
            If Not Information.IsNothing(ACQUIRE.SerialPort) Then
                ACQUIRE.SerialPort.Close()
                Thread.Sleep(5)
                ACQUIRE.SerialPort.Dispose()
            End If
            If Not Information.IsNothing(ACQUIRE.SerialPortExternal) Then
                ACQUIRE.SerialPortExternal.Close()
                Thread.Sleep(5)
                ACQUIRE.SerialPortExternal.Dispose()
            End If
            If Not Information.IsNothing(gswDebugLog) Then
                DebugLogWriteLineTS("***** closing UniSpec Dual Channel NETCF version 1.5", ETrace.eNone)
                gswDebugLog.Flush()
                gswDebugLog.Close()
            End If
        Catch ex As Exception
            MsgBox("Closing application caused exception " & ex.ToString, 48, "UniSpec")
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the overlay on every paint. The RCF buffer, if any, is loaded into slot 20 first.
    ''' Each "Yes" row then goes into the next slot from 0, and row 0, the dark scan, is copied with
    ''' False. For example, with rows 0, 2 and 5 selected, they fill slots 0, 1 and 2, so gnSPCNum
    ''' ends at 2 and NumOverlays becomes 2.
    ''' </summary>
    Private Sub pbScanChart_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pbScanChart.Paint
        'clear buffers to view
        'check dgScanBuffers for "Yes"
        'plot each buffer is "Yes"
        Dim i1 As Integer
        Dim ri As Boolean = False
        Dim MySAL As ArrayList = gScanData.GetScansAL()
        Dim tempSD As ScansData.ScanObject
        Dim nBuffers As Integer = 0
        ' Stores the paint Graphics in a global so other drawing code can use it during this
        ' paint.
        gGrfx = e.Graphics()
        'first clear list of graphed buffers
        gGraphedBuffersArrayList.Clear()
        If gCurrentRcfID <> -1 Then
            'force load RCF data to arrays
            tempSD = MySAL(gCurrentRcfID)
            tempSD.CopyToSpectraArrays(20, True)
        End If
        For i1 = 0 To MySAL.Count - 1
            If dgScanBuffers.Item(i1, 2) = "Yes" Then
                gnSPCNum = nBuffers
                tempSD = MySAL(i1)
                If i1 = 0 Then
                    tempSD.CopyToSpectraArrays(gnSPCNum, False)
                Else
                    tempSD.CopyToSpectraArrays(gnSPCNum, True)
                End If
                ' Treated as a Boolean, so any nonzero value turns interpolation on. The dark
                ' buffer is skipped, and an exception is logged rather than stopping the paint.
                If gBinInterpolate Then
                    If Not i1 = 0 Then 'buffer 0 is dark
                        Try
                            BinInterpolate(gnSPCNum)
                        Catch ex As Exception
                            DebugLogWriteLine("Paint: interpolation ex=" & ex.Message, ETrace.eBreif)
                        End Try
                    End If 'buffer 0 is dark
                End If
                ' ApplyRCF runs for each graphed buffer except the dark one and the RCF row
                ' itself.
                If gCurrentRcfID <> -1 Then
                    If (gCurrentRcfID <> i1) Then
                        If (i1 <> 0) Then
                            'if rcf is active and does not apply to dark then
                            ApplyRCF()
                        End If
                    End If
                End If
                gGraphedBuffersArrayList.Add(i1)
                nBuffers += 1
                ' Caps the overlay at eight buffers, matching the selection limit in
                ' btnToggleGraph_Click.
                If nBuffers > 7 Then
                    Exit For
                End If 'nBuffers > 7
            End If '"Yes" selected
        Next i1
        ' When nothing is selected, ShowSpectra is not called and only the cleared background is
        ' drawn.
        If nBuffers > 0 Then
            gStartSPCNum = 0
            gnMainViewSpectraNumber = gnSPCNum
            'tell graph how many overlayed spectra
            NumOverlays = nBuffers - 1
            ShowSpectra(e.Graphics, gnSPCNum, "MainForm")

        End If

    End Sub
    ''' <summary>
    ''' The kinetics chart is drawn entirely by ShowIndices.
    ''' </summary>
    Private Sub pbKineticsChart_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pbKineticsChart.Paint
        ShowIndices(e, "BufferID")
    End Sub
    ''' <summary>
    ''' Each view button sets gViewCh1 and the -1/0 reflectance and absorbance flags. It repaints
    ''' only when it becomes checked, so the button being unchecked does not cause a second repaint.
    ''' </summary>
    Private Sub rbCh1_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbCh1.CheckedChanged
        If rbCh1.Checked Then
            gViewCh1 = True
            gViewReflectanceOn = 0
            gViewAbsorbanceOn = 0
            pbScanChart.Refresh()
        End If
    End Sub
    Private Sub rbCh2_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbCh2.CheckedChanged
        If rbCh2.Checked Then
            gViewCh1 = False
            gViewReflectanceOn = 0
            gViewAbsorbanceOn = 0
            pbScanChart.Refresh()
        End If
    End Sub
    Private Sub rbReflectance_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbReflectance.CheckedChanged
        If rbReflectance.Checked Then
            gViewCh1 = False
            gViewReflectanceOn = -1
            gViewAbsorbanceOn = 0
            pbScanChart.Refresh()
        End If
    End Sub
    Private Sub rbAbsorbance_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbAbsorbance.CheckedChanged
        If rbAbsorbance.Checked Then
            gViewCh1 = False
            gViewReflectanceOn = -1
            ' Absorbance view sets the reflectance flag as well.
            gViewAbsorbanceOn = -1
            pbScanChart.Refresh()
        End If
    End Sub
    Private Sub miSystemParameters_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miSystemParameters.Click
        DoSysParamDlg()
    End Sub
End Class
End Namespace
