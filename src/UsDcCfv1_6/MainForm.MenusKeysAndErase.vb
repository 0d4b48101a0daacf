' Wires the main form's menus, key presses, tab changes and chart clicks to the scan buffer table,
' the settings dialog, file save and read, buffer erasing and the auto-scan timer. Most handlers
' work through shared globals. Row i of dgScanBuffers maps to item i of the list from
' gScanData.GetScansAL. A non-empty column 3 marks a filled buffer, column 4 holds its saved file
' name, and row 0 is the dark buffer. Changes that affect the index table set gRefreshIndices
' instead of rebuilding at once, and tcMain_SelectedIndexChanged rebuilds when an index tab is
' next shown. Every key other than Enter on a button ends up in NumPadShortcuts, so digit
' shortcuts work whichever listed control has focus.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.IO
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Math
Imports System.Threading.Thread
Imports OpenNETCF.Threading
Imports OpenNETCF.Windows.Forms
Imports OpenNETCF.Win32
Imports CustomControls



Namespace UsDcCfv1_6
Partial Public Class MainForm
	Inherits System.Windows.Forms.Form

    '---------------------------------

    Private Sub DoSysParamDlg()

        Dim sysParamDialog As New SysParamDlg
        Dim portnum As Integer
        Dim tempcomstr As String
        Dim tempcominteger As Short
        Dim myNewStr As String
        Dim tempStr As String
        Dim oldDarkCorrection As Short
        Dim oldBinInterp As Short
        ' The old dark-correction and interpolation flags are kept so that, after OK, the code can
        ' tell whether the index table must be recomputed.
        oldDarkCorrection = gDarkCorrectionOn
        oldBinInterp = gBinInterpolate

        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        With sysParamDialog
            ' Coefficients are shown with the invariant culture, so the decimal separator is
            ' always a period, which matches how Val reads the text back after OK.
            .tbCoefA.Text = gCoeffA.ToString(System.Globalization.CultureInfo.InvariantCulture)    ' float coefficients
            .tbCoefB.Text = gCoeffB.ToString(System.Globalization.CultureInfo.InvariantCulture)
            .tbCoefC.Text = gCoeffC.ToString(System.Globalization.CultureInfo.InvariantCulture)
            .tbCoefD.Text = gCoeffD.ToString(System.Globalization.CultureInfo.InvariantCulture)
            .tbCoefE.Text = gCoeffE.ToString(System.Globalization.CultureInfo.InvariantCulture)
            .tbCoefF.Text = gCoeffF.ToString(System.Globalization.CultureInfo.InvariantCulture)


            ' The port list always starts with COM1 to COM3, so list index k holds port k+1. Ports
            ' 4 to gMaxComPort are added only when gMaxComPort is at least 4. A failure here is
            ' only logged, and the dialog keeps whatever items were already added.
            Try
                tempStr = "COM1: external port"
                .cbxComPort.Items.Add(tempStr)
                tempStr = "COM2: integrated sensor"
                .cbxComPort.Items.Add(tempStr)
                tempStr = "COM3: debug port"
                .cbxComPort.Items.Add(tempStr)
                If (gMaxComPort > 0) And (gMaxComPort - 3) > 0 Then
                    For portnum = 4 To gMaxComPort
                        tempStr = "COM" & CStr(portnum) & ":"
                        .cbxComPort.Items.Add(tempStr)
                    Next portnum

                End If

            Catch ex As Exception
                tempStr = String.Format("DoSysParamDlg: error showing ports. Err={0}", ex.Message)
                FILEUTIL.DebugLogWriteLine(tempStr, Globals.ETrace.eBreif)
            End Try

            tempStr = Format(gnPort, "COM#:")
            ' This works only because item index equals port number minus one, e.g. gnPort 2
            ' selects index 1, the COM2 entry.
            .cbxComPort.SelectedIndex = gnPort - 1
            .ckbxBeep.Checked = gBeepOn
            .ckbxDarkCorrection.Checked = gDarkCorrectionOn
            .ckbxBinInterp.Checked = gBinInterpolate


        End With
        System.Windows.Forms.Cursor.Current = Cursors.Default
        If sysParamDialog.ShowDialog() = DialogResult.OK Then
            With sysParamDialog
                Try
                    ' Val reads the leading numeric part of the text and stops at the first
                    ' character it cannot use. So "1.5e-3x" gives 0.0015, and text with no leading
                    ' number gives 0.
                    gCoeffA = Val(.tbCoefA.Text)
                Catch ex As Exception
                    gCoeffA = 0
                    FILEUTIL.DebugLogWriteLine("User set Coef A to nonnumber, using 0", Globals.ETrace.eBreif)
                End Try
                Try
                    gCoeffB = Val(.tbCoefB.Text)
                Catch ex As Exception
                    gCoeffB = 0
                    FILEUTIL.DebugLogWriteLine("User set Coef B to nonnumber, using 0", Globals.ETrace.eBreif)
                End Try
                Try
                    gCoeffC = Val(.tbCoefC.Text)
                Catch ex As Exception
                    gCoeffC = 0
                    FILEUTIL.DebugLogWriteLine("User set Coef C to nonnumber, using 0", Globals.ETrace.eBreif)
                End Try
                Try
                    gCoeffD = Val(.tbCoefD.Text)
                Catch ex As Exception
                    gCoeffD = 0
                    FILEUTIL.DebugLogWriteLine("User set Coef D to nonnumber, using 0", Globals.ETrace.eBreif)
                End Try
                Try
                    gCoeffE = Val(.tbCoefE.Text)
                Catch ex As Exception
                    gCoeffE = 0
                    FILEUTIL.DebugLogWriteLine("User set Coef E to nonnumber, using 0", Globals.ETrace.eBreif)
                End Try
                Try
                    gCoeffF = Val(.tbCoefF.Text)
                Catch ex As Exception
                    gCoeffF = 0
                    FILEUTIL.DebugLogWriteLine("User set Coef F to nonnumber, using 0", Globals.ETrace.eBreif)
                End Try

                ' The port digit is the fourth character of the item text, e.g. "COM3: debug port"
                ' yields "3".
                tempcomstr = .cbxComPort.SelectedItem.ToString()
                myNewStr = tempcomstr.Substring(3, 1)
                Try
                    ' With Option Strict Off the one-character string converts implicitly to
                    ' Short. A non-digit throws into the Catch, which leaves gnPort unchanged and
                    ' asks for a power cycle.
                    tempcominteger = myNewStr ' convert myNewStr to integer
                    If gnPort <> tempcominteger Then
                        gnPort = CType(tempcominteger, Short)
                        ' Clearing gDetectorInited marks the detector as not yet initialised on
                        ' the newly chosen port.
                        gDetectorInited = False
                        sbMain.Text = "COM" & CStr(gnPort) & ": is now selected"
                    End If
                Catch ex As Exception
                    tempStr = String.Format("DoSysParamDlg: error setting com port {0}. Err={1}", gnPort, ex.Message)
                    FILEUTIL.DebugLogWriteLine(tempStr, Globals.ETrace.eBreif)
                    MsgBox("Error setting COM" & myNewStr & ". Please power cycle UniSpec.", MsgBoxStyle.Critical, "UniSpec")
                End Try

                gBeepOn = .ckbxBeep.Checked
                If gBeepOn Then
                    ' The sound plays once on OK whenever beeping is left on.
                    gSoundPlayer.Play()
                End If

                gDarkCorrectionOn = .ckbxDarkCorrection.Checked
                gBinInterpolate = .ckbxBinInterp.Checked

                ' Only a change to either flag forces the index data to be recomputed. If a tab
                ' after the scan graph tab is showing, the table and chart are rebuilt now.
                ' Otherwise gRefreshIndices defers the rebuild until an index tab is selected.
                If gDarkCorrectionOn <> oldDarkCorrection Or gBinInterpolate <> oldBinInterp Then
                    If tcMain.SelectedIndex > eTabs.eGraph1 Then
                        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                        BuildKineticsTable()
                        Me.pbKineticsChart.Refresh()
                    Else
                        gRefreshIndices = True
                    End If
                End If

            End With
            ' Runs after every OK, whether or not any coefficient changed. All settings are then
            ' written with WriteIni and the scan chart is redrawn.
            UseZeissCoeffs() ' in case this was changed
            WriteIni()
            pbScanChart.Refresh()
        End If
        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Sub
    

    ' embedded code for auto scanning
    REM on CE platform I am having timing issues when an auto delay is requested.
    REM the code sometimes is too early when scanning due to uncertainty from frequent
    REM timer interrupts.
    REM I am working around by setting Timer1 interval in ms based on whether desired time
    REM is greater than 1000ms from current time to desired time

    Dim oldsec As Single

    ''' <summary>
    ''' oldsec holds the DateAndTime.Timer reading, in seconds since midnight, at which the current
    ''' countdown began; 0 means no countdown is running. With no auto-scan delay, every tick scans.
    ''' With a delay, the tick that starts a countdown scans, and later ticks only retune the
    ''' interval as the target nears. When the target is reached, oldsec is cleared so that the
    ''' following tick scans and starts the next countdown.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim time0 As Single
        Dim newsec As Single
        Dim deltasec As Single
        Dim tempDouble As Double

        If gAutoScanDelay <> 0.0F Then
            If (oldsec = 0.0F) Then
                ' start new time countdown towards a target time, need to get Timer to a new second
                tempDouble = Int(DateAndTime.Timer)
                While tempDouble = Int(DateAndTime.Timer) ' find next second tick
                End While
                oldsec = CType(DateAndTime.Timer, Single) ' immediately after tick for accuracy
            Else
                newsec = CType(DateAndTime.Timer, Single)
                deltasec = newsec - oldsec
                ' Timer restarts at 0 at midnight, so a full day in seconds is added back, e.g. a
                ' start of 86399.5 and a reading of 0.7 give 1.2 s elapsed.
                If deltasec < 0.0F Then deltasec = deltasec + 60.0F * 60.0F * 24.0F  ' crossed midnight

                ' While more than 1.5 s remain, ticks come once a second. Inside the last 1.5 s,
                ' the interval becomes the remaining time less 300 ms when that is positive, e.g.
                ' a 10 s delay with 9.0 s elapsed gives 700 ms. With 0.3 s or less left, or the
                ' target already passed, the interval becomes 1 ms. The 65.535 bound keeps the
                ' value within 65535 ms.
                If deltasec < gAutoScanDelay - 1.5 Then
                    ' set the timer to check again shortly so computation consumes little time, if iteration takes > 1 sec then fine-grained delay has rap to one second at most
                    Timer1.Interval = 1000 ' 1000 ms, 1 sec
                Else
                    ' close enough, now see how close
                    If deltasec < gAutoScanDelay Then
                        ' might have still to go within this last second, interval is 1 to 1300ms
                        If gAutoScanDelay - deltasec < 65.535 And gAutoScanDelay - deltasec - 0.3 > 0.0 Then
                            ' technically it should be >0.5 sec, but that is after millisec tick which may not be immediately after the second tick
                            Timer1.Interval = CInt((gAutoScanDelay - deltasec) * 1000.0F - 300.0F) ' interval<65535 ms, after 2 sec or so
                        Else
                            Timer1.Interval = 1 ' 1 ms before scan begins
                        End If
                    Else
                        'rats, missed it
                        Timer1.Interval = 1 ' 1 ms before scan begins
                    End If
                    ' Clearing oldsec makes the next tick, after the interval just set, take the
                    ' start branch, which runs the scan.
                    oldsec = 0.0F ' reset
                End If
                ' Every countdown tick returns here, so no scan runs until oldsec has been reset.
                Return
            End If
        End If
        ' Reached when no delay is set, or directly after a countdown has just been started.
        DoScanProfile(False)

    End Sub

    ''' <summary>
    ''' Saves the buffer in the grid's current row to a file, using the row number directly as the
    ''' index into the scan list. An empty column 3 means the row holds no data, so nothing is
    ''' saved.
    ''' </summary>
    Private Sub miFileSaveOne_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miFileSaveOne.Click
        Dim scanObject As ScansData.ScanObject
        Dim scansAL As ArrayList
        Dim rowNum As Integer
        Dim bufName As String
        Dim bResult As Boolean
        Dim currentCell As DataGridCell

        scansAL = gScanData.GetScansAL()
        bResult = False

        currentCell = dgScanBuffers.CurrentCell
        rowNum = currentCell.RowNumber
        bufName = dgScanBuffers.Item(rowNum, 3).ToString
        If bufName = "" Then
            MsgBox("May not save empty buffer.", MsgBoxStyle.OkOnly, "UniSpec")
            Return
        End If

        scanObject = CType(scansAL.Item(rowNum), ScansData.ScanObject)
        ' gnSPCNum is zeroed before the save, as the read handler also does before reading.
        gnSPCNum = 0
        bResult = FILEUTIL.SaveBufToFile(rowNum, scanObject, False)
        If bResult = True Then
            ' On success the object records gstrFileName as its file, and column 4 shows just the
            ' file name. A non-empty column 4 is what lets EraseBuffers skip its save prompt
            ' later. gRefreshIndices marks the index table for a rebuild.
            scanObject.mypFileName = gstrFileName
            scansAL.Item(rowNum) = scanObject
            dgScanBuffers.Item(rowNum, 4) = System.IO.Path.GetFileName(gstrFileName)
            gRefreshIndices = True
        End If
    End Sub
    ''' <summary>
    ''' Reads a file into an empty buffer chosen by GetEmptyBuffer from the current row. A result of
    ''' -1 means neither the current row nor the end of the table is free.
    ''' </summary>
    Private Sub miFileRead_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miFileRead.Click
        Dim scanObject As ScansData.ScanObject
        Dim scansAL As ArrayList
        Dim emptyBuf As Integer
        Dim bResult As Boolean

        bResult = False
        scansAL = gScanData.GetScansAL()

        emptyBuf = GetEmptyBuffer(dgScanBuffers.CurrentCell.RowNumber)
        If emptyBuf <> -1 Then
            gnSPCNum = 0
            If FILEUTIL.ShowCMDDialog() Then
                ' gnValidSpectra is zeroed first, so a read that loads nothing leaves it 0 and the
                ' buffer is not updated.
                gnValidSpectra = 0
                scanObject = CType(scansAL.Item(emptyBuf), ScansData.ScanObject)
                FILEUTIL.ReadFile(gnSPCNum, scanObject)
                If gnValidSpectra <> 0 Then
                    scanObject.UpdateFromSpectraArray(CType(emptyBuf, Short), gnSPCNum)
                    ' Buffer 0 is the dark buffer, so data read into it is also copied into the
                    ' dark arrays.
                    If emptyBuf = 0 Then scanObject.CopyToDarkArrays()
                    scansAL.Item(emptyBuf) = scanObject 'put scanObject back into ArrayList
                    ApplyGraphOptions(emptyBuf)
                    ' gCurrentScanBufferID only grows here, tracking the highest filled buffer
                    ' index.
                    If emptyBuf > gCurrentScanBufferID Then gCurrentScanBufferID = CType(emptyBuf, Short) 'number of last scan in gScanBufArray
                End If
            End If

        Else
            MsgBox("Current row assigned data and no room at end of table. Please erase buffer before reading.", MsgBoxStyle.Exclamation, "UniSpec")
        End If
    End Sub

    ''' <summary>
    ''' This and the other View handlers only change tcMain's tab. tcMain_SelectedIndexChanged then
    ''' sets focus and rebuilds index data when it is flagged.
    ''' </summary>
    Private Sub miViewScanGraphs_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miViewScanGraphs.Click
        gMainForm.tcMain.SelectedIndex = eTabs.eGraph1
        System.Windows.Forms.Cursor.Current = Cursors.Default

    End Sub

    Private Sub miViewScanBuffers_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miViewScanBuffers.Click

        gMainForm.tcMain.SelectedIndex = eTabs.eMainTab

        System.Windows.Forms.Cursor.Current = Cursors.Default


    End Sub
    Private Sub miHelpAbout_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miHelpAbout.Click
        Dim aboutDlg As New Aboutform
        aboutDlg.ShowDialog()
        System.Windows.Forms.Cursor.Current = Cursors.Default

    End Sub
    Private Sub miHelpContents_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miHelpContents.Click
        Dim startInfo(128) As Byte
        Dim procInfo As ProcessInfo
        Dim RetVald As Integer

        procInfo = New ProcessInfo
        ' Starts the help viewer on UsDcHelp.htm in the application folder, passing a zeroed
        ' 129-byte startup buffer and a fresh ProcessInfo.
        RetVald = Bitsy.CreateProcess("peghelp.exe", gstrAppPath & "\UsDcHelp.htm", IntPtr.Zero, IntPtr.Zero, _
                                0, 0, IntPtr.Zero, IntPtr.Zero, startInfo, procInfo)

        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Sub

    Private Sub miFileExit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miFileExit.Click

        ' Both timers are stopped before Close, so no scan tick or serial tick fires while the
        ' form is closing.
        Timer1.Enabled = False
        TimerAltSerial.Enabled = False
        gMainForm.Close()
    End Sub

    Private Sub NumPadShortcuts(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)

        ' Keys.D1 to Keys.D8 have the same values as the character codes of '1' to '8', so
        ' comparing Asc(e.KeyChar) with them matches typed digits. Any other character falls
        ' through and only resets the cursor.
        Select Case Asc(e.KeyChar)
            Case Keys.D1
                ' shortcut to Experiment
                DoScanProfileDlg()

            Case Keys.D2
                ' shortcut to Auto Scan
                If (tcMain.SelectedIndex = eTabs.eKin) Or (tcMain.SelectedIndex = eTabs.eGraph2) Then  ' make scan data view if an index view was chosen
                    tcMain.SelectedIndex = eTabs.eMainTab
                End If
                DoScanProfile(True)

            Case Keys.D3
                ' shortcut to Execute Dark
                If (tcMain.SelectedIndex = eTabs.eKin) Or (tcMain.SelectedIndex = eTabs.eGraph2) Then  ' make scan data view if an index view was chosen
                    tcMain.SelectedIndex = eTabs.eMainTab
                End If
                DarkScan()

            Case Keys.D4
                ' shortcut to view scan buffer table
                tcMain.SelectedIndex = eTabs.eMainTab

            Case Keys.D5
                ' shortcut to view scan buffers chart
                tcMain.SelectedIndex = eTabs.eGraph1

            Case Keys.D6
                ' shortcut to view index buffer table
                tcMain.SelectedIndex = eTabs.eKin

            Case Keys.D7
                ' shortcut to view index buffers chart
                tcMain.SelectedIndex = eTabs.eGraph2

            Case Keys.D8
                ' shortcut for Toggle Graph options
                btnToggleGraph_Click(sender, e)
        End Select

        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Sub

    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)

        ' Handles key presses that reach the form itself. The per-control handlers below cover
        ' controls that keep the keys they receive.
        NumPadShortcuts(Me, e)

    End Sub

    ' some controls swallow the enter or key and do not route to MainForm, soname separate entry points

    Private Sub tcMain_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles tcMain.KeyPress
        NumPadShortcuts(sender, e)
    End Sub

    Private Sub btnToggleRCF_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnToggleRCF.KeyPress

        ' Keys.Enter equals the carriage-return code 13, so Enter presses the button. Any other
        ' key is treated as a shortcut.
        If Asc(e.KeyChar) = Keys.Enter Then
            btnToggleRCF_Click(sender, e)
        Else
            NumPadShortcuts(sender, e)
        End If


    End Sub

    Private Sub btnToggleGraph_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnToggleGraph.KeyPress
        If Asc(e.KeyChar) = Keys.Enter Then
            btnToggleGraph_Click(sender, e)
        Else
            NumPadShortcuts(sender, e)
        End If

    End Sub


    Private Sub btnEraseBuffers_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnEraseBuffers.KeyPress
        If Asc(e.KeyChar) = Keys.Enter Then
            btnEraseBuffers_Click(sender, e)
        Else
            NumPadShortcuts(sender, e)
        End If


    End Sub


    Private Sub dgScanBuffers_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles dgScanBuffers.KeyPress
        NumPadShortcuts(sender, e)
    End Sub

    Private Sub rbAbsorbance_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles rbAbsorbance.KeyPress, rbReflectance.KeyPress, rbCh1.KeyPress, rbCh2.KeyPress
        NumPadShortcuts(sender, e)
    End Sub

    Private Sub btnEraseBuffers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEraseBuffers.Click

        DoEraseBuffersDlg()
        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Auto scanning is stopped before the dialog opens, so no scan writes into buffers while they
    ''' are being erased. The last chosen mode is preloaded into the dialog and stored back on OK,
    ''' which makes it the default next time.
    ''' </summary>
    Private Sub DoEraseBuffersDlg()
        Dim eraseBufsDialog As New EraseBufsDlg
        Dim Erase1Scan As Boolean
        Dim scansAL As ArrayList
        Dim strmsg As String
        Dim result As MsgBoxResult
        Dim darkstr As String

        Erase1Scan = False

        If gAutoScanningOn Then AutoScanOff() 'stop autoscanning processing

        With eraseBufsDialog
            .pEraseMode = gEraseBuffersMode
        End With

        If eraseBufsDialog.ShowDialog() = DialogResult.OK Then
            With eraseBufsDialog
                gEraseBuffersMode = .pEraseMode
            End With
            ' Only the erase-all mode asks for confirmation. Erase1Scan here just means the erase
            ' goes ahead, whatever the mode.
            If (gEraseBuffersMode = EEraseBuffersMode.eAll) Then
                System.Windows.Forms.Cursor.Current = Cursors.Default
                darkstr = "Are you sure?"

                result = MsgBox(darkstr, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "UniSpec")
                If (result = MsgBoxResult.Yes) Then
                    Erase1Scan = True
                End If
            Else
                Erase1Scan = True
            End If
            If Erase1Scan Then
                ' The flag is set before erasing, so the index table is rebuilt even if erasing
                ' stops part-way.
                gRefreshIndices = True
                ' False means EraseBuffers stopped early, either on a Cancel or on a failed save.
                If Not EraseBuffers(gEraseBuffersMode) Then
                    gSoundPlayer.Play()
                    MsgBox("Not all buffers erased. Please check buffer table.", MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, "UniSpec")
                Else 'data erased
                    gSoundPlayer.Play()
                    strmsg = "Selected buffer(s) erased."
                    MsgBox(strmsg, MsgBoxStyle.OkOnly Or MsgBoxStyle.Information, "UniSpec")
                    If gEraseBuffersMode <> EEraseBuffersMode.eOne Then
                        ' After a multi-buffer erase, the selection moves to row 1, the first row
                        ' after the dark buffer, and the last-buffer index resets to 0.
                        dgScanBuffers.CurrentRowIndex = 1
                        gCurrentScanBufferID = 0
                    Else
                        ' only one is erased
                        If dgScanBuffers.CurrentRowIndex = (gCurrentScanBufferID) AndAlso gCurrentScanBufferID > 0 Then
                            ' When the erased row was the last filled one, the last-buffer index
                            ' and the grid selection both step back one row. For example, erasing
                            ' row 5 when gCurrentScanBufferID is 5 leaves both at 4. Erasing a
                            ' middle row changes neither.
                            gCurrentScanBufferID = CType(gCurrentScanBufferID - 1, Short)
                            dgScanBuffers.CurrentRowIndex -= 1
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns False only when the user cancels a save prompt or a save fails. Buffers already
    ''' reset before that point stay reset. Rows with an empty column 3 are skipped in every mode.
    ''' </summary>
    Private Function EraseBuffers(ByVal aMode As Integer) As Boolean
        Dim scansAL As ArrayList
        Dim i As Integer
        Dim ok As Boolean

        Dim scanObject As ScansData.ScanObject

        Dim strmsg As String
        Dim result As MsgBoxResult

        ok = True

        scansAL = gScanData.GetScansAL()

        If (aMode = EEraseBuffersMode.eOne) Then
            ' erase only current buffer
            If dgScanBuffers.Item(dgScanBuffers.CurrentRowIndex, 3).ToString <> "" Then
                scanObject = CType(scansAL.Item(dgScanBuffers.CurrentRowIndex), ScansData.ScanObject)
                ' The reset object is stored back into the list at the same index as its grid row.
                scanObject.Reset(dgScanBuffers.CurrentRowIndex)
                scansAL.Item(dgScanBuffers.CurrentRowIndex) = scanObject
                ' Row 0 is the dark buffer, so erasing it turns dark correction off and restores
                ' its "Dark" label.
                If (dgScanBuffers.CurrentRowIndex = 0) Then
                    gDarkCorrectionOn = False 'disable Dark correction
                    dgScanBuffers.Item(dgScanBuffers.CurrentRowIndex, 1) = "Dark"
                End If
                ' An erased RCF buffer clears gCurrentRcfID to -1 and is relabelled "Data".
                If dgScanBuffers.Item(dgScanBuffers.CurrentRowIndex, 1).ToString = "RCF" Then
                    'erasing RCF data
                    gCurrentRcfID = -1
                    dgScanBuffers.Item(dgScanBuffers.CurrentRowIndex, 1) = "Data"
                End If
            End If
        Else
            For i = 0 To scansAL.Count - 1
                scanObject = CType(scansAL.Item(i), ScansData.ScanObject)
                If dgScanBuffers.Item(i, 3).ToString <> "" Then
                    ' erase all the filled buffers
                    If (dgScanBuffers.Item(i, 4).ToString = "") And (aMode <> EEraseBuffersMode.eAll) Then

                        strmsg = "Do you wish to save buffer ID=" & CStr(i) & "  " & dgScanBuffers.Item(i, 3).ToString
                        strmsg = strmsg & " to a file before erasing data?"
                        result = MsgBox(strmsg, MsgBoxStyle.YesNoCancel, "UniSpec")
                        If result = MsgBoxResult.Yes Then
                            If Not FILEUTIL.SaveBufToFile(CShort(i), scanObject, False) Then
                                ok = False
                                Exit For
                            End If
                        ElseIf (result = MsgBoxResult.Cancel) Then
                            ok = False
                            Exit For
                        End If 'else no
                    End If

                    ' Reached for every filled row unless the loop was left above, so rows after a
                    ' Cancel keep their data.
                    scanObject.Reset(i)
                    scansAL.Item(i) = scanObject

                    If (i = 0) Then
                        gDarkCorrectionOn = False 'disable Dark correction
                        dgScanBuffers.Item(i, 1) = "Dark"
                    End If
                    If dgScanBuffers.Item(i, 1).ToString = "RCF" Then
                        'erasing RCF data
                        gCurrentRcfID = -1
                        dgScanBuffers.Item(i, 1) = "Data"
                    End If

                End If
            Next i 'Check next buffer for erase
        End If
        Return ok
    End Function

    ''' <summary>
    ''' Holds the AC backlight timeout read from the registry when the backlight is turned off, and
    ''' writes it back when the backlight is turned on. The value lives only as long as the form.
    ''' </summary>
    Dim ACTimeout As UInt32

    Private Sub miBacklight_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miBacklight.Click
        Dim RetVald As IntPtr
        Dim lasterror As Integer
        Dim setRegistry As New OpenNETCF.Win32.Registry
        Dim hkCurrentUser As OpenNETCF.Win32.RegistryKey
        Dim regkey As OpenNETCF.Win32.RegistryKey
        Dim temp As UInt32

        hkCurrentUser = Registry.CurrentUser
        regkey = hkCurrentUser.OpenSubKey("ControlPanel\Backlight", True)

        Try
            ' The menu check mark tracks the backlight state, and each click flips it.
            If miBacklight.Checked = True Then
                ' turn backlight off
                miBacklight.Checked = False
                Bitsy.SIOBackLightOFF()

                ' Turning off sets UseExt to 0, then copies the current ACTimeout into
                ' OldACTimeout (60 if ACTimeout is absent) and removes ACTimeout.
                regkey.SetValue("UseExt", Convert.ToUInt32(0))
                ACTimeout = CType(regkey.GetValue("ACTimeout", 60), UInt32)
                regkey.SetValue("OldACTimeout", ACTimeout)

                regkey.DeleteValue("ACTimeout")
            Else
                ' turn backlight on
                miBacklight.Checked = True
                Bitsy.SIOBackLightON()

                ' Turning on restores ACTimeout from the field, drops OldACTimeout and sets UseExt
                ' back to 1.
                regkey.SetValue("ACTimeout", ACTimeout)

                regkey.DeleteValue("OldACTimeout")
                regkey.SetValue("UseExt", Convert.ToUInt32(1))
            End If

            ' create an event to notify peg.exe that the backlight has changed
            ' should really have a global handle to this but I'm running out of memory... :(
            RetVald = Bitsy.CreateEvent(IntPtr.Zero, 0, -1, "BackLightChangeEvent")
            lasterror = Marshal.GetLastWin32Error()
            If Not IsNothing(RetVald) Then
                ' Setting and then resetting the named event pulses it, so a process waiting on it
                ' wakes once. The handle is closed right after.
                Core.SetEvent(RetVald)
                Core.ResetEvent(RetVald)
                Bitsy.CloseHandle(RetVald)
            End If

        Catch ex As Exception
            FILEUTIL.DebugLogWriteLine("Backlight: error=" & ex.Message, Globals.ETrace.eBreif)
        Finally
            ' Closing the key has its own Try, so a failure there is logged and cannot escape the
            ' Finally block.
            Try
                regkey.Close()
            Catch ex As Exception
                FILEUTIL.DebugLogWriteLine("Backlight: exception closing reg key", Globals.ETrace.eBreif)
            End Try
            System.Windows.Forms.Cursor.Current = Cursors.Default
        End Try

    End Sub


    Private Sub miExecuteDark_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miExecuteDark.Click

        ' Same tab switch as shortcut 3 before the dark run, so the scan data view is showing.
        If (tcMain.SelectedIndex = eTabs.eKin) Or (tcMain.SelectedIndex = eTabs.eGraph2) Then  ' make scan data view if an index view was chosen
            tcMain.SelectedIndex = eTabs.eMainTab
        End If
        DarkScan()

        System.Windows.Forms.Cursor.Current = Cursors.Default

    End Sub

    Private Sub miViewIndexBuffers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miViewIndexBuffers.Click

        tcMain.SelectedIndex = eTabs.eKin

        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Sub

    Private Sub miViewIndexGraphs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miViewIndexGraphs.Click

        tcMain.SelectedIndex = eTabs.eGraph2

        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Sub

    Private Sub tpScanGraphs_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tpScanGraphs.GotFocus
        ' Focus goes to the radio button for the current view, checked in the order absorbance,
        ' reflectance, channel 1. Channel 2 is the fallback.
        If gViewAbsorbanceOn Then
            rbAbsorbance.Focus()
        ElseIf gViewReflectanceOn Then
            rbReflectance.Focus()
        ElseIf gViewCh1 Then
            rbCh1.Focus()
        Else
            rbCh2.Focus()
        End If
    End Sub

    Private Sub tcMain_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tcMain.SelectedIndexChanged
        ' Cases 0 to 3 are tab positions. Positions 2 and 3 show index data and rebuild it only
        ' when gRefreshIndices has been set by a settings change, a save or an erase.
        Select Case tcMain.SelectedIndex
            Case 0
                btnToggleGraph.Focus()
            Case 1
                tpScanGraphs_GotFocus(sender, e)
            Case 2
                If gRefreshIndices Then
                    BuildKineticsTable()
                End If
                btnSaveIndices.Focus()
            Case 3
                If gRefreshIndices Then
                    BuildKineticsTable()
                End If
        End Select

    End Sub
    Private Sub pbScanChart_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pbScanChart.MouseDown

        Dim x, y As Integer
        x = e.X
        y = e.Y
        ' The marker state is set to -1 and the marker moves on the curve shown in the main view
        ' to the clicked x; y is not used. Errors are shown and logged, and the chart is redrawn
        ' either way.
        gMarkerActive = -1
        Try
            MoveMarkerMouse(CType(gnMainViewSpectraNumber, Short), x)
        Catch ex As Exception
            Dim msg As String = ex.Message & " while computing Scan graph cursor."
            MsgBox(msg, MsgBoxStyle.Information, "UniSpec")
            FILEUTIL.DebugLogWriteLine(msg, Globals.ETrace.eBreif)
        End Try
        pbScanChart.Refresh()
        System.Windows.Forms.Cursor.Current = Cursors.Default

    End Sub

    Private Sub pbKineticsChart_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pbKineticsChart.MouseDown

        Dim x, y As Integer
        Dim curnum As Integer

        x = e.X
        y = e.Y

        ' The first checked box in this order picks the curve the marker follows. With none
        ' checked, curve 19 is used.
        If ckbxRatio.Checked Then
            curnum = 11 ' ratio curve
        ElseIf ckbxNormDif.Checked Then
            curnum = 12 ' normalized difference curve
        ElseIf ckbxExperimental.Checked Then
            curnum = 13 ' experimental curve
        ElseIf ckbxDerivative.Checked Then
            curnum = 14 ' derivative curve
        ElseIf ckbxIntegral.Checked Then
            curnum = 15 ' integral curve
        ElseIf ckbxAverage.Checked Then
            curnum = 16 ' average curve
        ElseIf ckbxMax.Checked Then
            curnum = 18 ' max curve
        Else
            curnum = 19 ' wavelength curve selected
        End If

        ' Same marker handling as the scan chart, applied to the chosen index curve.
        gMarkerActive = -1
        Try
            MoveMarkerMouse(CType(curnum, Short), x)
        Catch ex As Exception
            Dim msg As String = ex.Message & " while computing Index graph cursor."
            MsgBox(msg, MsgBoxStyle.Information, "UniSpec")
            FILEUTIL.DebugLogWriteLine(msg, Globals.ETrace.eBreif)
        End Try
        pbKineticsChart.Refresh()
        System.Windows.Forms.Cursor.Current = Cursors.Default

    End Sub

    Private Sub miViewEraseCursor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miViewEraseCursor.Click

        ' Setting gMarkerActive to 0, instead of the -1 used by chart clicks, and redrawing both
        ' charts is how this command takes the cursor off both graphs.
        gMarkerActive = 0
        pbScanChart.Refresh()
        pbKineticsChart.Refresh()
        System.Windows.Forms.Cursor.Current = Cursors.Default

    End Sub


End Class
End Namespace
