Option Explicit On 

Namespace UsDcCfv1_6
Public Class CustomControls

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

End Class
''' <summary>
''' The bar grows up from the bottom edge, and Value is meant as a percentage of the control's
''' height.
''' </summary>
Public Class VertBar
    Inherits Panel

    Private Const min As Integer = 0
    Private Const max As Integer = 100

    Private BarValue As Integer

    Public ForeColor As Color

    Sub New()


    End Sub

    Public Property Value() As Integer
        Get
            Return BarValue
        End Get
        Set(ByVal Value As Integer)
            BarValue = Value
            Me.Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim g As Graphics = e.Graphics
        Dim r As Rectangle = Me.ClientRectangle
        If Value > 0 Then
            Dim iBarHeight As Integer
            ' VB "/" divides as Double and the result is rounded to Integer. Value 50 with Height
            ' 200 gives 100 pixels, so the bar starts at Y 100.
            iBarHeight = Value / 100 * Me.Height ' calculate bar height
            Dim brush As System.Drawing.SolidBrush = New SolidBrush(ForeColor)

            ' shift rectangle to the top where the bar should start 
            r.Y = Me.Height - iBarHeight

            ' paint bar 
            e.Graphics.FillRectangle(brush, r)

            ' cleanup
            brush.Dispose()
        Else
            MyBase.OnPaint(e)
        End If
    End Sub

End Class
End Namespace
