' Draws the spectrum chosen by Globals.gnMainViewSpectraNumber in a picture box, with
' Globals.gstrMainViewXLabel as its X label. Enter closes the dialog with OK and Escape with
' Cancel. Each mouse click flips Globals.gMarkerActive and then repaints the box.
Option Strict Off
Option Explicit On
Imports System.Drawing.Drawing2D
Namespace UsDcCfv1_5
Public Class GraphDlg

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        Me.Location = New System.Drawing.Point(Globals.gMainForm.Size.Width / 2 - Me.Size.Width / 2, Globals.gMainForm.Size.Height / 2 - Me.Size.Height / 2)

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default 'Arrow
    End Sub

    Private Sub pbxMathResult_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pbxMathResult.Paint
        CHART.ShowSpectra(e.Graphics, Globals.gnMainViewSpectraNumber, Globals.gstrMainViewXLabel)
    End Sub

    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        ' Keys.Enter and Keys.Escape equal the character codes 13 and 27, so the key codes can be
        ' compared with Asc of the typed character.
        Select Case Asc(e.KeyChar)

            Case Globals.KEY_ENTER
                Me.DialogResult = System.Windows.Forms.DialogResult.OK

            Case Globals.KEY_ESCAPE
                Me.DialogResult = System.Windows.Forms.DialogResult.Cancel

        End Select
    End Sub

    Private Sub pbxMathResult_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pbxMathResult.MouseDown
        Dim x As Integer
        Dim y As Integer

        x = e.X
        y = e.Y

        ' Not gkEraseMarker is Not -1, which is 0, so a click on an active marker clears the flag.
        If Globals.gMarkerActive Then
            Globals.gMarkerActive = Not Globals.gkEraseMarker
        Else
            Globals.gMarkerActive = Globals.gkEraseMarker

            ' A failure while placing the marker is shown to the user and logged instead of being
            ' thrown, and the box is still repainted.
            Try
                GraphUtils.MoveMarkerMouse(Globals.gnMainViewSpectraNumber, x)
            Catch Exc As Exception
                Dim S As String
                S = Exc.Message + " while computing math graph cursor."
                MsgBox(S, vbInformation, "UniSpec")
                FILEUTIL.DebugLogWriteLine(S, Globals.ETrace.eBreif)
            End Try
        End If

        ' Refresh raises Paint, which redraws the chart with the new marker state.
        pbxMathResult.Refresh()

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default  'Arrow
    End Sub


End Class
End Namespace
