Namespace UsDcCfv1_6
Public Class GraphDlg

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        Dim X As Drawing.Size = Globals.gMainForm.Size
        Dim MySize As Drawing.Size = MyBase.Size
        ' The dialog is centred on the main form. For a 640x480 main form at (0, 0) and a 600x400
        ' dialog, this gives (20, 40).
        StartPosition = FormStartPosition.Manual
        Location = New System.Drawing.Point(Globals.gMainForm.Left + CInt(X.Width / 2 - MySize.Width / 2), Globals.gMainForm.Top + CInt(X.Height / 2 - MySize.Height / 2))
        Cursor.Current = Cursors.Default
    End Sub

#Region "MathResult dialogue functions"

    Private Sub pbxMathResult_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pbxMathResult.Paint
        ' Draw the spectra.
        CHART.ShowSpectra(e.Graphics, CType(gnMainViewSpectraNumber, Short), gstrMainViewXLabel)
    End Sub

    '------------------------------------------------------------------------------------
    '   Process the Enter key and Escape key.
    '------------------------------------------------------------------------------------
    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim lNext As Integer
        lNext = Asc(e.KeyChar) ' Get the key that was pressed.

        Select Case lNext
            Case 13 'Return
                ' Setting DialogResult closes the modal dialog.
                DialogResult = DialogResult.OK
            Case 27 'Escape
                DialogResult = DialogResult.Cancel

        End Select

    End Sub


    Private Sub pbxMathResult_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pbxMathResult.MouseDown
        Dim X, Y As Integer
        X = e.X
        Y = e.Y

        ' A click while the marker is on only turns it off and leaves it where it was.
        If gMarkerActive <> 0 Then
            gMarkerActive = 0
        Else

            ' The marker stays on even if moving it fails below.
            gMarkerActive = -1
            Try
                Call MoveMarkerMouse(CType(gnMainViewSpectraNumber, Short), X)
            Catch myException As Exception
                Dim strMessage As String
                strMessage = myException.Message & " while computing math graph cursor."
                MsgBox(strMessage, MsgBoxStyle.OkOnly + MsgBoxStyle.Information, "UniSpec")
                DebugLogWriteLine(strMessage, ETrace.eBreif)
            End Try
        End If
        ' Repaint right away so the chart, redrawn by the Paint handler, shows the new marker
        ' state.
        pbxMathResult.Refresh()
        Cursor.Current = Cursors.Default
    End Sub

#End Region

End Class
End Namespace
