Namespace UsDcCfv1_6
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Gps_PT_Frm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Gps_PT_Frm))
        Me.lblGpsPort = New System.Windows.Forms.Label
        Me.ComboPort = New System.Windows.Forms.ComboBox
        Me.lblGpsBaud = New System.Windows.Forms.Label
        Me.ComboBaud = New System.Windows.Forms.ComboBox
        Me.lblAltitude = New System.Windows.Forms.Label
        Me.ComboAltUnits = New System.Windows.Forms.ComboBox
        Me.lblLatFormat = New System.Windows.Forms.Label
        Me.ComboLatLonFormat = New System.Windows.Forms.ComboBox
        Me.cmdOpen = New System.Windows.Forms.Button
        Me.cmdClose = New System.Windows.Forms.Button
        Me.lblFixStatus = New System.Windows.Forms.Label
        Me.tbxFixStatus = New System.Windows.Forms.TextBox
        Me.lblFixTime = New System.Windows.Forms.Label
        Me.tbxFixTime = New System.Windows.Forms.TextBox
        Me.lblLat = New System.Windows.Forms.Label
        Me.tbxLat = New System.Windows.Forms.TextBox
        Me.lblLon = New System.Windows.Forms.Label
        Me.tbxLon = New System.Windows.Forms.TextBox
        Me.lblAlt = New System.Windows.Forms.Label
        Me.tbxAlt = New System.Windows.Forms.TextBox
        Me.SatPicture = New System.Windows.Forms.Panel
        Me.pnlSat = New System.Windows.Forms.Panel
        Me.lblSNR = New System.Windows.Forms.Label
        Me.pnlFixClor = New System.Windows.Forms.Panel
        Me.lblFixColor = New System.Windows.Forms.Label
        Me.pnlUnFixColor = New System.Windows.Forms.Panel
        Me.lblUnFixColor = New System.Windows.Forms.Label
        Me.ckbxSync = New System.Windows.Forms.CheckBox
        Me.ckbxLogGps = New System.Windows.Forms.CheckBox
        Me.SuspendLayout()
        '
        'lblGpsPort
        '
        Me.lblGpsPort.Location = New System.Drawing.Point(3, 0)
        Me.lblGpsPort.Name = "lblGpsPort"
        Me.lblGpsPort.Size = New System.Drawing.Size(103, 20)
        Me.lblGpsPort.Text = "Port"
        '
        'ComboPort
        '
        Me.ComboPort.Location = New System.Drawing.Point(111, 0)
        Me.ComboPort.Name = "ComboPort"
        Me.ComboPort.Size = New System.Drawing.Size(100, 23)
        Me.ComboPort.TabIndex = 0
        '
        'lblGpsBaud
        '
        Me.lblGpsBaud.Location = New System.Drawing.Point(3, 26)
        Me.lblGpsBaud.Name = "lblGpsBaud"
        Me.lblGpsBaud.Size = New System.Drawing.Size(103, 20)
        Me.lblGpsBaud.Text = "Baud"
        '
        'ComboBaud
        '
        Me.ComboBaud.Items.Add("<auto>")
        Me.ComboBaud.Items.Add("4800")
        Me.ComboBaud.Items.Add("9600")
        Me.ComboBaud.Items.Add("38400")
        Me.ComboBaud.Location = New System.Drawing.Point(111, 25)
        Me.ComboBaud.Name = "ComboBaud"
        Me.ComboBaud.Size = New System.Drawing.Size(100, 23)
        Me.ComboBaud.TabIndex = 1
        '
        'lblAltitude
        '
        Me.lblAltitude.Location = New System.Drawing.Point(3, 78)
        Me.lblAltitude.Name = "lblAltitude"
        Me.lblAltitude.Size = New System.Drawing.Size(103, 20)
        Me.lblAltitude.Text = "Elevation units"
        '
        'ComboAltUnits
        '
        Me.ComboAltUnits.Items.Add("meters")
        Me.ComboAltUnits.Items.Add("feet")
        Me.ComboAltUnits.Location = New System.Drawing.Point(111, 78)
        Me.ComboAltUnits.Name = "ComboAltUnits"
        Me.ComboAltUnits.Size = New System.Drawing.Size(100, 23)
        Me.ComboAltUnits.TabIndex = 3
        '
        'lblLatFormat
        '
        Me.lblLatFormat.Location = New System.Drawing.Point(3, 55)
        Me.lblLatFormat.Name = "lblLatFormat"
        Me.lblLatFormat.Size = New System.Drawing.Size(103, 20)
        Me.lblLatFormat.Text = "Lat/Lon format"
        '
        'ComboLatLonFormat
        '
        Me.ComboLatLonFormat.Items.Add("dd.mm.mmmm")
        Me.ComboLatLonFormat.Items.Add("dd.dddddd")
        Me.ComboLatLonFormat.Items.Add("dd.mm ss.ssss")
        Me.ComboLatLonFormat.Location = New System.Drawing.Point(111, 52)
        Me.ComboLatLonFormat.Name = "ComboLatLonFormat"
        Me.ComboLatLonFormat.Size = New System.Drawing.Size(100, 23)
        Me.ComboLatLonFormat.TabIndex = 2
        '
        'cmdOpen
        '
        Me.cmdOpen.Location = New System.Drawing.Point(24, 124)
        Me.cmdOpen.Name = "cmdOpen"
        Me.cmdOpen.Size = New System.Drawing.Size(175, 30)
        Me.cmdOpen.TabIndex = 9
        Me.cmdOpen.Text = "Connect to GPS"
        '
        'cmdClose
        '
        Me.cmdClose.Location = New System.Drawing.Point(24, 160)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(175, 31)
        Me.cmdClose.TabIndex = 10
        Me.cmdClose.Text = "Disconnect from GPS"
        '
        'lblFixStatus
        '
        Me.lblFixStatus.Location = New System.Drawing.Point(248, 0)
        Me.lblFixStatus.Name = "lblFixStatus"
        Me.lblFixStatus.Size = New System.Drawing.Size(100, 20)
        Me.lblFixStatus.Text = "Fix status"
        Me.lblFixStatus.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'tbxFixStatus
        '
        Me.tbxFixStatus.BackColor = System.Drawing.Color.Lime
        Me.tbxFixStatus.Location = New System.Drawing.Point(354, 0)
        Me.tbxFixStatus.Name = "tbxFixStatus"
        Me.tbxFixStatus.ReadOnly = True
        Me.tbxFixStatus.Size = New System.Drawing.Size(277, 23)
        Me.tbxFixStatus.TabIndex = 4
        '
        'lblFixTime
        '
        Me.lblFixTime.Location = New System.Drawing.Point(248, 29)
        Me.lblFixTime.Name = "lblFixTime"
        Me.lblFixTime.Size = New System.Drawing.Size(100, 20)
        Me.lblFixTime.Text = "Last updated"
        Me.lblFixTime.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'tbxFixTime
        '
        Me.tbxFixTime.BackColor = System.Drawing.Color.Lime
        Me.tbxFixTime.Location = New System.Drawing.Point(354, 25)
        Me.tbxFixTime.Name = "tbxFixTime"
        Me.tbxFixTime.ReadOnly = True
        Me.tbxFixTime.Size = New System.Drawing.Size(277, 23)
        Me.tbxFixTime.TabIndex = 5
        '
        'lblLat
        '
        Me.lblLat.Location = New System.Drawing.Point(248, 55)
        Me.lblLat.Name = "lblLat"
        Me.lblLat.Size = New System.Drawing.Size(100, 20)
        Me.lblLat.Text = "Latitude"
        Me.lblLat.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'tbxLat
        '
        Me.tbxLat.BackColor = System.Drawing.Color.Lime
        Me.tbxLat.Location = New System.Drawing.Point(354, 50)
        Me.tbxLat.Name = "tbxLat"
        Me.tbxLat.ReadOnly = True
        Me.tbxLat.Size = New System.Drawing.Size(277, 23)
        Me.tbxLat.TabIndex = 6
        '
        'lblLon
        '
        Me.lblLon.Location = New System.Drawing.Point(248, 78)
        Me.lblLon.Name = "lblLon"
        Me.lblLon.Size = New System.Drawing.Size(100, 20)
        Me.lblLon.Text = "Longitude"
        Me.lblLon.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'tbxLon
        '
        Me.tbxLon.BackColor = System.Drawing.Color.Lime
        Me.tbxLon.Location = New System.Drawing.Point(354, 75)
        Me.tbxLon.Name = "tbxLon"
        Me.tbxLon.ReadOnly = True
        Me.tbxLon.Size = New System.Drawing.Size(277, 23)
        Me.tbxLon.TabIndex = 7
        '
        'lblAlt
        '
        Me.lblAlt.Location = New System.Drawing.Point(248, 101)
        Me.lblAlt.Name = "lblAlt"
        Me.lblAlt.Size = New System.Drawing.Size(100, 20)
        Me.lblAlt.Text = "GPS elevation"
        Me.lblAlt.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'tbxAlt
        '
        Me.tbxAlt.BackColor = System.Drawing.Color.Lime
        Me.tbxAlt.Location = New System.Drawing.Point(354, 100)
        Me.tbxAlt.Name = "tbxAlt"
        Me.tbxAlt.ReadOnly = True
        Me.tbxAlt.Size = New System.Drawing.Size(104, 23)
        Me.tbxAlt.TabIndex = 8
        '
        'SatPicture
        '
        Me.SatPicture.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.SatPicture.Location = New System.Drawing.Point(11, 215)
        Me.SatPicture.Name = "SatPicture"
        Me.SatPicture.Size = New System.Drawing.Size(200, 200)
        Me.SatPicture.TabIndex = 13
        '
        'pnlSat
        '
        Me.pnlSat.BackColor = System.Drawing.Color.Yellow
        Me.pnlSat.Location = New System.Drawing.Point(217, 215)
        Me.pnlSat.Name = "pnlSat"
        Me.pnlSat.Size = New System.Drawing.Size(248, 167)
        '
        'lblSNR
        '
        Me.lblSNR.Location = New System.Drawing.Point(217, 385)
        Me.lblSNR.Name = "lblSNR"
        Me.lblSNR.Size = New System.Drawing.Size(248, 20)
        Me.lblSNR.Text = "Satellite Signal Strength"
        Me.lblSNR.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'pnlFixClor
        '
        Me.pnlFixClor.BackColor = System.Drawing.Color.LimeGreen
        Me.pnlFixClor.Location = New System.Drawing.Point(471, 226)
        Me.pnlFixClor.Name = "pnlFixClor"
        Me.pnlFixClor.Size = New System.Drawing.Size(20, 21)
        '
        'lblFixColor
        '
        Me.lblFixColor.Location = New System.Drawing.Point(497, 226)
        Me.lblFixColor.Name = "lblFixColor"
        Me.lblFixColor.Size = New System.Drawing.Size(134, 21)
        Me.lblFixColor.Text = "used in fix"
        '
        'pnlUnFixColor
        '
        Me.pnlUnFixColor.BackColor = System.Drawing.Color.DimGray
        Me.pnlUnFixColor.Location = New System.Drawing.Point(472, 261)
        Me.pnlUnFixColor.Name = "pnlUnFixColor"
        Me.pnlUnFixColor.Size = New System.Drawing.Size(19, 21)
        '
        'lblUnFixColor
        '
        Me.lblUnFixColor.Location = New System.Drawing.Point(497, 262)
        Me.lblUnFixColor.Name = "lblUnFixColor"
        Me.lblUnFixColor.Size = New System.Drawing.Size(100, 20)
        Me.lblUnFixColor.Text = "not used in fix"
        '
        'ckbxSync
        '
        Me.ckbxSync.Location = New System.Drawing.Point(354, 144)
        Me.ckbxSync.Name = "ckbxSync"
        Me.ckbxSync.Size = New System.Drawing.Size(277, 20)
        Me.ckbxSync.TabIndex = 11
        Me.ckbxSync.Text = "Sync UI with GPS (if within 15 minutes)"
        '
        'ckbxLogGps
        '
        Me.ckbxLogGps.Location = New System.Drawing.Point(354, 171)
        Me.ckbxLogGps.Name = "ckbxLogGps"
        Me.ckbxLogGps.Size = New System.Drawing.Size(277, 20)
        Me.ckbxLogGps.TabIndex = 12
        Me.ckbxLogGps.Text = "Write raw NMEA data to debug log"
        '
        'Gps_PT_Frm
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(634, 415)
        Me.Controls.Add(Me.ckbxLogGps)
        Me.Controls.Add(Me.ckbxSync)
        Me.Controls.Add(Me.lblUnFixColor)
        Me.Controls.Add(Me.pnlUnFixColor)
        Me.Controls.Add(Me.lblFixColor)
        Me.Controls.Add(Me.pnlFixClor)
        Me.Controls.Add(Me.lblSNR)
        Me.Controls.Add(Me.pnlSat)
        Me.Controls.Add(Me.SatPicture)
        Me.Controls.Add(Me.tbxAlt)
        Me.Controls.Add(Me.lblAlt)
        Me.Controls.Add(Me.tbxLon)
        Me.Controls.Add(Me.lblLon)
        Me.Controls.Add(Me.tbxLat)
        Me.Controls.Add(Me.lblLat)
        Me.Controls.Add(Me.tbxFixTime)
        Me.Controls.Add(Me.lblFixTime)
        Me.Controls.Add(Me.tbxFixStatus)
        Me.Controls.Add(Me.lblFixStatus)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.cmdOpen)
        Me.Controls.Add(Me.ComboLatLonFormat)
        Me.Controls.Add(Me.lblLatFormat)
        Me.Controls.Add(Me.ComboAltUnits)
        Me.Controls.Add(Me.lblAltitude)
        Me.Controls.Add(Me.ComboBaud)
        Me.Controls.Add(Me.lblGpsBaud)
        Me.Controls.Add(Me.ComboPort)
        Me.Controls.Add(Me.lblGpsPort)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Gps_PT_Frm"
        Me.Text = "GPS setup"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblGpsPort As System.Windows.Forms.Label
    Friend WithEvents ComboPort As System.Windows.Forms.ComboBox
    Friend WithEvents lblGpsBaud As System.Windows.Forms.Label
    Friend WithEvents ComboBaud As System.Windows.Forms.ComboBox
    Friend WithEvents lblAltitude As System.Windows.Forms.Label
    Friend WithEvents ComboAltUnits As System.Windows.Forms.ComboBox
    Friend WithEvents lblLatFormat As System.Windows.Forms.Label
    Friend WithEvents ComboLatLonFormat As System.Windows.Forms.ComboBox
    Friend WithEvents cmdOpen As System.Windows.Forms.Button
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents lblFixStatus As System.Windows.Forms.Label
    Friend WithEvents tbxFixStatus As System.Windows.Forms.TextBox
    Friend WithEvents lblFixTime As System.Windows.Forms.Label
    Friend WithEvents tbxFixTime As System.Windows.Forms.TextBox
    Friend WithEvents lblLat As System.Windows.Forms.Label
    Friend WithEvents tbxLat As System.Windows.Forms.TextBox
    Friend WithEvents lblLon As System.Windows.Forms.Label
    Friend WithEvents tbxLon As System.Windows.Forms.TextBox
    Friend WithEvents lblAlt As System.Windows.Forms.Label
    Friend WithEvents tbxAlt As System.Windows.Forms.TextBox

    Friend WithEvents SatPicture As System.Windows.Forms.Panel
    Friend WithEvents pnlSat As System.Windows.Forms.Panel

    Friend WithEvents lblSNR As System.Windows.Forms.Label
    Friend WithEvents pnlFixClor As System.Windows.Forms.Panel
    Friend WithEvents lblFixColor As System.Windows.Forms.Label
    Friend WithEvents pnlUnFixColor As System.Windows.Forms.Panel
    Friend WithEvents lblUnFixColor As System.Windows.Forms.Label
    Friend WithEvents ckbxSync As System.Windows.Forms.CheckBox
    Friend WithEvents ckbxLogGps As System.Windows.Forms.CheckBox
End Class
End Namespace
