Namespace UsDcCfv1_6
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TransDlgForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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

    Public WithEvents CBox As System.Windows.Forms.TextBox
    Public WithEvents BBox As System.Windows.Forms.TextBox
    Public WithEvents ABox As System.Windows.Forms.TextBox
    Public WithEvents Label9 As System.Windows.Forms.Label
    Public WithEvents Label8 As System.Windows.Forms.Label
    Public WithEvents Label6 As System.Windows.Forms.Label
    Public WithEvents Label7 As System.Windows.Forms.Label
    Public WithEvents Label5 As System.Windows.Forms.Label
    Public WithEvents Label4 As System.Windows.Forms.Label
    Public WithEvents Label3 As System.Windows.Forms.Label
    Public WithEvents Label2 As System.Windows.Forms.Label
    Public WithEvents Label1 As System.Windows.Forms.Label
    Public WithEvents btnTransDlgCancel As System.Windows.Forms.Button
    Public WithEvents btnTransDlgOk As System.Windows.Forms.Button
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(TransDlgForm))
        Me.btnTransDlgCancel = New System.Windows.Forms.Button
        Me.btnTransDlgOk = New System.Windows.Forms.Button
        Me.CBox = New System.Windows.Forms.TextBox
        Me.BBox = New System.Windows.Forms.TextBox
        Me.ABox = New System.Windows.Forms.TextBox
        Me.Label9 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.btnTransDlgCancel.Location = New System.Drawing.Point(229, 160)
        Me.btnTransDlgCancel.Size = New System.Drawing.Size(97, 25)
        Me.btnTransDlgCancel.Text = "Cancel"
        Me.btnTransDlgOk.Location = New System.Drawing.Point(125, 160)
        Me.btnTransDlgOk.Size = New System.Drawing.Size(89, 25)
        Me.btnTransDlgOk.Text = "OK"
        Me.CBox.AcceptsReturn = True
        Me.CBox.BackColor = System.Drawing.SystemColors.Window
        Me.CBox.ForeColor = System.Drawing.SystemColors.WindowText
        Me.CBox.Location = New System.Drawing.Point(400, 116)
        Me.CBox.MaxLength = 0
        Me.CBox.Size = New System.Drawing.Size(41, 22)
        Me.CBox.Text = ""
        Me.BBox.AcceptsReturn = True
        Me.BBox.BackColor = System.Drawing.SystemColors.Window
        Me.BBox.ForeColor = System.Drawing.SystemColors.WindowText
        Me.BBox.Location = New System.Drawing.Point(248, 116)
        Me.BBox.MaxLength = 0
        Me.BBox.Size = New System.Drawing.Size(41, 22)
        Me.BBox.Text = ""
        Me.ABox.AcceptsReturn = True
        Me.ABox.BackColor = System.Drawing.SystemColors.Window
        Me.ABox.ForeColor = System.Drawing.SystemColors.WindowText
        Me.ABox.Location = New System.Drawing.Point(108, 116)
        Me.ABox.MaxLength = 0
        Me.ABox.Size = New System.Drawing.Size(41, 22)
        Me.ABox.Text = ""
        Me.Label9.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Label9.Location = New System.Drawing.Point(69, 48)
        Me.Label9.Size = New System.Drawing.Size(312, 17)
        Me.Label9.Text = "Output Data = A * FirstBuffer + B * SecondBuffer + C"
        Me.Label8.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Label8.Location = New System.Drawing.Point(129, 72)
        Me.Label8.Size = New System.Drawing.Size(193, 17)
        Me.Label8.Text = "Enter the values for A, B, and C."
        Me.Label6.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Label6.Location = New System.Drawing.Point(264, 96)
        Me.Label6.Size = New System.Drawing.Size(9, 17)
        Me.Label6.Text = "B"
        Me.Label7.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Label7.Location = New System.Drawing.Point(416, 96)
        Me.Label7.Size = New System.Drawing.Size(9, 17)
        Me.Label7.Text = "C"
        Me.Label5.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Label5.Location = New System.Drawing.Point(124, 96)
        Me.Label5.Size = New System.Drawing.Size(9, 17)
        Me.Label5.Text = "A"
        Me.Label4.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Label4.Location = New System.Drawing.Point(288, 120)
        Me.Label4.Size = New System.Drawing.Size(112, 17)
        Me.Label4.Text = " * SecondBuffer  +"
        Me.Label3.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Label3.Location = New System.Drawing.Point(148, 120)
        Me.Label3.Size = New System.Drawing.Size(100, 17)
        Me.Label3.Text = " * FirstBuffer  +"
        Me.Label2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Label2.Location = New System.Drawing.Point(8, 119)
        Me.Label2.Size = New System.Drawing.Size(88, 17)
        Me.Label2.Text = "Output Data  = "
        Me.Label1.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Label1.Location = New System.Drawing.Point(49, 24)
        Me.Label1.Size = New System.Drawing.Size(375, 17)
        Me.Label1.Text = """Transform"" modifies data according to the following formula."
        Me.ClientSize = New System.Drawing.Size(450, 201)
        Me.Controls.Add(Me.ABox)
        Me.Controls.Add(Me.BBox)
        Me.Controls.Add(Me.CBox)
        Me.Controls.Add(Me.btnTransDlgOk)
        Me.Controls.Add(Me.btnTransDlgCancel)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(40, 129)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Text = "Transform Values"

    End Sub
End Class
End Namespace
