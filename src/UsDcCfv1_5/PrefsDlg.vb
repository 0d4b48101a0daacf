' Dialog for scan and file-sequence preferences. The constructor wires Cancel and moves the cursor
' near the OK button. OnLoad focuses one of the two scan-mode radio buttons, and that focus sets
' whether the interval box is enabled. All paths to OK go through btnPrefsOK_Click: the button
' click, Enter in the form or in most controls, and Enter on the OK button itself. That method
' builds the first file name of the sequence and asks before overwriting an existing one. The key
' handlers also map Esc to Cancel and Tab to fixed focus jumps.
Namespace UsDcCfv1_5
Public Class PrefsDlg

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        '***********
        'Custom Code
        btnPrefsCancel.DialogResult = DialogResult.Cancel
        System.Windows.Forms.Cursor.Current = Cursors.Default
        ' The position is built from the form's Left/Top plus the OK button's offsets, so it lands
        ' 10 pixels right of the button's left edge and 10 below its bottom. For example, form
        ' Left 100 and button Left 50 give X 160.
        Dim CursorX As Integer = Me.Left + btnPrefsOK.Left + 10
        Dim CursorY As Integer = Me.Top + btnPrefsOK.Bottom + 10
        Bitsy.SetCursorPos(CursorX, CursorY)

    End Sub

    ''' <summary>
    ''' Sets DialogResult OK, which closes the dialog, unless the user refuses to overwrite an
    ''' existing sequence file. On No it returns with the dialog still open so the prefix or index
    ''' can be changed.
    ''' </summary>
    Private Sub btnPrefsOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrefsOK.Click
        'chedk if file name is unique within sequence -------
        Dim FileIndexString As String = FILEUTIL.CleanInt(udFileIndex.Value)
        Dim FileIndexStringLength As Int16 = Len(FileIndexString)
        ' udDefaultDataDirectory holds a full file path, so only its directory part is used here.
        Dim DirName As String = System.IO.Path.GetDirectoryName(udDefaultDataDirectory.Text)
        ' GetDirectoryName keeps the trailing backslash only for a root such as "C:\". Trimming it
        ' stops the join below from producing a doubled separator, so "C:\" becomes "C:" and the
        ' path becomes "C:\scan00007.spu".
        If Strings.Right(DirName, 1) = "\" Then
            DirName = Strings.Left(DirName, Len(DirName) - 1)
        End If
        Dim FileNameString As String = tbxFilePrefix.Text & New String("0"c, 5 - FileIndexStringLength) & FileIndexString & ".spu"
        Dim FileExists As String = DirName & "\" & FileNameString
        ' The check applies only when scans are being stored. Only the first file of the sequence
        ' is tested, but the prompt covers the rest of the sequence.
        If System.IO.File.Exists(FileExists) And cbxStoreScan.Checked Then
            Dim MessageString As String = "A file with the same sequence name exists." & vbCr & "Do you want to overwrite it and the rest of the sequence?"
            Dim MBResult As MsgBoxResult = MsgBox(MessageString, MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation, "UniSpec")
            If MBResult = MsgBoxResult.No Then
                Exit Sub

            End If
        End If
        Me.DialogResult = DialogResult.OK

    End Sub

    ''' <summary>
    ''' Which radio button gets focus depends on the global auto-toggle setting. Their GotFocus
    ''' handlers then enable or disable udAutoScanInterval to match.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)

        If Globals.gScanButtonTogglesAuto Then
            rbAutoScan.Focus()
        Else
            rbOneScan.Focus()
        End If
    End Sub


    ''' <summary>
    ''' Lets the user pick the full data path with a save dialog, seeded from the current path's
    ''' folder and file name. A chosen name without an extension gets ".spu" appended. Cancelling
    ''' leaves the text unchanged.
    ''' </summary>
    Private Sub btnDefaultDataDirectory_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDefaultDataDirectory.Click
        Dim d As New System.Windows.Forms.SaveFileDialog

        d.InitialDirectory = System.IO.Path.GetDirectoryName(udDefaultDataDirectory.Text)
        d.Filter = "UniSpec Files (*.spu) | *.spu"
        d.FileName = System.IO.Path.GetFileName(udDefaultDataDirectory.Text)

        d.FilterIndex = 0
        If d.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            udDefaultDataDirectory.Text = d.FileName
            If Not System.IO.Path.HasExtension(udDefaultDataDirectory.Text) Then
                udDefaultDataDirectory.Text &= ".spu"
            End If

        End If
        ' Focus returns to the browse button, so pressing Enter again reopens the dialog through
        ' its KeyPress handler.
        btnDefaultDataDirectory.Focus()

    End Sub

    ''' <summary>
    ''' Form-level fallback: Enter (13) runs the same validation as the OK button, and Esc (27)
    ''' cancels.
    ''' </summary>
    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim KeyAsc As Integer = Asc(e.KeyChar)
        Select Case KeyAsc
            Case 13
                btnPrefsOK_Click(Me, e)
            Case 27
                Me.DialogResult = DialogResult.Cancel
        End Select

    End Sub

    Private Sub btnPrefsOK_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnPrefsOK.KeyPress
        Dim KeyAsc As Integer = Asc(e.KeyChar)
        Select Case KeyAsc
            Case 13
                btnPrefsOK_Click(sender, e)
            Case 27
                Me.DialogResult = DialogResult.Cancel
        End Select

    End Sub

    ''' <summary>
    ''' On the Cancel button, both Enter and Esc cancel, so Enter here never runs the OK validation.
    ''' </summary>
    Private Sub btnPrefsCancel_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnPrefsCancel.KeyPress
        Dim KeyAsc As Integer = Asc(e.KeyChar)
        Select Case KeyAsc
            Case 13
                Me.DialogResult = DialogResult.Cancel
            Case 27
                Me.DialogResult = DialogResult.Cancel
        End Select

    End Sub

    ''' <summary>
    ''' Enter on the browse button opens the file dialog instead of confirming the form.
    ''' </summary>
    Private Sub btnDefaultDataDirectory_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnDefaultDataDirectory.KeyPress
        Dim KeyAsc As Integer = Asc(e.KeyChar)
        Select Case KeyAsc
            Case 13
                btnDefaultDataDirectory_Click(sender, e)
            Case 27
                Me.DialogResult = DialogResult.Cancel
        End Select

    End Sub

    ''' <summary>
    ''' Shared by both scan-mode radio buttons. Tab (9) jumps straight to cbxVisualizeScan instead
    ''' of following the default tab order.
    ''' </summary>
    Private Sub rbAutoScan_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles rbAutoScan.KeyPress, rbOneScan.KeyPress
        Dim KeyAsc As Integer = Asc(e.KeyChar)
        Select Case KeyAsc
            Case 13
                btnPrefsOK_Click(sender, e)
            Case 27
                Me.DialogResult = DialogResult.Cancel
            Case 9
                cbxVisualizeScan.Focus()
        End Select

    End Sub

    Private Sub gbxAutoScan_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim KeyAsc As Integer = Asc(e.KeyChar)
        Select Case KeyAsc
            Case 13
                btnPrefsOK_Click(sender, e)
            Case 27
                Me.DialogResult = DialogResult.Cancel
            Case 9
                cbxAutoExposure.Focus()
        End Select

    End Sub

    Private Sub udAutoScanInterval_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles udAutoScanInterval.KeyPress
        Dim KeyAsc As Integer = Asc(e.KeyChar)
        Select Case KeyAsc
            Case 13
                btnPrefsOK_Click(sender, e)
            Case 27
                Me.DialogResult = DialogResult.Cancel
            Case 9
                cbxVisualizeScan.Focus()
        End Select

    End Sub


    ''' <summary>
    ''' Tab from the scan-components group jumps to rbHiAuto, the first output-trigger option.
    ''' </summary>
    Private Sub gbScanComponents_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles gbScanComponents.KeyPress
        Dim KeyAsc As Integer = Asc(e.KeyChar)
        Select Case KeyAsc
            Case 13
                btnPrefsOK_Click(sender, e)
            Case 27
                Me.DialogResult = DialogResult.Cancel
            Case 9
                rbHiAuto.Focus()
        End Select

    End Sub

    Private Sub cbxAutoExposure_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles cbxAutoExposure.KeyPress
        Dim KeyAsc As Integer = Asc(e.KeyChar)
        Select Case KeyAsc
            Case 13
                btnPrefsOK_Click(sender, e)
            Case 27
                Me.DialogResult = DialogResult.Cancel
            Case 9
                rbHiAuto.Focus()
        End Select

    End Sub

    Private Sub udITLevel_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles udITLevel.KeyPress
        Dim KeyAsc As Integer = Asc(e.KeyChar)
        Select Case KeyAsc
            Case 13
                btnPrefsOK_Click(sender, e)
            Case 27
                Me.DialogResult = DialogResult.Cancel
            Case 9
                cbxVisualizeScan.Focus()
        End Select

    End Sub

    Private Sub cbxVisualizeScan_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles cbxVisualizeScan.KeyPress
        Dim KeyAsc As Integer = Asc(e.KeyChar)
        Select Case KeyAsc
            Case 13
                btnPrefsOK_Click(sender, e)
            Case 27
                Me.DialogResult = DialogResult.Cancel
            Case 9
                rbHiAuto.Focus()
        End Select

    End Sub

    Private Sub ckbxNotOverlay_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles ckbxNotOverlay.KeyPress
        Dim KeyAsc As Integer = Asc(e.KeyChar)
        Select Case KeyAsc
            Case 13
                btnPrefsOK_Click(sender, e)
            Case 27
                Me.DialogResult = DialogResult.Cancel
            Case 9
                rbHiAuto.Focus()
        End Select

    End Sub

    Private Sub cbxStoreScan_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles cbxStoreScan.KeyPress
        Dim KeyAsc As Integer = Asc(e.KeyChar)
        Select Case KeyAsc
            Case 13
                btnPrefsOK_Click(sender, e)
            Case 27
                Me.DialogResult = DialogResult.Cancel
            Case 9
                rbHiAuto.Focus()
        End Select

    End Sub

    ''' <summary>
    ''' Tab from the prefix moves to the index, so the two parts of the sequence file name are
    ''' edited in order.
    ''' </summary>
    Private Sub tbxFilePrefix_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles tbxFilePrefix.KeyPress
        Dim KeyAsc As Integer = Asc(e.KeyChar)
        Select Case KeyAsc
            Case 13
                btnPrefsOK_Click(sender, e)
            Case 27
                Me.DialogResult = DialogResult.Cancel
            Case 9
                udFileIndex.Focus()
        End Select

    End Sub


    ''' <summary>
    ''' Tab from the index jumps to rbHiAuto, the same target used by the check boxes above.
    ''' </summary>
    Private Sub udFileIndex_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles udFileIndex.KeyPress
        Dim KeyAsc As Integer = Asc(e.KeyChar)
        Select Case KeyAsc
            Case 13
                btnPrefsOK_Click(sender, e)
            Case 27
                Me.DialogResult = DialogResult.Cancel
            Case 9
                rbHiAuto.Focus()
        End Select

    End Sub

    Private Sub gbxOutTrigger_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles gbxOutTrigger.KeyPress
        Dim KeyAsc As Integer = Asc(e.KeyChar)
        Select Case KeyAsc
            Case 13
                btnPrefsOK_Click(sender, e)
            Case 27
                Me.DialogResult = DialogResult.Cancel
            Case 9
                udITime.Focus()
        End Select

    End Sub

    ''' <summary>
    ''' Shared by the four trigger radio buttons. Tab goes to udITime.
    ''' </summary>
    Private Sub rbHiAuto_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles rbHiAuto.KeyPress, rbLoAuto.KeyPress, rbHiPulse.KeyPress, rbLoPulse.KeyPress
        Dim KeyAsc As Integer = Asc(e.KeyChar)
        Select Case KeyAsc
            Case 13
                btnPrefsOK_Click(sender, e)
            Case 27
                Me.DialogResult = DialogResult.Cancel
            Case 9
                udITime.Focus()
        End Select

    End Sub

    ''' <summary>
    ''' Shared by the time, SPA and data-path fields. There is no Tab case, so Tab follows the
    ''' normal tab order.
    ''' </summary>
    Private Sub udITime_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles udITime.KeyPress, udSPA.KeyPress, udDefaultDataDirectory.KeyPress
        Dim KeyAsc As Integer = Asc(e.KeyChar)
        Select Case KeyAsc
            Case 13
                btnPrefsOK_Click(sender, e)
            Case 27
                Me.DialogResult = DialogResult.Cancel
        End Select

    End Sub

    Private Sub rbAutoScanModeInterval_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        udAutoScanInterval.Enabled = True
    End Sub

    Private Sub rbAutoScanModeTrigger_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        udAutoScanInterval.Enabled = False

    End Sub

    ''' <summary>
    ''' The interval follows focus, not the Checked state. Moving onto the single-scan button greys
    ''' out the interval box.
    ''' </summary>
    Private Sub rbOneScan_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbOneScan.GotFocus
        udAutoScanInterval.Enabled = False
    End Sub

    ''' <summary>
    ''' Focusing the auto-scan button makes the interval editable again, including the focus set in
    ''' OnLoad.
    ''' </summary>
    Private Sub rbAutoScan_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbAutoScan.GotFocus
        udAutoScanInterval.Enabled = True
    End Sub


End Class
End Namespace
