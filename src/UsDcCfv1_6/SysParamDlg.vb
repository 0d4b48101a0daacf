' Edits system parameters in a dialog with six coefficient boxes, two check boxes and a COM port
' list. The constructor centres the dialog on Globals.gMainForm and moves the pointer near the OK
' button. OnLoad then binds OK and Cancel to dialog results and focuses coefficient A. Enter and
' Escape pressed on the form, in an input control or on a button become OK or Cancel. Each
' coefficient box warns when its text is not an invariant-culture number, and a separate handler
' writes a two-byte sequence to "GPI5:" to reset a detector.
Option Strict On
Option Explicit On

Imports System.Windows.Forms

Namespace UsDcCfv1_6
Public Class SysParamDlg
    Inherits System.Windows.Forms.Form

#Region " System calls "
    Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        Dim mainFormSize As Size = Globals.gMainForm.Size
        Dim dialogSize As Size = Me.Size
        ' Centred on the main form. Example: main 240x320 at (0, 0) and dialog 200x180 give
        ' location (20, 70).
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = New Point(Globals.gMainForm.Left + CInt((mainFormSize.Width / 2) - (dialogSize.Width / 2)), Globals.gMainForm.Top + CInt((mainFormSize.Height / 2) - (dialogSize.Height / 2)))
        Cursor.Current = Cursors.Default
        ' Screen position is the form's Left/Top plus the button's offsets plus 10. Example: form
        ' at (20, 70), button Left 30 and Bottom 150 give a pointer at (60, 230).
        Dim xLocation As Integer = Left + btnSysParamOK.Left + 10
        Dim yLocation As Integer = Top + btnSysParamOK.Bottom + 10
        Bitsy.SetCursorPos(xLocation, yLocation)

    End Sub
#End Region

#Region " Event Procedures "
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        ' With these set, clicking either button sets the form's DialogResult, which ends a modal
        ' ShowDialog with that result.
        btnSysParamOK.DialogResult = DialogResult.OK
        btnSysParamCancel.DialogResult = DialogResult.Cancel
        tbCoefA.Focus()
    End Sub

    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        ' Keys.Escape and Keys.Enter equal character codes 27 and 13, so the key's character code
        ' can be compared with them directly.
        Select Case Asc(e.KeyChar)
            Case Keys.Escape
                DialogResult = DialogResult.Cancel
            Case Keys.Enter
                DialogResult = DialogResult.OK
        End Select
    End Sub

    ''' <summary>
    ''' Handles the same keys for the text boxes, check boxes and port list, so Enter accepts and
    ''' Escape cancels from any input field.
    ''' </summary>
    Private Sub NonButton_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles ckbxDarkCorrection.KeyPress, tbCoefF.KeyPress, tbCoefE.KeyPress, tbCoefD.KeyPress, tbCoefC.KeyPress, tbCoefB.KeyPress, tbCoefA.KeyPress, ckbxBeep.KeyPress, cbxComPort.KeyPress
        Select Case Asc(e.KeyChar)
            Case Keys.Escape
                DialogResult = DialogResult.Cancel
            Case Keys.Enter
                DialogResult = DialogResult.OK
        End Select
    End Sub

    Private Sub Button_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnSysParamOK.KeyPress, btnSysParamCancel.KeyPress
        Select Case Asc(e.KeyChar)
            Case Keys.Escape
                DialogResult = DialogResult.Cancel
            Case Keys.Enter
                ' Enter follows the focused button, so Enter on Cancel cancels rather than
                ' accepts. If neither button has focus, Enter does nothing.
                If btnSysParamOK.Focused = True Then
                    DialogResult = DialogResult.OK
                ElseIf btnSysParamCancel.Focused = True Then
                    DialogResult = DialogResult.Cancel
                End If
        End Select
    End Sub

    Private Sub tbCoefA_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles tbCoefA.Validating
        Try
            ' Double.Parse throws when the text is not a number, e.g. "1.5x", so the warning is
            ' shown. e.Cancel is not set, so focus still moves on and Cancel still closes.
            Dim tmpVal As Double = Double.Parse(tbCoefA.Text, System.Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            MsgBox("Coefficient A must be a number.", MsgBoxStyle.Exclamation, "UniSpec")
        End Try
    End Sub

    Private Sub tbCoefB_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles tbCoefB.Validating
        Try
            ' The same parse-only check as coefficient A. The parsed value is discarded and the
            ' text is left unchanged.
            Dim tmpVal As Double = Double.Parse(tbCoefB.Text, System.Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            MsgBox("Coefficient B must be a number.", MsgBoxStyle.Exclamation, "UniSpec")
        End Try
    End Sub

    Private Sub tbCoefC_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles tbCoefC.Validating
        Try
            Dim tmpVal As Double = Double.Parse(tbCoefC.Text, System.Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            MsgBox("Coefficient C must be a number.", MsgBoxStyle.Exclamation, "UniSpec")
        End Try
    End Sub

    Private Sub tbCoefD_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles tbCoefD.Validating
        Try
            Dim tmpVal As Double = Double.Parse(tbCoefD.Text, System.Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            MsgBox("Coefficient D must be a number.", MsgBoxStyle.Exclamation, "UniSpec")
        End Try
    End Sub

    Private Sub tbCoefE_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles tbCoefE.Validating
        Try
            Dim tmpVal As Double = Double.Parse(tbCoefE.Text, System.Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            MsgBox("Coefficient E must be a number.", MsgBoxStyle.Exclamation, "UniSpec")
        End Try
    End Sub

    Private Sub tbCoefF_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles tbCoefF.Validating
        Try
            ' The last of six identical checks. A new coefficient box needs its own handler like
            ' these to get the warning.
            Dim tmpVal As Double = Double.Parse(tbCoefF.Text, System.Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            MsgBox("Coefficient F must be a number.", MsgBoxStyle.Exclamation, "UniSpec")
        End Try
    End Sub

    Private Sub btnResetDetector_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim bytesWritten As Integer
            ' The first argument is the device name "GPI5:". The other arguments are passed to
            ' Bitsy.CreateFile unchanged.
            Dim hContext As IntPtr = Bitsy.CreateFile("GPI5:", &HC0000000, 0, 0, 3, 0, 0)

            Dim commandByte As Byte = 0
            ' The order matters: byte 0 is written first, then the thread sleeps for 5000 ms, then
            ' byte 1 is written. The dialog does not respond during the pause.
            Bitsy.WriteFile(hContext, commandByte, 1, bytesWritten, 0)
            System.Threading.Thread.Sleep(5000)
            commandByte = 1
            Bitsy.WriteFile(hContext, commandByte, 1, bytesWritten, 0)

            Bitsy.CloseHandle(hContext)
        Catch ex As Exception
            ' The message contains the full exception text, including its stack trace.
            MsgBox("Error reseting UniSpec detector: " & ex.ToString)
        End Try

    End Sub

#End Region

End Class
End Namespace
