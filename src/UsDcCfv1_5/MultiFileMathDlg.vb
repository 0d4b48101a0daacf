' Collects a list of scan buffers for a multi-file math operation, each chosen by numeric ID from
' the main form's buffer grid, and lets the user add or remove entries before confirming. Adding
' looks up the buffer's name and unit in the grid and rejects empty buffers. Selection changes
' keep the Remove button in step with the list. Escape cancels from anywhere. Enter goes to the
' focused button, or from the list and checkbox to the OK routine.
Option Strict Off
Namespace UsDcCfv1_5
Public Class MultiFileMathDlg
    Inherits System.Windows.Forms.Form

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call
        btnMFileCancel.DialogResult = DialogResult.Cancel

        'center our form and set mouse over to OK button
        Dim gfrmSize As System.Drawing.Size
        Dim myFormSize As System.Drawing.Size
        gfrmSize = gMainForm.Size
        myFormSize = Me.Size
        ' Manual start position makes the Location below take effect. With the main form at (100,
        ' 50) sized 800x600 and this dialog 400x300, the location is (100+400-200, 50+300-150) =
        ' (300, 200), centred over the main form.
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Location = New System.Drawing.Point(gMainForm.Left + gfrmSize.Width / 2 - myFormSize.Width / 2, gMainForm.Top + gfrmSize.Height / 2 - myFormSize.Height / 2)
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        Dim myXloc, myYloc As Integer
        ' Screen position 10 pixels right of the OK button's left edge and 10 below its bottom,
        ' offset from the form's corner.
        myXloc = Me.Left + btnMFileOk.Left + 10
        myYloc = Me.Top + btnMFileOk.Bottom + 10
        Bitsy.SetCursorPos(myXloc, myYloc)
        ' OK clicks run btnMFileOk_Click, the same routine the Enter-key handlers call.
        AddHandler btnMFileOk.Click, AddressOf btnMFileOk_Click
    End Sub

    Private Sub btnMFileAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMFileAdd.Click
        Dim mydBID As Integer
        Dim mydBname As String
        Dim mydBunit As String
        Dim myMsg As String
        mydBID = CInt(udMFilesBufID.Value)
        ' Column 3 of the buffer's grid row holds its name, and an empty name marks a buffer
        ' without data. Column 4 holds its unit.
        mydBname = gMainForm.dgScanBuffers.Item(mydBID, 3).ToString()
        If mydBname = "" Then
            MsgBox("Buffer does not contain data. Please select another.", MsgBoxStyle.ApplicationModal + MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "UniSpec")
            udMFilesBufID.Focus()
        Else
            mydBunit = gMainForm.dgScanBuffers.Item(mydBID, 4).ToString()
            ' An entry reads like "ID:3, name, unit", and the same buffer can be added more than
            ' once. Selecting the new entry raises SelectedIndexChanged, which enables Remove.
            myMsg = "ID:" & mydBID & ", " & mydBname & ", " & mydBunit
            lbxMFiles.Items.Add(myMsg)
            lbxMFiles.SelectedIndex = lbxMFiles.Items.Count - 1
        End If
    End Sub

    Private Sub lbMFiles_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbxMFiles.SelectedIndexChanged
        If lbxMFiles.Items.Count > 0 Then
            btnMFileRemove.Enabled = True
        Else
            btnMFileRemove.Enabled = False
        End If
    End Sub
    Private Sub btnMFileRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMFileRemove.Click
        If lbxMFiles.SelectedIndex > -1 Then
            lbxMFiles.Items.RemoveAt(lbxMFiles.SelectedIndex)
            If lbxMFiles.Items.Count > 0 Then
                ' After a removal the last remaining entry is selected. On an empty list the index
                ' becomes -1, so the selection handler disables Remove.
                lbxMFiles.SelectedIndex = lbxMFiles.Items.Count - 1
            Else
                lbxMFiles.SelectedIndex = -1
            End If
        End If
    End Sub
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        udMFilesBufID.Focus()
    End Sub
    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        ' At form level, Escape (27) sets a Cancel result, which closes the modal dialog. Enter
        ' (13) runs the OK routine.
        Select Case Asc(e.KeyChar)
            Case 27 'esc
                Me.DialogResult = DialogResult.Cancel
            Case 13 'enter
                btnMFileOk_Click(Me, e)
            Case Else
        End Select
    End Sub
    Private Sub Buttons_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnMFileCancel.KeyPress, btnMFileAdd.KeyPress, btnMFileOk.KeyPress, btnMFileRemove.KeyPress
        Select Case Asc(e.KeyChar)
            Case 27 'esc
                Me.DialogResult = DialogResult.Cancel
            Case 13 'enter
                ' Enter acts on whichever button holds focus, just as a click on it would.
                If btnMFileAdd.Focused = True Then
                    btnMFileAdd_Click(sender, e)
                ElseIf btnMFileRemove.Focused = True Then
                    btnMFileRemove_Click(sender, e)
                ElseIf btnMFileOk.Focused = True Then
                    btnMFileOk_Click(sender, e)
                ElseIf btnMFileCancel.Focused = True Then
                    Me.DialogResult = DialogResult.Cancel
                End If
            Case Else
        End Select
    End Sub
    Private Sub NonButtons_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles lbxMFiles.KeyPress, chkbxStdError.KeyPress
        Select Case Asc(e.KeyChar)
            Case 27 'esc
                Me.DialogResult = DialogResult.Cancel
            Case 13 'enter
                btnMFileOk_Click(sender, e)
            Case Else
        End Select
    End Sub

End Class
End Namespace
