' Switches a spectrometer into and out of serial pass-through mode. Entering needs
' InitSpectrometer to succeed before EnablePassThru runs. Leaving, either by the Off button or by
' confirming the close prompt, calls DisablePassThru and clears gDetectorInited, so the detector
' counts as uninitialized afterwards. A form-level flag tracks whether pass-through is active, so
' closing prompts only then.
Option Strict Off
Namespace UsDcCfv1_5
Public Class PassThruFrm
    Inherits System.Windows.Forms.Form

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call

	End Sub

    ''' <summary>
    ''' True only between a successful On click and either an Off click or a confirmed close.
    ''' </summary>
    Dim myPassThruEnabled As Boolean = False
    Private Sub btnPassThruOn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPassThruOn.Click
        If InitSpectrometer(10, 1, 0, 0, 10, 1, True) = True Then
            EnablePassThru()
            myPassThruEnabled = True
            btnPassThruOff.Enabled = True
            btnPassThruOff.Focus()
            btnPassThruOn.Enabled = False
        Else
            ' Style 16 shows the critical-error icon.
            MsgBox("Pass through mode NOT entered because of init failure.", 16, "UniSpec")
        End If
    End Sub
    Private Sub btnPassThruOff_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPassThruOff.Click
        myPassThruEnabled = False
        btnPassThruOn.Enabled = True
        btnPassThruOn.Focus()
        btnPassThruOff.Enabled = False
        DisablePassThru()
        gDetectorInited = False
    End Sub
    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        If myPassThruEnabled = True Then
            Dim myDr As System.Windows.Forms.DialogResult
            myDr = MessageBox.Show("This will disable serial pass through. It will take a few minutes to restore normal firmware. Continue?", _
                                                     "UniSpec", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
            ' 6 is DialogResult.Yes. Any other answer keeps the form open with pass-through still
            ' active.
            If myDr = 6 Then
                e.Cancel = False
                myPassThruEnabled = False
                DisablePassThru()
                gDetectorInited = False
            Else
                e.Cancel = True
            End If
        End If
    End Sub
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        btnPassThruOn.Enabled = True
        btnPassThruOn.Focus()
        btnPassThruOff.Enabled = False
    End Sub

    Private Sub btnInitSpect_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Both outcomes re-enable the On button; a failure only adds a warning.
        If InitSpectrometer(10, 1, 0, 0, 10, 1, True) = True Then
            btnPassThruOn.Enabled = True
            btnPassThruOn.Focus()
        Else
            btnPassThruOn.Enabled = True
            btnPassThruOn.Focus()
            MsgBox("Spectrometer failed to initialize.  Communications may not work.")
        End If
    End Sub

End Class
End Namespace
