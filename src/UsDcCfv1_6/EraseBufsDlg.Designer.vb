Namespace UsDcCfv1_6
Partial Class EraseBufsDlg
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents rbOneBuffer As System.Windows.Forms.RadioButton
    Friend WithEvents lblGeneral As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(EraseBufsDlg))
        Me.btnEBufsCancel = New System.Windows.Forms.Button
        Me.btnEBufsOK = New System.Windows.Forms.Button
        Me.rbUserSave = New System.Windows.Forms.RadioButton
        Me.rbEraseAll = New System.Windows.Forms.RadioButton
        Me.lblUserInfo = New System.Windows.Forms.Label
        Me.rbOneBuffer = New System.Windows.Forms.RadioButton
        Me.lblGeneral = New System.Windows.Forms.Label
        '
        'btnEBufsCancel
        '
        Me.btnEBufsCancel.Location = New System.Drawing.Point(265, 224)
        Me.btnEBufsCancel.Text = "Cancel"
        '
        'btnEBufsOK
        '
        Me.btnEBufsOK.Location = New System.Drawing.Point(121, 224)
        Me.btnEBufsOK.Text = "OK"
        '
        'rbUserSave
        '
        Me.rbUserSave.Location = New System.Drawing.Point(48, 160)
        Me.rbUserSave.Size = New System.Drawing.Size(392, 20)
        Me.rbUserSave.Text = "Present SaveFile dialog for each un-saved buffer."
        '
        'rbEraseAll
        '
        Me.rbEraseAll.Location = New System.Drawing.Point(48, 128)
        Me.rbEraseAll.Size = New System.Drawing.Size(392, 20)
        Me.rbEraseAll.Text = "Erase all buffers without verification. Use with CAUTION."
        '
        'lblUserInfo
        '
        Me.lblUserInfo.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.lblUserInfo.Location = New System.Drawing.Point(8, 88)
        Me.lblUserInfo.Size = New System.Drawing.Size(424, 40)
        Me.lblUserInfo.Text = "Multiple buffer options: How would you like to deal with erasing buffers that con" & _
        "tain un-saved data?"
        '
        'rbOneBuffer
        '
        Me.rbOneBuffer.Location = New System.Drawing.Point(48, 40)
        Me.rbOneBuffer.Size = New System.Drawing.Size(392, 20)
        Me.rbOneBuffer.Text = "Only erase current buffer."
        '
        'lblGeneral
        '
        Me.lblGeneral.Location = New System.Drawing.Point(8, 8)
        Me.lblGeneral.Size = New System.Drawing.Size(440, 16)
        Me.lblGeneral.Text = "Please select an option to erase one or multiple buffers."
        '
        'EraseBufsDlg
        '
        Me.ClientSize = New System.Drawing.Size(458, 264)
        Me.Controls.Add(Me.lblGeneral)
        Me.Controls.Add(Me.rbOneBuffer)
        Me.Controls.Add(Me.lblUserInfo)
        Me.Controls.Add(Me.rbEraseAll)
        Me.Controls.Add(Me.rbUserSave)
        Me.Controls.Add(Me.btnEBufsOK)
        Me.Controls.Add(Me.btnEBufsCancel)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Text = "Erase Buffers Options"

    End Sub

    Friend WithEvents rbUserSave As System.Windows.Forms.RadioButton
    Friend WithEvents rbEraseAll As System.Windows.Forms.RadioButton
    Friend WithEvents lblUserInfo As System.Windows.Forms.Label
    Friend WithEvents btnEBufsCancel As System.Windows.Forms.Button
    Friend WithEvents btnEBufsOK As System.Windows.Forms.Button

End Class
End Namespace
