' Dialog that asks for a file prefix and starting index before all buffers are saved as a numbered
' sequence of .spu files. The constructor centres it over the main form and moves the cursor just
' below the OK button. OK, or Enter in the form, OK button, index box or prefix box, builds the
' first file's path in the default data path and, if that file exists, asks before closing with
' OK. Escape, or the Cancel button, closes with Cancel.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices

Imports OpenNETCF.Windows.Forms

Namespace UsDcCfv1_6
Public Class SaveAllBufsDlg

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        Me.StartPosition = FormStartPosition.Manual
        ' Manual start position is needed for this Location to take effect; each offset is half
        ' the difference between the two forms' sizes.
        Me.Location = New System.Drawing.Point(gMainForm.Left + (gMainForm.Size.Width / 2) - (Me.Size.Width / 2), gMainForm.Top + (gMainForm.Size.Height / 2) - (Me.Size.Height / 2))

        tbxFilePrefix.Focus()

        ' Ten pixels right of the OK button's left edge and ten below its bottom, offset by the
        ' dialog's own position.
        Dim x As Integer = Me.Left + btnSaveAllOk.Left + 10
        Dim y As Integer = Me.Top + btnSaveAllOk.Bottom + 10

        Bitsy.SetCursorPos(x, y)
        Cursor.Current = Cursors.Default
    End Sub

    Private Sub btnSaveAllOk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSaveAllOk.Click
        ' Return the file name for the buffers to be saved.
        ' if the file exists always query to overwrite
        Dim i As Integer
        Dim fnbase As String = FILEUTIL.CleanInt(CInt(Me.udFileIndex.Value)) ' convert index to string
        Dim baselen As Int16 = Len(fnbase)

        Dim stem As String = gstrDefaultDataPath
        ' The trailing backslash is dropped so the join below never produces a doubled separator.
        If (Strings.Right(stem, 1) = "\") Then
            stem = Strings.Left(stem, Len(stem) - 1)
        End If

        ' A two-character index such as 42 gets three zeros, giving a name like prefix00042.spu.
        Dim fns As String = Me.tbxFilePrefix.Text & New String("0"c, 5 - baselen) & fnbase & ".spu"  ' pad with zeros
        Dim fdir As String = stem & "\" & fns

        Dim rval As Microsoft.VisualBasic.MsgBoxResult

        ' The file exists already, ask user to verify replacement

        If System.IO.File.Exists(fdir) Then
            Dim str As String = "A file with the same sequence name exists." & vbCr & "Do you want to overwrite it and all following files in the sequence?"
            ' 4 + 48 gives Yes/No buttons with an exclamation icon; No returns without setting
            ' DialogResult, so the dialog stays open for a new prefix or index.
            rval = MsgBox(str, 4 + 48, "UniSpec")
            If (rval = MsgBoxResult.No) Then
                Exit Sub
            End If

            Me.DialogResult = Windows.Forms.DialogResult.OK
            Exit Sub
        End If

        Me.DialogResult = Windows.Forms.DialogResult.OK

    End Sub

    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim KeyAscii As Integer = Asc(e.KeyChar)
        Select Case KeyAscii
            ' Keys.Enter and Keys.Escape equal the character codes 13 and 27, so they can be
            ' compared with the key's character code.
            Case System.Windows.Forms.Keys.Enter ' hit enter
                btnSaveAllOk_Click(Me, e)

            Case System.Windows.Forms.Keys.Escape ' hit escape
                Me.DialogResult = Windows.Forms.DialogResult.Cancel

        End Select
    End Sub

    ''' <summary>
    ''' Gives the same Enter and Escape behaviour when the OK button, index box or prefix box has
    ''' focus.
    ''' </summary>
    Private Sub btnSaveAllOk_Click_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnSaveAllOk.KeyPress, udFileIndex.KeyPress, tbxFilePrefix.KeyPress
        Dim KeyAscii As Integer = Asc(e.KeyChar)
        Select Case KeyAscii
            Case System.Windows.Forms.Keys.Enter ' hit enter
                btnSaveAllOk_Click(sender, e)

            Case System.Windows.Forms.Keys.Escape ' hit escape
                Me.DialogResult = Windows.Forms.DialogResult.Cancel

        End Select
    End Sub

    ''' <summary>
    ''' On the Cancel button, Enter cancels instead of confirming.
    ''' </summary>
    Private Sub btnSaveAllCancel_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnSaveAllCancel.KeyPress
        Dim KeyAscii As Integer = Asc(e.KeyChar)
        Select Case KeyAscii
            Case System.Windows.Forms.Keys.Enter ' hit enter
                Me.DialogResult = Windows.Forms.DialogResult.Cancel

            Case System.Windows.Forms.Keys.Escape ' hit escape
                Me.DialogResult = Windows.Forms.DialogResult.Cancel

        End Select
    End Sub

    Private Sub btnSaveAllCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveAllCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub
End Class
End Namespace
