Option Strict Off
Option Explicit On 
Imports System.IO.Ports
Imports System.Collections
Imports System.Threading
Imports System.Windows.Forms
Imports OpenNETCF.Win32
Imports System.Runtime.InteropServices 'for backlight

Namespace UsDcCfv1_5
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    Dim g As UInteger

    ''' <summary>
    ''' Loads the current coefficients, port and flags into the dialog. Values are applied and
    ''' written to the ini only when the user presses OK.
    ''' </summary>
    Private Sub DoSysParamDlg()
        Dim dlg As SysParamDlg = New SysParamDlg()
        Dim lastCOMnum As Integer
        Dim newCOMnum As Short
        Dim lastdarkcorr As Short
        Dim mystr As String, tmpstr As String, portstr As String
        Dim lastinterp As Short
        lastdarkcorr = gDarkCorrectionOn 'a short
        lastinterp = gBinInterpolate
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

        'item 1
        dlg.tbCoefA.Text = gCoeffA 'a double
        dlg.tbCoefB.Text = gCoeffB
        dlg.tbCoefC.Text = gCoeffC
        dlg.tbCoefD.Text = gCoeffD
        dlg.tbCoefE.Text = gCoeffE
        dlg.tbCoefF.Text = gCoeffF

        'item 2 serial comm port
        Try
            tmpstr = "COM1: external port"  'COM1 is on the rear of the 701-B unit. COM2 is an internal NWA interface; we let our e-software ignore it
            dlg.cbxComPort.Items.Add(tmpstr)
            '----------------------------
            tmpstr = "COM2: integrated sensor"
            dlg.cbxComPort.Items.Add(tmpstr)
            '-----------------------
            tmpstr = "COM3: debug port"
            dlg.cbxComPort.Items.Add(tmpstr)
            'use this port for our final manufacturing test
            If (gMaxComPort > 0) And (gMaxComPort - 3) > 0 Then
                For lastCOMnum = 4 To gMaxComPort
                    tmpstr = "COM" & lastCOMnum & ":"

                    dlg.cbxComPort.Items.Add(tmpstr)
                Next
            End If

        Catch ex As Exception
            mystr = System.String.Format("DoSysParamDlg: error showing ports. Err={0}", ex.Message)
            DebugLogWriteLine(mystr, ETrace.eBreif)
        End Try

        tmpstr = Format(gnPort, "COM#:")
        ' The list order gives COM1 at index 0, so gnPort must be between 1 and the number of
        ' items added above; ports past COM3 are listed only when gMaxComPort is 4 or more.
        dlg.cbxComPort.SelectedIndex = gnPort - 1

        'item 3
        dlg.ckbxBeep.Checked = gBeepOn <> 0
        'item 4
        dlg.ckbxDarkCorrection.Checked = gDarkCorrectionOn <> 0
        'item 5
        dlg.ckbxBinInterp.Checked = gBinInterpolate <> 0
        System.Windows.Forms.Cursor.Current = Cursors.Default
        If dlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
            'item 1
            Try
                ' Val reads only the leading numeric part, e.g. "1.5x" gives 1.5, and text with no
                ' leading number gives 0.
                gCoeffA = Val(dlg.tbCoefA.Text)
            Catch ex As Exception
                gCoeffA = 0
                DebugLogWriteLine("User set Coef A to nonnumber, using 0", ETrace.eBreif)
            End Try

            Try
                gCoeffB = Val(dlg.tbCoefB.Text)
            Catch ex As Exception
                gCoeffB = 0
                DebugLogWriteLine("User set Coef B to nonnumber, using 0", ETrace.eBreif)
            End Try

            Try
                gCoeffC = Val(dlg.tbCoefC.Text)
            Catch ex As Exception
                gCoeffC = 0
                DebugLogWriteLine("User set Coef C to nonnumber, using 0", ETrace.eBreif)
            End Try

            Try
                gCoeffD = Val(dlg.tbCoefD.Text)
            Catch ex As Exception
                gCoeffD = 0
                DebugLogWriteLine("User set Coef D to nonnumber, using 0", ETrace.eBreif)
            End Try

            Try
                gCoeffE = Val(dlg.tbCoefE.Text)
            Catch ex As Exception
                gCoeffE = 0
                DebugLogWriteLine("User set Coef E to nonnumber, using 0", ETrace.eBreif)
            End Try

            Try
                gCoeffF = Val(dlg.tbCoefF.Text)
            Catch ex As Exception
                gCoeffF = 0
                DebugLogWriteLine("User set Coef F to nonnumber, using 0", ETrace.eBreif)
            End Try

            'item 2
            tmpstr = dlg.cbxComPort.SelectedItem
            ' Takes the single character after "COM", e.g. "COM3: debug port" gives "3".
            portstr = tmpstr.Substring(3, 1)
            Try
                ' Option Strict Off converts the string to Short implicitly; a non-digit throws
                ' and lands in the Catch below.
                newCOMnum = portstr
                If gnPort <> newCOMnum Then
                    gnPort = newCOMnum
                    ' A new port marks the detector as not initialized.
                    gDetectorInited = False
                    sbMain.Text = "COM" & gnPort & ": is now selected"
                End If
            Catch ex As Exception
                mystr = System.String.Format("DoSysParamDlg: error setting com port {0}. Err={1}", gnPort, ex.Message)
                DebugLogWriteLine(mystr, ETrace.eBreif)
                MsgBox("Error setting COM" & portstr & ". Please power cycle UniSpec.", MsgBoxStyle.Critical, "UniSpec")
            End Try

            'item 3
            gBeepOn = dlg.ckbxBeep.Checked
            If gBeepOn <> 0 Then gSoundPlayer.Play()

            'item 4; 8-16-07. on/off; desktop code used in current scan routine
            'to force a subtraction from current scan. On UniSpec, disables another darkscan.
            gDarkCorrectionOn = dlg.ckbxDarkCorrection.Checked
            'item 5
            gBinInterpolate = dlg.ckbxBinInterp.Checked

            ' Only a change to dark correction or interpolation invalidates the indices. Tabs 2
            ' and 3 show indices, so they are rebuilt now; otherwise tcMain_SelectedIndexChanged
            ' rebuilds them when an index tab is next opened.
            If (gDarkCorrectionOn <> lastdarkcorr) Or (gBinInterpolate <> lastinterp) Then
                'No need to do anything unless we are showing an index.
                If tcMain.SelectedIndex > 1 Then
                    System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                    BuildKineticsTable()
                    pbKineticsChart.Refresh()
                Else
                    gRefreshIndices = True
                End If
            End If
            'call compute coeffs
            UseZeissCoeffs()
            WriteIni()

            pbScanChart.Refresh() ' 5-10-07. scale coeffs affect unit ID
        End If
        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Sub
    Private Sub Timer1_Tick(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles Timer1.Tick

        ' gAutoScanDelay is in seconds; 0 means free-running, so every tick scans. f is the start
        ' time of the current interval, and 0 means it has not yet been synced to the clock.
        If gAutoScanDelay <> 0 Then
            If f = 0 Then 'first time
                ' we have to sync up with the clock to get the
                ' actual seconds to more than 55 ms precision
                Dim timeNowSec As Double = Int(DateAndTime.Timer)
                ' Spins on the UI thread until the whole-second part of DateAndTime.Timer changes,
                ' which can block for up to a second, so f starts on a second boundary.
                Do
                    ' wait about 55 ms
                Loop Until timeNowSec <> Int(DateAndTime.Timer)
                f = DateAndTime.Timer
            Else

                Dim spanTime As Single = DateAndTime.Timer
                Dim i As Single = spanTime - f
                ' DateAndTime.Timer counts seconds since midnight, so a negative span means
                ' midnight passed; adding 86400 restores it, e.g. 5.0 - 86398.0 + 86400 = 7.0 s.
                If i < 0 Then
                    i += 86400.0!

                End If
                ' Until the span is within 1.5 s of the delay, the timer just polls once a second.
                If (i < gAutoScanDelay - 1.5) Then
                    'do nothing but these settings
                    Timer1.Interval = 1000
                Else
                    If (i < gAutoScanDelay) Then
                        ' The remaining time is at most 1.5 s here, e.g. delay 10, span 9.2: (10 -
                        ' 9.2) * 1000 - 300 = 500 ms. When 300 ms or less remains, the next tick
                        ' comes after 1 ms.
                        If (gAutoScanDelay - i) < 65.535 And gAutoScanDelay - i - 0.3 > 0 Then
                            Timer1.Interval = (gAutoScanDelay - i) * 1000 - 300 'take away 300ms to account for meas time; ok for up to 2 s
                        Else
                            Timer1.Interval = 1
                        End If
                    Else
                        Timer1.Interval = 1
                    End If
                    'code needs to do the scan, so set new start time
                    f = 0
                End If
                Exit Sub
            End If
        End If

        'a free-running scan, or the first scan after syncing
        DoScanProfile(False)
    End Sub
    Private Sub miFileSaveOne_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miFileSaveOne.Click
        Dim scanList As ArrayList = gScanData.GetScansAL
        Dim gotScan As Boolean = False
        Dim scandata As ScansData.ScanObject 'stores entire scans array; 2-21-04
        Dim idStr As String
        Dim currCell As DataGridCell

        '2-14-06. kiss if we try to save an empty buffer
        currCell = dgScanBuffers.CurrentCell
        ' Column 3 holds the buffer ID; it is empty for an unused buffer.
        idStr = dgScanBuffers.Item(currCell.RowNumber, 3).ToString 'row, col of interest

        If idStr = "" Then 'if we are empty
            MsgBox("May not save empty buffer.", MsgBoxStyle.OkOnly, "UniSpec")
            Exit Sub
        End If
        scandata = scanList(currCell.RowNumber)
        'added next 6-27-07
        gnSPCNum = 0 'clear the data buffers since no file was selected
        gotScan = SaveBufToFile(currCell.RowNumber, scandata, False)

        If gotScan Then
            ' The file name in column 4 also stops EraseBuffers from asking to save this buffer
            ' again.
            scandata.mypFileName = gstrFileName
            scanList(currCell.RowNumber) = scandata
            dgScanBuffers.Item(currCell.RowNumber, 4) = IO.Path.GetFileName(gstrFileName)
            gRefreshIndices = True
        End If
    End Sub
    Private Sub miFileRead_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miFileRead.Click
        Dim scanList As ArrayList
        Dim iRow As Integer 'U.I. row
        Dim gotScan As Boolean = False
        Dim reader As ScansData.ScanObject 'stores entire scans array; 2-21-04

        scanList = gScanData.GetScansAL
        ' GetEmptyBuffer returns -1 when neither the current row nor any row after it is free.
        iRow = Me.GetEmptyBuffer(dgScanBuffers.CurrentCell.RowNumber)

        If iRow <> -1 Then 'we have room somewhere to read
            'assume there is no file selected
            gnSPCNum = 0

            If ShowCMDDialog() Then

                ' Cleared first so the check below reflects only this read.
                gnValidSpectra = 0
                ReadFile(gnSPCNum)
                If gnValidSpectra <> 0 Then
                    reader = scanList(iRow)
                    reader.UpdateFromSpectraArray(iRow, gnSPCNum) '6-27-07
                    ' A file read into row 0 becomes the dark reference.
                    If iRow = 0 Then
                        reader.CopyToDarkArrays()
                    End If
                    scanList(iRow) = reader
                    'then show new data--this works even if same selected index is same as old
                    ApplyGraphOptions(iRow)
                    'keep track of this number--will be population + clicks + these reads
                    If iRow > gCurrentScanBufferID Then
                        gCurrentScanBufferID = iRow
                    End If
                End If
            End If
        Else
            MsgBox("Current row assigned data and no room at end of table. Please erase buffer before reading.", _
                MsgBoxStyle.Exclamation, "UniSpec")
        End If
    End Sub

    Private Sub miViewScanGraphs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miViewScanGraphs.Click
        gMainForm.tcMain.SelectedIndex = 1 'scan graph
        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Sub

    Private Sub miViewScanBuffers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miViewScanBuffers.Click
        gMainForm.tcMain.SelectedIndex = 0 'scan table
        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Sub

    Private Sub miHelpAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miHelpAbout.Click
        Dim frmAboutBox As Aboutform = New Aboutform()
        frmAboutBox.ShowDialog()
        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Sub

    Private Sub miHelpContents_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miHelpContents.Click
        Dim ProcInfo As ProcessInfo
        Dim CmdLine As Byte() = New Byte(128) {}
        ProcInfo = New ProcessInfo

        ' Opens the help page in peghelp.exe from the application folder.
        Bitsy.CreateProcess("peghelp.exe", gstrAppPath & "\UsDcHelp.htm", IntPtr.Zero, IntPtr.Zero, 0, 0, IntPtr.Zero, IntPtr.Zero, CmdLine, ProcInfo)

        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Sub

    Private Sub miFileExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miFileExit.Click 'handles the case where the X box is clicked (instead of the Exit box)
        ' Stopped first so no auto-scan tick fires while the form closes.
        Timer1.Enabled = False
        gMainForm.Close() 'don't exit yet -- all main menu items do this, so disable here
    End Sub
    ''' <summary>
    ''' Keys 1 to 8 run the same actions from any control. Tabs: 0 scan table, 1 scan graph, 2 index
    ''' table, 3 index graph.
    ''' </summary>
    Private Sub NumPadShortcuts(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim nKeyAsciiValue As Integer 'Int32
        nKeyAsciiValue = Asc(e.KeyChar)
        Select Case nKeyAsciiValue
            Case 49 'ASCII for "1"
                DoScanProfileDlg()
            Case 50 'ASCII for "2"
                'enforce views that don't plot data so that focus can return to s.b. view
                If tcMain.SelectedIndex = 2 Or tcMain.SelectedIndex = 3 Then tcMain.SelectedIndex = 0
                DoScanProfile(True)
            Case 51 'ASCII for "3"
                If tcMain.SelectedIndex = 2 Or tcMain.SelectedIndex = 3 Then tcMain.SelectedIndex = 0
                DarkScan()
            Case 52
                tcMain.SelectedIndex = 0 'scan table
            Case 53
                tcMain.SelectedIndex = 1 'scan graph
            Case 54
                tcMain.SelectedIndex = 2 'index table
            Case 55
                tcMain.SelectedIndex = 3 'goto Index graph
            Case 56 'ASCII for "8"
                btnToggleGraph_Click(sender, e)
        End Select
        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Sub
    ''' <summary>
    ''' Catches keys the form receives itself. Child controls forward theirs through the KeyPress
    ''' handlers below.
    ''' </summary>
    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Call NumPadShortcuts(Me, e)
    End Sub

    'Fires for some key strokes but not nec. for tabs etc.
    Private Sub tcMain_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles tcMain.KeyPress
        NumPadShortcuts(sender, e)
    End Sub

    Private Sub btnToggleRCF_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnToggleRCF.KeyPress
        Dim keyvalue As Integer
        keyvalue = Asc(e.KeyChar)
        ' Keys.Enter is 13, the same as the carriage-return character a KeyPress delivers.
        If keyvalue = System.Windows.Forms.Keys.Enter Then
            btnToggleRCF_Click(sender, e) 'call enter key the same as a button click; very ODD that the grid cannot handle this (at least not in the KeyPress() event)
        Else
            NumPadShortcuts(sender, e)
        End If
    End Sub

    Private Sub btnToggleGraph_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnToggleGraph.KeyPress
        Dim keyvalue As Integer
        keyvalue = Asc(e.KeyChar)
        If keyvalue = System.Windows.Forms.Keys.Enter Then
            btnToggleGraph_Click(sender, e) 'call enter key the same as a button click; very ODD that the grid cannot handle this (at least not in the KeyPress() event)
        Else
            NumPadShortcuts(sender, e)
        End If
    End Sub

    Private Sub btnEraseBuffers_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnEraseBuffers.KeyPress
        Dim keyvalue As Integer
        keyvalue = Asc(e.KeyChar)
        If keyvalue = System.Windows.Forms.Keys.Enter Then
            btnEraseBuffers_Click(sender, e)
        Else
            NumPadShortcuts(sender, e)
        End If
    End Sub

    Private Sub dgScanBuffers_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles dgScanBuffers.KeyPress
        NumPadShortcuts(sender, e)
    End Sub

    Private Sub rbAbsorbance_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles rbCh1.KeyPress, rbCh2.KeyPress, rbReflectance.KeyPress, rbAbsorbance.KeyPress
        NumPadShortcuts(sender, e)
    End Sub

    Private Sub btnEraseBuffers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEraseBuffers.Click
        DoEraseBuffersDlg()
        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Sub
    Private Sub DoEraseBuffersDlg()
        Dim dlg As EraseBufsDlg = New EraseBufsDlg
        Dim bOKToProceed As Boolean = False

        ' Auto-scanning is turned off before any buffer is erased and is not turned back on here.
        If gAutoScanningOn Then AutoScanOff()

        dlg.pEraseMode = gEraseBuffersMode 'set combobox selection
        If dlg.ShowDialog = Windows.Forms.DialogResult.OK Then
            gEraseBuffersMode = dlg.pEraseMode
            If gEraseBuffersMode = EEraseBuffersMode.eAll Then 'added, 2-14-06
                System.Windows.Forms.Cursor.Current = Cursors.Default
                Select Case MsgBox("Are you sure?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "UniSpec")
                    Case MsgBoxResult.Yes
                        bOKToProceed = True
                End Select
            Else
                bOKToProceed = True
            End If

            If bOKToProceed Then
                ' Set before erasing, so the indices are rebuilt even if the erase stops partway.
                gRefreshIndices = True 'as index may now be out of Range
                If EraseBuffers(gEraseBuffersMode) Then
                    gSoundPlayer.Play()
                    MsgBox("Selected buffer(s) erased.", MsgBoxStyle.Information, "UniSpec")
                    'base this on buffer erased, resp.
                    If gEraseBuffersMode <> EEraseBuffersMode.eOne Then 'this is a little belt and suspenders
                        ' After a bulk erase, the selection moves to row 1, the first row after
                        ' the dark buffer.
                        Me.dgScanBuffers.CurrentRowIndex = 1
                        gCurrentScanBufferID = 0
                    ElseIf Me.dgScanBuffers.CurrentRowIndex = gCurrentScanBufferID AndAlso gCurrentScanBufferID > 0 Then 'single erase
                        'this is the only case where we need to worry about multiple import files
                        'for index plotting
                        gCurrentScanBufferID -= 1
                        dgScanBuffers.CurrentRowIndex -= 1
                    End If
                Else
                    gSoundPlayer.Play()
                    MsgBox("Not all buffers erased. Please check buffer table.", MsgBoxStyle.Critical, "UniSpec")

                End If

            End If
        End If

    End Sub
    ''' <summary>
    ''' Returns False when the user cancels a save prompt or a save fails. Rows erased before that
    ''' point stay erased.
    ''' </summary>
    Private Function EraseBuffers(ByVal aMode As EEraseBuffersMode) As Boolean
        Dim scanList As ArrayList 'stores entire scans array;
        Dim ierow As Integer
        Dim results As Boolean = True 'hope for the best but expect the worst
        Dim scandata As ScansData.ScanObject 'stores entire scans array;
        Dim response As MsgBoxResult
        Dim prompt As String
        scanList = gScanData.GetScansAL

        If aMode = EEraseBuffersMode.eOne Then 'single buffer erase only
            ' An empty ID in column 3 means the buffer holds no data. Erasing one leaves it
            ' untouched and still returns True.
            If dgScanBuffers.Item(dgScanBuffers.CurrentRowIndex, 3).ToString() <> "" Then 'buffer must have data in it
                scandata = scanList(dgScanBuffers.CurrentRowIndex)
                scandata.Reset(dgScanBuffers.CurrentRowIndex)
                scanList(dgScanBuffers.CurrentRowIndex) = scandata
                ' Row 0 is the dark buffer. Erasing it turns dark correction off and restores its
                ' "Dark" label.
                If Me.dgScanBuffers.CurrentRowIndex = 0 Then
                    gDarkCorrectionOn = 0
                    Me.dgScanBuffers.Item(dgScanBuffers.CurrentRowIndex, 1) = "Dark"
                End If
                ' "RCF" in column 1 marks the current reference buffer. Erasing it clears
                ' gCurrentRcfID to -1.
                If dgScanBuffers.Item(dgScanBuffers.CurrentRowIndex, 1).ToString() = "RCF" Then 'if buffer also has rcf
                    gCurrentRcfID = -1
                    dgScanBuffers.Item(dgScanBuffers.CurrentRowIndex, 1) = "Data"
                End If

            End If
        Else 'a general erase
            For ierow = 0 To scanList.Count - 1

                scandata = scanList(ierow) 'type cast; get current buffer parms 
                If dgScanBuffers.Item(ierow, 3).ToString() <> "" Then 'buffer to be erased must have a name
                    ' Mode eAll never prompts. Other bulk modes prompt only for buffers with no
                    ' file name in column 4.
                    If Not (dgScanBuffers.Item(ierow, 4).ToString() = "") Or (aMode = EEraseBuffersMode.eAll) Then
                        'file name has been assigned, previous response is fine
                    Else
                        prompt = "Do you wish to save buffer ID=" & ierow & "  " & dgScanBuffers.Item(ierow, 3).ToString()
                        prompt &= " to a file before erasing data?"
                        response = MsgBox(prompt, MsgBoxStyle.YesNoCancel, "UniSpec")
                        If response = MsgBoxResult.Yes Then
                            'this file has never been saved so we must save it 
                            'assume if user clicks "Save.." that a an .msm filename is selected
                            If Not SaveBufToFile(ierow, scandata, False) Then
                                results = False
                                Exit For 'file has not been saved successfully
                            End If
                        ElseIf response = MsgBoxResult.Cancel Then
                            results = False
                            Exit For
                        End If
                    End If

                    scandata.Reset(ierow)
                    scanList(ierow) = scandata
                    If ierow = 0 Then
                        gDarkCorrectionOn = 0
                        Me.dgScanBuffers.Item(ierow, 1) = "Dark"
                    End If
                    If dgScanBuffers.Item(ierow, 1).ToString() = "RCF" Then 'if buffer also has rcf
                        gCurrentRcfID = -1
                        dgScanBuffers.Item(ierow, 1) = "Data"
                    End If
                End If
            Next
        End If
        Return results
    End Function


    Private Sub miBacklight_Click(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles miBacklight.Click

        Dim eventhHandle As IntPtr
        Dim errCode As Integer

        Dim objReg As New Registry
        Dim objKey As RegistryKey
        Dim key As RegistryKey = Registry.CurrentUser

        objKey = key.OpenSubKey("ControlPanel\Backlight", True)
        Try
            If miBacklight.Checked Then
                'set backlight off--don't save current timeout value as it is already set
                miBacklight.Checked = False
                Bitsy.SIOBackLightOFF()
                objKey.SetValue("UseExt", Convert.ToUInt32(0)) '8-16-07, disable on battery
                ' g carries the timeout saved at switch-off forward to the next switch-on. It is a
                ' form field, so it keeps its value only while the form is alive.
                g = DirectCast(objKey.GetValue("ACTimeout", 60), UInteger)
                objKey.SetValue("OldACTimeout", g)
                ' ACTimeout is saved as OldACTimeout before it is deleted, so switch-on can
                ' restore it.
                objKey.DeleteValue("ACTimeout") 'Why both? Because WinCE won't let you write a reg timeout equal to 0!

            Else
                miBacklight.Checked = True
                Bitsy.SIOBackLightON()
                objKey.SetValue("ACTimeout", g) 'add new key
                objKey.DeleteValue("OldACTimeout")
                objKey.SetValue("UseExt", Convert.ToUInt32(1)) '8-16-07, enable on battery
            End If
            'now tell windows to change; watch mainform's message pump for this event
            eventhHandle = Bitsy.CreateEvent(IntPtr.Zero, 0, -1, "BackLightChangeEvent")
            errCode = Marshal.GetLastWin32Error()
            If Not IsNothing(eventhHandle) Then
                Core.SetEvent(eventhHandle)
                Core.ResetEvent(eventhHandle)
                Bitsy.CloseHandle(eventhHandle)
            End If

        Catch ex As Exception
            DebugLogWriteLine("Backlight: error=" & ex.Message, ETrace.eBreif)
        Finally
            Try
                ' Runs even after an error so the registry key is always closed.
                objKey.Close()
            Catch ex As Exception
                DebugLogWriteLine("Backlight: exception closing reg key", ETrace.eBreif)
            End Try
            System.Windows.Forms.Cursor.Current = Cursors.Default
        End Try
    End Sub
    Private Sub miExecuteDark_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miExecuteDark.Click
        'enforce views that don't plot data so that focus can return to s.b. view
        If tcMain.SelectedIndex = 2 Or tcMain.SelectedIndex = 3 Then tcMain.SelectedIndex = 0
        DarkScan()

        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Sub
    Private Sub miViewIndexBuffers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miViewIndexBuffers.Click
        tcMain.SelectedIndex = 2 'index table
        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Sub
    Private Sub miViewIndexGraphs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miViewIndexGraphs.Click
        tcMain.SelectedIndex = 3 'index graph
        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Priority is absorbance, then reflectance, then channel 1; channel 2 is the fallback.
    ''' </summary>
    Private Sub tpScanGraphs_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles tpScanGraphs.GotFocus
        '7-30-08, force chosen absorbance/reflectance button for focus
        'rather than first one in z-order
        If gViewAbsorbanceOn <> 0 Then 'it should always be 0 or 1 if valid
            rbAbsorbance.Focus()
        ElseIf gViewReflectanceOn <> 0 Then
            rbReflectance.Focus()
        ElseIf gViewCh1 Then
            rbCh1.Focus()
        Else
            rbCh2.Focus()
        End If
    End Sub

    Private Sub tcMain_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tcMain.SelectedIndexChanged
        Select Case tcMain.SelectedIndex
            Case 0 'scan table
                btnToggleGraph.Focus()

            Case 1 'scan graph
                tpScanGraphs_GotFocus(sender, e)

            Case 2 'index table
                ' Indices are rebuilt lazily, only when an index tab opens after something
                ' changed.
                If gRefreshIndices Then BuildKineticsTable()

                btnSaveIndices.Focus()

            Case 3 'index graph
                If gRefreshIndices Then BuildKineticsTable()
        End Select
    End Sub
    Private Sub pbScanChart_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pbScanChart.MouseDown
        Dim xClick As Int32
        Dim yClick As Int32
        xClick = e.X
        yClick = e.Y
        ' -1 turns the cursor on for a tap; miViewEraseCursor sets 0 to hide it.
        gMarkerActive = -1
        Try
            GraphUtils.MoveMarkerMouse(gnMainViewSpectraNumber, xClick)
        Catch ex As Exception
            Dim mystr As String
            mystr = ex.Message & " while computing Scan graph cursor."
            MsgBox(mystr, MsgBoxStyle.Information, "UniSpec")
            DebugLogWriteLine(mystr, ETrace.eBreif)
        End Try
        pbScanChart.Refresh()
        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Sub
    Private Sub pbKineticsChart_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pbKineticsChart.MouseDown
        Dim iTableType As Int32
        Dim xClick As Int32
        Dim yClick As Int32
        xClick = e.X
        yClick = e.Y
        'reset action variables on mouse actions
        If ckbxRatio.Checked Then
            iTableType = 11
        ElseIf ckbxNormDif.Checked Then
            iTableType = 12
        ElseIf ckbxExperimental.Checked Then
            iTableType = 13

        ElseIf ckbxDerivative.Checked Then
            iTableType = 14
        ElseIf ckbxIntegral.Checked Then
            iTableType = 15
        ElseIf ckbxAverage.Checked Then
            iTableType = 16

        ElseIf (ckbxMax.Checked) Then
            iTableType = 18
        Else
            iTableType = 19
        End If

        gMarkerActive = -1
        Try
            GraphUtils.MoveMarkerMouse(iTableType, xClick)
        Catch ex As Exception
            Dim mystr As String
            mystr = ex.Message & " while computing Index graph cursor."
            MsgBox(mystr, MsgBoxStyle.Information, "UniSpec")
            DebugLogWriteLine(mystr, ETrace.eBreif)
        End Try
        ' The chart redraws even when the cursor move failed.
        pbKineticsChart.Refresh()
        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Sub


    Private Sub miViewEraseCursor_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miViewEraseCursor.Click
        gMarkerActive = 0
        pbScanChart.Refresh()
        pbKineticsChart.Refresh()
        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Sub

End Class
End Namespace
