Option Strict Off
Option Explicit On 
Namespace UsDcCfv1_6
Public Class MsgBanner

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        Dim formsize As Size
        ' Centres on the main form; e.g. widths 480 and 460 give Left 10 from its left edge.
        Dim screensize As Size = Globals.gMainForm.Size
        formsize = Me.Size
        'set location of form on screen
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = New Point(Globals.gMainForm.Left + (screensize.Width / 2) - (formsize.Width / 2), Globals.gMainForm.Top + (screensize.Height / 2) - (formsize.Height / 2))

    End Sub

End Class
End Namespace
