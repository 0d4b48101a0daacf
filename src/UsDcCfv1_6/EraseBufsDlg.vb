Namespace UsDcCfv1_6
Public Class EraseBufsDlg

    ''' <summary>
    ''' One handler serves all three buttons, and an unchecked button also fires it, so the mode is
    ''' read from whichever button is checked, not from the sender.
    ''' </summary>
    Private Sub rbEraseAll_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbUserSave.CheckedChanged, rbOneBuffer.CheckedChanged, rbEraseAll.CheckedChanged
        If rbEraseAll.Checked Then
            myEraseMode = UsDcCfv1_6.Globals.EEraseBuffersMode.eAll
        ElseIf rbUserSave.Checked Then
            myEraseMode = UsDcCfv1_6.Globals.EEraseBuffersMode.eVerify
        ElseIf rbOneBuffer.Checked Then
            myEraseMode = UsDcCfv1_6.Globals.EEraseBuffersMode.eOne
        End If
    End Sub


    'KeyPress is necessary to take some keys and activate like button_Click_Event. 
    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Select Case Asc(e.KeyChar)
            Case 13 '@@ Enter = afftective of event
                DialogResult = DialogResult.OK
                '@@ "Enter" Event as Default is same as "OK" Button Cick for this Modal Dialog
            Case 27
                DialogResult = DialogResult.Cancel
                '@@ "Cancel" Event as Default is same as "Cancel" Button Cick for this Modal Dialog
        End Select
    End Sub

    Private Sub btnEBufsOK_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnEBufsOK.KeyPress, rbUserSave.KeyPress, rbOneBuffer.KeyPress, rbEraseAll.KeyPress
        ' Forwarding lets Enter and Escape work while focus is on OK or on a radio button.
        OnKeyPress(e)
    End Sub

    Private Sub btnEBufsCancel_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnEBufsCancel.KeyPress
        Select Case Asc(e.KeyChar)
            Case 13 '@@ Enter = afftective of event
                ' Enter on Cancel also cancels, so it never confirms an erase.
                DialogResult = DialogResult.Cancel
            Case 27
                DialogResult = DialogResult.Cancel
                '@@ "Cancel" Event as Default is same as "Cancel" Button Cick for this Modal Dialog
        End Select
    End Sub

#Region "Under Construction"

    Dim myEraseMode As UsDcCfv1_6.Globals.EEraseBuffersMode = UsDcCfv1_6.Globals.EEraseBuffersMode.eVerify

    Public Property pEraseMode() As Integer
        Get
            Return myEraseMode
        End Get
        Set(ByVal Value As Integer)

            ' Cases run 0, 1, 3, 2. Case 2 sets eAuto without checking any button, and any other
            ' value leaves the mode unchanged.
            Select Case Value
                Case UsDcCfv1_6.Globals.EEraseBuffersMode.eAll  '@@ eAll-By Buffer Erase Mode=Erase Ignore save user.
                    'eAll
                    myEraseMode = UsDcCfv1_6.Globals.EEraseBuffersMode.eAll
                    rbEraseAll.Checked = True
                    rbEraseAll.Focus()
                Case UsDcCfv1_6.Globals.EEraseBuffersMode.eVerify  '@@ eVerify-By Buffer Erase Mode=Erase Save First.
                    'eVerify
                    myEraseMode = UsDcCfv1_6.Globals.EEraseBuffersMode.eVerify
                    rbUserSave.Checked = True
                    rbUserSave.Focus()
                Case UsDcCfv1_6.Globals.EEraseBuffersMode.eOne  '@@ eOne-Erase current buffer
                    'eOne
                    myEraseMode = UsDcCfv1_6.Globals.EEraseBuffersMode.eOne
                    rbOneBuffer.Checked = True
                    rbOneBuffer.Focus()
                Case UsDcCfv1_6.Globals.EEraseBuffersMode.eAuto
                    'eAuto
                    myEraseMode = UsDcCfv1_6.Globals.EEraseBuffersMode.eAuto
            End Select
        End Set
    End Property


#End Region

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        'Center the dialog in the main GRViewer form
        Dim ParentSize As Size = UsDcCfv1_6.Globals.gMainForm.Size
        Dim DlgSize As Size = Me.Size
        ' The dialog is centred on the main form. A parent width of 480 and a dialog width of 460
        ' give x 10 right of the main form's left edge.
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = New Point(gMainForm.Left + ParentSize.Width / 2 - DlgSize.Width / 2, gMainForm.Top + ParentSize.Height / 2 - DlgSize.Height / 2)
        Cursor.Current = Cursors.Default
        ' This must come after InitializeComponent, because the setter checks and focuses a radio
        ' button.
        Me.pEraseMode = UsDcCfv1_6.Globals.EEraseBuffersMode.eVerify
        btnEBufsOK.DialogResult = System.Windows.Forms.DialogResult.OK
        btnEBufsCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        ' The point is 10 pixels past the OK button's left and bottom edges, offset by the form's
        ' position.
        Dim x As Integer = Me.Left + btnEBufsOK.Left + 10
        Dim y As Integer = Me.Top + btnEBufsOK.Bottom + 10
        Bitsy.SetCursorPos(x, y)
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
    End Sub

End Class
End Namespace
