Option Strict Off
Option Explicit On
Namespace UsDcCfv1_6
Partial Class Aboutform
#Region "Windows Form Designer generated code "
	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public WithEvents btnOK As System.Windows.Forms.Button
	Friend WithEvents lblAppName As System.Windows.Forms.Label
	Friend WithEvents lblAppVersion As System.Windows.Forms.Label
	Friend WithEvents lblCopyright As System.Windows.Forms.Label
	Friend WithEvents tbCompany As System.Windows.Forms.TextBox
	Friend WithEvents lblPhone As System.Windows.Forms.Label
	Friend WithEvents lblWebSuppurt As System.Windows.Forms.Label
	Friend WithEvents lblvertext As System.Windows.Forms.Label
	Friend WithEvents lblcrtext As System.Windows.Forms.Label
	Friend WithEvents pbAppIcon As System.Windows.Forms.PictureBox
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(Aboutform))
		Me.btnOK = New System.Windows.Forms.Button
		Me.lblAppName = New System.Windows.Forms.Label
		Me.lblAppVersion = New System.Windows.Forms.Label
		Me.lblCopyright = New System.Windows.Forms.Label
		Me.tbCompany = New System.Windows.Forms.TextBox
		Me.lblPhone = New System.Windows.Forms.Label
		Me.lblWebSuppurt = New System.Windows.Forms.Label
		Me.lblvertext = New System.Windows.Forms.Label
		Me.lblcrtext = New System.Windows.Forms.Label
		Me.pbAppIcon = New System.Windows.Forms.PictureBox
		Me.btnOK.Location = New System.Drawing.Point(400, 8)
		Me.btnOK.Size = New System.Drawing.Size(40, 24)
		Me.btnOK.Text = "OK"
		Me.lblAppName.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold)
		Me.lblAppName.Location = New System.Drawing.Point(8, 8)
		Me.lblAppName.Size = New System.Drawing.Size(344, 20)
		Me.lblAppName.Text = "appName"
		Me.lblAppName.TextAlign = System.Drawing.ContentAlignment.TopCenter
		Me.lblAppVersion.Location = New System.Drawing.Point(184, 32)
		Me.lblAppVersion.Size = New System.Drawing.Size(56, 16)
		Me.lblAppVersion.Text = "1.0.x.x"
		Me.lblCopyright.Location = New System.Drawing.Point(184, 48)
		Me.lblCopyright.Size = New System.Drawing.Size(160, 16)
		Me.lblCopyright.Text = "2005"
		Me.tbCompany.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
		Me.tbCompany.Location = New System.Drawing.Point(96, 96)
		Me.tbCompany.Multiline = True
		Me.tbCompany.ReadOnly = True
		Me.tbCompany.Size = New System.Drawing.Size(176, 64)
		Me.tbCompany.Text = "Sample Instruments           100 Main St, Ste 1 Springfield, XX, 00000"
		Me.lblPhone.Location = New System.Drawing.Point(8, 168)
		Me.lblPhone.Size = New System.Drawing.Size(344, 16)
		Me.lblPhone.Text = "1 555 010 0100"
		Me.lblPhone.TextAlign = System.Drawing.ContentAlignment.TopCenter
		Me.lblWebSuppurt.Location = New System.Drawing.Point(8, 192)
		Me.lblWebSuppurt.Size = New System.Drawing.Size(344, 16)
		Me.lblWebSuppurt.Text = "support@sampleinstruments.example"
		Me.lblWebSuppurt.TextAlign = System.Drawing.ContentAlignment.TopCenter
		Me.lblvertext.Location = New System.Drawing.Point(8, 32)
		Me.lblvertext.Size = New System.Drawing.Size(160, 16)
		Me.lblvertext.Text = "version"
		Me.lblvertext.TextAlign = System.Drawing.ContentAlignment.TopRight
		Me.lblcrtext.Location = New System.Drawing.Point(8, 48)
		Me.lblcrtext.Size = New System.Drawing.Size(160, 16)
		Me.lblcrtext.Text = "copyright"
		Me.lblcrtext.TextAlign = System.Drawing.ContentAlignment.TopRight
		Me.pbAppIcon.Image = CType(resources.GetObject("pbAppIcon.Image"), System.Drawing.Image)
		Me.pbAppIcon.Location = New System.Drawing.Point(320, 72)
		Me.pbAppIcon.Size = New System.Drawing.Size(100, 96)
		Me.pbAppIcon.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.ClientSize = New System.Drawing.Size(458, 232)
		Me.Controls.Add(btnOK)
		Me.Controls.Add(pbAppIcon)
		Me.Controls.Add(lblcrtext)
		Me.Controls.Add(lblvertext)
		Me.Controls.Add(lblWebSuppurt)
		Me.Controls.Add(lblPhone)
		Me.Controls.Add(tbCompany)
		Me.Controls.Add(lblCopyright)
		Me.Controls.Add(lblAppVersion)
		Me.Controls.Add(lblAppName)
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Location = New System.Drawing.Point(266, 140)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Text = "About UniSpecDC_NETCF"
	End Sub
#End Region 
End Class
End Namespace
