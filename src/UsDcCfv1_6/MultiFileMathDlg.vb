' A modal dialog that builds a list of scan buffers and, on OK, copies the list and the
' standard-error checkbox into globals before closing with OK. The Add button reads a buffer's
' scan ID and comment from the main form's grid and stores a text entry whose leading number the
' OK handler later parses back out. The constructor centres the dialog over the main form and
' moves the mouse pointer just below the OK button. ESC cancels from the form, the buttons, the
' list or the checkbox; ENTER on a button runs that button's action, and elsewhere it runs OK.
Option Strict Off
Option Explicit On 
Namespace UsDcCfv1_6
Public Class MultiFileMathDlg

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        btnMFileCancel.DialogResult = DialogResult.Cancel
        Dim formsize As Size
        ' Centred over the main form, using its size and its position.
        Dim screensize As Size = Globals.gMainForm.Size
        formsize = Me.Size
        'set location of form on screen
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = New Point(Globals.gMainForm.Left + (screensize.Width / 2) - (formsize.Width / 2), Globals.gMainForm.Top + (screensize.Height / 2) - (formsize.Height / 2))
        Cursor.Current = Cursors.Default
        ' The pointer lands 10 pixels right of OK's left edge and 10 below its bottom; for
        ' example, form Left 100 and button Left 200 give X 310.
        Dim XDist As Integer = (Me.Left + Me.btnMFileOk.Left) + CInt(10)
        Dim YDist As Integer = (Me.Top + Me.btnMFileOk.Bottom) + CInt(10)
        Bitsy.SetCursorPos(XDist, YDist)
        ' OK is wired here rather than by a Handles clause, so the key handlers below call
        ' btnMFileOk_Click directly.
        AddHandler btnMFileOk.Click, AddressOf btnMFileOk_Click
    End Sub

    Private Sub btnMFileAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMFileAdd.Click
        Dim buffnum As Integer
        Dim ScanID, Comment As String
        ' The spinner value is the grid row; column 3 holds the scan ID, and an empty value means
        ' the buffer has no data.
        buffnum = Convert.ToInt32(udMFilesBufID.Value)
        ScanID = gMainForm.dgScanBuffers.Item(buffnum, 3).ToString()
        If ScanID = "" Then
            MsgBox("Buffer does not contain data. Please select another.", MsgBoxStyle.Exclamation, "UniSpec")
            udMFilesBufID.Focus()
            Exit Sub
        End If
        Comment = gMainForm.dgScanBuffers.Item(buffnum, 4).ToString()
        ' For example, buffer 5 with ID "S12" and comment "test" gives "ID:5, S12, test"; the OK
        ' handler depends on this "ID:n," prefix.
        ScanID = "ID:" & buffnum & ", " & ScanID & ", " & Comment
        lbxMFiles.Items.Add(ScanID)
        lbxMFiles.SelectedIndex = lbxMFiles.Items.Count - 1
    End Sub
    Private Sub lbMFiles_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbxMFiles.SelectedIndexChanged
        ' Remove is enabled only while the list has entries.
        If lbxMFiles.Items.Count > 0 Then
            btnMFileRemove.Enabled = True
        Else
            btnMFileRemove.Enabled = False
        End If
    End Sub
    Private Sub btnMFileRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMFileRemove.Click
        'Remove selected scan from list 
        If lbxMFiles.SelectedIndex > -1 Then
            lbxMFiles.Items.RemoveAt(lbxMFiles.SelectedIndex)
            'update and/or enable other controls 
            If lbxMFiles.Items.Count > 0 Then
                ' Selecting the last remaining entry keeps Remove pointed at an item; -1 clears
                ' the selection once the list is empty.
                lbxMFiles.SelectedIndex = lbxMFiles.Items.Count - 1
            Else
                lbxMFiles.SelectedIndex = -1
            End If
        End If
    End Sub
    ' Compute Average: hands the listed "ID:n, date, name" entries, their buffer IDs and the
    ' standard error choice to the globals that MainForm and AverageBuffers read.
    Private Sub btnMFileOk_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim i As Integer
        gFilesToAverage = CShort(lbxMFiles.Items.Count)
        ' With an empty list the count is 0, ReDim with -1 gives zero-length arrays, and the loop
        ' body is skipped.
        ReDim gAverageNameArray(gFilesToAverage - 1)
        ReDim gAverageIDArray(gFilesToAverage - 1)
        For i = 0 To gFilesToAverage - 1
            gAverageNameArray(i) = lbxMFiles.Items(i).ToString()
            ' Takes the text between "ID:" and the first comma; in "ID:5, S12, test" the comma is
            ' at index 4, so the length is 1 and "5" is read.
            gAverageIDArray(i) = CShort(gAverageNameArray(i).Substring(3, gAverageNameArray(i).IndexOf(",") - 3))
        Next
        gDlgShowStdError = chkbxStdError.Checked
        ' Setting DialogResult closes the modal dialog and returns OK to the caller.
        Me.DialogResult = DialogResult.OK
    End Sub
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        Me.ActiveControl = udMFilesBufID
    End Sub
    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        Dim keyascii As Integer = Asc(e.KeyChar)
        If keyascii = 27 Then 'ESC
            Me.DialogResult = DialogResult.Cancel
        ElseIf keyascii = 13 Then 'ENTER
            Call btnMFileOk_Click(Me, e)
        End If
    End Sub
    Private Sub Buttons_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnMFileRemove.KeyPress, btnMFileOk.KeyPress, btnMFileAdd.KeyPress, btnMFileCancel.KeyPress
        Dim KeyAscii As Integer = Asc(e.KeyChar)
        If KeyAscii = 27 Then 'ESC
            Me.DialogResult = DialogResult.Cancel
        ElseIf KeyAscii = 13 Then 'ENTER
            ' ENTER acts on whichever button has focus, so Add or Remove can run without closing
            ' the dialog.
            If btnMFileAdd.Focused Then
                Call btnMFileAdd_Click(sender, e)
            ElseIf btnMFileRemove.Focused Then
                Call btnMFileRemove_Click(sender, e)
            ElseIf btnMFileOk.Focused Then
                Call btnMFileOk_Click(sender, e)
            ElseIf btnMFileCancel.Focused Then
                Me.DialogResult = DialogResult.Cancel
            End If
        End If
    End Sub
    Private Sub NonButtons_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles chkbxStdError.KeyPress, lbxMFiles.KeyPress
        Dim KeyAscii As Integer = Asc(e.KeyChar)
        If KeyAscii = 27 Then 'ESC
            Me.DialogResult = DialogResult.Cancel
        ElseIf KeyAscii = 13 Then 'ENTER
            Call btnMFileOk_Click(sender, e)
        End If
    End Sub
End Class
End Namespace
