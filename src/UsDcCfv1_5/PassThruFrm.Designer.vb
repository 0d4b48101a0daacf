Namespace UsDcCfv1_5
Partial Public Class PassThruFrm

	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		MyBase.Dispose(disposing)
	End Sub
    Friend WithEvents PassThruText1 As System.Windows.Forms.Label
    Friend WithEvents btnPassThruOn As System.Windows.Forms.Button
    Friend WithEvents btnPassThruOff As System.Windows.Forms.Button

	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
        Me.PassThruText1 = New System.Windows.Forms.Label()
        Me.btnPassThruOn = New System.Windows.Forms.Button()
        Me.btnPassThruOff = New System.Windows.Forms.Button()
        '
        'PassThruText1
        '
        Me.PassThruText1.Location = New System.Drawing.Point(8, 8)
        Me.PassThruText1.Size = New System.Drawing.Size(616, 72)
        Me.PassThruText1.Text = "When enabled, serial pass through allows for control of the spectrometer through t" & _
            "he external Com port.  It also initializes the spectrometer with a special high " & _
            "speed firmware.  When you stop pass through, the normal firmware is restored."
        '
        'btnPassThruOn
        '
        Me.btnPassThruOn.Location = New System.Drawing.Point(176, 96)
        Me.btnPassThruOn.Size = New System.Drawing.Size(240, 20)
        Me.btnPassThruOn.Text = "Start Pass Through Mode"
        '
        'btnPassThruOff
        '
        Me.btnPassThruOff.Enabled = False
        Me.btnPassThruOff.Location = New System.Drawing.Point(176, 136)
        Me.btnPassThruOff.Size = New System.Drawing.Size(240, 20)
        Me.btnPassThruOff.Text = "Stop Pass Through Mode"
        '
        'PassThruFrm
        '
        Me.ClientSize = New System.Drawing.Size(634, 248)
        Me.Controls.Add(Me.btnPassThruOff)
        Me.Controls.Add(Me.btnPassThruOn)
        Me.Controls.Add(Me.PassThruText1)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Text = "External Control"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized

    End Sub

End Class
End Namespace
