' A modal preferences dialog for scan options. Its OK path builds the name of the first file in a
' numbered scan sequence and asks before that sequence is overwritten. The constructor sets the
' Cancel button's result and moves the mouse pointer next to OK. OnLoad enables the auto-scan
' interval from a shared flag. Almost every control's KeyPress handler sends Enter to the OK logic
' and Escape to Cancel, and many send Tab to a fixed control, so keyboard order comes from these
' handlers. The dialog closes only when DialogResult is set, and OK is set only after the
' overwrite check passes.
Option Strict Off
Option Explicit On 
Imports UsDcCfv1_6
Imports System.IO

Namespace UsDcCfv1_6
Public Class PrefsDlg

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        btnPrefsCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        ' The point is computed from the form's position plus the OK button's offsets, about 10
        ' pixels right of the button's left edge and 10 below its bottom, so the pointer starts
        ' near OK.
        Dim x As Integer = Me.Left + btnPrefsOK.Left + 10
        Dim y As Integer = Me.Top + btnPrefsOK.Bottom + 10
        Bitsy.SetCursorPos(x, y)

    End Sub

    Private Sub btnPrefsOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrefsOK.Click
        ' NumericUpDown.Value is a Decimal, and with Option Strict Off it is converted implicitly
        ' to Integer here.
        Dim Ifi As Integer = udFileIndex.Value
        Dim sFI As String = FILEUTIL.CleanInt(Ifi)
        ' The length of the index text decides how many zeros pad the number to five digits, so
        ' the padding expects at most five characters.
        Dim nLen As Short = Len(sFI)
        ' The path box holds a full file path chosen in the save dialog, so only its folder is
        ' kept and the file name is rebuilt from the prefix and index.
        Dim qPath As String = IO.Path.GetDirectoryName(udDefaultDataDirectory.Text)
        ' For a root folder GetDirectoryName returns a trailing backslash, as in "C:\". Removing
        ' it keeps the "\" added below from producing a double separator.
        If Microsoft.VisualBasic.Right(qPath, 1) = "\" Then
            qPath = Microsoft.VisualBasic.Left(qPath, Len(qPath) - 1)
        End If
        ' Example: if the prefix is "run" and CleanInt returns "42", nLen is 2, three zeros are
        ' added, and the name becomes "run00042.spu".
        Dim sTemp As String = Me.tbxFilePrefix.Text & New String("0", 5 - nLen) & sFI & ".spu"
        Dim sFPath As String = qPath & "\" & sTemp
        Dim msg As String
        Dim Style As Integer
        Dim Response As Integer
        ' The prompt appears only when scans will be stored and the first file of the sequence
        ' already exists. Otherwise OK closes the dialog at once.
        If IO.File.Exists(sFPath) = True And Me.cbxStoreScan.Checked = True Then
            msg = "A file with the same sequence name exists." & Chr(13)
            msg = msg & "Do you want to overwrite it and the rest of the sequence?"
            Style = MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation
            Response = MsgBox(msg, Style, "UniSpec")
            ' Answering No leaves DialogResult unset, so the dialog stays open and the user can
            ' change the prefix or index.
            If Response = vbNo Then
            Else
                ' Setting DialogResult on a modal form closes it and returns OK to the caller.
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
            End If
        Else
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
        End If
    End Sub

    ''' <summary>
    ''' Focusing a radio button before the form is visible may not raise its GotFocus handler, so
    ''' the AutoScan interval is enabled or disabled here to match the saved scan-button mode.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        ' The global flag gScanButtonTogglesAuto holds the saved scan-button mode. The matching
        ' radio button gets focus, and the interval box is enabled only in auto mode.
        If gScanButtonTogglesAuto = True Then
            rbAutoScan.Focus()
            Me.udAutoScanInterval.Enabled = True
        Else
            rbOneScan.Focus()
            Me.udAutoScanInterval.Enabled = False
        End If
    End Sub

    Private Sub btnDefaultDataDirectory_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDefaultDataDirectory.Click
        ' A save dialog is used rather than a folder picker because the stored value is a full
        ' .spu file path. Its folder and file name seed the dialog.
        Dim sfd As New SaveFileDialog
        sfd.InitialDirectory = Path.GetDirectoryName(Me.udDefaultDataDirectory.Text)
        sfd.Filter = "UniSpec Files (*.spu) | *.spu"
        sfd.FileName = Path.GetFileName(Me.udDefaultDataDirectory.Text)
        sfd.FilterIndex = 0
        If sfd.ShowDialog() = Windows.Forms.DialogResult.OK Then
            udDefaultDataDirectory.Text = sfd.FileName
            ' A chosen name without an extension gets ".spu", so the path box always holds a file
            ' path with an extension.
            If Not Path.HasExtension(Me.udDefaultDataDirectory.Text) Then Me.udDefaultDataDirectory.Text = Me.udDefaultDataDirectory.Text & ".spu"
        End If
        ' Focus returns to the browse button after the dialog closes, whether or not a file was
        ' chosen.
        Me.btnDefaultDataDirectory.Focus()
    End Sub

    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        ' Each key handler compares the character code with Keys members. Keys.Enter (13),
        ' Keys.Escape (27) and Keys.Tab (9) equal the codes of carriage return, escape and tab.
        Dim nChar As Integer = Asc(e.KeyChar)
        Select Case nChar
            Case System.Windows.Forms.Keys.Enter
                ' Enter runs the same validation as clicking OK, so the overwrite prompt also
                ' guards keyboard confirmation.
                Call Me.btnPrefsOK_Click(Me, e)
            Case System.Windows.Forms.Keys.Escape
                Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        End Select
    End Sub

    Private Sub btnPrefsOK_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnPrefsOK.KeyPress
        Dim nChar As Integer = Asc(e.KeyChar)
        Select Case nChar
            Case System.Windows.Forms.Keys.Enter
                Call Me.btnPrefsOK_Click(sender, e)
            Case System.Windows.Forms.Keys.Escape
                Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        End Select
    End Sub

    Private Sub btnPrefsCancel_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnPrefsCancel.KeyPress
        Dim nChar As Integer = Asc(e.KeyChar)
        Select Case nChar
            Case System.Windows.Forms.Keys.Enter
                ' Enter on a focused Cancel button cancels instead of confirming, so it matches
                ' Escape.
                Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Case System.Windows.Forms.Keys.Escape
                Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        End Select
    End Sub

    Private Sub btnDefaultDataDirectory_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnDefaultDataDirectory.KeyPress
        Dim nChar As Integer = Asc(e.KeyChar)
        Select Case nChar
            Case System.Windows.Forms.Keys.Enter
                Call Me.btnDefaultDataDirectory_Click(sender, e)
            Case System.Windows.Forms.Keys.Escape
                Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        End Select
    End Sub


    ''' <summary>
    ''' Both scan-mode radio buttons share this handler. Tab skips from them straight to the
    ''' visualize option.
    ''' </summary>
    Private Sub rbAutoScan_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles rbAutoScan.KeyPress, rbOneScan.KeyPress
        Dim nChar As Integer = Asc(e.KeyChar)
        Select Case nChar
            Case System.Windows.Forms.Keys.Enter
                Call Me.btnPrefsOK_Click(sender, e)
            Case System.Windows.Forms.Keys.Escape
                Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Case System.Windows.Forms.Keys.Tab
                Me.cbxVisualizeScan.Focus()
        End Select
    End Sub
    Private Sub gbxAutoScan_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim nChar As Integer = Asc(e.KeyChar)
        Select Case nChar
            Case System.Windows.Forms.Keys.Enter
                Call Me.btnPrefsOK_Click(sender, e)
            Case System.Windows.Forms.Keys.Escape
                Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Case System.Windows.Forms.Keys.Tab
                ' Unlike the radio buttons, Tab from the auto-scan group moves to the
                ' auto-exposure option.
                Me.cbxAutoExposure.Focus()
        End Select
    End Sub

    Private Sub udAutoScanInterval_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles udAutoScanInterval.KeyPress
        Dim nChar As Integer = Asc(e.KeyChar)
        Select Case nChar
            Case System.Windows.Forms.Keys.Enter
                Call Me.btnPrefsOK_Click(sender, e)
            Case System.Windows.Forms.Keys.Escape
                Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Case System.Windows.Forms.Keys.Tab
                Me.cbxVisualizeScan.Focus()
        End Select
    End Sub

    ''' <summary>
    ''' Tab from the scan-components group and from several checkboxes below moves to the first
    ''' trigger-mode radio button, rbHiAuto.
    ''' </summary>
    Private Sub gbScanComponents_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles gbScanComponents.KeyPress
        Dim nChar As Integer = Asc(e.KeyChar)
        Select Case nChar
            Case System.Windows.Forms.Keys.Enter
                Call Me.btnPrefsOK_Click(sender, e)
            Case System.Windows.Forms.Keys.Escape
                Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Case System.Windows.Forms.Keys.Tab
                Me.rbHiAuto.Focus()
        End Select
    End Sub
    Private Sub cbxAutoExposure_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles cbxAutoExposure.KeyPress
        Dim nChar As Integer = Asc(e.KeyChar)
        Select Case nChar
            Case System.Windows.Forms.Keys.Enter
                Call Me.btnPrefsOK_Click(sender, e)
            Case System.Windows.Forms.Keys.Escape
                Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Case System.Windows.Forms.Keys.Tab
                Me.rbHiAuto.Focus()
        End Select
    End Sub

    Private Sub udITLevel_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles udITLevel.KeyPress
        Dim nChar As Integer = Asc(e.KeyChar)
        Select Case nChar
            Case System.Windows.Forms.Keys.Enter
                Call Me.btnPrefsOK_Click(sender, e)
            Case System.Windows.Forms.Keys.Escape
                Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Case System.Windows.Forms.Keys.Tab
                Me.cbxVisualizeScan.Focus()
        End Select
    End Sub

    Private Sub cbxVisualizeScan_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles cbxVisualizeScan.KeyPress
        Dim nChar As Integer = Asc(e.KeyChar)
        Select Case nChar
            Case System.Windows.Forms.Keys.Enter
                Call Me.btnPrefsOK_Click(sender, e)
            Case System.Windows.Forms.Keys.Escape
                Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Case System.Windows.Forms.Keys.Tab
                Me.rbHiAuto.Focus()
        End Select
    End Sub
    Private Sub ckbxNotOverlay_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles ckbxNotOverlay.KeyPress
        Dim nChar As Integer = Asc(e.KeyChar)
        Select Case nChar
            Case System.Windows.Forms.Keys.Enter
                Call Me.btnPrefsOK_Click(sender, e)
            Case System.Windows.Forms.Keys.Escape
                Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Case System.Windows.Forms.Keys.Tab
                Me.rbHiAuto.Focus()
        End Select
    End Sub

    Private Sub cbxStoreScan_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles cbxStoreScan.KeyPress
        Dim nChar As Integer = Asc(e.KeyChar)
        Select Case nChar
            Case System.Windows.Forms.Keys.Enter
                Call Me.btnPrefsOK_Click(sender, e)
            Case System.Windows.Forms.Keys.Escape
                Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Case System.Windows.Forms.Keys.Tab
                Me.rbHiAuto.Focus()
        End Select
    End Sub

    ''' <summary>
    ''' Tab moves from the prefix to the file index, because the two together make the sequence file
    ''' name checked on OK.
    ''' </summary>
    Private Sub tbxFilePrefix_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles tbxFilePrefix.KeyPress
        Dim nChar As Integer = Asc(e.KeyChar)
        Select Case nChar
            Case System.Windows.Forms.Keys.Enter
                Call Me.btnPrefsOK_Click(sender, e)
            Case System.Windows.Forms.Keys.Escape
                Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Case System.Windows.Forms.Keys.Tab
                Me.udFileIndex.Focus()
        End Select
    End Sub

    ''' <summary>
    ''' After the index, Tab moves on to the trigger-mode radio buttons.
    ''' </summary>
    Private Sub udFileIndex_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles udFileIndex.KeyPress
        Dim nChar As Integer = Asc(e.KeyChar)
        Select Case nChar
            Case System.Windows.Forms.Keys.Enter
                Call Me.btnPrefsOK_Click(sender, e)
            Case System.Windows.Forms.Keys.Escape
                Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Case System.Windows.Forms.Keys.Tab
                Me.rbHiAuto.Focus()
        End Select
    End Sub


    ''' <summary>
    ''' Tab moves from the output-trigger group and its radio buttons to udITime.
    ''' </summary>
    Private Sub gbxOutTrigger_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles gbxOutTrigger.KeyPress
        Dim nChar As Integer = Asc(e.KeyChar)
        Select Case nChar
            Case System.Windows.Forms.Keys.Enter
                Call Me.btnPrefsOK_Click(sender, e)
            Case System.Windows.Forms.Keys.Escape
                Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Case System.Windows.Forms.Keys.Tab
                Me.udITime.Focus()
        End Select
    End Sub

    ''' <summary>
    ''' All four trigger-mode radio buttons share this handler, so a change here affects each of
    ''' them.
    ''' </summary>
    Private Sub rbHiAuto_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles rbHiAuto.KeyPress, rbLoAuto.KeyPress, rbHiPulse.KeyPress, rbLoPulse.KeyPress
        Dim nChar As Integer = Asc(e.KeyChar)
        Select Case nChar
            Case System.Windows.Forms.Keys.Enter
                Call Me.btnPrefsOK_Click(sender, e)
            Case System.Windows.Forms.Keys.Escape
                Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Case System.Windows.Forms.Keys.Tab
                Me.udITime.Focus()
        End Select
    End Sub

    ''' <summary>
    ''' The integration time, udSPA and path boxes share this handler. It has no Tab case, so Tab
    ''' falls to the form's default handling.
    ''' </summary>
    Private Sub udITime_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles udITime.KeyPress, udSPA.KeyPress, udDefaultDataDirectory.KeyPress
        Dim nChar As Integer = Asc(e.KeyChar)
        Select Case nChar
            Case System.Windows.Forms.Keys.Enter
                Call Me.btnPrefsOK_Click(sender, e)
            Case System.Windows.Forms.Keys.Escape
                Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        End Select
    End Sub

    ''' <summary>
    ''' Enabling follows focus, not checked state. Whichever scan-mode option last got focus decides
    ''' whether the interval can be edited.
    ''' </summary>
    Private Sub rbAutoScanModeInterval_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.udAutoScanInterval.Enabled = True
    End Sub

    Private Sub rbAutoScanModeTrigger_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.udAutoScanInterval.Enabled = False
    End Sub

    ''' <summary>
    ''' The single-scan option disables the interval, since an interval applies only to automatic
    ''' scanning.
    ''' </summary>
    Private Sub rbOneScan_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbOneScan.GotFocus
        Me.udAutoScanInterval.Enabled = False
    End Sub

    ''' <summary>
    ''' Focusing the auto-scan option, by mouse or keyboard, enables the interval box again.
    ''' </summary>
    Private Sub rbAutoScan_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbAutoScan.GotFocus
        Me.udAutoScanInterval.Enabled = True
    End Sub


End Class
End Namespace
