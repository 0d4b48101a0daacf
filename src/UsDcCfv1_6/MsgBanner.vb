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
        ' Centres on the main form's size only; e.g. widths 480 and 460 give Left 10.
        Dim screensize As Size = Globals.gMainForm.Size
        formsize = Me.Size
        'set location of form on screen
        Me.Location = New Point((screensize.Width / 2) - (formsize.Width / 2), (screensize.Height / 2) - (formsize.Height / 2))

    End Sub

End Class
End Namespace
