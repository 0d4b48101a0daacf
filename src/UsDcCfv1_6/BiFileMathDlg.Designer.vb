Namespace UsDcCfv1_6
Partial Class BiFileMathDlg
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer. 
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(BiFileMathDlg))
        Me.btnMath2Cancel = New System.Windows.Forms.Button()
        Me.btnMath2Trans = New System.Windows.Forms.Button()
        Me.btnMath2Devide = New System.Windows.Forms.Button()
        Me.btnMath2Multiply = New System.Windows.Forms.Button()
        Me.btnMath2Subtract = New System.Windows.Forms.Button()
        Me.btnMath2Add = New System.Windows.Forms.Button()
        Me.rbFile2Reflectance = New System.Windows.Forms.RadioButton()
        Me.rbFile2Reference = New System.Windows.Forms.RadioButton()
        Me.rbFile2Raw = New System.Windows.Forms.RadioButton()
        Me.btnSelect2 = New System.Windows.Forms.Button()
        Me.tbFile2 = New System.Windows.Forms.TextBox()
        Me.lblMath2File2 = New System.Windows.Forms.Label()
        Me.rbFile1Reflectance = New System.Windows.Forms.RadioButton()
        Me.rbFile1Reference = New System.Windows.Forms.RadioButton()
        Me.rbFile1Raw = New System.Windows.Forms.RadioButton()
        Me.btnSelect1 = New System.Windows.Forms.Button()
        Me.tbFile1 = New System.Windows.Forms.TextBox()
        Me.lblMath2File1 = New System.Windows.Forms.Label()
        Me.pnlFile2 = New System.Windows.Forms.Panel()
        Me.pnlFile1 = New System.Windows.Forms.Panel()
        Me.udFirstBuf = New System.Windows.Forms.NumericUpDown()
        Me.udSecondBuf = New System.Windows.Forms.NumericUpDown()
        '
        'btnMath2Cancel
        '
        Me.btnMath2Cancel.Location = New System.Drawing.Point(237, 184)
        Me.btnMath2Cancel.Size = New System.Drawing.Size(96, 20)
        Me.btnMath2Cancel.Text = "Cancel"
        '
        'btnMath2Trans
        '
        Me.btnMath2Trans.Location = New System.Drawing.Point(445, 152)
        Me.btnMath2Trans.Size = New System.Drawing.Size(80, 20)
        Me.btnMath2Trans.Text = "Transform..."
        '
        'btnMath2Devide
        '
        Me.btnMath2Devide.Location = New System.Drawing.Point(341, 152)
        Me.btnMath2Devide.Size = New System.Drawing.Size(96, 20)
        Me.btnMath2Devide.Text = "First / Second"
        '
        'btnMath2Multiply
        '
        Me.btnMath2Multiply.Location = New System.Drawing.Point(237, 152)
        Me.btnMath2Multiply.Size = New System.Drawing.Size(96, 20)
        Me.btnMath2Multiply.Text = "First * Second"
        '
        'btnMath2Subtract
        '
        Me.btnMath2Subtract.Location = New System.Drawing.Point(133, 152)
        Me.btnMath2Subtract.Size = New System.Drawing.Size(96, 20)
        Me.btnMath2Subtract.Text = "First - Second"
        '
        'btnMath2Add
        '
        Me.btnMath2Add.Location = New System.Drawing.Point(29, 152)
        Me.btnMath2Add.Size = New System.Drawing.Size(96, 20)
        Me.btnMath2Add.Text = "First + Second"
        '
        'rbFile2Reflectance
        '
        Me.rbFile2Reflectance.Location = New System.Drawing.Point(320, 8)
        Me.rbFile2Reflectance.Size = New System.Drawing.Size(144, 20)
        Me.rbFile2Reflectance.Text = "use ChB/ChA"
        '
        'rbFile2Reference
        '
        Me.rbFile2Reference.Location = New System.Drawing.Point(176, 8)
        Me.rbFile2Reference.Size = New System.Drawing.Size(136, 20)
        Me.rbFile2Reference.Text = "use ChA data"
        '
        'rbFile2Raw
        '
        Me.rbFile2Raw.Location = New System.Drawing.Point(56, 8)
        Me.rbFile2Raw.Size = New System.Drawing.Size(104, 20)
        Me.rbFile2Raw.Text = "use ChB data"
        '
        'btnSelect2
        '
        Me.btnSelect2.Location = New System.Drawing.Point(472, 81)
        Me.btnSelect2.Text = "Select"
        '
        'tbFile2
        '
        Me.tbFile2.Enabled = False
        Me.tbFile2.Location = New System.Drawing.Point(104, 80)
        Me.tbFile2.ReadOnly = True
        Me.tbFile2.Size = New System.Drawing.Size(256, 22)
        Me.tbFile2.Text = ""
        '
        'lblMath2File2
        '
        Me.lblMath2File2.Location = New System.Drawing.Point(8, 81)
        Me.lblMath2File2.Size = New System.Drawing.Size(88, 20)
        Me.lblMath2File2.Text = "Second buffer:"
        Me.lblMath2File2.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'rbFile1Reflectance
        '
        Me.rbFile1Reflectance.Location = New System.Drawing.Point(320, 8)
        Me.rbFile1Reflectance.Size = New System.Drawing.Size(144, 20)
        Me.rbFile1Reflectance.Text = "use ChB/ChA"
        '
        'rbFile1Reference
        '
        Me.rbFile1Reference.Location = New System.Drawing.Point(176, 8)
        Me.rbFile1Reference.Size = New System.Drawing.Size(136, 20)
        Me.rbFile1Reference.Text = "use ChA data"
        '
        'rbFile1Raw
        '
        Me.rbFile1Raw.Location = New System.Drawing.Point(56, 8)
        Me.rbFile1Raw.Size = New System.Drawing.Size(104, 20)
        Me.rbFile1Raw.Text = "use ChB data"
        '
        'btnSelect1
        '
        Me.btnSelect1.Location = New System.Drawing.Point(472, 9)
        Me.btnSelect1.Text = "Select"
        '
        'tbFile1
        '
        Me.tbFile1.Enabled = False
        Me.tbFile1.Location = New System.Drawing.Point(104, 8)
        Me.tbFile1.ReadOnly = True
        Me.tbFile1.Size = New System.Drawing.Size(256, 22)
        Me.tbFile1.Text = ""
        '
        'lblMath2File1
        '
        Me.lblMath2File1.Location = New System.Drawing.Point(8, 9)
        Me.lblMath2File1.Size = New System.Drawing.Size(72, 20)
        Me.lblMath2File1.Text = "First buffer:"
        Me.lblMath2File1.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'pnlFile2
        '
        Me.pnlFile2.Controls.Add(Me.rbFile2Raw)
        Me.pnlFile2.Controls.Add(Me.rbFile2Reference)
        Me.pnlFile2.Controls.Add(Me.rbFile2Reflectance)
        Me.pnlFile2.Location = New System.Drawing.Point(8, 104)
        Me.pnlFile2.Size = New System.Drawing.Size(536, 40)
        '
        'pnlFile1
        '
        Me.pnlFile1.Controls.Add(Me.rbFile1Raw)
        Me.pnlFile1.Controls.Add(Me.rbFile1Reference)
        Me.pnlFile1.Controls.Add(Me.rbFile1Reflectance)
        Me.pnlFile1.Location = New System.Drawing.Point(8, 32)
        Me.pnlFile1.Size = New System.Drawing.Size(536, 40)
        '
        'udFirstBuf
        '
        Me.udFirstBuf.Location = New System.Drawing.Point(376, 9)
        Me.udFirstBuf.Maximum = New Decimal(New Integer() {2000, 0, 0, 0})
        Me.udFirstBuf.Size = New System.Drawing.Size(80, 20)
        '
        'udSecondBuf
        '
        Me.udSecondBuf.Location = New System.Drawing.Point(376, 80)
        Me.udSecondBuf.Maximum = New Decimal(New Integer() {2000, 0, 0, 0})
        Me.udSecondBuf.Size = New System.Drawing.Size(80, 20)
        '
        'BiFileMathDlg
        '
        Me.ClientSize = New System.Drawing.Size(554, 216)
        Me.Controls.Add(Me.lblMath2File1)
        Me.Controls.Add(Me.tbFile1)
        Me.Controls.Add(Me.udFirstBuf)
        Me.Controls.Add(Me.btnSelect1)
        Me.Controls.Add(Me.pnlFile1)
        Me.Controls.Add(Me.lblMath2File2)
        Me.Controls.Add(Me.tbFile2)
        Me.Controls.Add(Me.udSecondBuf)
        Me.Controls.Add(Me.btnSelect2)
        Me.Controls.Add(Me.pnlFile2)
        Me.Controls.Add(Me.btnMath2Add)
        Me.Controls.Add(Me.btnMath2Subtract)
        Me.Controls.Add(Me.btnMath2Multiply)
        Me.Controls.Add(Me.btnMath2Devide)
        Me.Controls.Add(Me.btnMath2Trans)
        Me.Controls.Add(Me.btnMath2Cancel)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Text = "Math Operations on Two Buffers"

    End Sub

    Friend WithEvents btnMath2Cancel As System.Windows.Forms.Button
    Friend WithEvents btnMath2Trans As System.Windows.Forms.Button
    Friend WithEvents btnMath2Devide As System.Windows.Forms.Button
    Friend WithEvents btnMath2Multiply As System.Windows.Forms.Button
    Friend WithEvents btnMath2Subtract As System.Windows.Forms.Button
    Friend WithEvents btnMath2Add As System.Windows.Forms.Button
    Friend WithEvents rbFile2Reference As System.Windows.Forms.RadioButton
    Friend WithEvents rbFile2Raw As System.Windows.Forms.RadioButton
    Friend WithEvents tbFile2 As System.Windows.Forms.TextBox
    Friend WithEvents lblMath2File2 As System.Windows.Forms.Label
    Friend WithEvents rbFile1Reference As System.Windows.Forms.RadioButton
    Friend WithEvents rbFile1Raw As System.Windows.Forms.RadioButton
    Friend WithEvents tbFile1 As System.Windows.Forms.TextBox
    Friend WithEvents lblMath2File1 As System.Windows.Forms.Label
    Friend WithEvents rbFile2Reflectance As System.Windows.Forms.RadioButton
    Friend WithEvents rbFile1Reflectance As System.Windows.Forms.RadioButton
    Friend WithEvents pnlFile2 As System.Windows.Forms.Panel
    Friend WithEvents pnlFile1 As System.Windows.Forms.Panel
    Friend WithEvents btnSelect2 As System.Windows.Forms.Button
    Friend WithEvents btnSelect1 As System.Windows.Forms.Button
    Friend WithEvents udFirstBuf As System.Windows.Forms.NumericUpDown
    Friend WithEvents udSecondBuf As System.Windows.Forms.NumericUpDown
End Class
End Namespace
