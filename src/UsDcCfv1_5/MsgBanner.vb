Option Strict Off
Option Explicit On
Namespace UsDcCfv1_5
Public Class MsgBanner
    Inherits System.Windows.Forms.Form

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call
        Dim gfrmSize As System.Drawing.Size
        Dim myFormSize As System.Drawing.Size
        gfrmSize = gMainForm.Size
        myFormSize = Me.Size
        ' Centers on the main form's size, not its location; e.g. widths 640 and 450 give x 95.
        Me.Location = New System.Drawing.Point(gfrmSize.Width / 2 - myFormSize.Width / 2, gfrmSize.Height / 2 - myFormSize.Height / 2)

	End Sub

End Class
End Namespace
