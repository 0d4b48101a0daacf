Namespace UsDcCfv1_5
Partial Public Class MultiFileMathDlg

	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		MyBase.Dispose(disposing)
	End Sub
    Friend WithEvents btnMFileCancel As System.Windows.Forms.Button
    Friend WithEvents btnMFileOk As System.Windows.Forms.Button
    Friend WithEvents btnMFileRemove As System.Windows.Forms.Button
    Friend WithEvents chkbxStdError As System.Windows.Forms.CheckBox
    Friend WithEvents lblMFiles As System.Windows.Forms.Label
    Friend WithEvents btnMFileAdd As System.Windows.Forms.Button
    Friend WithEvents lbxMFiles As System.Windows.Forms.ListBox
    Friend WithEvents udMFilesBufID As System.Windows.Forms.NumericUpDown

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(MultiFileMathDlg))
        Me.btnMFileCancel = New System.Windows.Forms.Button()
        Me.btnMFileOk = New System.Windows.Forms.Button()
        Me.btnMFileRemove = New System.Windows.Forms.Button()
        Me.btnMFileAdd = New System.Windows.Forms.Button()
        Me.chkbxStdError = New System.Windows.Forms.CheckBox()
        Me.lbxMFiles = New System.Windows.Forms.ListBox()
        Me.lblMFiles = New System.Windows.Forms.Label()
        Me.udMFilesBufID = New System.Windows.Forms.NumericUpDown()
        '
        'btnMFileCancel
        '
        Me.btnMFileCancel.Location = New System.Drawing.Point(288, 272)
        Me.btnMFileCancel.Size = New System.Drawing.Size(120, 20)
        Me.btnMFileCancel.Text = "Cancel"
        '
        'btnMFileOk
        '
        Me.btnMFileOk.Location = New System.Drawing.Point(288, 240)
        Me.btnMFileOk.Size = New System.Drawing.Size(120, 20)
        Me.btnMFileOk.Text = "Compute Average"
        '
        'btnMFileRemove
        '
        Me.btnMFileRemove.Enabled = False
        Me.btnMFileRemove.Location = New System.Drawing.Point(288, 120)
        Me.btnMFileRemove.Size = New System.Drawing.Size(120, 20)
        Me.btnMFileRemove.Text = "Remove Buffer"
        '
        'btnMFileAdd
        '
        Me.btnMFileAdd.Location = New System.Drawing.Point(288, 80)
        Me.btnMFileAdd.Size = New System.Drawing.Size(120, 20)
        Me.btnMFileAdd.Text = "Add Buffer"
        '
        'chkbxStdError
        '
        Me.chkbxStdError.Location = New System.Drawing.Point(288, 176)
        Me.chkbxStdError.Size = New System.Drawing.Size(160, 20)
        Me.chkbxStdError.Text = "Calculate Standard Error"
        '
        'lbxMFiles
        '
        Me.lbxMFiles.Location = New System.Drawing.Point(8, 32)
        Me.lbxMFiles.Size = New System.Drawing.Size(272, 324)
        '
        'lblMFiles
        '
        Me.lblMFiles.Location = New System.Drawing.Point(8, 8)
        Me.lblMFiles.Size = New System.Drawing.Size(232, 20)
        Me.lblMFiles.Text = "Selected Buffers"
        '
        'udMFilesBufID
        '
        Me.udMFilesBufID.Location = New System.Drawing.Point(288, 56)
        Me.udMFilesBufID.Maximum = New Decimal(New Integer() {3000, 0, 0, 0})
        Me.udMFilesBufID.Size = New System.Drawing.Size(120, 20)
        '
        'MultiFileMathDlg
        '
        Me.ClientSize = New System.Drawing.Size(450, 368)
        Me.Controls.Add(Me.lblMFiles)
        Me.Controls.Add(Me.lbxMFiles)
        Me.Controls.Add(Me.udMFilesBufID)
        Me.Controls.Add(Me.btnMFileAdd)
        Me.Controls.Add(Me.btnMFileRemove)
        Me.Controls.Add(Me.chkbxStdError)
        Me.Controls.Add(Me.btnMFileOk)
        Me.Controls.Add(Me.btnMFileCancel)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Text = "Math Operations with Multiple Buffers"

    End Sub

End Class
End Namespace
