Option Strict Off
Option Explicit On 
Namespace UsDcCfv1_6
Partial Class MsgBanner
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Friend WithEvents lblMsgBanner3 As System.Windows.Forms.Label
    Friend WithEvents lblMsgBanner2 As System.Windows.Forms.Label
    Friend WithEvents lblMsgBanner1 As System.Windows.Forms.Label

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents pbrMsgBanner As System.Windows.Forms.ProgressBar
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(MsgBanner))
        Me.lblMsgBanner3 = New System.Windows.Forms.Label
        Me.lblMsgBanner2 = New System.Windows.Forms.Label
        Me.lblMsgBanner1 = New System.Windows.Forms.Label
        Me.pbrMsgBanner = New System.Windows.Forms.ProgressBar
        '
        'lblMsgBanner3
        '
        Me.lblMsgBanner3.Location = New System.Drawing.Point(8, 56)
        Me.lblMsgBanner3.Size = New System.Drawing.Size(432, 20)
        Me.lblMsgBanner3.Text = "line3"
        '
        'lblMsgBanner2
        '
        Me.lblMsgBanner2.Location = New System.Drawing.Point(8, 32)
        Me.lblMsgBanner2.Size = New System.Drawing.Size(432, 20)
        Me.lblMsgBanner2.Text = "line2"
        '
        'lblMsgBanner1
        '
        Me.lblMsgBanner1.Location = New System.Drawing.Point(8, 8)
        Me.lblMsgBanner1.Size = New System.Drawing.Size(432, 20)
        Me.lblMsgBanner1.Text = "line1"
        '
        'pbrMsgBanner
        '
        Me.pbrMsgBanner.Location = New System.Drawing.Point(8, 88)
        Me.pbrMsgBanner.Size = New System.Drawing.Size(432, 20)
        '
        'MsgBanner
        '
        Me.ClientSize = New System.Drawing.Size(450, 120)
        Me.ControlBox = False
        Me.Controls.Add(Me.pbrMsgBanner)
        Me.Controls.Add(Me.lblMsgBanner1)
        Me.Controls.Add(Me.lblMsgBanner2)
        Me.Controls.Add(Me.lblMsgBanner3)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Text = "UniSpec notification"

    End Sub

#End Region

End Class
End Namespace
