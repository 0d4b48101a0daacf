Namespace UsDcCfv1_6
Partial Class PrefsDlg
    Inherits System.Windows.Forms.Form
    Friend WithEvents rbOneScan As System.Windows.Forms.RadioButton
    Friend WithEvents rbAutoScan As System.Windows.Forms.RadioButton
    Friend WithEvents lblAutoScanInterval As System.Windows.Forms.Label
    Friend WithEvents udAutoScanInterval As System.Windows.Forms.NumericUpDown
    Friend WithEvents gbScanComponents As OpenNETCF.Windows.Forms.GroupBox
    Friend WithEvents cbxAutoExposure As System.Windows.Forms.CheckBox
    Friend WithEvents lblITTestLevel As System.Windows.Forms.Label
    Friend WithEvents udITLevel As System.Windows.Forms.NumericUpDown
    Friend WithEvents cbxCollectScan As System.Windows.Forms.CheckBox
    Friend WithEvents cbxVisualizeScan As System.Windows.Forms.CheckBox
    Friend WithEvents cbxStoreScan As System.Windows.Forms.CheckBox
    Friend WithEvents lblFilePrefix As System.Windows.Forms.Label
    Friend WithEvents tbxFilePrefix As OpenNETCF.Windows.Forms.TextBoxEx
    Friend WithEvents lblFileIndex As System.Windows.Forms.Label
    Friend WithEvents udFileIndex As System.Windows.Forms.NumericUpDown
    Friend WithEvents cbxTransmitScan As System.Windows.Forms.CheckBox
    Friend WithEvents lblRemoteIP As System.Windows.Forms.Label
    Friend WithEvents tbxRemoteIP As OpenNETCF.Windows.Forms.TextBoxEx
    Friend WithEvents gbxOutTrigger As OpenNETCF.Windows.Forms.GroupBox
    Friend WithEvents rbHiAuto As System.Windows.Forms.RadioButton
    Friend WithEvents rbLoAuto As System.Windows.Forms.RadioButton
    Friend WithEvents rbHiPulse As System.Windows.Forms.RadioButton
    Friend WithEvents rbLoPulse As System.Windows.Forms.RadioButton
    Friend WithEvents lblITime As System.Windows.Forms.Label
    Friend WithEvents udITime As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblSPA As System.Windows.Forms.Label
    Friend WithEvents udSPA As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblDefaultDataDirectory As System.Windows.Forms.Label
    Friend WithEvents udDefaultDataDirectory As System.Windows.Forms.DomainUpDown
    Friend WithEvents btnDefaultDataDirectory As System.Windows.Forms.Button
    Friend WithEvents btnPrefsOK As System.Windows.Forms.Button
    Friend WithEvents btnPrefsCancel As System.Windows.Forms.Button
    Friend WithEvents ckbxNotOverlay As System.Windows.Forms.CheckBox

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        MyBase.Dispose(Disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(PrefsDlg))
        Me.rbOneScan = New System.Windows.Forms.RadioButton
        Me.rbAutoScan = New System.Windows.Forms.RadioButton
        Me.lblAutoScanInterval = New System.Windows.Forms.Label
        Me.udAutoScanInterval = New System.Windows.Forms.NumericUpDown
        Me.gbScanComponents = New OpenNETCF.Windows.Forms.GroupBox
        Me.cbxAutoExposure = New System.Windows.Forms.CheckBox
        Me.lblITTestLevel = New System.Windows.Forms.Label
        Me.udITLevel = New System.Windows.Forms.NumericUpDown
        Me.cbxCollectScan = New System.Windows.Forms.CheckBox
        Me.cbxVisualizeScan = New System.Windows.Forms.CheckBox
        Me.ckbxNotOverlay = New System.Windows.Forms.CheckBox
        Me.cbxStoreScan = New System.Windows.Forms.CheckBox
        Me.lblFilePrefix = New System.Windows.Forms.Label
        Me.tbxFilePrefix = New OpenNETCF.Windows.Forms.TextBoxEx
        Me.lblFileIndex = New System.Windows.Forms.Label
        Me.udFileIndex = New System.Windows.Forms.NumericUpDown
        Me.cbxTransmitScan = New System.Windows.Forms.CheckBox
        Me.lblRemoteIP = New System.Windows.Forms.Label
        Me.tbxRemoteIP = New OpenNETCF.Windows.Forms.TextBoxEx
        Me.gbxOutTrigger = New OpenNETCF.Windows.Forms.GroupBox
        Me.rbHiAuto = New System.Windows.Forms.RadioButton
        Me.rbLoAuto = New System.Windows.Forms.RadioButton
        Me.rbHiPulse = New System.Windows.Forms.RadioButton
        Me.rbLoPulse = New System.Windows.Forms.RadioButton
        Me.lblITime = New System.Windows.Forms.Label
        Me.udITime = New System.Windows.Forms.NumericUpDown
        Me.lblSPA = New System.Windows.Forms.Label
        Me.udSPA = New System.Windows.Forms.NumericUpDown
        Me.lblDefaultDataDirectory = New System.Windows.Forms.Label
        Me.udDefaultDataDirectory = New System.Windows.Forms.DomainUpDown
        Me.btnDefaultDataDirectory = New System.Windows.Forms.Button
        Me.btnPrefsOK = New System.Windows.Forms.Button
        Me.btnPrefsCancel = New System.Windows.Forms.Button
        '
        'rbOneScan
        '
        Me.rbOneScan.Location = New System.Drawing.Point(16, 24)
        Me.rbOneScan.Size = New System.Drawing.Size(184, 20)
        Me.rbOneScan.Text = "Scan button does one scan"
        '
        'rbAutoScan
        '
        Me.rbAutoScan.Location = New System.Drawing.Point(16, 64)
        Me.rbAutoScan.Size = New System.Drawing.Size(240, 20)
        Me.rbAutoScan.Text = "Scan button toggles AutoScan on / off"
        '
        'lblAutoScanInterval
        '
        Me.lblAutoScanInterval.Location = New System.Drawing.Point(296, 66)
        Me.lblAutoScanInterval.Size = New System.Drawing.Size(168, 16)
        Me.lblAutoScanInterval.Text = "AutoScan interval (seconds)"
        '
        'udAutoScanInterval
        '
        Me.udAutoScanInterval.Location = New System.Drawing.Point(472, 64)
        Me.udAutoScanInterval.Maximum = New Decimal(New Integer() {65000, 0, 0, 0})
        '
        'gbScanComponents
        '
        Me.gbScanComponents.Controls.Add(Me.cbxAutoExposure)
        Me.gbScanComponents.Controls.Add(Me.lblITTestLevel)
        Me.gbScanComponents.Controls.Add(Me.udITLevel)
        Me.gbScanComponents.Controls.Add(Me.cbxCollectScan)
        Me.gbScanComponents.Controls.Add(Me.cbxVisualizeScan)
        Me.gbScanComponents.Controls.Add(Me.ckbxNotOverlay)
        Me.gbScanComponents.Controls.Add(Me.cbxStoreScan)
        Me.gbScanComponents.Controls.Add(Me.lblFilePrefix)
        Me.gbScanComponents.Controls.Add(Me.tbxFilePrefix)
        Me.gbScanComponents.Controls.Add(Me.lblFileIndex)
        Me.gbScanComponents.Controls.Add(Me.udFileIndex)
        Me.gbScanComponents.Controls.Add(Me.cbxTransmitScan)
        Me.gbScanComponents.Controls.Add(Me.lblRemoteIP)
        Me.gbScanComponents.Controls.Add(Me.tbxRemoteIP)
        Me.gbScanComponents.Location = New System.Drawing.Point(8, 120)
        Me.gbScanComponents.Size = New System.Drawing.Size(616, 136)
        Me.gbScanComponents.Text = "Scan Components"
        '
        'cbxAutoExposure
        '
        Me.cbxAutoExposure.Location = New System.Drawing.Point(8, 16)
        Me.cbxAutoExposure.Size = New System.Drawing.Size(264, 20)
        Me.cbxAutoExposure.Text = "Perform AutoIntegration before Scan"
        '
        'lblITTestLevel
        '
        Me.lblITTestLevel.Location = New System.Drawing.Point(288, 16)
        Me.lblITTestLevel.Size = New System.Drawing.Size(176, 20)
        Me.lblITTestLevel.Text = "Desired percent of full scale"
        '
        'udITLevel
        '
        Me.udITLevel.Location = New System.Drawing.Point(464, 16)
        '
        'cbxCollectScan
        '
        Me.cbxCollectScan.AutoCheck = False
        Me.cbxCollectScan.Checked = True
        Me.cbxCollectScan.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbxCollectScan.Enabled = False
        Me.cbxCollectScan.Location = New System.Drawing.Point(8, 40)
        Me.cbxCollectScan.Size = New System.Drawing.Size(264, 20)
        Me.cbxCollectScan.Text = "Collect Scan (add to buffer table)"
        '
        'cbxVisualizeScan
        '
        Me.cbxVisualizeScan.Location = New System.Drawing.Point(8, 64)
        Me.cbxVisualizeScan.Size = New System.Drawing.Size(264, 20)
        Me.cbxVisualizeScan.Text = "Visualize (Graph) Scan"
        '
        'ckbxNotOverlay
        '
        Me.ckbxNotOverlay.Location = New System.Drawing.Point(288, 64)
        Me.ckbxNotOverlay.Size = New System.Drawing.Size(224, 20)
        Me.ckbxNotOverlay.Text = "Do not overlay graphs"
        '
        'cbxStoreScan
        '
        Me.cbxStoreScan.Location = New System.Drawing.Point(8, 88)
        Me.cbxStoreScan.Size = New System.Drawing.Size(264, 20)
        Me.cbxStoreScan.Text = "AutoSave Scan to file"
        '
        'lblFilePrefix
        '
        Me.lblFilePrefix.Location = New System.Drawing.Point(288, 88)
        Me.lblFilePrefix.Size = New System.Drawing.Size(64, 20)
        Me.lblFilePrefix.Text = "File prefix"
        '
        'tbxFilePrefix
        '
        Me.tbxFilePrefix.Location = New System.Drawing.Point(360, 88)
        Me.tbxFilePrefix.MaxLength = 10
        Me.tbxFilePrefix.Size = New System.Drawing.Size(64, 20)
        Me.tbxFilePrefix.Text = "pps"
        '
        'lblFileIndex
        '
        Me.lblFileIndex.Location = New System.Drawing.Point(440, 88)
        Me.lblFileIndex.Size = New System.Drawing.Size(96, 20)
        Me.lblFileIndex.Text = "Start at number"
        '
        'udFileIndex
        '
        Me.udFileIndex.Location = New System.Drawing.Point(544, 88)
        Me.udFileIndex.Maximum = New Decimal(New Integer() {99999, 0, 0, 0})
        Me.udFileIndex.Size = New System.Drawing.Size(64, 20)
        Me.udFileIndex.Value = New Decimal(New Integer() {9998, 0, 0, 0})
        '
        'cbxTransmitScan
        '
        Me.cbxTransmitScan.Enabled = False
        Me.cbxTransmitScan.Location = New System.Drawing.Point(8, 112)
        Me.cbxTransmitScan.Size = New System.Drawing.Size(264, 20)
        Me.cbxTransmitScan.Text = "Transmit Scan to remote computer"
        Me.cbxTransmitScan.Visible = False
        '
        'lblRemoteIP
        '
        Me.lblRemoteIP.Location = New System.Drawing.Point(288, 112)
        Me.lblRemoteIP.Size = New System.Drawing.Size(168, 20)
        Me.lblRemoteIP.Text = "Remote computer IP address"
        Me.lblRemoteIP.Visible = False
        '
        'tbxRemoteIP
        '
        Me.tbxRemoteIP.Enabled = False
        Me.tbxRemoteIP.Location = New System.Drawing.Point(508, 112)
        Me.tbxRemoteIP.MaxLength = 50
        Me.tbxRemoteIP.Text = "203.0.113.127"
        Me.tbxRemoteIP.Visible = False
        '
        'gbxOutTrigger
        '
        Me.gbxOutTrigger.Controls.Add(Me.rbHiAuto)
        Me.gbxOutTrigger.Controls.Add(Me.rbLoAuto)
        Me.gbxOutTrigger.Controls.Add(Me.rbHiPulse)
        Me.gbxOutTrigger.Controls.Add(Me.rbLoPulse)
        Me.gbxOutTrigger.Location = New System.Drawing.Point(8, 264)
        Me.gbxOutTrigger.Size = New System.Drawing.Size(616, 64)
        Me.gbxOutTrigger.Text = "Output Trigger Action"
        '
        'rbHiAuto
        '
        Me.rbHiAuto.Location = New System.Drawing.Point(8, 16)
        Me.rbHiAuto.Size = New System.Drawing.Size(264, 20)
        Me.rbHiAuto.Text = "High while AutoScan enabled"
        '
        'rbLoAuto
        '
        Me.rbLoAuto.Location = New System.Drawing.Point(280, 16)
        Me.rbLoAuto.Size = New System.Drawing.Size(304, 20)
        Me.rbLoAuto.Text = "Low while AutoScan enabled"
        '
        'rbHiPulse
        '
        Me.rbHiPulse.Location = New System.Drawing.Point(8, 40)
        Me.rbHiPulse.Size = New System.Drawing.Size(264, 20)
        Me.rbHiPulse.Text = "Pulse high at Scan start"
        '
        'rbLoPulse
        '
        Me.rbLoPulse.Location = New System.Drawing.Point(280, 40)
        Me.rbLoPulse.Size = New System.Drawing.Size(304, 20)
        Me.rbLoPulse.Text = "Pulse low at Scan start"
        '
        'lblITime
        '
        Me.lblITime.Location = New System.Drawing.Point(8, 336)
        Me.lblITime.Size = New System.Drawing.Size(128, 20)
        Me.lblITime.Text = "Integration Time (ms)"
        '
        'udITime
        '
        Me.udITime.Location = New System.Drawing.Point(144, 336)
        Me.udITime.Maximum = New Decimal(New Integer() {3277, 0, 0, 0})
        Me.udITime.Minimum = New Decimal(New Integer() {4, 0, 0, 0})
        Me.udITime.Value = New Decimal(New Integer() {4, 0, 0, 0})
        '
        'lblSPA
        '
        Me.lblSPA.Location = New System.Drawing.Point(304, 336)
        Me.lblSPA.Size = New System.Drawing.Size(112, 20)
        Me.lblSPA.Text = "Scans to Average"
        '
        'udSPA
        '
        Me.udSPA.Location = New System.Drawing.Point(444, 336)
        Me.udSPA.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.udSPA.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.udSPA.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'lblDefaultDataDirectory
        '
        Me.lblDefaultDataDirectory.Location = New System.Drawing.Point(8, 360)
        Me.lblDefaultDataDirectory.Size = New System.Drawing.Size(176, 20)
        Me.lblDefaultDataDirectory.Text = "Default data directory and file"
        '
        'udDefaultDataDirectory
        '
        Me.udDefaultDataDirectory.Location = New System.Drawing.Point(192, 360)
        Me.udDefaultDataDirectory.Size = New System.Drawing.Size(352, 20)
        Me.udDefaultDataDirectory.Text = "\FlashFX Disk\UsDcCfv1_0\DATA\Default.spu"
        '
        'btnDefaultDataDirectory
        '
        Me.btnDefaultDataDirectory.Location = New System.Drawing.Point(552, 360)
        Me.btnDefaultDataDirectory.Size = New System.Drawing.Size(75, 23)
        Me.btnDefaultDataDirectory.Text = "Browse..."
        '
        'btnPrefsOK
        '
        Me.btnPrefsOK.Location = New System.Drawing.Point(236, 392)
        Me.btnPrefsOK.Size = New System.Drawing.Size(75, 23)
        Me.btnPrefsOK.Text = "OK"
        '
        'btnPrefsCancel
        '
        Me.btnPrefsCancel.Location = New System.Drawing.Point(324, 392)
        Me.btnPrefsCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnPrefsCancel.Text = "Cancel"
        '
        'PrefsDlg
        '
        Me.ClientSize = New System.Drawing.Size(636, 424)
        Me.Controls.Add(Me.rbOneScan)
        Me.Controls.Add(Me.rbAutoScan)
        Me.Controls.Add(Me.lblAutoScanInterval)
        Me.Controls.Add(Me.udAutoScanInterval)
        Me.Controls.Add(Me.gbScanComponents)
        Me.Controls.Add(Me.gbxOutTrigger)
        Me.Controls.Add(Me.lblITime)
        Me.Controls.Add(Me.udITime)
        Me.Controls.Add(Me.lblSPA)
        Me.Controls.Add(Me.udSPA)
        Me.Controls.Add(Me.lblDefaultDataDirectory)
        Me.Controls.Add(Me.udDefaultDataDirectory)
        Me.Controls.Add(Me.btnDefaultDataDirectory)
        Me.Controls.Add(Me.btnPrefsOK)
        Me.Controls.Add(Me.btnPrefsCancel)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Text = "Setup Scan Preferences"

    End Sub

End Class
End Namespace
