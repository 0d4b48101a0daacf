' Shows a modal dialog for six numeric coefficients, a beep option, a dark-correction option and a
' COM port choice. The constructor centres the dialog using the main form's size and moves the
' mouse pointer onto the OK button. Enter and Escape close the dialog with OK or Cancel, whether
' the key reaches the form, an input control or a button. Each coefficient box is checked as an
' invariant-culture number when it loses focus. A separate handler resets a detector by writing to
' a device.
Option Strict On
Option Explicit On

Imports System.ComponentModel

Namespace UsDcCfv1_5
Public Class SysParamDlg

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'position the OK button with the cursor on it
        Dim centerX, centerY, formSize As Size
        centerX = Globals.gMainForm.Size
        formSize = Me.Size
        ' Only the main form's size is used, not its position, so the dialog is centred within a
        ' rectangle of that size starting at the screen origin. For example, a 640x480 main form
        ' and a 300x200 dialog put the dialog at (170,140).
        Me.Location = New Point(CInt((centerX.Width / 2) - (formSize.Width / 2)), CInt((centerX.Height / 2) - (formSize.Height / 2)))
        System.Windows.Forms.Cursor.Current = Cursors.Default
        ' Adds the button's edges to the form's screen position and offsets by 10 pixels. For
        ' example, a form at (170,140) with button Left 20 and Bottom 150 puts the pointer at
        ' (200,300).
        Dim x As Int32 = Me.Left + Me.btnSysParamOK.Left + 10
        Dim y As Int32 = Me.Top + Me.btnSysParamOK.Bottom + 10
        Bitsy.SetCursorPos(CInt(x), CInt(y))
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        ' Giving the buttons DialogResult values means a click closes the modal dialog with that
        ' result, without a click handler.
        Me.btnSysParamOK.DialogResult = DialogResult.OK
        Me.btnSysParamCancel.DialogResult = DialogResult.Cancel
        Me.tbCoefA.Focus()
    End Sub

    ''' <summary>
    ''' Setting the form's DialogResult closes a modal dialog, so either key ends it immediately.
    ''' </summary>
    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Select Case Asc(e.KeyChar)
            Case 27 'escape key
                Me.DialogResult = DialogResult.Cancel
            Case 13 'enter key
                Me.DialogResult = DialogResult.OK
            Case Else
        End Select
    End Sub
    ''' <summary>
    ''' Uses the same key mapping as the form-level handler, so Enter or Escape typed into an input
    ''' control closes the dialog directly.
    ''' </summary>
    Private Sub NonButton_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles ckbxBeep.KeyPress, ckbxDarkCorrection.KeyPress, tbCoefA.KeyPress, tbCoefB.KeyPress, tbCoefC.KeyPress, tbCoefD.KeyPress, tbCoefE.KeyPress, tbCoefF.KeyPress, cbxComPort.KeyPress
        Select Case Asc(e.KeyChar)
            Case 27 'escape key
                Me.DialogResult = DialogResult.Cancel
            Case 13 'enter key
                Me.DialogResult = DialogResult.OK
            Case Else
        End Select
    End Sub
    Private Sub Button_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnSysParamOK.KeyPress, btnSysParamCancel.KeyPress
        Select Case Asc(e.KeyChar)
            Case 27 'escape key
                Me.DialogResult = DialogResult.Cancel
            Case 13 'enter key
                ' Enter takes the result of whichever button has focus. If neither button is
                ' focused, nothing happens.
                If Me.btnSysParamOK.Focused Then
                    Me.DialogResult = DialogResult.OK
                ElseIf Me.btnSysParamCancel.Focused Then
                    Me.DialogResult = DialogResult.Cancel
                End If
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Invariant culture with Float style accepts "1.5" and "1.5e3" but rejects "1,5" and empty
    ''' text. The parsed value is discarded; a failure only shows a message.
    ''' </summary>
    Private Sub tbCoefA_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles tbCoefA.Validating
        Try
            Double.Parse(Me.tbCoefA.Text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            MsgBox("Coefficient A must be a number.", MsgBoxStyle.Exclamation, "UniSpec")
        End Try
    End Sub
    ''' <summary>
    ''' Same check as coefficient A. The handlers for C through F below repeat it for their own
    ''' boxes.
    ''' </summary>
    Private Sub tbCoefB_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles tbCoefB.Validating
        Try
            Double.Parse(Me.tbCoefB.Text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            MsgBox("Coefficient B must be a number.", MsgBoxStyle.Exclamation, "UniSpec")
        End Try
    End Sub
    Private Sub tbCoefC_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles tbCoefC.Validating
        Try
            Double.Parse(Me.tbCoefC.Text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            MsgBox("Coefficient C must be a number.", MsgBoxStyle.Exclamation, "UniSpec")
        End Try
    End Sub
    Private Sub tbCoefD_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles tbCoefD.Validating
        Try
            Double.Parse(Me.tbCoefD.Text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            MsgBox("Coefficient D must be a number.", MsgBoxStyle.Exclamation, "UniSpec")
        End Try
    End Sub
    Private Sub tbCoefE_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles tbCoefE.Validating
        Try
            Double.Parse(Me.tbCoefE.Text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            MsgBox("Coefficient E must be a number.", MsgBoxStyle.Exclamation, "UniSpec")
        End Try
    End Sub
    Private Sub tbCoefF_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles tbCoefF.Validating
        Try
            Double.Parse(Me.tbCoefF.Text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            MsgBox("Coefficient F must be a number.", MsgBoxStyle.Exclamation, "UniSpec")
        End Try
    End Sub

    Private Sub btnResetDetector_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim bytesWrote As Int32
        Try
            ' Opens the device by name, writes a 0 byte, waits five seconds, writes a 1 byte and
            ' closes the handle. The caller's thread is blocked for the whole wait.
            Dim hand As IntPtr = Bitsy.CreateFile("GPI5:", &HC0000000, 0, 0, 3, 0, 0)
            Dim svalue As Byte = 0
            Bitsy.WriteFile(hand, svalue, 1, bytesWrote, 0)
            Threading.Thread.Sleep(5 * 1000)
            svalue = 1
            Bitsy.WriteFile(hand, svalue, 1, bytesWrote, 0)
            Bitsy.CloseHandle(hand)
        Catch ex As Exception
            ' Any exception on the way is reported with its full text.
            MsgBox("Error reseting UniSpec detector: " & ex.ToString)
        End Try
    End Sub
End Class
End Namespace
