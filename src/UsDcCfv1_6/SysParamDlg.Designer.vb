Namespace UsDcCfv1_6
Partial Class SysParamDlg
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents lblCoefA As System.Windows.Forms.Label
    Friend WithEvents tbCoefA As System.Windows.Forms.TextBox
    Friend WithEvents lblCoefB As System.Windows.Forms.Label
    Friend WithEvents tbCoefB As System.Windows.Forms.TextBox
    Friend WithEvents lblCoefC As System.Windows.Forms.Label
    Friend WithEvents tbCoefC As System.Windows.Forms.TextBox
    Friend WithEvents ckbxBeep As System.Windows.Forms.CheckBox
    Friend WithEvents ckbxDarkCorrection As System.Windows.Forms.CheckBox
    Friend WithEvents lblComPort As System.Windows.Forms.Label
    Friend WithEvents cbxComPort As System.Windows.Forms.ComboBox
    Friend WithEvents btnSysParamOK As System.Windows.Forms.Button
    Friend WithEvents btnSysParamCancel As System.Windows.Forms.Button
    Friend WithEvents lblCoefD As System.Windows.Forms.Label
    Friend WithEvents tbCoefD As System.Windows.Forms.TextBox
    Friend WithEvents lblCoefE As System.Windows.Forms.Label
    Friend WithEvents tbCoefE As System.Windows.Forms.TextBox
    Friend WithEvents lblCoefF As System.Windows.Forms.Label
    Friend WithEvents tbCoefF As System.Windows.Forms.TextBox
    Friend WithEvents lblChA As System.Windows.Forms.Label
    Friend WithEvents lblChB As System.Windows.Forms.Label
    Friend WithEvents ckbxBinInterp As System.Windows.Forms.CheckBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(SysParamDlg))
        Me.lblCoefA = New System.Windows.Forms.Label
        Me.tbCoefA = New System.Windows.Forms.TextBox
        Me.lblCoefB = New System.Windows.Forms.Label
        Me.tbCoefB = New System.Windows.Forms.TextBox
        Me.lblCoefC = New System.Windows.Forms.Label
        Me.tbCoefC = New System.Windows.Forms.TextBox
        Me.ckbxBeep = New System.Windows.Forms.CheckBox
        Me.ckbxDarkCorrection = New System.Windows.Forms.CheckBox
        Me.lblComPort = New System.Windows.Forms.Label
        Me.cbxComPort = New System.Windows.Forms.ComboBox
        Me.btnSysParamOK = New System.Windows.Forms.Button
        Me.btnSysParamCancel = New System.Windows.Forms.Button
        Me.lblCoefD = New System.Windows.Forms.Label
        Me.tbCoefD = New System.Windows.Forms.TextBox
        Me.lblCoefE = New System.Windows.Forms.Label
        Me.tbCoefE = New System.Windows.Forms.TextBox
        Me.lblCoefF = New System.Windows.Forms.Label
        Me.tbCoefF = New System.Windows.Forms.TextBox
        Me.lblChA = New System.Windows.Forms.Label
        Me.lblChB = New System.Windows.Forms.Label
        Me.ckbxBinInterp = New System.Windows.Forms.CheckBox
        '
        'lblCoefA
        '
        Me.lblCoefA.Location = New System.Drawing.Point(32, 24)
        Me.lblCoefA.Text = "Coefficient A"
        '
        'tbCoefA
        '
        Me.tbCoefA.Location = New System.Drawing.Point(144, 24)
        Me.tbCoefA.Size = New System.Drawing.Size(144, 22)
        Me.tbCoefA.Text = "coefA"
        '
        'lblCoefB
        '
        Me.lblCoefB.Location = New System.Drawing.Point(32, 48)
        Me.lblCoefB.Text = "Coefficient B"
        '
        'tbCoefB
        '
        Me.tbCoefB.Location = New System.Drawing.Point(144, 48)
        Me.tbCoefB.Size = New System.Drawing.Size(144, 22)
        Me.tbCoefB.Text = "coefB"
        '
        'lblCoefC
        '
        Me.lblCoefC.Location = New System.Drawing.Point(32, 72)
        Me.lblCoefC.Text = "Coefficient C"
        '
        'tbCoefC
        '
        Me.tbCoefC.Location = New System.Drawing.Point(144, 72)
        Me.tbCoefC.Size = New System.Drawing.Size(144, 22)
        Me.tbCoefC.Text = "coefC"
        '
        'ckbxBeep
        '
        Me.ckbxBeep.Location = New System.Drawing.Point(8, 192)
        Me.ckbxBeep.Text = "Beep on"
        '
        'ckbxDarkCorrection
        '
        Me.ckbxDarkCorrection.Location = New System.Drawing.Point(8, 216)
        Me.ckbxDarkCorrection.Size = New System.Drawing.Size(208, 20)
        Me.ckbxDarkCorrection.Text = "Dark current correction on"
        '
        'lblComPort
        '
        Me.lblComPort.Location = New System.Drawing.Point(8, 248)
        Me.lblComPort.Size = New System.Drawing.Size(104, 20)
        Me.lblComPort.Text = "Serial port"
        '
        'cbxComPort
        '
        Me.cbxComPort.Location = New System.Drawing.Point(128, 248)
        Me.cbxComPort.Size = New System.Drawing.Size(176, 22)
        '
        'btnSysParamOK
        '
        Me.btnSysParamOK.Location = New System.Drawing.Point(72, 328)
        Me.btnSysParamOK.Text = "OK"
        '
        'btnSysParamCancel
        '
        Me.btnSysParamCancel.Location = New System.Drawing.Point(168, 328)
        Me.btnSysParamCancel.Text = "Cancel"
        '
        'lblCoefD
        '
        Me.lblCoefD.Location = New System.Drawing.Point(32, 120)
        Me.lblCoefD.Text = "Coefficient D"
        '
        'tbCoefD
        '
        Me.tbCoefD.Location = New System.Drawing.Point(144, 120)
        Me.tbCoefD.Size = New System.Drawing.Size(144, 22)
        Me.tbCoefD.Text = "coefD"
        '
        'lblCoefE
        '
        Me.lblCoefE.Location = New System.Drawing.Point(32, 144)
        Me.lblCoefE.Text = "Coefficient E"
        '
        'tbCoefE
        '
        Me.tbCoefE.Location = New System.Drawing.Point(144, 144)
        Me.tbCoefE.Size = New System.Drawing.Size(144, 22)
        Me.tbCoefE.Text = "coefE"
        '
        'lblCoefF
        '
        Me.lblCoefF.Location = New System.Drawing.Point(32, 168)
        Me.lblCoefF.Text = "Coefficient F"
        '
        'tbCoefF
        '
        Me.tbCoefF.Location = New System.Drawing.Point(144, 168)
        Me.tbCoefF.Size = New System.Drawing.Size(144, 22)
        Me.tbCoefF.Text = "coefF"
        '
        'lblChA
        '
        Me.lblChA.Location = New System.Drawing.Point(8, 8)
        Me.lblChA.Size = New System.Drawing.Size(100, 16)
        Me.lblChA.Text = "ChA"
        '
        'lblChB
        '
        Me.lblChB.Location = New System.Drawing.Point(8, 96)
        Me.lblChB.Text = "ChB"
        '
        'ckbxBinInterp
        '
        Me.ckbxBinInterp.Location = New System.Drawing.Point(8, 288)
        Me.ckbxBinInterp.Size = New System.Drawing.Size(184, 20)
        Me.ckbxBinInterp.Text = "enable bin interpolation"
        Me.ckbxBinInterp.Visible = False
        '
        'SysParamDlg
        '
        Me.ClientSize = New System.Drawing.Size(314, 352)
        Me.Controls.Add(Me.ckbxBinInterp)
        Me.Controls.Add(Me.lblChA)
        Me.Controls.Add(Me.lblCoefA)
        Me.Controls.Add(Me.tbCoefA)
        Me.Controls.Add(Me.lblCoefB)
        Me.Controls.Add(Me.tbCoefB)
        Me.Controls.Add(Me.lblCoefC)
        Me.Controls.Add(Me.tbCoefC)
        Me.Controls.Add(Me.lblChB)
        Me.Controls.Add(Me.lblCoefD)
        Me.Controls.Add(Me.tbCoefD)
        Me.Controls.Add(Me.lblCoefE)
        Me.Controls.Add(Me.tbCoefE)
        Me.Controls.Add(Me.lblCoefF)
        Me.Controls.Add(Me.tbCoefF)
        Me.Controls.Add(Me.ckbxBeep)
        Me.Controls.Add(Me.ckbxDarkCorrection)
        Me.Controls.Add(Me.lblComPort)
        Me.Controls.Add(Me.cbxComPort)
        Me.Controls.Add(Me.btnSysParamOK)
        Me.Controls.Add(Me.btnSysParamCancel)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Text = "System Parameters"

    End Sub

#End Region

End Class
End Namespace
