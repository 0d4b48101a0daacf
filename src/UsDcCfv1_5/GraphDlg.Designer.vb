Namespace UsDcCfv1_5
Partial Public Class GraphDlg
    Inherits System.Windows.Forms.Form

    Friend WithEvents pbxMathResult As System.Windows.Forms.PictureBox

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer. 
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(GraphDlg))
        Me.pbxMathResult = New System.Windows.Forms.PictureBox
        '
        'pbxMathResult
        '
        Me.pbxMathResult.Location = New System.Drawing.Point(8, 8)
        Me.pbxMathResult.Size = New System.Drawing.Size(616, 384)
        '
        'GraphDlg
        '
        Me.BackColor = System.Drawing.Color.WhiteSmoke
        Me.ClientSize = New System.Drawing.Size(602, 360)
        Me.Controls.Add(Me.pbxMathResult)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimizeBox = False
        Me.Text = "Process Data Results"

    End Sub

End Class
End Namespace
