Namespace UsDcCfv1_6
Partial Class SaveAllBufsDlg
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents btnSaveAllCancel As System.Windows.Forms.Button
    Friend WithEvents btnSaveAllOk As System.Windows.Forms.Button
    Friend WithEvents udFileIndex As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblIndex As System.Windows.Forms.Label
    Friend WithEvents tbxFilePrefix As System.Windows.Forms.TextBox
    Friend WithEvents lblPrefix As System.Windows.Forms.Label
    Friend WithEvents lblInstructions As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(SaveAllBufsDlg))
        Me.btnSaveAllCancel = New System.Windows.Forms.Button
        Me.btnSaveAllOk = New System.Windows.Forms.Button
        Me.udFileIndex = New System.Windows.Forms.NumericUpDown
        Me.lblIndex = New System.Windows.Forms.Label
        Me.tbxFilePrefix = New System.Windows.Forms.TextBox
        Me.lblPrefix = New System.Windows.Forms.Label
        Me.lblInstructions = New System.Windows.Forms.Label
        Me.btnSaveAllCancel.Location = New System.Drawing.Point(297, 136)
        Me.btnSaveAllCancel.Text = "Cancel"
        Me.btnSaveAllOk.Location = New System.Drawing.Point(169, 136)
        Me.btnSaveAllOk.Text = "OK"
        Me.udFileIndex.Location = New System.Drawing.Point(371, 80)
        Me.udFileIndex.Maximum = New Decimal(New Integer() {99999, 0, 0, 0})
        Me.lblIndex.Location = New System.Drawing.Point(275, 80)
        Me.lblIndex.Size = New System.Drawing.Size(88, 20)
        Me.lblIndex.Text = "Start at index"
        Me.tbxFilePrefix.Location = New System.Drawing.Point(139, 79)
        Me.tbxFilePrefix.Text = ""
        Me.lblPrefix.Location = New System.Drawing.Point(67, 80)
        Me.lblPrefix.Size = New System.Drawing.Size(64, 20)
        Me.lblPrefix.Text = "File prefix"
        Me.lblInstructions.Location = New System.Drawing.Point(16, 16)
        Me.lblInstructions.Size = New System.Drawing.Size(504, 56)
        Me.lblInstructions.Text = "Save all unsaved buffers that contain data to a sequence of files in the default " & _
        "data directory that start with the specified prefix followed by incrementing the" & _
        " index number.  Example 'pps00000.spu, pps00001.spu'"
        Me.ClientSize = New System.Drawing.Size(538, 176)
        Me.Controls.Add(Me.lblInstructions)
        Me.Controls.Add(Me.lblPrefix)
        Me.Controls.Add(Me.tbxFilePrefix)
        Me.Controls.Add(Me.lblIndex)
        Me.Controls.Add(Me.udFileIndex)
        Me.Controls.Add(Me.btnSaveAllOk)
        Me.Controls.Add(Me.btnSaveAllCancel)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Text = "Save All Buffers"
    End Sub

End Class
End Namespace
