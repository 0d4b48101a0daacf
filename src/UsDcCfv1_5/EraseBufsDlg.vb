' A modal dialog for choosing how buffers are erased, with three radio buttons for all, one, or
' verify. The choice lives in myEraseMode, which the pEraseMode setter pushes into the buttons and
' the shared CheckedChanged handler reads back from them. Enter and Escape close the dialog as OK
' or Cancel, except on the Cancel button, where both cancel.
Namespace UsDcCfv1_5
Public Class EraseBufsDlg

    Private myEraseMode As Globals.EEraseBuffersMode = Globals.EEraseBuffersMode.eVerify

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Centering uses only the main form's size, not its position. For example, an 800x600 main
        ' form and a 200x100 dialog give (300, 250).
        Me.Location = New Point(gMainForm.Size.Width / 2 - Me.Size.Width / 2, gMainForm.Size.Height / 2 - Me.Size.Height / 2)
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        ' This goes through the property setter, so the matching radio button is also checked and
        ' focused.
        pEraseMode = 1  'Default to verify as current mode.
        btnEBufsOK.DialogResult = DialogResult.OK
        btnEBufsCancel.DialogResult = DialogResult.Cancel
        'Set the Cursor to be on the OK button to start before show
        Dim desX As Integer = Me.Left + Me.btnEBufsOK.Left + 10
        Dim deskY As Integer = Me.Top + Me.btnEBufsOK.Bottom + 10
        Bitsy.SetCursorPos(desX, deskY)
    End Sub

    Public Property pEraseMode() As Integer
        Get
            Return myEraseMode
        End Get
        Set(ByVal Value As Integer)
            myEraseMode = Value
            ' A value matching no case is stored but leaves the buttons unchanged. Checking a
            ' button raises CheckedChanged, which sets myEraseMode again.
            Select Case myEraseMode
                Case Globals.EEraseBuffersMode.eAll
                    Me.rbEraseAll.Checked = True
                    Me.rbEraseAll.Focus()
                Case Globals.EEraseBuffersMode.eVerify
                    Me.rbUserSave.Checked = True
                    Me.rbUserSave.Focus()
                Case Globals.EEraseBuffersMode.eOne
                    Me.rbOneBuffer.Checked = True
                    Me.rbOneBuffer.Focus()
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Unchecking also raises this event, so the mode is always taken from whichever button is
    ''' checked now.
    ''' </summary>
    Private Sub rbEraseAll_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbEraseAll.CheckedChanged, rbOneBuffer.CheckedChanged, rbUserSave.CheckedChanged
        If Me.rbEraseAll.Checked Then
            myEraseMode = Globals.EEraseBuffersMode.eAll
        ElseIf Me.rbUserSave.Checked Then
            myEraseMode = Globals.EEraseBuffersMode.eVerify
        ElseIf Me.rbOneBuffer.Checked Then
            myEraseMode = Globals.EEraseBuffersMode.eOne
        End If
    End Sub

    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim iChar As Integer = Asc(e.KeyChar)
        Select Case iChar
            ' Setting DialogResult on a modally shown form closes it.
            Case GlobalVars.VK_RETURN : Me.DialogResult = DialogResult.OK
            Case GlobalVars.VK_ESCAPE : Me.DialogResult = DialogResult.Cancel
        End Select
    End Sub

    Private Sub btnEBufsOK_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnEBufsOK.KeyPress, rbUserSave.KeyPress, rbOneBuffer.KeyPress, rbEraseAll.KeyPress
        Call OnKeyPress(e)
    End Sub

    Private Sub btnEBufsCancel_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnEBufsCancel.KeyPress
        Dim iChar As Integer = Asc(e.KeyChar)
        Select Case iChar
            ' Enter on the Cancel button cancels rather than accepting.
            Case GlobalVars.VK_RETURN : Me.DialogResult = DialogResult.Cancel
            Case GlobalVars.VK_ESCAPE : Me.DialogResult = DialogResult.Cancel
        End Select
    End Sub

    ''' <summary>
    ''' This override does nothing and does not call the base OnLoad, so no Load event handlers run.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
    End Sub

End Class
End Namespace
